''' <summary>
''' Builds the list of other reports, which always holds report 600 and adds report 601 only when
''' the optional permission flag is supplied and True.
''' </summary>
Public Class RelatorioOutros
    Inherits Relatorio

    Public Sub New(nome As String, cod As Integer)
        MyBase.New(nome, cod)
    End Sub

    ''' <summary>Cria a Lista dos Outros Relatorios.</summary>
    Public Shared Function GeraListaRelatorios(Optional pPossuiDireitoConsultaReportsProducaoMR As Boolean? = Nothing) As List(Of Relatorio)
        Dim Lista As New List(Of Relatorio)
        Lista.Add(New Relatorio600("", 600))

        ' An omitted flag (Nothing, the default) is handled like False, so report 601 is left out.
        If pPossuiDireitoConsultaReportsProducaoMR.HasValue Then
            If pPossuiDireitoConsultaReportsProducaoMR.Value Then
                Lista.Add(New Relatorio601("", 601))
            End If
        End If

        Return Lista
    End Function

End Class
