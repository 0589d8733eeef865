''' <summary>
''' Holds the summary of one route, filled by RouterHereV8.Processa from the first section of the
''' first route. ToString formats it as one labeled line per field.
''' </summary>
Public Class RotaResumida
    Public Id As String
    ''' <summary>
    ''' These three come from duration, baseDuration and typicalDuration in that order, so the
    ''' sample below gives 1139, 931 and 1139.
    ''' </summary>
    Public DuracaoImediata As Integer

    Public DuracaoMinima As Integer

    Public DuracaoMedia As Integer

    Public Distancia As Integer

    '"routes": [
    '    {
    '      "id": "8e1ecbf9-ead3-4feb-abaf-f1361035fd65",
    '      "sections": [
    '        {
    '          "id": "dc4e6020-2b0f-4a19-95ea-298c3ffc6033",
    '          "type": "vehicle",
    '          "summary": {
    '            "duration": 1139,
    '            "length": 12677,
    '            "baseDuration": 931,
    '            "typicalDuration": 1139
    '          }
    '        }
    '      ]
    '    }
    '  ]

    Public Overrides Function ToString() As String
        Return String.Format("Id: {0}{1}", Id, vbNewLine) +
            String.Format("DuracaoImediata: {0}{1}", DuracaoImediata, vbNewLine) +
            String.Format("DuracaoMinima: {0}{1}", DuracaoMinima, vbNewLine) +
             String.Format("DuracaoMedia: {0}{1}", DuracaoMedia, vbNewLine) +
              String.Format("Distancia: {0}{1}", Distancia, vbNewLine)
    End Function
End Class
