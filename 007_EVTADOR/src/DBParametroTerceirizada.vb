Imports TeldeRex

''' <summary>
''' This class loads, lists, saves and removes PARAMETROS_TERCEIRIZADAS rows. Each method works with
''' an optional caller transaction, and uses its connection when one is given.
''' </summary>
Public Class DBParametroTerceirizada
#Region "Carrega"

	''' <summary>
	''' Carrega o objeto BOParametroTerceirizada a partir do banco de dados através do CodPT recebido
	''' </summary>
	''' <param name="obj">Objeto BOParametroTerceirizada</param>
	''' <param name="CodPT">Código do ParametroTerceirizada (COD_PT) da ParametroTerceirizada a ser carregada</param>
	''' <returns>True - Conseguiu carregar a ParametroTerceirizada; False - Não encontrou a ParametroTerceirizada procurada</returns>
	''' <remarks></remarks>
	Public Shared Function Carrega(ByRef obj As BOParametroTerceirizada, ByVal CodPT As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sbSQL As Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bFound As Boolean = False

		' Without a transaction a connection is taken from DBControl for obj.CurrentDB. Otherwise
		' the transaction's own connection is used and is not released here.
		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch exSQL As Exception
				' A connection failure is thrown at once, because there is nothing yet to release.
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_TERCEIRIZADASSingular")), exSQL)
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			sbSQL = New Text.StringBuilder
			sbSQL.Append(SqlSelect)
			sbSQL.Append("WHERE  COD_PT = @COD_PT ")
			'Prepara command object
			Using oCmd As New SqlClient.SqlCommand(sbSQL.ToString, oConn)
				oCmd.Parameters.AddWithValue("@COD_PT", CodPT)
				If Trans IsNot Nothing Then
					oCmd.Transaction = Trans
				End If
				oDR = oCmd.ExecuteReader
				'Dá carga no objeto.
				If oDR.Read Then
					bFound = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
			End Using
		Catch exSQL As Exception
			'Fechando o DataReader
			DBControl.FechaDataReader(oDR)
			' Erro durante a carga do ParametroTerceirizada
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPARAMETROS_TERCEIRIZADASSingular")), exSQL)
		End Try

		' Only a connection obtained by this method is released. A caller's transaction keeps its
		' connection open.
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If ex IsNot Nothing Then
			Throw ex
		End If

		Return bFound
	End Function

	''' <summary>
	''' Carrega o objeto BOParametroTerceirizada a partir do banco de dados através da chave primária (AK)
	''' </summary>
	''' <param name="obj">Objeto BOParametroTerceirizada</param>
	''' <returns>True - Conseguiu carregar a ParametroTerceirizada; False - Não encontrou a ParametroTerceirizada procurada</returns>
	''' <remarks></remarks>
	Public Shared Function CarregaAK1(ByRef obj As BOParametroTerceirizada, ByVal TipoParametro As Integer, ByVal CodTerceirizada As Integer?, Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sbSQL As Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bFound As Boolean = False

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch exSQL As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_TERCEIRIZADASSingular")), exSQL)
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlClient.SqlCommand
				sbSQL = New Text.StringBuilder
				sbSQL.Append(SqlSelect)
				' A missing contractor needs IS NULL, because "= @param" with a NULL value never
				' matches a row.
				sbSQL.Append("WHERE  COD_TERCEIRIZADA ")
				' The lookup key is the contractor plus the parameter type. Only the first
				' matching row is loaded.
				If CodTerceirizada.HasValue Then
					sbSQL.Append(" = @COD_TERCEIRIZADA ")
					oCmd.Parameters.AddWithValue("@COD_TERCEIRIZADA", CodTerceirizada)
				Else
					sbSQL.Append(" IS NULL ")
				End If
				sbSQL.Append("AND  TIPO_PARAMETRO = @TIPO_PARAMETRO ")
				oCmd.Parameters.AddWithValue("@TIPO_PARAMETRO", TipoParametro)
				'Prepara command object
				oCmd.CommandText = sbSQL.ToString
				oCmd.Connection = oConn
				If Trans IsNot Nothing Then
					oCmd.Transaction = Trans
				End If
				oDR = oCmd.ExecuteReader
				'Dá carga no objeto.
				If oDR.Read Then
					bFound = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
				oDR = Nothing
			End Using
		Catch exSQL As Exception
			'Fechando o DataReader
			DBControl.FechaDataReader(oDR)
			' Erro durante a carga do ParametroTerceirizada
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPARAMETROS_TERCEIRIZADASSingular")), exSQL)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If ex IsNot Nothing Then
			Throw ex
		End If

		Return bFound
	End Function

#End Region ' Carrega

#Region "Array"

	''' <summary>
	''' Carrega um array de objetos BOParametroTerceirizada[] a partir do banco de dados
	''' </summary>
	''' <param name="Filtro">Filtro a ser utilizado para a pesquisa</param>
	''' <returns>Array de objetos BOParametroTerceirizada[]</returns>
	''' <remarks></remarks>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroParametroTerceirizada, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOParametroTerceirizada()
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sbSQL As Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		' Rows are collected untyped and converted to a typed array at the end. No match gives an
		' empty array, not Nothing.
		Dim ArrayList As New ArrayList
		Dim obj As BOParametroTerceirizada

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(UseDB)
			Catch exSQL As Exception
				' Erro durante a conexão com o banco de dados.
				Throw New ApplicationException("Parâmetros Terceirizada: Erro durante a conexão com o banco de dados. ", exSQL)
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlClient.SqlCommand
				sbSQL = New Text.StringBuilder
				sbSQL.Append(SqlSelect)
				If nMaxReg > 0 Then
					' This assumes SqlSelect contains the word SELECT exactly once. Replace
					' changes every occurrence. Zero or a negative nMaxReg means no limit.
					sbSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If
				' MontaFiltros appends its clauses after the FROM and adds their parameters to
				' this same command.
				MontaFiltros(Filtro, sbSQL, oCmd, bWhere)
				'Prepara command object
				oCmd.CommandText = sbSQL.ToString
				oCmd.Connection = oConn
				If Trans IsNot Nothing Then
					oCmd.Transaction = Trans
				End If

				'Recupera os dados do banco de dados
				oDR = oCmd.ExecuteReader
				Do While oDR.Read
					obj = New BOParametroTerceirizada
					CarregaDR(oDR, obj)
					ArrayList.Add(obj)
				Loop
				oDR.Close()
				oDR = Nothing
			End Using
		Catch exSQL As Exception
			DBControl.FechaDataReader(oDR)
			' Erro durante a carga do array de parâmetros da equipe.
			ex = New ApplicationException("Erro durante a carga do array de parâmetros da equipe. ", exSQL)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If ex IsNot Nothing Then
			Throw ex
		End If

		Return DirectCast(ArrayList.ToArray(GetType(BOParametroTerceirizada)), BOParametroTerceirizada())
	End Function

	''' <summary>
	''' Carrega um array com os códigos das terceirizadas que possuem parâmetros no banco de dados
	''' </summary>
	''' <param name="Filtro">Filtro a ser utilizado para a pesquisa</param>
	''' <returns>Array de códigos de terceirizadas</returns>
	''' <remarks></remarks>
	Public Shared Function CarregaArrayTerceirizadas(ByVal Filtro As FiltroParametroTerceirizada, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Integer?()
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sbSQL As Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim ArrayList As New ArrayList
		Dim oArrayList As List(Of Integer?)

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(UseDB)
			Catch exSQL As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_TERCEIRIZADASSingular")), exSQL)
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlClient.SqlCommand
				sbSQL = New Text.StringBuilder
				sbSQL.Append("SELECT	DISTINCT ")
				' nMaxReg limits how many contractor codes come back.
				If nMaxReg > 0 Then
					sbSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				sbSQL.Append(" COD_TERCEIRIZADA ")
				' The alias P is required because every condition added by MontaFiltros is written
				' as P.column.
				sbSQL.Append("FROM	PARAMETROS_TERCEIRIZADAS AS P ")
				MontaFiltros(Filtro, sbSQL, oCmd, bWhere)
				' oExceptionList is late-bound. It must expose Items holding SyleNia.ListItem
				' entries whose Value is the COD_PT to exclude.
				If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If Not bWhere Then
						sbSQL.Append(" WHERE ")
						bWhere = True
					Else
						sbSQL.Append(" AND ")
					End If
					' Each excluded COD_PT gets its own numbered parameter. With three items the
					' text becomes "COD_PT NOT IN ( @CodPTExcecao0,@CodPTExcecao1,@CodPTExcecao2
					' )". An empty or absent list adds no clause.
					sbSQL.Append(" COD_PT NOT IN ( ")
					Dim sbExceptions As New Text.StringBuilder
					Dim nException As Integer = 0
					For Each li As SyleNia.ListItem In oExceptionList.Items
						If sbExceptions.Length > 0 Then
							sbExceptions.Append(",")
						End If
						sbExceptions.Append("@CodPTExcecao" & nException.ToString)
						oCmd.Parameters.AddWithValue("@CodPTExcecao" & nException.ToString, li.Value)
						nException += 1
					Next
					sbSQL.Append(sbExceptions.ToString)
					sbSQL.Append(" ) ")
				End If
				' This sorts by COD_TERCEIRIZADA. In SQL Server ascending order, NULL comes first.
				sbSQL.Append("ORDER BY 1 ")

				'Prepara command object
				oCmd.CommandText = sbSQL.ToString
				oCmd.Connection = oConn
				If Trans IsNot Nothing Then
					oCmd.Transaction = Trans
				End If

				'Recupera os dados do banco de dados
				oDR = oCmd.ExecuteReader
				Do While oDR.Read
					ArrayList.Add(oDR.Item(0))
				Loop
				oDR.Close()
				oDR = Nothing
			End Using
		Catch exSQL As Exception
			'Fechando o DataReader
			DBControl.FechaDataReader(oDR)
			'Erro durante a carga da lista de terceirizadas
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabPARAMETROS_TERCEIRIZADASPlural")), exSQL)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If ex IsNot Nothing Then
			Throw ex
		End If

		oArrayList = New Generic.List(Of Integer?)
		For Each obj As Object In ArrayList
			' A NULL contractor arrives as DBNull, whose ToString is "". It becomes Nothing in the
			' result instead of failing the conversion.
			If obj.ToString <> "" Then
				oArrayList.Add(CType(obj, Integer?))
			Else
				oArrayList.Add(Nothing)
			End If
		Next
		Return oArrayList.ToArray()
	End Function

#End Region 'Array

#Region "MontaFiltros"

	''' <summary>
	''' Recebe um objeto Filtro e a partir dele preenche o StringBuilder e o SQLCommand passados por referência
	''' </summary>
	''' <param name="Filtro">Objeto que contém os dados para filtrar.</param>
	''' <param name="sb">StringBuilder que receberá a cláusula WHERE.</param>
	''' <param name="oCmd">SqlCommand que receberá os parâmetros do filtro.</param>
	''' <param name="bWhere">Boolean que informa se a cláusula WHERE já foi adicionada ao StringBuilder.</param>
	''' <remarks></remarks>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroParametroTerceirizada, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

		' With no filter no WHERE is written and every row qualifies.
		If Filtro Is Nothing Then Return

		If Filtro.CodPT IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_PT = @CodPT ")
			oCmd.Parameters.AddWithValue("@CodPT", Filtro.CodPT.Value)
		End If	' If Filtro.CodPT IsNot Nothing Then

		' An empty or Nothing text skips this filter. For the LIKE filters the value is passed as
		' given, so any wildcard must come from the caller.
		If Filtro.Descricao <> String.Empty Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.DESCRICAO LIKE @Descricao ")
			oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
		End If	' If Filtro.Descricao <> String.Empty Then

		If Filtro.CodTerceirizada IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_TERCEIRIZADA = @CodTerceirizada ")
			oCmd.Parameters.AddWithValue("@CodTerceirizada", Filtro.CodTerceirizada.Value)
		End If	' If Filtro.CodTerceirizada IsNot Nothing Then

		' This is a tri-state switch. Nothing adds no condition, True gives IS NULL, and False
		' gives IS NOT NULL.
		If Filtro.CodTerceirizadaNulo IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("P.COD_TERCEIRIZADA IS ")
			If Not Filtro.CodTerceirizadaNulo Then
				sb.Append("	NOT")
			End If
			sb.Append("	NULL ")
		End If	' If Filtro.CodTerceirizadaNulo IsNot Nothing Then

		If Filtro.Nome <> String.Empty Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.NOME LIKE @Nome ")
			oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
		End If	' If Filtro.Nome <> String.Empty Then

		If Filtro.TipoParametro IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.TIPO_PARAMETRO = @TipoParametro ")
			oCmd.Parameters.AddWithValue("@TipoParametro", Filtro.TipoParametro.Value)
		End If	' If Filtro.TipoParametro IsNot Nothing Then

		If Filtro.TipoParametroI IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.TIPO_PARAMETRO >= @TipoParametroI ")
			oCmd.Parameters.AddWithValue("@TipoParametroI", Filtro.TipoParametroI.Value)
		End If	' If Filtro.TipoParametroI IsNot Nothing Then

		If Filtro.TipoParametroF IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.TIPO_PARAMETRO <= @TipoParametroF ")
			oCmd.Parameters.AddWithValue("@TipoParametroF", Filtro.TipoParametroF.Value)
		End If	' If Filtro.TipoParametroF IsNot Nothing Then

		If Filtro.TipoValor IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.TIPO_VALOR = @TipoValor ")
			oCmd.Parameters.AddWithValue("@TipoValor", Filtro.TipoValor.Value)
		End If	' If Filtro.TipoValor IsNot Nothing Then

		If Filtro.TipoValorI IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.TIPO_VALOR >= @TipoValorI ")
			oCmd.Parameters.AddWithValue("@TipoValorI", Filtro.TipoValorI.Value)
		End If	' If Filtro.TipoValorI IsNot Nothing Then

		If Filtro.TipoValorF IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.TIPO_VALOR <= @TipoValorF ")
			oCmd.Parameters.AddWithValue("@TipoValorF", Filtro.TipoValorF.Value)
		End If	' If Filtro.TipoValorF IsNot Nothing Then

		If Filtro.Unico IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.UNICO = @Unico ")
			oCmd.Parameters.AddWithValue("@Unico", Filtro.Unico.Value)
		End If	' If Filtro.Unico IsNot Nothing Then

		If Filtro.ValorBit IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.VALOR_BIT = @ValorBit ")
			oCmd.Parameters.AddWithValue("@ValorBit", Filtro.ValorBit.Value)
		End If	' If Filtro.ValorBit IsNot Nothing Then

		If Filtro.ValorDate IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.VALOR_DATE = @ValorDate ")
			oCmd.Parameters.AddWithValue("@ValorDate", Filtro.ValorDate.Value)
		End If	' If Filtro.ValorDate IsNot Nothing Then

		If Filtro.ValorDateI IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.VALOR_DATE >= @ValorDateI ")
			oCmd.Parameters.AddWithValue("@ValorDateI", Filtro.ValorDateI.Value)
		End If	' If Filtro.ValorDateI IsNot Nothing Then

		If Filtro.ValorDateF IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.VALOR_DATE <= @ValorDateF ")
			oCmd.Parameters.AddWithValue("@ValorDateF", Filtro.ValorDateF.Value)
		End If	' If Filtro.ValorDateF IsNot Nothing Then

		If Filtro.ValorInt IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.VALOR_INT = @ValorInt ")
			oCmd.Parameters.AddWithValue("@ValorInt", Filtro.ValorInt.Value)
		End If	' If Filtro.ValorInt IsNot Nothing Then

		If Filtro.ValorIntI IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.VALOR_INT >= @ValorIntI ")
			oCmd.Parameters.AddWithValue("@ValorIntI", Filtro.ValorIntI.Value)
		End If	' If Filtro.ValorIntI IsNot Nothing Then

		If Filtro.ValorIntF IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.VALOR_INT <= @ValorIntF ")
			oCmd.Parameters.AddWithValue("@ValorIntF", Filtro.ValorIntF.Value)
		End If	' If Filtro.ValorIntF IsNot Nothing Then

		If Filtro.ValorString <> String.Empty Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.VALOR_STRING LIKE @ValorString ")
			oCmd.Parameters.AddWithValue("@ValorString", Filtro.ValorString)
		End If	' If Filtro.ValorString <> String.Empty Then

	End Sub ' MontaFiltros

#End Region ' MontaFiltros

#Region "SQLs"

	Protected Shared Function SqlSelect() As String
		Dim sb As New Text.StringBuilder
		sb.Append("SELECT	P.COD_PT ")
		sb.Append("	,P.DESCRICAO ")
		sb.Append("	,P.COD_TERCEIRIZADA ")
		sb.Append("	,P.EDITAVEL ")
		sb.Append("	,P.NOME ")
		sb.Append("	,P.TIPO_PARAMETRO ")
		sb.Append("	,P.TIPO_VALOR ")
		sb.Append("	,P.UNICO ")
		sb.Append("	,P.VALOR_BIT ")
		sb.Append("	,P.VALOR_DATE ")
		sb.Append("	,P.VALOR_INT ")
		sb.Append("	,P.VALOR_STRING ")
		' The row version is exposed as an INT so it fits the Integer field _Tstamp. Salva
		' compares it against [TSTAMP] cast to INT the same way.
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append(" FROM	PARAMETROS_TERCEIRIZADAS P ")
		Return sb.ToString
	End Function

	''' <summary>
	''' The column names read here must match those produced by SqlSelect. DirectCast needs the
	''' exact database types: int, bit and datetime.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOParametroTerceirizada)
		If oDR.Item("COD_PT") IsNot DBNull.Value Then
			obj._CodPT = DirectCast(oDR.Item("COD_PT"), Integer)
		Else
			obj._CodPT = Nothing
		End If
		If oDR.Item("DESCRICAO") IsNot DBNull.Value Then
			obj._Descricao = CStr(oDR.Item("DESCRICAO"))
		Else
			' A NULL text column is loaded as String.Empty. Salva writes String.Empty back as
			' NULL, so the two are indistinguishable after a round trip.
			obj._Descricao = String.Empty
		End If
		If oDR.Item("COD_TERCEIRIZADA") IsNot DBNull.Value Then
			obj._CodTerceirizada = DirectCast(oDR.Item("COD_TERCEIRIZADA"), Integer)
		Else
			obj._CodTerceirizada = Nothing
		End If
		If oDR.Item("EDITAVEL") IsNot DBNull.Value Then
			obj._Editavel = DirectCast(oDR.Item("EDITAVEL"), Boolean)
		Else
			obj._Editavel = Nothing
		End If
		If oDR.Item("NOME") IsNot DBNull.Value Then
			obj._Nome = CStr(oDR.Item("NOME"))
		Else
			obj._Nome = String.Empty
		End If
		If oDR.Item("TIPO_PARAMETRO") IsNot DBNull.Value Then
			obj._TipoParametro = DirectCast(oDR.Item("TIPO_PARAMETRO"), Integer)
		Else
			obj._TipoParametro = Nothing
		End If
		If oDR.Item("TIPO_VALOR") IsNot DBNull.Value Then
			obj._TipoValor = DirectCast(oDR.Item("TIPO_VALOR"), Integer)
		Else
			obj._TipoValor = Nothing
		End If
		If oDR.Item("UNICO") IsNot DBNull.Value Then
			obj._Unico = DirectCast(oDR.Item("UNICO"), Boolean)
		Else
			obj._Unico = Nothing
		End If
		If oDR.Item("VALOR_BIT") IsNot DBNull.Value Then
			obj._ValorBit = DirectCast(oDR.Item("VALOR_BIT"), Boolean)
		Else
			obj._ValorBit = Nothing
		End If
		If oDR.Item("VALOR_DATE") IsNot DBNull.Value Then
			obj._ValorDate = DirectCast(oDR.Item("VALOR_DATE"), Date)
		Else
			obj._ValorDate = Nothing
		End If
		If oDR.Item("VALOR_INT") IsNot DBNull.Value Then
			obj._ValorInt = DirectCast(oDR.Item("VALOR_INT"), Integer)
		Else
			obj._ValorInt = Nothing
		End If
		If oDR.Item("VALOR_STRING") IsNot DBNull.Value Then
			obj._ValorString = CStr(oDR.Item("VALOR_STRING"))
		Else
			obj._ValorString = String.Empty
		End If
		If oDR.Item("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = DirectCast(oDR.Item("TSTAMP"), Integer)
		Else
			obj._Tstamp = Nothing
		End If
	End Sub

#End Region 'SQLs

#Region "Salva"

	''' <summary>
	''' Salva o objeto BOParametroTerceirizada no banco de dados.
	''' </summary>
	''' <param name="obj">Objeto BOParametroTerceirizada</param>
	''' <remarks></remarks>
	Public Shared Sub Salva(ByRef obj As BOParametroTerceirizada, Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sbSQL As Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim bIsInsert As Boolean
		Dim bExternalTrans As Boolean

		' bExternalTrans is True when the caller passed a transaction. The caller then owns the commit,
		' rollback and connection. When it is False, this method opens, commits and releases them
		' itself.
		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch exSQL As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_TERCEIRIZADASSingular")), exSQL)
			End Try
		Else
			' The caller's transaction is used as given. This method never commits or rolls it
			' back.
			bExternalTrans = True
			oConn = Trans.Connection
		End If
		'2601 - Violação de índice
		'2627 - Violação de chave única
		Try
			If Not bExternalTrans Then
				' Inserts and updates run inside a transaction owned by this call, unless the
				' caller supplied one.
				Trans = oConn.BeginTransaction
			End If
			Using oCmd As New SqlClient.SqlCommand
				oCmd.Connection = oConn
				oCmd.Transaction = Trans

				sbSQL = New Text.StringBuilder
				With oCmd
					' A record with no COD_PT is inserted. Otherwise it is updated by key and row
					' version.
					If obj._CodPT Is Nothing Then
						bIsInsert = True
						sbSQL.Append("INSERT INTO PARAMETROS_TERCEIRIZADAS( ")
						sbSQL.Append("	DESCRICAO ")
						sbSQL.Append("	,COD_TERCEIRIZADA ")
						sbSQL.Append("	,EDITAVEL ")
						sbSQL.Append("	,NOME ")
						sbSQL.Append("	,TIPO_PARAMETRO ")
						sbSQL.Append("	,TIPO_VALOR ")
						sbSQL.Append("	,UNICO ")
						sbSQL.Append("	,VALOR_BIT ")
						sbSQL.Append("	,VALOR_DATE ")
						sbSQL.Append("	,VALOR_INT ")
						sbSQL.Append("	,VALOR_STRING ")
						sbSQL.Append(") VALUES ( ")
						sbSQL.Append("	@DESCRICAO ")
						sbSQL.Append("	,@COD_TERCEIRIZADA ")
						sbSQL.Append("	,@EDITAVEL ")
						sbSQL.Append("	,@NOME ")
						sbSQL.Append("	,@TIPO_PARAMETRO ")
						sbSQL.Append("	,@TIPO_VALOR ")
						sbSQL.Append("	,@UNICO ")
						sbSQL.Append("	,@VALOR_BIT ")
						sbSQL.Append("	,@VALOR_DATE ")
						sbSQL.Append("	,@VALOR_INT ")
						sbSQL.Append("	,@VALOR_STRING ")
						sbSQL.Append(") ")

					Else ' Em caso de update
						sbSQL.Append("UPDATE PARAMETROS_TERCEIRIZADAS SET ")
						sbSQL.Append("	DESCRICAO = @DESCRICAO ")
						sbSQL.Append("	,COD_TERCEIRIZADA = @COD_TERCEIRIZADA ")
						sbSQL.Append("	,EDITAVEL = @EDITAVEL ")
						sbSQL.Append("	,NOME = @NOME ")
						sbSQL.Append("	,TIPO_PARAMETRO = @TIPO_PARAMETRO ")
						sbSQL.Append("	,TIPO_VALOR = @TIPO_VALOR ")
						sbSQL.Append("	,UNICO = @UNICO ")
						sbSQL.Append("	,VALOR_BIT = @VALOR_BIT ")
						sbSQL.Append("	,VALOR_DATE = @VALOR_DATE ")
						sbSQL.Append("	,VALOR_INT = @VALOR_INT ")
						sbSQL.Append("	,VALOR_STRING = @VALOR_STRING ")
						sbSQL.Append("WHERE	COD_PT = @COD_PT ")
						.Parameters.AddWithValue("@COD_PT", obj._CodPT.Value)
						' The row version is read as CAST(TSTAMP AS INT) in SqlSelect and the
						' column is cast the same way here, so this update only matches if nobody
						' changed the row since it was loaded. Both casts must change together.
						sbSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If
					' An empty string is saved as NULL, not as an empty value.
					If obj._Descricao <> String.Empty Then
						.Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
					Else
						' NULL parameters are given an explicit type, because AddWithValue cannot
						' infer one from DBNull.
						.Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
						.Parameters("@DESCRICAO").Value = DBNull.Value
					End If
					If obj._CodTerceirizada IsNot Nothing Then
						.Parameters.AddWithValue("@COD_TERCEIRIZADA", obj._CodTerceirizada)
					Else
						.Parameters.Add("@COD_TERCEIRIZADA", SqlDbType.Int)
						.Parameters("@COD_TERCEIRIZADA").Value = DBNull.Value
					End If
					If obj._Editavel IsNot Nothing Then
						.Parameters.AddWithValue("@EDITAVEL", obj._Editavel.Value)
					Else
						.Parameters.Add("@EDITAVEL", SqlDbType.Bit)
						.Parameters("@EDITAVEL").Value = DBNull.Value
					End If
					If obj._Nome <> String.Empty Then
						.Parameters.AddWithValue("@NOME", obj._Nome)
					Else
						.Parameters.Add("@NOME", SqlDbType.VarChar)
						.Parameters("@NOME").Value = DBNull.Value
					End If
					If obj._TipoParametro IsNot Nothing Then
						.Parameters.AddWithValue("@TIPO_PARAMETRO", obj._TipoParametro.Value)
					Else
						.Parameters.Add("@TIPO_PARAMETRO", SqlDbType.Int)
						.Parameters("@TIPO_PARAMETRO").Value = DBNull.Value
					End If
					If obj._TipoValor IsNot Nothing Then
						.Parameters.AddWithValue("@TIPO_VALOR", obj._TipoValor.Value)
					Else
						.Parameters.Add("@TIPO_VALOR", SqlDbType.Int)
						.Parameters("@TIPO_VALOR").Value = DBNull.Value
					End If
					If obj._Unico IsNot Nothing Then
						.Parameters.AddWithValue("@UNICO", obj._Unico.Value)
					Else
						.Parameters.Add("@UNICO", SqlDbType.Bit)
						.Parameters("@UNICO").Value = DBNull.Value
					End If
					If obj._ValorBit IsNot Nothing Then
						.Parameters.AddWithValue("@VALOR_BIT", obj._ValorBit.Value)
					Else
						.Parameters.Add("@VALOR_BIT", SqlDbType.Bit)
						.Parameters("@VALOR_BIT").Value = DBNull.Value
					End If
					If obj._ValorDate IsNot Nothing Then
						.Parameters.AddWithValue("@VALOR_DATE", obj._ValorDate.Value)
					Else
						.Parameters.Add("@VALOR_DATE", SqlDbType.DateTime)
						.Parameters("@VALOR_DATE").Value = DBNull.Value
					End If
					If obj._ValorInt IsNot Nothing Then
						.Parameters.AddWithValue("@VALOR_INT", obj._ValorInt.Value)
					Else
						.Parameters.Add("@VALOR_INT", SqlDbType.Int)
						.Parameters("@VALOR_INT").Value = DBNull.Value
					End If
					If obj._ValorString <> String.Empty Then
						.Parameters.AddWithValue("@VALOR_STRING", obj._ValorString)
					Else
						.Parameters.Add("@VALOR_STRING", SqlDbType.VarChar)
						.Parameters("@VALOR_STRING").Value = DBNull.Value
					End If

					.CommandText = sbSQL.ToString
					' Executa o comando de insert ou update
					'Se o update retornou zero, então não atualizou nada, logo, o registro foi alterado
					If .ExecuteNonQuery = 0 Then
						' Registro desatualizado.
						ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabPARAMETROS_TERCEIRIZADASSingular")))
						' With a caller's transaction nothing is rolled back here. The caller
						' decides what to do with the rest of its work.
						If Not bExternalTrans Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
				End With
				' Pega o cod_pt gerado, se for insert
				If bIsInsert Then
					oCmd.Parameters.Clear()
					' This runs on the same connection and transaction right after the insert, so
					' it returns the identity just generated. The parameters are cleared because
					' the command object is reused.
					oCmd.CommandText = "SELECT @@IDENTITY"
					obj._CodPT = CInt(oCmd.ExecuteScalar)
				End If
				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value.
				oCmd.Parameters.Clear()
				oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM PARAMETROS_TERCEIRIZADAS WHERE COD_PT = @COD_PT"
				oCmd.Parameters.AddWithValue("@COD_PT", obj._CodPT.Value)
				obj._Tstamp = CInt(oCmd.ExecuteScalar())
			End Using

			If Not bExternalTrans Then
				' The commit comes after the identity read, so the new COD_PT and the insert
				' succeed or fail together.
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch exSQL As SqlClient.SqlException
			' Errors 2601 and 2627 are duplicate-key violations. The message says the contractor
			' and parameter type pair must not repeat.
			If exSQL.Number = SQL_CHAVE_DUPLICADA Or exSQL.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				' Registro já cadastrado.
				ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabPARAMETROS_TERCEIRIZADASSingular"), String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmParametrosTerceirizadasColTERCEIRIZADA"), ML.Valor("frmParametrosTerceirizadasColTIPO_PARAMETRO"))), exSQL)
			Else
				' Erro durante a gravação do registro
				ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPARAMETROS_TERCEIRIZADASSingular")), exSQL)
			End If
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw ex
		Catch exSQL As Exception
			' Erro durante a gravação do(a) ParametroTerceirizada
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPARAMETROS_TERCEIRIZADASSingular")), exSQL)
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw ex
		Finally
			If bIsInsert AndAlso ex IsNot Nothing Then obj._CodPT = Nothing
			' This runs on every exit, including the rethrows above. Only a connection this method
			' opened is released.
			If Not bExternalTrans Then
				DBControl.ReleaseDBConnection(oConn)
			End If
		End Try

		If ex IsNot Nothing Then
			Throw ex
		End If
	End Sub

#End Region ' Salva

#Region "Remove"

	''' <summary>
	''' Remove o objeto BOParametroTerceirizada do banco de dados.
	''' </summary>
	''' <param name="obj">Objeto BOParametroTerceirizada</param>
	''' <remarks></remarks>
	Public Shared Sub Remove(ByRef obj As BOParametroTerceirizada, Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sbSQL As Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim bExternalTrans As Boolean

		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch exSQL As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_TERCEIRIZADASSingular")), exSQL)
			End Try
		Else
			bExternalTrans = True
			oConn = Trans.Connection
		End If

		Try
			If Not bExternalTrans Then
				Trans = oConn.BeginTransaction
			End If
			Using oCmd As New SqlClient.SqlCommand
				oCmd.Connection = oConn
				oCmd.Transaction = Trans
				With oCmd
					sbSQL = New Text.StringBuilder
					sbSQL.Append("DELETE FROM PARAMETROS_TERCEIRIZADAS ")
					sbSQL.Append("WHERE	COD_PT = @COD_PT ")
					' The record must have been saved already. A Nothing COD_PT makes .Value
					' throw, which is reported as a removal error.
					.Parameters.AddWithValue("@COD_PT", obj._CodPT.Value)
					' Executa o comando de delete
					.CommandText = sbSQL.ToString
					' The number of rows deleted is not checked. Removing a row that is already
					' gone raises no error.
					.ExecuteNonQuery()
				End With
			End Using

			If Not bExternalTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch exSQL As SqlClient.SqlException
			' Error 547 means other rows still reference this record. It is reported as a
			' dependency error.
			If exSQL.Number = SQL_POSSUI_DEPENDENCIAS Then
				' Violação de integridade referencial.
				ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabPARAMETROS_TERCEIRIZADASSingular")), exSQL)
			Else
				' Erro durante a remoção do registro.
				ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPARAMETROS_TERCEIRIZADASSingular")), exSQL)
			End If
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch exSQL As Exception
			' Erro durante a remoção do registro.
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPARAMETROS_TERCEIRIZADASSingular")), exSQL)
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try
		If Not bExternalTrans Then
			DBControl.ReleaseDBConnection(oConn)
		End If
		If ex IsNot Nothing Then
			Throw ex
		End If
	End Sub

#End Region ' Remove

End Class
