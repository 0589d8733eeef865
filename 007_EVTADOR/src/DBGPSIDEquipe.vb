' Reads and writes rows of the GPS_ID_EQUIPES table, which links a GPS id to a team code over a
' start and end date. BOGPSIDEquipe objects are loaded by key, by GPS id or by team, and lists,
' DataTables or arrays can be built from a FiltroGPSIDEquipe. Every query starts from SqlSelect,
' MontaFiltros adds the filter clauses, and CarregaDR copies each row into an object. Salva
' inserts or updates the row under a TSTAMP check, and Remove deletes it. Each public method takes
' an optional transaction: without one it opens and releases its own connection, and with one it
' runs on the caller's connection and leaves commit, rollback and release to the caller.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

Public Class DBGPSIDEquipe

	Friend BOGPSIDEquipe As Object

	'**************************************************************************
	'*** CARREGA
	'*** PK do objeto
	'**************************************************************************

	Public Shared Function Carrega(ByRef obj As BOGPSIDEquipe, ByVal CodGpsIdEquipe As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		' The connection is Nothing until it is opened here or taken from Trans. Every exit path
		' must release it only when this method opened it.
		Dim DB As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim eLast As ApplicationException = Nothing
		Dim DRObj As SqlClient.SqlDataReader = Nothing

		' efetua a carga pela PK
		Carrega = False
		' The connection comes from obj.CurrentDB, so the object has to exist before the call.
		' With a transaction, its connection is reused so the read sees the caller's uncommitted
		' changes.
		If (Trans Is Nothing) Then
			Try
				DB = DBControl.GetDBConnection(obj.CurrentDB)
			Catch e As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), "GPS_ID_EQUIPES"), e)
			End Try
		Else
			' Trans is late-bound, so any object passed must expose Connection and convert to
			' SqlTransaction.
			DB = CType(Trans.Connection, SqlConnection)
		End If

		' Errors are kept in eLast rather than thrown at once. The connection is then released
		' before the exception leaves the method.
		Try
			sb = New StringBuilder
			sb.Append(SqlSelect)
			sb.Append("WHERE  COD_GPSID_Equipe = @COD_GPSID_Equipe ")

			Using cmd As New SqlCommand(sb.ToString(), DB)
				cmd.Parameters.AddWithValue("@COD_GPSID_Equipe", CodGpsIdEquipe)
				If Trans IsNot Nothing Then
					cmd.Transaction = CType(Trans, SqlTransaction)
				End If
				DRObj = cmd.ExecuteReader
				' Only the first row is read. With no match, obj is left untouched and the
				' function returns False.
				If (DRObj.Read) Then
					Carrega = True
					CarregaDR(DRObj, obj)
				End If
				DRObj.Close()
			End Using

		Catch ex As Exception
			' FechaDataReader receives DRObj even when the failure happened before ExecuteReader,
			' in which case it is still Nothing.
			Call DBControl.FechaDataReader(DRObj)
			eLast = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), "GPS_ID_EQUIPES"), ex)
		End Try

		' A caller's connection is never released here, because it belongs to the open
		' transaction.
		If Trans Is Nothing Then
			Call DBControl.ReleaseDBConnection(DB)
		End If
		If eLast IsNot Nothing Then
			Throw eLast
		End If
	End Function

	''' <summary>
	''' Works like Carrega but matches on GPS_ID. It returns True when a row was found and loaded
	''' into obj, and False otherwise.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOGPSIDEquipe, ByVal GPSId As String, Optional ByVal Trans As Object = Nothing)
		Dim DB As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim eLast As ApplicationException = Nothing
		Dim DRObj As SqlClient.SqlDataReader = Nothing

		CarregaAK1 = False
		If (Trans Is Nothing) Then
			Try
				DB = DBControl.GetDBConnection(obj.CurrentDB)
			Catch e As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), "GPS_ID_EQUIPES"), e)
			End Try
		Else
			DB = CType(Trans.Connection, SqlConnection)
		End If

		Try
			Using cmd As New SqlCommand()
				sb = New StringBuilder
				sb.Append(SqlSelect)
				sb.Append("WHERE  GPS_ID = @GPS_ID ")
				cmd.Parameters.AddWithValue("@GPS_ID", GPSId)
				cmd.CommandText = sb.ToString()
				cmd.Connection = DB
				If Trans IsNot Nothing Then
					cmd.Transaction = CType(Trans, SqlTransaction)
				End If
				DRObj = cmd.ExecuteReader
				If (DRObj.Read) Then
					CarregaAK1 = True
					CarregaDR(DRObj, obj)
				End If
				DRObj.Close()
				' DRObj is cleared after a successful close, so the catch path does not try to
				' close it again.
				DRObj = Nothing
			End Using
		Catch ex As Exception
			Call DBControl.FechaDataReader(DRObj)
			eLast = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), "GPS_ID_EQUIPES"), ex)
		End Try

		If Trans Is Nothing Then
			Call DBControl.ReleaseDBConnection(DB)
		End If
		If eLast IsNot Nothing Then
			Throw eLast
		End If
	End Function

	''' <summary>
	''' Works like Carrega but matches on COD_Equipe. When several rows share the team, only the
	''' first one the server returns is loaded.
	''' </summary>
	Public Shared Function CarregaAK2(ByRef obj As BOGPSIDEquipe, ByVal CodEquipe As Integer, Optional ByVal Trans As Object = Nothing)
		Dim DB As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim eLast As ApplicationException = Nothing
		Dim DRObj As SqlClient.SqlDataReader = Nothing

		CarregaAK2 = False
		If (Trans Is Nothing) Then
			Try
				DB = DBControl.GetDBConnection(obj.CurrentDB)
			Catch e As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), "GPS_ID_EQUIPES"), e)
			End Try
		Else
			DB = CType(Trans.Connection, SqlConnection)
		End If

		Try
			Using cmd As New SqlCommand()
				sb = New StringBuilder
				sb.Append(SqlSelect)
				sb.Append("WHERE  COD_Equipe = @COD_Equipe ")
				cmd.Parameters.AddWithValue("@COD_Equipe", CodEquipe)
				cmd.CommandText = sb.ToString()
				cmd.Connection = DB
				If Trans IsNot Nothing Then
					cmd.Transaction = CType(Trans, SqlTransaction)
				End If
				DRObj = cmd.ExecuteReader
				If (DRObj.Read) Then
					CarregaAK2 = True
					CarregaDR(DRObj, obj)
				End If
				DRObj.Close()
				DRObj = Nothing
			End Using
		Catch ex As Exception
			Call DBControl.FechaDataReader(DRObj)
			eLast = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), "GPS_ID_EQUIPES"), ex)
		End Try

		If Trans Is Nothing Then
			Call DBControl.ReleaseDBConnection(DB)
		End If
		If eLast IsNot Nothing Then
			Throw eLast
		End If
	End Function

	'**************************************************************************
	'*** CARREGA LISTA por Filtro
	'**************************************************************************

	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroGPSIDEquipe, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		Dim DB As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim eLast As ApplicationException = Nothing
		Dim DRLista As SqlClient.SqlDataReader = Nothing
		Dim PrimeiroFiltro As Boolean = False
		Dim ObjItem As SyleNia.ListItem
		Dim sbExceptions As StringBuilder

		' cria a conexão com o banco de dados
		If (Trans Is Nothing) Then
			Try
				' This method always uses the GPS database, while the other loaders use
				' obj.CurrentDB or Producao.
				DB = DBControl.GetDBConnection(eDatabases.GPS)
			Catch e As Exception
				Throw New ApplicationException("gpsidequipes: Erro durante a conexão com o banco de dados. ", e)
			End Try
		Else
			DB = CType(Trans.Connection, SqlConnection)
		End If

		Try
			Using cmd As New SqlCommand()
				sb = New StringBuilder
				sb.Append("SELECT	")
				' nMaxReg of zero or less means no TOP clause. For example, 20 gives "SELECT TOP
				' 20 COD_GPSID_Equipe, GPS_ID".
				If (nMaxReg > 0) Then
					sb.AppendFormat("TOP {0} ", nMaxReg.ToString())
				End If
				sb.Append("COD_GPSID_Equipe, GPS_ID ")
				sb.Append("FROM	GPS_ID_EquipeS AS P ")
				' The table alias P lets the P.-qualified conditions from MontaFiltros apply to
				' this custom column list. PrimeiroFiltro comes back True if a WHERE was already
				' written.
				MontaFiltros(Filtro, sb, cmd, PrimeiroFiltro)

				' The exclusion clause joins with WHERE or AND depending on whether MontaFiltros
				' wrote any condition. An empty or Nothing exception list adds nothing.
				If ((oExceptionList IsNot Nothing) AndAlso (oExceptionList.Items.Count > 0)) Then
					If (Not PrimeiroFiltro) Then
						sb.Append(" WHERE ")
						PrimeiroFiltro = True
					Else
						sb.Append(" AND ")
					End If
					sb.Append(" COD_GPSID_Equipe NOT IN ( ")
					sbExceptions = New StringBuilder
					Dim nExcecao As Integer = 0
					' Each excluded key gets its own numbered parameter. Two items give "NOT IN (
					' @Excecao0,@Excecao1 )" with their Values bound to those names.
					For Each ObjItem In oExceptionList.Items
						If (sbExceptions.Length > 0) Then
							sbExceptions.Append(",")
						End If
						sbExceptions.Append("@Excecao" & nExcecao.ToString())
						cmd.Parameters.AddWithValue("@Excecao" & nExcecao.ToString(), ObjItem.Value)
						nExcecao += 1
					Next
					sb.Append(sbExceptions.ToString())
					sb.Append(" ) ")
				End If

				' Sorts by the second selected column, GPS_ID, so the list appears in GPS id
				' order.
				sb.Append("ORDER BY 2 ")

				cmd.CommandText = sb.ToString()
				cmd.Connection = DB
				If Trans IsNot Nothing Then
					cmd.Transaction = CType(Trans, SqlTransaction)
				End If
				DRLista = cmd.ExecuteReader
				' The list is cleared only after the query has run, so a failed query leaves the
				' previous items in place.
				oList.Items.Clear()
				Do While DRLista.Read
					' Column index 1 is GPS_ID and index 0 is the key, matching the column order
					' built above.
					oList.Items.Add(New SyleNia.ListItem(Convert.ToString(DRLista(1)), DRLista(0)))
				Loop
				DRLista.Close()
				DRLista = Nothing
			End Using
		Catch ex As Exception
			Call DBControl.FechaDataReader(DRLista)
			eLast = New ApplicationException("Erro durante a carga da gpsidequipes. ", ex)
		End Try

		' libera a conexão
		If Trans Is Nothing Then
			Call DBControl.ReleaseDBConnection(DB)
		End If
		If eLast IsNot Nothing Then
			Throw eLast
		End If
	End Sub

	''' <summary>
	''' Returns every filtered row as a DataTable with the SqlSelect columns. With no filter set, it
	''' returns all rows, limited only by nMaxReg.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroGPSIDEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
		Dim DB As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim eLast As ApplicationException = Nothing
		Dim PrimeiroFiltro As Boolean = False
		Dim objDT As New DataTable

		If (Trans Is Nothing) Then
			Try
				DB = DBControl.GetDBConnection(eDatabases.Producao)
			Catch e As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), "GPS_ID_EQUIPES"), e)
			End Try
		Else
			DB = CType(Trans.Connection, SqlConnection)
		End If

		Try
			Using cmd As New SqlCommand()
				sb = New StringBuilder
				sb.Append(SqlSelect)
				If (nMaxReg > 0) Then
					' Replace changes every "SELECT" in the builder, which at this point holds
					' only the SqlSelect text. It has to run before MontaFiltros appends anything.
					' For example, 50 turns the start into "SELECT TOP 50".
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
				End If
				MontaFiltros(Filtro, sb, cmd, PrimeiroFiltro)
				cmd.CommandText = sb.ToString()
				cmd.Connection = DB
				If Trans IsNot Nothing Then
					cmd.Transaction = CType(Trans, SqlTransaction)
				End If
				objDT = New DataTable
				Dim DA As New SqlDataAdapter(cmd)
				' Fill opens and closes the connection only if it is not already open. On failure,
				' the table is never returned because eLast is thrown.
				DA.Fill(objDT)
				DA.Dispose()
			End Using
		Catch ex As Exception
			eLast = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), "GPS_ID_EQUIPES"), ex)
		End Try

		If Trans Is Nothing Then
			Call DBControl.ReleaseDBConnection(DB)
		End If
		If eLast IsNot Nothing Then
			Throw eLast
		End If


		' devolve o DT
		Return objDT
	End Function


	'**************************************************************************
	'*** CARREGA ARRAY DE OBJETOS por Filtro
	'**************************************************************************

	Public Shared Function CarregaArray(ByVal Filtro As FiltroGPSIDEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOGPSIDEquipe()
		Dim DB As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim eLast As ApplicationException = Nothing
		Dim DRObj As SqlClient.SqlDataReader = Nothing
		Dim PrimeiroFiltro As Boolean = False
		Dim aObjs As New ArrayList

		Dim Obj As BOGPSIDEquipe

		' cria a conexão com o banco de dados
		If (Trans Is Nothing) Then
			Try
				DB = DBControl.GetDBConnection(eDatabases.Producao)
			Catch e As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), "GPS_ID_EQUIPES"), e)
			End Try
		Else
			DB = CType(Trans.Connection, SqlConnection)
		End If


		Try
			Using cmd As New SqlCommand()
				sb = New StringBuilder
				sb.Append(SqlSelect)
				If (nMaxReg > 0) Then
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
				End If
				MontaFiltros(Filtro, sb, cmd, PrimeiroFiltro)
				cmd.CommandText = sb.ToString()
				cmd.Connection = DB
				If Trans IsNot Nothing Then
					cmd.Transaction = CType(Trans, SqlTransaction)
				End If
				DRObj = cmd.ExecuteReader
				Do While DRObj.Read
					' A new object is made for each row, because CarregaDR overwrites every field
					' of the object it is given.
					Obj = New BOGPSIDEquipe
					CarregaDR(DRObj, Obj)
					aObjs.Add(Obj)
				Loop
				DRObj.Close()
				DRObj = Nothing
			End Using
		Catch ex As Exception
			Call DBControl.FechaDataReader(DRObj)
			eLast = New ApplicationException("Erro durante a carga do array de gpsidEquipes. ", ex)
		End Try

		' libera a conexão
		If Trans Is Nothing Then
			Call DBControl.ReleaseDBConnection(DB)
		End If
		If eLast IsNot Nothing Then
			Throw eLast
		End If

		' devolve o array
		Return aObjs.ToArray(GetType(BOGPSIDEquipe))
	End Function


	'**************************************************************************
	'*** MONTA FILTROS
	'**************************************************************************

	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroGPSIDEquipe, ByRef sb As StringBuilder, ByRef oCmd As System.Data.SqlClient.SqlCommand, ByRef bWhere As Boolean)
		If (Filtro IsNot Nothing) Then
			' bDataFim True limits the result to rows whose end date is NULL. False or no value
			' adds no condition.
			If (Filtro.bDataFim.HasValue) Then
				If (Filtro.bDataFim.Value) Then
					If (Not bWhere) Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					sb.Append("	P.DATA_FIM IS NULL ")
				End If
			End If

			If Filtro.CodGpsIdEquipe.HasValue Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_GPSID_Equipe = @COD_GPSID_Equipe ")
				oCmd.Parameters.AddWithValue("@COD_GPSID_Equipe", Filtro.CodGpsIdEquipe.Value)
			End If

			If Filtro.CodGpsIdEquipeI.HasValue Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_GPSID_Equipe >= @CodGpsIdEquipeI ")
				oCmd.Parameters.AddWithValue("@CodGpsIdEquipeI", Filtro.CodGpsIdEquipeI.Value)
			End If

			If Filtro.CodGpsIdEquipeF.HasValue Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_GPSID_Equipe <= @CodGpsIdEquipeF ")
				oCmd.Parameters.AddWithValue("@CodGpsIdEquipeF", Filtro.CodGpsIdEquipeF.Value)
			End If

			If Filtro.CodEquipe.HasValue Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_Equipe = @CodEquipe ")
				oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
			End If

			If Filtro.CodEquipeI.HasValue Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_Equipe >= @CodEquipeI ")
				oCmd.Parameters.AddWithValue("@CodEquipeI", Filtro.CodEquipeI.Value)
			End If

			If Filtro.CodEquipeF.HasValue Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_Equipe <= @CodEquipeF ")
				oCmd.Parameters.AddWithValue("@CodEquipeF", Filtro.CodEquipeF.Value)
			End If

			If Filtro.DataInicio.HasValue Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_INICIO = @DataInicio ")
				oCmd.Parameters.AddWithValue("@DataInicio", Filtro.DataInicio.Value)
			End If

			If Filtro.DataInicioI.HasValue Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_INICIO >= @DataInicioI ")
				oCmd.Parameters.AddWithValue("@DataInicioI", Filtro.DataInicioI.Value)
			End If

			If Filtro.DataInicioF.HasValue Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_INICIO <= @DataInicioF ")
				oCmd.Parameters.AddWithValue("@DataInicioF", Filtro.DataInicioF.Value)
			End If

			If Filtro.DataFim.HasValue Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_FIM = @DataFim ")
				oCmd.Parameters.AddWithValue("@DataFim", Filtro.DataFim.Value)
			End If

			If Filtro.DataFimI.HasValue Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_FIM >= @DataFimI ")
				oCmd.Parameters.AddWithValue("@DataFimI", Filtro.DataFimI.Value)
			End If

			If Filtro.DataFimF.HasValue Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_FIM <= @DataFimF ")
				oCmd.Parameters.AddWithValue("@DataFimF", Filtro.DataFimF.Value)
			End If

			' In VB, Nothing compares equal to String.Empty, so both skip this filter. Otherwise
			' the value is matched as a prefix of GPS_ID.
			If (Filtro.GPSId <> String.Empty) Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.GPS_ID LIKE @GPSId + '%' ")
				oCmd.Parameters.AddWithValue("@GPSId", Filtro.GPSId)
			End If
		End If
	End Sub


	'**************************************************************************
	'*** SELECT STATEMENT
	'**************************************************************************

	Protected Shared Function SqlSelect() As String
		Dim sb As New StringBuilder
		sb.Append("SELECT	COD_GPSID_EQUIPE ")
		sb.Append("	,P.COD_EQUIPE ")
		sb.Append("	,P.DATA_INICIO ")
		sb.Append("	,P.DATA_FIM ")
		' TSTAMP is read as INT and stored as is in obj._Tstamp. Salva depends on this form when
		' it compares it for the update check.
		sb.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("	,P.GPS_ID ")
		sb.Append("FROM	GPS_ID_EQUIPES P ")
		Return sb.ToString()
	End Function

	'**************************************************************************
	'*** CARREGA DE DATAREADER
	'**************************************************************************

	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOGPSIDEquipe)
		If Not oDR("COD_GPSID_Equipe") Is System.DBNull.Value Then
			obj._CodGpsIdEquipe = CType(oDR("COD_GPSID_Equipe"), Integer)
		Else
			obj._CodGpsIdEquipe = Nothing
		End If

		If Not oDR("COD_Equipe") Is System.DBNull.Value Then
			obj._CodEquipe = CType(oDR("COD_Equipe"), Integer)
		Else
			obj._CodEquipe = Nothing
		End If

		If Not oDR("DATA_INICIO") Is System.DBNull.Value Then
			obj._DataInicio = CType(oDR("DATA_INICIO"), DateTime)
		Else
			obj._DataInicio = Nothing
		End If

		If Not oDR("DATA_FIM") Is System.DBNull.Value Then
			obj._DataFim = CType(oDR("DATA_FIM"), DateTime)
		Else
			obj._DataFim = Nothing
		End If
		If Not oDR("TSTAMP") Is System.DBNull.Value Then
			' Stored as the INT produced by the CAST in SqlSelect. Salva later sends this value
			' back as @TSTAMP.
			obj._Tstamp = oDR("TSTAMP")
		Else
			obj._Tstamp = Nothing
		End If

		If Not oDR("GPS_ID") Is System.DBNull.Value Then
			obj._GPSId = oDR("GPS_ID")
		Else
			' A NULL GPS_ID becomes an empty string. Salva writes an empty string back as NULL, so
			' a loaded and saved row keeps its NULL.
			obj._GPSId = String.Empty
		End If
	End Sub

	'**************************************************************************
	'*** SALVA
	'**************************************************************************

	Public Shared Sub Salva(ByRef obj As BOGPSIDEquipe, Optional ByVal Trans As Object = Nothing)
		Dim DB As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim eLast As ApplicationException = Nothing
		Dim bInTrans As Boolean

		If Trans Is Nothing Then
			bInTrans = False
			Try
				DB = DBControl.GetDBConnection(obj.CurrentDB)
			Catch e As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), "GPS_ID_EQUIPES"), e)
			End Try
		Else
			bInTrans = True
			DB = CType(Trans.Connection, SqlConnection)
		End If

		Try
			' The method's own transaction covers the write and the TSTAMP read-back, so both
			' succeed or neither does.
			If Not bInTrans Then
				Trans = DB.BeginTransaction
			End If

			Using cmd As New SqlCommand()
				cmd.Connection = DB
				cmd.Transaction = CType(Trans, SqlTransaction)
				sb = New StringBuilder
				With cmd
					If Not obj._CodGpsIdEquipe.HasValue Then
						sb.Append("INSERT INTO GPS_ID_EQUIPES( ")
						sb.Append("	COD_Equipe ")
						sb.Append("	,DATA_INICIO ")
						sb.Append("	,DATA_FIM ")
						sb.Append("	,GPS_ID ")
						sb.Append(") VALUES ( ")
						sb.Append("	@COD_Equipe ")
						sb.Append("	,@DATA_INICIO ")
						sb.Append("	,@DATA_FIM ")
						sb.Append("	,@GPS_ID ")
						sb.Append(") ")
					Else
						sb.Append("UPDATE GPS_ID_EQUIPES SET ")
						sb.Append("	COD_Equipe = @COD_Equipe ")
						sb.Append("	,DATA_INICIO = @DATA_INICIO ")
						sb.Append("	,DATA_FIM = @DATA_FIM ")
						sb.Append("	,GPS_ID = @GPS_ID ")
						sb.Append("WHERE	COD_GPSID_Equipe = @COD_GPSID_Equipe ")
						.Parameters.AddWithValue("@COD_GPSID_Equipe", obj._CodGpsIdEquipe.Value)
						' The row's current stamp must match the one loaded earlier. If another
						' save changed the row in between, no row matches and the update affects
						' zero rows.
						sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If
					If obj._CodEquipe.HasValue Then
						.Parameters.AddWithValue("@COD_Equipe", obj._CodEquipe.Value)
					Else
						' Null values get an explicit SqlDbType, so the parameter has a type even
						' though its value is DBNull.
						.Parameters.Add("@COD_Equipe", SqlDbType.Int)
						.Parameters("@COD_Equipe").Value = DBNull.Value
					End If
					If obj._DataInicio.HasValue Then
						.Parameters.AddWithValue("@DATA_INICIO", obj._DataInicio.Value)
					Else
						.Parameters.Add("@DATA_INICIO", SqlDbType.DateTime)
						.Parameters("@DATA_INICIO").Value = DBNull.Value
					End If
					If obj._DataFim.HasValue Then
						.Parameters.AddWithValue("@DATA_FIM", obj._DataFim.Value)
					Else
						.Parameters.Add("@DATA_FIM", SqlDbType.DateTime)
						.Parameters("@DATA_FIM").Value = DBNull.Value
					End If
					If Not String.IsNullOrEmpty(obj._GPSId) Then
						.Parameters.AddWithValue("@GPS_ID", obj._GPSId)
					Else
						.Parameters.Add("@GPS_ID", SqlDbType.VarChar)
						.Parameters("@GPS_ID").Value = DBNull.Value
					End If
					.CommandText = sb.ToString()
					' Zero affected rows is treated as a concurrent change. The method's own
					' transaction is rolled back, and Exit Try skips the commit. eLast is then
					' thrown after Finally releases the connection. With a caller transaction,
					' nothing is rolled back here.
					If .ExecuteNonQuery() = 0 Then
						eLast = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), "GPS_ID_EQUIPES"))
						If (Not bInTrans) Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
				End With
				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value. The insert reads no key back, so only an update can.
				If obj._CodGpsIdEquipe.HasValue Then
					cmd.Parameters.Clear()
					cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM GPS_ID_EQUIPES WHERE COD_GPSID_Equipe = @COD_GPSID_Equipe"
					cmd.Parameters.AddWithValue("@COD_GPSID_Equipe", obj._CodGpsIdEquipe.Value)
					' The row was just updated in the same transaction, so the read returns the
					' stamp that row now holds.
					obj._Tstamp = CInt(cmd.ExecuteScalar())
				End If
			End Using

			' The commit happens only when this method began the transaction. A caller's
			' transaction stays open for the caller to finish.
			If Not bInTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlClient.SqlException
			' A duplicate key or duplicate unique-index error is reported as an already-registered
			' record. Any other SQL error gets the generic save message.
			If ((ex.Number = SQL_CHAVE_DUPLICADA) Or (ex.Number = SQL_CHAVE_INDICE_DUPLICADA)) Then
				eLast = New ApplicationException("Este gpsidEquipes já está cadastrado no sistema. ", ex)
			Else
				eLast = New ApplicationException("Erro durante a gravação do gpsidEquipes. ", ex)
			End If
			If Not bInTrans AndAlso Trans IsNot Nothing Then
				' A transaction that has already completed has no Connection, so Rollback is
				' attempted only while it is still live.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw eLast

		Catch ex As Exception
			eLast = New ApplicationException("Erro durante a gravação do gpsidEquipes. ", ex)
			If Not bInTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw eLast

		Finally
			If Not bInTrans Then
				Call DBControl.ReleaseDBConnection(DB)
			End If
		End Try

		' Reached with eLast set only through the zero-rows path, because both catch blocks throw
		' directly.
		If eLast IsNot Nothing Then
			Throw eLast
		End If
	End Sub

	'**************************************************************************
	'*** REMOVE
	'**************************************************************************

	Public Shared Sub Remove(ByRef obj As BOGPSIDEquipe, Optional ByVal Trans As Object = Nothing)
		Dim DB As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim eLast As ApplicationException = Nothing
		Dim bInTrans As Boolean = False

		If Trans Is Nothing Then
			bInTrans = False
			Try
				DB = DBControl.GetDBConnection(obj.CurrentDB)
			Catch e As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), "GPS_ID_EQUIPES"), e)
			End Try
		Else
			bInTrans = True
			DB = CType(Trans.Connection, SqlConnection)
		End If

		Try
			If Not bInTrans Then
				Trans = DB.BeginTransaction
			End If

			Using cmd As New SqlCommand()
				cmd.Connection = DB
				cmd.Transaction = CType(Trans, SqlTransaction)
				With cmd
					sb = New StringBuilder
					sb.Append("DELETE FROM GPS_ID_EQUIPES ")
					sb.Append("WHERE	COD_GPSID_Equipe = @COD_GPSID_Equipe ")
					.Parameters.AddWithValue("@COD_GPSID_Equipe", obj._CodGpsIdEquipe.Value)
					.CommandText = sb.ToString()
					' The affected-row count is not checked, so removing a key that no longer
					' exists completes without error.
					.ExecuteNonQuery()
				End With
			End Using

			If (Not bInTrans) Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlClient.SqlException
			' A dependency error, such as other rows still referencing this one, gets its own
			' message. Every other SQL error is reported as a generic removal failure.
			If (ex.Number = SQL_POSSUI_DEPENDENCIAS) Then
				eLast = New ApplicationException("Este gpsidEquipes não pode ser removido porque outros objetos dependem dele.", ex)
			Else
				eLast = New ApplicationException("Erro durante a remoção do gpsidEquipes. ", ex)
			End If
			If (Not bInTrans) AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As Exception
			eLast = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), "GPS_ID_EQUIPES"), ex)
			If (Not bInTrans) AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		' Unlike Salva, the catches here do not throw. The connection is released first, and then
		' eLast is raised.
		If (Not bInTrans) Then
			Call DBControl.ReleaseDBConnection(DB)
		End If
		If (eLast IsNot Nothing) Then
			Throw eLast
		End If
	End Sub

	''' <summary>
	''' Loads the rows for one team whose period overlaps the given range. Both dtInicio and dtFim
	''' must have values, because .Value is read on each.
	''' </summary>
	Public Shared Function CarregaArray(CodEquipe As Integer, dtInicio As Nullable(Of Date), dtFim As Nullable(Of Date), Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOGPSIDEquipe()
		Dim DB As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim eLast As ApplicationException = Nothing
		Dim DRObj As SqlClient.SqlDataReader = Nothing
		Dim aObjs As New ArrayList
		Dim Obj As BOGPSIDEquipe

		' cria a conexão com o banco de dados
		If (Trans Is Nothing) Then
			Try
				DB = DBControl.GetDBConnection(eDatabases.Producao)
			Catch e As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), "GPS_ID_EQUIPES"), e)
			End Try
		Else
			DB = CType(Trans.Connection, SqlConnection)
		End If

		Try
			Using cmd As New SqlCommand()
				sb = New StringBuilder
				sb.Append(SqlSelect)
				If (nMaxReg > 0) Then
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
				End If
				' The team code is an Integer formatted straight into the SQL text. The dates are
				' passed as parameters.
				sb.Append(String.Format(" WHERE COD_EQUIPE = {0} ", CodEquipe.ToString()))
				sb.Append(" AND ( ")
				sb.Append(" ( @DataInicio1 >= P.DATA_INICIO ")
				' @DataInicio1 and @DataInicio2 hold dtFim, and @DataFim holds dtInicio. A row
				' matches when it starts on or before dtFim and either ends on or after dtInicio
				' or has no end date. For example, with the range 10 to 20, a row from 5 to 12
				' matches, and a row from 5 to 8 does not.
				cmd.Parameters.AddWithValue("@DataInicio1", dtFim.Value)
				sb.Append(" AND @DataFim <= P.DATA_FIM ) ")
				cmd.Parameters.AddWithValue("@DataFim", dtInicio.Value)
				sb.Append(" OR ")
				sb.Append(" ( @DataInicio2 >= P.DATA_INICIO ")
				cmd.Parameters.AddWithValue("@DataInicio2", dtFim.Value)
				sb.Append(" AND P.DATA_FIM IS NULL ) ")
				sb.Append(" )  ")
				cmd.CommandText = sb.ToString()
				cmd.Connection = DB
				If Trans IsNot Nothing Then
					cmd.Transaction = CType(Trans, SqlTransaction)
				End If
				DRObj = cmd.ExecuteReader
				Do While DRObj.Read
					Obj = New BOGPSIDEquipe
					CarregaDR(DRObj, Obj)
					aObjs.Add(Obj)
				Loop
				DRObj.Close()
				DRObj = Nothing
			End Using
		Catch ex As Exception
			Call DBControl.FechaDataReader(DRObj)
			eLast = New ApplicationException("Erro durante a carga do array de gpsidEquipes. ", ex)
		End Try

		' libera a conexão
		If Trans Is Nothing Then
			Call DBControl.ReleaseDBConnection(DB)
		End If
		If eLast IsNot Nothing Then
			Throw eLast
		End If

		' devolve o array
		Return aObjs.ToArray(GetType(BOGPSIDEquipe))
	End Function
End Class
