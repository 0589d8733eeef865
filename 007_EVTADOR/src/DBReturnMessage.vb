' Reads and writes rows of the ReturnMessage_IIRTN table. Each row is identified by account
' number, GRMN and MctAddres together. Carrega loads one row into a BOReturnmessage, CarregaDT
' loads a filtered set into a DataTable, Salva inserts or updates, Remove deletes, and
' UltimoHorario returns an account's latest message time. Every public method takes an optional
' transaction. Without one, the method gets a connection from GetDBConnection and returns it
' through ReleaseDBConnection. With one, it works on the transaction's connection and leaves
' commit, rollback and release to the caller. SqlSelect supplies the shared column list that
' CarregaDR maps back onto the object, and MontaFiltros turns a FiltroReturnmessage into WHERE
' conditions.
Imports SAPHPBO.BOControl
Imports TeldeRex

Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' Every method is Shared and builds its own command, so calls share nothing but the connection or
''' transaction a caller passes in.
''' </summary>
Public Class DBReturnmessage
	Friend BOReturnmessage As Object
	''' <summary>
	''' Looks up one row by its three key values and copies it into obj through CarregaDR. Returns
	''' True when a row was found. Returns False and leaves obj unchanged when no row matches.
	''' Failures are raised as ApplicationException with a localized message and the original error
	''' as inner exception.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOReturnmessage, ByVal IirtnAccountnumber As Integer, ByVal IirtnGrmn As Integer, ByVal IirtnMctaddres As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim cn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim Carregou As Boolean = False

		' With no transaction the method owns the connection, and it must release it on every path
		' below.
		If (Trans Is Nothing) Then
			Try
				cn = GetDBConnection(obj.CurrentDB)
			Catch ex1 As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabReturnMessage_IIRTNSingular")), ex1)
			End Try
		Else
			' Trans is declared as Object, so Connection is resolved late. The caller's connection
			' is reused and is not released here.
			cn = Trans.Connection
		End If

		Try

			sb = New StringBuilder
			' SqlSelect is used here without the P alias, so the key conditions use bare column
			' names.
			sb.Append(SqlSelect)
			sb.Append("WHERE  IIRTN_AccountNumber = @IIRTN_AccountNumber ")
			sb.Append("AND  IIRTN_GRMN = @IIRTN_GRMN ")
			sb.Append("AND  IIRTN_MctAddres = @IIRTN_MctAddres ")

			Using oCmd As New SqlCommand(sb.ToString, cn)
				oCmd.Parameters.AddWithValue("@IIRTN_AccountNumber", IirtnAccountnumber)
				oCmd.Parameters.AddWithValue("@IIRTN_GRMN", IirtnGrmn)
				oCmd.Parameters.AddWithValue("@IIRTN_MctAddres", IirtnMctaddres)

				' A command on a connection with an open transaction must be enlisted in it,
				' otherwise SqlClient refuses to execute it.
				If (Not Trans Is Nothing) Then
					oCmd.Transaction = Trans
				End If

				dr = oCmd.ExecuteReader
				' Only the first row returned is mapped. If several rows shared the same three key
				' values, the rest would be ignored.
				If dr.Read Then
					Carregou = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
			End Using

		Catch ex1 As Exception
			' A failure can leave the reader open. It is closed first, because the connection
			' cannot be released or reused while a reader is open on it.
			Call FechaDataReader(dr)
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabReturnMessage_IIRTNSingular")), ex1)
		End Try

		' The connection is released before any stored error is rethrown, so a failed load does
		' not leave an owned connection open.
		If (Trans Is Nothing) Then
			Call ReleaseDBConnection(cn)
		End If

		If Not (ex Is Nothing) Then
			Throw ex
		End If

		Return Carregou
	End Function
	''' <summary>
	''' Appends one condition per filled filter value to sb and adds the matching parameter to oCmd.
	''' bWhere is shared with the caller: the first condition writes WHERE and sets it to True, and
	''' later ones write AND. A caller that already wrote a WHERE passes True. The conditions
	''' reference the alias P, so the caller must alias the table as P.
	''' </summary>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroReturnmessage, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		' A Nothing filter adds no conditions, and the query then returns every row.
		If Not Filtro Is Nothing Then
			If Filtro.IirtnAccountnumber.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' Each condition gets its own parameter name, so an exact value and a range on the
				' same column can be combined without clashing.
				sb.Append("	P.IIRTN_AccountNumber = @IirtnAccountnumber ")
				oCmd.Parameters.AddWithValue("@IirtnAccountnumber", Filtro.IirtnAccountnumber.Value)
			End If
			If Filtro.IirtnAccountnumberI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_AccountNumber >= @IirtnAccountnumberI ")
				oCmd.Parameters.AddWithValue("@IirtnAccountnumberI", Filtro.IirtnAccountnumberI.Value)
			End If
			If Filtro.IirtnAccountnumberF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_AccountNumber <= @IirtnAccountnumberF ")
				oCmd.Parameters.AddWithValue("@IirtnAccountnumberF", Filtro.IirtnAccountnumberF.Value)
			End If
			If Filtro.IirtnBinarydatatype.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_BinaryDatatype = @IirtnBinarydatatype ")
				oCmd.Parameters.AddWithValue("@IirtnBinarydatatype", Filtro.IirtnBinarydatatype.Value)
			End If
			If Filtro.IirtnBinarydatatypeI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_BinaryDatatype >= @IirtnBinarydatatypeI ")
				oCmd.Parameters.AddWithValue("@IirtnBinarydatatypeI", Filtro.IirtnBinarydatatypeI.Value)
			End If
			If Filtro.IirtnBinarydatatypeF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_BinaryDatatype <= @IirtnBinarydatatypeF ")
				oCmd.Parameters.AddWithValue("@IirtnBinarydatatypeF", Filtro.IirtnBinarydatatypeF.Value)
			End If
			If Filtro.IirtnExternalsensoralarm.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_ExternalSensorAlarm = @IirtnExternalsensoralarm ")
				oCmd.Parameters.AddWithValue("@IirtnExternalsensoralarm", Filtro.IirtnExternalsensoralarm.Value)
			End If
			If Filtro.IirtnExternalsensoralarmI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_ExternalSensorAlarm >= @IirtnExternalsensoralarmI ")
				oCmd.Parameters.AddWithValue("@IirtnExternalsensoralarmI", Filtro.IirtnExternalsensoralarmI.Value)
			End If
			If Filtro.IirtnExternalsensoralarmF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_ExternalSensorAlarm <= @IirtnExternalsensoralarmF ")
				oCmd.Parameters.AddWithValue("@IirtnExternalsensoralarmF", Filtro.IirtnExternalsensoralarmF.Value)
			End If
			If Filtro.IirtnGrmn.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_GRMN = @IirtnGrmn ")
				oCmd.Parameters.AddWithValue("@IirtnGrmn", Filtro.IirtnGrmn.Value)
			End If
			If Filtro.IirtnGrmnI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_GRMN >= @IirtnGrmnI ")
				oCmd.Parameters.AddWithValue("@IirtnGrmnI", Filtro.IirtnGrmnI.Value)
			End If
			If Filtro.IirtnGrmnF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_GRMN <= @IirtnGrmnF ")
				oCmd.Parameters.AddWithValue("@IirtnGrmnF", Filtro.IirtnGrmnF.Value)
			End If
			' In VB, a string compared with String.Empty treats Nothing as empty, so both an unset
			' and an empty Landmark skip this condition.
			If Filtro.IirtnLandmark <> String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' The value is passed to LIKE unchanged and no wildcards are added. A value
				' without % or _ therefore matches only rows equal to it.
				sb.Append("	P.IIRTN_Landmark LIKE @IirtnLandmark ")
				oCmd.Parameters.AddWithValue("@IirtnLandmark", Filtro.IirtnLandmark)
			End If
			If Filtro.IirtnMacronumber.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_MacroNumber = @IirtnMacronumber ")
				oCmd.Parameters.AddWithValue("@IirtnMacronumber", Filtro.IirtnMacronumber.Value)
			End If
			If Filtro.IirtnMacronumberI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_MacroNumber >= @IirtnMacronumberI ")
				oCmd.Parameters.AddWithValue("@IirtnMacronumberI", Filtro.IirtnMacronumberI.Value)
			End If
			If Filtro.IirtnMacronumberF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_MacroNumber <= @IirtnMacronumberF ")
				oCmd.Parameters.AddWithValue("@IirtnMacronumberF", Filtro.IirtnMacronumberF.Value)
			End If
			If Filtro.IirtnMacroversion.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_MacroVersion = @IirtnMacroversion ")
				oCmd.Parameters.AddWithValue("@IirtnMacroversion", Filtro.IirtnMacroversion.Value)
			End If
			If Filtro.IirtnMacroversionI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_MacroVersion >= @IirtnMacroversionI ")
				oCmd.Parameters.AddWithValue("@IirtnMacroversionI", Filtro.IirtnMacroversionI.Value)
			End If
			If Filtro.IirtnMacroversionF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_MacroVersion <= @IirtnMacroversionF ")
				oCmd.Parameters.AddWithValue("@IirtnMacroversionF", Filtro.IirtnMacroversionF.Value)
			End If
			If Filtro.IirtnMctaddres.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_MctAddres = @IirtnMctaddres ")
				oCmd.Parameters.AddWithValue("@IirtnMctaddres", Filtro.IirtnMctaddres.Value)
			End If
			If Filtro.IirtnMctaddresI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_MctAddres >= @IirtnMctaddresI ")
				oCmd.Parameters.AddWithValue("@IirtnMctaddresI", Filtro.IirtnMctaddresI.Value)
			End If
			If Filtro.IirtnMctaddresF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_MctAddres <= @IirtnMctaddresF ")
				oCmd.Parameters.AddWithValue("@IirtnMctaddresF", Filtro.IirtnMctaddresF.Value)
			End If
			If Filtro.IirtnMessagetime.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_MessageTime = @IirtnMessagetime ")
				oCmd.Parameters.AddWithValue("@IirtnMessagetime", Filtro.IirtnMessagetime.Value)
			End If
			If Filtro.IirtnMessagetimeI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_MessageTime > @IirtnMessagetimeI ")
				oCmd.Parameters.AddWithValue("@IirtnMessagetimeI", Filtro.IirtnMessagetimeI.Value)
			End If
			If Filtro.IirtnMessagetimeF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_MessageTime <= @IirtnMessagetimeF ")
				oCmd.Parameters.AddWithValue("@IirtnMessagetimeF", Filtro.IirtnMessagetimeF.Value)
			End If
			If Filtro.IirtnMsgpriority.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_MsgPriority = @IirtnMsgpriority ")
				oCmd.Parameters.AddWithValue("@IirtnMsgpriority", Filtro.IirtnMsgpriority.Value)
			End If
			If Filtro.IirtnMsgpriorityI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_MsgPriority >= @IirtnMsgpriorityI ")
				oCmd.Parameters.AddWithValue("@IirtnMsgpriorityI", Filtro.IirtnMsgpriorityI.Value)
			End If
			If Filtro.IirtnMsgpriorityF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_MsgPriority <= @IirtnMsgpriorityF ")
				oCmd.Parameters.AddWithValue("@IirtnMsgpriorityF", Filtro.IirtnMsgpriorityF.Value)
			End If
			If Filtro.IirtnMsgsubtype.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_MsgSubtype = @IirtnMsgsubtype ")
				oCmd.Parameters.AddWithValue("@IirtnMsgsubtype", Filtro.IirtnMsgsubtype.Value)
			End If
			If Filtro.IirtnMsgsubtypeI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_MsgSubtype >= @IirtnMsgsubtypeI ")
				oCmd.Parameters.AddWithValue("@IirtnMsgsubtypeI", Filtro.IirtnMsgsubtypeI.Value)
			End If
			If Filtro.IirtnMsgsubtypeF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_MsgSubtype <= @IirtnMsgsubtypeF ")
				oCmd.Parameters.AddWithValue("@IirtnMsgsubtypeF", Filtro.IirtnMsgsubtypeF.Value)
			End If
			' Same rule as Landmark: an empty or unset MsgTag adds no condition, and a set value
			' goes to LIKE with whatever wildcards the caller included.
			If Filtro.IirtnMsgtag <> String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_MsgTag LIKE @IirtnMsgtag ")
				oCmd.Parameters.AddWithValue("@IirtnMsgtag", Filtro.IirtnMsgtag)
			End If
			If Filtro.IirtnPositiontime.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_PositionTime = @IirtnPositiontime ")
				oCmd.Parameters.AddWithValue("@IirtnPositiontime", Filtro.IirtnPositiontime.Value)
			End If
			If Filtro.IirtnPositiontimeI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_PositionTime >= @IirtnPositiontimeI ")
				oCmd.Parameters.AddWithValue("@IirtnPositiontimeI", Filtro.IirtnPositiontimeI.Value)
			End If
			If Filtro.IirtnPositiontimeF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_PositionTime <= @IirtnPositiontimeF ")
				oCmd.Parameters.AddWithValue("@IirtnPositiontimeF", Filtro.IirtnPositiontimeF.Value)
			End If
			If Filtro.IirtnReplygfmn.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_ReplyGFMN = @IirtnReplygfmn ")
				oCmd.Parameters.AddWithValue("@IirtnReplygfmn", Filtro.IirtnReplygfmn.Value)
			End If
			If Filtro.IirtnReplygfmnI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_ReplyGFMN >= @IirtnReplygfmnI ")
				oCmd.Parameters.AddWithValue("@IirtnReplygfmnI", Filtro.IirtnReplygfmnI.Value)
			End If
			If Filtro.IirtnReplygfmnF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_ReplyGFMN <= @IirtnReplygfmnF ")
				oCmd.Parameters.AddWithValue("@IirtnReplygfmnF", Filtro.IirtnReplygfmnF.Value)
			End If
			' IirtnText follows the same LIKE rule. The caller decides between exact and pattern
			' matching by including wildcards or not.
			If Filtro.IirtnText <> String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_Text LIKE @IirtnText ")
				oCmd.Parameters.AddWithValue("@IirtnText", Filtro.IirtnText)
			End If
			' VehicleIgnition is the last filter. Its exact, lower and upper conditions follow the
			' same WHERE/AND sequence as the others.
			If Filtro.IirtnVehicleignition.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_VehicleIgnition = @IirtnVehicleignition ")
				oCmd.Parameters.AddWithValue("@IirtnVehicleignition", Filtro.IirtnVehicleignition.Value)
			End If
			If Filtro.IirtnVehicleignitionI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_VehicleIgnition >= @IirtnVehicleignitionI ")
				oCmd.Parameters.AddWithValue("@IirtnVehicleignitionI", Filtro.IirtnVehicleignitionI.Value)
			End If
			If Filtro.IirtnVehicleignitionF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IIRTN_VehicleIgnition <= @IirtnVehicleignitionF ")
				oCmd.Parameters.AddWithValue("@IirtnVehicleignitionF", Filtro.IirtnVehicleignitionF.Value)
			End If

		End If
	End Sub
	''' <summary>
	''' Builds the column list shared by Carrega and CarregaDT. The order of the names does not
	''' matter to CarregaDR, which reads each column by name, but every column it reads must appear
	''' here.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New StringBuilder
		' The tab right after SELECT is the marker CarregaDT replaces to insert a TOP clause.
		' Changing this spacing disables the row limit.
		sb.Append("SELECT	IIRTN_AccountNumber ")
		sb.Append("	,IIRTN_BinaryDatatype ")
		sb.Append("	,IIRTN_ExternalSensorAlarm ")
		sb.Append("	,IIRTN_GRMN ")
		sb.Append("	,IIRTN_Landmark ")
		sb.Append("	,IIRTN_MacroNumber ")
		sb.Append("	,IIRTN_MacroVersion ")
		sb.Append("	,IIRTN_MctAddres ")
		sb.Append("	,IIRTN_MessageTime ")
		sb.Append("	,IIRTN_MsgPriority ")
		sb.Append("	,IIRTN_MsgSubtype ")
		sb.Append("	,IIRTN_MsgTag ")
		sb.Append("	,IIRTN_PositionTime ")
		sb.Append("	,IIRTN_ReplyGFMN ")
		sb.Append("	,IIRTN_Text ")
		sb.Append("	,IIRTN_VehicleIgnition ")
		' The text ends after the table name and a space, so a caller can append an alias or a
		' WHERE clause directly.
		sb.Append("FROM	ReturnMessage_IIRTN ")
		Return sb.ToString
	End Function
	''' <summary>
	''' Copies the current reader row into obj's backing fields. A NULL column becomes Nothing for
	''' the Nullable fields and String.Empty for the three text fields. obj therefore never holds
	''' Nothing in Landmark, MsgTag or Text after a load.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOReturnmessage)
		If oDR("IIRTN_AccountNumber") IsNot System.DBNull.Value Then
			obj._IirtnAccountnumber = oDR("IIRTN_AccountNumber")
		Else
			obj._IirtnAccountnumber = Nothing
		End If
		If oDR("IIRTN_BinaryDatatype") IsNot System.DBNull.Value Then
			obj._IirtnBinarydatatype = oDR("IIRTN_BinaryDatatype")
		Else
			obj._IirtnBinarydatatype = Nothing
		End If
		If oDR("IIRTN_ExternalSensorAlarm") IsNot System.DBNull.Value Then
			obj._IirtnExternalsensoralarm = oDR("IIRTN_ExternalSensorAlarm")
		Else
			obj._IirtnExternalsensoralarm = Nothing
		End If
		If oDR("IIRTN_GRMN") IsNot System.DBNull.Value Then
			obj._IirtnGrmn = oDR("IIRTN_GRMN")
		Else
			obj._IirtnGrmn = Nothing
		End If
		' A NULL string is stored as String.Empty. Salva turns an empty string back into NULL, so
		' NULL text columns stay NULL after a load-and-save round trip.
		If oDR("IIRTN_Landmark") IsNot System.DBNull.Value Then
			obj._IirtnLandmark = oDR("IIRTN_Landmark")
		Else
			obj._IirtnLandmark = String.Empty
		End If
		If oDR("IIRTN_MacroNumber") IsNot System.DBNull.Value Then
			obj._IirtnMacronumber = oDR("IIRTN_MacroNumber")
		Else
			obj._IirtnMacronumber = Nothing
		End If
		If oDR("IIRTN_MacroVersion") IsNot System.DBNull.Value Then
			obj._IirtnMacroversion = oDR("IIRTN_MacroVersion")
		Else
			obj._IirtnMacroversion = Nothing
		End If
		If oDR("IIRTN_MctAddres") IsNot System.DBNull.Value Then
			obj._IirtnMctaddres = oDR("IIRTN_MctAddres")
		Else
			obj._IirtnMctaddres = Nothing
		End If
		' The two time columns follow the same rule: a NULL becomes a Date? with no value, and
		' Salva later sends that as a typed DateTime NULL.
		If oDR("IIRTN_MessageTime") IsNot System.DBNull.Value Then
			obj._IirtnMessagetime = oDR("IIRTN_MessageTime")
		Else
			obj._IirtnMessagetime = Nothing
		End If
		If oDR("IIRTN_MsgPriority") IsNot System.DBNull.Value Then
			obj._IirtnMsgpriority = oDR("IIRTN_MsgPriority")
		Else
			obj._IirtnMsgpriority = Nothing
		End If
		If oDR("IIRTN_MsgSubtype") IsNot System.DBNull.Value Then
			obj._IirtnMsgsubtype = oDR("IIRTN_MsgSubtype")
		Else
			obj._IirtnMsgsubtype = Nothing
		End If
		If oDR("IIRTN_MsgTag") IsNot System.DBNull.Value Then
			obj._IirtnMsgtag = oDR("IIRTN_MsgTag")
		Else
			obj._IirtnMsgtag = String.Empty
		End If
		If oDR("IIRTN_PositionTime") IsNot System.DBNull.Value Then
			obj._IirtnPositiontime = oDR("IIRTN_PositionTime")
		Else
			obj._IirtnPositiontime = Nothing
		End If
		If oDR("IIRTN_ReplyGFMN") IsNot System.DBNull.Value Then
			obj._IirtnReplygfmn = oDR("IIRTN_ReplyGFMN")
		Else
			obj._IirtnReplygfmn = Nothing
		End If
		If oDR("IIRTN_Text") IsNot System.DBNull.Value Then
			obj._IirtnText = oDR("IIRTN_Text")
		Else
			obj._IirtnText = String.Empty
		End If
		If oDR("IIRTN_VehicleIgnition") IsNot System.DBNull.Value Then
			obj._IirtnVehicleignition = oDR("IIRTN_VehicleIgnition")
		Else
			obj._IirtnVehicleignition = Nothing
		End If
	End Sub
	''' <summary>
	''' Inserts obj when it has no account number and otherwise updates the row matching its three
	''' key values. With no transaction passed, it opens one of its own and commits it only after
	''' the statement succeeds. Any error becomes an ApplicationException, and an owned transaction
	''' is rolled back first.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOReturnmessage, Optional ByVal Trans As Object = Nothing)
		Dim cn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim bExternalTrans As Boolean

		' bExternalTrans records who owns the transaction. Only an owned transaction is committed
		' or rolled back here, and only an owned connection is released.
		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				cn = GetDBConnection(obj.CurrentDB)
			Catch ex1 As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabReturnMessage_IIRTNSingular")), ex1)
			End Try
		Else
			bExternalTrans = True
			cn = Trans.Connection
		End If

		Try

			If bExternalTrans = False Then
				' The method's own transaction covers just this one statement, so a failure leaves
				' the table as it was.
				Trans = cn.BeginTransaction
			End If
			Using oCmd As New SqlCommand
				oCmd.Connection = cn
				oCmd.Transaction = Trans
				sb = New StringBuilder

				With oCmd
					' A row with no account number is inserted. A row with an account number
					' updates the row with that number, GRMN and MctAddres, the three columns in
					' the WHERE clause.
					If Not obj._IirtnAccountnumber.HasValue Then
						sb.Append("INSERT INTO ReturnMessage_IIRTN( ")
						sb.Append("	IIRTN_AccountNumber ")
						sb.Append("	,IIRTN_BinaryDatatype ")
						sb.Append("	,IIRTN_ExternalSensorAlarm ")
						sb.Append("	,IIRTN_GRMN ")
						sb.Append("	,IIRTN_Landmark ")
						sb.Append("	,IIRTN_MacroNumber ")
						sb.Append("	,IIRTN_MacroVersion ")
						sb.Append("	,IIRTN_MctAddres ")
						sb.Append("	,IIRTN_MessageTime ")
						sb.Append("	,IIRTN_MsgPriority ")
						sb.Append("	,IIRTN_MsgSubtype ")
						sb.Append("	,IIRTN_MsgTag ")
						sb.Append("	,IIRTN_PositionTime ")
						sb.Append("	,IIRTN_ReplyGFMN ")
						sb.Append("	,IIRTN_Text ")
						sb.Append("	,IIRTN_VehicleIgnition ")
						sb.Append(") VALUES ( ")
						sb.Append("	@IIRTN_AccountNumber ")
						sb.Append("	,@IIRTN_BinaryDatatype ")
						sb.Append("	,@IIRTN_ExternalSensorAlarm ")
						sb.Append("	,@IIRTN_GRMN ")
						sb.Append("	,@IIRTN_Landmark ")
						sb.Append("	,@IIRTN_MacroNumber ")
						sb.Append("	,@IIRTN_MacroVersion ")
						sb.Append("	,@IIRTN_MctAddres ")
						sb.Append("	,@IIRTN_MessageTime ")
						sb.Append("	,@IIRTN_MsgPriority ")
						sb.Append("	,@IIRTN_MsgSubtype ")
						sb.Append("	,@IIRTN_MsgTag ")
						sb.Append("	,@IIRTN_PositionTime ")
						sb.Append("	,@IIRTN_ReplyGFMN ")
						sb.Append("	,@IIRTN_Text ")
						sb.Append("	,@IIRTN_VehicleIgnition ")
						sb.Append(") ")
						' The INSERT always sends NULL for IIRTN_AccountNumber. Salva never
						' assigns obj's account number afterwards, so saving the same obj again
						' takes the INSERT path again.
						oCmd.Parameters.Add("@IIRTN_AccountNumber", SqlDbType.Int)
						oCmd.Parameters("@IIRTN_AccountNumber").Value = System.DBNull.Value

					Else
						sb.Append("UPDATE ReturnMessage_IIRTN SET ")
						sb.Append("	IIRTN_BinaryDatatype = @IIRTN_BinaryDatatype ")
						sb.Append("	,IIRTN_ExternalSensorAlarm = @IIRTN_ExternalSensorAlarm ")
						sb.Append("	,IIRTN_Landmark = @IIRTN_Landmark ")
						sb.Append("	,IIRTN_MacroNumber = @IIRTN_MacroNumber ")
						sb.Append("	,IIRTN_MacroVersion = @IIRTN_MacroVersion ")
						sb.Append("	,IIRTN_MessageTime = @IIRTN_MessageTime ")
						sb.Append("	,IIRTN_MsgPriority = @IIRTN_MsgPriority ")
						sb.Append("	,IIRTN_MsgSubtype = @IIRTN_MsgSubtype ")
						sb.Append("	,IIRTN_MsgTag = @IIRTN_MsgTag ")
						sb.Append("	,IIRTN_PositionTime = @IIRTN_PositionTime ")
						sb.Append("	,IIRTN_ReplyGFMN = @IIRTN_ReplyGFMN ")
						sb.Append("	,IIRTN_Text = @IIRTN_Text ")
						sb.Append("	,IIRTN_VehicleIgnition = @IIRTN_VehicleIgnition ")
						sb.Append("WHERE	IIRTN_AccountNumber = @IIRTN_AccountNumber ")
						sb.Append("AND	IIRTN_GRMN = @IIRTN_GRMN ")
						sb.Append("AND	IIRTN_MctAddres = @IIRTN_MctAddres ")
						' In the UPDATE, the account number, GRMN and MctAddres only locate the
						' row and are never changed. Changing a key value on obj makes the UPDATE
						' look for a different row.
						oCmd.Parameters.AddWithValue("@IIRTN_AccountNumber", obj._IirtnAccountnumber.Value)
					End If

					' GRMN and MctAddres are added after the branch because the INSERT stores them
					' and the UPDATE uses them in its WHERE. If either is empty during an UPDATE,
					' the WHERE compares to NULL, matches nothing, and the zero-row check below
					' raises the data-changed error.
					If obj._IirtnGrmn.HasValue Then
						oCmd.Parameters.AddWithValue("@IIRTN_GRMN", obj._IirtnGrmn.Value)
					Else
						oCmd.Parameters.Add("@IIRTN_GRMN", SqlDbType.Int)
						oCmd.Parameters("@IIRTN_GRMN").Value = System.DBNull.Value
					End If

					If obj._IirtnMctaddres.HasValue Then
						oCmd.Parameters.AddWithValue("@IIRTN_MctAddres", obj._IirtnMctaddres.Value)
					Else
						oCmd.Parameters.Add("@IIRTN_MctAddres", SqlDbType.Int)
						oCmd.Parameters("@IIRTN_MctAddres").Value = System.DBNull.Value
					End If

					' Each value column follows one rule. A present value goes in through
					' AddWithValue, and a missing one is added with an explicit SqlDbType and
					' DBNull, so the parameter exists for both statements with a usable type.
					If obj._IirtnBinarydatatype.HasValue Then
						oCmd.Parameters.AddWithValue("@IIRTN_BinaryDatatype", obj._IirtnBinarydatatype.Value)
					Else
						oCmd.Parameters.Add("@IIRTN_BinaryDatatype", SqlDbType.Int)
						oCmd.Parameters("@IIRTN_BinaryDatatype").Value = System.DBNull.Value
					End If

					If obj._IirtnExternalsensoralarm.HasValue Then
						oCmd.Parameters.AddWithValue("@IIRTN_ExternalSensorAlarm", obj._IirtnExternalsensoralarm.Value)
					Else
						oCmd.Parameters.Add("@IIRTN_ExternalSensorAlarm", SqlDbType.Int)
						oCmd.Parameters("@IIRTN_ExternalSensorAlarm").Value = System.DBNull.Value
					End If

					' An empty Landmark is written as NULL, not as an empty string. The same holds
					' for MsgTag and Text below.
					If obj._IirtnLandmark <> String.Empty Then
						oCmd.Parameters.AddWithValue("@IIRTN_Landmark", obj._IirtnLandmark)
					Else
						oCmd.Parameters.Add("@IIRTN_Landmark", SqlDbType.VarChar)
						oCmd.Parameters("@IIRTN_Landmark").Value = System.DBNull.Value
					End If

					If obj._IirtnMacronumber.HasValue Then
						oCmd.Parameters.AddWithValue("@IIRTN_MacroNumber", obj._IirtnMacronumber.Value)
					Else
						oCmd.Parameters.Add("@IIRTN_MacroNumber", SqlDbType.Int)
						oCmd.Parameters("@IIRTN_MacroNumber").Value = System.DBNull.Value
					End If

					If obj._IirtnMacroversion.HasValue Then
						oCmd.Parameters.AddWithValue("@IIRTN_MacroVersion", obj._IirtnMacroversion.Value)
					Else
						oCmd.Parameters.Add("@IIRTN_MacroVersion", SqlDbType.Int)
						oCmd.Parameters("@IIRTN_MacroVersion").Value = System.DBNull.Value
					End If

					If obj._IirtnMessagetime.HasValue Then
						oCmd.Parameters.AddWithValue("@IIRTN_MessageTime", obj._IirtnMessagetime.Value)
					Else
						' The time columns are typed DateTime when NULL. Present values take their
						' type from the Date passed to AddWithValue.
						oCmd.Parameters.Add("@IIRTN_MessageTime", SqlDbType.DateTime)
						oCmd.Parameters("@IIRTN_MessageTime").Value = System.DBNull.Value
					End If

					If obj._IirtnMsgpriority.HasValue Then
						oCmd.Parameters.AddWithValue("@IIRTN_MsgPriority", obj._IirtnMsgpriority.Value)
					Else
						oCmd.Parameters.Add("@IIRTN_MsgPriority", SqlDbType.Int)
						oCmd.Parameters("@IIRTN_MsgPriority").Value = System.DBNull.Value
					End If

					If obj._IirtnMsgsubtype.HasValue Then
						oCmd.Parameters.AddWithValue("@IIRTN_MsgSubtype", obj._IirtnMsgsubtype.Value)
					Else
						oCmd.Parameters.Add("@IIRTN_MsgSubtype", SqlDbType.Int)
						oCmd.Parameters("@IIRTN_MsgSubtype").Value = System.DBNull.Value
					End If

					If obj._IirtnMsgtag <> String.Empty Then
						oCmd.Parameters.AddWithValue("@IIRTN_MsgTag", obj._IirtnMsgtag)
					Else
						oCmd.Parameters.Add("@IIRTN_MsgTag", SqlDbType.VarChar)
						oCmd.Parameters("@IIRTN_MsgTag").Value = System.DBNull.Value
					End If

					If obj._IirtnPositiontime.HasValue Then
						oCmd.Parameters.AddWithValue("@IIRTN_PositionTime", obj._IirtnPositiontime.Value)
					Else
						oCmd.Parameters.Add("@IIRTN_PositionTime", SqlDbType.DateTime)
						oCmd.Parameters("@IIRTN_PositionTime").Value = System.DBNull.Value
					End If

					If obj._IirtnReplygfmn.HasValue Then
						oCmd.Parameters.AddWithValue("@IIRTN_ReplyGFMN", obj._IirtnReplygfmn.Value)
					Else
						oCmd.Parameters.Add("@IIRTN_ReplyGFMN", SqlDbType.Int)
						oCmd.Parameters("@IIRTN_ReplyGFMN").Value = System.DBNull.Value
					End If

					If obj._IirtnText <> String.Empty Then
						oCmd.Parameters.AddWithValue("@IIRTN_Text", obj._IirtnText)
					Else
						oCmd.Parameters.Add("@IIRTN_Text", SqlDbType.VarChar)
						oCmd.Parameters("@IIRTN_Text").Value = System.DBNull.Value
					End If

					If obj._IirtnVehicleignition.HasValue Then
						oCmd.Parameters.AddWithValue("@IIRTN_VehicleIgnition", obj._IirtnVehicleignition.Value)
					Else
						oCmd.Parameters.Add("@IIRTN_VehicleIgnition", SqlDbType.Int)
						oCmd.Parameters("@IIRTN_VehicleIgnition").Value = System.DBNull.Value
					End If

					.CommandText = sb.ToString

					' Zero affected rows means the UPDATE found no row with these key values.
					' The error is kept and raised after the connection is released, and only a
					' transaction opened here is rolled back.
					If .ExecuteNonQuery = 0 Then
						ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabReturnMessage_IIRTNSingular")))
						If bExternalTrans = False Then
							Call Trans.Rollback()
							Call Trans.Dispose()
							' Clearing the local Trans marks the transaction as finished. The
							' rollback blocks in the Catch clauses test for Nothing and will not
							' touch it again.
							Trans = Nothing
						End If
						' Exit Try skips the commit. Finally still releases an owned connection,
						' and the stored error is then thrown at the end of the method.
						Exit Try
					End If

				End With

			End Using

			' An external transaction is left open. The caller commits or rolls it back together
			' with its other work.
			If bExternalTrans = False Then
				Call Trans.Commit()
				Call Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex1 As SqlException
			' Duplicate-key errors, matched by the numbers in SQL_CHAVE_DUPLICADA and
			' SQL_CHAVE_INDICE_DUPLICADA, get the "already registered" message. Every other
			' SqlException gets the general save message.
			If ex1.Number = SQL_CHAVE_DUPLICADA Or ex1.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabReturnMessage_IIRTNSingular"), String.Empty), ex1)
			Else
				ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabReturnMessage_IIRTNSingular")), ex1)
			End If

			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				' After some server errors SqlClient has already ended the transaction and its
				' Connection is Nothing. Calling Rollback then would throw and hide the original
				' error, so it is skipped.
				If Trans.Connection IsNot Nothing Then Call Trans.Rollback()
				Call Trans.Dispose()
				Trans = Nothing
			End If

			' Throwing from the Catch still runs Finally, so an owned connection is released
			' before the exception reaches the caller.
			Throw ex

		Catch ex1 As Exception
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabReturnMessage_IIRTNSingular")), ex1)
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Call Trans.Rollback()
				Call Trans.Dispose()
				Trans = Nothing
			End If

			Throw ex

		Finally

			' Only an owned connection is released. An external one belongs to the caller's
			' transaction and must stay open.
			If bExternalTrans = False Then
				Call ReleaseDBConnection(cn)
			End If

		End Try

		' Reached with a stored error only through the Exit Try path, when the statement affected
		' no rows.
		If Not (ex Is Nothing) Then
			Throw ex
		End If
	End Sub
	''' <summary>
	''' Deletes the row with obj's account number, GRMN and MctAddres. The affected row count is not checked, so
	''' deleting a row that no longer exists raises no error. An obj without an account number fails
	''' on .Value and is reported as a removal error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOReturnmessage, Optional ByVal Trans As Object = Nothing)
		Dim cn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim bExternalTrans As Boolean

		' As in Salva, a null Trans means this call owns the connection and the transaction it
		' opens next.
		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				cn = GetDBConnection(obj.CurrentDB)
			Catch ex1 As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabReturnMessage_IIRTNSingular")), ex1)
			End Try
		Else
			bExternalTrans = True
			cn = Trans.Connection
		End If

		Try

			If bExternalTrans = False Then
				Trans = cn.BeginTransaction
			End If

			Using oCmd As New SqlCommand
				oCmd.Connection = cn
				oCmd.Transaction = Trans

				With oCmd
					sb = New StringBuilder
					sb.Append("DELETE FROM ReturnMessage_IIRTN ")
					sb.Append("WHERE	IIRTN_AccountNumber = @IIRTN_AccountNumber ")
					sb.Append("AND	IIRTN_GRMN = @IIRTN_GRMN ")
					sb.Append("AND	IIRTN_MctAddres = @IIRTN_MctAddres ")
					' A missing GRMN or MctAddres fails here in the same way, before any SQL runs.
					' The Catch below then rolls back the transaction already begun.
					.Parameters.AddWithValue("@IIRTN_AccountNumber", obj._IirtnAccountnumber.Value)
					.Parameters.AddWithValue("@IIRTN_GRMN", obj._IirtnGrmn.Value)
					.Parameters.AddWithValue("@IIRTN_MctAddres", obj._IirtnMctaddres.Value)

					.CommandText = sb.ToString
					.ExecuteNonQuery()
				End With
			End Using

			If bExternalTrans = False Then
				Call Trans.Commit()
				Call Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex1 As SqlException
			' The error number in SQL_POSSUI_DEPENDENCIAS gets the dependency message, so the
			' caller can tell a blocked delete from other failures.
			If ex1.Number = SQL_POSSUI_DEPENDENCIAS Then
				ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabReturnMessage_IIRTNSingular")), ex1)
			Else
				ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabReturnMessage_IIRTNSingular")), ex1)
			End If
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Call Trans.Rollback()
				Call Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex1 As Exception
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabReturnMessage_IIRTNSingular")), ex1)
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Call Trans.Rollback()
				Call Trans.Dispose()
				Trans = Nothing
			End If

		End Try

		' Remove has no Finally. Both Catch clauses fall through to here, so an owned connection
		' is released before the stored error is thrown.
		If bExternalTrans = False Then
			Call ReleaseDBConnection(cn)
		End If

		If Not (ex Is Nothing) Then
			Throw ex
		End If
	End Sub
	''' <summary>
	''' Returns every column of the rows that pass Filtro, ordered by message time. A positive
	''' nMaxReg limits the count and zero returns all rows. Errors are raised as a load failure
	''' after an owned connection is released.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroReturnmessage, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
		Dim cn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim bWhere As Boolean = False
		Dim dt As New DataTable

		If (Trans Is Nothing) Then
			Try
				' With no transaction and no business object to ask, the connection always goes to
				' eDatabases.AutotrackIntegra.
				cn = GetDBConnection(eDatabases.AutotrackIntegra)
			Catch ex1 As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabReturnMessage_IIRTNSingular")), ex1)
			End Try
		Else
			cn = Trans.Connection
		End If

		Try

			Using oCmd As New SqlCommand

				sb = New StringBuilder
				sb.Append(SqlSelect)

				If nMaxReg > 0 Then
					' For example, nMaxReg = 50 turns "SELECT<tab>IIRTN_AccountNumber" into
					' "SELECT TOP 50 IIRTN_AccountNumber". Zero or a negative value leaves the
					' statement unlimited.
					sb.Replace("SELECT" & vbTab, String.Format("SELECT TOP {0} ", nMaxReg.ToString))
				End If
				' This adds the alias P right after the table name. It must come before
				' MontaFiltros, whose conditions all use P.
				sb.Append(" P")

				' bWhere starts False because SqlSelect has no WHERE, so the first filled filter
				' opens the clause.
				Call MontaFiltros(Filtro, sb, oCmd, bWhere)
				' ORDER BY is appended after all the conditions, since it must follow the WHERE
				' clause.
				sb.Append(" ORDER BY P.IIRTN_MessageTime ")

				oCmd.CommandText = sb.ToString
				oCmd.Connection = cn

				' A command on the caller's connection must join its transaction, or SqlClient
				' rejects it.
				If (Not Trans Is Nothing) Then
					oCmd.Transaction = Trans
				End If

				' The table is created again before filling. On failure the method throws, so a
				' partly filled table is never returned.
				dt = New DataTable
				Dim da As New SqlDataAdapter(oCmd)
				da.Fill(dt)
				da.Dispose()

			End Using

		Catch ex1 As Exception
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabReturnMessage_IIRTNSingular")), ex1)
		End Try

		If (Trans Is Nothing) Then
			Call ReleaseDBConnection(cn)
		End If

		If Not (ex Is Nothing) Then
			Throw ex
		End If

		Return dt

	End Function
	''' <summary>
	''' Returns the latest MessageTime for AccountNumber. When the account has no rows, or only NULL
	''' times, it returns 1 January 1900. Errors are raised as ApplicationException after an owned
	''' connection is released.
	''' </summary>
	Public Shared Function UltimoHorario(ByVal AccountNumber As Integer, Optional ByVal Trans As Object = Nothing) As Date
		Dim cn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim bExternalTrans As Boolean
		Dim oData As Object

		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				cn = GetDBConnection(eDatabases.AutotrackIntegra)
			Catch ex1 As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabReturnMessage_IIRTNSingular")), ex1)
			End Try
		Else
			bExternalTrans = True
			cn = Trans.Connection
		End If

		Try

			Using oCmd As New SqlCommand
				oCmd.Connection = cn

				If (Not Trans Is Nothing) Then
					oCmd.Transaction = Trans
				End If

				With oCmd
					sb = New StringBuilder
					' MAX over the account's rows yields a single value, so ExecuteScalar is
					' enough. With no matching rows it yields DBNull, not Nothing.
					sb.Append("SELECT MAX(IIRTN_MessageTime) FROM ReturnMessage_IIRTN ")
					sb.Append("WHERE	IIRTN_AccountNumber = @IIRTN_AccountNumber ")
					.Parameters.AddWithValue("@IIRTN_AccountNumber", AccountNumber)

					.CommandText = sb.ToString
					oData = .ExecuteScalar
				End With
			End Using

			' The IsDate test catches the DBNull from an empty account, since IsDate is False for
			' DBNull.
			If oData IsNot Nothing AndAlso IsDate(oData) Then
				Return CDate(oData)
			Else
				' Day and month are both 1, so the string parses to the same date under day-first
				' and month-first cultures.
				Return Date.Parse("1/1/1900 00:00:00")
			End If

		Catch ex1 As SqlException
			If ex1.Number = SQL_POSSUI_DEPENDENCIAS Then
				ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabReturnMessage_IIRTNSingular")), ex1)
			Else
				ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabReturnMessage_IIRTNSingular")), ex1)
			End If

		Catch ex1 As Exception
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabReturnMessage_IIRTNSingular")), ex1)

		Finally

			' Finally runs even after the Return inside Try, so an owned connection is released on
			' success too.
			If bExternalTrans = False Then
				Call ReleaseDBConnection(cn)
			End If

		End Try

		' Reached only after a Catch stored an error. Every successful path has already returned
		' inside Try.
		If Not (ex Is Nothing) Then
			Throw ex
		End If

	End Function

End Class
