' Holds team-listing filter options as public fields; the empty constructor leaves Nome and both
' lists as Nothing and every flag False.
Imports SAPHPBO.TipoStatusAndamento
Imports SAPHPBO.TipoVagas
Namespace SOSGestao
Public Class FiltroGestaoEquipe
    Public Nome As String
    Public ExibirInativas As Boolean
    Public ExibirDisponiveis As Boolean
    Public ExibirEmMissao As Boolean
    Public ExibirEmFA As Boolean
    Public ListaMotivos As List(Of eMotivo)
    Public ListaCodTipoEquipe As List(Of Integer)

    Public Sub New()

    End Sub

End Class
End Namespace
