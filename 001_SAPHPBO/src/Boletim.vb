''' <summary>
''' Builds a name as the call code, a hyphen, then the patient name.
''' </summary>
Public Class Boletim
    Public Shared Function NomeArquivo(CodChamado As Integer, NomePaciente As String) As String
        Return $"{CodChamado.ToString}-{NomePaciente}"
    End Function
End Class
