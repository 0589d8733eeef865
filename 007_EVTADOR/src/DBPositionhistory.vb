' Reads and writes rows of the PositionHistory_IIPOS table for BOPositionhistory objects through
' shared methods. SqlSelect supplies the common column list; Carrega and CarregaUltima append
' their own WHERE clause to it and hand the first row to CarregaDR, which copies each column into
' the object's fields. Salva inserts or updates from those same fields, and Remove deletes by id,
' while MontaFiltros turns a FiltroPositionhistory into parameterised conditions for queries
' assembled elsewhere. Each public method takes an optional transaction: without one it gets and
' releases its own connection through DBControl, and with one it borrows the transaction's
' connection and leaves commit, rollback and release to the caller. Failures surface as
' ApplicationException, with message text from ML.Valor and the original exception as inner
' exception.
Imports System.Data.SqlClient
Imports TeldeRex

Public Class DBPositionhistory
    Friend BOPositionhistory As Object

    ''' <summary>
    ''' Loads the row whose IIPOS_ID equals IiposId into obj and returns True. When no row matches
    ''' it returns False and obj keeps its previous field values. Without Trans, obj must not be
    ''' Nothing, because obj.CurrentDB is passed to DBControl.GetDBConnection.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOPositionhistory, ByVal IiposId As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As System.Text.StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim Ret As Boolean = False
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                ' A connection failure is thrown at once, since there is no connection to release
                ' yet.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPositionHistory_IIPOSSingular")), ex)
            End Try
        Else
            ' With a transaction, the query runs on the caller's connection. The command must also
            ' be enlisted in that transaction, because SqlCommand refuses to run on a connection
            ' that has a pending local transaction unless its Transaction is set.
            oConn = Trans.Connection
        End If
        Try
            sSQL = New System.Text.StringBuilder
            sSQL.Append(SqlSelect())
            sSQL.Append(    "WHERE  IIPOS_ID = @IIPOS_ID ")
            Using oCmd As New SqlClient.SqlCommand(sSQL.ToString, oConn)
                oCmd.Parameters.AddWithValue("@IIPOS_ID", IiposId)
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader()
                ' Only the first row is read, so if the id somehow matched several rows, just one
                ' would be loaded.
                If oDR.Read() Then
                    Ret = True
                    Call CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' The error is stored instead of thrown, so the connection release below still runs;
            ' it is rethrown only after that release.
            DBControl.FechaDataReader(oDR)
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPositionHistory_IIPOSSingular")), ex)
        End Try
        ' Only a connection this method opened itself is released; a borrowed one stays with the
        ' transaction's owner.
        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(oConn)
        End If
        If Not objException Is Nothing Then Throw objException
        Return Ret
    End Function

    ''' <summary>
    ''' Loads a row by device address. If several rows share the address, only the latest one by
    ''' position time, then by id, is loaded, and the rest are ignored.
    ''' </summary>
    Public Shared Function CarregaUltima(ByRef obj As BOPositionhistory, ByVal IiposMctaddress As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As System.Text.StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim Ret As Boolean = False
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPositionHistory_IIPOSSingular")), ex)
            End Try
        Else
            ' Same ownership rule as in Carrega: a borrowed connection is neither opened nor
            ' released here.
            oConn = Trans.Connection
        End If
        Try
            sSQL = New System.Text.StringBuilder
            sSQL.Append(SqlSelect())
            sSQL.Append(    "WHERE  IIPOS_Mctaddress = @IiposMctaddress ")
            ' Ties on time fall back to the higher id. For example, two rows at the same time with
            ' ids 7 and 9 give 9. SQL Server sorts NULL times lowest, so with DESC, rows without a
            ' time come last and are chosen only when no dated row exists.
            sSQL.Append(    "ORDER BY IIPOS_TimePosition DESC, IIPOS_ID DESC ")
            Using oCmd As New SqlClient.SqlCommand(sSQL.ToString, oConn)
                oCmd.Parameters.AddWithValue("@IiposMctaddress", IiposMctaddress)
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader()
                ' No TOP is used, so the query can return every row for the address; only the
                ' first is read, and closing the reader discards the rest.
                If oDR.Read() Then
                    Ret = True
                    Call CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPositionHistory_IIPOSSingular")), ex)
        End Try
        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(oConn)
        End If
        If Not objException Is Nothing Then Throw objException
        Return Ret
    End Function

    ''' <summary>
    ''' Appends one condition per filter value that is set, in a fixed column order, and adds a
    ''' matching parameter to oCmd for each. bWhere is ByRef so a caller that already wrote a WHERE
    ''' can pass True to get AND instead, and it reads True afterwards if anything was added. A
    ''' Nothing filter adds nothing and leaves bWhere unchanged.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroPositionhistory, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            With Filtro
                ' Each block uses the same pattern: the first condition opens with WHERE, and each
                ' later one joins with AND. For example, IiposId = 5 and IiposTimepositionI set,
                ' with bWhere False, yield WHERE P.IIPOS_ID = @IiposId AND P.IIPOS_TimePosition >=
                ' @IiposTimepositionI.
                If .IiposAccountnumber.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' Columns are qualified with the alias P, so the query this is appended to
                    ' must name the table P. SqlSelect gives no such alias.
                    sb.Append(  "	P.IIPOS_AccountNumber = @IiposAccountnumber ")
                    oCmd.Parameters.AddWithValue("@IiposAccountnumber", .IiposAccountnumber.Value)
                End If
                If .IiposAccountnumberI.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(  "	P.IIPOS_AccountNumber >= @IiposAccountnumberI ")
                    oCmd.Parameters.AddWithValue("@IiposAccountnumberI", .IiposAccountnumberI.Value)
                End If
                If .IiposAccountnumberF.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(  "	P.IIPOS_AccountNumber <= @IiposAccountnumberF ")
                    oCmd.Parameters.AddWithValue("@IiposAccountnumberF", .IiposAccountnumberF.Value)
                End If
                If .IiposExternalsensoralarm.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(  "	P.IIPOS_ExternalSensorAlarm = @IiposExternalsensoralarm ")
                    oCmd.Parameters.AddWithValue("@IiposExternalsensoralarm", .IiposExternalsensoralarm.Value)
                End If
                If .IiposExternalsensoralarmI.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(  "	P.IIPOS_ExternalSensorAlarm >= @IiposExternalsensoralarmI ")
                    oCmd.Parameters.AddWithValue("@IiposExternalsensoralarmI", .IiposExternalsensoralarmI.Value)
                End If
                If .IiposExternalsensoralarmF.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(  "	P.IIPOS_ExternalSensorAlarm <= @IiposExternalsensoralarmF ")
                    oCmd.Parameters.AddWithValue("@IiposExternalsensoralarmF", .IiposExternalsensoralarmF.Value)
                End If
                If .IiposId.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(  "	P.IIPOS_ID = @IiposId ")
                    oCmd.Parameters.AddWithValue("@IiposId", .IiposId.Value)
                End If
                If .IiposIdI.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(  "	P.IIPOS_ID >= @IiposIdI ")
                    oCmd.Parameters.AddWithValue("@IiposIdI", .IiposIdI.Value)
                End If
                If .IiposIdF.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(  "	P.IIPOS_ID <= @IiposIdF ")
                    oCmd.Parameters.AddWithValue("@IiposIdF", .IiposIdF.Value)
                End If
                ' In Visual Basic, a Nothing string compares equal to String.Empty, so both an
                ' unset and an empty landmark skip this condition.
                If .IiposLandmark <> String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' The value is passed to LIKE as given, with no wildcards added. Without % or
                    ' _ in the text, this behaves as an equality test.
                    sb.Append(  "	P.IIPOS_Landmark LIKE @IiposLandmark ")
                    oCmd.Parameters.AddWithValue("@IiposLandmark", .IiposLandmark)
                End If
                If .IiposMctaddress.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(  "	P.IIPOS_MctAddress = @IiposMctaddress ")
                    oCmd.Parameters.AddWithValue("@IiposMctaddress", .IiposMctaddress.Value)
                End If
                If .IiposMctaddressI.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(  "	P.IIPOS_MctAddress >= @IiposMctaddressI ")
                    oCmd.Parameters.AddWithValue("@IiposMctaddressI", .IiposMctaddressI.Value)
                End If
                If .IiposMctaddressF.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(  "	P.IIPOS_MctAddress <= @IiposMctaddressF ")
                    oCmd.Parameters.AddWithValue("@IiposMctaddressF", .IiposMctaddressF.Value)
                End If
                If .IiposMctname <> String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(  "	P.IIPOS_MctName LIKE @IiposMctname ")
                    oCmd.Parameters.AddWithValue("@IiposMctname", .IiposMctname)
                End If
                ' An exact match compares the full date and time, so a value carrying a time of
                ' day matches only rows stored at that same instant.
                If .IiposTimeposition.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(  "	P.IIPOS_TimePosition = @IiposTimeposition ")
                    oCmd.Parameters.AddWithValue("@IiposTimeposition", .IiposTimeposition.Value)
                End If
                If .IiposTimepositionI.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(  "	P.IIPOS_TimePosition >= @IiposTimepositionI ")
                    oCmd.Parameters.AddWithValue("@IiposTimepositionI", .IiposTimepositionI.Value)
                End If
                If .IiposTimepositionF.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(  "	P.IIPOS_TimePosition <= @IiposTimepositionF ")
                    oCmd.Parameters.AddWithValue("@IiposTimepositionF", .IiposTimepositionF.Value)
                End If
                If .IiposVehicleignition.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(  "	P.IIPOS_VehicleIgnition = @IiposVehicleignition ")
                    oCmd.Parameters.AddWithValue("@IiposVehicleignition", .IiposVehicleignition.Value)
                End If
                If .IiposVehicleignitionI.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(  "	P.IIPOS_VehicleIgnition >= @IiposVehicleignitionI ")
                    oCmd.Parameters.AddWithValue("@IiposVehicleignitionI", .IiposVehicleignitionI.Value)
                End If
                If .IiposVehicleignitionF.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(  "	P.IIPOS_VehicleIgnition <= @IiposVehicleignitionF ")
                    oCmd.Parameters.AddWithValue("@IiposVehicleignitionF", .IiposVehicleignitionF.Value)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Returns the column list that CarregaDR reads by name. The trailing space after the table
    ''' name lets callers append WHERE or ORDER BY text directly.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sSQL As New System.Text.StringBuilder
        sSQL.Append("SELECT	IIPOS_AccountNumber ")
        sSQL.Append(    "	,IIPOS_ExternalSensorAlarm ")
        sSQL.Append(    "	,IIPOS_ID ")
        sSQL.Append(    "	,IIPOS_Landmark ")
        sSQL.Append(    "	,IIPOS_MctAddress ")
        sSQL.Append(    "	,IIPOS_MctName ")
        sSQL.Append(    "	,IIPOS_TimePosition ")
        sSQL.Append(    "	,IIPOS_VehicleIgnition ")
        sSQL.Append(    "FROM	PositionHistory_IIPOS ")
        Return sSQL.ToString
    End Function

    ''' <summary>
    ''' Expects a reader already positioned on a row by Read, with all eight columns present;
    ''' indexing a missing column name on SqlDataReader throws. Values go straight into obj's
    ''' underscore fields.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOPositionhistory)
        If oDR("IIPOS_AccountNumber") IsNot DBNull.Value Then
            ' Each nullable numeric column becomes Nothing when the database holds NULL, so
            ' HasValue on the field tells whether the column had a value.
            obj._IiposAccountnumber = CType(oDR("IIPOS_AccountNumber"), Integer?)
        Else
            obj._IiposAccountnumber = Nothing
        End If
        If oDR("IIPOS_ExternalSensorAlarm") IsNot DBNull.Value Then
            obj._IiposExternalsensoralarm = CType(oDR("IIPOS_ExternalSensorAlarm"), Integer?)
        Else
            obj._IiposExternalsensoralarm = Nothing
        End If
        If oDR("IIPOS_ID") IsNot DBNull.Value Then
            obj._IiposId = CType(oDR("IIPOS_ID"), Integer?)
        Else
            obj._IiposId = Nothing
        End If
        ' NULL text becomes String.Empty rather than Nothing. Salva writes an empty string back as
        ' NULL, so the two states stay equivalent across a load and save.
        If oDR("IIPOS_Landmark") IsNot DBNull.Value Then
            obj._IiposLandmark = CStr(oDR("IIPOS_Landmark"))
        Else
            obj._IiposLandmark = String.Empty
        End If
        If oDR("IIPOS_MctAddress") IsNot DBNull.Value Then
            obj._IiposMctaddress = CType(oDR("IIPOS_MctAddress"), Integer?)
        Else
            obj._IiposMctaddress = Nothing
        End If
        If oDR("IIPOS_MctName") IsNot DBNull.Value Then
            obj._IiposMctname = CStr(oDR("IIPOS_MctName"))
        Else
            obj._IiposMctname = String.Empty
        End If
        If oDR("IIPOS_TimePosition") IsNot DBNull.Value Then
            ' IIPOS_TimePosition is read as a date, matching the DateTime type Salva uses when it
            ' writes NULL.
            obj._IiposTimeposition = CType(oDR("IIPOS_TimePosition"), Date?)
        Else
            obj._IiposTimeposition = Nothing
        End If
        If oDR("IIPOS_VehicleIgnition") IsNot DBNull.Value Then
            obj._IiposVehicleignition = CType(oDR("IIPOS_VehicleIgnition"), Integer?)
        Else
            obj._IiposVehicleignition = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Inserts obj when _IiposId has no value; otherwise it updates the row with that id. After a
    ''' successful insert, obj._IiposId holds the new identity. An update that affects no row raises
    ''' an ApplicationException.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOPositionhistory, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As System.Text.StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim bTransExterna As Boolean
        Dim bInsert As Boolean
        If Trans Is Nothing Then
            bTransExterna = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPositionHistory_IIPOSSingular")), ex)
            End Try
        Else
            bTransExterna = True
            oConn = Trans.Connection
        End If
        Try
            ' An own transaction is begun here so the insert and the identity read that follows
            ' share it, and a failure between them rolls both back.
            If Not bTransExterna Then Trans = oConn.BeginTransaction()
            Using oCmd As New SqlClient.SqlCommand()
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                sSQL = New System.Text.StringBuilder
                With oCmd
                    ' The presence of an id is the only thing that decides between insert and
                    ' update. A new object must therefore leave _IiposId as Nothing.
                    If Not obj._IiposId.HasValue Then
                        bInsert = True
                        sSQL.Append("INSERT INTO PositionHistory_IIPOS( ")
                        sSQL.Append(        "	IIPOS_AccountNumber ")
                        sSQL.Append(        "	,IIPOS_ExternalSensorAlarm ")
                        sSQL.Append(        "	,IIPOS_Landmark ")
                        sSQL.Append(        "	,IIPOS_MctAddress ")
                        sSQL.Append(        "	,IIPOS_MctName ")
                        sSQL.Append(        "	,IIPOS_TimePosition ")
                        sSQL.Append(        "	,IIPOS_VehicleIgnition ")
                        sSQL.Append(") VALUES ( ")
                        sSQL.Append(        "	@IIPOS_AccountNumber ")
                        sSQL.Append(        "	,@IIPOS_ExternalSensorAlarm ")
                        sSQL.Append(        "	,@IIPOS_Landmark ")
                        sSQL.Append(        "	,@IIPOS_MctAddress ")
                        sSQL.Append(        "	,@IIPOS_MctName ")
                        sSQL.Append(        "	,@IIPOS_TimePosition ")
                        sSQL.Append(        "	,@IIPOS_VehicleIgnition ")
                        sSQL.Append(") ")
                    Else
                        sSQL.Append("UPDATE PositionHistory_IIPOS SET ")
                        sSQL.Append(        "	IIPOS_AccountNumber = @IIPOS_AccountNumber ")
                        sSQL.Append(        "	,IIPOS_ExternalSensorAlarm = @IIPOS_ExternalSensorAlarm ")
                        sSQL.Append(        "	,IIPOS_Landmark = @IIPOS_Landmark ")
                        sSQL.Append(        "	,IIPOS_MctAddress = @IIPOS_MctAddress ")
                        sSQL.Append(        "	,IIPOS_MctName = @IIPOS_MctName ")
                        sSQL.Append(        "	,IIPOS_TimePosition = @IIPOS_TimePosition ")
                        sSQL.Append(        "	,IIPOS_VehicleIgnition = @IIPOS_VehicleIgnition ")
                        sSQL.Append("WHERE	IIPOS_ID = @IIPOS_ID ")
                        ' The id appears only in the WHERE clause of the update, never in the
                        ' insert column list, because the database assigns it on insert.
                        .Parameters.AddWithValue("@IIPOS_ID", obj._IiposId.Value)
                    End If
                    If obj._IiposAccountnumber.HasValue Then
                        .Parameters.AddWithValue("@IIPOS_AccountNumber", obj._IiposAccountnumber.Value)
                    Else
                        ' A null value is sent as DBNull with an explicit SqlDbType, since
                        ' AddWithValue cannot infer a parameter type from DBNull.
                        .Parameters.Add("@IIPOS_AccountNumber", SqlDbType.Int)
                        .Parameters("@IIPOS_AccountNumber").Value = DBNull.Value
                    End If
                    If obj._IiposExternalsensoralarm.HasValue Then
                        .Parameters.AddWithValue("@IIPOS_ExternalSensorAlarm", obj._IiposExternalsensoralarm.Value)
                    Else
                        .Parameters.Add("@IIPOS_ExternalSensorAlarm", SqlDbType.Int)
                        .Parameters("@IIPOS_ExternalSensorAlarm").Value = DBNull.Value
                    End If
                    ' A Nothing or empty string is stored as NULL, mirroring how CarregaDR reads
                    ' NULL text back as String.Empty.
                    If obj._IiposLandmark <> String.Empty Then
                        .Parameters.AddWithValue("@IIPOS_Landmark", obj._IiposLandmark)
                    Else
                        .Parameters.Add("@IIPOS_Landmark", SqlDbType.VarChar)
                        .Parameters("@IIPOS_Landmark").Value = DBNull.Value
                    End If
                    If obj._IiposMctaddress.HasValue Then
                        .Parameters.AddWithValue("@IIPOS_MctAddress", obj._IiposMctaddress.Value)
                    Else
                        .Parameters.Add("@IIPOS_MctAddress", SqlDbType.Int)
                        .Parameters("@IIPOS_MctAddress").Value = DBNull.Value
                    End If
                    If obj._IiposMctname <> String.Empty Then
                        .Parameters.AddWithValue("@IIPOS_MctName", obj._IiposMctname)
                    Else
                        .Parameters.Add("@IIPOS_MctName", SqlDbType.VarChar)
                        .Parameters("@IIPOS_MctName").Value = DBNull.Value
                    End If
                    If obj._IiposTimeposition.HasValue Then
                        .Parameters.AddWithValue("@IIPOS_TimePosition", obj._IiposTimeposition.Value)
                    Else
                        .Parameters.Add("@IIPOS_TimePosition", SqlDbType.DateTime)
                        .Parameters("@IIPOS_TimePosition").Value = DBNull.Value
                    End If
                    If obj._IiposVehicleignition.HasValue Then
                        .Parameters.AddWithValue("@IIPOS_VehicleIgnition", obj._IiposVehicleignition.Value)
                    Else
                        .Parameters.Add("@IIPOS_VehicleIgnition", SqlDbType.Int)
                        .Parameters("@IIPOS_VehicleIgnition").Value = DBNull.Value
                    End If
                    .CommandText = sSQL.ToString
                    ' Zero affected rows means no row had this id at update time. For example,
                    ' saving id 42 after another session deleted it stores an error, rolls back an
                    ' own transaction, and jumps to TrataExit to throw it.
                    If .ExecuteNonQuery = 0 Then
                        objException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabPositionHistory_IIPOSSingular")))
                        If Not bTransExterna Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Leaving the Try block by GoTo still runs the Finally block, so the
                        ' connection is released and an insert's id reset happens before the throw
                        ' at TrataExit.
                        GoTo TrataExit
                    End If
                End With
                If bInsert Then
                    ' The insert parameters are cleared and the same command is reused. This keeps
                    ' the identity query on the same connection and transaction as the insert.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    ' CInt fails if the scalar is DBNull. The catch below would then report a save
                    ' error and clear the id.
                    obj._IiposId = CInt(oCmd.ExecuteScalar)
                End If
            End Using
            ' A caller-supplied transaction is never committed here; the row becomes permanent
            ' only when the caller commits.
            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' Duplicate-key errors get a distinct message; every other SqlException is reported as
            ' a generic save failure.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                objException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabPositionHistory_IIPOSSingular"), String.Empty), ex)
            Else
                objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPositionHistory_IIPOSSingular")), ex)
            End If
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                ' The Connection check avoids calling Rollback on a transaction the server has
                ' already ended, where SqlTransaction.Connection is null.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' The Finally block runs before this exception leaves the method.
            Throw objException
        Catch ex As Exception
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPositionHistory_IIPOSSingular")), ex)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw objException
        Finally
            ' Undoes the id assignment on any failed insert. For example, if the commit throws
            ' after the identity was read, the object returns to having no id, so a retry inserts
            ' again instead of updating a row that was rolled back.
            If bInsert AndAlso objException IsNot Nothing Then obj._IiposId = Nothing
            If Not bTransExterna Then
                Call DBControl.ReleaseDBConnection(oConn)
            End If
        End Try
