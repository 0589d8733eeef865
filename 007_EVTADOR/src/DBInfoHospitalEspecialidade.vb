' Reads and writes rows of the INFO_HOSPITAIS_ESPECIALIDADE table for BOInfoHospitalEspecialidade
' objects through SqlClient. The single-row loaders and CarregaArray build their query from
' SqlSelect, CarregaArray narrows it with MontaFiltros, and each of them copies rows into objects
' through CarregaDR. CarregaListaAK1Excecao instead fills a list with id and label pairs. Salva
' inserts or updates, depending on whether the object has a key yet, and guards each update with a
' row-version comparison; Remove deletes by key. Each public method wraps its failures in an
' ApplicationException whose message text comes from ML.Valor.
#Region "Imports"
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Collections
Imports SyleNia
Imports TeldeRex
#End Region

''' <summary>
''' Every method is Shared. Trans, when passed, is late-bound: its Connection is reused and it is
''' set on each command, and the method then neither releases that connection nor commits. With
''' Trans Nothing, the method takes a connection from DBControl and releases it itself.
''' </summary>
Public Class DBInfoHospitalEspecialidade
#Region "Variáveis Internas"
   Friend BOInfoHospitalEspecialidade As Object
#End Region

	' **
	' ** Metodo: Carrega
	' ** Retorno: True or False
	' ** Base: INFO_HOSPITAIS_ESPECIALIDADE
	' **
	Public Shared Function Carrega(ByRef obj As EVTADOR.BOInfoHospitalEspecialidade, ByVal CodInfoHospEspec As Int32, Optional ByVal Trans As Object = Nothing) As Boolean

		' Loads the row whose COD_INFO_HOSP_ESPEC equals CodInfoHospEspec into obj and returns
		' True. When no row matches it returns False and leaves obj untouched. obj.CurrentDB
		' selects the database when no transaction is given.
		Dim oConn As System.Data.SqlClient.SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim oExcept As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bRetorno As Boolean = False

		' Tratamento para poder participar de transações
		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				' A connection failure is thrown at once, since nothing is open yet that would
				' need releasing.
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADESingular")), ex)
			End Try
		Else
			' The caller's transaction keeps owning this connection, which is why it is released
			' below only when Trans is Nothing.
			oConn = CType(Trans.Connection, System.Data.SqlClient.SqlConnection)
		End If

		Try
			' cria string SQL padrão
			sSQL = New StringBuilder
			' SqlSelect ends with the aliased FROM clause and a trailing space, so the WHERE text
			' can be appended directly.
			sSQL.Append(SqlSelect)

			' Prepara o comando para execução
			sSQL.Append("WHERE  COD_INFO_HOSP_ESPEC = @COD_INFO_HOSP_ESPEC ")

			Using oCmd As New SqlCommand(sSQL.ToString, oConn)
				oCmd.Parameters.AddWithValue("@COD_INFO_HOSP_ESPEC", CodInfoHospEspec)

				If Not Trans Is Nothing Then
					' Determina que o comando participará da transação
					oCmd.Transaction = CType(Trans, SqlTransaction)
				End If

				' Executa o comando
				oDR = oCmd.ExecuteReader()
				' The key is expected to match at most one row, and only the first row read is
				' copied.
				If oDR.Read() Then
					' Encontrou o dado
					bRetorno = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
			End Using
		Catch ex As Exception
			' The error is only stored here so that the connection is released before it is
			' rethrown; the original exception is kept as InnerException.
			DBControl.FechaDataReader(oDR)
			oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADESingular")), ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If
		If Not oExcept Is Nothing Then
			Throw oExcept
		End If

		Return bRetorno

	End Function

	' **
	' ** Metodo: CarregaUltimo
	' ** Retorno: True or False
	' ** Base: INFO_HOSPITAIS_ESPECIALIDADE
	' **
	Public Shared Function CarregaUltimo(ByRef obj As EVTADOR.BOInfoHospitalEspecialidade, ByVal CodHospEspecialidade As Int32, Optional ByVal Trans As Object = Nothing) As Boolean

		' Loads the latest record (the largest DATA_HORA) for one hospital specialty and returns
		' False when that specialty has none. If several rows share the maximum DATA_HORA, all of
		' them match and only the first one the reader returns is loaded.
		Dim oConn As System.Data.SqlClient.SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim oExcept As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bRetorno As Boolean = False

		' Tratamento para poder participar de transações
		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADESingular")), ex)
			End Try
		Else
			oConn = CType(Trans.Connection, System.Data.SqlClient.SqlConnection)
		End If

		Try
			' cria string SQL padrão
			sSQL = New StringBuilder
			sSQL.Append(SqlSelect)

			' Prepara o comando para execução
			sSQL.Append("WHERE  COD_HOSP_ESPECIALIDADE = @COD_HOSP_ESPECIALIDADE  ")
			' The subquery reuses the same @COD_HOSP_ESPECIALIDADE parameter, so one value filters
			' both the outer rows and the MAX computation.
			sSQL.Append("AND  DATA_HORA = ( SELECT MAX(DATA_HORA) FROM INFO_HOSPITAIS_ESPECIALIDADE WHERE COD_HOSP_ESPECIALIDADE = @COD_HOSP_ESPECIALIDADE ) ")

			Using oCmd As New SqlCommand(sSQL.ToString, oConn)
				oCmd.Parameters.AddWithValue("@COD_HOSP_ESPECIALIDADE", CodHospEspecialidade)

				If Not Trans Is Nothing Then
					' Determina que o comando participará da transação
					oCmd.Transaction = CType(Trans, SqlTransaction)
				End If

				' Executa o comando
				oDR = oCmd.ExecuteReader()
				If oDR.Read() Then
					' Encontrou o dado
					bRetorno = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADESingular")), ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If
		If Not oExcept Is Nothing Then
			Throw oExcept
		End If

		Return bRetorno

	End Function

	' **
	' ** Metodo: CarregaAK1
	' ** Retorno: True or False
	' ** Base: INFO_HOSPITAIS_ESPECIALIDADE
	' **
	Public Shared Function CarregaAK1(ByRef obj As EVTADOR.BOInfoHospitalEspecialidade, ByVal CodHospEspecialidade As System.Nullable(Of Int32), ByVal Datahora As System.Nullable(Of DateTime), Optional ByVal Trans As Object = Nothing)

		' Looks a row up by the pair of hospital specialty and exact DATA_HORA. Both arguments are
		' Nullable; passing Nothing makes .Value throw inside the Try, and that surfaces as the
		' load-error ApplicationException. The function has no As clause, so its Boolean result is
		' returned as Object.
		Dim oConn As System.Data.SqlClient.SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim oExcept As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bRetorno As Boolean = False

		' Tratamento para poder participar de transações
		If Trans Is Nothing Then
			Try
				' This uses the obj.CurrentDB database, as Carrega does.
				oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADESingular")), ex)
			End Try
		Else
			oConn = CType(Trans.Connection, System.Data.SqlClient.SqlConnection)
		End If

		Try
			Using oCmd As New SqlCommand
				' Cria string SQL padrão
				sSQL = New StringBuilder
				sSQL.Append(SqlSelect)

				' Prepara o comando para execução
				sSQL.Append("WHERE  COD_HOSP_ESPECIALIDADE = @COD_HOSP_ESPECIALIDADE ")
				oCmd.Parameters.AddWithValue("@COD_HOSP_ESPECIALIDADE", CodHospEspecialidade.Value)
				sSQL.Append("AND  DATA_HORA = @DATA_HORA ")
				' DATA_HORA is compared for equality, so the DateTime must match the stored value
				' exactly, including the time part.
				oCmd.Parameters.AddWithValue("@DATA_HORA", Datahora.Value)

				oCmd.CommandText = sSQL.ToString
				oCmd.Connection = oConn

				If Not Trans Is Nothing Then
					' Determina que o comando participará da transação
					oCmd.Transaction = CType(Trans, SqlTransaction)
				End If

				' Executa o comando
				oDR = oCmd.ExecuteReader()
				If oDR.Read() Then
					' Encontrou o dado buscado, retorna true
					bRetorno = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
				oDR = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADESingular")), ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If
		If Not oExcept Is Nothing Then
			Throw oExcept
		End If

		Return bRetorno

	End Function

	' **
	' ** Metodo: CarregaListaAK1Excecao
	' ** Popula o ListView passado com os objetos do tipo BOInfoHospitalEspecialidade
	' ** Base: INFO_HOSPITAIS_ESPECIALIDADE
	' **
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As EVTADOR.FiltroInfoHospitalEspecialidade, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)

		' Fills oList, which is late-bound and needs an Items collection that accepts ListItem,
		' with one entry per matching record. Each entry's value is COD_INFO_HOSP_ESPEC and its
		' text is the specialty name followed by the record's date and time. Records whose ids
		' appear as values in oExceptionList are left out. Without a transaction this method uses
		' eDatabases.Producao, whereas the single-row loaders use obj.CurrentDB.
		Dim oConn As System.Data.SqlClient.SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim oExcept As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		' Tratamento para poder participar de transações
		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADESingular")), ex)
			End Try
		Else
			oConn = CType(Trans.Connection, System.Data.SqlClient.SqlConnection)
		End If

		Try
			Using oCmd As New SqlCommand()
				sSQL = New StringBuilder
				sSQL.Append("SELECT	")
				' An nMaxReg of zero or less means no row limit; a value of 10 yields "SELECT TOP
				' 10 P.COD_INFO_HOSP_ESPEC, ...".
				If nMaxReg > 0 Then
					sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If

				' Column 2 is the label: E.NOME followed, in parentheses, by DATA_HORA in CONVERT
				' style 103 (dd/mm/yyyy) and style 108 (hh:mi:ss). ORDER BY 2 below sorts on this
				' text, so rows for one name follow day-first string order rather than date order.
				sSQL.Append("P.COD_INFO_HOSP_ESPEC, E.NOME + ' (' + CONVERT( varchar, P.DATA_HORA, 103) + ' ' + CONVERT( varchar, P.DATA_HORA, 108) + ')' ")

				sSQL.Append("FROM	INFO_HOSPITAIS_ESPECIALIDADE AS P ")
				' Because these are inner joins, a record is listed only when its hospital
				' specialty row and its specialty row both exist.
				sSQL.Append(" INNER JOIN HOSPITAIS_ESPECIALIDADES H     ON P.COD_HOSP_ESPECIALIDADE  = H.COD_HOSP_ESPECIALIDADE ")
				sSQL.Append(" INNER JOIN ESPECIALIDADES E     ON H.COD_ESPECIALIDADE  = E.COD_ESPECIALIDADE ")

				' Prepara o comando SQL
				MontaFiltros(Filtro, sSQL, oCmd, bWhere)

				' MontaFiltros has set bWhere if it emitted a WHERE, so the exclusion clause knows
				' whether to open with WHERE or with AND. An empty exception list adds nothing.
				If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If Not bWhere Then
						sSQL.Append(" WHERE ")
						bWhere = True
					Else
						sSQL.Append(" AND ")
					End If

					sSQL.Append(" P.COD_INFO_HOSP_ESPEC NOT IN ( ")

					Dim sWhere As New Text.StringBuilder
					Dim nItem As Int32 = 0

					' Each excluded id gets its own parameter, numbered from zero: three items
					' yield "NOT IN ( @Excecao0,@Excecao1,@Excecao2 )". These names differ from
					' every name MontaFiltros uses, so they cannot clash.
					For Each oItem As ListItem In oExceptionList.Items

						If sWhere.Length > 0 Then sWhere.Append(",")

						sWhere.Append("@Excecao" & nItem.ToString)
						oCmd.Parameters.AddWithValue("@Excecao" & nItem.ToString, oItem.Value)
						nItem += 1

					Next

					sSQL.Append(sWhere.ToString)

					sSQL.Append(" ) ")

				End If

				' Adiciona o ORDER BY
				sSQL.Append("ORDER BY 2 ")

				oCmd.CommandText = sSQL.ToString
				oCmd.Connection = oConn

				If Not Trans Is Nothing Then
					' Determina que o comando participará da transação
					oCmd.Transaction = CType(Trans, SqlTransaction)
				End If

				' Executa o comando
				oDR = oCmd.ExecuteReader()
				' The list is cleared only after the query has run, so a failing query leaves the
				' previous entries in place.
				oList.Items.Clear()
				Do While oDR.Read()
					' Both columns pass through CStr, so the id is held as the item's string
					' value.
					oList.Items.Add(New ListItem(CStr(oDR(1)), CStr(oDR(0))))
				Loop
				oDR.Close()
				oDR = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADEPlural")), ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If
		If Not oExcept Is Nothing Then
			Throw oExcept
		End If

	End Sub

	''' <summary>
	''' Returns every record that matches Filtro as a new array, or a zero-length array when none
	''' match. A Filtro of Nothing returns the whole table, capped by nMaxReg when that is positive.
	''' UseDB chooses the database only when no transaction is passed.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As EVTADOR.FiltroInfoHospitalEspecialidade, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As EVTADOR.BOInfoHospitalEspecialidade()

		Dim oConn As System.Data.SqlClient.SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim oExcept As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim arList As New ArrayList
		Dim oObj As EVTADOR.BOInfoHospitalEspecialidade

		' Tratamento para poder participar de transações
		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADESingular")), ex)
			End Try
		Else
			oConn = CType(Trans.Connection, System.Data.SqlClient.SqlConnection)
		End If

		Try
			Using oCmd As New SqlCommand
				' Cria string SQL padrão
				sSQL = New StringBuilder
				sSQL.Append(SqlSelect)

				' Caso seja definido máximo de registros no list, modifica a SQL
				If nMaxReg > 0 Then
					' Replace acts on every "SELECT" in the text; SqlSelect contains the word
					' once, so an nMaxReg of 5 turns its start into "SELECT TOP 5" followed by the
					' column list.
					sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If

				' Prepara o comando para execução
				MontaFiltros(Filtro, sSQL, oCmd, bWhere)
				oCmd.CommandText = sSQL.ToString
				oCmd.Connection = oConn

				If Not Trans Is Nothing Then
					' Determina que o comando participará da transação
					oCmd.Transaction = CType(Trans, SqlTransaction)
				End If

				' Executa o comando
				oDR = oCmd.ExecuteReader()
				Do While oDR.Read()
					' Adds the object to the result ArrayList
					oObj = New EVTADOR.BOInfoHospitalEspecialidade
					CarregaDR(oDR, oObj)
					arList.Add(oObj)
				Loop
				oDR.Close()
				oDR = Nothing

			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADESingular")), ex)
		End Try

		' Faz a liberação da conexão com o banco e caso tenha ocorrido exceção durante transação ou leitura envia a exceção para fora do Server
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If
		If Not oExcept Is Nothing Then
			Throw oExcept
		End If

		' ToArray with the element type produces a typed array, which is what lets CType cast it
		' to the return type.
		Return CType(arList.ToArray(GetType(EVTADOR.BOInfoHospitalEspecialidade)), EVTADOR.BOInfoHospitalEspecialidade())

	End Function

	Protected Shared Sub MontaFiltros(ByVal Filtro As EVTADOR.FiltroInfoHospitalEspecialidade, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		If Not Filtro Is Nothing Then

			If Not Filtro.CodHospEspecialidade Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_HOSP_ESPECIALIDADE = @CodHospEspecialidade ")
				' Each property is tested once, so each parameter name is added to the command at
				' most once.
				oCmd.Parameters.AddWithValue("@CodHospEspecialidade", Filtro.CodHospEspecialidade.Value)
			End If

			If Not Filtro.CodInfoHospEspec Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_INFO_HOSP_ESPEC = @CodInfoHospEspec ")
				oCmd.Parameters.AddWithValue("@CodInfoHospEspec", Filtro.CodInfoHospEspec.Value)
			End If

			If Not Filtro.CodResponsavel Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_RESPONSAVEL = @CodResponsavel ")
				oCmd.Parameters.AddWithValue("@CodResponsavel", Filtro.CodResponsavel.Value)
			End If

			If Not Filtro.Datahora Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_HORA = @Datahora ")
				oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
			End If

			' DatahoraI and DatahoraF are inclusive bounds; setting both gives a closed date
			' range, and setting Datahora as well adds an exact-match condition alongside them.
			If Not Filtro.DatahoraI Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_HORA >= @DatahoraI ")
				oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
			End If

			If Not Filtro.DatahoraF Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_HORA <= @DatahoraF ")
				oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
			End If

			If Not Filtro.Leitos Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.LEITOS = @Leitos ")
				oCmd.Parameters.AddWithValue("@Leitos", Filtro.Leitos.Value)
			End If

			If Not Filtro.LeitosI Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.LEITOS >= @LeitosI ")
				oCmd.Parameters.AddWithValue("@LeitosI", Filtro.LeitosI.Value)
			End If

			If Not Filtro.LeitosF Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.LEITOS <= @LeitosF ")
				oCmd.Parameters.AddWithValue("@LeitosF", Filtro.LeitosF.Value)
			End If

			If Not Filtro.Situacao Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.SITUACAO = @Situacao ")
				oCmd.Parameters.AddWithValue("@Situacao", Filtro.Situacao.Value)
			End If

			If Not Filtro.SituacaoI Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.SITUACAO >= @SituacaoI ")
				oCmd.Parameters.AddWithValue("@SituacaoI", Filtro.SituacaoI.Value)
			End If

			If Not Filtro.SituacaoF Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.SITUACAO <= @SituacaoF ")
				oCmd.Parameters.AddWithValue("@SituacaoF", Filtro.SituacaoF.Value)
			End If

			If Not Filtro.VagaEmergencia Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.VAGA_EMERGENCIA = @VagaEmergencia ")
				oCmd.Parameters.AddWithValue("@VagaEmergencia", Filtro.VagaEmergencia.Value)
			End If

			If Not Filtro.VagaEmergenciaI Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.VAGA_EMERGENCIA >= @VagaEmergenciaI ")
				oCmd.Parameters.AddWithValue("@VagaEmergenciaI", Filtro.VagaEmergenciaI.Value)
			End If

			If Not Filtro.VagaEmergenciaF Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.VAGA_EMERGENCIA <= @VagaEmergenciaF ")
				oCmd.Parameters.AddWithValue("@VagaEmergenciaF", Filtro.VagaEmergenciaF.Value)
			End If

		End If
	End Sub

	''' <summary>
	''' Builds the shared column list and the FROM clause with alias P. The column names must match
	''' the names CarregaDR reads, and the text ends with a space so callers can append WHERE
	''' straight after it.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sSQL As StringBuilder

		' Cria a clausula Select padrão
		sSQL = New StringBuilder
		sSQL.Append("SELECT	COD_HOSP_ESPECIALIDADE ")
		sSQL.Append("	,COD_INFO_HOSP_ESPEC ")
		sSQL.Append("	,COD_RESPONSAVEL ")
		sSQL.Append("	,DATA_HORA ")
		sSQL.Append("	,LEITOS ")
		sSQL.Append("	,SITUACAO ")
		' TSTAMP is converted to INT so it can be held as an Int32, as Salva does with CInt;
		' Salva's update check applies the same conversion to the stored value.
		sSQL.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sSQL.Append("	,VAGA_EMERGENCIA ")
		sSQL.Append("FROM	INFO_HOSPITAIS_ESPECIALIDADE P ")

		Return sSQL.ToString
	End Function

	''' <summary>
	''' Copies the current reader row into obj's backing fields, turning DBNull into Nothing.
	''' Columns are read by name, so the reader must come from a query built on SqlSelect. The
	''' caller has already called Read and remains responsible for closing the reader.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As EVTADOR.BOInfoHospitalEspecialidade)
		If oDR("COD_HOSP_ESPECIALIDADE") IsNot DBNull.Value Then
			obj._CodHospEspecialidade = oDR("COD_HOSP_ESPECIALIDADE")
		Else
			obj._CodHospEspecialidade = Nothing
		End If

		If oDR("COD_INFO_HOSP_ESPEC") IsNot DBNull.Value Then
			obj._CodInfoHospEspec = oDR("COD_INFO_HOSP_ESPEC")
		Else
			obj._CodInfoHospEspec = Nothing
		End If

		If oDR("COD_RESPONSAVEL") IsNot DBNull.Value Then
			obj._CodResponsavel = oDR("COD_RESPONSAVEL")
		Else
			obj._CodResponsavel = Nothing
		End If

		If oDR("DATA_HORA") IsNot DBNull.Value Then
			obj._DataHora = oDR("DATA_HORA")
		Else
			obj._DataHora = Nothing
		End If

		If oDR("LEITOS") IsNot DBNull.Value Then
			obj._Leitos = oDR("LEITOS")
		Else
			obj._Leitos = Nothing
		End If

		If oDR("SITUACAO") IsNot DBNull.Value Then
			obj._Situacao = oDR("SITUACAO")
		Else
			obj._Situacao = Nothing
		End If

		If oDR("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = oDR("TSTAMP")
		Else
			obj._Tstamp = Nothing
		End If

		If oDR("VAGA_EMERGENCIA") IsNot DBNull.Value Then
			obj._VagaEmergencia = oDR("VAGA_EMERGENCIA")
		Else
			obj._VagaEmergencia = Nothing
		End If

	End Sub

	' **
	' ** Método Salva
	' ** Tabela: INFO_HOSPITAIS_ESPECIALIDADE
	' **
	Public Shared Sub Salva(ByRef obj As EVTADOR.BOInfoHospitalEspecialidade, Optional ByVal Trans As Object = Nothing)

		' Inserts obj when _CodInfoHospEspec is Nothing and otherwise updates that row. It then
		' writes back the new key after an insert, and the current TSTAMP in both cases. Without a
		' caller transaction it opens its own transaction and commits only after every step
		' succeeds; with one, commit and rollback are left to the caller.
		Dim oConn As System.Data.SqlClient.SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim oExcept As ApplicationException = Nothing
		Dim bExternalTransaction As Boolean
		Dim bInsert As Boolean

		If Trans Is Nothing Then
			bExternalTransaction = False

			' Neste caso, comanda sua própria transação
			Try
				oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADESingular")), ex)
			End Try
		Else
			bExternalTransaction = True
			oConn = CType(Trans.Connection, System.Data.SqlClient.SqlConnection)
		End If

		Try
			' Inicia transação somente no caso de não existir previamente
			If Not bExternalTransaction Then
				' Trans is ByVal, so the transaction created here replaces only the local
				' reference and never reaches the caller.
				Trans = oConn.BeginTransaction()
			End If

			Using oCmd As New SqlCommand
				oCmd.Connection = oConn
				oCmd.Transaction = CType(Trans, SqlTransaction)

				sSQL = New StringBuilder
				' A key of Nothing signals an insert. COD_INFO_HOSP_ESPEC is absent from the
				' INSERT column list, and its value is read back after the row is inserted.
				If obj._CodInfoHospEspec Is Nothing Then
					bInsert = True
					' Cria SQL para insert
					sSQL.Append("INSERT INTO INFO_HOSPITAIS_ESPECIALIDADE( ")
					sSQL.Append("	COD_HOSP_ESPECIALIDADE ")
					sSQL.Append("	,COD_RESPONSAVEL ")
					sSQL.Append("	,DATA_HORA ")
					sSQL.Append("	,LEITOS ")
					sSQL.Append("	,SITUACAO ")
					sSQL.Append("	,VAGA_EMERGENCIA ")
					sSQL.Append(") VALUES ( ")
					sSQL.Append("	@COD_HOSP_ESPECIALIDADE ")
					sSQL.Append("	,@COD_RESPONSAVEL ")
					sSQL.Append("	,@DATA_HORA ")
					sSQL.Append("	,@LEITOS ")
					sSQL.Append("	,@SITUACAO ")
					sSQL.Append("	,@VAGA_EMERGENCIA ")
					sSQL.Append(") ")
				Else
					' Cria SQL para Update
					sSQL.Append("UPDATE INFO_HOSPITAIS_ESPECIALIDADE SET ")
					sSQL.Append("	COD_HOSP_ESPECIALIDADE = @COD_HOSP_ESPECIALIDADE ")
					sSQL.Append("	,COD_RESPONSAVEL = @COD_RESPONSAVEL ")
					sSQL.Append("	,DATA_HORA = @DATA_HORA ")
					sSQL.Append("	,LEITOS = @LEITOS ")
					sSQL.Append("	,SITUACAO = @SITUACAO ")
					sSQL.Append("	,VAGA_EMERGENCIA = @VAGA_EMERGENCIA ")
					sSQL.Append("WHERE	COD_INFO_HOSP_ESPEC = @COD_INFO_HOSP_ESPEC ")
					oCmd.Parameters.AddWithValue("@COD_INFO_HOSP_ESPEC", obj._CodInfoHospEspec.Value)
					' The row version was read as an int by SqlSelect and the row's is cast
					' to int here, so both casts must stay matched. When another save has
					' changed the row since it was loaded, the versions differ and the update
					' touches zero rows.
					sSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
					oCmd.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
				End If

				' Each field that is Nothing is sent as DBNull with an explicit SqlDbType, so the
				' column is written as NULL.
				If obj._CodHospEspecialidade IsNot Nothing Then
					oCmd.Parameters.AddWithValue("@COD_HOSP_ESPECIALIDADE", obj._CodHospEspecialidade.Value)
				Else
					oCmd.Parameters.Add("@COD_HOSP_ESPECIALIDADE", System.Data.SqlDbType.Int)
					oCmd.Parameters("@COD_HOSP_ESPECIALIDADE").Value = DBNull.Value
				End If

				If obj._CodResponsavel IsNot Nothing Then
					oCmd.Parameters.AddWithValue("@COD_RESPONSAVEL", obj._CodResponsavel.Value)
				Else
					oCmd.Parameters.Add("@COD_RESPONSAVEL", System.Data.SqlDbType.Int)
					oCmd.Parameters("@COD_RESPONSAVEL").Value = DBNull.Value
				End If

				If obj._DataHora IsNot Nothing Then
					oCmd.Parameters.AddWithValue("@DATA_HORA", obj._DataHora.Value)
				Else
					oCmd.Parameters.Add("@DATA_HORA", System.Data.SqlDbType.DateTime)
					oCmd.Parameters("@DATA_HORA").Value = DBNull.Value
				End If

				If obj._Leitos IsNot Nothing Then
					oCmd.Parameters.AddWithValue("@LEITOS", obj._Leitos.Value)
				Else
					oCmd.Parameters.Add("@LEITOS", System.Data.SqlDbType.Int)
					oCmd.Parameters("@LEITOS").Value = DBNull.Value
				End If

				If obj._Situacao IsNot Nothing Then
					oCmd.Parameters.AddWithValue("@SITUACAO", obj._Situacao.Value)
				Else
					oCmd.Parameters.Add("@SITUACAO", System.Data.SqlDbType.Int)
					oCmd.Parameters("@SITUACAO").Value = DBNull.Value
				End If

				If obj._VagaEmergencia IsNot Nothing Then
					oCmd.Parameters.AddWithValue("@VAGA_EMERGENCIA", obj._VagaEmergencia.Value)
				Else
					oCmd.Parameters.Add("@VAGA_EMERGENCIA", System.Data.SqlDbType.Int)
					oCmd.Parameters("@VAGA_EMERGENCIA").Value = DBNull.Value
				End If

				oCmd.CommandText = sSQL.ToString
				' Executa a gravação
				If oCmd.ExecuteNonQuery = 0 Then
					' Nenhum registro alterado, registro não existe mais, alterado por outro usuário
					oExcept = New ApplicationException( _
					  String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADESingular")))
					' Zero affected rows on an update means the key no longer exists or the TSTAMP
					' values differ. The method's own transaction is rolled back here and Exit Try
					' skips the commit. Finally then releases the connection, and the stored
					' exception is thrown after End Try.
					If Not bExternalTransaction Then
						Trans.Rollback()
						Trans.Dispose()
						Trans = Nothing
					End If
					Exit Try
				End If

				If bInsert Then
					' Parameters are cleared because the identity query takes none. @@IDENTITY
					' returns the last identity value generated on this connection, read here
					' inside the same transaction.
					oCmd.Parameters.Clear()
					oCmd.CommandText = "SELECT @@IDENTITY"
					obj._CodInfoHospEspec = CInt(oCmd.ExecuteScalar())
				End If

				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value.
				oCmd.Parameters.Clear()
				oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM INFO_HOSPITAIS_ESPECIALIDADE WHERE COD_INFO_HOSP_ESPEC = @COD_INFO_HOSP_ESPEC"
				oCmd.Parameters.AddWithValue("@COD_INFO_HOSP_ESPEC", obj._CodInfoHospEspec.Value)
				obj._Tstamp = CInt(oCmd.ExecuteScalar())
			End Using

			' Caso tenha criado uma transação, encerra agora
			If Not bExternalTransaction Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

			' Ok, tudo certo

		Catch ex As SqlException
			' SQL_CHAVE_DUPLICADA and SQL_CHAVE_INDICE_DUPLICADA are compared with the server
			' error number; either one is reported with the already-registered message instead of
			' the generic save message.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				oExcept = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADESingular"), String.Empty), ex)
			Else
				oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADESingular")), ex)
			End If
			If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
				' SqlTransaction.Connection is Nothing once the transaction has completed, so this
				' check avoids calling Rollback on a finished transaction.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			' The exception is thrown from inside the catch, so Finally still runs before it
			' leaves the method.
			Throw oExcept
		Catch ex As Exception
			oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADESingular")), ex)
			If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw oExcept
		Finally
			' A failed insert clears the key and the version again, so the object still reads as
			' new and a retry inserts rather than updates. Without a caller transaction the
			' connection is released here on every path through the Try.
			If bInsert AndAlso oExcept IsNot Nothing Then obj._CodInfoHospEspec = Nothing : obj._Tstamp = Nothing
			If Not bExternalTransaction Then
				DBControl.ReleaseDBConnection(oConn)
			End If
		End Try

		If Not oExcept Is Nothing Then
			Throw oExcept
		End If

	End Sub

	' **
	' ** Método Remove
	' ** Tabela: INFO_HOSPITAIS_ESPECIALIDADE
	' **
	Public Shared Sub Remove(ByRef obj As EVTADOR.BOInfoHospitalEspecialidade, Optional ByVal Trans As Object = Nothing)

		' Deletes the row keyed by obj's COD_INFO_HOSP_ESPEC, inside its own transaction when none
		' is passed; obj's fields are not changed. The key must be set, because .Value on Nothing
		' throws and is then reported as a removal error.
		Dim oConn As System.Data.SqlClient.SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim oExcept As ApplicationException = Nothing
		Dim bExternalTransaction As Boolean

		If Trans Is Nothing Then
			bExternalTransaction = False

			' Neste caso, comanda sua própria transação
			Try
				oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADESingular")), ex)
			End Try
		Else
			bExternalTransaction = True
			oConn = CType(Trans.Connection, System.Data.SqlClient.SqlConnection)
		End If

		Try
			If Not bExternalTransaction Then
				Trans = oConn.BeginTransaction()
			End If

			Using oCmd As New SqlCommand
				oCmd.Connection = oConn
				oCmd.Transaction = CType(Trans, SqlTransaction)

				' Cria SQL para exclusão
				sSQL = New StringBuilder

				' Cria SQL para delete
				sSQL.Append("DELETE FROM INFO_HOSPITAIS_ESPECIALIDADE ")
				sSQL.Append("WHERE	COD_INFO_HOSP_ESPEC = @COD_INFO_HOSP_ESPEC ")
				oCmd.Parameters.AddWithValue("@COD_INFO_HOSP_ESPEC", obj._CodInfoHospEspec.Value)

				oCmd.CommandText = sSQL.ToString
				' Executa a remoção
				oCmd.ExecuteNonQuery()

			End Using

			If Not bExternalTransaction Then
				' Caso tenha criado uma transação, encerra agora
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlException
			' SQL_POSSUI_DEPENDENCIAS is compared with the server error number so that this case
			' gets the WErroDependenciaM message instead of the generic removal message.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				oExcept = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADESingular")), ex)
			Else
				oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADESingular")), ex)
			End If
			If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabINFO_HOSPITAIS_ESPECIALIDADESingular")), ex)
			If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		' Unlike Salva, these catches only store the exception. The connection is released first,
		' and the stored exception is thrown afterwards, so the release always happens before the
		' error leaves.
		If Not bExternalTransaction Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not oExcept Is Nothing Then
			Throw oExcept
		End If

	End Sub

End Class
