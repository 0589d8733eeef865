' Reads and writes two kinds of requests in the production database: priority requests keyed by
' ticket code and a silence deadline. DBSolicitacaoPrioridade can list the requested codes, add a
' request without duplicating one, and delete a request, optionally inside a caller's transaction.
' DBSolicitacaoSilencio stores a deadline as now plus a number of seconds and later reports how
' many seconds remain. Database errors are wrapped in ApplicationException and rethrown only after
' the connection or transaction has been handed back.
Imports TeldeRex

Public Class DBSolicitacaoPrioridade

    Public Shared Function CarregaListCodChamado() As List(Of Integer)
        Dim conn As SqlClient.SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim erro As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim lstCodChamado As New List(Of Integer)
        Try
            ' If getting the connection fails, the error is thrown at once because there is
            ' nothing to release yet.
            conn = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOLICITACOES_PRIORIDADESingular")), ex)
        End Try
        Try
            Using cmd As New SqlClient.SqlCommand
                'Criar sql para consulta
                sql = New Text.StringBuilder
                sql.Append("SELECT COD_CHAMADO ")
                sql.Append("FROM SOLICITACOES_PRIORIDADE ")
                sql.Append("ORDER BY COD_SOLICITACAO_PRIORIDADE")

                'fechar sql
                cmd.CommandText = sql.ToString
                cmd.Connection = conn

                'Carrega os dados
                dr = cmd.ExecuteReader
                Do While dr.Read
                    ' A NULL COD_CHAMADO makes CInt fail, which ends in the wrapped load error
                    ' below.
                    lstCodChamado.Add(CInt(dr(0)))
                Loop
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            ' The error is kept rather than thrown, so that the connection below is always
            ' released before it surfaces.
            DBControl.FechaDataReader(dr)
            erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabSOLICITACOES_PRIORIDADESingular")), ex)
        End Try
        ' Finalizar conexão com o banco de dados
        DBControl.ReleaseDBConnection(conn)

        If Not erro Is Nothing Then Throw erro
        Return lstCodChamado
    End Function

    Public Shared Sub SolicitarPrioridade(ByVal CodChamado As Integer)
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim ex As ApplicationException = Nothing

        Dim trans As SqlClient.SqlTransaction
        Try
            trans = DBControl.CriaTransacao(eDatabases.Producao)
        Catch ex1 As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOLICITACOES_PRIORIDADESingular")), ex1)
        End Try
        cn = trans.Connection

        Try
            ' The count and the insert run on the same command and transaction, so the parameter
            ' added once serves both statements.
            Using cmd As New SqlClient.SqlCommand("SELECT COUNT(*) FROM SOLICITACOES_PRIORIDADE WHERE COD_CHAMADO = @COD_CHAMADO", cn)
                cmd.Parameters.AddWithValue("@COD_CHAMADO", CodChamado)
                cmd.Transaction = trans

                ' The row is inserted only when none exists, so asking twice for code 42 still
                ' leaves one row.
                If Not (cmd.ExecuteScalar > 0) Then

                    cmd.CommandText = "INSERT INTO SOLICITACOES_PRIORIDADE(COD_CHAMADO) VALUES(@COD_CHAMADO)"

                    cmd.ExecuteNonQuery()
                End If

            End Using

        Catch exc As Exception

            ex = New ApplicationException("Não foi possível criar a solicitação de prioridade.", exc)
        End Try
        ' Finalizar transação com o banco de dados
        DBControl.FinalizaTransacao(trans, True)

        ' Lanca excessao em caso de erro
        If Not ex Is Nothing Then Throw ex

    End Sub

    Public Shared Sub RemoverSolicitacao(ByVal CodChamado As Integer, ByVal trans As SqlClient.SqlTransaction)
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim ex As ApplicationException = Nothing
        Try

            ' With no transaction the method opens and later releases its own connection. With a
            ' transaction it uses the caller's connection and leaves commit and release to the
            ' caller.
            If trans Is Nothing Then
                ' Obter objeto de conexão com o BD
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Else
                ' Usa a conexão da transação
                cn = trans.Connection
            End If

            Using cmd As New SqlClient.SqlCommand("DELETE FROM SOLICITACOES_PRIORIDADE WHERE COD_CHAMADO = @COD_CHAMADO", cn)
                If Not trans Is Nothing Then cmd.Transaction = trans
                cmd.Parameters.AddWithValue("@COD_CHAMADO", CodChamado)
                cmd.ExecuteNonQuery()
            End Using

        Catch exc As Exception

            ex = New ApplicationException("Não foi possível remover a solicitação de prioridade.", exc)
        End Try

        ' Finalizar conexão com o banco de dados
        If trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        ' Lanca excessao em caso de erro
        If Not ex Is Nothing Then Throw ex
    End Sub

End Class

Public Class DBSolicitacaoSilencio
    Public Shared Function SolicitacaoSilencio() As Integer
        Try
            ' DATEDIFF returns whole seconds until the deadline. A deadline 90 s ahead gives 90,
            ' and a past deadline gives 0. A NULL DATAHORA fails the comparison and also gives 0.
            Dim Segundos = DBControl.ExecuteScalarData($"SELECT TOP 1 CASE WHEN GETDATE() < DATAHORA THEN DATEDIFF( s, GETDATE(), DATAHORA) ELSE 0 END FROM SOLICITACOES_SILENCIO ", eDatabases.Producao)
            ' A missing value, as from an empty table, counts as no silence.
            If Segundos Is Nothing Then Return 0
            Return CInt(Segundos)
        Catch ex As Exception
            Throw New ApplicationException($"Problema ao consultar as solicitações de silêncio", ex)
        End Try
    End Function
    Public Shared Sub SolicitarSilencio(Tempo As Integer)
        Try
            ' Dividing by 86400.0 turns seconds into a fraction of a day, which datetime
            ' arithmetic adds to GETDATE(). For example, 300 becomes about 0.00347 of a day, or 5
            ' minutes. With no WHERE clause every row is updated. On an empty table nothing is
            ' stored, so the next read returns 0.
            DBControl.ExecuteNonQuery($"UPDATE SOLICITACOES_SILENCIO SET DATAHORA = GETDATE() + @Segundos/86400.0 ", New DBControl.Parametro() {New DBControl.Parametro("@Segundos", Tempo)}.ToList, EVTADOR.eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException($"Problema ao realizar a solicitação de silêncio", ex)
        End Try
    End Sub
End Class
