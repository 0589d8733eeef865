' Reads and writes rows of the GPS_ID_VEICULOS table, each holding a GPS_ID, a COD_VEICULO and a
' DATA_INICIO to DATA_FIM range, and maps them to and from EVTADOR.BOGPSIDVeiculo objects. Every
' load builds its SELECT from SqlSelect, narrows it by a key or through MontaFiltros, and copies
' each row with CarregaDR. Every public method takes an optional transaction. When one is given,
' its connection is used and left to the caller. Otherwise a connection comes from GetDBConnection
' and goes back through ReleaseDBConnection before any error reaches the caller. Salva and Remove
' open and commit their own transaction when none is passed, and Salva uses TSTAMP for optimistic
' concurrency.
Option Strict Off
Option Explicit On

Imports TeldeRex
Imports SyleNia

''' <summary>
''' Callers use only the Shared members and pass the business object by reference, so loads fill it
''' in place.
''' </summary>
Public Class DBGPSIDVeiculo
	Friend BOGPSIDVeiculo As Object

	''' <summary>
	''' Fills obj from the row whose COD_GPSID_VEICULO equals CodGpsIdVeiculo and returns True. When
	''' no row matches it returns False and obj keeps its previous values. The connection is chosen
	''' by obj.CurrentDB, so obj must not be Nothing even though it is used here as output.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As EVTADOR.BOGPSIDVeiculo, ByVal CodGpsIdVeiculo As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim cn As SqlClient.SqlConnection
		Dim sb As System.Text.StringBuilder
		Dim myError As ApplicationException
		Dim oDR As SqlClient.SqlDataReader
		Dim bRet As Boolean

		cn = Nothing
		myError = Nothing
		oDR = Nothing
		bRet = False

		If Trans Is Nothing Then
			Try
				cn = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), "GPS_ID_VEICULOS"), ex)
			End Try
		Else
			' Trans is late-bound under Option Strict Off, so any object exposing Connection is
			' accepted; this connection belongs to the caller and is not released below.
			cn = Trans.Connection
		End If

		Try
			sb = New System.Text.StringBuilder
			sb.Append(SqlSelect)
			sb.Append("WHERE  COD_GPSID_VEICULO = @COD_GPSID_VEICULO ")

			Using oCmd As New SqlClient.SqlCommand(sb.ToString, cn)
				oCmd.Parameters.AddWithValue("@COD_GPSID_VEICULO", CodGpsIdVeiculo)

				If Not Trans Is Nothing Then
					oCmd.Transaction = Trans
				End If

				oDR = oCmd.ExecuteReader()

				' Only the first row is read; any further matches are ignored.
				If oDR.Read() Then
					bRet = True
					CarregaDR(oDR, obj)
				End If

				oDR.Close()

			End Using  'oCmd

		Catch ex As Exception
			' The error is held in myError instead of thrown, so the connection release below
			' still runs; oDR may still be Nothing here if the failure came before ExecuteReader.
			FechaDataReader(oDR)
			myError = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), "GPS_ID_VEICULOS"), ex)
		End Try

		If Trans Is Nothing Then
			ReleaseDBConnection(cn)
		End If

		If Not myError Is Nothing Then
			Throw myError
		End If

		Return bRet

	End Function

	''' <summary>
	''' Same lookup as Carrega but on an exact GPS_ID match. With no As clause the function returns
	''' Object, so callers receive the Boolean boxed.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As EVTADOR.BOGPSIDVeiculo, ByVal GPSId As String, Optional ByVal Trans As Object = Nothing)
		Dim cn As SqlClient.SqlConnection
		Dim sb As System.Text.StringBuilder
		Dim myError As ApplicationException
		Dim oDR As SqlClient.SqlDataReader
		Dim bRet As Boolean

		cn = Nothing
		myError = Nothing
		oDR = Nothing
		bRet = False

		If Trans Is Nothing Then
			Try
				cn = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), "GPS_ID_VEICULOS"), ex)
			End Try
		Else
			cn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlClient.SqlCommand
				sb = New System.Text.StringBuilder
				sb.Append(SqlSelect)
				sb.Append("WHERE  GPS_ID = @GPS_ID ")
				oCmd.Parameters.AddWithValue("@GPS_ID", GPSId)
				oCmd.CommandText = sb.ToString
				oCmd.Connection = cn

				If Not Trans Is Nothing Then
					oCmd.Transaction = Trans
				End If

				oDR = oCmd.ExecuteReader()

				If oDR.Read() Then
					bRet = True
					CarregaDR(oDR, obj)
				End If

				oDR.Close()
				' Cleared so that a failure after this point does not hand an already closed
				' reader to FechaDataReader.
				oDR = Nothing

			End Using  'oCmd

		Catch ex As Exception
			FechaDataReader(oDR)
			myError = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), "GPS_ID_VEICULOS"), ex)
		End Try

		If Trans Is Nothing Then
			ReleaseDBConnection(cn)
		End If

		If Not myError Is Nothing Then
			Throw myError
		End If

		Return bRet

	End Function

	''' <summary>
	''' Lookup by COD_VEICULO. No ORDER BY is added, so when several rows share the vehicle, the row
	''' that fills obj depends on the order SQL Server returns.
	''' </summary>
	Public Shared Function CarregaAK2(ByRef obj As EVTADOR.BOGPSIDVeiculo, ByVal CodVeiculo As Integer, Optional ByVal Trans As Object = Nothing)
		Dim cn As SqlClient.SqlConnection
		Dim sb As System.Text.StringBuilder
		Dim myError As ApplicationException
		Dim oDR As SqlClient.SqlDataReader
		Dim bRet As Boolean

		cn = Nothing
		myError = Nothing
		oDR = Nothing
		bRet = False

		If Trans Is Nothing Then
			Try
				cn = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), "GPS_ID_VEICULOS"), ex)
			End Try
		Else
			cn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlClient.SqlCommand
				sb = New System.Text.StringBuilder
				sb.Append(SqlSelect)
				sb.Append("WHERE  COD_VEICULO = @COD_VEICULO ")
				oCmd.Parameters.AddWithValue("@COD_VEICULO", CodVeiculo)
				oCmd.CommandText = sb.ToString
				oCmd.Connection = cn

				If Not Trans Is Nothing Then
					oCmd.Transaction = Trans
				End If

				oDR = oCmd.ExecuteReader()

				If oDR.Read() Then
					bRet = True
					CarregaDR(oDR, obj)
				End If

				oDR.Close()
				oDR = Nothing

			End Using  'oCmd

		Catch ex As Exception
			FechaDataReader(oDR)
			myError = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), "GPS_ID_VEICULOS"), ex)
		End Try

		If Trans Is Nothing Then
			ReleaseDBConnection(cn)
		End If

		If Not myError Is Nothing Then
			Throw myError
		End If

		Return bRet

	End Function

	''' <summary>
	''' Fills oList.Items with one ListItem per matching row, with GPS_ID as text and
	''' COD_GPSID_VEICULO as a string value. Codes found as Value in oExceptionList are left out.
	''' Both lists are late-bound and need an Items collection, and the items of oExceptionList are
	''' assigned to a ListItem variable.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As EVTADOR.FiltroGPSIDVeiculo, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		Dim cn As SqlClient.SqlConnection
		Dim sb As System.Text.StringBuilder
		Dim myError As ApplicationException
		Dim oDR As SqlClient.SqlDataReader
		Dim bWhere As Boolean

		cn = Nothing
		myError = Nothing
		oDR = Nothing
		bWhere = False

		If Trans Is Nothing Then
			Try
				' This list reads from eDatabases.GPS, while CarregaDT and CarregaArray use
				' eDatabases.Producao and the keyed loads use obj.CurrentDB.
				cn = GetDBConnection(eDatabases.GPS)
			Catch ex As Exception
				Throw New ApplicationException("gpsidveiculos: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			cn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlClient.SqlCommand
				sb = New System.Text.StringBuilder
				sb.Append("SELECT	")
				If nMaxReg > 0 Then
					' An nMaxReg of 0 or less means no limit; 20 gives SELECT TOP 20.
					sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				sb.Append("COD_GPSID_VEICULO, GPS_ID ")
				' The alias P is needed because every condition written by MontaFiltros is
				' prefixed with P.
				sb.Append("FROM	GPS_ID_VEICULOS AS P ")

				' MontaFiltros sets bWhere when it writes WHERE, so the exclusion clause below
				' knows whether to open with WHERE or AND.
				MontaFiltros(Filtro, sb, oCmd, bWhere)

				If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If Not bWhere Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					' Each excluded code becomes its own parameter, so three items give NOT IN (
					' @Exc0,@Exc1,@Exc2 ). A missing or empty exception list adds nothing.
					sb.Append(" COD_GPSID_VEICULO NOT IN ( ")
					Dim sIn As New System.Text.StringBuilder
					Dim itm As ListItem
					Dim nExc As Integer = 0
					For Each itm In oExceptionList.Items
						If sIn.Length > 0 Then
							sIn.Append(",")
						End If
						sIn.Append("@Exc" & nExc.ToString)
						oCmd.Parameters.AddWithValue("@Exc" & nExc.ToString, itm.Value)
						nExc += 1
					Next
					sb.Append(sIn.ToString)
					sb.Append(" ) ")
				End If
				' Column 2 of this select is GPS_ID, so the list comes back sorted by GPS_ID.
				sb.Append("ORDER BY 2 ")

				oCmd.CommandText = sb.ToString
				oCmd.Connection = cn

				If Not Trans Is Nothing Then
					oCmd.Transaction = Trans
				End If

				oDR = oCmd.ExecuteReader()

				' The list is cleared only after the query has run, so a failing query leaves the
				' old items in place.
				oList.Items.Clear()

				While oDR.Read()
					oList.Items.Add(New SyleNia.ListItem(Convert.ToString(oDR.Item(1)), CType(oDR.Item(0), String)))
				End While

				oDR.Close()
				oDR = Nothing

			End Using  'oCmd

		Catch ex As Exception
			FechaDataReader(oDR)
			myError = New ApplicationException("Erro durante a carga da gpsidveiculos. ", ex)
		End Try

		If Trans Is Nothing Then
			ReleaseDBConnection(cn)
		End If

		If Not myError Is Nothing Then
			Throw myError
		End If
	End Sub

	''' <summary>
	''' Returns every SqlSelect column for the rows matching Filtro as a DataTable; a Filtro of
	''' Nothing adds no condition. No ORDER BY is added, so with nMaxReg set, the rows that TOP
	''' keeps are not fixed.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As EVTADOR.FiltroGPSIDVeiculo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
		Dim cn As SqlClient.SqlConnection
		Dim sb As System.Text.StringBuilder
		Dim myError As ApplicationException
		Dim bWhere As Boolean
		Dim dt As New DataTable

		cn = Nothing
		myError = Nothing
		bWhere = False

		If Trans Is Nothing Then
			Try
				cn = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), "GPS_ID_VEICULOS"), ex)
			End Try
		Else
			cn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlClient.SqlCommand
				sb = New System.Text.StringBuilder
				sb.Append(SqlSelect)
				If nMaxReg > 0 Then
					' Replace changes every occurrence of SELECT; SqlSelect holds one, so an
					' nMaxReg of 50 turns its start into SELECT TOP 50 followed by the column
					' list.
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If

				MontaFiltros(Filtro, sb, oCmd, bWhere)

				oCmd.CommandText = sb.ToString
				oCmd.Connection = cn

				If Not Trans Is Nothing Then
					oCmd.Transaction = Trans
				End If

				dt = New DataTable
				Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(oCmd)
				' Fill uses the connection as it finds it, opening and closing it only if it is
				' closed, so the connection from GetDBConnection or Trans is left in its state.
				da.Fill(dt)
				da.Dispose()

			End Using  'oCmd

		Catch ex As Exception
			' On failure the error is thrown after the connection release, and the table is not
			' returned.
			myError = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), "GPS_ID_VEICULOS"), ex)
		End Try

		If Trans Is Nothing Then
			ReleaseDBConnection(cn)
		End If

		If Not myError Is Nothing Then
			Throw myError
		End If

		Return dt

	End Function

	''' <summary>
	''' Builds one new BOGPSIDVeiculo per matching row through CarregaDR and returns them as an
	''' array, which is empty when nothing matches.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As EVTADOR.FiltroGPSIDVeiculo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As EVTADOR.BOGPSIDVeiculo()
		Dim cn As SqlClient.SqlConnection
		Dim sb As System.Text.StringBuilder
		Dim myError As ApplicationException
		Dim oDR As SqlClient.SqlDataReader
		Dim bWhere As Boolean
		Dim al As New ArrayList
		Dim obj As EVTADOR.BOGPSIDVeiculo

		cn = Nothing
		myError = Nothing
		oDR = Nothing
		bWhere = False

		If Trans Is Nothing Then
			Try
				cn = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), "GPS_ID_VEICULOS"), ex)
			End Try
		Else
			cn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlClient.SqlCommand
				sb = New System.Text.StringBuilder
				sb.Append(SqlSelect)
				If nMaxReg > 0 Then
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If

				MontaFiltros(Filtro, sb, oCmd, bWhere)

				oCmd.CommandText = sb.ToString
				oCmd.Connection = cn

				If Not Trans Is Nothing Then
					oCmd.Transaction = Trans
				End If

				oDR = oCmd.ExecuteReader()
				Do While oDR.Read()
					obj = New EVTADOR.BOGPSIDVeiculo
					CarregaDR(oDR, obj)
					al.Add(obj)
				Loop
				oDR.Close()
				oDR = Nothing

			End Using  'oCmd

		Catch ex As Exception
			FechaDataReader(oDR)
			myError = New ApplicationException("Erro durante a carga do array de gpsidveiculos. ", ex)
		End Try

		If Trans Is Nothing Then
			ReleaseDBConnection(cn)
		End If

		If Not myError Is Nothing Then
			Throw myError
		End If

		' ToArray with the element type yields a BOGPSIDVeiculo() rather than an Object(), which
		' is what lets the CType succeed.
		Return CType(al.ToArray(GetType(EVTADOR.BOGPSIDVeiculo)), EVTADOR.BOGPSIDVeiculo())

	End Function

	Protected Shared Sub MontaFiltros(ByVal Filtro As EVTADOR.FiltroGPSIDVeiculo, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
		If Not Filtro Is Nothing Then
			' Only presence is tested: any non-Nothing bDataFim, whatever its value, limits the
			' result to rows with DATA_FIM NULL.
			If Not Filtro.bDataFim Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_FIM IS NULL ")
			End If
			If Not Filtro.CodGpsIdVeiculo Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_GPSID_VEICULO = @COD_GPSID_VEICULO ")
				oCmd.Parameters.AddWithValue("@COD_GPSID_VEICULO", Filtro.CodGpsIdVeiculo.Value)
			End If
			If Not Filtro.CodGpsIdVeiculoI Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_GPSID_VEICULO >= @CodGpsIdVeiculoI ")
				oCmd.Parameters.AddWithValue("@CodGpsIdVeiculoI", Filtro.CodGpsIdVeiculoI.Value)
			End If
			If Not Filtro.CodGpsIdVeiculoF Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_GPSID_VEICULO <= @CodGpsIdVeiculoF ")
				oCmd.Parameters.AddWithValue("@CodGpsIdVeiculoF", Filtro.CodGpsIdVeiculoF.Value)
			End If
			If Not Filtro.CodVeiculo Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_VEICULO = @CodVeiculo ")
				oCmd.Parameters.AddWithValue("@CodVeiculo", Filtro.CodVeiculo.Value)
			End If
			If Not Filtro.CodVeiculoI Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_VEICULO >= @CodVeiculoI ")
				oCmd.Parameters.AddWithValue("@CodVeiculoI", Filtro.CodVeiculoI.Value)
			End If
			If Not Filtro.CodVeiculoF Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_VEICULO <= @CodVeiculoF ")
				oCmd.Parameters.AddWithValue("@CodVeiculoF", Filtro.CodVeiculoF.Value)
			End If
			If Not Filtro.DataInicio Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_INICIO = @DataInicio ")
				oCmd.Parameters.AddWithValue("@DataInicio", Filtro.DataInicio.Value)
			End If
			If Not Filtro.DataInicioI Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_INICIO >= @DataInicioI ")
				oCmd.Parameters.AddWithValue("@DataInicioI", Filtro.DataInicioI.Value)
			End If
			If Not Filtro.DataInicioF Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_INICIO <= @DataInicioF ")
				oCmd.Parameters.AddWithValue("@DataInicioF", Filtro.DataInicioF.Value)
			End If
			If Not Filtro.DataFim Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_FIM = @DataFim ")
				oCmd.Parameters.AddWithValue("@DataFim", Filtro.DataFim.Value)
			End If
			If Not Filtro.DataFimI Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_FIM >= @DataFimI ")
				oCmd.Parameters.AddWithValue("@DataFimI", Filtro.DataFimI.Value)
			End If
			If Not Filtro.DataFimF Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_FIM <= @DataFimF ")
				oCmd.Parameters.AddWithValue("@DataFimF", Filtro.DataFimF.Value)
			End If
			' In VB a Nothing string compares equal to String.Empty, so both skip this filter. A
			' set value is a prefix match, so AB matches AB and AB12.
			If Filtro.GPSId <> String.Empty Then
				If Not bWhere Then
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

	''' <summary>
	''' The text ends with the FROM clause and alias P, so callers append WHERE clauses right after
	''' it. CarregaDR reads these columns by name, so a column renamed here must be renamed there
	''' too.
	''' </summary>
	Protected Shared Function SqlSelect() As String

		Dim sb As New System.Text.StringBuilder

		sb.Append("SELECT	COD_GPSID_VEICULO ")
		sb.Append("	,P.COD_VEICULO ")
		sb.Append("	,P.DATA_INICIO ")
		sb.Append("	,P.DATA_FIM ")
		' TSTAMP is returned as INT so it fits an Integer property. Salva compares it with the
		' row's stamp cast to INT for its concurrency check.
		sb.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("	,P.GPS_ID ")
		sb.Append("FROM	GPS_ID_VEICULOS P ")

		Return sb.ToString

	End Function

	''' <summary>
	''' Copies the current row into the underscore fields of obj. A SQL NULL becomes Nothing for the
	''' key, vehicle, date and stamp fields, and String.Empty for GPS_ID. This matches Salva, which
	''' stores an empty GPS_ID as NULL.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As EVTADOR.BOGPSIDVeiculo)
		If oDR("COD_GPSID_VEICULO") Is DBNull.Value Then
			obj._CodGpsIdVeiculo = Nothing
		Else
			obj._CodGpsIdVeiculo = oDR("COD_GPSID_VEICULO")
		End If

		If oDR("COD_VEICULO") Is DBNull.Value Then
			obj._CodVeiculo = Nothing
		Else
			obj._CodVeiculo = oDR("COD_VEICULO")
		End If

		If oDR("DATA_INICIO") Is DBNull.Value Then
			obj._DataInicio = Nothing
		Else
			obj._DataInicio = oDR("DATA_INICIO")
		End If

		If oDR("DATA_FIM") Is DBNull.Value Then
			obj._DataFim = Nothing
		Else
			obj._DataFim = oDR("DATA_FIM")
		End If

		If oDR("TSTAMP") Is DBNull.Value Then
			obj._Tstamp = Nothing
		Else
			obj._Tstamp = oDR("TSTAMP")
		End If

		If oDR("GPS_ID") Is DBNull.Value Then
			obj._GPSId = String.Empty
		Else
			obj._GPSId = oDR("GPS_ID")
		End If

	End Sub

	''' <summary>
	''' Inserts obj when _CodGpsIdVeiculo is Nothing and updates that row otherwise, either inside
	''' Trans or in a transaction it begins and commits itself. Failures reach the caller as
	''' ApplicationException. An update that matches no row is reported with the WDadoAlteradoM
	''' message.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As EVTADOR.BOGPSIDVeiculo, Optional ByVal Trans As Object = Nothing)
		Dim cn As SqlClient.SqlConnection
		Dim sb As System.Text.StringBuilder
		Dim myError As ApplicationException
		Dim bExternalTrans As Boolean

		cn = Nothing
		myError = Nothing

		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				cn = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), "GPS_ID_VEICULOS"), ex)
			End Try
		Else
			bExternalTrans = True
			cn = Trans.Connection
		End If

		Try
			If bExternalTrans = False Then
				' The locally begun transaction is stored back into Trans, so later steps treat it
				' like a passed one; bExternalTrans decides who commits or rolls back.
				Trans = cn.BeginTransaction
			End If

			Using oCmd As New SqlClient.SqlCommand
				oCmd.Connection = cn
				oCmd.Transaction = Trans
				sb = New System.Text.StringBuilder
				With oCmd
					If obj._CodGpsIdVeiculo Is Nothing Then
						' The key column is not in the list, so COD_GPSID_VEICULO has to be filled
						' by the database. Because obj._CodGpsIdVeiculo stays Nothing, a second
						' Salva on the same object inserts another row.
						sb.Append("INSERT INTO GPS_ID_VEICULOS( ")
						sb.Append("	COD_VEICULO ")
						sb.Append("	,DATA_INICIO ")
						sb.Append("	,DATA_FIM ")
						sb.Append("	,GPS_ID ")
						sb.Append(") VALUES ( ")
						sb.Append("	@COD_VEICULO ")
						sb.Append("	,@DATA_INICIO ")
						sb.Append("	,@DATA_FIM ")
						sb.Append("	,@GPS_ID ")
						sb.Append(") ")
					Else

						sb.Append("UPDATE GPS_ID_VEICULOS SET ")
						sb.Append("	COD_VEICULO = @COD_VEICULO ")
						sb.Append("	,DATA_INICIO = @DATA_INICIO ")
						sb.Append("	,DATA_FIM = @DATA_FIM ")
						sb.Append("	,GPS_ID = @GPS_ID ")
						sb.Append("WHERE	COD_GPSID_VEICULO = @COD_GPSID_VEICULO ")
						.Parameters.AddWithValue("@COD_GPSID_VEICULO", obj._CodGpsIdVeiculo)
						' Optimistic concurrency. TSTAMP is read as INT in SqlSelect and compared
						' here with the row's stamp cast the same way. If another save has changed the row since it was loaded, or the
						' row is gone, the UPDATE matches no rows and is reported as a concurrent
						' edit.
						sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)

					End If
					' A field left as Nothing is sent as DBNull with an explicit SqlDbType, so the
					' column is set to NULL.
					If Not obj._CodVeiculo Is Nothing Then
						.Parameters.AddWithValue("@COD_VEICULO", obj._CodVeiculo)
					Else
						.Parameters.Add("@COD_VEICULO", SqlDbType.Int)
						.Parameters.Item("@COD_VEICULO").Value = DBNull.Value
					End If
					If Not obj._DataInicio Is Nothing Then
						.Parameters.AddWithValue("@DATA_INICIO", obj._DataInicio)
					Else
						.Parameters.Add("@DATA_INICIO", SqlDbType.DateTime)
						.Parameters.Item("@DATA_INICIO").Value = DBNull.Value
					End If
					If Not obj._DataFim Is Nothing Then
						.Parameters.AddWithValue("@DATA_FIM", obj._DataFim)
					Else
						.Parameters.Add("@DATA_FIM", SqlDbType.DateTime)
						.Parameters.Item("@DATA_FIM").Value = DBNull.Value
					End If
					' Both Nothing and an empty string store NULL in GPS_ID.
					If Not String.IsNullOrEmpty(obj._GPSId) Then
						.Parameters.AddWithValue("@GPS_ID", obj._GPSId)
					Else
						.Parameters.Add("@GPS_ID", SqlDbType.VarChar)
						.Parameters.Item("@GPS_ID").Value = DBNull.Value
					End If
					.CommandText = sb.ToString
					' For an update, zero rows means the key or the TSTAMP check matched nothing.
					' Only a transaction begun here is rolled back; a passed one is left for the
					' caller to end.
					If .ExecuteNonQuery() = 0 Then
						myError = New ApplicationException(String.Format(TeldeRex.ML.Valor("WDadoAlteradoM"), "GPS_ID_VEICULOS"))
						If bExternalTrans = False Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						' Exit Try skips the stamp re-read and the commit but still runs Finally,
						' so an own connection is released before myError is thrown at the end.
						Exit Try
					End If
				End With
				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value. The insert reads no key back, so only an update can.
				If Not obj._CodGpsIdVeiculo Is Nothing Then
					oCmd.Parameters.Clear()
					oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM GPS_ID_VEICULOS WHERE COD_GPSID_VEICULO = @COD_GPSID_VEICULO"
					oCmd.Parameters.AddWithValue("@COD_GPSID_VEICULO", obj._CodGpsIdVeiculo.Value)
					obj._Tstamp = CInt(oCmd.ExecuteScalar())
				End If
			End Using  'oCmd
			If bExternalTrans = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlClient.SqlException
			' Duplicate primary or alternate key errors get the already-registered message; every
			' other SQL error gets the general save message.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				'Violação da chave primária ou alternativa.
				myError = New ApplicationException("Este gpsidveiculos já está cadastrado no sistema. ", ex)
			Else
				myError = New ApplicationException("Erro durante a gravação do gpsidveiculos. ", ex)
			End If
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				' Connection is Nothing once the server has already ended the transaction, and
				' calling Rollback then would throw in place of myError.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			' Finally still runs as this exception leaves, releasing a connection opened here.
			Throw myError
		Catch ex As Exception
			myError = New ApplicationException("Erro durante a gravação do gpsidveiculos. ", ex)
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw myError
		Finally
			If bExternalTrans = False Then
				ReleaseDBConnection(cn)
			End If
		End Try
		If Not myError Is Nothing Then
			Throw myError
		End If
	End Sub

	''' <summary>
	''' Deletes the row keyed by obj._CodGpsIdVeiculo. The affected row count is ignored, so
	''' removing a row that no longer exists raises no error. An obj with no key throws on .Value,
	''' and that error is reported through the general Catch.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As EVTADOR.BOGPSIDVeiculo, Optional ByVal Trans As Object = Nothing)
		Dim cn As SqlClient.SqlConnection
		Dim sb As System.Text.StringBuilder
		Dim myError As ApplicationException
		Dim bExternalTrans As Boolean

		cn = Nothing
		myError = Nothing

		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				cn = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), "GPS_ID_VEICULOS"), ex)
			End Try
		Else
			bExternalTrans = True
			cn = Trans.Connection
		End If

		Try
			If bExternalTrans = False Then
				Trans = cn.BeginTransaction
			End If

			Using oCmd As New SqlClient.SqlCommand
				oCmd.Connection = cn
				oCmd.Transaction = Trans
				With oCmd

					sb = New System.Text.StringBuilder
					sb.Append("DELETE FROM GPS_ID_VEICULOS ")
					sb.Append("WHERE	COD_GPSID_VEICULO = @COD_GPSID_VEICULO ")
					.Parameters.AddWithValue("@COD_GPSID_VEICULO", obj._CodGpsIdVeiculo.Value)
					.CommandText = sb.ToString
					.ExecuteNonQuery()
				End With
			End Using  'oCmd

			If bExternalTrans = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlClient.SqlException
			'Tratar aqui a violação da chave estrangeira (Constraint)
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				myError = New ApplicationException("Este gpsidveiculos não pode ser removido porque outros objetos dependem dele.", ex)
			Else
				myError = New ApplicationException("Erro durante a remoção do gpsidveiculos. ", ex)
			End If
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			myError = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDo"), "GPS_ID_VEICULOS"), ex)
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try
		' Errors here are only stored, so on every path this release runs before the throw below.
		If bExternalTrans = False Then
			ReleaseDBConnection(cn)
		End If

		If Not myError Is Nothing Then
			Throw myError
		End If
	End Sub

	''' <summary>
	''' Returns the rows for vehicle CodVeiculo whose period overlaps dtInicio to dtFim, open-ended
	''' rows included. Both dates need a value. A date of Nothing throws on .Value, which is caught
	''' and rethrown as the array-load error.
	''' </summary>
	Public Shared Function CarregaArray(ByVal CodVeiculo As Integer, ByVal dtInicio As Nullable(Of DateTime), ByVal dtFim As Nullable(Of DateTime), Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As EVTADOR.BOGPSIDVeiculo()
		Dim cn As SqlClient.SqlConnection
		Dim sb As System.Text.StringBuilder
		Dim myError As ApplicationException
		Dim oDR As SqlClient.SqlDataReader
		Dim al As New ArrayList
		Dim obj As EVTADOR.BOGPSIDVeiculo
		cn = Nothing
		myError = Nothing
		oDR = Nothing

		If Trans Is Nothing Then
			Try
				cn = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), "GPS_ID_VEICULOS"), ex)
			End Try
		Else
			cn = Trans.Connection
		End If
		Try
			Using oCmd As New SqlClient.SqlCommand
				sb = New System.Text.StringBuilder
				sb.Append(SqlSelect)
				If nMaxReg > 0 Then
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If

				' CodVeiculo is an Integer, so its ToString written into the statement text holds
				' only digits and a sign.
				sb.Append(String.Format(" WHERE COD_VEICULO = {0} ", CodVeiculo.ToString))
				sb.Append(" AND ( ")
				sb.Append(" ( @DataInicio1 >= P.DATA_INICIO ")
				' @DataInicio1 and @DataInicio2 carry dtFim, and @DataFim carries dtInicio. A
				' closed row therefore matches when DATA_INICIO <= dtFim and DATA_FIM >= dtInicio.
				' For example, a row from day 1 to day 10 queried with day 5 to day 20 passes both
				' tests, while a row from day 21 to day 30 fails the first.
				oCmd.Parameters.AddWithValue("@DataInicio1", dtFim.Value)
				sb.Append(" AND @DataFim <= P.DATA_FIM ) ")
				oCmd.Parameters.AddWithValue("@DataFim", dtInicio.Value)
				sb.Append(" OR ")
				sb.Append(" ( @DataInicio2 >= P.DATA_INICIO ")
				oCmd.Parameters.AddWithValue("@DataInicio2", dtFim.Value)
				' An open row, one with DATA_FIM NULL, matches whenever it started on or before
				' dtFim.
				sb.Append(" AND P.DATA_FIM IS NULL ) ")
				sb.Append(" )  ")

				oCmd.CommandText = sb.ToString
				oCmd.Connection = cn

				If Not Trans Is Nothing Then
					oCmd.Transaction = Trans
				End If

				oDR = oCmd.ExecuteReader()

				Do While oDR.Read()
					obj = New EVTADOR.BOGPSIDVeiculo
					CarregaDR(oDR, obj)
					al.Add(obj)
				Loop

				oDR.Close()
				oDR = Nothing
			End Using  'oCmd

		Catch ex As Exception
			FechaDataReader(oDR)
			myError = New ApplicationException("Erro durante a carga do array de gpsidveiculos. ", ex)
		End Try
		If Trans Is Nothing Then
			ReleaseDBConnection(cn)
		End If
		If Not myError Is Nothing Then
			Throw myError
		End If
		' The array is empty when no period of the vehicle overlaps the range.
		Return CType(al.ToArray(GetType(EVTADOR.BOGPSIDVeiculo)), EVTADOR.BOGPSIDVeiculo())
	End Function
End Class
