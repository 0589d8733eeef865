' Loads, lists, saves and deletes rows of the PROCESSOS table for BOProcesso objects through
' ADO.NET SQL Server commands. Carrega and CarregaArray both start from the column list built by
' SqlSelect, add WHERE conditions (a fixed Cod test, or the optional clauses from MontaFiltros),
' and copy each row into an object through CarregaDR. Salva and Remove run their statement inside
' a transaction they open themselves, unless the caller passes one in Trans; in that case they
' reuse its connection and leave commit or rollback to the caller. Errors are wrapped in
' ApplicationException and raised only after any connection the method acquired itself has been
' released. A connection taken from Trans is never released here.
Imports TeldeRex

Public Class DBProcesso

    Friend BOProcesso As Object

    ''' <summary>
    ''' Fills obj from the row whose Cod matches and returns True. When no row matches, it returns
    ''' False and leaves obj untouched. With Trans set, the query runs on that transaction's
    ''' connection and command, so it sees the transaction's uncommitted changes. Otherwise a
    ''' connection for obj.CurrentDB is taken here and released before returning.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOProcesso, ByVal Cod As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim Sql As System.Text.StringBuilder
        Dim Ex As ApplicationException = Nothing
        Dim DR As SqlClient.SqlDataReader = Nothing
        Dim bAchou As Boolean = False
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch exConexao As Exception
                ' A connection failure is thrown at once; nothing has been acquired yet, so there
                ' is nothing to release.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPROCESSOSSingular")), exConexao)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Sql = New System.Text.StringBuilder
            Sql.Append(DBProcesso.SqlSelect())
            ' SqlSelect ends with the FROM clause and a trailing space, so this condition can be
            ' appended directly.
            Sql.Append("WHERE  Cod = @Cod ")
            Using CMD As New SqlClient.SqlCommand(Sql.ToString, Conn)
                CMD.Parameters.AddWithValue("@Cod", Cod)
                If Not Trans Is Nothing Then CMD.Transaction = Trans
                DR = CMD.ExecuteReader
                ' Only the first row is read; any further matches are ignored.
                If DR.Read() Then
                    bAchou = True
                    DBProcesso.CarregaDR(DR, obj)
                End If
                DR.Close()
            End Using
        Catch ex1 As Exception
            ' The error is stored in Ex rather than thrown, so the connection release below still
            ' runs before it is raised.
            DBControl.FechaDataReader(DR)
            Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPROCESSOSSingular")), ex1)
        End Try

        ' Only a connection opened by this method is released; a caller's transaction keeps its
        ' connection.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)

        If Not Ex Is Nothing Then
            Throw Ex
        End If

        Return bAchou


    End Function

    ''' <summary>
    ''' Returns every row matching Filtro as an array, which is empty when nothing matches. An
    ''' nMaxReg of zero or less means no row limit. Without Trans, it always reads from
    ''' eDatabases.Producao, because there is no object whose CurrentDB could be used.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroProcesso, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOProcesso()

        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim Sql As System.Text.StringBuilder
        Dim Ex As ApplicationException = Nothing
        Dim DR As SqlClient.SqlDataReader = Nothing
        Dim bTemFiltro As Boolean = False
        Dim BOs As New ArrayList
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch exConexao As Exception
                Throw New ApplicationException("Processo: Erro durante a conexão com o banco de dados. ", exConexao)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            'Monta comando SQL
            Using CMD As New SqlClient.SqlCommand
                Dim bdProcesso As BOProcesso
                Sql = New System.Text.StringBuilder
                Sql.Append(DBProcesso.SqlSelect())
                If nMaxReg > 0 Then
                    ' Example: nMaxReg = 50 turns the opening SELECT into SELECT TOP 50. The base
                    ' query contains the word SELECT only once, so only that occurrence changes.
                    Sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                ' bTemFiltro starts False because SqlSelect has no WHERE clause, so the first
                ' condition MontaFiltros adds opens one.
                DBProcesso.MontaFiltros(Filtro, Sql, CMD, bTemFiltro)
                CMD.CommandText = Sql.ToString
                CMD.Connection = Conn
                If Not Trans Is Nothing Then CMD.Transaction = Trans

                DR = CMD.ExecuteReader
                'Varrendo resultado
                While DR.Read()
                    bdProcesso = New BOProcesso
                    DBProcesso.CarregaDR(DR, bdProcesso)
                    BOs.Add(bdProcesso)
                End While
                DR.Close()
                DR = Nothing
            End Using

            'Tratamento de erro
        Catch ex1 As Exception
            DBControl.FechaDataReader(DR)
            ' An exception whose message contains the text PROCESSOS is not stored, so the method
            ' returns the objects read before the failure instead of raising an error.
            If ex1.Message.IndexOf("PROCESSOS") < 0 Then
                Ex = New ApplicationException("Erro durante a carga do array de Processo. ", ex1)
            End If
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)

        If Not Ex Is Nothing Then
            Throw Ex
        End If

        ' ToArray with the element type yields a typed BOProcesso array, which CType can then
        ' convert.
        Return CType(BOs.ToArray(GetType(BOProcesso)), BOProcesso())

    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroProcesso, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            If Filtro.Cod.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.Cod = @Cod ")
                oCmd.Parameters.AddWithValue("@Cod", Filtro.Cod.Value)
            End If

            If Filtro.CodI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.Cod >= @CodI ")
                oCmd.Parameters.AddWithValue("@CodI", Filtro.CodI.Value)
            End If

            If Filtro.CodF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.Cod <= @CodF ")
                oCmd.Parameters.AddWithValue("@CodF", Filtro.CodF.Value)
            End If

            ' VB string comparison treats Nothing as equal to String.Empty, so an unset Descricao
            ' adds no condition. The value is passed to LIKE as given, so any wildcards must
            ' already be in it.
            If Filtro.Descricao <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.Descricao LIKE @Descricao ")
                oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
            End If

            If Filtro.Logar.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.Logar = @Logar ")
                oCmd.Parameters.AddWithValue("@Logar", Filtro.Logar.Value)
            End If

            ' Ts, TsI and TsF are compared with the raw P.TS column, while SqlSelect returns TS
            ' cast to INT.
            If Filtro.Ts.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TS = @Ts ")
                oCmd.Parameters.AddWithValue("@Ts", Filtro.Ts.Value)
            End If

            If Filtro.TsI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TS >= @TsI ")
                oCmd.Parameters.AddWithValue("@TsI", Filtro.TsI.Value)
            End If

            If Filtro.TsF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TS <= @TsF ")
                oCmd.Parameters.AddWithValue("@TsF", Filtro.TsF.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Column list shared by both readers. TS is cast to INT, so CarregaDR reads an integer, and
    ''' MontaFiltros conditions refer to the alias P. The text ends with a space so callers can
    ''' append WHERE directly.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sql As New System.Text.StringBuilder
        sql.Append("SELECT	Cod ")
        sql.Append("	,Descricao ")
        sql.Append("	,Logar ")
        sql.Append("	,CAST(TS AS INT) AS TS ")
        sql.Append("FROM	PROCESSOS P ")
        Return sql.ToString
    End Function

    ''' <summary>
    ''' Copies one reader row into obj's fields, mapping DBNull to Nothing, except Descricao, which
    ''' becomes String.Empty. Salva writes an empty Descricao back as NULL, so a NULL survives a
    ''' load-and-save round trip.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOProcesso)

        If oDR("Cod") IsNot DBNull.Value Then
            obj._Cod = oDR("Cod")
        Else
            obj._Cod = Nothing
        End If

        If oDR("Descricao") IsNot DBNull.Value Then
            obj._Descricao = CType(oDR("Descricao"), String)
        Else
            obj._Descricao = String.Empty
        End If

        If oDR("Logar") IsNot DBNull.Value Then
            obj._Logar = oDR("Logar")
        Else
            obj._Logar = Nothing
        End If

        If oDR("TS") IsNot DBNull.Value Then
            obj._Ts = oDR("TS")
        Else
            obj._Ts = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Inserts obj when _Cod is Nothing; otherwise it updates the row with that Cod, writing
    ''' Descricao, Logar and TS. Without Trans, the work runs in a transaction opened, committed or
    ''' rolled back here. With Trans, the caller's transaction is used and left open. For a new row,
    ''' obj._Cod is set from the generated identity and cleared again if the save fails.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOProcesso, Optional ByVal Trans As Object = Nothing)
        Dim bNovo As Boolean
        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim Sql As System.Text.StringBuilder
        Dim Ex As ApplicationException = Nothing
        Dim bTransExterna As Boolean
        If Trans Is Nothing Then
            bTransExterna = False
            Try
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch exConexao As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPROCESSOSSingular")), exConexao)
            End Try
        Else
            bTransExterna = True
            Conn = Trans.Connection
        End If
        Try
            ' Trans is declared As Object, so this assignment and the later Commit, Rollback and
            ' Dispose calls are late-bound.
            If Not bTransExterna Then Trans = Conn.BeginTransaction

            Using CMD As New SqlClient.SqlCommand
                CMD.Connection = Conn
                CMD.Transaction = Trans
                Sql = New System.Text.StringBuilder

                With CMD
                    If obj._Cod Is Nothing Then
                        bNovo = True
                        Sql.Append("INSERT INTO PROCESSOS( ")
                        Sql.Append("	Descricao ")
                        Sql.Append("	,Logar ")
                        Sql.Append("	,TS ")
                        Sql.Append(") VALUES ( ")
                        Sql.Append("	@Descricao ")
                        Sql.Append("	,@Logar ")
                        Sql.Append("	,@TS ")
                        Sql.Append(") ")
                    Else
                        Sql.Append("UPDATE PROCESSOS SET ")
                        Sql.Append("	Descricao = @Descricao ")
                        Sql.Append("	,Logar = @Logar ")
                        Sql.Append("	,TS = @TS ")
                        Sql.Append("WHERE	Cod = @Cod ")
                        .Parameters.AddWithValue("@Cod", obj._Cod.Value)
                    End If

                    ' Empty or Nothing text is written as NULL rather than an empty string. Logar
                    ' and TS below likewise become NULL when unset, each with an explicit
                    ' SqlDbType.
                    If obj._Descricao <> String.Empty Then
                        .Parameters.AddWithValue("@Descricao", obj._Descricao)
                    Else
                        .Parameters.Add("@Descricao", SqlDbType.VarChar)
                        .Parameters("@Descricao").Value = DBNull.Value
                    End If
                    If Not obj._Logar Is Nothing Then
                        .Parameters.AddWithValue("@Logar", obj._Logar.Value)
                    Else
                        .Parameters.Add("@Logar", SqlDbType.Bit)
                        .Parameters("@Logar").Value = DBNull.Value
                    End If
                    If Not obj._Ts Is Nothing Then
                        .Parameters.AddWithValue("@TS", obj._Ts.Value)
                    Else
                        .Parameters.Add("@TS", SqlDbType.Timestamp)
                        .Parameters("@TS").Value = DBNull.Value
                    End If

                    .CommandText = Sql.ToString

                    ' Zero affected rows, as when an UPDATE finds no row with that Cod, rolls back
                    ' an own transaction. The jump to T leaves the Try, which still runs Finally,
                    ' so the connection is released before Ex is thrown at T.
                    If .ExecuteNonQuery = 0 Then
                        Ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabPROCESSOSSingular")))
                        If Not bTransExterna Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        GoTo T
                    End If
                End With


                If bNovo Then
                    ' The INSERT parameters are cleared before the command is reused. SELECT
                    ' @@IDENTITY on the same connection and transaction then returns the key just
                    ' generated; for example, 42 becomes obj._Cod.
                    CMD.Parameters.Clear()
                    CMD.CommandText = "SELECT @@IDENTITY"
                    obj._Cod = CInt(CMD.ExecuteScalar)
                End If

            End Using
            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
            GoTo T
        Catch ex1 As SqlClient.SqlException
            ' Duplicate-key error numbers get the already-registered message; any other SQL error
            ' gets the general save message.
            If ex1.Number = SQL_CHAVE_DUPLICADA Or ex1.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                Ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabPROCESSOSSingular"), String.Empty), ex1)
            Else
                Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPROCESSOSSingular")), ex1)
            End If
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                ' Rollback is skipped when Connection is Nothing, which a SqlTransaction reports
                ' once it has been committed or rolled back; Dispose still runs.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw Ex
        Catch ex2 As Exception
            Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPROCESSOSSingular")), ex2)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw Ex
        Finally
            ' A failed insert sets _Cod back to Nothing, so the object still counts as new and a
            ' retry inserts again.
            If bNovo AndAlso Ex IsNot Nothing Then obj._Cod = Nothing
            If Not bTransExterna Then
                DBControl.ReleaseDBConnection(Conn)
            End If
        End Try
