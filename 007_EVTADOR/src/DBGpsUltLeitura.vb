' Reads and writes rows of the GPS_ULT_LEITURA table, which links a GPS_ID to a GPS_DADOS row
' through GPS_DADOS_COD. It maps those rows to BOGpsUltLeitura objects, arrays, DataTables and
' list items. Every public method follows the same pattern: it opens a GPS connection from
' DBControl unless a transaction object is passed, in which case it reuses that transaction and
' its connection; it builds the SQL from SqlSelect and MontaFiltros; and it releases only a
' connection it opened itself. Errors are wrapped in an ApplicationException and rethrown after
' the release, while Salva and Remove commit or roll back only a transaction they began.
' BuscaGPSIDSEquipesVeiculos reads candidate ids from another database and passes them as a quoted
' list to VerificaGPSIDComLeitura, which turns the list back into parameters through
' MontaListaParametros.
Imports System.Data.SqlClient
Imports System.Text
Imports SyleNia


''' <summary>
''' All members are Shared and the class keeps no fields, so calls share nothing except a
''' transaction object a caller passes in.
''' </summary>
Public Class DBGpsUltLeitura


	''' <summary>
	''' Looks up one row by COD and fills obj through CarregaDR. It returns True only when a row was
	''' found; on False, obj is left as it was. Trans is late-bound: when it is given, its
	''' Connection and the transaction itself are reused, and that connection is not released here.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOGpsUltLeitura, ByVal Cod As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExcept As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bResult As Boolean = False

		' Without a transaction the method opens its own connection. A failure at this point is
		' thrown at once, because there is nothing to release yet.
		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.GPS)
			Catch ex As Exception
				Throw New ApplicationException("GpsUltLeitura: Erro durante a conexão com o banco de dados. ", ex)
			Finally
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try

			sb = New StringBuilder
			sb.Append(SqlSelect())
			sb.Append("WHERE  COD = @COD ")
			Using oCmd As New SqlClient.SqlCommand(sb.ToString, oConn)
				oCmd.Parameters.AddWithValue("@COD", Cod)
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				oDR = oCmd.ExecuteReader()

				' Only the first row is read, even if more than one matches.
				If oDR.Read Then
					bResult = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()

			End Using

		Catch ex As Exception
			' The reader is closed before the error is wrapped. The exception is kept in oExcept
			' instead of being thrown, so the connection release below still runs.
			DBControl.FechaDataReader(oDR)
			oExcept = New ApplicationException("Erro durante a carga da GpsUltLeitura. ", ex)
		Finally

		End Try

		' Only a connection opened by this method is released; a caller's transaction keeps its
		' connection.
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not oExcept Is Nothing Then
			Throw oExcept
		Else
			Return bResult
		End If

	End Function

	''' <summary>
	''' Same flow as Carrega, but keyed on GPS_ID. The value is compared with =, so unlike the GpsId
	''' filter in MontaFiltros no wildcards apply. It returns True when a row was found.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOGpsUltLeitura, ByVal GpsId As String, Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExcept As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bResult As Boolean = False

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.GPS)
			Catch ex As Exception
				Throw New ApplicationException("GpsUltLeitura: Erro durante a conexão com o banco de dados. ", ex)
			Finally
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try

			Using oCmd As New SqlClient.SqlCommand

				sb = New StringBuilder
				sb.Append(SqlSelect())
				sb.Append("WHERE  GPS_ID = @GPS_ID ")
				oCmd.Parameters.AddWithValue("@GPS_ID", GpsId)

				oCmd.CommandText = sb.ToString
				oCmd.Connection = oConn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				oDR = oCmd.ExecuteReader()

				If oDR.Read Then
					bResult = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
				' Setting oDR to Nothing after closing it means the catch block's FechaDataReader
				' receives Nothing if a later step fails.
				oDR = Nothing

			End Using

		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oExcept = New ApplicationException("Erro durante a carga da GpsUltLeitura. ", ex)
		Finally

		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not oExcept Is Nothing Then
			Throw oExcept
		Else
			Return bResult
		End If

	End Function


	''' <summary>
	''' Fills oList.Items with one ListItem per row, with GPS_ID as the text and COD as the value,
	''' sorted by GPS_ID. It skips every COD whose value appears in oExceptionList.Items. Both lists
	''' are late-bound and need an Items collection, and an nMaxReg above zero caps the row count
	''' with TOP.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroGpsUltLeitura, ByVal oExceptionList As Object, _
	Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExcept As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bHasFilter As Boolean = False

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.GPS)
			Catch ex As Exception
				Throw New ApplicationException("GpsUltLeitura: Erro durante a conexão com o banco de dados. ", ex)
			Finally
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try

			Using oCmd As New SqlClient.SqlCommand

				sb = New StringBuilder
				sb.Append("SELECT" & vbTab)
				' TOP goes right after SELECT; for nMaxReg = 20 the text starts "SELECT\tTOP 20
				' COD, GPS_ID".
				If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)

				sb.Append("COD, GPS_ID ")

				sb.Append("FROM" & vbTab & "GPS_ULT_LEITURA AS P ")

				' MontaFiltros sets bHasFilter when it wrote a WHERE, so the exclusion clause
				' below knows whether to start with WHERE or AND.
				MontaFiltros(Filtro, sb, oCmd, bHasFilter)


				' Each excluded value becomes its own parameter; with three items the clause reads
				' "COD NOT IN ( @Exc0,@Exc1,@Exc2 )". An empty or missing list adds no clause.
				If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
					' Caso tenha lista de excecao podemos ter apenas os ids
					If Not bHasFilter Then
						sb.Append(" WHERE ")
						bHasFilter = True
					Else
						sb.Append(" AND ")
					End If

					sb.Append(" COD NOT IN ( ")
					Dim sbNotIn As New StringBuilder
					Dim nExc As Integer = 0
					For Each item As ListItem In oExceptionList.Items
						If sbNotIn.Length > 0 Then
							sbNotIn.Append(",")
						End If

						sbNotIn.Append("@Exc" & nExc.ToString)
						oCmd.Parameters.AddWithValue("@Exc" & nExc.ToString, item.Value)
						nExc += 1
					Next

					sb.Append(sbNotIn.ToString())
					sb.Append(" ) ")

				End If


				' Column 2 of the select list is GPS_ID, so the items come out ordered by GPS id.
				sb.Append("ORDER BY 2 ")


				oCmd.CommandText = sb.ToString
				oCmd.Connection = oConn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				oDR = oCmd.ExecuteReader()

				' The list is cleared only after the query has run, so a failure while building or
				' executing the query leaves the old items in place.
				oList.Items.Clear()
				Do While oDR.Read

					' Column 1 is GPS_ID and column 0 is COD, matching the SELECT order above.
					' Convert.ToString gives an empty text for a NULL GPS_ID.
					oList.Items.Add(New SyleNia.ListItem(Convert.ToString(oDR.Item(1)), CStr(oDR.Item(0))))

				Loop

				oDR.Close()
				oDR = Nothing

			End Using

		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oExcept = New ApplicationException("Erro durante a carga da GpsUltLeitura. ", ex)
		Finally

		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not oExcept Is Nothing Then
			Throw oExcept
		End If

	End Sub

	''' <summary>
	''' Returns every row matching Filtro as a BOGpsUltLeitura array, each object filled by
	''' CarregaDR. The array is empty when nothing matches. Rows are gathered in an ArrayList and
	''' converted once at the end.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroGpsUltLeitura, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOGpsUltLeitura()
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExcept As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim obj As BOGpsUltLeitura
		Dim bHasFilter As Boolean = False
		Dim al As New ArrayList

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.GPS)
			Catch ex As Exception
				Throw New ApplicationException("GpsUltLeitura: Erro durante a conexão com o banco de dados. ", ex)
			Finally
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try

			Using oCmd As New SqlClient.SqlCommand

				sb = New StringBuilder
				sb.Append(SqlSelect())

				' Replace acts on every "SELECT" in the text, and SqlSelect contains it once.
				' nMaxReg = 50 gives "SELECT TOP 50\tCOD ...", while zero or a negative value
				' leaves the query unlimited.
				If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))

				MontaFiltros(Filtro, sb, oCmd, bHasFilter)
				oCmd.CommandText = sb.ToString

				oCmd.Connection = oConn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				oDR = oCmd.ExecuteReader()

				Do While oDR.Read

					obj = New BOGpsUltLeitura
					CarregaDR(oDR, obj)
					al.Add(obj)

				Loop

				oDR.Close()
				oDR = Nothing

			End Using

		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oExcept = New ApplicationException("Erro durante a carga do array de GpsUltLeitura. ", ex)
		Finally

		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If oExcept Is Nothing Then
			' Passing the element type to ToArray yields a typed array, which DirectCast can then
			' accept.
			Return DirectCast(al.ToArray(GetType(BOGpsUltLeitura)), BOGpsUltLeitura())
		Else
			Throw oExcept
		End If

	End Function

	''' <summary>
	''' Runs the same query as CarregaArray but fills a DataTable through a SqlDataAdapter, so the
	''' columns are COD, GPS_DADOS_COD and GPS_ID as named in SqlSelect. No reader is held, so the
	''' catch block has nothing to close.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroGpsUltLeitura, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExcept As ApplicationException = Nothing
		Dim dt As New DataTable
		Dim bHasFilter As Boolean = False

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.GPS)
			Catch ex As Exception
				Throw New ApplicationException("GpsUltLeitura: Erro durante a conexão com o banco de dados. ", ex)
			Finally
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try

			Using oCmd As New SqlClient.SqlCommand

				sb = New StringBuilder
				sb.Append(SqlSelect())

				If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))

				MontaFiltros(Filtro, sb, oCmd, bHasFilter)
				oCmd.CommandText = sb.ToString

				oCmd.Connection = oConn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans

				Dim da As New SqlDataAdapter(oCmd)
				da.Fill(dt)
				da.Dispose()

			End Using

		Catch ex As Exception
			oExcept = New ApplicationException("Erro durante a carga do data table de GpsUltLeitura. ", ex)
		Finally

		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If oExcept Is Nothing Then
			Return dt
		Else
			Throw oExcept
		End If

	End Function

	''' <summary>
	''' Joins each latest-reading row to its GPS_DADOS row and returns GPS_ID with latitude,
	''' longitude and reading time. The inner join drops rows whose GPS_DADOS_COD has no matching
	''' GPS_DADOS row.
	''' </summary>
	Public Shared Function CarregaDTGpsDados(ByVal Filtro As FiltroGpsUltLeitura, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExcept As ApplicationException = Nothing
		Dim dt As New DataTable
		Dim bHasFilter As Boolean = False

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.GPS)
			Catch ex As Exception
				Throw New ApplicationException("GpsUltLeitura: Erro durante a conexão com o banco de dados. ", ex)
			Finally
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try

			Using oCmd As New SqlClient.SqlCommand

				sb = New StringBuilder

				sb.Append(" SELECT" & vbTab)
				If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
				sb.Append(vbTab & " P.GPS_ID ")
				sb.Append(vbTab & ",GD.GPS_LAT ")
				sb.Append(vbTab & ",GD.GPS_LONG ")
				sb.Append(vbTab & ",GD.GPS_DH ")
				' The alias P must stay, because every condition MontaFiltros writes is prefixed
				' with P. The nolock hints read without waiting on locks, so uncommitted rows can
				' appear in the result.
				sb.Append(" FROM GPS_ULT_LEITURA P with (nolock) ")
				sb.Append(" INNER JOIN GPS_DADOS GD with (nolock) ON GD.COD = P.GPS_DADOS_COD ")

				MontaFiltros(Filtro, sb, oCmd, bHasFilter)
				oCmd.CommandText = sb.ToString

				oCmd.Connection = oConn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans

				Dim da As New SqlDataAdapter(oCmd)
				da.Fill(dt)
				da.Dispose()

			End Using

		Catch ex As Exception
			oExcept = New ApplicationException("Erro durante a carga do data table de GpsUltLeitura. ", ex)
		Finally

		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If oExcept Is Nothing Then
			Return dt
		Else
			Throw oExcept
		End If

	End Function

	''' <summary>
	''' Returns GPS_ID and reading time for every latest reading newer than iMinutos minutes before
	''' the server's current time.
	''' </summary>
	Public Shared Function CarregaGPSIDComDadosRecentes(ByVal iMinutos As Integer, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExcept As ApplicationException = Nothing
		Dim dt As New DataTable

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.GPS)
			Catch ex As Exception
				Throw New ApplicationException("GpsUltLeitura: Erro durante a conexão com o banco de dados. ", ex)
			Finally
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try

			Using oCmd As New SqlClient.SqlCommand

				sb = New StringBuilder

				sb.AppendLine("select u.gps_id, gps_dh from gps_ult_leitura u")
				sb.AppendLine("inner join gps_dados g on u.gps_dados_cod = g.cod ")

				' SQL Server subtracts a plain number from getdate() as days, so minutes are
				' converted to a fraction of a day. For example, 30 minutes gives 30 / 60 / 24 =
				' 0.0208333... days, and the VB / operator keeps the fraction.
				Dim nDays As Double = iMinutos / 60 / 24
				' ToString follows the current culture, which may write a comma as the decimal
				' separator. Replacing it with a dot keeps the SQL literal valid: "0,0208333"
				' becomes "0.0208333".
				sb.AppendFormat("where g.GPS_DH >getdate()-{0} ", nDays.ToString.Replace(",", "."))

				oCmd.CommandText = sb.ToString

				oCmd.Connection = oConn

				If Not Trans Is Nothing Then oCmd.Transaction = Trans

				Dim da As New SqlDataAdapter(oCmd)
				da.Fill(dt)
				da.Dispose()

			End Using

		Catch ex As Exception
			oExcept = New ApplicationException("Erro durante a carga do data table de GpsUltLeitura. ", ex)
		Finally

		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If oExcept Is Nothing Then
			Return dt
		Else
			Throw oExcept
		End If

	End Function

	''' <summary>
	''' Returns the largest GPS_DADOS_COD among the rows matching filtro, or Nothing when no row
	''' matches.
	''' </summary>
	Public Shared Function CarregaMaxCodGPSDados(ByVal filtro As FiltroGpsUltLeitura, Optional ByVal Trans As Object = Nothing) As Integer?

		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExcept As ApplicationException = Nothing
		Dim bHasFilter As Boolean = False
		Dim iMax As Integer?

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.GPS)
			Catch ex As Exception
				Throw New ApplicationException("GpsUltLeitura: Erro durante a conexão com o banco de dados. ", ex)
			Finally
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try

			Using oCmd As New SqlClient.SqlCommand

				sb = New StringBuilder
				sb.Append("SELECT MAX(P.GPS_DADOS_COD) FROM  GPS_ULT_LEITURA P ")

				MontaFiltros(filtro, sb, oCmd, bHasFilter)
				oCmd.CommandText = sb.ToString

				oCmd.Connection = oConn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				Dim oMax As Object = oCmd.ExecuteScalar
				' MAX over no rows comes back as DBNull, and ExecuteScalar can return Nothing;
				' both leave iMax empty rather than zero.
				If Not oMax Is Nothing AndAlso Not oMax Is DBNull.Value Then iMax = oMax

			End Using

		Catch ex As Exception
			oExcept = New ApplicationException("Erro durante a carga do Max de GpsUltLeitura. ", ex)
		Finally

		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If oExcept Is Nothing Then
			Return iMax
		Else
			Throw oExcept
		End If

	End Function

	''' <summary>
	''' Appends one condition for each filled field of Filtro and adds its parameter to oCmd. The
	''' first condition is preceded by WHERE and the rest by AND. bWhere carries that state in and
	''' out, so a caller can read it afterwards to add its own clauses. A Nothing Filtro adds
	''' nothing.
	''' </summary>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroGpsUltLeitura, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, _
	ByRef bWhere As Boolean)

		If Not Filtro Is Nothing Then

			If Filtro.Cod.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append(vbTab & "P.COD = @Cod ")
				oCmd.Parameters.AddWithValue("@Cod", Filtro.Cod.Value)
			End If

			' CodI and CodF are inclusive bounds and can be combined. CodI = 10 with CodF = 20
			' gives "P.COD >= @CodI AND P.COD <= @CodF", which selects rows 10 through 20.
			If Filtro.CodI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append(vbTab & "P.COD >= @CodI ")
				oCmd.Parameters.AddWithValue("@CodI", Filtro.CodI.Value)
			End If

			If Filtro.CodF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append(vbTab & "P.COD <= @CodF ")
				oCmd.Parameters.AddWithValue("@CodF", Filtro.CodF.Value)
			End If

			If Filtro.GpsDadosCod.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append(vbTab & "P.GPS_DADOS_COD = @GpsDadosCod ")
				oCmd.Parameters.AddWithValue("@GpsDadosCod", Filtro.GpsDadosCod.Value)
			End If

			If Filtro.GpsDadosCodI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append(vbTab & "P.GPS_DADOS_COD >= @GpsDadosCodI ")
				oCmd.Parameters.AddWithValue("@GpsDadosCodI", Filtro.GpsDadosCodI.Value)
			End If

			If Filtro.GpsDadosCodF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append(vbTab & "P.GPS_DADOS_COD <= @GpsDadosCodF ")
				oCmd.Parameters.AddWithValue("@GpsDadosCodF", Filtro.GpsDadosCodF.Value)
			End If

			' In VB a Nothing string equals String.Empty, so either value skips this filter. LIKE
			' is used and the value is passed unchanged, so the caller supplies any % or _
			' wildcards; without them it matches the exact text.
			If Not Filtro.GpsId = String.Empty Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append(vbTab & "P.GPS_ID LIKE @GpsId ")
				oCmd.Parameters.AddWithValue("@GpsId", Filtro.GpsId)

			End If

		End If

	End Sub

	''' <summary>
	''' Builds the shared select list in the column order COD, GPS_DADOS_COD, GPS_ID, with the table
	''' aliased as P. MontaFiltros needs the alias, and CarregaArray and CarregaDT insert TOP by
	''' replacing the leading SELECT word.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New StringBuilder
		sb.Append("SELECT" & vbTab & "COD ")

		sb.Append(vbTab & ",GPS_DADOS_COD ")
		sb.Append(vbTab & ",GPS_ID ")


		sb.Append("FROM" & vbTab & "GPS_ULT_LEITURA AS P ")

		Return sb.ToString()

	End Function

	''' <summary>
	''' Copies the current reader row into obj's fields by column name, so the query must return
	''' COD, GPS_DADOS_COD and GPS_ID. NULL keys become Nothing, and a NULL GPS_ID becomes
	''' String.Empty, the same value Salva writes back as NULL.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOGpsUltLeitura)

		If Not oDR("COD") Is DBNull.Value Then
			obj._Cod = CType(oDR("COD"), Integer?)
		Else
			obj._Cod = Nothing
		End If
		If Not oDR("GPS_DADOS_COD") Is DBNull.Value Then
			obj._GpsDadosCod = CType(oDR("GPS_DADOS_COD"), Integer?)
		Else
			obj._GpsDadosCod = Nothing
		End If
		If Not oDR("GPS_ID") Is DBNull.Value Then
			obj._GpsId = CStr(oDR("GPS_ID"))
		Else
			obj._GpsId = String.Empty
		End If


	End Sub

	''' <summary>
	''' Inserts obj when _Cod has no value and otherwise updates the row with that COD. After an
	''' insert, _Cod is set to the new identity; if the save fails it is reset to Nothing, so a
	''' retry inserts again. Without a passed transaction the method begins, commits or rolls back
	''' its own.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOGpsUltLeitura, Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExcept As ApplicationException = Nothing
		Dim bHasTrans As Boolean
		Dim bInsert As Boolean

		' Efetua a conexao com o DB
		If Trans Is Nothing Then
			bHasTrans = False
			Try
				oConn = DBControl.GetDBConnection(eDatabases.GPS)
			Catch ex As Exception
				Throw New ApplicationException("GpsUltLeitura: Erro durante a conexão com o banco de dados. ", ex)
			Finally
			End Try
		Else
			bHasTrans = True
			oConn = Trans.Connection
		End If


		Try

			' Efetua a transacao com o DB
			If Not bHasTrans Then Trans = oConn.BeginTransaction()

			' The command always carries a transaction, either the caller's or the one just begun,
			' so the write and the identity query below run in the same scope.
			Using oCmd As New SqlCommand

				oCmd.Connection = oConn
				oCmd.Transaction = Trans

				sb = New StringBuilder
				With oCmd
					If Not obj._Cod.HasValue Then
						bInsert = True
						sb.Append("INSERT INTO GPS_ULT_LEITURA( ")

						sb.Append(vbTab & "GPS_DADOS_COD ")
						sb.Append(vbTab & ",GPS_ID ")

						sb.Append(") VALUES ( ")

						sb.Append(vbTab & "@GPS_DADOS_COD ")
						sb.Append(vbTab & ",@GPS_ID ")

						sb.Append(") ")
					Else
						sb.Append("UPDATE GPS_ULT_LEITURA SET ")

						sb.Append(vbTab & "GPS_DADOS_COD = @GPS_DADOS_COD ")
						sb.Append(vbTab & ",GPS_ID = @GPS_ID ")

						sb.Append("WHERE" & vbTab & "COD = @COD ")
						.Parameters.AddWithValue("@COD", obj._Cod.Value)
					End If

					' A missing GPS_DADOS_COD is sent as an Int parameter holding DBNull, so the
					' column is set to NULL instead of the parameter being left out.
					If obj._GpsDadosCod.HasValue Then
						.Parameters.AddWithValue("@GPS_DADOS_COD", obj._GpsDadosCod.Value)
					Else
						.Parameters.Add("@GPS_DADOS_COD", SqlDbType.Int)
						.Parameters("@GPS_DADOS_COD").Value = DBNull.Value
					End If


					' An empty GPS_ID is stored as NULL, matching CarregaDR, which reads NULL back
					' as String.Empty.
					If obj._GpsId <> String.Empty Then
						.Parameters.AddWithValue("@GPS_ID", obj._GpsId)
					Else
						.Parameters.Add("@GPS_ID", SqlDbType.VarChar)
						.Parameters("@GPS_ID").Value = DBNull.Value
					End If


					.CommandText = sb.ToString()

					' Zero affected rows means the UPDATE found no row with that COD. The method
					' then rolls back its own transaction and jumps to Finaliza, where the stored
					' exception is thrown. The Finally block still runs on the way out and
					' releases the connection.
					If .ExecuteNonQuery() = 0 Then
						oExcept = New ApplicationException("Esta GpsUltLeitura foi alterada recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
						If Not bHasTrans Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If

						GoTo Finaliza
					End If
				End With

				' SELECT @@IDENTITY runs on the same connection right after the INSERT and returns
				' the identity value generated there. The earlier parameters are cleared first.
				If bInsert Then
					oCmd.Parameters.Clear()
					oCmd.CommandText = "SELECT @@IDENTITY"
					obj._Cod = CInt(oCmd.ExecuteScalar())
				End If

			End Using

			If Not bHasTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If


		Catch ex As SqlException
			' The two duplicate-key error numbers get a message naming GPS_ID as the repeated
			' value; any other SQL error gets the general save message.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				oExcept = New ApplicationException("Esta gpsultleitura já está cadastrada no sistema. Não pode haver repetição entre GPS_ID  ", ex)
			Else
				oExcept = New ApplicationException("Erro durante a gravação da gpsultleitura. ", ex)
			End If
			' Only a transaction begun here is rolled back. Its Connection is Nothing once it has
			' been committed or rolled back, which keeps a second rollback from being attempted.
			If Not bHasTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw oExcept
		Catch ex As Exception
			oExcept = New ApplicationException("Erro durante a gravação da gpsultleitura. ", ex)
			If Not bHasTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw oExcept
		Finally
			' Runs on every exit, including the GoTo. A failed insert clears any _Cod it may have
			' received, and only a connection this method opened is released.
			If bInsert AndAlso oExcept IsNot Nothing Then obj._Cod = Nothing
			If Not bHasTrans Then DBControl.ReleaseDBConnection(oConn)
		End Try

' Reached in two ways: after success, with oExcept Nothing, or by the GoTo after a zero-row
' update.
Finaliza:
		If Not oExcept Is Nothing Then
			Throw oExcept
		End If

	End Sub

	''' <summary>
	''' Deletes the row with obj's COD inside its own transaction unless one is passed. A missing
	''' _Cod makes .Value throw, and that error is caught and wrapped like any other. A delete that
	''' matches no row is not reported.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOGpsUltLeitura, Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExcept As ApplicationException = Nothing
		Dim bHasTrans As Boolean

		If Trans Is Nothing Then
			bHasTrans = False
			Try
				oConn = DBControl.GetDBConnection(eDatabases.GPS)
			Catch ex As Exception
				Throw New ApplicationException("GpsUltLeitura: Erro durante a conexão com o banco de dados. ", ex)
			Finally
			End Try
		Else
			bHasTrans = True
			oConn = Trans.Connection
		End If

		Try

			If Not bHasTrans Then Trans = oConn.BeginTransaction()

			Using oCmd As New SqlClient.SqlCommand

				oCmd.Connection = oConn
				oCmd.Transaction = Trans

				With oCmd
					sb = New StringBuilder
					sb.Append("DELETE FROM GPS_ULT_LEITURA ")
					sb.Append("WHERE" & vbTab & "COD = @COD ")
					.Parameters.AddWithValue("@COD", obj._Cod.Value)
					.CommandText = sb.ToString
					.ExecuteNonQuery()

				End With

			End Using

			If Not bHasTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlException
			' The dependency error number becomes a message saying other records depend on this
			' one.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				oExcept = New ApplicationException("Esta gpsultleitura não pode ser removida porque outros objetos dependem dela. ", ex)
			Else
				oExcept = New ApplicationException("Erro durante a remoção da gpsultleitura. ", ex)
			End If
			If Not bHasTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			oExcept = New ApplicationException("Erro durante a remoção da gpsultleitura. ", ex)
			If Not bHasTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		' The connection is released before the stored exception is thrown, and only when this
		' method opened it.
		If Not bHasTrans Then DBControl.ReleaseDBConnection(oConn)

		If Not oExcept Is Nothing Then
			Throw oExcept
		End If

	End Sub

	''' <summary>
	''' Returns those ids from ListaGPSIDs whose latest reading time lies within iMinutos minutes
	''' before or after the server's current time. ListaGPSIDs is a comma list in the form 'a','b',
	''' parsed by MontaListaParametros.
	''' </summary>
	Public Shared Function VerificaGPSIDComLeitura(ByVal iMinutos As Integer, _
	ByVal ListaGPSIDs As String, Optional ByVal nMaxReg As Integer = 0, _
	Optional ByVal Trans As Object = Nothing) As List(Of String)

		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExcept As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim oList As New List(Of String)

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.GPS)
			Catch ex As Exception
				Throw New ApplicationException("GpsUltLeitura: Erro durante a conexão com o banco de dados. ", ex)
			Finally
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlClient.SqlCommand

				sb = New StringBuilder
				sb.AppendLine("select u.gps_id ")
				sb.AppendLine("from gps_ult_leitura u ")
				sb.AppendLine("inner join gps_dados g on u.gps_dados_cod = g.cod ")
				' The window is symmetric around getdate(): iMinutos = 10 accepts readings from 10
				' minutes ago up to 10 minutes ahead, a 20 minute span. iMinutos is written into
				' the text as a number, while each id becomes its own parameter.
				sb.AppendFormat("where g.gps_dh between DATEADD(MINUTE, -{0}, getdate()) and DATEADD(MINUTE, {0}, getdate()) ", iMinutos.ToString)
				sb.AppendFormat("and u.gps_id in ({0}) ", MontaListaParametros(ListaGPSIDs, "@Id", oCmd))

				oCmd.CommandText = sb.ToString
				oCmd.Connection = oConn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				oDR = oCmd.ExecuteReader

				Do While oDR.Read
					' NULL ids are skipped, and each remaining id is added once per matching row.
					If Not oDR.Item("gps_id") Is DBNull.Value Then oList.Add(oDR.Item("gps_id"))
				Loop

				oDR.Close()
				oDR = Nothing

			End Using

		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oExcept = New ApplicationException("Erro durante a carga da lista de gpsids sem leitura de GpsUltLeitura.", ex)
		Finally

		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)
		If Not oExcept Is Nothing Then Throw oExcept

		Return oList

	End Function

	''' <summary>
	''' Collects every non-NULL GPS id used by teams or vehicles and drops those listed in
	''' oExceptionList. It then returns the ones that have a recent reading, as judged by
	''' VerificaGPSIDComLeitura. The ids are read from the Producao database.
	''' </summary>
	Public Shared Function BuscaGPSIDSEquipesVeiculos(ByVal iMinutos As Integer, _
	ByVal oExceptionList As String, Optional ByVal nMaxReg As Integer = 0, _
	Optional ByVal Trans As Object = Nothing) As List(Of String)

		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExcept As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bHasFilter As Boolean = False
		Dim oList As New List(Of String)
		Dim sGpsID As New StringBuilder


		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException("GpsUltLeitura: Erro durante a conexão com o banco de dados. ", ex)
			Finally
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlClient.SqlCommand

				sb = New StringBuilder
				sb.AppendLine("select x.gps_id ")
				sb.AppendLine("from ")
				sb.AppendLine("   ( ")
				sb.AppendLine("     select distinct e.gps_id ")
				sb.AppendLine("     from equipes e ")
				sb.AppendLine("     where e.gps_id is not null ")
				' union all keeps an id that appears in both tables twice; it is then sent twice
				' in the IN list.
				sb.AppendLine("     union all ")
				sb.AppendLine("     select distinct v.gps_id ")
				sb.AppendLine("     from veiculos v ")
				sb.AppendLine("     where v.gps_id is not null ")
				sb.AppendLine("   ) as x ")

				' oExceptionList uses the same quoted comma format as ListaGPSIDs and becomes the
				' parameters @Exc0, @Exc1 and so on.
				If Not String.IsNullOrEmpty(oExceptionList) Then
					If Not bHasFilter Then
						sb.Append(" where ")
						bHasFilter = True
					Else
						sb.Append(" and ")
					End If

					' Caso tenha a  lista de excecao podemos ter apenas os ids
					sb.AppendFormat(" x.gps_id not in ({0}) ", MontaListaParametros(oExceptionList, "@Exc", oCmd))
				End If

				oCmd.CommandText = sb.ToString
				oCmd.Connection = oConn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				oDR = oCmd.ExecuteReader

				Do While oDR.Read
					If Not oDR.Item("gps_id") Is DBNull.Value Then
						If sGpsID.Length > 0 Then sGpsID.Append(",")
						' Each id is wrapped in single quotes with any inner quotes doubled, the
						' format MontaListaParametros parses back; an id O'B becomes 'O''B'.
						sGpsID.AppendFormat("'{0}'", oDR.Item("gps_id").ToString.Replace("'", "''"))
					End If
				Loop

				oDR.Close()
				oDR = Nothing

				' With no candidate ids the check is skipped and the empty list is returned, so no
				' empty IN list is ever built.
				If sGpsID.Length > 0 Then
					' Trans is passed on. When it is Nothing, the check opens its own GPS
					' connection while this Producao connection is still held.
					oList = VerificaGPSIDComLeitura(iMinutos, sGpsID.ToString, nMaxReg, Trans)
				End If

			End Using

		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oExcept = New ApplicationException("Erro durante a carga da lista de gpsids sem leitura de GpsUltLeitura.", ex)
		Finally

		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)
		If Not oExcept Is Nothing Then Throw oExcept

		Return oList

	End Function

	Private Shared Function MontaListaParametros(ByVal sLista As String, ByVal sPrefixo As String, ByVal oCmd As SqlClient.SqlCommand) As String
		' Converte uma lista no formato 'a','b',c em parametros do comando
		Dim sbNomes As New StringBuilder
		Dim sbValor As New StringBuilder
		Dim bAspas As Boolean = False
		Dim n As Integer = 0
		Dim i As Integer = 0
		' The loop runs one step past the last character so the final item is flushed. An empty
		' list therefore still yields one parameter with an empty value.
		Do While i <= sLista.Length
			If i = sLista.Length OrElse (Not bAspas AndAlso sLista(i) = ","c) Then
				' bAspas can only be True here when the end was reached with a quote still open,
				' which makes the list invalid.
				If bAspas Then Throw New ArgumentException("Lista de valores inválida.")
				If sbNomes.Length > 0 Then sbNomes.Append(",")
				sbNomes.Append(sPrefixo & n.ToString)
				oCmd.Parameters.AddWithValue(sPrefixo & n.ToString, sbValor.ToString)
				sbValor.Length = 0
				n += 1
			ElseIf sLista(i) = "'"c Then
				' Inside a quoted value, a quote followed by another quote is an escaped quote:
				' one is kept and the second is skipped.
				If bAspas AndAlso i + 1 < sLista.Length AndAlso sLista(i + 1) = "'"c Then
					sbValor.Append("'"c)
					i += 1
				Else
					bAspas = Not bAspas
				End If
			ElseIf bAspas OrElse Not Char.IsWhiteSpace(sLista(i)) Then
				sbValor.Append(sLista(i))
			End If
			i += 1
		Loop
		Return sbNomes.ToString
	End Function

End Class
