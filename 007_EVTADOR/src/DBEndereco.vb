' Reads, writes and deletes rows of the ENDERECOS table through ADO.NET and maps each row onto a
' BOEndereco. Every public method follows one pattern: if a transaction is passed, use it and its
' connection; otherwise get a connection from DBControl. It then runs parameterised SQL, releases
' only a connection it opened itself, and reports failures as an ApplicationException that wraps
' the original. The queries share MontaFiltros, which turns a FiltroEndereco into WHERE conditions
' and parameters. Carrega, CarregaArray and CarregaCache share SqlSelect and CarregaDR, so their
' column list and row mapping stay in step. The write methods only commit or roll back a
' transaction they began themselves.
Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex
Public Class DBEndereco

	Friend BOEndereco As Object

	''' <summary>
	''' Loads the row whose COD_END equals CodEnd into obj and returns True. If no row matches, obj
	''' is left as it was and the result is False. The connection is chosen from obj.CurrentDB, so
	''' obj must already exist before the call.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOEndereco, _
								   ByVal CodEnd As Integer, _
								   Optional ByVal Trans As Object = Nothing) As Boolean

		Dim oConn As SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim eOBJ As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bRet As Boolean = False

		' A caller's transaction carries the connection to use, so the read sees that
		' transaction's uncommitted changes and this method leaves the connection open.
		If Trans Is Nothing Then
			Try
				'Get the connection
				oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabENDERECOSSingular")), ex)
			End Try
		Else
			' Trans is declared as Object, so Connection is resolved late at run time. Anything
			' other than a SqlTransaction fails here or at the cast below.
			oConn = Trans.Connection
		End If

		Try
			'Create the command
			sSQL = New StringBuilder
			' SqlSelect ends with the alias and a trailing space ("FROM ENDERECOS P "), so the
			' WHERE clause can be appended directly.
			sSQL.Append(SqlSelect)
			sSQL.Append("WHERE  COD_END = @COD_END ")

			Using oCmd = New SqlCommand(sSQL.ToString(), oConn)
				oCmd.Parameters.AddWithValue("@COD_END", CodEnd)
				' SqlClient refuses to run a command on a connection that has a pending
				' transaction unless the command is enlisted in it, so the Transaction property
				' must be set.
				If Not Trans Is Nothing Then
					oCmd.Transaction = CType(Trans, SqlTransaction)
				End If

				'Execute the SQL and put the data in a DataReader named oDR
				oDR = oCmd.ExecuteReader()

				'Read the DataReader to pass the values to the object
				If oDR.Read Then
					' Only the first row is read. Any further matches are ignored.
					bRet = True
					CarregaDR(oDR, obj)
				End If

				'Close the reader
				oDR.Close()
			End Using

		Catch exc As Exception
			' The reader is handed to DBControl.FechaDataReader before the error is wrapped, so
			' the connection release below does not meet an open reader.
			DBControl.FechaDataReader(oDR)
			' The error is kept instead of thrown at once, so the connection release below still
			' runs. It is thrown after that.
			eOBJ = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabENDERECOSSingular")), exc)
		End Try

		' Only a connection this method obtained is released. A caller's connection belongs to its
		' transaction.
		If Trans Is Nothing Then
			'Release the connection
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not eOBJ Is Nothing Then
			Throw eOBJ
		End If

		Return bRet
	End Function

	''' <summary>
	''' Returns matching rows as a DataTable with neighbourhood and city names resolved from their
	''' lookup tables, sorted by TIPO_ENDERECO. Without a transaction it always reads
	''' eDatabases.Producao. The table has eleven columns and lacks PAIS, REFERENCIA and UF, which
	''' those filters can still test.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroEndereco, _
									 Optional ByVal nMaxReg As Integer = 0, _
									 Optional ByVal Trans As Object = Nothing) As DataTable

		Dim oConn As SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim eOBJ As ApplicationException = Nothing
		Dim bFiltrado As Boolean = False
		Dim dt As New DataTable

		If Trans Is Nothing Then
			Try
				'Get the connection
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabENDERECOSSingular")), ex)
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlCommand
				'Create the command
				sSQL = New StringBuilder

				sSQL.Append("SELECT	")
				' A zero or negative nMaxReg means no limit. For example, 50 produces "SELECT TOP
				' 50 P.COD_END, ...".
				If nMaxReg > 0 Then
					sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				sSQL.Append("P.COD_END, ")
				sSQL.Append("P.COD_CLIENTE, ")
				sSQL.Append("P.TIPO_ENDERECO, ")
				sSQL.Append("P.ENDERECO, ")
				sSQL.Append("P.NUMERAL, ")
				sSQL.Append("P.COMPLEMENTO, ")
				sSQL.Append("P.COD_BAIRRO, ")
				sSQL.Append("P.CEP, ")
				' Uses the name from BAIRROS when COD_BAIRRO matches a row there. When COD_BAIRRO
				' is null or unmatched, the subquery gives NULL and the stored text P.BAIRRO is
				' returned instead.
				sSQL.Append("ISNULL((SELECT NOME FROM BAIRROS WHERE COD_BAIRRO = P.COD_BAIRRO),P.BAIRRO) AS BAIRRO, ")
				' Resolves the city in two steps, COD_BAIRRO to BAIRROS.COD_CIDADE and then
				' CIDADES.NOME. It falls back to P.CIDADE when either step finds nothing.
				sSQL.Append("ISNULL((SELECT NOME FROM CIDADES WHERE COD_CIDADE = (SELECT COD_CIDADE FROM BAIRROS WHERE COD_BAIRRO = P.COD_BAIRRO)),P.CIDADE) AS CIDADE, ")
				sSQL.Append("P.DESCRICAO ")
				' READPAST skips rows that other transactions hold locked instead of waiting for
				' them, so rows being changed elsewhere are left out of the result.
				sSQL.Append("FROM	ENDERECOS P WITH(READPAST) ")

				' Filter conditions go after FROM and their parameters go onto this same oCmd, so
				' oCmd must be the command that runs. bFiltrado starts False, so the first
				' condition opens the WHERE.
				MontaFiltros(Filtro, sSQL, oCmd, bFiltrado)

                'Ordenação DEFAULT
                sSQL.Append("ORDER BY 3 ")

                ' The ORDER BY 3 appended just above refers to the third select-list column,
                ' TIPO_ENDERECO. Reordering the select list changes the sort.
                oCmd.CommandText = sSQL.ToString
				oCmd.Connection = oConn
				If Not Trans Is Nothing Then
					oCmd.Transaction = CType(Trans, SqlTransaction)
				End If

				'Execute the command
				dt = New DataTable
				' Fill opens the connection if it is closed and restores its earlier state
				' afterwards, so both a freshly obtained connection and a transaction's open one
				' work here.
				Dim da As New SqlDataAdapter(oCmd)
				da.Fill(dt)
				da.Dispose()
			End Using
		Catch exc As Exception
			eOBJ = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabENDERECOSSingular")), exc)
		End Try

		If Trans Is Nothing Then
			'Release the connection
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not eOBJ Is Nothing Then
			Throw eOBJ
		End If

		Return dt
	End Function

	''' <summary>
	''' Runs the same query and filters as CarregaDT. The only difference is the sort, which uses
	''' the fourth column, ENDERECO, so rows with equal street text come out next to each other.
	''' </summary>
	Public Shared Function CarregaDTDuplos(ByVal Filtro As FiltroEndereco, _
										   Optional ByVal nMaxReg As Integer = 0, _
										   Optional ByVal Trans As Object = Nothing) As DataTable

		Dim oConn As SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim eOBJ As ApplicationException = Nothing
		Dim bFiltrado As Boolean = False
		Dim dt As New DataTable

		If Trans Is Nothing Then
			Try
				'Get the connection
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabENDERECOSSingular")), ex)
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlCommand
				'Create the command
				sSQL = New StringBuilder

				sSQL.Append("SELECT	")
				If nMaxReg > 0 Then
					sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				sSQL.Append("P.COD_END, ")
				sSQL.Append("P.COD_CLIENTE, ")
                sSQL.Append("P.TIPO_ENDERECO, ")
                sSQL.Append("P.ENDERECO, ")
				sSQL.Append("P.NUMERAL, ")
				sSQL.Append("P.COMPLEMENTO, ")
				sSQL.Append("P.COD_BAIRRO, ")
				sSQL.Append("P.CEP, ")
				sSQL.Append("ISNULL((SELECT NOME FROM BAIRROS WHERE COD_BAIRRO = P.COD_BAIRRO),P.BAIRRO) AS BAIRRO, ")
				sSQL.Append("ISNULL((SELECT NOME FROM CIDADES WHERE COD_CIDADE = (SELECT COD_CIDADE FROM BAIRROS WHERE COD_BAIRRO = P.COD_BAIRRO)),P.CIDADE) AS CIDADE, ")
				sSQL.Append("P.DESCRICAO ")
				sSQL.Append("FROM	ENDERECOS P WITH(READPAST) ")

				' MontaFiltros must run before the ORDER BY is appended, because its conditions
				' belong between FROM and ORDER BY.
				MontaFiltros(Filtro, sSQL, oCmd, bFiltrado)

                'Ordenação DEFAULT
                sSQL.Append("ORDER BY 4 ")

                oCmd.CommandText = sSQL.ToString
				oCmd.Connection = oConn
				If Not Trans Is Nothing Then
					oCmd.Transaction = CType(Trans, SqlTransaction)
				End If

				'Execute the command
				dt = New DataTable
				Dim da As New SqlDataAdapter(oCmd)
				da.Fill(dt)
				da.Dispose()
			End Using
		Catch exc As Exception
			eOBJ = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabENDERECOSSingular")), exc)
		End Try

		If Trans Is Nothing Then
			'Release the connection
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not eOBJ Is Nothing Then
			Throw eOBJ
		End If

		Return dt
	End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEndereco, _
                                      ByRef sb As StringBuilder, _
                                      ByRef oCmd As SqlCommand, _
                                      ByRef bWhere As Boolean)

        If Not Filtro Is Nothing Then
            ' In VB a Nothing string equals String.Empty, so both an unset and an empty text
            ' filter are skipped.
            If Filtro.BairroStr <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Text filters use LIKE with the caller's value as the pattern, so the wildcards
                ' come from the caller. "Centro%" matches a prefix, and a value without wildcards
                ' behaves like equality. This tests the stored P.BAIRRO text, not the resolved
                ' name that CarregaDT returns.
                sb.Append("	P.BAIRRO LIKE @BairroStr ")
                oCmd.Parameters.AddWithValue("@BairroStr", Filtro.BairroStr)
            End If
            If Filtro.Cep <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CEP LIKE @Cep ")
                oCmd.Parameters.AddWithValue("@Cep", Filtro.Cep)
            End If
            If Filtro.Cidade <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CIDADE LIKE @Cidade ")
                oCmd.Parameters.AddWithValue("@Cidade", Filtro.Cidade)
            End If
            ' Nullable integer filters apply only when HasValue is true. Zero is a real filter
            ' value, not "unset".
            If Filtro.CodBairro.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BAIRRO = @CodBairro ")
                oCmd.Parameters.AddWithValue("@CodBairro", Filtro.CodBairro.Value)
            End If
            If Filtro.CodBairroI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BAIRRO >= @CodBairroI ")
                oCmd.Parameters.AddWithValue("@CodBairroI", Filtro.CodBairroI.Value)
            End If
            If Filtro.CodBairroF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BAIRRO <= @CodBairroF ")
                oCmd.Parameters.AddWithValue("@CodBairroF", Filtro.CodBairroF.Value)
            End If
            ' Client code is matched exactly with =, unlike the other text fields, which use LIKE.
            If Filtro.CodCliente <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CLIENTE = @CodCliente ")
                oCmd.Parameters.AddWithValue("@CodCliente", Filtro.CodCliente)
            End If
            If Filtro.CodEnd.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_END = @CodEnd ")
                oCmd.Parameters.AddWithValue("@CodEnd", Filtro.CodEnd.Value)
            End If
            If Filtro.CodEndI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_END >= @CodEndI ")
                oCmd.Parameters.AddWithValue("@CodEndI", Filtro.CodEndI.Value)
            End If
            If Filtro.CodEndF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_END <= @CodEndF ")
                oCmd.Parameters.AddWithValue("@CodEndF", Filtro.CodEndF.Value)
            End If
            If Filtro.Complemento <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COMPLEMENTO LIKE @Complemento ")
                oCmd.Parameters.AddWithValue("@Complemento", Filtro.Complemento)
            End If
            If Filtro.Descricao <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DESCRICAO LIKE @Descricao ")
                oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
            End If
            If Filtro.Endereco <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ENDERECO LIKE @Endereco ")
                oCmd.Parameters.AddWithValue("@Endereco", Filtro.Endereco)
            End If
            If Filtro.Numeral <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NUMERAL LIKE @Numeral ")
                oCmd.Parameters.AddWithValue("@Numeral", Filtro.Numeral)
            End If
            ' PAIS, REFERENCIA and UF are filtered on the table itself, so they work even for
            ' callers whose select list leaves these columns out.
            If Filtro.Pais <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.PAIS LIKE @Pais ")
                oCmd.Parameters.AddWithValue("@Pais", Filtro.Pais)
            End If
            If Filtro.Referencia <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.REFERENCIA LIKE @Referencia ")
                oCmd.Parameters.AddWithValue("@Referencia", Filtro.Referencia)
            End If
            If Filtro.TipoEndereco.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_ENDERECO = @TipoEndereco ")
                oCmd.Parameters.AddWithValue("@TipoEndereco", Filtro.TipoEndereco.Value)
            End If
            If Filtro.TipoEnderecoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_ENDERECO >= @TipoEnderecoI ")
                oCmd.Parameters.AddWithValue("@TipoEnderecoI", Filtro.TipoEnderecoI.Value)
            End If
            If Filtro.TipoEnderecoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_ENDERECO <= @TipoEnderecoF ")
                oCmd.Parameters.AddWithValue("@TipoEnderecoF", Filtro.TipoEnderecoF.Value)
            End If
            If Filtro.UF <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.UF LIKE @UF ")
                oCmd.Parameters.AddWithValue("@UF", Filtro.UF)
            End If

			' Keeps only addresses whose client, looked up in CLIENTES, has this COD_SINGULAR. It
			' can be combined with the list filter below, and both must then hold.
			If Filtro.CodSingular.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CLIENTE IN ( ")
				sb.Append("	SELECT C.COD_CLIENTE ")
				sb.Append("	FROM CLIENTES C ")
				sb.Append("	WHERE C.COD_SINGULAR = @COD_SINGULAR) ")
				oCmd.Parameters.AddWithValue("@COD_SINGULAR", Filtro.CodSingular.Value)
			End If

			' The list is comma-separated, and each item gets its own parameter. For example,
			' "'3', '7'" produces "C.COD_SINGULAR IN (@CodSingularL0,@CodSingularL1)" bound to "3"
			' and "7" as strings.
			If Not String.IsNullOrEmpty(Filtro.sListaCodSingular) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CLIENTE IN ( ")
				sb.Append("	SELECT C.COD_CLIENTE ")
				sb.Append("	FROM CLIENTES C ")
				sb.Append(" WHERE C.COD_SINGULAR IN (")
				Dim nIdxSingular As Integer = 0
				For Each sCodSingular As String In Filtro.sListaCodSingular.Split(","c)
					' The comma goes before every item except the first, so the IN list never
					' starts or ends with a separator.
					If nIdxSingular > 0 Then
						sb.Append(",")
					End If
					sb.AppendFormat("@CodSingularL{0}", nIdxSingular)
					' Spaces are trimmed first, then single quotes. " '7' " becomes "'7'" and then
					' "7", so quoted and unquoted lists bind the same values.
					oCmd.Parameters.AddWithValue("@CodSingularL" & nIdxSingular.ToString, sCodSingular.Trim.Trim("'"c))
					nIdxSingular += 1
				Next
				sb.Append(")) ")
			End If

		End If

	End Sub

	''' <summary>
	''' Builds the base query shared by Carrega, CarregaArray and CarregaCache. It selects the
	''' fourteen columns CarregaDR reads, with no TOP, WHERE or ORDER BY. The alias P lets the
	''' P.-prefixed conditions from MontaFiltros resolve. BAIRRO and CIDADE here are the stored
	''' texts, not the lookup names.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sSQL As New StringBuilder
		sSQL.Append("SELECT	BAIRRO ")
		sSQL.Append("	,CEP ")
		sSQL.Append("	,CIDADE ")
		sSQL.Append("	,COD_BAIRRO ")
		sSQL.Append("	,COD_CLIENTE ")
		sSQL.Append("	,COD_END ")
		sSQL.Append("	,COMPLEMENTO ")
		sSQL.Append("	,DESCRICAO ")
		sSQL.Append("	,ENDERECO ")
		sSQL.Append("	,NUMERAL ")
		sSQL.Append("	,PAIS ")
		sSQL.Append("	,REFERENCIA ")
		sSQL.Append("	,TIPO_ENDERECO ")
		sSQL.Append("	,UF ")

		sSQL.Append("FROM	ENDERECOS P ")

		Return sSQL.ToString
	End Function

	''' <summary>
	''' Copies the reader's current row into obj's underscore fields by column name, so the select
	''' must include all fourteen columns named here. A missing one makes the reader throw. DBNull
	''' becomes String.Empty for text and Nothing for the integer codes, so loaded objects never
	''' hold null strings.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, _
								   ByRef obj As BOEndereco)
		If oDR("BAIRRO") IsNot DBNull.Value Then
			obj._BairroStr = CType(oDR("BAIRRO"), String)
		Else
			obj._BairroStr = String.Empty
		End If
		If oDR("CEP") IsNot DBNull.Value Then
			obj._Cep = CType(oDR("CEP"), String)
		Else
			obj._Cep = String.Empty
		End If
		If oDR("CIDADE") IsNot DBNull.Value Then
			obj._Cidade = CType(oDR("CIDADE"), String)
		Else
			obj._Cidade = String.Empty
		End If
		If oDR("COD_BAIRRO") IsNot DBNull.Value Then
			' The cast to Nullable(Of Integer) expects an int column. A value of another numeric
			' type would fail the conversion.
			obj._CodBairro = CType(oDR("COD_BAIRRO"), Nullable(Of Integer))
		Else
			obj._CodBairro = Nothing
		End If
		If oDR("COD_CLIENTE") IsNot DBNull.Value Then
			obj._CodCliente = CType(oDR("COD_CLIENTE"), String)
		Else
			obj._CodCliente = String.Empty
		End If
		If oDR("COD_END") IsNot DBNull.Value Then
			obj._CodEnd = CType(oDR("COD_END"), Nullable(Of Integer))
		Else
			obj._CodEnd = Nothing
		End If
		If oDR("COMPLEMENTO") IsNot DBNull.Value Then
			obj._Complemento = CType(oDR("COMPLEMENTO"), String)
		Else
			obj._Complemento = String.Empty
		End If
		If oDR("DESCRICAO") IsNot DBNull.Value Then
			obj._Descricao = CType(oDR("DESCRICAO"), String)
		Else
			obj._Descricao = String.Empty
		End If
		If oDR("ENDERECO") IsNot DBNull.Value Then
			obj._Endereco = CType(oDR("ENDERECO"), String)
		Else
			obj._Endereco = String.Empty
		End If
		If oDR("NUMERAL") IsNot DBNull.Value Then
			obj._Numeral = CType(oDR("NUMERAL"), String)
		Else
			obj._Numeral = String.Empty
		End If
		If oDR("PAIS") IsNot DBNull.Value Then
			obj._Pais = CType(oDR("PAIS"), String)
		Else
			obj._Pais = String.Empty
		End If
		If oDR("REFERENCIA") IsNot DBNull.Value Then
			obj._Referencia = CType(oDR("REFERENCIA"), String)
		Else
			obj._Referencia = String.Empty
		End If
		If oDR("TIPO_ENDERECO") IsNot DBNull.Value Then
			obj._TipoEndereco = CType(oDR("TIPO_ENDERECO"), Nullable(Of Integer))
		Else
			obj._TipoEndereco = Nothing
		End If
		If oDR("UF") IsNot DBNull.Value Then
			obj._UF = CType(oDR("UF"), String)
		Else
			obj._UF = String.Empty
		End If

	End Sub

	''' <summary>
	''' Inserts a new row when obj._CodEnd has no value and writes the generated key back into
	''' obj._CodEnd. Otherwise it updates the row with that key. Empty strings and missing codes are
	''' written as NULL, which CarregaDR turns back into String.Empty and Nothing, so a
	''' save-and-reload round trip keeps the same values.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOEndereco, _
							Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim eOBJ As ApplicationException = Nothing
		Dim bInTrans As Boolean
		Dim bInsert As Boolean

		If Trans Is Nothing Then
			bInTrans = False
			Try
				'Get the connection
				oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabENDERECOSSingular")), ex)
			End Try
		Else
			bInTrans = True
			oConn = Trans.Connection
		End If

		Try
			' When no transaction is given, one is started on the fresh connection. The write and
			' the identity read below then commit or roll back together.
			If Not bInTrans Then
				'Begin the transaction
				Trans = oConn.BeginTransaction
			End If

			'Create the command
			Using oCmd As New SqlCommand
				oCmd.Connection = oConn
				oCmd.Transaction = CType(Trans, SqlTransaction)
				sSQL = New StringBuilder
				With oCmd
					' COD_END is absent from the insert column list, so the database assigns it.
					' That value is read back after the insert.
					If Not obj._CodEnd.HasValue Then
						'Insert
						bInsert = True
						sSQL.Append("INSERT INTO ENDERECOS( ")
						sSQL.Append("	BAIRRO ")
						sSQL.Append("	,CEP ")
						sSQL.Append("	,CIDADE ")
						sSQL.Append("	,COD_BAIRRO ")
						sSQL.Append("	,COD_CLIENTE ")
						sSQL.Append("	,COMPLEMENTO ")
						sSQL.Append("	,DESCRICAO ")
						sSQL.Append("	,ENDERECO ")
						sSQL.Append("	,NUMERAL ")
						sSQL.Append("	,PAIS ")
						sSQL.Append("	,REFERENCIA ")
						sSQL.Append("	,TIPO_ENDERECO ")
						sSQL.Append("	,UF ")
						sSQL.Append(") VALUES ( ")
						sSQL.Append("	@BAIRRO ")
						sSQL.Append("	,@CEP ")
						sSQL.Append("	,@CIDADE ")
						sSQL.Append("	,@COD_BAIRRO ")
						sSQL.Append("	,@COD_CLIENTE ")
						sSQL.Append("	,@COMPLEMENTO ")
						sSQL.Append("	,@DESCRICAO ")
						sSQL.Append("	,@ENDERECO ")
						sSQL.Append("	,@NUMERAL ")
						sSQL.Append("	,@PAIS ")
						sSQL.Append("	,@REFERENCIA ")
						sSQL.Append("	,@TIPO_ENDERECO ")
						sSQL.Append("	,@UF ")
						sSQL.Append(") ")
					Else
						sSQL.Append("UPDATE ENDERECOS SET ")
						sSQL.Append("	BAIRRO = @BAIRRO ")
						sSQL.Append("	,CEP = @CEP ")
						sSQL.Append("	,CIDADE = @CIDADE ")
						sSQL.Append("	,COD_BAIRRO = @COD_BAIRRO ")
						sSQL.Append("	,COD_CLIENTE = @COD_CLIENTE ")
						sSQL.Append("	,COMPLEMENTO = @COMPLEMENTO ")
						sSQL.Append("	,DESCRICAO = @DESCRICAO ")
						sSQL.Append("	,ENDERECO = @ENDERECO ")
						sSQL.Append("	,NUMERAL = @NUMERAL ")
						sSQL.Append("	,PAIS = @PAIS ")
						sSQL.Append("	,REFERENCIA = @REFERENCIA ")
						sSQL.Append("	,TIPO_ENDERECO = @TIPO_ENDERECO ")
						sSQL.Append("	,UF = @UF ")
						sSQL.Append("WHERE	COD_END = @COD_END ")
						' Only the update needs @COD_END. The insert never binds it.
						.Parameters.AddWithValue("@COD_END", obj._CodEnd.Value)
					End If

					' Empty values are bound as typed NULLs with an explicit SqlDbType, because
					' DBNull alone gives the parameter no type to infer.
					If obj._BairroStr <> String.Empty Then
						.Parameters.AddWithValue("@BAIRRO", obj._BairroStr)
					Else
						.Parameters.Add("@BAIRRO", SqlDbType.VarChar)
						.Parameters("@BAIRRO").Value = DBNull.Value
					End If
					If obj._Cep <> String.Empty Then
						.Parameters.AddWithValue("@CEP", obj._Cep)
					Else
						.Parameters.Add("@CEP", SqlDbType.VarChar)
						.Parameters("@CEP").Value = DBNull.Value
					End If
					If obj._Cidade <> String.Empty Then
						.Parameters.AddWithValue("@CIDADE", obj._Cidade)
					Else
						.Parameters.Add("@CIDADE", SqlDbType.VarChar)
						.Parameters("@CIDADE").Value = DBNull.Value
					End If
					If obj._CodBairro.HasValue Then
						.Parameters.AddWithValue("@COD_BAIRRO", obj._CodBairro.Value)
					Else
						.Parameters.Add("@COD_BAIRRO", SqlDbType.Int)
						.Parameters("@COD_BAIRRO").Value = DBNull.Value
					End If
					If obj._CodCliente <> String.Empty Then
						.Parameters.AddWithValue("@COD_CLIENTE", obj._CodCliente)
					Else
						.Parameters.Add("@COD_CLIENTE", SqlDbType.VarChar)
						.Parameters("@COD_CLIENTE").Value = DBNull.Value
					End If
					If obj._Complemento <> String.Empty Then
						.Parameters.AddWithValue("@COMPLEMENTO", obj._Complemento)
					Else
						.Parameters.Add("@COMPLEMENTO", SqlDbType.VarChar)
						.Parameters("@COMPLEMENTO").Value = DBNull.Value
					End If
					If obj._Descricao <> String.Empty Then
						.Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
					Else
						.Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
						.Parameters("@DESCRICAO").Value = DBNull.Value
					End If
					If obj._Endereco <> String.Empty Then
						.Parameters.AddWithValue("@ENDERECO", obj._Endereco)
					Else
						.Parameters.Add("@ENDERECO", SqlDbType.VarChar)
						.Parameters("@ENDERECO").Value = DBNull.Value
					End If
					If obj._Numeral <> String.Empty Then
						.Parameters.AddWithValue("@NUMERAL", obj._Numeral)
					Else
						.Parameters.Add("@NUMERAL", SqlDbType.VarChar)
						.Parameters("@NUMERAL").Value = DBNull.Value
					End If
					If obj._Pais <> String.Empty Then
						.Parameters.AddWithValue("@PAIS", obj._Pais)
					Else
						.Parameters.Add("@PAIS", SqlDbType.VarChar)
						.Parameters("@PAIS").Value = DBNull.Value
					End If
					If obj._Referencia <> String.Empty Then
						.Parameters.AddWithValue("@REFERENCIA", obj._Referencia)
					Else
						.Parameters.Add("@REFERENCIA", SqlDbType.VarChar)
						.Parameters("@REFERENCIA").Value = DBNull.Value
					End If
					If obj._TipoEndereco.HasValue Then
						.Parameters.AddWithValue("@TIPO_ENDERECO", obj._TipoEndereco.Value)
					Else
						.Parameters.Add("@TIPO_ENDERECO", SqlDbType.Int)
						.Parameters("@TIPO_ENDERECO").Value = DBNull.Value
					End If
					If obj._UF <> String.Empty Then
						.Parameters.AddWithValue("@UF", obj._UF)
					Else
						.Parameters.Add("@UF", SqlDbType.VarChar)
						.Parameters("@UF").Value = DBNull.Value
					End If

					.CommandText = sSQL.ToString
					' Zero affected rows on an update means no row with that COD_END exists, for
					' example because it was deleted elsewhere. This is reported with the
					' WDadoAlteradoM message. Only a transaction started here is rolled back; a
					' caller's is left to the caller.
					If .ExecuteNonQuery = 0 Then
						eOBJ = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabENDERECOSSingular")))
						If Not bInTrans Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						' The jump leaves the Using and the Try. The command is disposed, the
						' Finally still releases the connection, and the code at Finaliza then
						' throws the stored error.
						GoTo Finaliza
					End If
				End With

				If bInsert Then
					' The same command and transaction are reused for the identity query, so its
					' old parameters are cleared first.
					oCmd.Parameters.Clear()
					' @@IDENTITY returns the last identity value produced on this connection, so
					' it must run right after the insert and before any other insert on the
					' connection.
					oCmd.CommandText = "SELECT @@IDENTITY"
					' ExecuteScalar returns the identity as a decimal, which CType converts to
					' Integer before storing it as the new key.
					obj._CodEnd = CType(oCmd.ExecuteScalar, Integer)
				End If
			End Using

			If Not bInTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch sqlEX As SqlException
			' The two duplicate-key error numbers produce the "already registered" message. Every
			' other SQL error produces the generic save-error message.
			If (sqlEX.Number = SQL_CHAVE_DUPLICADA) Or (sqlEX.Number = SQL_CHAVE_INDICE_DUPLICADA) Then
				eOBJ = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabENDERECOSSingular"), String.Empty), sqlEX)
			Else
				eOBJ = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabENDERECOSSingular")), sqlEX)
			End If
			' A SqlTransaction's Connection becomes Nothing once it has completed, so the check
			' skips Rollback on a transaction that was already committed or rolled back.
			If Not bInTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			' Errors are rethrown straight from the catch. The Finally block still releases the
			' connection before the exception leaves the method.
			Throw eOBJ
		Catch exc As Exception
			eOBJ = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabENDERECOSSingular")), exc)
			If Not bInTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw eOBJ
		Finally
			' This runs on every exit path (success, the jump to Finaliza, and both catches), so
			' an own connection is always released here.
			If Not bInTrans Then
				DBControl.ReleaseDBConnection(oConn)
			End If
		End Try

