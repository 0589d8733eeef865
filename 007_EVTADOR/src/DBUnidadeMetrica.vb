' Reads, lists, saves and deletes rows of the UNIDADES_METRICAS table for BOUnidadeMetrica
' objects, using parameterized SQL text built in StringBuilders. Each public method follows the
' same sequence: take the given BOOpcoes or one from BOOpcoes.InicializaMAT, call
' InicializaConnection, build and run the SQL through Opcoes, then call FinalizaConnection before
' any stored exception is thrown. SqlSelect supplies the column list shared by the single-row,
' array and DataTable queries. MontaFiltros appends WHERE/AND conditions from a
' FiltroUnidadeMetrica, and CarregaDR copies one reader row into the object's fields. Salva and
' Remove commit or roll back their own transaction only when Opcoes reports no external one, and
' Salva checks the TSTAMP that CarregaDR loaded.
Option Explicit On

Imports System
Imports System.Text
Imports System.Data.SqlClient
Imports SyleNia

#Region "Classe BOUnidadeMetrica"

#End Region

#Region "Classe DBUnidadeMetrica"

Public Class DBUnidadeMetrica
	Friend BOUnidadeMetrica As Object
#Region "Consultas Pontuais"
	'Consultas com resultado em classes especializadas

#Region "Padrão (Chave Primária)"
	''' <summary>
	''' Carrega o objeto BOUnidadeMetrica com o registro PK da tabela UNIDADES_METRICAS
	''' </summary>
	''' <param name="obj">Objeto de negócios UnidadeMetrica, deve ser passado por referencia.</param>
	''' <param name="CodUM">Define o valor da chave primária...</param>
	''' <param name="Opcoes">Ver exemplo, geralmente não utilizado. Objeto de acesso ao banco de dados.</param>
	''' <returns>TRUE se o registro foi encontrado, FALSE caso haja erro ou não encontre o registro.</returns>
	Public Shared Function Carrega(ByRef obj As BOUnidadeMetrica, ByVal CodUM As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean

		' Returns False and leaves obj untouched when no row has the given COD_UM; obj is filled
		' only through CarregaDR, and only from the first row read.
		Dim sSQL As StringBuilder
		Dim exRetorno As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bRetorno As Boolean = False

		' A missing Opcoes is replaced, so callers may pass Nothing. InicializaConnection runs
		' before the Try, so a failure there propagates directly and never reaches
		' FinalizaConnection below.
		If (Opcoes Is Nothing) Then Opcoes = BOOpcoes.InicializaMAT
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabUnidadesMetricasSingular"), eGenero.Feminino)

		Try
			sSQL = New StringBuilder
			sSQL.Append(SqlSelect)


			' SqlSelect ends with "FROM UNIDADES_METRICAS P " and a trailing space, so the WHERE
			' clause can be appended without a separator.
			sSQL.Append("WHERE COD_UM = @COD_UM ")

			Using oCMD As New SqlClient.SqlCommand
				oCMD.Parameters.AddWithValue("@COD_UM", CodUM)

				oDR = Opcoes.ExecutaDataReader(oCMD, sSQL.ToString)

				If oDR.Read Then
					bRetorno = True
					CarregaDR(oDR, obj)
				End If

				oDR.Close()
			End Using
		Catch ex As Exception
			' Reaching this block means the Close above may have been skipped, so the reader is
			' closed here. The converted exception is held rather than thrown, so the connection
			' is finalized first.
			DBControl.FechaDataReader(oDR)
			exRetorno = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try

		' Runs on both the success and the failure path, before the result is returned or the
		' stored exception is thrown.
		Opcoes.FinalizaConnection(False)

		If (exRetorno IsNot Nothing) Then
			Throw exRetorno
		Else
			Return bRetorno
		End If
	End Function
#End Region

#Region "Chaves Alternativas"

	''' <summary>
	''' Works like Carrega but matches NOME with "=", not with LIKE as MontaFiltros does. If several
	''' rows share the name, the first row the server returns is loaded.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOUnidadeMetrica, ByVal Nome As String, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean

		Dim sSQL As StringBuilder
		Dim exRetorno As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bRetorno As Boolean = False

		If (Opcoes Is Nothing) Then Opcoes = BOOpcoes.InicializaMAT
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabUnidadesMetricasSingular"), eGenero.Feminino)

		Try
			Using oCMD As New SqlClient.SqlCommand
				sSQL = New StringBuilder
				sSQL.Append(SqlSelect)


				sSQL.Append("WHERE NOME = @NOME ")

				oCMD.Parameters.AddWithValue("@NOME", Nome)

				oDR = Opcoes.ExecutaDataReader(oCMD, sSQL.ToString)

				If oDR.Read Then
					bRetorno = True
					CarregaDR(oDR, obj)
				End If

				oDR.Close()
				' Clearing oDR after Close means that, if a later step fails, the Catch block
				' finds no reader to close.
				oDR = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			exRetorno = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try

		Opcoes.FinalizaConnection(False)

		If (exRetorno IsNot Nothing) Then
			Throw exRetorno
		Else
			Return bRetorno
		End If
	End Function

	''' <summary>
	''' Same sequence as CarregaAK1, matching SIMBOLO exactly, and the value handed back is the
	''' Boolean bRetorno.
	''' </summary>
	Public Shared Function CarregaAK2(ByRef obj As BOUnidadeMetrica, ByVal Simbolo As String, Optional ByVal Opcoes As BOOpcoes = Nothing)

		Dim sSQL As StringBuilder
		Dim exRetorno As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bRetorno As Boolean = False

		If (Opcoes Is Nothing) Then Opcoes = BOOpcoes.InicializaMAT
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabUnidadesMetricasSingular"), eGenero.Feminino)

		Try
			Using oCMD As New SqlClient.SqlCommand
				sSQL = New StringBuilder
				sSQL.Append(SqlSelect)


				sSQL.Append("WHERE SIMBOLO = @SIMBOLO ")

				oCMD.Parameters.AddWithValue("@SIMBOLO", Simbolo)

				oDR = Opcoes.ExecutaDataReader(oCMD, sSQL.ToString)

				If oDR.Read Then
					bRetorno = True
					CarregaDR(oDR, obj)
				End If

				oDR.Close()
				oDR = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			exRetorno = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try

		Opcoes.FinalizaConnection(False)

		If (exRetorno IsNot Nothing) Then
			Throw exRetorno
		Else
			Return bRetorno
		End If
	End Function