T:
        If Not Ex Is Nothing Then
            Throw Ex
        End If
    End Sub
    ''' <summary>
    ''' Deletes the row with obj._Cod, inside an own transaction unless Trans is given. The affected
    ''' row count is not checked, so a Cod with no row finishes without error. A _Cod of Nothing
    ''' makes the .Value access throw inside the Try, and that failure is reported as a removal
    ''' error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOProcesso, Optional ByVal Trans As Object = Nothing)

        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim Sql As System.Text.StringBuilder
        Dim Ex As ApplicationException = Nothing
        Dim bTransExterna As Boolean
        If Trans Is Nothing Then
            bTransExterna = False
            Try
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch exConexao As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPROCESSOSSingular")), exConexao)
            End Try
        Else
            bTransExterna = True
            Conn = Trans.Connection
        End If
        Try
            If Not bTransExterna Then Trans = Conn.BeginTransaction

            Using CMD As New SqlClient.SqlCommand
                CMD.Connection = Conn
                CMD.Transaction = Trans
                With CMD
                    Sql = New System.Text.StringBuilder
                    Sql.Append("DELETE FROM PROCESSOS ")
                    Sql.Append("WHERE	Cod = @Cod ")
                    .Parameters.AddWithValue("@Cod", obj._Cod.Value)
                    .CommandText = Sql.ToString

                    .ExecuteNonQuery()
                End With

            End Using

            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch Ex1 As SqlClient.SqlException
            ' Error number SQL_POSSUI_DEPENDENCIAS gets the dependency message; other SQL errors
            ' get the general removal message. Unlike in Salva, the error is not thrown here but
            ' after the connection release below.
            If Ex1.Number = SQL_POSSUI_DEPENDENCIAS Then
                Ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabPROCESSOSSingular")), Ex1)
            Else
                Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPROCESSOSSingular")), Ex1)
            End If

            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch Ex2 As Exception
            Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPROCESSOSSingular")), Ex2)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' This release runs for every outcome, because neither catch rethrows.
        If Not bTransExterna Then
            DBControl.ReleaseDBConnection(Conn)
        End If
        If Not Ex Is Nothing Then
            Throw Ex
        End If
    End Sub

End Class
