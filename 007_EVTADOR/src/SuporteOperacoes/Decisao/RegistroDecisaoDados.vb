' Carries the inputs of a decision record as public fields with no behaviour of their own. Only
' Confirmacoes is created on construction, so the other reference fields stay Nothing until a
' caller fills them.
Imports SAPHPBO.Enumeradores

Namespace SuporteOperacoes.Decisao
Public Class RegistroDecisaoDados
    Public Decisao As BODecisao
    Public Destino As BOLocal
    Public CodEventoSelecao As Integer?
    Public MotivoChamado As eMotivo?
    Public Condutas As List(Of Integer)
    Public Confirmacoes As New Dictionary(Of eConfirmacoesDecisao, Tuple(Of Boolean, String))
    Public Prescricoes As List(Of PrescricaoProcedimentoDescritor)
    Public Pactuacao As RedeAssistencial.Modelo.Pactuacao.V1.PactuacaoDetalhe
    Public Estacao As String
End Class
End Namespace
