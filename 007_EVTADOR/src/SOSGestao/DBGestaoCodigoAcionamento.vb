' Loads the call code, team name and the activation code of the team's decision for andamento
' records that match a FiltroAndamento, always from the Producao database. CarregaList builds the
' join, hands the WHERE conditions to DBAndamento.MontaFiltros and maps each row through
' CarregaDR.
Imports TeldeRex
Imports EVTADOR.SOSGestao
Namespace SOSGestao
Public Class DBGestaoCodigoAcionamento

    Public Shared Function CarregaList(ByVal Filtro As FiltroAndamento) As List(Of BOGestaoCodigoAcionamento)
        Dim respList As New List(Of BOGestaoCodigoAcionamento)
        Dim Con As SqlClient.SqlConnection = Nothing
        Dim sbSql As Text.StringBuilder
        Dim OutError As ApplicationException = Nothing
        ' Starts False because the query built here has no WHERE clause of its own yet.
        Dim bWhere As Boolean = False
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim obj As BOGestaoCodigoAcionamento
        Try
            Con = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAndamentosSingular")), ex)
        End Try
        Try
            Using oCmd As New SqlClient.SqlCommand
                sbSql = New Text.StringBuilder
                sbSql.Append(" SELECT	 ")
                sbSql.Append("	P.COD_CHAMADO, ")
                sbSql.Append("	E.NOME, ")
                sbSql.Append("	D.CODIGO_ACIONAMENTO ")
                sbSql.Append("FROM ANDAMENTOS P ")
                ' Teams are matched by name against P.EQUIPE, and each decision must belong to
                ' that team and be the andamento's decision.
                sbSql.Append("	INNER JOIN EQUIPES E	ON E.NOME = P.EQUIPE ")
                sbSql.Append("	INNER JOIN DECISOES D	ON E.COD_EQUIPE = D.COD_EQUIPE AND D.COD_DECISAO = P.COD_DECISAO ")
                DBAndamento.MontaFiltros(Filtro, sbSql, oCmd, bWhere)

                oCmd.CommandText = sbSql.ToString
                oCmd.Connection = Con

                oDR = oCmd.ExecuteReader
                While oDR.Read
                    obj = New BOGestaoCodigoAcionamento
                    CarregaDR(oDR, obj)
                    respList.Add(obj)
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            ' The error text is prefixed with the connection's database name, and the connection
            ' is released before the error is thrown.
            OutError = New ApplicationException(String.Format("{1} {0}", String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabAndamentosSingular")), Con.Database), ex)
        End Try
        DBControl.ReleaseDBConnection(Con)
        If OutError IsNot Nothing Then
            Throw OutError
        End If
        Return respList
    End Function

    ''' <summary>
    ''' A null call code or activation code becomes Nothing, and a null team name becomes an empty
    ''' string.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOGestaoCodigoAcionamento)
        If oDR("COD_CHAMADO") IsNot DBNull.Value Then obj.CodChamado = oDR("COD_CHAMADO") Else obj.CodChamado = Nothing
        If oDR("CODIGO_ACIONAMENTO") IsNot DBNull.Value Then obj.CodigoAcionamento = oDR("CODIGO_ACIONAMENTO") Else obj.CodigoAcionamento = Nothing
        If oDR("NOME") IsNot DBNull.Value Then obj.Equipe = oDR("NOME") Else obj.Equipe = String.Empty
    End Sub

End Class
End Namespace
