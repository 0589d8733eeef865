' Reads, filters, inserts, updates and deletes rows of the ForwardMessage_IIFWD table for a
' BOForwardmessage object, copying its underscore-prefixed fields to and from SQL parameters and
' reader columns. Carrega builds its query from SqlSelect plus a key condition and hands the first
' matching row to CarregaDR. MontaFiltros appends optional WHERE conditions to a query that a
' caller is building. Salva chooses INSERT or UPDATE by whether the object already has a message
' number, and after an insert it reads the new identity back into the object. Each public method
' either borrows the connection of a caller's transaction or takes its own from DBControl, and it
' returns an owned connection before any wrapped ApplicationException reaches the caller.
Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex

''' <summary>
''' Every working member is Shared and takes the business object and an optional transaction as
''' arguments, so no instance of this class is needed to load, save or remove a row.
''' </summary>
Public Class DBForwardmessage

	Friend BOForwardmessage As Object

	''' <summary>
	''' Carrega um objeto BOForwardmessage
	''' </summary>
	''' <param name="obj">Objeto a ser carregado</param>
	Public Shared Function Carrega( _
	  ByRef obj As BOForwardmessage, _
	  ByVal IifwdMsgnumber As Integer, _
	  Optional ByVal Trans As Object = Nothing) As Boolean

		' Holds either a connection taken from DBControl, which this method must release, or the
		' connection of the caller's transaction, which stays the caller's to release.
		Dim objCn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		' Errors during the query are stored here rather than thrown at once, so the connection
		' release further down still runs before the exception leaves the method.
		Dim oApplicationException As ApplicationException = Nothing
		' Stays False when no row matches, which lets the caller tell a missing key apart from an
		' error; obj is then left exactly as it was passed in.
		Dim bAchou As Boolean = False
		Dim oDR As SqlClient.SqlDataReader = Nothing

		'Obtém conexão
		If Trans Is Nothing Then
			Try
				' The object's CurrentDB selects the database. A failure here is rethrown
				' immediately, because there is no connection yet to release.
				objCn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch excp As Exception
				Throw New ApplicationException( _
				 String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabForwardMessage_IIFWDSingular")), excp)
			End Try
		Else
			' Trans is typed Object, so Connection is resolved by late binding at run time; the
			' object passed must expose a connection that converts to SqlConnection, as a
			' SqlTransaction does.
			objCn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If

		'Carrega objeto
		Try
			sb = New StringBuilder
			' SqlSelect ends with the FROM clause and a trailing space, so the WHERE text can be
			' appended directly, giving a SELECT of 23 columns filtered on IIFWD_MsgNumber.
			sb.Append(SqlSelect)
			sb.Append("WHERE  IIFWD_MsgNumber = @IIFWD_MsgNumber ")


			Using oCmd As New SqlCommand(sb.ToString, objCn)
				' The key is sent as a parameter rather than concatenated into the text, so any
				' integer value, including zero or a negative number, reaches the server
				' unchanged.
				oCmd.Parameters.AddWithValue("@IIFWD_MsgNumber", IifwdMsgnumber)
				If Not (Trans Is Nothing) Then
					' SqlClient refuses to run a command on a connection with a pending local
					' transaction unless the command is enlisted in it, so a borrowed connection
					' needs this assignment.
					oCmd.Transaction = CType(Trans, SqlTransaction)
				End If
				oDR = oCmd.ExecuteReader
				' Only the first row is read and any further rows are ignored. When Read returns
				' False nothing is copied and the function returns False.
				If oDR.Read Then
					bAchou = True
					CarregaDR(oDR, obj)
				End If
				' The reader is closed explicitly because a connection cannot run another command
				' while a reader is open on it, which matters when the connection belongs to a
				' caller's transaction.
				oDR.Close()
			End Using

		Catch excp As Exception
			' On failure the reader may still be open. It is passed as it stands, which is Nothing
			' if ExecuteReader itself threw.
			DBControl.FechaDataReader(oDR)
			' The original exception is kept as InnerException, and the message comes from
			' ML.Valor lookups with the table's singular name substituted into the format.
			oApplicationException = New ApplicationException( _
			  String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabForwardMessage_IIFWDSingular")), excp)
		End Try

		'Libera conexão
		If Trans Is Nothing Then
			' Only a connection obtained in this method is released; a borrowed one must stay open
			' for the caller's remaining work in its transaction.
			DBControl.ReleaseDBConnection(objCn)
		End If
		'Verifica se ocorreu alguma exceção
		If oApplicationException Is Nothing = False Then
			' Thrown only after the connection has been released, so a failed load does not keep
			' an owned connection.
			Throw oApplicationException
		End If

		' True means obj now holds the row's values; False means no row had the given message
		' number.
		Return bAchou

	End Function


	' #########################################################################
	''' <summary>
	''' Monta os valores dos parametros da query
	''' </summary>
	''' <param name="Filtro">Filtro a ser usado</param>
	''' <param name="sb">Builder com a query em construcao</param>
	''' <param name="oCmd">Comando SQL para inclusao dos parametros</param>
	''' <param name="bWhere">Indica se já foi incluido WHERE na query</param>
	Protected Shared Sub MontaFiltros( _
	ByVal Filtro As FiltroForwardmessage _
	, ByRef sb As StringBuilder _
	, ByRef oCmd As SqlCommand _
	, ByRef bWhere As Boolean _
	)


		' A Nothing filter adds no conditions and leaves sb, oCmd and bWhere untouched. bWhere is
		' ByRef so the caller learns whether a WHERE was written, and it can pass True when its
		' own query already has one, in which case every condition here starts with AND.
		If Filtro Is Nothing = False Then

			' Each block follows the same rule: the first condition written opens with WHERE and
			' sets bWhere, and every later one opens with AND. For example, with bWhere False and
			' only IifwdMsgnumberI = 10 and IifwdMsgnumberF = 20 set, the text becomes WHERE
			' P.IIFWD_MsgNumber >= @IifwdMsgnumberI AND P.IIFWD_MsgNumber <= @IifwdMsgnumberF,
			' with parameters 10 and 20.
			If Filtro.IifwdAccountnumber.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' Columns are qualified with P., so the query this text is appended to must name
				' its table or alias P; the leading tab only formats the SQL text.
				sb.Append(vbTab & "P.IIFWD_AccountNumber = @IifwdAccountnumber ")
				' Each filter property writes its own parameter name, so the equality, lower-bound
				' and upper-bound parameters of one column never share a name in oCmd.Parameters.
				oCmd.Parameters.AddWithValue("@IifwdAccountnumber", Filtro.IifwdAccountnumber.Value)
			End If

			If Filtro.IifwdAccountnumberI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_AccountNumber >= @IifwdAccountnumberI ")
				oCmd.Parameters.AddWithValue("@IifwdAccountnumberI", Filtro.IifwdAccountnumberI.Value)
			End If

			If Filtro.IifwdAccountnumberF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_AccountNumber <= @IifwdAccountnumberF ")
				oCmd.Parameters.AddWithValue("@IifwdAccountnumberF", Filtro.IifwdAccountnumberF.Value)
			End If

			' Conditions are always joined with AND, so an equality value combined with a range on
			' the same column narrows further: BinaryDatatype = 3 together with BinaryDatatypeI =
			' 5 matches nothing.
			If Filtro.IifwdBinarydatatype.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_BinaryDatatype = @IifwdBinarydatatype ")
				oCmd.Parameters.AddWithValue("@IifwdBinarydatatype", Filtro.IifwdBinarydatatype.Value)
			End If

			If Filtro.IifwdBinarydatatypeI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_BinaryDatatype >= @IifwdBinarydatatypeI ")
				oCmd.Parameters.AddWithValue("@IifwdBinarydatatypeI", Filtro.IifwdBinarydatatypeI.Value)
			End If

			If Filtro.IifwdBinarydatatypeF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_BinaryDatatype <= @IifwdBinarydatatypeF ")
				oCmd.Parameters.AddWithValue("@IifwdBinarydatatypeF", Filtro.IifwdBinarydatatypeF.Value)
			End If

			If Filtro.IifwdConfirmstatus.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_ConfirmStatus = @IifwdConfirmstatus ")
				oCmd.Parameters.AddWithValue("@IifwdConfirmstatus", Filtro.IifwdConfirmstatus.Value)
			End If

			If Filtro.IifwdConfirmstatusI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_ConfirmStatus >= @IifwdConfirmstatusI ")
				oCmd.Parameters.AddWithValue("@IifwdConfirmstatusI", Filtro.IifwdConfirmstatusI.Value)
			End If

			If Filtro.IifwdConfirmstatusF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_ConfirmStatus <= @IifwdConfirmstatusF ")
				oCmd.Parameters.AddWithValue("@IifwdConfirmstatusF", Filtro.IifwdConfirmstatusF.Value)
			End If

			If Filtro.IifwdExternalsensoralarm.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_ExternalSensorAlarm = @IifwdExternalsensoralarm ")
				oCmd.Parameters.AddWithValue("@IifwdExternalsensoralarm", Filtro.IifwdExternalsensoralarm.Value)
			End If

			If Filtro.IifwdExternalsensoralarmI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_ExternalSensorAlarm >= @IifwdExternalsensoralarmI ")
				oCmd.Parameters.AddWithValue("@IifwdExternalsensoralarmI", Filtro.IifwdExternalsensoralarmI.Value)
			End If

			If Filtro.IifwdExternalsensoralarmF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_ExternalSensorAlarm <= @IifwdExternalsensoralarmF ")
				oCmd.Parameters.AddWithValue("@IifwdExternalsensoralarmF", Filtro.IifwdExternalsensoralarmF.Value)
			End If

			If Filtro.IifwdGfmn.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_GFMN = @IifwdGfmn ")
				oCmd.Parameters.AddWithValue("@IifwdGfmn", Filtro.IifwdGfmn.Value)
			End If

			If Filtro.IifwdGfmnI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_GFMN >= @IifwdGfmnI ")
				oCmd.Parameters.AddWithValue("@IifwdGfmnI", Filtro.IifwdGfmnI.Value)
			End If

			If Filtro.IifwdGfmnF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_GFMN <= @IifwdGfmnF ")
				oCmd.Parameters.AddWithValue("@IifwdGfmnF", Filtro.IifwdGfmnF.Value)
			End If

			' String filters are tested with <> String.Empty, which in Visual Basic is also False
			' for Nothing, so both an unset and an empty Landmark add no condition. The value goes
			' into LIKE as given: without % or _ in it, the match is a plain comparison under the
			' column's collation.
			If Filtro.IifwdLandmark <> String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_Landmark LIKE @IifwdLandmark ")
				oCmd.Parameters.AddWithValue("@IifwdLandmark", Filtro.IifwdLandmark)
			End If

			If Filtro.IifwdMacrogroupaddress.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MacroGroupAddress = @IifwdMacrogroupaddress ")
				oCmd.Parameters.AddWithValue("@IifwdMacrogroupaddress", Filtro.IifwdMacrogroupaddress.Value)
			End If

			If Filtro.IifwdMacrogroupaddressI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MacroGroupAddress >= @IifwdMacrogroupaddressI ")
				oCmd.Parameters.AddWithValue("@IifwdMacrogroupaddressI", Filtro.IifwdMacrogroupaddressI.Value)
			End If

			If Filtro.IifwdMacrogroupaddressF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MacroGroupAddress <= @IifwdMacrogroupaddressF ")
				oCmd.Parameters.AddWithValue("@IifwdMacrogroupaddressF", Filtro.IifwdMacrogroupaddressF.Value)
			End If

			If Filtro.IifwdMacronumber.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MacroNumber = @IifwdMacronumber ")
				oCmd.Parameters.AddWithValue("@IifwdMacronumber", Filtro.IifwdMacronumber.Value)
			End If

			If Filtro.IifwdMacronumberI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MacroNumber >= @IifwdMacronumberI ")
				oCmd.Parameters.AddWithValue("@IifwdMacronumberI", Filtro.IifwdMacronumberI.Value)
			End If

			If Filtro.IifwdMacronumberF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MacroNumber <= @IifwdMacronumberF ")
				oCmd.Parameters.AddWithValue("@IifwdMacronumberF", Filtro.IifwdMacronumberF.Value)
			End If

			If Filtro.IifwdMacroversion.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MacroVersion = @IifwdMacroversion ")
				oCmd.Parameters.AddWithValue("@IifwdMacroversion", Filtro.IifwdMacroversion.Value)
			End If

			If Filtro.IifwdMacroversionI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MacroVersion >= @IifwdMacroversionI ")
				oCmd.Parameters.AddWithValue("@IifwdMacroversionI", Filtro.IifwdMacroversionI.Value)
			End If

			If Filtro.IifwdMacroversionF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MacroVersion <= @IifwdMacroversionF ")
				oCmd.Parameters.AddWithValue("@IifwdMacroversionF", Filtro.IifwdMacroversionF.Value)
			End If

			If Filtro.IifwdMctaddress.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MctAddress = @IifwdMctaddress ")
				oCmd.Parameters.AddWithValue("@IifwdMctaddress", Filtro.IifwdMctaddress.Value)
			End If

			If Filtro.IifwdMctaddressI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MctAddress >= @IifwdMctaddressI ")
				oCmd.Parameters.AddWithValue("@IifwdMctaddressI", Filtro.IifwdMctaddressI.Value)
			End If

			If Filtro.IifwdMctaddressF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MctAddress <= @IifwdMctaddressF ")
				oCmd.Parameters.AddWithValue("@IifwdMctaddressF", Filtro.IifwdMctaddressF.Value)
			End If

			If Filtro.IifwdMsgnumber.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MsgNumber = @IifwdMsgnumber ")
				oCmd.Parameters.AddWithValue("@IifwdMsgnumber", Filtro.IifwdMsgnumber.Value)
			End If

			If Filtro.IifwdMsgnumberI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MsgNumber >= @IifwdMsgnumberI ")
				oCmd.Parameters.AddWithValue("@IifwdMsgnumberI", Filtro.IifwdMsgnumberI.Value)
			End If

			If Filtro.IifwdMsgnumberF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MsgNumber <= @IifwdMsgnumberF ")
				oCmd.Parameters.AddWithValue("@IifwdMsgnumberF", Filtro.IifwdMsgnumberF.Value)
			End If

			If Filtro.IifwdMsgpriority.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MsgPriority = @IifwdMsgpriority ")
				oCmd.Parameters.AddWithValue("@IifwdMsgpriority", Filtro.IifwdMsgpriority.Value)
			End If

			If Filtro.IifwdMsgpriorityI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MsgPriority >= @IifwdMsgpriorityI ")
				oCmd.Parameters.AddWithValue("@IifwdMsgpriorityI", Filtro.IifwdMsgpriorityI.Value)
			End If

			If Filtro.IifwdMsgpriorityF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MsgPriority <= @IifwdMsgpriorityF ")
				oCmd.Parameters.AddWithValue("@IifwdMsgpriorityF", Filtro.IifwdMsgpriorityF.Value)
			End If

			If Filtro.IifwdMsgstatus.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MsgStatus = @IifwdMsgstatus ")
				oCmd.Parameters.AddWithValue("@IifwdMsgstatus", Filtro.IifwdMsgstatus.Value)
			End If

			If Filtro.IifwdMsgstatusI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MsgStatus >= @IifwdMsgstatusI ")
				oCmd.Parameters.AddWithValue("@IifwdMsgstatusI", Filtro.IifwdMsgstatusI.Value)
			End If

			If Filtro.IifwdMsgstatusF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MsgStatus <= @IifwdMsgstatusF ")
				oCmd.Parameters.AddWithValue("@IifwdMsgstatusF", Filtro.IifwdMsgstatusF.Value)
			End If

			If Filtro.IifwdMsgsubtype.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MsgSubtype = @IifwdMsgsubtype ")
				oCmd.Parameters.AddWithValue("@IifwdMsgsubtype", Filtro.IifwdMsgsubtype.Value)
			End If

			If Filtro.IifwdMsgsubtypeI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MsgSubtype >= @IifwdMsgsubtypeI ")
				oCmd.Parameters.AddWithValue("@IifwdMsgsubtypeI", Filtro.IifwdMsgsubtypeI.Value)
			End If

			If Filtro.IifwdMsgsubtypeF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_MsgSubtype <= @IifwdMsgsubtypeF ")
				oCmd.Parameters.AddWithValue("@IifwdMsgsubtypeF", Filtro.IifwdMsgsubtypeF.Value)
			End If

			If Filtro.IifwdReceiptgrmn.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_ReceiptGRMN = @IifwdReceiptgrmn ")
				oCmd.Parameters.AddWithValue("@IifwdReceiptgrmn", Filtro.IifwdReceiptgrmn.Value)
			End If

			If Filtro.IifwdReceiptgrmnI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_ReceiptGRMN >= @IifwdReceiptgrmnI ")
				oCmd.Parameters.AddWithValue("@IifwdReceiptgrmnI", Filtro.IifwdReceiptgrmnI.Value)
			End If

			If Filtro.IifwdReceiptgrmnF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_ReceiptGRMN <= @IifwdReceiptgrmnF ")
				oCmd.Parameters.AddWithValue("@IifwdReceiptgrmnF", Filtro.IifwdReceiptgrmnF.Value)
			End If

			If Filtro.IifwdReceiptstatus.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_ReceiptStatus = @IifwdReceiptstatus ")
				oCmd.Parameters.AddWithValue("@IifwdReceiptstatus", Filtro.IifwdReceiptstatus.Value)
			End If

			If Filtro.IifwdReceiptstatusI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_ReceiptStatus >= @IifwdReceiptstatusI ")
				oCmd.Parameters.AddWithValue("@IifwdReceiptstatusI", Filtro.IifwdReceiptstatusI.Value)
			End If

			If Filtro.IifwdReceiptstatusF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_ReceiptStatus <= @IifwdReceiptstatusF ")
				oCmd.Parameters.AddWithValue("@IifwdReceiptstatusF", Filtro.IifwdReceiptstatusF.Value)
			End If

			If Filtro.IifwdReturnreceipt.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_ReturnReceipt = @IifwdReturnreceipt ")
				oCmd.Parameters.AddWithValue("@IifwdReturnreceipt", Filtro.IifwdReturnreceipt.Value)
			End If

			If Filtro.IifwdReturnreceiptI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_ReturnReceipt >= @IifwdReturnreceiptI ")
				oCmd.Parameters.AddWithValue("@IifwdReturnreceiptI", Filtro.IifwdReturnreceiptI.Value)
			End If

			If Filtro.IifwdReturnreceiptF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_ReturnReceipt <= @IifwdReturnreceiptF ")
				oCmd.Parameters.AddWithValue("@IifwdReturnreceiptF", Filtro.IifwdReturnreceiptF.Value)
			End If

			' Text is matched with LIKE just as Landmark is. A caller wanting a substring search
			' must supply the wildcards itself, for example %abc%.
			If Filtro.IifwdText <> String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_Text LIKE @IifwdText ")
				oCmd.Parameters.AddWithValue("@IifwdText", Filtro.IifwdText)
			End If

			If Filtro.IifwdTimeconfirm.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_TimeConfirm = @IifwdTimeconfirm ")
				oCmd.Parameters.AddWithValue("@IifwdTimeconfirm", Filtro.IifwdTimeconfirm.Value)
			End If

			If Filtro.IifwdTimeconfirmI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_TimeConfirm >= @IifwdTimeconfirmI ")
				oCmd.Parameters.AddWithValue("@IifwdTimeconfirmI", Filtro.IifwdTimeconfirmI.Value)
			End If

			If Filtro.IifwdTimeconfirmF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_TimeConfirm <= @IifwdTimeconfirmF ")
				oCmd.Parameters.AddWithValue("@IifwdTimeconfirmF", Filtro.IifwdTimeconfirmF.Value)
			End If

			If Filtro.IifwdTimeposition.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_TimePosition = @IifwdTimeposition ")
				oCmd.Parameters.AddWithValue("@IifwdTimeposition", Filtro.IifwdTimeposition.Value)
			End If

			If Filtro.IifwdTimepositionI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_TimePosition >= @IifwdTimepositionI ")
				oCmd.Parameters.AddWithValue("@IifwdTimepositionI", Filtro.IifwdTimepositionI.Value)
			End If

			If Filtro.IifwdTimepositionF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_TimePosition <= @IifwdTimepositionF ")
				oCmd.Parameters.AddWithValue("@IifwdTimepositionF", Filtro.IifwdTimepositionF.Value)
			End If

			If Filtro.IifwdTimereceipt.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_TimeReceipt = @IifwdTimereceipt ")
				oCmd.Parameters.AddWithValue("@IifwdTimereceipt", Filtro.IifwdTimereceipt.Value)
			End If

			If Filtro.IifwdTimereceiptI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_TimeReceipt >= @IifwdTimereceiptI ")
				oCmd.Parameters.AddWithValue("@IifwdTimereceiptI", Filtro.IifwdTimereceiptI.Value)
			End If

			If Filtro.IifwdTimereceiptF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_TimeReceipt <= @IifwdTimereceiptF ")
				oCmd.Parameters.AddWithValue("@IifwdTimereceiptF", Filtro.IifwdTimereceiptF.Value)
			End If

			If Filtro.IifwdTimesent.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_TimeSent = @IifwdTimesent ")
				oCmd.Parameters.AddWithValue("@IifwdTimesent", Filtro.IifwdTimesent.Value)
			End If

			If Filtro.IifwdTimesentI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_TimeSent >= @IifwdTimesentI ")
				oCmd.Parameters.AddWithValue("@IifwdTimesentI", Filtro.IifwdTimesentI.Value)
			End If

			If Filtro.IifwdTimesentF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_TimeSent <= @IifwdTimesentF ")
				oCmd.Parameters.AddWithValue("@IifwdTimesentF", Filtro.IifwdTimesentF.Value)
			End If

			' This is the last block. After it, bWhere is True if any property of the filter was
			' set, so the caller knows to continue with AND.
			If Filtro.IifwdVehicleignition.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_VehicleIgnition = @IifwdVehicleignition ")
				oCmd.Parameters.AddWithValue("@IifwdVehicleignition", Filtro.IifwdVehicleignition.Value)
			End If

			If Filtro.IifwdVehicleignitionI.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_VehicleIgnition >= @IifwdVehicleignitionI ")
				oCmd.Parameters.AddWithValue("@IifwdVehicleignitionI", Filtro.IifwdVehicleignitionI.Value)
			End If

			If Filtro.IifwdVehicleignitionF.HasValue = True Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.IIFWD_VehicleIgnition <= @IifwdVehicleignitionF ")
				oCmd.Parameters.AddWithValue("@IifwdVehicleignitionF", Filtro.IifwdVehicleignitionF.Value)
			End If

		End If


	End Sub

	''' <summary>
	''' Monta o SQL de SELECT
	''' </summary>
	Protected Shared Function SqlSelect() As String

		' Returns only the column list and FROM clause, with no WHERE or ORDER BY, so each caller
		' appends its own conditions. These 23 column names are the ones CarregaDR reads by name,
		' so any column removed here makes CarregaDR fail when it reads that column.
		Dim sb As New StringBuilder
		sb.Append("SELECT" & vbTab & "IIFWD_AccountNumber ")
		sb.Append(vbTab & ",IIFWD_BinaryDatatype ")
		sb.Append(vbTab & ",IIFWD_ConfirmStatus ")
		sb.Append(vbTab & ",IIFWD_ExternalSensorAlarm ")
		sb.Append(vbTab & ",IIFWD_GFMN ")
		sb.Append(vbTab & ",IIFWD_Landmark ")
		sb.Append(vbTab & ",IIFWD_MacroGroupAddress ")
		sb.Append(vbTab & ",IIFWD_MacroNumber ")
		sb.Append(vbTab & ",IIFWD_MacroVersion ")
		sb.Append(vbTab & ",IIFWD_MctAddress ")
		sb.Append(vbTab & ",IIFWD_MsgNumber ")
		sb.Append(vbTab & ",IIFWD_MsgPriority ")
		sb.Append(vbTab & ",IIFWD_MsgStatus ")
		sb.Append(vbTab & ",IIFWD_MsgSubtype ")
		sb.Append(vbTab & ",IIFWD_ReceiptGRMN ")
		sb.Append(vbTab & ",IIFWD_ReceiptStatus ")
		sb.Append(vbTab & ",IIFWD_ReturnReceipt ")
		sb.Append(vbTab & ",IIFWD_Text ")
		sb.Append(vbTab & ",IIFWD_TimeConfirm ")
		sb.Append(vbTab & ",IIFWD_TimePosition ")
		sb.Append(vbTab & ",IIFWD_TimeReceipt ")
		sb.Append(vbTab & ",IIFWD_TimeSent ")
		sb.Append(vbTab & ",IIFWD_VehicleIgnition ")
		' The trailing space after the table name lets callers append WHERE without adding a
		' separator.
		sb.Append("FROM" & vbTab & "ForwardMessage_IIFWD ")
		Return sb.ToString

	End Function

	''' <summary>
	''' Carrega o objeto com os dados do DataReader
	''' </summary>
	''' <param name="oDR">DataReader a ser carregado</param>
	''' <param name="obj">Objeto a ser carregado</param>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef [obj] As BOForwardmessage)

		' Every column is tested against DBNull before conversion because casting DBNull to a
		' nullable type throws; a NULL becomes Nothing on the nullable fields.
		If oDR("IIFWD_AccountNumber") Is System.DBNull.Value = False Then
			' DirectCast to Integer? succeeds only when the reader returns a boxed Integer, so
			' this relies on the column being a 32-bit int; a smallint or bigint column would
			' throw InvalidCastException here.
			[obj]._IifwdAccountnumber = DirectCast(oDR("IIFWD_AccountNumber"), Integer?)
		Else
			[obj]._IifwdAccountnumber = Nothing
		End If

		If oDR("IIFWD_BinaryDatatype") Is System.DBNull.Value = False Then
			[obj]._IifwdBinarydatatype = DirectCast(oDR("IIFWD_BinaryDatatype"), Integer?)
		Else
			[obj]._IifwdBinarydatatype = Nothing
		End If

		If oDR("IIFWD_ConfirmStatus") Is System.DBNull.Value = False Then
			[obj]._IifwdConfirmstatus = DirectCast(oDR("IIFWD_ConfirmStatus"), Integer?)
		Else
			[obj]._IifwdConfirmstatus = Nothing
		End If

		If oDR("IIFWD_ExternalSensorAlarm") Is System.DBNull.Value = False Then
			[obj]._IifwdExternalsensoralarm = DirectCast(oDR("IIFWD_ExternalSensorAlarm"), Integer?)
		Else
			[obj]._IifwdExternalsensoralarm = Nothing
		End If

		If oDR("IIFWD_GFMN") Is System.DBNull.Value = False Then
			[obj]._IifwdGfmn = DirectCast(oDR("IIFWD_GFMN"), Integer?)
		Else
			[obj]._IifwdGfmn = Nothing
		End If

		If oDR("IIFWD_Landmark") Is System.DBNull.Value = False Then
			' Text columns are converted with CStr. A NULL becomes String.Empty rather than
			' Nothing, which matches how Salva turns an empty string back into NULL.
			[obj]._IifwdLandmark = CStr(oDR("IIFWD_Landmark"))
		Else
			[obj]._IifwdLandmark = String.Empty
		End If

		If oDR("IIFWD_MacroGroupAddress") Is System.DBNull.Value = False Then
			[obj]._IifwdMacrogroupaddress = DirectCast(oDR("IIFWD_MacroGroupAddress"), Integer?)
		Else
			[obj]._IifwdMacrogroupaddress = Nothing
		End If

		If oDR("IIFWD_MacroNumber") Is System.DBNull.Value = False Then
			[obj]._IifwdMacronumber = DirectCast(oDR("IIFWD_MacroNumber"), Integer?)
		Else
			[obj]._IifwdMacronumber = Nothing
		End If

		If oDR("IIFWD_MacroVersion") Is System.DBNull.Value = False Then
			[obj]._IifwdMacroversion = DirectCast(oDR("IIFWD_MacroVersion"), Integer?)
		Else
			[obj]._IifwdMacroversion = Nothing
		End If

		If oDR("IIFWD_MctAddress") Is System.DBNull.Value = False Then
			[obj]._IifwdMctaddress = DirectCast(oDR("IIFWD_MctAddress"), Integer?)
		Else
			[obj]._IifwdMctaddress = Nothing
		End If

		If oDR("IIFWD_MsgNumber") Is System.DBNull.Value = False Then
			[obj]._IifwdMsgnumber = DirectCast(oDR("IIFWD_MsgNumber"), Integer?)
		Else
			[obj]._IifwdMsgnumber = Nothing
		End If

		If oDR("IIFWD_MsgPriority") Is System.DBNull.Value = False Then
			[obj]._IifwdMsgpriority = DirectCast(oDR("IIFWD_MsgPriority"), Integer?)
		Else
			[obj]._IifwdMsgpriority = Nothing
		End If

		If oDR("IIFWD_MsgStatus") Is System.DBNull.Value = False Then
			' MsgStatus uses CInt, which converts any boxed numeric value, such as a 16-bit
			' smallint, where DirectCast would demand an exact Integer. Salva declares this
			' column's NULL parameter as SmallInt.
			[obj]._IifwdMsgstatus = CInt(oDR("IIFWD_MsgStatus"))
		Else
			[obj]._IifwdMsgstatus = Nothing
		End If

		If oDR("IIFWD_MsgSubtype") Is System.DBNull.Value = False Then
			[obj]._IifwdMsgsubtype = DirectCast(oDR("IIFWD_MsgSubtype"), Integer?)
		Else
			[obj]._IifwdMsgsubtype = Nothing
		End If

		If oDR("IIFWD_ReceiptGRMN") Is System.DBNull.Value = False Then
			[obj]._IifwdReceiptgrmn = DirectCast(oDR("IIFWD_ReceiptGRMN"), Integer?)
		Else
			[obj]._IifwdReceiptgrmn = Nothing
		End If

		If oDR("IIFWD_ReceiptStatus") Is System.DBNull.Value = False Then
			[obj]._IifwdReceiptstatus = DirectCast(oDR("IIFWD_ReceiptStatus"), Integer?)
		Else
			[obj]._IifwdReceiptstatus = Nothing
		End If

		If oDR("IIFWD_ReturnReceipt") Is System.DBNull.Value = False Then
			[obj]._IifwdReturnreceipt = DirectCast(oDR("IIFWD_ReturnReceipt"), Integer?)
		Else
			[obj]._IifwdReturnreceipt = Nothing
		End If

		If oDR("IIFWD_Text") Is System.DBNull.Value = False Then
			[obj]._IifwdText = CStr(oDR("IIFWD_Text"))
		Else
			[obj]._IifwdText = String.Empty
		End If

		If oDR("IIFWD_TimeConfirm") Is System.DBNull.Value = False Then
			' Date columns are unboxed to Date?. A NULL leaves the field Nothing, so HasValue
			' tells an unset time apart from a real one.
			[obj]._IifwdTimeconfirm = DirectCast(oDR("IIFWD_TimeConfirm"), Date?)
		Else
			[obj]._IifwdTimeconfirm = Nothing
		End If

		If oDR("IIFWD_TimePosition") Is System.DBNull.Value = False Then
			[obj]._IifwdTimeposition = DirectCast(oDR("IIFWD_TimePosition"), Date?)
		Else
			[obj]._IifwdTimeposition = Nothing
		End If

		If oDR("IIFWD_TimeReceipt") Is System.DBNull.Value = False Then
			[obj]._IifwdTimereceipt = DirectCast(oDR("IIFWD_TimeReceipt"), Date?)
		Else
			[obj]._IifwdTimereceipt = Nothing
		End If

		If oDR("IIFWD_TimeSent") Is System.DBNull.Value = False Then
			[obj]._IifwdTimesent = DirectCast(oDR("IIFWD_TimeSent"), Date?)
		Else
			[obj]._IifwdTimesent = Nothing
		End If

		' Every field is assigned in one branch or the other, so no value the object held before
		' the call survives a successful load.
		If oDR("IIFWD_VehicleIgnition") Is System.DBNull.Value = False Then
			[obj]._IifwdVehicleignition = DirectCast(oDR("IIFWD_VehicleIgnition"), Integer?)
		Else
			[obj]._IifwdVehicleignition = Nothing
		End If


	End Sub

	''' <summary>
	''' Salva um objeto BOForwardmessage
	''' </summary>
	Public Shared Sub Salva( _
	  ByRef obj As BOForwardmessage, _
	  Optional ByVal Trans As Object = Nothing)


		' The same ownership rule as in Carrega applies: the connection is owned when taken from
		' DBControl and borrowed from Trans otherwise.
		Dim objCn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oApplicationException As ApplicationException = Nothing
		' True when the caller passed a transaction. In that case this
		' method never commits, rolls back or releases the connection. False means the method
		' starts, ends and disposes its own transaction and releases its own connection.
		Dim bExternalTrans As Boolean
		' Records that an INSERT was issued. The new identity is then read back, and on failure
		' the Finally block puts the message number back to Nothing.
		Dim bInsert As Boolean

		'Obtém conexão
		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				objCn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch excp As Exception
				Throw New ApplicationException( _
				 String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabForwardMessage_IIFWDSingular")), excp)
			End Try
		Else
			bExternalTrans = True
			objCn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If

		'Salva objeto
		Try
			'Inicia a transacao
			If bExternalTrans = False Then
				' BeginTransaction is assigned to the Trans parameter itself, so the later Commit,
				' Rollback and Dispose calls use one variable in both the owned and the borrowed
				' case.
				Trans = objCn.BeginTransaction()
			End If

			Using oCmd As New SqlCommand
				oCmd.Connection = objCn
				' The assignment is needed even for an owned transaction, since the connection now
				' has a pending local transaction and SqlClient rejects commands not enlisted in
				' it.
				oCmd.Transaction = CType(Trans, SqlTransaction)
				sb = New StringBuilder
				With oCmd
					'Verifica se eh insert ou update
					If [obj]._IifwdMsgnumber.HasValue = False Then
						' An object whose message number is Nothing is new and is inserted. Any
						' value, even zero, makes this an UPDATE of the row with that number.
						bInsert = True
						' IIFWD_MsgNumber is left out of the column list because the server
						' assigns it. The 22 columns and the 22 parameters in VALUES must stay in
						' the same order.
						sb.Append("INSERT INTO ForwardMessage_IIFWD( ")
						sb.Append(vbTab & "IIFWD_AccountNumber ")
						sb.Append(vbTab & ",IIFWD_BinaryDatatype ")
						sb.Append(vbTab & ",IIFWD_ConfirmStatus ")
						sb.Append(vbTab & ",IIFWD_ExternalSensorAlarm ")
						sb.Append(vbTab & ",IIFWD_GFMN ")
						sb.Append(vbTab & ",IIFWD_Landmark ")
						sb.Append(vbTab & ",IIFWD_MacroGroupAddress ")
						sb.Append(vbTab & ",IIFWD_MacroNumber ")
						sb.Append(vbTab & ",IIFWD_MacroVersion ")
						sb.Append(vbTab & ",IIFWD_MctAddress ")
						sb.Append(vbTab & ",IIFWD_MsgPriority ")
						sb.Append(vbTab & ",IIFWD_MsgStatus ")
						sb.Append(vbTab & ",IIFWD_MsgSubtype ")
						sb.Append(vbTab & ",IIFWD_ReceiptGRMN ")
						sb.Append(vbTab & ",IIFWD_ReceiptStatus ")
						sb.Append(vbTab & ",IIFWD_ReturnReceipt ")
						sb.Append(vbTab & ",IIFWD_Text ")
						sb.Append(vbTab & ",IIFWD_TimeConfirm ")
						sb.Append(vbTab & ",IIFWD_TimePosition ")
						sb.Append(vbTab & ",IIFWD_TimeReceipt ")
						sb.Append(vbTab & ",IIFWD_TimeSent ")
						sb.Append(vbTab & ",IIFWD_VehicleIgnition ")
						sb.Append(") VALUES ( ")
						sb.Append(vbTab & "@IIFWD_AccountNumber ")
						sb.Append(vbTab & ",@IIFWD_BinaryDatatype ")
						sb.Append(vbTab & ",@IIFWD_ConfirmStatus ")
						sb.Append(vbTab & ",@IIFWD_ExternalSensorAlarm ")
						sb.Append(vbTab & ",@IIFWD_GFMN ")
						sb.Append(vbTab & ",@IIFWD_Landmark ")
						sb.Append(vbTab & ",@IIFWD_MacroGroupAddress ")
						sb.Append(vbTab & ",@IIFWD_MacroNumber ")
						sb.Append(vbTab & ",@IIFWD_MacroVersion ")
						sb.Append(vbTab & ",@IIFWD_MctAddress ")
						sb.Append(vbTab & ",@IIFWD_MsgPriority ")
						sb.Append(vbTab & ",@IIFWD_MsgStatus ")
						sb.Append(vbTab & ",@IIFWD_MsgSubtype ")
						sb.Append(vbTab & ",@IIFWD_ReceiptGRMN ")
						sb.Append(vbTab & ",@IIFWD_ReceiptStatus ")
						sb.Append(vbTab & ",@IIFWD_ReturnReceipt ")
						sb.Append(vbTab & ",@IIFWD_Text ")
						sb.Append(vbTab & ",@IIFWD_TimeConfirm ")
						sb.Append(vbTab & ",@IIFWD_TimePosition ")
						sb.Append(vbTab & ",@IIFWD_TimeReceipt ")
						sb.Append(vbTab & ",@IIFWD_TimeSent ")
						sb.Append(vbTab & ",@IIFWD_VehicleIgnition ")
						sb.Append(") ")
					Else
						' The update writes all 22 non-key columns from the object, so a field
						' left Nothing or empty overwrites the stored value with NULL.
						sb.Append("UPDATE ForwardMessage_IIFWD SET ")
						sb.Append(vbTab & "IIFWD_AccountNumber = @IIFWD_AccountNumber ")
						sb.Append(vbTab & ",IIFWD_BinaryDatatype = @IIFWD_BinaryDatatype ")
						sb.Append(vbTab & ",IIFWD_ConfirmStatus = @IIFWD_ConfirmStatus ")
						sb.Append(vbTab & ",IIFWD_ExternalSensorAlarm = @IIFWD_ExternalSensorAlarm ")
						sb.Append(vbTab & ",IIFWD_GFMN = @IIFWD_GFMN ")
						sb.Append(vbTab & ",IIFWD_Landmark = @IIFWD_Landmark ")
						sb.Append(vbTab & ",IIFWD_MacroGroupAddress = @IIFWD_MacroGroupAddress ")
						sb.Append(vbTab & ",IIFWD_MacroNumber = @IIFWD_MacroNumber ")
						sb.Append(vbTab & ",IIFWD_MacroVersion = @IIFWD_MacroVersion ")
						sb.Append(vbTab & ",IIFWD_MctAddress = @IIFWD_MctAddress ")
						sb.Append(vbTab & ",IIFWD_MsgPriority = @IIFWD_MsgPriority ")
						sb.Append(vbTab & ",IIFWD_MsgStatus = @IIFWD_MsgStatus ")
						sb.Append(vbTab & ",IIFWD_MsgSubtype = @IIFWD_MsgSubtype ")
						sb.Append(vbTab & ",IIFWD_ReceiptGRMN = @IIFWD_ReceiptGRMN ")
						sb.Append(vbTab & ",IIFWD_ReceiptStatus = @IIFWD_ReceiptStatus ")
						sb.Append(vbTab & ",IIFWD_ReturnReceipt = @IIFWD_ReturnReceipt ")
						sb.Append(vbTab & ",IIFWD_Text = @IIFWD_Text ")
						sb.Append(vbTab & ",IIFWD_TimeConfirm = @IIFWD_TimeConfirm ")
						sb.Append(vbTab & ",IIFWD_TimePosition = @IIFWD_TimePosition ")
						sb.Append(vbTab & ",IIFWD_TimeReceipt = @IIFWD_TimeReceipt ")
						sb.Append(vbTab & ",IIFWD_TimeSent = @IIFWD_TimeSent ")
						sb.Append(vbTab & ",IIFWD_VehicleIgnition = @IIFWD_VehicleIgnition ")
						sb.Append("WHERE" & vbTab & "IIFWD_MsgNumber = @IIFWD_MsgNumber ")
						' The key parameter is added before the value parameters. SqlClient binds
						' parameters by name, so their order in the collection does not matter.
						.Parameters.AddWithValue("@IIFWD_MsgNumber", [obj]._IifwdMsgnumber.Value)
					End If

					' Every value parameter is added in both branches, so the statement finds all
					' 22 names whether INSERT or UPDATE was built.
					If [obj]._IifwdAccountnumber.HasValue = True Then
						.Parameters.AddWithValue("@IIFWD_AccountNumber", [obj]._IifwdAccountnumber.Value)
					Else
						' A NULL is sent through a parameter with an explicit SqlDbType, which
						' gives the server a declared type for the NULL instead of one inferred
						' from DBNull.
						.Parameters.Add("@IIFWD_AccountNumber", SqlDbType.Int)
						.Parameters("@IIFWD_AccountNumber").Value = System.DBNull.Value
					End If

					If [obj]._IifwdBinarydatatype.HasValue = True Then
						.Parameters.AddWithValue("@IIFWD_BinaryDatatype", [obj]._IifwdBinarydatatype.Value)
					Else
						.Parameters.Add("@IIFWD_BinaryDatatype", SqlDbType.Int)
						.Parameters("@IIFWD_BinaryDatatype").Value = System.DBNull.Value
					End If

					If [obj]._IifwdConfirmstatus.HasValue = True Then
						.Parameters.AddWithValue("@IIFWD_ConfirmStatus", [obj]._IifwdConfirmstatus.Value)
					Else
						.Parameters.Add("@IIFWD_ConfirmStatus", SqlDbType.Int)
						.Parameters("@IIFWD_ConfirmStatus").Value = System.DBNull.Value
					End If

					If [obj]._IifwdExternalsensoralarm.HasValue = True Then
						.Parameters.AddWithValue("@IIFWD_ExternalSensorAlarm", [obj]._IifwdExternalsensoralarm.Value)
					Else
						.Parameters.Add("@IIFWD_ExternalSensorAlarm", SqlDbType.Int)
						.Parameters("@IIFWD_ExternalSensorAlarm").Value = System.DBNull.Value
					End If

					If [obj]._IifwdGfmn.HasValue = True Then
						.Parameters.AddWithValue("@IIFWD_GFMN", [obj]._IifwdGfmn.Value)
					Else
						.Parameters.Add("@IIFWD_GFMN", SqlDbType.Int)
						.Parameters("@IIFWD_GFMN").Value = System.DBNull.Value
					End If

					' This is the same empty-or-Nothing test as in MontaFiltros. Both an empty
					' string and Nothing are stored as NULL, and CarregaDR reads that NULL back as
					' String.Empty.
					If [obj]._IifwdLandmark <> String.Empty Then
						.Parameters.AddWithValue("@IIFWD_Landmark", [obj]._IifwdLandmark)
					Else
						.Parameters.Add("@IIFWD_Landmark", SqlDbType.VarChar)
						.Parameters("@IIFWD_Landmark").Value = System.DBNull.Value
					End If

					If [obj]._IifwdMacrogroupaddress.HasValue = True Then
						.Parameters.AddWithValue("@IIFWD_MacroGroupAddress", [obj]._IifwdMacrogroupaddress.Value)
					Else
						.Parameters.Add("@IIFWD_MacroGroupAddress", SqlDbType.Int)
						.Parameters("@IIFWD_MacroGroupAddress").Value = System.DBNull.Value
					End If

					If [obj]._IifwdMacronumber.HasValue = True Then
						.Parameters.AddWithValue("@IIFWD_MacroNumber", [obj]._IifwdMacronumber.Value)
					Else
						.Parameters.Add("@IIFWD_MacroNumber", SqlDbType.Int)
						.Parameters("@IIFWD_MacroNumber").Value = System.DBNull.Value
					End If

					If [obj]._IifwdMacroversion.HasValue = True Then
						.Parameters.AddWithValue("@IIFWD_MacroVersion", [obj]._IifwdMacroversion.Value)
					Else
						.Parameters.Add("@IIFWD_MacroVersion", SqlDbType.Int)
						.Parameters("@IIFWD_MacroVersion").Value = System.DBNull.Value
					End If

					If [obj]._IifwdMctaddress.HasValue = True Then
						.Parameters.AddWithValue("@IIFWD_MctAddress", [obj]._IifwdMctaddress.Value)
					Else
						.Parameters.Add("@IIFWD_MctAddress", SqlDbType.Int)
						.Parameters("@IIFWD_MctAddress").Value = System.DBNull.Value
					End If

					If [obj]._IifwdMsgpriority.HasValue = True Then
						.Parameters.AddWithValue("@IIFWD_MsgPriority", [obj]._IifwdMsgpriority.Value)
					Else
						.Parameters.Add("@IIFWD_MsgPriority", SqlDbType.Int)
						.Parameters("@IIFWD_MsgPriority").Value = System.DBNull.Value
					End If

					If [obj]._IifwdMsgstatus.HasValue = True Then
						.Parameters.AddWithValue("@IIFWD_MsgStatus", [obj]._IifwdMsgstatus.Value)
					Else
						.Parameters.Add("@IIFWD_MsgStatus", SqlDbType.SmallInt)
						.Parameters("@IIFWD_MsgStatus").Value = System.DBNull.Value
					End If

					If [obj]._IifwdMsgsubtype.HasValue = True Then
						.Parameters.AddWithValue("@IIFWD_MsgSubtype", [obj]._IifwdMsgsubtype.Value)
					Else
						.Parameters.Add("@IIFWD_MsgSubtype", SqlDbType.Int)
						.Parameters("@IIFWD_MsgSubtype").Value = System.DBNull.Value
					End If

					If [obj]._IifwdReceiptgrmn.HasValue = True Then
						.Parameters.AddWithValue("@IIFWD_ReceiptGRMN", [obj]._IifwdReceiptgrmn.Value)
					Else
						.Parameters.Add("@IIFWD_ReceiptGRMN", SqlDbType.Int)
						.Parameters("@IIFWD_ReceiptGRMN").Value = System.DBNull.Value
					End If

					If [obj]._IifwdReceiptstatus.HasValue = True Then
						.Parameters.AddWithValue("@IIFWD_ReceiptStatus", [obj]._IifwdReceiptstatus.Value)
					Else
						.Parameters.Add("@IIFWD_ReceiptStatus", SqlDbType.Int)
						.Parameters("@IIFWD_ReceiptStatus").Value = System.DBNull.Value
					End If

					If [obj]._IifwdReturnreceipt.HasValue = True Then
						.Parameters.AddWithValue("@IIFWD_ReturnReceipt", [obj]._IifwdReturnreceipt.Value)
					Else
						.Parameters.Add("@IIFWD_ReturnReceipt", SqlDbType.Int)
						.Parameters("@IIFWD_ReturnReceipt").Value = System.DBNull.Value
					End If

					If [obj]._IifwdText <> String.Empty Then
						.Parameters.AddWithValue("@IIFWD_Text", [obj]._IifwdText)
					Else
						.Parameters.Add("@IIFWD_Text", SqlDbType.VarChar)
						.Parameters("@IIFWD_Text").Value = System.DBNull.Value
					End If

					If [obj]._IifwdTimeconfirm.HasValue = True Then
						.Parameters.AddWithValue("@IIFWD_TimeConfirm", [obj]._IifwdTimeconfirm.Value)
					Else
						' A date field without a value is sent as a DateTime-typed NULL. With a
						' value, AddWithValue infers the type from the Date.
						.Parameters.Add("@IIFWD_TimeConfirm", SqlDbType.DateTime)
						.Parameters("@IIFWD_TimeConfirm").Value = System.DBNull.Value
					End If

					If [obj]._IifwdTimeposition.HasValue = True Then
						.Parameters.AddWithValue("@IIFWD_TimePosition", [obj]._IifwdTimeposition.Value)
					Else
						.Parameters.Add("@IIFWD_TimePosition", SqlDbType.DateTime)
						.Parameters("@IIFWD_TimePosition").Value = System.DBNull.Value
					End If

					If [obj]._IifwdTimereceipt.HasValue = True Then
						.Parameters.AddWithValue("@IIFWD_TimeReceipt", [obj]._IifwdTimereceipt.Value)
					Else
						.Parameters.Add("@IIFWD_TimeReceipt", SqlDbType.DateTime)
						.Parameters("@IIFWD_TimeReceipt").Value = System.DBNull.Value
					End If

					If [obj]._IifwdTimesent.HasValue = True Then
						.Parameters.AddWithValue("@IIFWD_TimeSent", [obj]._IifwdTimesent.Value)
					Else
						.Parameters.Add("@IIFWD_TimeSent", SqlDbType.DateTime)
						.Parameters("@IIFWD_TimeSent").Value = System.DBNull.Value
					End If

					If [obj]._IifwdVehicleignition.HasValue = True Then
						.Parameters.AddWithValue("@IIFWD_VehicleIgnition", [obj]._IifwdVehicleignition.Value)
					Else
						.Parameters.Add("@IIFWD_VehicleIgnition", SqlDbType.Int)
						.Parameters("@IIFWD_VehicleIgnition").Value = System.DBNull.Value
					End If

					' The text is assigned only after all parameters are added; until this point
					' the command has no CommandText.
					.CommandText = sb.ToString
					'Executa o comando
					If .ExecuteNonQuery = 0 Then
						'Se nao atualizou nenhum registro, houve concorrencia de acesso
						oApplicationException = New ApplicationException(String.Format( _
						ML.Valor("WDadoAlteradoM"), ML.Valor("TabForwardMessage_IIFWDSingular")))
						'Faz o Rollback da transacao
						If bExternalTrans = False Then
							' A zero-row result is treated as a concurrent change; for an UPDATE
							' it means no row with this message number is left. An owned
							' transaction is undone here, and a borrowed one is left for the
							' caller to decide.
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing  'nao deve fazer o Dispose novamente no Finally
						End If
						' Exit Try skips the identity read and the commit and goes straight to
						' Finally, which clears the message number of an insert. The stored
						' exception is thrown after the Try block.
						Exit Try
					End If
				End With

				'Guarda o Id gerado
				If bInsert = True Then
					' Parameters are cleared so the SELECT does not carry the 22 values of the
					' insert.
					oCmd.Parameters.Clear()
					' Runs on the same connection and transaction right after the INSERT, so
					' @@IDENTITY gives the last identity value generated in this session.
					oCmd.CommandText = "SELECT @@IDENTITY"
					' ExecuteScalar returns the identity as a Decimal, which CType narrows to
					' Integer. The object now carries the key, so a later Salva on it issues an
					' UPDATE.
					[obj]._IifwdMsgnumber = CType(oCmd.ExecuteScalar(), Integer)
				End If
			End Using


			'Faz o Commit da transacao
			If bExternalTrans = False Then
				' Only an owned transaction is committed here. With a borrowed one, the changes
				' stay pending until the caller commits.
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing  'nao deve fazer o Dispose novamente no Finally
			End If

		Catch excp As SqlException

			' The SQL Server error number is compared with SQL_CHAVE_DUPLICADA and
			' SQL_CHAVE_INDICE_DUPLICADA so duplicate-key failures get their own message. Every
			' other SqlException gets the general save message.
			If excp.Number = SQL_CHAVE_DUPLICADA Or excp.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				oApplicationException = New ApplicationException(String.Format( _
				  ML.Valor("WErroJaCadastradoM"), ML.Valor("TabForwardMessage_IIFWDSingular"), _
				  String.Empty), excp)
			Else
				oApplicationException = New ApplicationException(String.Format( _
				  ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabForwardMessage_IIFWDSingular")), excp)
			End If
			'Faz o Rollback da transacao
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				' SqlTransaction.Connection is Nothing once the transaction has completed or its
				' connection has failed, so Rollback is called only while it can still run.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing  'nao deve fazer o Dispose novamente no Finally
			End If
			'Levanta a exceção novamente
			Throw oApplicationException

		Catch excp As Exception

			' Failures that are not SqlException, such as a cast error or a late-bound call on an
			' unsuitable Trans, get the general save message.
			oApplicationException = New ApplicationException(String.Format( _
			  ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabForwardMessage_IIFWDSingular")), excp)
			'Faz o Rollback da transacao
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing  'nao deve fazer o Dispose novamente no Finally
			End If
			'Levanta a exceção novamente
			Throw oApplicationException

		Finally
			' Runs on every exit. When an insert failed, any identity that was read is discarded,
			' so the object still counts as new and the next Salva inserts again instead of
			' updating a row that was rolled back.
			If bInsert AndAlso oApplicationException IsNot Nothing Then [obj]._IifwdMsgnumber = Nothing
			'Libera conexão
			If bExternalTrans = False Then
				' The owned connection is released even when a Catch block has just thrown,
				' because Finally runs before the exception leaves the method.
				DBControl.ReleaseDBConnection(objCn)
			End If
		End Try

		'Verifica se ocorreu alguma exceção
		If oApplicationException Is Nothing = False Then
			' Reached only on the zero-rows path; the Catch blocks throw on their own.
			Throw oApplicationException
		End If


	End Sub

	''' <summary>
	''' Remove um objeto BOForwardmessage
	''' </summary>
	Public Shared Sub Remove( _
	  ByRef obj As BOForwardmessage, _
	  Optional ByVal Trans As Object = Nothing)


		' Remove follows Salva's connection and transaction rules. Having no Finally block, it
		' collects every error and throws only after releasing the connection.
		Dim objCn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oApplicationException As ApplicationException = Nothing
		Dim bExternalTrans As Boolean

		'Obtém conexão
		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				objCn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch excp As Exception
				Throw New ApplicationException( _
				 String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabForwardMessage_IIFWDSingular")), excp)
			End Try
		Else
			bExternalTrans = True
			objCn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If

		'Remove objeto
		Try
			'Inicia a transacao
			If bExternalTrans = False Then
				' An owned transaction wraps the single DELETE, so the connection has no pending
				' work when it is released.
				Trans = objCn.BeginTransaction()
			End If

			Using oCmd As New SqlCommand
				oCmd.Connection = objCn
				oCmd.Transaction = CType(Trans, SqlTransaction)
				With oCmd
					sb = New StringBuilder
					sb.Append("DELETE FROM ForwardMessage_IIFWD ")
					sb.Append("WHERE" & vbTab & "IIFWD_MsgNumber = @IIFWD_MsgNumber ")
					' Reading Value on an object without a message number throws
					' InvalidOperationException, which the general Catch wraps as a removal error,
					' so an unsaved object cannot be removed.
					.Parameters.AddWithValue("@IIFWD_MsgNumber", [obj]._IifwdMsgnumber.Value)

					' The affected row count is not checked, so deleting a number that no longer
					' exists completes without error.
					.CommandText = sb.ToString
					'Executa o comando
					.ExecuteNonQuery()
				End With
			End Using 'aqui fecha com ultima instrucao using

			'Faz o Commit da transacao
			If bExternalTrans = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing  'nao deve fazer o Dispose novamente no Finally
			End If
		Catch excp As SqlException

			' A SqlException whose number equals SQL_POSSUI_DEPENDENCIAS gets its own dependency
			' message. Every other SQL failure gets the general removal message.
			If excp.Number = SQL_POSSUI_DEPENDENCIAS Then
				oApplicationException = New ApplicationException(String.Format( _
				  ML.Valor("WErroDependenciaM"), ML.Valor("TabForwardMessage_IIFWDSingular")), excp)
			Else
				oApplicationException = New ApplicationException(String.Format( _
				  ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabForwardMessage_IIFWDSingular")), excp)
			End If

			'Faz o Rollback da transacao
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				' This is the same guard as in Salva: roll back only while the transaction still
				' holds a connection, then dispose it.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing  'nao deve fazer o Dispose novamente no Finally
			End If
		Catch excp As Exception

			oApplicationException = New ApplicationException(String.Format( _
			  ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabForwardMessage_IIFWDSingular")), excp)
			'Faz o Rollback da transacao
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing  'nao deve fazer o Dispose novamente no Finally
			End If
		End Try

		'Libera conexão
		If bExternalTrans = False Then
			' Runs after both success and a caught failure, since the Catch blocks here do not
			' rethrow.
			DBControl.ReleaseDBConnection(objCn)
		End If
		'Verifica se ocorreu alguma exceção
		If oApplicationException Is Nothing = False Then
			' The wrapped error reaches the caller only now, after an owned connection is back
			' with DBControl. A borrowed transaction is left as it is.
			Throw oApplicationException
		End If


	End Sub

End Class
