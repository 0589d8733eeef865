''' <summary>
''' Search filter for BOConsultaImpressaoBoletim.Consulta. ListaCodChamado limits the result to
''' those calls; ComPendencia True keeps requests with a channel not yet delivered, False those
''' with none.
''' </summary>
Public Class FiltroConsultaImpressaoBoletim
    Public ListaCodChamado As List(Of Integer)
    Public ComPendencia As Boolean?
    Public DatahoraSolicitacao As Date?
    Public DatahoraSolicitacaoI As Date?
    Public DatahoraSolicitacaoF As Date?
    Public NomeEquipe As String
    Public SolicitacaoCopiaFisica As Boolean?
    Public SolicitacaoDownload As Boolean?
    Public SolicitacaoEmail As Boolean?
End Class