#End Region

#End Region

#Region "Consultas em Listas (ListView e ComboBox)"

	''' <summary>
	''' Fills oList with ListItem(text, COD_UM) pairs sorted by text and leaves out codes already
	''' present in oExceptionList. Both lists are typed Object and used late-bound, so each must
	''' expose an Items collection with Count, Clear and Add.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroUnidadeMetrica, oExceptionList As Object, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0)
		Dim sSQL As StringBuilder
		Dim exRetorno As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabUnidadesMetricasSingular"), eGenero.Feminino)

		Try
			Using oCMD As New SqlClient.SqlCommand
				sSQL = New StringBuilder

				sSQL.Append("SELECT	")

				' A MaxReg of zero or less adds no limit. MaxReg = 50 produces "SELECT TOP 50
				' COD_UM, ...".
				If MaxReg > 0 Then
					sSQL.AppendFormat("TOP {0} ", MaxReg.ToString)
				End If

				' The display text is "NOME (SIMBOLO)", for example "Metro (m)", or NOME alone
				' when SIMBOLO is NULL.
				sSQL.Append("COD_UM, NOME + ISNULL(' (' + simbolo + ')', '')  ")

				sSQL.Append("FROM	UNIDADES_METRICAS AS P ")

				' bWhere is passed by reference and set when MontaFiltros writes WHERE, so the
				' exclusion block below knows whether to open with WHERE or with AND.
				MontaFiltros(Filtro, sSQL, oCMD, bWhere)


				If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If Not bWhere Then
						sSQL.Append(" WHERE ")
						bWhere = True
					Else
						sSQL.Append(" AND ")
					End If

					sSQL.Append(" COD_UM NOT IN ( ")

					' Each excluded item gets its own numbered parameter. Three items produce
					' "COD_UM NOT IN ( @EXC0,@EXC1,@EXC2 )", with each value taken from
					' Item.Value. Every entry in oExceptionList.Items must be a ListItem, or the
					' For Each conversion fails.
					Dim sb As New Text.StringBuilder
					Dim nExc As Integer = 0
					For Each Item As ListItem In oExceptionList.Items
						If sb.Length > 0 Then sb.Append(",")
						sb.Append("@EXC" & nExc.ToString)
						oCMD.Parameters.AddWithValue("@EXC" & nExc.ToString, Item.Value)
						nExc += 1
					Next
					sSQL.Append(sb.ToString)
					sSQL.Append(" ) ")
				End If

				' Sorts by the second column of the select, the display text, not by COD_UM.
				sSQL.Append("ORDER BY 2 ")

				oDR = Opcoes.ExecutaDataReader(oCMD, sSQL.ToString)

				' The list is cleared only after the query has returned a reader, so a failing
				' query leaves the previous items in place.
				oList.Items.Clear()

				Do While oDR.Read
					' Column 1 becomes the item text and column 0 (COD_UM) becomes its value.
					oList.Items.Add(New ListItem(oDR(1), oDR(0)))
				Loop

				oDR.Close()
				oDR = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			exRetorno = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try

		Opcoes.FinalizaConnection(False)

		If (exRetorno IsNot Nothing) Then
			Throw exRetorno
		End If
	End Sub

	''' <summary>
	''' Same flow as CarregaListaAK1Excecao, but the item text is SIMBOLO alone and the list is
	''' sorted by symbol.
	''' </summary>
	Public Shared Sub CarregaListaAK2Excecao(oList As Object, Filtro As FiltroUnidadeMetrica, oExceptionList As Object, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0)
		Dim sSQL As StringBuilder
		Dim exRetorno As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabUnidadesMetricasSingular"), eGenero.Feminino)

		Try
			Using oCMD As New SqlClient.SqlCommand
				sSQL = New StringBuilder

				sSQL.Append("SELECT	")

				If MaxReg > 0 Then
					sSQL.AppendFormat("TOP {0} ", MaxReg.ToString)
				End If

				sSQL.Append("COD_UM, SIMBOLO ")

				sSQL.Append("FROM	UNIDADES_METRICAS AS P ")

				MontaFiltros(Filtro, sSQL, oCMD, bWhere)


				If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If Not bWhere Then
						sSQL.Append(" WHERE ")
						bWhere = True
					Else
						sSQL.Append(" AND ")
					End If

					sSQL.Append(" COD_UM NOT IN ( ")

					Dim sb As New Text.StringBuilder
					Dim nExc As Integer = 0
					For Each Item As ListItem In oExceptionList.Items
						If sb.Length > 0 Then sb.Append(",")
						sb.Append("@EXC" & nExc.ToString)
						oCMD.Parameters.AddWithValue("@EXC" & nExc.ToString, Item.Value)
						nExc += 1
					Next
					sSQL.Append(sb.ToString)
					sSQL.Append(" ) ")
				End If

				sSQL.Append("ORDER BY 2 ")

				oDR = Opcoes.ExecutaDataReader(oCMD, sSQL.ToString)

				oList.Items.Clear()

				Do While oDR.Read
					' Convert.ToString turns a NULL SIMBOLO into an empty string, so a row without
					' a symbol still yields an item.
					oList.Items.Add(New ListItem(Convert.ToString(oDR(1)), oDR(0)))
				Loop

				oDR.Close()
				oDR = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			exRetorno = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try

		Opcoes.FinalizaConnection(False)

		If (exRetorno IsNot Nothing) Then
			Throw exRetorno
		End If
	End Sub