Finaliza:
		' Normal completion reaches this point with eOBJ still Nothing. Only the zero-rows path
		' arrives with an error to throw.
		If Not eOBJ Is Nothing Then
			Throw eOBJ
		End If
	End Sub

	''' <summary>
	''' Deletes the row whose key is obj._CodEnd, inside its own transaction when none is given. If
	''' _CodEnd has no value, reading .Value throws inside the Try, and the caller gets a removal
	''' error. A key that matches no row deletes nothing and raises no error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOEndereco, _
							 Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim eOBJ As ApplicationException = Nothing
		Dim bInTrans As Boolean

		If Trans Is Nothing Then
			bInTrans = False
			Try
				'Get the connection
				oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabENDERECOSSingular")), ex)
			End Try
		Else
			bInTrans = True
			oConn = Trans.Connection
		End If

		Try
			If Not bInTrans Then
				'Begin the transaction
				Trans = oConn.BeginTransaction
			End If

			'Create the command
			Using oCmd As New SqlCommand
				oCmd.Connection = oConn
				oCmd.Transaction = CType(Trans, SqlTransaction)
				With oCmd
					sSQL = New StringBuilder
					sSQL.Append("DELETE FROM ENDERECOS ")
					sSQL.Append("WHERE	COD_END = @COD_END ")
					.Parameters.AddWithValue("@COD_END", obj._CodEnd.Value)

					.CommandText = sSQL.ToString
					.ExecuteNonQuery()
				End With
			End Using

			If Not bInTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch sqlEX As SqlException
			' The error number in SQL_POSSUI_DEPENDENCIAS produces the dependency message. Other
			' SQL errors get the generic removal message.
			If sqlEX.Number = SQL_POSSUI_DEPENDENCIAS Then
				eOBJ = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabENDERECOSSingular")), sqlEX)
			Else
				eOBJ = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabENDERECOSSingular")), sqlEX)
			End If
			If Not bInTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch exc As Exception
			eOBJ = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabENDERECOSSingular")), exc)
			If Not bInTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		' Unlike Salva, errors are held until after the connection release and only then thrown,
		' so the release runs without a Finally.
		If Not bInTrans Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not eOBJ Is Nothing Then
			Throw eOBJ
		End If
	End Sub

	''' <summary>
	''' Performs the same delete as Remove but takes the key directly and lets the caller choose the
	''' database with UseDB, so no BOEndereco is needed.
	''' </summary>
	Public Shared Sub RemovePorCodEnd(ByVal CodEnd As Integer, _
										Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		Dim oConn As SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim eOBJ As ApplicationException = Nothing
		Dim bInTrans As Boolean

		If Trans Is Nothing Then
			bInTrans = False
			Try
				'Get the connection
				oConn = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabENDERECOSSingular")), ex)
			End Try
		Else
			bInTrans = True
			oConn = Trans.Connection
		End If

		Try
			If Not bInTrans Then
				'Begin the transaction
				Trans = oConn.BeginTransaction
			End If

			'Create the command
			Using oCmd As New SqlCommand
				oCmd.Connection = oConn
				oCmd.Transaction = CType(Trans, SqlTransaction)
				With oCmd
					sSQL = New StringBuilder
					sSQL.Append("DELETE FROM ENDERECOS ")
					sSQL.Append("WHERE	COD_END = @COD_END ")
					.Parameters.AddWithValue("@COD_END", CodEnd)

					.CommandText = sSQL.ToString
					.ExecuteNonQuery()
				End With
			End Using

			If Not bInTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch sqlEX As SqlException
			If sqlEX.Number = SQL_POSSUI_DEPENDENCIAS Then
				eOBJ = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabENDERECOSSingular")), sqlEX)
			Else
				eOBJ = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabENDERECOSSingular")), sqlEX)
			End If
			If Not bInTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch exc As Exception
			eOBJ = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabENDERECOSSingular")), exc)
			If Not bInTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		If Not bInTrans Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not eOBJ Is Nothing Then
			Throw eOBJ
		End If
	End Sub

	''' <summary>
	''' Deletes every address of one client and returns how many rows were removed. The result is 0
	''' when the client has none. Without a caller's transaction the delete is all-or-nothing, and a
	''' failure rolls back every row.
	''' </summary>
	Public Shared Function RemovePorCodCliente(ByVal CodCliente As String, _
									  Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Integer
		Dim oConn As SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim eOBJ As ApplicationException = Nothing
		Dim bInTrans As Boolean
		Dim totLinhasDeletadas As Integer = 0

		If Trans Is Nothing Then
			bInTrans = False
			Try
				'Get the connection
				oConn = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabENDERECOSSingular")), ex)
			End Try
		Else
			bInTrans = True
			oConn = Trans.Connection
		End If

		Try
			If Not bInTrans Then
				'Begin the transaction
				Trans = oConn.BeginTransaction
			End If

			'Create the command
			Using oCmd As New SqlCommand
				oCmd.Connection = oConn
				oCmd.Transaction = CType(Trans, SqlTransaction)
				With oCmd
					sSQL = New StringBuilder
					sSQL.Append("DELETE FROM ENDERECOS ")
					sSQL.Append("WHERE	COD_CLIENTE = @COD_CLIENTE ")
					.Parameters.AddWithValue("@COD_CLIENTE", CodCliente)

					.CommandText = sSQL.ToString
					' The affected-row count is kept so it can be returned only after the commit
					' has succeeded.
					totLinhasDeletadas = .ExecuteNonQuery()
				End With
			End Using

			If Not bInTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

        Catch sqlEX As SqlException
			If sqlEX.Number = SQL_POSSUI_DEPENDENCIAS Then
				eOBJ = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabENDERECOSSingular")), sqlEX)
			Else
				eOBJ = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabENDERECOSSingular")), sqlEX)
			End If
			If Not bInTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch exc As Exception
			eOBJ = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabENDERECOSSingular")), exc)
			If Not bInTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		If Not bInTrans Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not eOBJ Is Nothing Then
			Throw eOBJ
		End If

		Return totLinhasDeletadas
    End Function

#Region " Carga de Listas "
	''' <summary>
	''' Fills the Items of the list object oList, which is used late-bound, with one entry per
	''' matching address. The entry's display text is street plus number and its value is COD_END.
	''' Entries in oExceptionList whose Value parses as an integer are excluded. Entries that do not
	''' parse are ignored.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
											 ByVal Filtro As FiltroEndereco, _
											 ByVal oExceptionList As Object, _
										  Optional ByVal nMaxReg As Integer = 0, _
										  Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim eOBJ As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bFiltrado As Boolean = False

		If Trans Is Nothing Then
			Try
				'Get the connection
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabENDERECOSSingular")), ex)
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			'Create the command
			Using oCmd = New SqlCommand
				sSQL = New StringBuilder

				sSQL.Append("SELECT	")
				If nMaxReg > 0 Then
					sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				' ISNULL turns a null part into '', so a missing number gives "Rua X, " instead of
				' a null text. The alias reuses the name ENDERECO for the combined text.
				sSQL.Append("COD_END, ISNULL(ENDERECO,'')+', '+ISNULL(NUMERAL,'') AS ENDERECO ")
				sSQL.Append("FROM	ENDERECOS AS P ")

				MontaFiltros(Filtro, sSQL, oCmd, bFiltrado)

				'Excecoes
				If Not oExceptionList Is Nothing Then
					' Only values that pass Integer.TryParse are collected, so the text inserted
					' into NOT IN holds nothing but integers, such as "12,40".
					If oExceptionList.Items.Count > 0 Then
						Dim oStr As New StringBuilder
						Dim nCodExcecao As Integer
						For Each itmX As SyleNia.ListItem In oExceptionList.Items
							If Integer.TryParse(itmX.Value, nCodExcecao) Then
								If oStr.Length > 0 Then
									oStr.Append(",")
								End If
								oStr.Append(nCodExcecao)
							End If
						Next
						' If no exception value parsed, no NOT IN clause is added. An empty "NOT
						' IN ()" would be invalid SQL.
						If oStr.Length > 0 Then
							If Not bFiltrado Then
								sSQL.Append(" WHERE ")
								bFiltrado = True
							Else
								sSQL.Append(" AND ")
							End If
							sSQL.Append(" COD_END NOT IN ( ")
							sSQL.Append(oStr.ToString)
							sSQL.Append(" ) ")
						End If
					End If
				End If

                ' ORDER BY 2 sorts by the combined street-and-number text.
                sSQL.Append("ORDER BY 2 ")

                oCmd.CommandText = sSQL.ToString
				oCmd.Connection = oConn
				If Not Trans Is Nothing Then
					oCmd.Transaction = CType(Trans, SqlTransaction)
				End If

				'Execute the SQL and put the data in a DataReader named oDR
				oDR = oCmd.ExecuteReader()

				'Read the DataReader to pass the values to the object
				oList.Items.Clear()
				' The list was cleared only after the query succeeded, so a failed query leaves
				' the previous items in place.
				While oDR.Read
                    ' The combined text (column 1) is passed first and COD_END (column 0) second.
                    oList.Items.Add(New SyleNia.ListItem(oDR(1), oDR(0)))
                End While

				'Close the reader
				oDR.Close()
				oDR = Nothing
			End Using

		Catch exc As Exception
			DBControl.FechaDataReader(oDR)
			eOBJ = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabENDERECOSPlural")), exc)
		End Try

		If Trans Is Nothing Then
			'Release the connection
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not eOBJ Is Nothing Then
			Throw eOBJ
		End If

	End Sub

#End Region

#Region " Carga de Array "

	''' <summary>
	''' Returns matching rows as a typed array of BOEndereco, optionally limited to nMaxReg rows and
	''' read from the database chosen by UseDB. No ORDER BY is added, so row order is up to the
	''' server. A query with no matches returns a zero-length array.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroEndereco, _
										Optional ByVal nMaxReg As Integer = 0, _
										Optional ByVal Trans As Object = Nothing, _
										Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOEndereco()
		Dim oConn As SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim eOBJ As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bFiltrado As Boolean = False
		Dim tmpList As New ArrayList
		Dim newObj As BOEndereco

		If Trans Is Nothing Then
			Try
				'Get the connection
				oConn = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				' This message is fixed text, unlike the other methods, which build their messages
				' through ML.Valor.
				Throw New ApplicationException("Tipo Cliente: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			'Create the command
			Using oCmd As New SqlCommand
				sSQL = New StringBuilder
				sSQL.Append(SqlSelect)
				If nMaxReg > 0 Then
					' Replace changes every "SELECT" in the builder. At this point the builder
					' holds only SqlSelect's single SELECT, and the filter subqueries are appended
					' later, so they keep their own SELECT untouched.
					sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If

				MontaFiltros(Filtro, sSQL, oCmd, bFiltrado)

				oCmd.CommandText = sSQL.ToString
				oCmd.Connection = oConn
				If Not Trans Is Nothing Then
					oCmd.Transaction = CType(Trans, SqlTransaction)
				End If

				'Execute the SQL and put the data in a DataReader named oDR
				oDR = oCmd.ExecuteReader()

				'Read the DataReader to pass the values to the object
				Do While oDR.Read
					newObj = New BOEndereco
					' A new object is built for each row, so the array never shares instances
					' between rows.
					CarregaDR(oDR, newObj)
					tmpList.Add(newObj)
				Loop

				'Close the reader
				oDR.Close()
				oDR = Nothing
			End Using

		Catch exc As Exception
			DBControl.FechaDataReader(oDR)
			eOBJ = New ApplicationException("Erro durante a carga do array de Endereco. ", exc)
		End Try

		If Trans Is Nothing Then
			'Release the connection
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not eOBJ Is Nothing Then
			Throw eOBJ
		End If

		' ToArray with the element type turns the untyped ArrayList into a BOEndereco array that
		' the cast can accept.
		Return CType(tmpList.ToArray(GetType(BOEndereco)), BOEndereco())
	End Function

	''' <summary>
	''' Loads every row, or every row matching Filtro, as a List of BOEndereco with no row limit and
	''' no sorting. It reads the database chosen by UseDB when no transaction is given.
	''' </summary>
	Public Shared Function CarregaCache(Optional ByVal Trans As Object = Nothing, _
										Optional ByVal UseDB As eDatabases = eDatabases.Producao,
										 Optional ByVal Filtro As FiltroEndereco = Nothing) As List(Of BOEndereco)
		Dim oConn As SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim eOBJ As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim newCache As New List(Of BOEndereco)
		Dim newObj As BOEndereco

		If Trans Is Nothing Then
			Try
				'Get the connection
				oConn = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException("Tipo Cliente: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			'Create the command
			Using oCmd As New SqlCommand
				sSQL = New StringBuilder
				sSQL.Append(SqlSelect)

				' A Nothing Filtro loads the whole table. The literal False is passed to the ByRef
				' parameter as a temporary, so the flag MontaFiltros sets is discarded.
				If Filtro IsNot Nothing Then
					MontaFiltros(Filtro, sSQL, oCmd, False)
				End If

				oCmd.CommandText = sSQL.ToString
				oCmd.Connection = oConn
				If Not Trans Is Nothing Then
					oCmd.Transaction = CType(Trans, SqlTransaction)
				End If

				'Execute the SQL and put the data in a DataReader named oDR
				oDR = oCmd.ExecuteReader()

				'Read the DataReader to pass the values to the object
				Do While oDR.Read
					newObj = New BOEndereco
					CarregaDR(oDR, newObj)
					newCache.Add(newObj)
				Loop

				'Close the reader
				oDR.Close()
				oDR = Nothing
			End Using

		Catch exc As Exception
			DBControl.FechaDataReader(oDR)
			eOBJ = New ApplicationException("Erro durante a carga do array de Endereco. ", exc)
		End Try

		If Trans Is Nothing Then
			'Release the connection
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not eOBJ Is Nothing Then
			Throw eOBJ
		End If

		' Since errors are thrown above, any returned list is complete. It is empty only when no
		' rows matched.
		Return newCache
	End Function
#End Region

End Class
