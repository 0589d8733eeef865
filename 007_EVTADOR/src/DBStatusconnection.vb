' Reads, filters, writes and deletes rows of the StatusConnection_IICON table, keyed by
' IICON_AccountNumber, for BOStatusconnection objects. Carrega builds its query from SqlSelect
' plus a key condition and copies the row into the object through CarregaDR, while MontaFiltros
' appends optional conditions to a query and command built elsewhere. Salva and Remove each run
' one statement, either inside a transaction the caller passes or inside one they begin and then
' commit or roll back themselves. When no transaction is given, each public method gets its own
' connection from DBControl and releases it before returning, and failures reach the caller
' wrapped in an ApplicationException.
Option Explicit On
Imports TeldeRex

Public Class DBStatusconnection

    Friend BOStatusconnection As Object

    ''' <summary>
    ''' Returns True and fills obj when a row with the given account number exists, and returns
    ''' False with obj left as it was when none does. A passed Trans must be a SqlTransaction: its
    ''' connection is reused and left open, whereas without one a connection is obtained here and
    ''' released at the end.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOStatusconnection, ByVal IiconAccountnumber As System.Int32, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim DBConnection As System.Data.SqlClient.SqlConnection = Nothing
        Dim Cmd As System.Text.StringBuilder
        Dim AppEx As System.ApplicationException = Nothing
        Dim DR As System.Data.SqlClient.SqlDataReader = Nothing
        Dim ReturnBoolean As Boolean = False

        If Trans Is Nothing Then
            Try
                ' A failure to obtain the connection is thrown at once, since there is nothing to
                ' release yet.
                DBConnection = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex1 As System.Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabStatusConnection_IICONSingular")), ex1)
            End Try
        Else
            ' Trans is typed Object, so Trans.Connection is bound at run time, and the cast fails
            ' if that property does not hold a SqlConnection.
            DBConnection = DirectCast(Trans.Connection, System.Data.SqlClient.SqlConnection)
        End If

        Try
            Cmd = New System.Text.StringBuilder
            ' SqlSelect ends with a space after the table name, so the WHERE clause can be
            ' appended to it directly.
            Cmd.Append(SqlSelect)
            Cmd.Append("WHERE  IICON_AccountNumber = @IICON_AccountNumber ")

            Using oCmd = New System.Data.SqlClient.SqlCommand(Cmd.ToString(), DBConnection)

                oCmd.Parameters.AddWithValue("@IICON_AccountNumber", IiconAccountnumber)

                If Trans IsNot Nothing Then
                    ' SqlClient refuses to run a command on a connection with a pending local
                    ' transaction unless the command is given that transaction.
                    oCmd.Transaction = CType(Trans, System.Data.SqlClient.SqlTransaction)
                End If

                DR = oCmd.ExecuteReader()

                ' Only the first row is read, and any further rows with the same account number
                ' are ignored.
                If DR.Read Then
                    ReturnBoolean = True
                    CarregaDR(DR, obj)

                End If

                DR.Close()
            End Using

        Catch ex As System.Exception
            ' The error is kept in AppEx instead of being thrown here, so the connection below is
            ' released before the exception leaves the method. The reader is closed here because
            ' the Close inside the Using may not have been reached.
            DBControl.FechaDataReader(DR)
            AppEx = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabStatusConnection_IICONSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(DBConnection)
        End If
        ' Because the wrapped error is thrown only after the release step, the caller's
        ' transaction stays untouched and an own connection is never left held.
        If AppEx IsNot Nothing Then Throw AppEx

        Return ReturnBoolean
    End Function


    ''' <summary>
    ''' Appends one condition for each filter value that is set, using WHERE for the first and AND
    ''' for the rest. bWhere is shared ByRef, so a WHERE already written by the caller, or earlier
    ''' in this call, is not repeated, and the caller learns whether one now exists. A Nothing
    ''' filter adds nothing and leaves bWhere unchanged.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroStatusconnection, ByRef sb As System.Text.StringBuilder, ByRef oCmd As System.Data.SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then

            If Filtro.IiconAccountnumber.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' Every condition qualifies its column with P, so the statement being extended
                ' must give the table that alias.
                sb.Append("	P.IICON_AccountNumber = @IiconAccountnumber ")
                oCmd.Parameters.AddWithValue("@IiconAccountnumber", Filtro.IiconAccountnumber.Value)

            End If

            If Filtro.IiconAccountnumberI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.IICON_AccountNumber >= @IiconAccountnumberI ")
                oCmd.Parameters.AddWithValue("@IiconAccountnumberI", Filtro.IiconAccountnumberI.Value)

            End If

            If Filtro.IiconAccountnumberF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.IICON_AccountNumber <= @IiconAccountnumberF ")
                oCmd.Parameters.AddWithValue("@IiconAccountnumberF", Filtro.IiconAccountnumberF.Value)

            End If

            If Filtro.IiconStatusconnection.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.IICON_StatusConnection = @IiconStatusconnection ")
                oCmd.Parameters.AddWithValue("@IiconStatusconnection", Filtro.IiconStatusconnection.Value)

            End If

            If Filtro.IiconStatusconnectionI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.IICON_StatusConnection >= @IiconStatusconnectionI ")
                oCmd.Parameters.AddWithValue("@IiconStatusconnectionI", Filtro.IiconStatusconnectionI.Value)

            End If

            If Filtro.IiconStatusconnectionF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.IICON_StatusConnection <= @IiconStatusconnectionF ")
                oCmd.Parameters.AddWithValue("@IiconStatusconnectionF", Filtro.IiconStatusconnectionF.Value)

            End If

            If Filtro.IiconTimestatus.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.IICON_TimeStatus = @IiconTimestatus ")
                oCmd.Parameters.AddWithValue("@IiconTimestatus", Filtro.IiconTimestatus.Value)

            End If

            If Filtro.IiconTimestatusI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.IICON_TimeStatus >= @IiconTimestatusI ")
                oCmd.Parameters.AddWithValue("@IiconTimestatusI", Filtro.IiconTimestatusI.Value)

            End If

            If Filtro.IiconTimestatusF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.IICON_TimeStatus <= @IiconTimestatusF ")
                oCmd.Parameters.AddWithValue("@IiconTimestatusF", Filtro.IiconTimestatusF.Value)

            End If


        End If
    End Sub

    ''' <summary>
    ''' Returns the column list and FROM clause with no WHERE and no table alias, ending in a space
    ''' so that callers can append their own conditions.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New System.Text.StringBuilder
        sb.Append("SELECT	IICON_AccountNumber ")
        sb.Append("	,IICON_StatusConnection ")
        sb.Append("	,IICON_TimeStatus ")
        sb.Append("FROM	StatusConnection_IICON ")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the three columns of the current row into obj's fields, turning DBNull into Nothing.
    ''' The reader must already be on a row, and the columns must hold int, int and datetime values,
    ''' or the CType calls fail.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As System.Data.SqlClient.SqlDataReader, ByRef obj As BOStatusconnection)
        If oDR("IICON_AccountNumber") IsNot DBNull.Value Then
            obj._IiconAccountnumber = CType(oDR("IICON_AccountNumber"), System.Int32?)
        Else
            obj._IiconAccountnumber = Nothing
        End If

        If oDR("IICON_StatusConnection") IsNot DBNull.Value Then
            obj._IiconStatusconnection = CType(oDR("IICON_StatusConnection"), System.Int32?)
        Else
            obj._IiconStatusconnection = Nothing
        End If

        If oDR("IICON_TimeStatus") IsNot DBNull.Value Then
            obj._IiconTimestatus = CType(oDR("IICON_TimeStatus"), System.DateTime?)
        Else
            obj._IiconTimestatus = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Writes obj as a single INSERT or UPDATE, chosen by whether it has an account number. Without
    ''' Trans, the statement runs in a transaction begun, committed or rolled back here; with Trans,
    ''' the caller's transaction and connection are used and left open.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOStatusconnection, Optional ByVal Trans As Object = Nothing)
        Dim DBConnection As System.Data.SqlClient.SqlConnection = Nothing
        Dim Cmd As System.Text.StringBuilder
        Dim AppEx As System.ApplicationException = Nothing
        Dim bExternalTrans As Boolean
        If Trans Is Nothing Then
            bExternalTrans = False

            Try
                DBConnection = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex1 As System.Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabStatusConnection_IICONSingular")), ex1)
            End Try
        Else
            bExternalTrans = True
            DBConnection = DirectCast(Trans.Connection, System.Data.SqlClient.SqlConnection)
        End If

        Try
            ' bExternalTrans is True when the caller passed a transaction. Only a transaction begun
            ' here is committed, rolled back or disposed; the caller's transaction is left for the
            ' caller to finish.
            If Not bExternalTrans Then
                Trans = DBConnection.BeginTransaction()
            End If

            Using oCmd As New System.Data.SqlClient.SqlCommand
                oCmd.Connection = DBConnection
                oCmd.Transaction = CType(Trans, System.Data.SqlClient.SqlTransaction)

                Cmd = New System.Text.StringBuilder
                With oCmd
                    ' No account number means insert, and a value means update of the row with
                    ' that number. On insert, the key parameter is bound to DBNull, so NULL is
                    ' sent for IICON_AccountNumber and nothing is read back into obj.
                    If Not obj._IiconAccountnumber.HasValue Then
                        Cmd.Append("INSERT INTO StatusConnection_IICON( ")
                        Cmd.Append("	IICON_AccountNumber ")
                        Cmd.Append("	,IICON_StatusConnection ")
                        Cmd.Append("	,IICON_TimeStatus ")
                        Cmd.Append(") VALUES ( ")

                        Cmd.Append("	@IICON_AccountNumber ")
                        Cmd.Append("	,@IICON_StatusConnection ")
                        Cmd.Append("	,@IICON_TimeStatus ")
                        Cmd.Append(") ")

                        ' Nulls are added with an explicit SqlDbType and DBNull.Value so that the
                        ' parameter carries the column's type, whereas AddWithValue infers the
                        ' type from the value.
                        .Parameters.Add("@IICON_AccountNumber", System.Data.SqlDbType.Int)
                        .Parameters("@IICON_AccountNumber").Value = DBNull.Value

                    Else
                        Cmd.Append("UPDATE StatusConnection_IICON SET ")
                        Cmd.Append("	IICON_StatusConnection = @IICON_StatusConnection ")
                        Cmd.Append("	,IICON_TimeStatus = @IICON_TimeStatus ")
                        Cmd.Append("WHERE	IICON_AccountNumber = @IICON_AccountNumber ")

                        .Parameters.AddWithValue("@IICON_AccountNumber", obj._IiconAccountnumber.Value)

                    End If

                    If obj._IiconStatusconnection.HasValue Then
                        .Parameters.AddWithValue("@IICON_StatusConnection", obj._IiconStatusconnection.Value)
                    Else
                        .Parameters.Add("@IICON_StatusConnection", System.Data.SqlDbType.Int)
                        .Parameters("@IICON_StatusConnection").Value = DBNull.Value
                    End If

                    If obj._IiconTimestatus.HasValue Then
                        .Parameters.AddWithValue("@IICON_TimeStatus", obj._IiconTimestatus.Value)
                    Else
                        .Parameters.Add("@IICON_TimeStatus", System.Data.SqlDbType.DateTime)
                        .Parameters("@IICON_TimeStatus").Value = DBNull.Value
                    End If

                    .CommandText = Cmd.ToString
                    ' Zero affected rows become an error. For example, updating account 42 when no
                    ' row 42 exists rolls back an own transaction, Exit Try skips the commit,
                    ' Finally releases the connection, and the check after End Try throws. With a
                    ' caller's transaction nothing is rolled back here.
                    If .ExecuteNonQuery = 0 Then
                        AppEx = New System.ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabStatusConnection_IICONSingular")))
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If

                End With
            End Using

            If Not bExternalTrans Then
                ' Only a transaction begun here is committed, and only once the statement has
                ' affected at least one row.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing

            End If

        Catch ex As System.Data.SqlClient.SqlException
            ' Either duplicate-key error number selects the already-registered message, which gets
            ' String.Empty as its second format argument, and any other SQL error selects the
            ' generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                AppEx = New System.ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabStatusConnection_IICONSingular"), String.Empty), ex)
            Else
                AppEx = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabStatusConnection_IICONSingular")), ex)
            End If

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' A SqlTransaction's Connection is Nothing once it has completed, so Rollback is
                ' attempted only on a transaction still open, while Dispose and the reset happen
                ' either way.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            ' Thrown from inside the Catch, but Finally still runs first and releases an own
            ' connection.
            Throw AppEx

        Catch ex As System.Exception
            AppEx = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabStatusConnection_IICONSingular")), ex)

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw AppEx
        Finally
            If Not bExternalTrans Then
                ' Only a connection obtained here is released, because a caller's connection
                ' belongs to its transaction.
                DBControl.ReleaseDBConnection(DBConnection)
            End If
        End Try

        ' AppEx is still set here only on the zero-rows path, since both catches throw directly.
        If AppEx IsNot Nothing Then Throw AppEx
    End Sub

    ''' <summary>
    ''' Deletes the row whose IICON_AccountNumber equals obj's, using the same transaction and
    ''' connection handling as Salva. obj._IiconAccountnumber must have a value when this is called.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOStatusconnection, Optional ByVal Trans As Object = Nothing)
        Dim DBConnection As System.Data.SqlClient.SqlConnection = Nothing
        Dim Cmd As System.Text.StringBuilder
        Dim AppEx As System.ApplicationException = Nothing
        Dim bExternalTrans As Boolean
        If Trans Is Nothing Then
            bExternalTrans = False

            Try
                DBConnection = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex1 As System.Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabStatusConnection_IICONSingular")), ex1)
            End Try
        Else
            bExternalTrans = True
            DBConnection = DirectCast(Trans.Connection, System.Data.SqlClient.SqlConnection)
        End If

        Try
            If Not bExternalTrans Then
                Trans = DBConnection.BeginTransaction()
            End If

            Using oCmd As New System.Data.SqlClient.SqlCommand
                oCmd.Connection = DBConnection
                oCmd.Transaction = CType(Trans, System.Data.SqlClient.SqlTransaction)

                With oCmd
                    Cmd = New System.Text.StringBuilder

                    Cmd.Append("DELETE FROM StatusConnection_IICON ")
                    Cmd.Append("WHERE	IICON_AccountNumber = @IICON_AccountNumber ")
                    .Parameters.AddWithValue("@IICON_AccountNumber", obj._IiconAccountnumber.Value)

                    .CommandText = Cmd.ToString
                    ' The affected-row count is ignored, so deleting an account number that has no
                    ' row completes without error.
                    .ExecuteNonQuery()

                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As System.Data.SqlClient.SqlException
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then        'Ocorre quando existe dependencia FK
                AppEx = New System.ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabStatusConnection_IICONSingular")), ex)
            Else
                AppEx = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabStatusConnection_IICONSingular")), ex)
            End If

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As System.Exception
            ' Any non-SQL failure gets the generic removal message, and an own transaction is
            ' rolled back as in the SQL branch.
            AppEx = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabStatusConnection_IICONSingular")), ex)

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Finally
            If Not bExternalTrans Then
                DBControl.ReleaseDBConnection(DBConnection)
            End If
        End Try

        ' Unlike Salva, the catches here only record AppEx. It is thrown after Finally, when an
        ' own transaction has already been rolled back and an own connection released.
        If AppEx IsNot Nothing Then Throw AppEx
    End Sub

End Class