#End Region

#Region "Basicas Automaticas"

#Region "Array de Objetos"

	''' <summary>
	''' Carrega uma coleção (array) de objetos BOUnidadeMetrica com base em um filtro.
	''' </summary>
	''' <param name="Filtro">Objeto filtro "pai" da classe de negócios UnidadeMetrica.</param>
	''' <param name="Opcoes">Ver exemplo, geralmente não utilizado. Define as opções de acesso ao banco</param>
	''' <param name="MaxReg">Opcional, utilizado para limitar a quantidade máxima de registros a ser retornada.</param>
	''' <returns>Um array (coleção) de objetos BOUnidadeMetrica</returns>
	''' <remarks>
	''' Utilizado principalmente para trabalhar com DataSource de Forms.
	''' </remarks>
	Public Shared Function CarregaArray(Filtro As FiltroUnidadeMetrica, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As BOUnidadeMetrica()
		' Builds one BOUnidadeMetrica per row through CarregaDR, in the order the server returns
		' them, since no ORDER BY is added. An empty result yields an empty array, not Nothing.
		Dim sSQL As StringBuilder
		Dim exRetorno As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim aRet As New ArrayList

		If (Opcoes Is Nothing) Then Opcoes = BOOpcoes.InicializaMAT
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabUnidadesMetricasSingular"), eGenero.Feminino)

		Try
			Using oCmd As New SqlClient.SqlCommand
				sSQL = New StringBuilder
				sSQL.Append(SqlSelect)

				If MaxReg > 0 Then
					' Replace acts on every occurrence, but SqlSelect contains "SELECT" only at
					' its start, and no filters have been appended yet. MaxReg = 10 gives "SELECT
					' TOP 10 ATIVO ...".
					sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				End If

				MontaFiltros(Filtro, sSQL, oCmd, bWhere)

				oDR = Opcoes.ExecutaDataReader(oCmd, sSQL.ToString)

				While oDR.Read
					Dim obj As New BOUnidadeMetrica
					CarregaDR(oDR, obj)
					aRet.Add(obj)
				End While

				oDR.Close()
				oDR = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			exRetorno = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try

		Opcoes.FinalizaConnection(False)

		If (exRetorno IsNot Nothing) Then
			Throw exRetorno
		Else
			' ToArray with the element type produces a BOUnidadeMetrica() instead of an Object().
			Return aRet.ToArray(GetType(BOUnidadeMetrica))
		End If
	End Function
#End Region

#Region "DataTable"

	''' <summary>
	''' Carrega uma coleção (DataTable) de objetos BOUnidadeMetrica com base em um filtro.
	''' </summary>
	''' <param name="Filtro">Objeto filtro "pai" da classe de negócios UnidadeMetrica.</param>
	''' <param name="Opcoes">Ver exemplo, geralmente não utilizado. Define as opções de acesso ao banco</param>
	''' <param name="MaxReg">Opcional, utilizado para limitar a quantidade máxima de registros a ser retornada.</param>
	''' <returns>Um DataTable</returns>
	''' <remarks>
	''' Utilizado principalmente para trabalhar com DataSource de Forms.
	''' </remarks>
	Public Shared Function CarregaDT(Filtro As FiltroUnidadeMetrica, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As DataTable
		' Runs the same query as CarregaArray, but ExecutaDataAdapter returns the whole result as
		' a DataTable. No reader is held, so the Catch block has nothing to close.
		Dim sSQL As StringBuilder
		Dim exRetorno As ApplicationException = Nothing
		Dim bWhere As Boolean = False
		Dim dtRetorno As New DataTable

		If (Opcoes Is Nothing) Then Opcoes = BOOpcoes.InicializaMAT
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabUnidadesMetricasSingular"), eGenero.Feminino)

		Try
			Using oCmd As New SqlClient.SqlCommand
				sSQL = New StringBuilder
				sSQL.Append(SqlSelect)

				If MaxReg > 0 Then
					sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				End If

				MontaFiltros(Filtro, sSQL, oCmd, bWhere)

				dtRetorno = Opcoes.ExecutaDataAdapter(oCmd, sSQL.ToString)
			End Using
		Catch ex As Exception
			exRetorno = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try

		Opcoes.FinalizaConnection(False)

		If (exRetorno IsNot Nothing) Then
			Throw exRetorno
		Else
			Return dtRetorno
		End If
	End Function
#End Region

	'Carrega os Filtros do comando SQL
	Protected Shared Sub MontaFiltros(Filtro As FiltroUnidadeMetrica, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

		' A Nothing filter adds no condition and leaves bWhere unchanged, so every row is
		' returned.
		If Filtro Is Nothing Then Exit Sub

		' Filters are checked in a fixed order. The first one present writes WHERE and later ones
		' write AND. Ativo = True and FatorI = 2 give " WHERE P.ATIVO = @Ativo AND P.FATOR >=
		' @FatorI ".
		If Filtro.Ativo.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If

			sb.Append("	P.ATIVO = @Ativo ")
			oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
		End If

		If Filtro.CodUnidadeMetrica.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If

			sb.Append("	P.COD_UM = @CodUM ")
			oCmd.Parameters.AddWithValue("@CodUM", Filtro.CodUnidadeMetrica.Value)
		End If

		If Filtro.CodUnidadeMetricaI.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If

			sb.Append("	P.COD_UM >= @CodUMI ")
			oCmd.Parameters.AddWithValue("@CodUMI", Filtro.CodUnidadeMetricaI.Value)
		End If

		If Filtro.CodUnidadeMetricaF.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If

			sb.Append("	P.COD_UM <= @CodUMF ")
			oCmd.Parameters.AddWithValue("@CodUMF", Filtro.CodUnidadeMetricaF.Value)
		End If

		If Filtro.Fator.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If

			sb.Append("	P.FATOR = @Fator ")
			oCmd.Parameters.AddWithValue("@Fator", Filtro.Fator.Value)
		End If

		If Filtro.FatorI.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If

			sb.Append("	P.FATOR >= @FatorI ")
			oCmd.Parameters.AddWithValue("@FatorI", Filtro.FatorI.Value)
		End If

		If Filtro.FatorF.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If

			sb.Append("	P.FATOR <= @FatorF ")
			oCmd.Parameters.AddWithValue("@FatorF", Filtro.FatorF.Value)
		End If

		' VB string comparison treats Nothing as equal to String.Empty, so both skip this filter.
		' LIKE uses the value exactly as given, so callers must include any wildcards themselves.
		If Filtro.Nome <> String.Empty Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If

			sb.Append("	P.NOME LIKE @Nome ")
			oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
		End If

		If Filtro.Simbolo <> String.Empty Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If

			sb.Append("	P.SIMBOLO LIKE @Simbolo ")
			oCmd.Parameters.AddWithValue("@Simbolo", Filtro.Simbolo)
		End If

		If Filtro.Tipo.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If

			sb.Append("	P.TIPO = @Tipo ")
			oCmd.Parameters.AddWithValue("@Tipo", Filtro.Tipo.Value)
		End If

		If Filtro.TipoI.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If

			sb.Append("	P.TIPO >= @TipoI ")
			oCmd.Parameters.AddWithValue("@TipoI", Filtro.TipoI.Value)
		End If

		If Filtro.TipoF.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If

			sb.Append("	P.TIPO <= @TipoF ")
			oCmd.Parameters.AddWithValue("@TipoF", Filtro.TipoF.Value)
		End If

		If Filtro.Timestamp.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If

			' The Timestamp value is written into the SQL text itself. Rows are kept when their
			' TSTAMP, cast to INT as in SqlSelect, is greater than that value.
			sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
		End If

	End Sub

	'Carrega a String SQL que é usada nas consultas
	Protected Shared Function SqlSelect() As String
		' The column names here must match the names CarregaDR reads. The alias P is what
		' MontaFiltros' "P." prefixes refer to. TSTAMP is cast to INT and aliased back to its own
		' name, so the loaded value is the same number Salva compares against.
		Dim sSQL As New StringBuilder

		sSQL.Append("SELECT ATIVO ")

		sSQL.Append(" ,COD_UM ")
		sSQL.Append("	,FATOR ")
		sSQL.Append("	,NOME ")
		sSQL.Append("	,SIMBOLO ")
		sSQL.Append("	,TIPO ")
		sSQL.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")

		sSQL.Append("FROM	UNIDADES_METRICAS P ")

		Return sSQL.ToString
	End Function

	'Carrega o objeto com resultados do DataReader
	Protected Shared Sub CarregaDR(oDR As SqlClient.SqlDataReader, ByRef obj As BOUnidadeMetrica)

		' Each column is tested for DBNull. Nullable fields receive Nothing, while Nome and
		' Simbolo receive String.Empty, which Salva writes back as NULL.
		If oDR("ATIVO") IsNot DBNull.Value Then
			obj._Ativo = oDR("ATIVO")
		Else
			obj._Ativo = Nothing
		End If


		If oDR("COD_UM") IsNot DBNull.Value Then
			' Columns are read by name, so their order in SqlSelect does not matter. All seven
			' must be present in the result, and the list queries, which select only two columns,
			' do not call this method.
			obj._CodUM = oDR("COD_UM")
		Else
			obj._CodUM = Nothing
		End If

		If oDR("FATOR") IsNot DBNull.Value Then
			obj._Fator = oDR("FATOR")
		Else
			obj._Fator = Nothing
		End If


		If oDR("NOME") IsNot DBNull.Value Then
			obj._Nome = oDR("NOME")
		Else
			obj._Nome = String.Empty
		End If


		If oDR("SIMBOLO") IsNot DBNull.Value Then
			obj._Simbolo = oDR("SIMBOLO")
		Else
			obj._Simbolo = String.Empty
		End If

		If oDR("TIPO") IsNot DBNull.Value Then
			obj._Tipo = oDR("TIPO")
		Else
			obj._Tipo = Nothing
		End If


		If oDR("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = oDR("TSTAMP")
		Else
			obj._Tstamp = Nothing
		End If


	End Sub
#Region "Salva()"

	''' <summary>
	''' Salva um registro da tabela UnidadeMetrica com base em um objeto BOUnidadeMetrica
	''' </summary>
	''' <param name="obj">O objeto BOUnidadeMetrica que contém (ou conterá) os dados</param>
	''' <param name="Opcoes">Usado em casos especiais, ver BOOpcoes e TransacaoExterna</param>
	''' <exception cref="DBException">Na ocorrência de erros, uma DBException será lançada com a Exceção interna
	''' e os dados da classe e do método que gerou o erro.
	''' </exception>
	Public Shared Sub Salva(ByRef obj As BOUnidadeMetrica, Optional Opcoes As BOOpcoes = Nothing)
		' A missing obj._CodUM means INSERT and a present one means UPDATE, guarded by TSTAMP. On
		' success, obj holds the generated code after an insert and the row's current TSTAMP in
		' both cases.
		Dim sSQL As StringBuilder
		Dim exRetorno As ApplicationException = Nothing
		Dim bInsert As Boolean


		If (Opcoes Is Nothing) Then Opcoes = BOOpcoes.InicializaMAT
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabUnidadesMetricasSingular"), eGenero.Feminino)

		' Read before IniciaTransacao. When it is True, this method never commits or rolls back
		' and leaves both to the owner of the outer transaction.
		Dim bTExterna As Boolean = Opcoes.bTExterna

		Try
			Opcoes.IniciaTransacao()

			Using oCMD As New SqlClient.SqlCommand
				sSQL = New StringBuilder


				With oCMD
					' COD_UM is not in the insert column list, because the server generates it and
					' it is read back after the insert.
					If (Not obj._CodUM.HasValue) Then
						bInsert = True

						sSQL.Append("INSERT INTO UNIDADES_METRICAS( ")
						sSQL.Append("	ATIVO ")

						sSQL.Append("	,FATOR ")
						sSQL.Append("	,NOME ")
						sSQL.Append("	,SIMBOLO ")
						sSQL.Append("	,TIPO ")

						sSQL.Append(") VALUES ( ")
						sSQL.Append("	@ATIVO ")

						sSQL.Append("	,@FATOR ")
						sSQL.Append("	,@NOME ")
						sSQL.Append("	,@SIMBOLO ")
						sSQL.Append("	,@TIPO ")

						sSQL.Append(") ")
					Else
						sSQL.Append("UPDATE UNIDADES_METRICAS SET ")

						sSQL.Append("	ATIVO = @ATIVO ")
						sSQL.Append("	,FATOR = @FATOR ")
						sSQL.Append("	,NOME = @NOME ")
						sSQL.Append("	,SIMBOLO = @SIMBOLO ")
						sSQL.Append("	,TIPO = @TIPO ")

						sSQL.Append("WHERE COD_UM = @COD_UM ")
						.Parameters.AddWithValue("@COD_UM", obj._CodUM.Value)

						' Optimistic concurrency: the update matches only while the row's
						' TSTAMP still equals the value loaded through SqlSelect, where it was
						' cast to INT. The column is cast the same way here, so an
						' edit made after another save or a removal touches no row.
						sSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)

					End If

					' A missing value gets a parameter with an explicit SqlDbType and
					' DBNull.Value, so the column is written as NULL.
					If obj._Ativo.HasValue Then
						.Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
					Else
						.Parameters.Add("@ATIVO", SqlDbType.Bit)
						.Parameters("@ATIVO").Value = DBNull.Value
					End If

					If obj._Fator.HasValue Then
						.Parameters.AddWithValue("@FATOR", obj._Fator.Value)
					Else
						.Parameters.Add("@FATOR", SqlDbType.Decimal)
						.Parameters("@FATOR").Value = DBNull.Value
					End If

					' An empty Nome or Simbolo is stored as NULL, the reverse of the mapping in
					' CarregaDR.
					If obj._Nome <> String.Empty Then
						.Parameters.AddWithValue("@NOME", obj._Nome)
					Else
						.Parameters.Add("@NOME", SqlDbType.VarChar)
						.Parameters("@NOME").Value = DBNull.Value
					End If

					If obj._Simbolo <> String.Empty Then
						.Parameters.AddWithValue("@SIMBOLO", obj._Simbolo)
					Else
						.Parameters.Add("@SIMBOLO", SqlDbType.VarChar)
						.Parameters("@SIMBOLO").Value = DBNull.Value
					End If

					If obj._Tipo.HasValue Then
						.Parameters.AddWithValue("@TIPO", obj._Tipo.Value)
					Else
						.Parameters.Add("@TIPO", SqlDbType.Int)
						.Parameters("@TIPO").Value = DBNull.Value
					End If


					' Zero affected rows means the key no longer exists or the TSTAMP check
					' failed. The exception is stored, a transaction of this method is rolled
					' back, and GoTo leaves the Try, which skips the commit. The Finally block
					' still runs before Finaliza throws.
					If Opcoes.ExecutaNonQuery(oCMD, sSQL.ToString) = 0 Then
						' The stored exception is what the check at the Finaliza label throws,
						' after Finally has cleared a failed insert's code and finalized the
						' connection.
						exRetorno = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
						If Not bTExterna Then Opcoes.RollbackTransacao(True)
						GoTo Finaliza
					End If
				End With

				' @@IDENTITY returns the last identity value generated on the connection. The new
				' code must be stored before the TSTAMP read below, which uses it.
				If bInsert Then
					oCMD.Parameters.Clear()
					oCMD.CommandText = "SELECT @@IDENTITY"
					obj._CodUM = CInt(oCMD.ExecuteScalar())
				End If

				' The stored TSTAMP is read back, cast as in SqlSelect, so a later save of the
				' same object sends the current value.
				oCMD.Parameters.Clear()
				oCMD.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM UNIDADES_METRICAS WHERE COD_UM = @COD_UM"
				oCMD.Parameters.AddWithValue("@COD_UM", obj._CodUM.Value)
				obj._Tstamp = oCMD.ExecuteScalar()
			End Using

			' The commit happens only after both the write and the TSTAMP read-back have
			' succeeded.
			If Not bTExterna Then Opcoes.CommitTransacao(True)


		Catch ex As Exception
			' The exception is converted and the transaction owned by this method is rolled back.
			' Throwing here still runs Finally, so a failed insert clears obj's code and the
			' connection is finalized.
			exRetorno = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmUnidadesMetricasColNome")
			If Not bTExterna Then Opcoes.RollbackTransacao(True)
			Throw exRetorno
		Finally
			' A failed insert leaves no row behind, so the object goes back to having no code.
			If bInsert AndAlso exRetorno IsNot Nothing Then obj._CodUM = Nothing : obj._Tstamp = Nothing
			Opcoes.FinalizaConnection(True)
		End Try
Finaliza:
		' Reached after normal completion, where exRetorno is Nothing, or through the GoTo from
		' the zero-rows check, where the stored exception is thrown.
		If (exRetorno IsNot Nothing) Then Throw exRetorno

	End Sub
#End Region

#Region "Remove()"
	'Apenas a chave primária
	Public Shared Sub Remove(ByRef obj As BOUnidadeMetrica, Optional Opcoes As BOOpcoes = Nothing)
		' Needs obj._CodUM to hold a value. Reading .Value on an empty code throws inside the Try
		' and surfaces as an Exclusao exception.
		Dim sSQL As StringBuilder
		Dim exRetorno As ApplicationException = Nothing

		If (Opcoes Is Nothing) Then Opcoes = BOOpcoes.InicializaMAT
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabUnidadesMetricasSingular"), eGenero.Feminino)

		Dim bTExterna As Boolean = Opcoes.bTExterna

		Try
			Opcoes.IniciaTransacao()

			' A BOUnidadeMetricaRemocao carrying the code is saved with the same Opcoes before the
			' DELETE runs. A failure in either step reaches the same Catch, which rolls back when
			' this method owns the transaction.
			Dim objBOUnidadeMetricaRemocao As New BOUnidadeMetricaRemocao
			objBOUnidadeMetricaRemocao.CodUm = obj._CodUM.Value
			objBOUnidadeMetricaRemocao.Salva(Opcoes)
			Using oCMD As New SqlClient.SqlCommand
				sSQL = New StringBuilder

				sSQL.Append("DELETE FROM UNIDADES_METRICAS ")
				sSQL.Append("WHERE COD_UM = @COD_UM ")
				oCMD.Parameters.AddWithValue("@COD_UM", obj._CodUM.Value)

				Opcoes.ExecutaNonQuery(oCMD, sSQL.ToString)
			End Using

			If Not bTExterna Then Opcoes.CommitTransacao(True)

		Catch ex As Exception
			exRetorno = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
			If Not bTExterna Then Opcoes.RollbackTransacao(True)
		Finally
			Opcoes.FinalizaConnection(True)
		End Try

		If (exRetorno IsNot Nothing) Then Throw exRetorno
	End Sub
#End Region

#End Region
End Class

#End Region