' Reached after normal completion or through the GoTo from the zero-rows case. objException is set
' only in the latter case.
TrataExit:
        If Not objException Is Nothing Then
            Throw objException
        End If
    End Sub

    ''' <summary>
    ''' Deletes the row whose id is obj._IiposId. If the id has no value, reading .Value throws
    ''' inside the Try, and it is reported as a removal error after any own transaction is rolled
    ''' back.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOPositionhistory, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As System.Text.StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim bTransExterna As Boolean
        If Trans Is Nothing Then
            bTransExterna = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPositionHistory_IIPOSSingular")), ex)
            End Try
        Else
            bTransExterna = True
            oConn = Trans.Connection
        End If

        Try
            If Not bTransExterna Then Trans = oConn.BeginTransaction()
            Using oCmd As New SqlClient.SqlCommand()
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                With oCmd
                    sSQL = New System.Text.StringBuilder
                    sSQL.Append("DELETE FROM PositionHistory_IIPOS ")
                    sSQL.Append("WHERE	IIPOS_ID = @IIPOS_ID ")
                    .Parameters.AddWithValue("@IIPOS_ID", obj._IiposId.Value)
                    .CommandText = sSQL.ToString
                    ' The affected-row count is not examined, so deleting an id that no longer
                    ' exists completes without an error.
                    .ExecuteNonQuery()
                End With
            End Using
            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' A dependency error from the database gets its own message; any other SqlException is
            ' reported as a generic removal failure.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                objException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabPositionHistory_IIPOSSingular")), ex)
            Else
                objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPositionHistory_IIPOSSingular")), ex)
            End If
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPositionHistory_IIPOSSingular")), ex)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Unlike Salva, errors here are stored rather than rethrown inside the catch, so this
        ' release runs first and the exception is thrown afterwards.
        If Not bTransExterna Then
            Call DBControl.ReleaseDBConnection(oConn)
        End If
        If Not objException Is Nothing Then
            Throw objException
        End If
    End Sub

End Class
