' Looks up when each kind of SOS data was last updated, by passing the request to the database
' layer.
Imports SyleNia.WOUtils
Imports SAPHPBO.Enumeradores

Namespace SOSDaldaren
Public Class BOSOSAtualizacao

    ''' <summary>
    ''' The numbering starts at 1, so the later members are 2, 3 and 4.
    ''' </summary>
    Public Enum eSOSTipoAtualizacao As Integer
        Cidades = 1
        IndiqueAmigo
        SatisfacaoQuestoes
        Parametros
    End Enum

    Public Shared Function PegaUltimaAtualizacao(tipo As eSOSTipoAtualizacao, Optional trans As Object = Nothing) As DateTime
        Return DBSOSAtualizacao.PegaUltimaAtualizacao(tipo, trans)
    End Function
End Class
End Namespace
