' Saves the transport information rows that match a filter and reports what was processed.
' AtualizaInformacoes asks PesquisaInformacoes, which passes the filter to DBInformacaoTransporte,
' for the matching rows. For each row it builds a BOTransporteInformacao from the row's call code
' and date-time and saves it through Salva. It also folds the row's three MaxTS values into a
' RespostaAtualizacao that starts from the filter's own values. The search and every save receive
' the same database and transaction object, so they all run against one target.
Namespace SAPHUS
Public Class BOTransporteInformacao
    Public Property CodChamado() As Integer
    Public Property Datahora() As DateTime

    Public Class RespostaAtualizacao
        Public Property MaxTSChamado() As Integer?
        Public Property MaxTSlocal() As Integer?
        Public Property MaxTSDecisao() As Integer?
        Public Property Atualizados() As Integer = 0
    End Class

    Public Class Informacoes
        Public Property MaxTSChamado() As Integer?
        Public Property MaxTSlocal() As Integer?
        Public Property MaxTSDecisao() As Integer?
        Public Property CodChamado() As Integer
        Public Property Datahora() As DateTime
    End Class

    Public Class FiltroPesquisa
        Public Property CodChamado() As Integer?
        Public Property MaxTSChamado() As Integer?
        Public Property MaxTSlocal() As Integer?
        Public Property MaxTSDecisao() As Integer?
    End Class

    Public Shared Function AtualizaInformacoes(ByVal filtro As FiltroPesquisa, Optional ByVal database As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing) As RespostaAtualizacao
        ' The response starts from the filter's own MaxTS values. When no rows come back, the
        ' caller gets those values back unchanged, with Atualizados at 0.
        Dim info As New RespostaAtualizacao With {.MaxTSDecisao = filtro.MaxTSDecisao, .MaxTSChamado = filtro.MaxTSChamado, .MaxTSlocal = filtro.MaxTSlocal}

        For Each inf In PesquisaInformacoes(filtro, database, Trans)
            Dim chamado As New BOTransporteInformacao With {.CodChamado = inf.CodChamado, .Datahora = inf.Datahora}
            chamado.Salva(database, Trans)
            info.Atualizados += 1

            ' A running value only moves upward. If it holds 10, a row value of 12 raises it to
            ' 12, while a row value of 8 leaves it at 10.
            If info.MaxTSChamado Is Nothing OrElse info.MaxTSChamado < inf.MaxTSChamado Then
                info.MaxTSChamado = inf.MaxTSChamado
            End If

            If info.MaxTSlocal Is Nothing OrElse info.MaxTSlocal < inf.MaxTSlocal Then
                info.MaxTSlocal = inf.MaxTSlocal
            End If

            ' A row with no MaxTSDecisao never changes the running decision value.
            If inf.MaxTSDecisao IsNot Nothing AndAlso (info.MaxTSDecisao Is Nothing OrElse info.MaxTSDecisao < inf.MaxTSDecisao) Then
                info.MaxTSDecisao = inf.MaxTSDecisao
            End If
        Next

        Return info
    End Function

    Public Shared Function PesquisaInformacoes(ByVal Filtro As FiltroPesquisa, Optional ByVal Database As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing) As List(Of Informacoes)
        Return DBInformacaoTransporte.PesquisaInformacoes(Filtro, Database, Trans)
    End Function

#Region "IDataBase"
    Public Sub Salva(Optional ByVal Database As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing)
        DBInformacaoTransporte.Salva(Me, Database, Trans)
    End Sub

    Public Shared Sub Remove(ByVal CodChamado As Integer,
                  Optional ByVal Database As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing)
        DBInformacaoTransporte.Remove(CodChamado, Database, Trans)
    End Sub

#End Region

End Class
End Namespace
