' Reads and writes rows of the SOS_SATISFACAO_QUESTOES table for BOSOSSatisfacaoQuestao objects,
' through shared methods only. Every read builds on the column list from SqlSelect and maps each
' row through CarregaDR. Salva and Remove write inside a transaction and pass it to
' DBSOSAtualizacao.MarcaAtualizacao before committing. Each public method takes an optional
' transaction: when one is given, its connection is used and the caller keeps commit, rollback and
' release; when none is given, the method opens its own connection and, for writes, its own
' transaction. Errors during the work are wrapped in an ApplicationException with a localized
' message from ML.Valor, and a self-opened connection is released before that exception
' propagates.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

Namespace SOSDaldaren
Public Class DBSOSSatisfacaoQuestao

    ''' <summary>
    ''' Looks up one row by COD_SATISFACAO_QUESTAO and fills the given obj in place through
    ''' CarregaDR. Returns True when a row was found and False otherwise, and in the False case
    ''' obj's fields are left untouched. obj must already be set, because its CurrentDB picks the
    ''' database when no transaction is passed.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOSOSSatisfacaoQuestao, ByVal CodSatisfacaoQuestao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim oConn As SqlConnection = Nothing
        Dim SQL As StringBuilder
        Dim erro As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim encontrou As Boolean = False

        ' Without a transaction, a fresh connection is taken, and failing to get one is rethrown
        ' at once with the connection message. With a transaction, its connection is reused and is
        ' not released at the end.
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOS_SATISFACAO_QUESTOESSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            SQL = New StringBuilder
            SQL.Append(SqlSelect)
            ' SqlSelect ends after the FROM clause with no WHERE, so the key condition is appended
            ' directly.
            SQL.Append("WHERE  COD_SATISFACAO_QUESTAO = @COD_SATISFACAO_QUESTAO ")

            Using oCmd As New SqlClient.SqlCommand(SQL.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_SATISFACAO_QUESTAO", CodSatisfacaoQuestao)
                If Not (Trans Is Nothing) Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader
                ' Only the first row is read, since the key is expected to pick at most one.
                If oDR.Read Then
                    encontrou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using

        Catch ex As Exception
            ' An error raised after the reader opened may leave it open, so it is handed to
            ' DBControl.FechaDataReader before the error is wrapped.
            DBControl.FechaDataReader(oDR)
            erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabSOS_SATISFACAO_QUESTOESSingular")), ex)
        End Try

        ' The connection is released only when this method opened it, and before any captured
        ' error is rethrown, so a failed read does not leave it held.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If Not (erro Is Nothing) Then Throw erro
        Return encontrou

    End Function

    ''' <summary>
    ''' Works like Carrega but is keyed on NOME, and hands back the found flag as an Object.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOSOSSatisfacaoQuestao, ByVal Nome As String, Optional ByVal Trans As Object = Nothing) As Object

        Dim oConn As SqlConnection = Nothing
        Dim SQL As StringBuilder
        Dim erro As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim encontrou As Boolean = False


        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOS_SATISFACAO_QUESTOESSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand

                SQL = New StringBuilder
                SQL.Append(SqlSelect)
                SQL.Append("WHERE  NOME = @NOME ")
                oCmd.Parameters.AddWithValue("@NOME", Nome)

                oCmd.CommandText = SQL.ToString
                oCmd.Connection = oConn
                If Not (Trans Is Nothing) Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    encontrou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing the reference after Close means the catch block receives Nothing for
                ' any error raised after this point.
                oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabSOS_SATISFACAO_QUESTOESSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If Not (erro Is Nothing) Then Throw erro
        Return encontrou

    End Function

    ''' <summary>
    ''' Returns every row matching Filtro, at most nMaxReg rows when that is positive, as new
    ''' objects whose CurrentDB is set to UseDB. An empty list comes back when nothing matches, and
    ''' a Nothing Filtro applies no conditions.
    ''' </summary>
    Public Shared Function CarregaList(ByVal Filtro As FiltroSOSSatisfacaoQuestao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As List(Of BOSOSSatisfacaoQuestao)

        Dim oConn As SqlConnection = Nothing
        Dim SQL As StringBuilder
        Dim erro As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim locobj As BOSOSSatisfacaoQuestao
        Dim retorno As New List(Of BOSOSSatisfacaoQuestao)

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOS_SATISFACAO_QUESTOESSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                SQL = New StringBuilder
                SQL.Append(SqlSelect)
                ' Replace swaps each "SELECT" in the builder, and at this point the builder holds
                ' only SqlSelect's text, which has one; with nMaxReg = 10 the query starts "SELECT
                ' TOP 10". Doing this before MontaFiltros keeps the filter text out of the
                ' replacement. Zero or a negative value leaves the row count unlimited.
                If nMaxReg > 0 Then SQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))

                ' bWhere starts False because SqlSelect has no WHERE. MontaFiltros appends the
                ' conditions and adds their parameters to oCmd.
                MontaFiltros(Filtro, SQL, oCmd, bWhere)
                oCmd.CommandText = SQL.ToString
                oCmd.Connection = oConn
                If Not (Trans Is Nothing) Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader
                While oDR.Read
                    locobj = New BOSOSSatisfacaoQuestao
                    ' CurrentDB is set before loading, so a later Carrega or CarregaAK1 on the
                    ' item reads from the database it came from.
                    locobj.CurrentDB = UseDB
                    CarregaDR(oDR, locobj)
                    retorno.Add(locobj)
                End While
                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabSOS_SATISFACAO_QUESTOESSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If Not (erro Is Nothing) Then Throw erro
        Return retorno
    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroSOSSatisfacaoQuestao, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

        If Filtro Is Nothing Then Exit Sub

        If Filtro.Ativo.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' The P alias comes from SqlSelect's FROM clause, so these conditions only fit that
            ' select.
            sb.Append("	P.ATIVO = @Ativo ")
            oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
        End If

        If Filtro.CodSatisfacaoQuestao.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_SATISFACAO_QUESTAO = @CodSatisfacaoQuestao ")
            oCmd.Parameters.AddWithValue("@CodSatisfacaoQuestao", Filtro.CodSatisfacaoQuestao.Value)
        End If

        ' CodSatisfacaoQuestaoDif excludes one code and can be combined with the other conditions,
        ' since all of them are joined by AND.
        If Filtro.CodSatisfacaoQuestaoDif.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_SATISFACAO_QUESTAO <> @CodSatisfacaoQuestaoDif ")
            oCmd.Parameters.AddWithValue("@CodSatisfacaoQuestaoDif", Filtro.CodSatisfacaoQuestaoDif.Value)
        End If

        ' In VB a Nothing string compares equal to String.Empty, so both skip this filter. The
        ' value goes to LIKE as given, so the caller supplies any % or _ wildcards.
        If Filtro.Nome <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.NOME LIKE @Nome ")
            oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
        End If

        ' Ordem matches one exact value, while OrdemI and OrdemF below bound a range inclusively;
        ' all three may be set together.
        If Filtro.Ordem.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ORDEM = @Ordem ")
            oCmd.Parameters.AddWithValue("@Ordem", Filtro.Ordem.Value)
        End If

        If Filtro.OrdemI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ORDEM >= @OrdemI ")
            oCmd.Parameters.AddWithValue("@OrdemI", Filtro.OrdemI.Value)
        End If

        If Filtro.OrdemF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ORDEM <= @OrdemF ")
            oCmd.Parameters.AddWithValue("@OrdemF", Filtro.OrdemF.Value)
        End If


    End Sub

    ''' <summary>
    ''' Builds the shared column list and FROM clause, with the table aliased as P for MontaFiltros.
    ''' It ends without a WHERE so callers can append their own conditions. The column names that
    ''' CarregaDR reads must match the names selected here.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sb As New StringBuilder

        sb.Append("SELECT	ATIVO ")
        sb.Append("	,COD_SATISFACAO_QUESTAO ")
        sb.Append("	,NOME ")
        sb.Append("	,ORDEM ")
        ' TSTAMP is cast to INT so it fits obj._Tstamp. Salva compares it as INT for the
        ' concurrency check.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	SOS_SATISFACAO_QUESTOES P ")

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's fields, turning DBNull into Nothing for the
    ''' nullable fields and into String.Empty for NOME. ParametrosSqlCommand writes an empty NOME as
    ''' NULL, so an empty name and a NULL name load the same way.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOSOSSatisfacaoQuestao)

        If oDR("ATIVO") IsNot DBNull.Value Then obj._Ativo = oDR("ATIVO") Else obj._Ativo = Nothing
        If oDR("COD_SATISFACAO_QUESTAO") IsNot DBNull.Value Then obj._CodSatisfacaoQuestao = oDR("COD_SATISFACAO_QUESTAO") Else obj._CodSatisfacaoQuestao = Nothing
        If oDR("NOME") IsNot DBNull.Value Then obj._Nome = oDR("NOME") Else obj._Nome = String.Empty
        If oDR("ORDEM") IsNot DBNull.Value Then obj._Ordem = oDR("ORDEM") Else obj._Ordem = Nothing
        If oDR("TSTAMP") IsNot DBNull.Value Then obj._Tstamp = oDR("TSTAMP") Else obj._Tstamp = Nothing

    End Sub

    ''' <summary>
    ''' Inserts when obj has no code and updates otherwise. It then reads TSTAMP back into obj and,
    ''' for an insert, reads the new identity into obj._CodSatisfacaoQuestao. Writes always go to
    ''' the production database. Any failure surfaces as an ApplicationException, and a failed
    ''' insert has its code reset to Nothing so that a retry inserts again.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOSOSSatisfacaoQuestao, Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlConnection = Nothing
        Dim SQL As StringBuilder
        Dim erro As ApplicationException = Nothing
        Dim TransAberta As Boolean

        ' TransAberta records whether the caller passed a transaction. If so, this method never
        ' commits, rolls back or releases the connection, and leaves that to the caller.
        If Trans Is Nothing Then
            TransAberta = False
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOS_SATISFACAO_QUESTOESSingular")), ex)
            End Try
        Else
            TransAberta = True
            oConn = Trans.Connection
        End If

        ' bInsere is captured before the save because an insert sets obj._CodSatisfacaoQuestao
        ' further down, after which HasValue no longer tells the two paths apart in Finally.
        Dim bInsere As Boolean = Not obj._CodSatisfacaoQuestao.HasValue
        Try
            ' The method's own transaction covers the write, the read-backs and MarcaAtualizacao,
            ' so they commit or roll back together.
            If Not TransAberta Then Trans = oConn.BeginTransaction

            Using oCmd As New SqlClient.SqlCommand

                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                SQL = New StringBuilder
                With oCmd
                    If Not (obj._CodSatisfacaoQuestao.HasValue) Then
                        SQL.Append("INSERT INTO SOS_SATISFACAO_QUESTOES( ")
                        SQL.Append("	ATIVO ")
                        SQL.Append("	,NOME ")
                        SQL.Append("	,ORDEM ")
                        SQL.Append(") VALUES ( ")
                        SQL.Append("	@ATIVO ")
                        SQL.Append("	,@NOME ")
                        SQL.Append("	,@ORDEM ")
                        SQL.Append(") ")
                    Else
                        SQL.Append("UPDATE SOS_SATISFACAO_QUESTOES SET ")
                        SQL.Append("	ATIVO = @ATIVO ")
                        SQL.Append("	,NOME = @NOME ")
                        SQL.Append("	,ORDEM = @ORDEM ")
                        SQL.Append("WHERE	COD_SATISFACAO_QUESTAO = @COD_SATISFACAO_QUESTAO ")
                        ' Optimistic concurrency. TSTAMP was read as INT by SqlSelect and the column
                        ' is cast to INT here too. If the row was changed since it was loaded, this
                        ' matches no row, and the zero-row check below raises WDadoAlteradoM.
                        SQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' Adds @ATIVO, @NOME and @ORDEM, plus @COD_SATISFACAO_QUESTAO only for an
                    ' update, because the insert text never refers to the code.
                    ParametrosSqlCommand(oCmd, obj)
                    .CommandText = SQL.ToString
                    ' Zero rows affected means the concurrency check failed or the row is gone.
                    ' The error is captured, a self-opened transaction is rolled back, and Exit
                    ' Try goes to Finally, after which the captured error is thrown at the end of
                    ' the method. A caller-owned transaction is left for the caller to roll back.
                    If (.ExecuteNonQuery = 0) Then
                        erro = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabSOS_SATISFACAO_QUESTOESSingular")))
                        If Not TransAberta Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                    ' For an update, the existing code parameter selects the row. For an insert no
                    ' such parameter exists, so @@IDENTITY, the last identity value made on this
                    ' connection, points to the new row. Reading TSTAMP back keeps obj ready for
                    ' its next concurrency check.
                    .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM SOS_SATISFACAO_QUESTOES WHERE COD_SATISFACAO_QUESTAO = " & If(obj._CodSatisfacaoQuestao.HasValue, "@COD_SATISFACAO_QUESTAO", "@@IDENTITY")
                    obj._Tstamp = CInt(.ExecuteScalar)

                    SQL = New StringBuilder
                    If Not (obj._CodSatisfacaoQuestao.HasValue) Then
                        ' The identity query takes no parameters, so the collection is cleared
                        ' before the command is reused.
                        .Parameters.Clear()
                        .CommandText = "SELECT @@IDENTITY"
                        obj._CodSatisfacaoQuestao = CInt(.ExecuteScalar)
                    End If

                End With
            End Using

            ' MarcaAtualizacao is given the same transaction as the write, so it is committed or
            ' rolled back together with it.
            Call DBSOSAtualizacao.MarcaAtualizacao(BOSOSAtualizacao.eSOSTipoAtualizacao.SatisfacaoQuestoes, Trans)

            If Not TransAberta Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' For either of these two error numbers, the message says the record already exists
            ' and names the NOME column as one that cannot repeat. Any other SQL error gets the
            ' generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                erro = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabSOS_SATISFACAO_QUESTOESSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmSatisfacaoQuestoesColNOME"))), ex)
            Else
                erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabSOS_SATISFACAO_QUESTOESSingular")), ex)
            End If
            ' Trans.Connection is Nothing once a transaction has completed, so a rollback is tried
            ' only while it is still pending. The transaction is disposed either way.
            If Not TransAberta AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw erro
        Catch ex As Exception
            erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabSOS_SATISFACAO_QUESTOESSingular")), ex)
            If Not TransAberta AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw erro
        Finally
            ' Runs on every exit path. A failed insert has its code cleared, even when the
            ' identity was already read before a later step failed, and a self-opened connection
            ' is released.
            If bInsere AndAlso erro IsNot Nothing Then obj._CodSatisfacaoQuestao = Nothing
            If Not TransAberta Then DBControl.ReleaseDBConnection(oConn)
        End Try
        ' Only the zero-rows path reaches this point with a captured error, because both catch
        ' blocks have already thrown.
        If Not (erro Is Nothing) Then Throw erro

    End Sub

    ''' <summary>
    ''' Deletes the row whose code is in obj, inside a transaction, and marks the change through
    ''' MarcaAtualizacao. obj must hold a code: without one, reading .Value fails inside the Try and
    ''' surfaces as the generic removal error. Deleting a row that no longer exists completes
    ''' without an error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOSOSSatisfacaoQuestao, Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlConnection = Nothing
        Dim SQL As StringBuilder
        Dim erro As ApplicationException = Nothing
        Dim TransAberta As Boolean

        If Trans Is Nothing Then
            TransAberta = False
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOS_SATISFACAO_QUESTOESSingular")), ex)
            End Try
        Else
            TransAberta = True
            oConn = Trans.Connection
        End If

        Try
            If Not TransAberta Then Trans = oConn.BeginTransaction

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                With oCmd
                    SQL = New StringBuilder
                    SQL.Append("DELETE FROM SOS_SATISFACAO_QUESTOES ")
                    SQL.Append("WHERE	COD_SATISFACAO_QUESTAO = @COD_SATISFACAO_QUESTAO ")
                    .Parameters.AddWithValue("@COD_SATISFACAO_QUESTAO", obj._CodSatisfacaoQuestao.Value)
                    .CommandText = SQL.ToString
                    .ExecuteNonQuery()

                End With


            End Using

            Call DBSOSAtualizacao.MarcaAtualizacao(BOSOSAtualizacao.eSOSTipoAtualizacao.SatisfacaoQuestoes, Trans)

            If Not TransAberta Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' A SqlException with the SQL_POSSUI_DEPENDENCIAS number gets the dependency message,
            ' and any other SQL error gets the generic removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                erro = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabSOS_SATISFACAO_QUESTOESSingular")), ex)
            Else
                erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabSOS_SATISFACAO_QUESTOESSingular")), ex)
            End If
            If Not TransAberta AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabSOS_SATISFACAO_QUESTOESSingular")), ex)
            If Not TransAberta AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Unlike Salva, the catch blocks here do not throw. The error is held until a self-opened
        ' connection is released at this point, and is then thrown.
        If Not TransAberta Then DBControl.ReleaseDBConnection(oConn)
        If Not (erro Is Nothing) Then Throw erro

    End Sub

    ''' <summary>
    ''' Adds the write parameters from obj. Missing values are sent as NULLs with an explicit type:
    ''' Nothing for ATIVO and ORDEM, and an empty or Nothing NOME, so a blank name is stored as
    ''' NULL.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOSOSSatisfacaoQuestao)

        With oCmd

            ' The code is present only on updates, where both the WHERE clause and the TSTAMP
            ' read-back refer to it.
            If obj._CodSatisfacaoQuestao.HasValue Then
                .Parameters.AddWithValue("@COD_SATISFACAO_QUESTAO", obj._CodSatisfacaoQuestao.Value)
            End If

            If obj._Ativo.HasValue Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If


            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If


            If obj._Ordem.HasValue Then
                .Parameters.AddWithValue("@ORDEM", obj._Ordem.Value)
            Else
                .Parameters.Add("@ORDEM", SqlDbType.Int)
                .Parameters("@ORDEM").Value = DBNull.Value
            End If


        End With

    End Sub

End Class
End Namespace
