' Loads, lists, saves, deletes and updates rows of the REFERENCIAS table as BOReferencia objects
' through SqlClient commands. Reads start from the column list in SqlSelect, get a WHERE clause
' from MontaFiltros, and have each row copied onto an object by CarregaDR; Salva fills its
' parameters through ParametrosSqlCommand and then reads back the identity and row version. Every
' public method takes an optional transaction. Without one, it opens its own connection from
' DBControl and releases it at the end, and the write methods also begin and commit or roll back
' their own transaction; with one, they run on its connection and leave commit and release to the
' caller. Failures are wrapped in ApplicationException, mostly with messages from ML, and are
' thrown only after any connection the method opened has been released.
Imports SAPHPBO
Imports TeldeRex


''' <summary>
''' All members are Shared, so the class holds no per-call state; each method builds its own
''' command, reader and connection handling.
''' </summary>
Public Class DBReferencia
	Public Shared Cache As Dictionary(Of Integer, BOReferencia)
	''' <summary>
	''' Returns every row matching the filter as an array, in no ORDER BY order; a Nothing filter
	''' adds no WHERE, and nMaxReg of 0 or less means no row limit.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroReferencia, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOReferencia()
		Dim oConn As SqlClient.SqlConnection = Nothing

		Dim sb As Text.StringBuilder
		' The failure is kept here instead of thrown at once, so the connection opened by this
		' method is released first and the exception is thrown afterwards.
		Dim oEx As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
        Dim lista As New ArrayList()

        'Se não houver transação, abre conexão
        If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Referência: Erro durante a conexão com o banco de dados. ", ex)
            End Try
		Else
			' With a caller's transaction, its connection is reused and is not released here,
			' because the caller still owns it.
			oConn = DirectCast(Trans.Connection, SqlClient.SqlConnection)
		End If

        Try
            Using oCmd As New SqlClient.SqlCommand
				sb = New Text.StringBuilder
				sb.Append(SqlSelect())

				If nMaxReg > 0 Then
					' Runs before MontaFiltros appends anything, so only the SELECT from SqlSelect
					' is rewritten and the subqueries added by the state and country filters keep
					' no TOP. For example, nMaxReg = 50 gives "SELECT TOP 50" followed by the tab
					' and P.COD_BAIRRO.
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If

				' bWhere starts False, so the first filter that is set opens the WHERE and any
				' later ones are joined with AND.
				MontaFiltros(Filtro, sb, oCmd, bWhere)

				oCmd.CommandText = sb.ToString
				oCmd.Connection = oConn

				If Not Trans Is Nothing Then
					' SqlClient requires a command on a connection that has an open transaction to
					' be enlisted in that transaction, or ExecuteReader fails.
					oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
				End If

				oDR = oCmd.ExecuteReader()

				Dim obj As BOReferencia
				While oDR.Read
					obj = New BOReferencia()
					' A new object is created per row, so the array elements never share state.
					CarregaDR(oDR, obj)
					lista.Add(obj)
				End While
				oDR.Close()
				oDR = Nothing
			End Using

		Catch ex As Exception
			' Closes a reader left open by a failure inside the loop so the connection can be
			' released or reused by the caller.
			DBControl.FechaDataReader(oDR)
            oEx = New ApplicationException("Erro durante a carga do array de referencia. ", ex)
        End Try

        'Libera a conexão se abriu nessa rotina
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        'Se encontrou erro, dispara exceção
        If Not oEx Is Nothing Then Throw oEx
        ' An ArrayList is typed only at the end; with no rows this returns an empty array, not
        ' Nothing.
        Return lista.ToArray(GetType(BOReferencia))

    End Function
	''' <summary>
	''' Fills the existing obj from the row whose COD_REFERENCIA equals CodBase and returns True. It
	''' returns False and leaves obj untouched when there is no such row. obj must already exist,
	''' because CarregaDR writes into its fields.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOReferencia, ByVal CodBase As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim oConn As SqlClient.SqlConnection = Nothing

		Dim sb As Text.StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bFound As Boolean = False

        'Se não houver transação, abre conexão
        If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREFERENCIASSingular")), ex)
			End Try
		Else
			oConn = DirectCast(Trans.Connection, SqlClient.SqlConnection)
		End If

		Try
			'***************************************
			'* CONFIGURA A STRING DE SELECT
			'***************************************  
			sb = New Text.StringBuilder
			sb.Append(SqlSelect())
			' SqlSelect ends with the FROM clause and its alias, so the key condition can be
			' appended directly.
			sb.Append("WHERE  COD_REFERENCIA = @COD_REFERENCIA ")

			'*******************************
			'* EXECUTA A QUERY SELECT
			'*******************************
			Using oCmd As New SqlClient.SqlCommand(sb.ToString, oConn)
				oCmd.Parameters.AddWithValue("@COD_REFERENCIA", CodBase)
				If Not Trans Is Nothing Then oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
				oDR = oCmd.ExecuteReader()
				'*************************************************
				'SE EXISTIR PELO MENOS O CARREGA NO OBJ
				'*************************************************
				If oDR.Read Then
					bFound = True
					' Only the first row is read; COD_REFERENCIA is used as a single-row key.
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabREFERENCIASSingular")), ex)
		End Try

		'*********************************************
		'Libera a conexão se abriu nessa rotina
		'*********************************************
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

		'*********************************************
		'Se encontrou erro, dispara exceção
		'*********************************************
		If Not oEx Is Nothing Then
			Throw oEx
		End If

		Return bFound
	End Function


	''' <summary>
	''' Looks a row up by the NOME and COD_CIDADE pair, the same pair that Salva names in its
	''' duplicate-key message. Like Carrega, it returns True and fills obj on a match, and returns
	''' False with obj unchanged otherwise.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOReferencia, ByVal CodCidade As Integer, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sb As Text.StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bFound As Boolean = False

		'Se não houver transação, abre conexão
		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREFERENCIASSingular")), ex)
			End Try
		Else
			oConn = DirectCast(Trans.Connection, SqlClient.SqlConnection)
		End If
		Try
			Using oCmd As New SqlClient.SqlCommand
				sb = New Text.StringBuilder

				sb.Append(SqlSelect())
				sb.Append("WHERE  NOME = @NOME ")
				sb.Append("AND  COD_CIDADE = @COD_CIDADE ")

				oCmd.Parameters.AddWithValue("@NOME", Nome)
				oCmd.Parameters.AddWithValue("@COD_CIDADE", CodCidade)

				oCmd.CommandText = sb.ToString
				oCmd.Connection = oConn

				If Not Trans Is Nothing Then
					oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
				End If

				oDR = oCmd.ExecuteReader()
				If oDR.Read Then
					bFound = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
				oDR = Nothing
			End Using

		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabREFERENCIASSingular")), ex)
		End Try
		'Libera a conexão se abriu nessa rotina
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)
		'Se encontrou erro, dispara exceção
		If Not oEx Is Nothing Then
			Throw oEx
		End If
		Return bFound
	End Function
	''' <summary>
	''' Fills a list control with (name, code) items for the filter and leaves out every code
	''' already in oExceptionList. Both arguments are late-bound and must expose an Items
	''' collection. The rows come ordered by the displayed name.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroReferencia, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sb As Text.StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing

		Dim bWhere As Boolean = False
		Dim ex As Exception

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREFERENCIASSingular")), ex)
			End Try
		Else
			oConn = DirectCast(Trans.Connection, SqlClient.SqlConnection)
		End If
		Try
			Using oCmd As New SqlClient.SqlCommand
				sb = New Text.StringBuilder
				sb.Append("SELECT" & vbTab)
				' TOP is inserted right after the "SELECT" and tab; for nMaxReg = 20 the text
				' becomes "SELECT", a tab, then "TOP 20 ".
				If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)

				' With a city filter every row belongs to one city, so only the name is shown.
				' Without it, CIDADES is joined and the city name is added in parentheses, so that
				' equal names in different cities can be told apart, e.g. P.NOME "Centro" and
				' C.NOME "Norte" give "Centro (Norte)".
				If Not Filtro.CodCidade Is Nothing Then
					sb.Append("COD_REFERENCIA, NOME ")
				Else
					sb.Append("P.COD_REFERENCIA, P.NOME + ' (' + C.NOME + ')' AS NOME ")
				End If
				' The P alias is required because MontaFiltros writes every condition against P.
				sb.Append("FROM" & vbTab & "REFERENCIAS AS P ")
				If Filtro.CodCidade Is Nothing Then
					sb.Append(" INNER JOIN CIDADES C ON P.COD_CIDADE = C.COD_CIDADE ")
				End If
				MontaFiltros(Filtro, sb, oCmd, bWhere)

				If Not oExceptionList Is Nothing Then
					' An empty exception list adds no NOT IN clause at all, which avoids emitting
					' an empty "NOT IN ( )".
					If oExceptionList.Items.Count > 0 Then
						If Not bWhere Then
							sb.Append(" WHERE ")
							bWhere = True
						Else
							sb.Append(" AND ")
						End If
						sb.Append(" COD_REFERENCIA NOT IN ( ")
						Dim sbDimex As New Text.StringBuilder
						Dim nExcecao As Integer = 0
						' Each excluded code becomes its own parameter, so three items give
						' "COD_REFERENCIA NOT IN ( @Excecao0,@Excecao1,@Excecao2 )" with one value
						' bound per name.
						For Each item As SyleNia.ListItem In oExceptionList.Items
							If sbDimex.Length > 0 Then sbDimex.Append(",")
							sbDimex.Append("@Excecao" & nExcecao.ToString)
							oCmd.Parameters.AddWithValue("@Excecao" & nExcecao.ToString, item.Value)
							nExcecao += 1
						Next
						sb.Append(sbDimex.ToString)
						sb.Append(" ) ")
					End If
				End If
				' Ordinal 2 is the second selected column, the plain or city-suffixed NOME, so the
				' list is sorted by what it displays.
				sb.Append("ORDER BY 2 ")

				oCmd.CommandText = sb.ToString
				oCmd.Connection = oConn

				If Not Trans Is Nothing Then oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
				oDR = oCmd.ExecuteReader()
				' The list is cleared only after the query has run, so a failure before this point
				' leaves its previous items in place.
				oList.Items.Clear()
				While oDR.Read
					' Column 1 (the name) is passed first and column 0 (the code) second.
					oList.Items.Add(New SyleNia.ListItem(CStr(oDR(1)), CStr(oDR(0))))
				End While
				oDR.Close()
				oDR = Nothing
			End Using

		Catch ex
			DBControl.FechaDataReader(oDR)
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabREFERENCIASPlural")), ex)
		End Try

		'Libera a conexão se abriu nessa rotina
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

		'Se encontrou erro, dispara exceção
		If Not oEx Is Nothing Then
			Throw oEx
		End If
	End Sub
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroReferencia, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
		'*********************************************
		'MONTA A clausula where com os filtros setados
		'*********************************************
		If Not Filtro Is Nothing Then
			If Not Filtro.CodBairro Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("" & vbTab & "P.COD_BAIRRO = @CodBairro ")
				oCmd.Parameters.AddWithValue("@CodBairro", Filtro.CodBairro.Value)
			End If
			If Not Filtro.CodReferencia Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("" & vbTab & "P.COD_REFERENCIA = @CodBase ")
				oCmd.Parameters.AddWithValue("@CodBase", Filtro.CodReferencia.Value)
			End If
			' VB compares a Nothing string as equal to String.Empty, so both leave this filter
			' out.
			If Filtro.Endereco <> String.Empty Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' The value is passed to LIKE as given, so any wildcards must already be in
				' Filtro.Endereco; the same holds for Nome and Numeral below.
				sb.Append("" & vbTab & "P.ENDERECO LIKE @Endereco ")
				oCmd.Parameters.AddWithValue("@Endereco", Filtro.Endereco)
			End If
			If Filtro.Nome <> String.Empty Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("" & vbTab & "P.NOME LIKE @Nome ")
				oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
			End If
			If Filtro.Numeral <> String.Empty Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("" & vbTab & "P.NUMERAL LIKE @Numeral ")
				oCmd.Parameters.AddWithValue("@Numeral", Filtro.Numeral)
			End If
			If Not Filtro.Timestamp Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' The row version is compared after the same INT cast that SqlSelect uses, so a
				' Tstamp read by CarregaDR can be passed back to find rows changed after it.
				sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
			End If
			If Not Filtro.InfoGPS Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' True yields "IS NOT NULL" (rows with GPS data) and False yields "IS  NULL" (rows
				' without).
				sb.AppendFormat(" P.INFO_GPS IS {0} NULL  ", IIf(Filtro.InfoGPS.Value, "NOT", ""))
			End If
			If Not Filtro.Ativo Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("" & vbTab & "P.ATIVO = @Ativo ")
				oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
			End If
			If Not Filtro.CodCidade Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("" & vbTab & "P.COD_CIDADE = @CodCidade ")
				oCmd.Parameters.AddWithValue("@CodCidade", Filtro.CodCidade.Value)
			End If
			If Not Filtro.CodEstado Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' The state and country filters are written as subqueries on COD_CIDADE, so the
				' main query needs no join and can be combined with the city filter.
				sb.Append("" & vbTab & "P.COD_CIDADE IN (SELECT COD_CIDADE FROM CIDADES WHERE COD_ESTADO =  @CodEstado ) ")
				oCmd.Parameters.AddWithValue("@CodEstado", Filtro.CodEstado.Value)
			End If
			If Not Filtro.CodPais Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("" & vbTab & "P.COD_CIDADE IN (SELECT COD_CIDADE FROM CIDADES C INNER JOIN ESTADOS E ON C.COD_ESTADO = E.COD_ESTADO WHERE E.COD_PAIS =  @CodPais ) ")
				oCmd.Parameters.AddWithValue("@CodPais", Filtro.CodPais.Value)
			End If
		End If
	End Sub
	''' <summary>
	''' Returns the shared column list and FROM clause used by CarregaArray, Carrega and CarregaAK1.
	''' It ends without a WHERE so callers can append one. Every column that CarregaDR reads by name
	''' must stay in this list.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New Text.StringBuilder
		sb.Append("SELECT" & vbTab & "P.COD_BAIRRO ")
		sb.Append("" & vbTab & ",P.COD_REFERENCIA ")
		sb.Append("" & vbTab & ",P.COD_CIDADE ")
		sb.Append("" & vbTab & ",P.ENDERECO ")
		sb.Append("" & vbTab & ",P.NOME ")
		sb.Append("" & vbTab & ",P.NUMERAL ")
		sb.Append("" & vbTab & ",P.INFO_GPS ")
		sb.Append("" & vbTab & ",P.ATIVO ")
		' The row version is cast to INT and aliased TSTAMP, which is the form CarregaDR stores
		' and Salva compares.
		sb.Append("" & vbTab & ",CAST(P.TSTAMP AS INT) AS [TSTAMP] ")
		sb.Append("FROM" & vbTab & "REFERENCIAS P ")
		Return sb.ToString
	End Function
	''' <summary>
	''' Copies one reader row into obj's fields by column name. NULL integer and boolean columns
	''' become Nothing, while NULL text columns become String.Empty, which matches
	''' ParametrosSqlCommand writing an empty string back as NULL.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOReferencia)
		If Not oDR.Item("ATIVO") Is System.DBNull.Value Then
			obj._Ativo = CType(oDR.Item("ATIVO"), Boolean?)
		Else : obj._Ativo = Nothing
		End If
		If Not oDR.Item("COD_REFERENCIA") Is System.DBNull.Value Then
			obj._CodReferencia = CType(oDR.Item("COD_REFERENCIA"), Integer?)
		Else : obj._CodReferencia = Nothing
		End If
		If Not oDR.Item("COD_CIDADE") Is System.DBNull.Value Then
			obj._CodCidade = CType(oDR.Item("COD_CIDADE"), Integer?)
		Else : obj._CodCidade = Nothing
		End If
		If Not oDR.Item("ENDERECO") Is System.DBNull.Value Then
			obj._Endereco = CStr(oDR.Item("ENDERECO"))
		Else : obj._Endereco = String.Empty
		End If
		If Not oDR.Item("NOME") Is System.DBNull.Value Then
			obj._Nome = CStr(oDR.Item("NOME"))
		Else : obj._Nome = String.Empty
		End If
		If Not oDR.Item("NUMERAL") Is System.DBNull.Value Then
			obj._Numeral = CStr(oDR.Item("NUMERAL"))
		Else : obj._Numeral = String.Empty
		End If
		If Not oDR.Item("COD_BAIRRO") Is System.DBNull.Value Then
			obj._CodBairro = CType(oDR.Item("COD_BAIRRO"), Integer?)
		Else : obj._CodBairro = Nothing
		End If
		If Not oDR.Item("TSTAMP") Is System.DBNull.Value Then
			obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer?)
		Else : obj._Tstamp = Nothing
		End If
		If Not oDR.Item("INFO_GPS") Is System.DBNull.Value Then
			' INFO_GPS is stored as text and rebuilt into a BOInfoGPS object here; UpdateGPS and
			' ParametrosSqlCommand write it with the matching Serialize.
			obj._InfoGPS = BOInfoGPS.Deserialize(CStr(oDR.Item("INFO_GPS")))
		Else
			obj._InfoGPS = Nothing
        End If
    End Sub
	''' <summary>
	''' Inserts obj when _CodReferencia is Nothing and otherwise updates it with the row-version
	''' check. Afterwards obj holds the new key (on insert) and the stored TSTAMP. A zero-row update
	''' is reported as a "data changed" error.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOReferencia, Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlClient.SqlConnection = Nothing

		Dim sb As Text.StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim bTransAberta As Boolean
		' Taken before anything runs, so the Finally block can tell a failed insert from a failed
		' update even after _CodReferencia has been set by the identity read.
		Dim bInsert As Boolean = Not obj._CodReferencia.HasValue

		'********************************************************
		'Se não houver transação, abre conexão e inicia transação
		'********************************************************
		If Trans Is Nothing Then
			bTransAberta = False
			Try
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREFERENCIASSingular")), ex)
			End Try
        Else
            ' bTransAberta True means the transaction belongs to the caller, so this method never
            ' commits, rolls back, disposes it or releases its connection.
            bTransAberta = True
            oConn = DirectCast(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            ' Its own transaction keeps the write and the identity and TSTAMP reads as one unit,
            ' committed only after all of them succeed.
            If Not bTransAberta Then Trans = oConn.BeginTransaction()

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)

                sb = New Text.StringBuilder
                With oCmd
                    '***************************************
                    'Configura a string de INSERT ou UPDATE
                    '***************************************
                    If obj._CodReferencia Is Nothing Then
                        'INSERT
                        sb.Append("INSERT INTO REFERENCIAS( ")
                        sb.Append("" & vbTab & "COD_BAIRRO ")
                        sb.Append("" & vbTab & ",COD_CIDADE ")
                        sb.Append("" & vbTab & ",ENDERECO ")
                        sb.Append("" & vbTab & ",NOME ")
                        sb.Append("" & vbTab & ",NUMERAL ")
                        sb.Append("" & vbTab & ",INFO_GPS ")
                        sb.Append("" & vbTab & ",ATIVO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("" & vbTab & "@COD_BAIRRO ")
                        sb.Append("" & vbTab & ",@COD_CIDADE ")
                        sb.Append("" & vbTab & ",@ENDERECO ")
                        sb.Append("" & vbTab & ",@NOME ")
                        sb.Append("" & vbTab & ",@NUMERAL ")
                        sb.Append("" & vbTab & ",@INFO_GPS ")
                        sb.Append("" & vbTab & ",@ATIVO ")
                        sb.Append(") ")
                    Else
                        'UPDATE
                        sb.Append("UPDATE REFERENCIAS SET ")
                        sb.Append("" & vbTab & "COD_BAIRRO = @COD_BAIRRO ")
                        sb.Append("" & vbTab & ",COD_CIDADE = @COD_CIDADE ")
                        sb.Append("" & vbTab & ",ENDERECO = @ENDERECO ")
                        sb.Append("" & vbTab & ",NOME = @NOME ")
                        sb.Append("" & vbTab & ",NUMERAL = @NUMERAL ")
                        sb.Append("" & vbTab & ",INFO_GPS = @INFO_GPS ")
                        sb.Append("" & vbTab & ",ATIVO = @ATIVO ")
                        sb.Append("WHERE" & vbTab & "COD_REFERENCIA = @COD_REFERENCIA ")
                        ' Optimistic concurrency check. SqlSelect hands TSTAMP out as an INT, and
                        ' here it is compared in that form with the stored row
                        ' version. If the row was changed or deleted since it was loaded, nothing
                        ' matches and zero rows are affected.
                        sb.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        ' Added before ParametrosSqlCommand, which appends the remaining
                        ' parameters, including @COD_REFERENCIA for this UPDATE.
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ParametrosSqlCommand(oCmd, obj)

                    .CommandText = sb.ToString
                    If .ExecuteNonQuery = 0 Then
                        ' Only a rollback of this method's own transaction happens here; a
                        ' caller's transaction is left for the caller to decide on.
                        oEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabREFERENCIASSingular")))
                        If Not bTransAberta Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try skips the commit below but still runs the Finally block, and
                        ' the check after End Try then throws this exception.
                        Exit Try
                    End If

                    If obj._CodReferencia Is Nothing Then
                        oCmd.Parameters.Clear()
                        ' @@IDENTITY is read on the same connection and transaction right after
                        ' the INSERT, so it returns the key generated for this session.
                        oCmd.CommandText = "SELECT @@IDENTITY"
                        obj._CodReferencia = CInt(oCmd.ExecuteScalar)
                    End If
                    ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                    ' current value.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM REFERENCIAS WHERE COD_REFERENCIA = @COD_REFERENCIA"
                    oCmd.Parameters.AddWithValue("@COD_REFERENCIA", obj._CodReferencia.Value)
                    obj._Tstamp = CInt(oCmd.ExecuteScalar)
                End With
            End Using
            'Faz o commit da transação se não foi aberta do lado de fora
            If Not bTransAberta Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch SqlEx As SqlClient.SqlException
            ' Either duplicate-key number is reported as a repeated NOME and COD_CIDADE pair; any
            ' other SQL error gets the generic save message.
            If SqlEx.Number = SQL_CHAVE_DUPLICADA Or SqlEx.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabREFERENCIASSingular"), String.Format("{0} {1} e {2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmReferenciasColNOME"), ML.Valor("frmReferenciasColCOD_CIDADE"))), SqlEx)
            Else
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabREFERENCIASSingular")), SqlEx)
            End If
            If Not bTransAberta AndAlso Trans IsNot Nothing Then
                ' A transaction whose Connection is Nothing has already been completed, so
                ' Rollback is called only when it is still active.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oEx
        Catch ex As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabREFERENCIASSingular")), ex)
            If Not bTransAberta AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oEx
        Finally
            ' A failed insert clears the key it may have been given, so obj still looks new and a
            ' retry inserts again instead of updating a row that was rolled back.
            If bInsert AndAlso oEx IsNot Nothing Then obj._CodReferencia = Nothing
            If Not bTransAberta Then DBControl.ReleaseDBConnection(oConn)
        End Try


        'Se encontrou erro, dispara exceção
        If Not oEx Is Nothing Then Throw oEx
    End Sub
	''' <summary>
	''' Deletes the row with obj's key. Without an outer transaction it commits on its own. A
	''' Nothing _CodReferencia makes .Value throw, and that error reaches the general catch and is
	''' reported as a removal error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOReferencia, Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sb As Text.StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim bTransAberta As Boolean

		If Trans Is Nothing Then
			bTransAberta = False
			Try
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREFERENCIASSingular")), ex)
			End Try
		Else
			bTransAberta = True
			oConn = DirectCast(Trans.Connection, SqlClient.SqlConnection)
		End If
		Try
			' The DELETE runs in a transaction of its own when the caller supplied none, so it can
			' be rolled back on failure.
			If Not bTransAberta Then Trans = oConn.BeginTransaction

			Using oCmd As New SqlClient.SqlCommand
				oCmd.Connection = oConn
				oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)

				With oCmd
					sb = New Text.StringBuilder

					sb.Append("DELETE FROM REFERENCIAS ")
					sb.Append("WHERE" & vbTab & "COD_REFERENCIA = @COD_REFERENCIA ")
					.Parameters.AddWithValue("@COD_REFERENCIA", obj._CodReferencia.Value)

					.CommandText = sb.ToString
					.ExecuteNonQuery()
					.CommandText = sb.ToString
					.ExecuteNonQuery()
				End With
			End Using

			'Faz o commit da transação se não foi aberta do lado de fora
			If Not bTransAberta Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch sqlEx As SqlClient.SqlException
			' A dependency error number gets its own message, separate from other SQL failures.
			If sqlEx.Number = SQL_POSSUI_DEPENDENCIAS Then
				oEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabREFERENCIASSingular")), sqlEx)
			Else
				oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabREFERENCIASSingular")), sqlEx)
			End If
			' Only a transaction opened here is rolled back and disposed; with a caller's
			' transaction, the wrapped exception thrown below is the signal to roll back.
			If Not bTransAberta AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabREFERENCIASSingular")), ex)
			If Not bTransAberta AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		'Libera a conexão se abriu nessa rotina
		If Not bTransAberta Then DBControl.ReleaseDBConnection(oConn)

		'Se encontrou erro, dispara exceção
		If Not oEx Is Nothing Then Throw oEx
	End Sub
	''' <summary>
	''' Writes only the INFO_GPS column of the row with key CodBase. There is no TSTAMP check and no
	''' row-count check, so an unknown key updates nothing and raises no error.
	''' </summary>
	Public Shared Sub UpdateGPS(ByVal CodBase As Integer, ByVal info As BOInfoGPS, Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sb As Text.StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim bTransAberta As Boolean

		If Trans Is Nothing Then
			bTransAberta = False
			Try
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREFERENCIASSingular")), ex)
			End Try
		Else
			bTransAberta = True
			oConn = DirectCast(Trans.Connection, SqlClient.SqlConnection)
		End If
		Try
			If Not bTransAberta Then Trans = oConn.BeginTransaction

			Using oCmd As New SqlClient.SqlCommand
				oCmd.Connection = oConn
				oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)

				sb = New Text.StringBuilder

				sb.Append("UPDATE REFERENCIAS ")
				sb.Append(" SET INFO_GPS=@INFO_GPS ")
				sb.Append(" WHERE COD_REFERENCIA = @COD_REFERENCIA ")
				' Serialized with BOInfoGPS.Serialize so that CarregaDR can read it back with
				' Deserialize.
				oCmd.Parameters.AddWithValue("@INFO_GPS", BOInfoGPS.Serialize(info))
				oCmd.Parameters.AddWithValue("@COD_REFERENCIA", CodBase)

				oCmd.CommandText = sb.ToString
				oCmd.ExecuteNonQuery()

			End Using

			'Faz o commit da transação se não foi aberta do lado de fora
			If Not bTransAberta Then
				' Committed only when this method opened the transaction; with a caller's
				' transaction the update stays pending until the caller commits.
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch sqlEx As SqlClient.SqlException
			If sqlEx.Number = SQL_POSSUI_DEPENDENCIAS Then
				oEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabREFERENCIASSingular")), sqlEx)
			Else
				oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabREFERENCIASSingular")), sqlEx)
			End If
			If Not bTransAberta AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabREFERENCIASSingular")), ex)
			If Not bTransAberta AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		'Libera a conexão se abriu nessa rotina
		If Not bTransAberta Then DBControl.ReleaseDBConnection(oConn)

		'Se encontrou erro, dispara exceção
		If Not oEx Is Nothing Then Throw oEx
	End Sub

	Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOReferencia)
		With oCmd
		'Insere parâmetros
		If Not obj._CodReferencia Is Nothing Then .Parameters.AddWithValue("@COD_REFERENCIA", obj._CodReferencia.Value)
		If Not obj._CodBairro Is Nothing Then .Parameters.AddWithValue("@COD_BAIRRO", obj._CodBairro.Value) Else .Parameters.Add("@COD_BAIRRO", SqlDbType.Int) : .Parameters("@COD_BAIRRO").Value = System.DBNull.Value
		If Not obj._CodCidade Is Nothing Then .Parameters.AddWithValue("@COD_CIDADE", obj._CodCidade.Value) Else .Parameters.Add("@COD_CIDADE", SqlDbType.Int) : .Parameters("@COD_CIDADE").Value = System.DBNull.Value
		' An empty string is stored as NULL, not as an empty value; CarregaDR turns that NULL back
		' into String.Empty, so a save and load round trip keeps the same object value.
		If obj._Endereco <> String.Empty Then .Parameters.AddWithValue("@ENDERECO", obj._Endereco) Else .Parameters.Add("@ENDERECO", SqlDbType.VarChar) : .Parameters("@ENDERECO").Value = System.DBNull.Value
		If obj._Nome <> String.Empty Then .Parameters.AddWithValue("@NOME", obj._Nome) Else .Parameters.Add("@NOME", SqlDbType.VarChar) : .Parameters("@NOME").Value = System.DBNull.Value
		If obj._Numeral <> String.Empty Then .Parameters.AddWithValue("@NUMERAL", obj._Numeral) Else .Parameters.Add("@NUMERAL", SqlDbType.VarChar) : .Parameters("@NUMERAL").Value = System.DBNull.Value
		' GPS data is stored as the serialized text and as a VarChar NULL when absent, the form
		' that the InfoGPS filter in MontaFiltros tests with IS NULL.
		If Not obj._InfoGPS Is Nothing Then .Parameters.AddWithValue("@INFO_GPS", BOInfoGPS.Serialize(obj._InfoGPS)) Else .Parameters.Add("@INFO_GPS",SqlDbType.VarChar) : .Parameters("@INFO_GPS").Value = System.DBNull.Value
		If Not obj._Ativo Is Nothing Then .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value) Else .Parameters.Add("@ATIVO",SqlDbType.Bit) : .Parameters("@ATIVO").Value = System.DBNull.Value
		End With
    End Sub
End Class
