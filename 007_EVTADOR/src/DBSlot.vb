' Reads and writes rows of the SLOTS table, each holding a query code, a number, a SQL fragment
' and a dependency text, and copies them into BOSlot objects, DataTables or a DataSet. Every
' public method either runs inside a transaction passed in by the caller, using that transaction's
' connection, or opens its own connection through DBControl and releases it before returning. The
' write methods also begin, commit or roll back their own transaction when none is passed.
' Failures are wrapped in ApplicationException with messages looked up through TeldeRex.ML.Valor.
Imports System.data.SqlClient
Imports System.Text

Public Class DBSlot

    Friend BOCc As Object

    ''' <summary>
    ''' Shared column list for SLOTS under the alias S, with no WHERE clause. Carrega, CarregaAK1
    ''' and the transaction-aware CarregaDT append their own filter, and the trailing space after
    ''' the alias lets that clause be appended directly. These are the five columns CarregaDR reads,
    ''' so dropping one here makes CarregaDR fail on any reader built from this text.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim oSQL As New StringBuilder

        oSQL.Append("SELECT ")
        oSQL.Append("  COD_SLOT ")
        oSQL.Append(" ,COD_QUERY ")
        oSQL.Append(" ,NUMERO ")
        oSQL.Append("	,DEPENDS ")
        oSQL.Append(" ,SQL_PART ")
        oSQL.Append("FROM	SLOTS S ")

        Return oSQL.ToString

    End Function

    ''' <summary>
    ''' Inserts the slot when obj.codslot has no value, otherwise updates its NUMERO, DEPENDS and
    ''' SQL_PART; COD_QUERY is written only on insert. With a caller transaction the work joins it
    ''' and the caller keeps the commit, rollback and connection. Without one, the method commits on
    ''' success, rolls back on failure and always releases its connection. obj is ByRef because a
    ''' successful insert writes the new key back into obj.codslot.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOSlot, Optional Trans As Object = Nothing)

        Dim InsertMode As Boolean
        Dim SQL As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDB As SqlClient.SqlConnection = Nothing
        Dim InTrans As Boolean

        ' Ownership is decided once here: InTrans records whether the caller supplied the
        ' transaction, and every later commit, rollback and connection release checks it.
        If Trans Is Nothing Then
            InTrans = False
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
            End Try
        Else
            InTrans = True
            ' Trans is declared as Object, so Connection is resolved at run time; the caller must
            ' pass an object exposing Connection that SqlCommand also accepts as its Transaction.
            oDB = Trans.Connection
        End If

        Try

            If Not InTrans Then
                Trans = oDB.BeginTransaction
            End If

            Using myProc As New SqlClient.SqlCommand
                With myProc

                    .Connection = oDB

                    .Transaction = Trans

                    SQL = New StringBuilder

                    ' Example: codslot Nothing gives the INSERT and sets InsertMode; codslot 12
                    ' gives the UPDATE with @COD_SLOT = 12, and only that branch adds @COD_SLOT.
                    If Not obj.codslot.HasValue Then
                        InsertMode = True
                        SQL.Append("INSERT INTO Slots( ")
                        SQL.Append("  COD_QUERY ")
                        SQL.Append(" ,NUMERO ")
                        SQL.Append("	,SQL_PART ")
                        SQL.Append(" ,DEPENDS ")
                        SQL.Append(") VALUES ( ")
                        SQL.Append("  @COD_QUERY")
                        SQL.Append(" ,@NUMERO")
                        SQL.Append("	,@SQLPART ")
                        SQL.Append(" ,@DEPENDS ")
                        SQL.Append(") ")

                    Else
                        SQL.Append("UPDATE SLOTS SET")
                        SQL.Append(" NUMERO = @NUMERO ")
                        SQL.Append(" ,DEPENDS = @DEPENDS ")
                        SQL.Append(" ,SQL_PART = @SQLPART ")
                        SQL.Append(" WHERE SLOTS.COD_SLOT = @COD_SLOT ")

                        myProc.Parameters.AddWithValue("@COD_SLOT", obj.codslot)

                    End If

                    ' A nullable code without a value ends up with DBNull as the parameter value,
                    ' so the column receives NULL rather than zero.
                    If obj.codquery.HasValue Then
                        myProc.Parameters.AddWithValue("@COD_QUERY", obj.codquery)
                    Else
                        myProc.Parameters.AddWithValue("@COD_QUERY", SqlDbType.VarChar)
                        myProc.Parameters("@COD_QUERY").Value = DBNull.Value
                    End If

                    If obj.numero.HasValue Then
                        myProc.Parameters.AddWithValue("@NUMERO", obj.numero)
                    Else
                        myProc.Parameters.AddWithValue("@NUMERO", SqlDbType.VarChar)
                        myProc.Parameters("@NUMERO").Value = DBNull.Value
                    End If

                    ' In Visual Basic a Nothing string compares equal to String.Empty, so both
                    ' Nothing and "" take the Else branch and the column receives an empty string,
                    ' never NULL.
                    If obj.sqlpart <> String.Empty Then
                        myProc.Parameters.AddWithValue("@sqlpart", obj.sqlpart)
                    Else
                        myProc.Parameters.Add("@sqlpart", SqlDbType.VarChar)
                        myProc.Parameters("@sqlpart").Value = String.Empty
                    End If

                    If obj.depends <> String.Empty Then
                        myProc.Parameters.AddWithValue("@depends", obj.depends)
                    Else
                        myProc.Parameters.Add("@depends", SqlDbType.VarChar)
                        myProc.Parameters("@depends").Value = String.Empty
                    End If

                    .CommandText = SQL.ToString


                    ' Zero affected rows, for example an update whose COD_SLOT no longer exists,
                    ' is treated as a failure. The error is only recorded; own transactions are
                    ' rolled back here, Exit Try passes through the Finally block, and the
                    ' exception is thrown after the Try.
                    If .ExecuteNonQuery = 0 Then
                        oExcept = New ApplicationException("Não foi possível atualizar os Slots")
                        If Not InTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If

                    ' The identity is read on the same connection and transaction as the insert,
                    ' once the insert parameters are cleared, and becomes obj.codslot.
                    If InsertMode Then
                        .Parameters.Clear()
                        .CommandText = "SELECT @@IDENTITY"
                        obj.codslot = CInt(.ExecuteScalar)
                    End If

                End With
            End Using

            If Not InTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch e As SqlClient.SqlException

            ' Duplicate-key errors, matched by the two constants, get the already-registered
            ' message; every other SQL error gets the generic save message.
            If e.Number = SQL_CHAVE_DUPLICADA Or e.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroJaCadastradoM"), TeldeRex.ML.Valor("TabACESSOSSingular"), String.Empty), e)
            Else
                oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), e)
            End If
            ' A completed SqlTransaction reports no Connection, so Rollback is attempted only
            ' while the transaction is still live; a caller's transaction is never touched.
            If Not InTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oExcept

        Catch ex As Exception
            oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
            If Not InTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oExcept

        Finally
            ' This block runs also while the exceptions thrown by the Catch blocks propagate, so a
            ' failed insert always leaves obj.codslot empty, including one whose identity was
            ' already read.
            If InsertMode AndAlso oExcept IsNot Nothing Then obj.codslot = Nothing

            ' A caller-supplied transaction's connection stays open for the caller.
            If Not InTrans Then
                DBControl.ReleaseDBConnection(oDB)
            End If

        End Try

        ' Reached with an error only through the Exit Try path above, because both Catch blocks
        ' already throw.
        If Not oExcept Is Nothing Then Throw oExcept

    End Sub

    ''' <summary>
    ''' Deletes the row whose COD_SLOT equals obj.codslot, following the same transaction and
    ''' connection ownership rules as Salva. Unlike Salva, a delete that matches no row is not an
    ''' error. Errors are recorded in the Catch blocks and thrown only after the connection has been
    ''' released.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOSlot, Optional Trans As Object = Nothing)

        Dim SQL As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDB As SqlClient.SqlConnection = Nothing
        Dim InTrans As Boolean

        If Trans Is Nothing Then
            InTrans = False
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
            End Try

        Else
            InTrans = True
            oDB = Trans.Connection
        End If

        Try

            If Not InTrans Then
                Trans = oDB.BeginTransaction
            End If

            Using Cmd As New SqlClient.SqlCommand
                With Cmd

                    .Connection = oDB
                    .Transaction = Trans

                    SQL = New StringBuilder
                    SQL.Append("DELETE FROM SLOTS ")
                    SQL.Append("WHERE	COD_SLOT = @COD_SLOT ")

                    .Parameters.AddWithValue("@COD_SLOT", obj.codslot)

                    .CommandText = SQL.ToString

                    ' The affected-row count is ignored, so removing a slot that is already gone
                    ' succeeds silently.
                    .ExecuteNonQuery()

                End With
            End Using

            If Not InTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If


        Catch e As SqlClient.SqlException
            ' SQL_POSSUI_DEPENDENCIAS identifies a delete blocked by dependent rows, which gets
            ' its own message; any other SQL error gets the generic removal message.
            If e.Number = SQL_POSSUI_DEPENDENCIAS Then
                oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDependenciaM"), TeldeRex.ML.Valor("TabACESSOSSingular")), e)
            Else
                oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), e)
            End If
            If Not InTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As Exception
            oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
            If Not InTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        End Try

        ' Release happens after both Catch blocks, so an owned connection is returned before any
        ' recorded error is thrown.
        If Not InTrans Then
            DBControl.ReleaseDBConnection(oDB)
        End If

        If Not oExcept Is Nothing Then Throw oExcept

    End Sub

    ''' <summary>
    ''' Copies the current reader row into obj; the reader must already be positioned on a row by
    ''' Read and expose all columns listed by SqlSelect. Each integer column becomes Nothing when
    ''' the row holds DBNull and the Integer value otherwise.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOSlot)

        If oDR.Item("COD_SLOT") IsNot DBNull.Value Then
            obj._cod_slot = CType(oDR.Item("COD_SLOT"), Integer?)
        Else
            obj._cod_slot = Nothing
        End If

        If oDR.Item("COD_QUERY") IsNot DBNull.Value Then
            obj._cod_query = CType(oDR.Item("COD_QUERY"), Integer?)
        Else
            obj._cod_query = Nothing
        End If

        If oDR.Item("NUMERO") IsNot DBNull.Value Then
            obj._numero = CType(oDR.Item("NUMERO"), Integer?)
        Else
            obj._numero = Nothing
        End If

        If oDR.Item("SQL_PART") IsNot String.Empty Then
            obj.sqlpart = oDR.Item("SQL_PART")
        Else
            obj.sqlpart = String.Empty
        End If

        If oDR.Item("DEPENDS") IsNot String.Empty Then
            obj.depends = oDR.Item("DEPENDS")
        Else
            obj.depends = String.Empty
        End If

    End Sub

    ''' <summary>
    ''' Returns, boxed as Object, the highest NUMERO among the slots of Cod_Query. COALESCE turns
    ''' the empty case into 0: slots numbered 1, 2 and 5 give 5, a query with no slots gives 0.
    ''' </summary>
    Public Shared Function SelectMax(ByVal Cod_Query As Integer, Optional Trans As Object = Nothing) As Object

        Dim SQL As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDB As SqlClient.SqlConnection = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim Max As Integer = 0

        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try

            SQL = New StringBuilder
            SQL.Append("SELECT COALESCE(MAX(NUMERO),0)")
            SQL.Append(" FROM SLOTS ")
            SQL.Append("WHERE COD_QUERY = @COD_QUERY ")
            Using Cmd As New SqlClient.SqlCommand(SQL.ToString, oDB)

                Cmd.Parameters.AddWithValue("@COD_QUERY", Cod_Query)
                ' The command joins the caller's transaction only when one is passed, so it sees
                ' that transaction's uncommitted rows.
                If Not Trans Is Nothing Then Cmd.Transaction = Trans

                Max = System.Convert.ToInt32(Cmd.ExecuteScalar)

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
        End Try

        ' Only an owned connection is released; the error, if any, is thrown afterwards.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oDB)
        End If

        If Not oExcept Is Nothing Then Throw oExcept

        Return Max

    End Function

    ''' <summary>
    ''' Looks up one slot by COD_SLOT and fills obj through CarregaDR. Returns True when a row is
    ''' found; when none is, obj is left untouched and the result is False, not an error.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOSlot, ByVal CodSlot As Integer, Optional Trans As Object = Nothing) As Boolean

        Dim SQL As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDB As SqlClient.SqlConnection = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim Carregou As Boolean = False

        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try

            SQL = New StringBuilder
            SQL.Append(SqlSelect)
            SQL.Append(" WHERE COD_SLOT = @COD_SLOT ")
            Using Cmd As New SqlClient.SqlCommand(SQL.ToString, oDB)

                Cmd.Parameters.AddWithValue("@COD_SLOT", CodSlot)
                If Not Trans Is Nothing Then Cmd.Transaction = Trans

                oDR = Cmd.ExecuteReader

                ' COD_SLOT selects a single row, so only the first Read is needed.
                If oDR.Read Then
                    Carregou = True
                    CarregaDR(oDR, obj)
                End If

                ' The reader is closed inside the Using block, before the command is disposed and
                ' the connection is released or handed back to the caller.
                oDR.Close()

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oDB)
        End If

        If Not oExcept Is Nothing Then Throw oExcept

        Return Carregou

    End Function

    ''' <summary>
    ''' Loads the slot of a (Cod_Query, Numero) pair into obj. Returns True, boxed as Object, when
    ''' one matches; otherwise obj is left untouched.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOSlot, ByVal Cod_Query As Integer, ByVal Numero As Integer, Optional Trans As Object = Nothing) As Object

        Dim SQL As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDB As SqlClient.SqlConnection = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim Carregou As Boolean = False

        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabCENTRAISSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try

            Using Cmd As New SqlClient.SqlCommand
                With Cmd

                    SQL = New StringBuilder
                    SQL.Append(SqlSelect)
                    ' SqlSelect already ends with a space, so this WHERE can be appended without a
                    ' leading one.
                    SQL.Append("WHERE  Cod_Query = @Cod_Query ")
                    SQL.Append(" AND   Numero = @Numero ")
                    .Parameters.AddWithValue("@Cod_Query", Cod_Query)
                    .Parameters.AddWithValue("@Numero", Numero)

                    .CommandText = SQL.ToString
                    .Connection = oDB
                    If Not Trans Is Nothing Then .Transaction = Trans

                    oDR = .ExecuteReader

                    ' Only the first matching row is read; if several rows share the pair, the
                    ' rest are ignored.
                    If oDR.Read Then
                        Carregou = True
                        CarregaDR(oDR, obj)
                    End If

                    oDR.Close()
                    oDR = Nothing

                End With
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabCENTRAISSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oDB)
        End If

        If Not oExcept Is Nothing Then Throw oExcept

        Return Carregou

    End Function

    ''' <summary>
    ''' Returns all slots of Cod_Query as a DataTable with COD_SLOT, NUMERO, DEPENDS and SQL_PART
    ''' but no COD_QUERY column. This overload takes no transaction, so it always opens and releases
    ''' its own connection. A query with no slots yields an empty table, not an error.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Cod_Query As Integer) As DataTable

        Dim SQL As StringBuilder

        Dim oExcept As ApplicationException = Nothing
        Dim oDB As SqlClient.SqlConnection = Nothing
        Dim oDT As New DataTable

        Try
            oDB = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabBAIRROSSingular")), ex)
        End Try

        Try
            Using Cmd As New SqlClient.SqlCommand
                With Cmd

                    SQL = New StringBuilder
                    SQL.Append("  select ")
                    SQL.Append("  COD_SLOT ")
                    SQL.Append(", NUMERO ")
                    SQL.Append(" ,DEPENDS ")
                    SQL.Append(" ,SQL_PART ")
                    SQL.Append(" From SLOTS ")
                    SQL.Append(" Where COD_QUERY = @COD_QUERY ")

                    .CommandText = SQL.ToString
                    .Connection = oDB

                    .Parameters.AddWithValue("@COD_QUERY", Cod_Query)

                    Dim oDA As New SqlClient.SqlDataAdapter(Cmd)
                    ' Fill opens and closes nothing here because the connection from DBControl is
                    ' used as given; the adapter only adds the rows and columns of the result to
                    ' oDT.
                    oDA.Fill(oDT)
                    oDA.Dispose()

                End With
            End Using

        Catch ex As Exception
            oExcept = New ApplicationException("Erro ao carregar os Slots", ex)
        End Try

        DBControl.ReleaseDBConnection(oDB)

        If Not oExcept Is Nothing Then Throw oExcept

        Return oDT
    End Function

    ''' <summary>
    ''' Returns all slots of Cod_Query as a DataTable carrying the full SqlSelect column list,
    ''' including COD_QUERY, inside the caller's transaction when one is passed.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Cod_Query As Integer, Optional ByVal nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As DataTable

        Dim SQL As StringBuilder

        Dim oExcept As ApplicationException = Nothing
        Dim oDB As SqlClient.SqlConnection = Nothing
        Dim oDT As New DataTable

        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabBAIRROSSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try
            Using Cmd As New SqlClient.SqlCommand
                With Cmd

                    SQL = New StringBuilder
                    SQL.Append(SqlSelect)
                    ' The s prefix refers to the alias S declared by SqlSelect; changing that
                    ' alias breaks this filter.
                    SQL.Append(" Where  s.Cod_Query = @Cod_Query ")

                    .CommandText = SQL.ToString
                    .Connection = oDB

                    .Parameters.AddWithValue("@Cod_Query", Cod_Query)
                    If Not Trans Is Nothing Then .Transaction = Trans

                    oDT = New DataTable
                    Dim oDA As New SqlClient.SqlDataAdapter(Cmd)
                    oDA.Fill(oDT)
                    oDA.Dispose()

                End With
            End Using

        Catch ex As Exception
            oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabPARAMETROSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oDB)
        End If

        If Not oExcept Is Nothing Then Throw oExcept

        Return oDT
    End Function

    ''' <summary>
    ''' Returns the slots of Cod_Query in a DataSet. SqlDataAdapter.Fill creates one table in it,
    ''' named Table by default, with COD_QUERY, NUMERO, SQL_PART and DEPENDS but not COD_SLOT.
    ''' </summary>
    Public Shared Function CarregaDS(ByVal Cod_Query As Integer, Optional ByVal nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As DataSet

        Dim SQL As StringBuilder

        Dim oExcept As ApplicationException = Nothing
        Dim oDB As SqlClient.SqlConnection = Nothing

        Dim oDT As New DataTable
        Dim oDS As New DataSet

        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabBAIRROSSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try
            Using Cmd As New SqlClient.SqlCommand
                With Cmd

                    SQL = New StringBuilder
                    SQL.Append("select	")
                    SQL.Append(" COD_QUERY ")
                    SQL.Append(", NUMERO ")
                    SQL.Append(" ,SQL_PART ")
                    SQL.Append(" ,DEPENDS ")
                    SQL.Append(" From SLOTS  ")
                    SQL.Append("Where  COD_QUERY = @COD_QUERY ")

                    .CommandText = SQL.ToString
                    .Connection = oDB

                    .Parameters.AddWithValue("@COD_QUERY", Cod_Query)
                    If Not Trans Is Nothing Then .Transaction = Trans

                    oDT = New DataTable
                    Dim oDA As New SqlClient.SqlDataAdapter(Cmd)
                    ' The DataSet, not oDT, receives the rows, so callers read them from
                    ' oDS.Tables(0).
                    oDA.Fill(oDS)
                    oDA.Dispose()

                End With
            End Using

        Catch ex As Exception
            oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabPARAMETROSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oDB)
        End If

        If Not oExcept Is Nothing Then Throw oExcept

        Return oDS

    End Function

End Class
