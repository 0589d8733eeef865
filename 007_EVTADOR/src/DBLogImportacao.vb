' Reads and writes rows of the LOGS_IMPORTACAO table for BOLogImportacao objects through shared
' methods, and each public method takes an optional transaction. Each public method follows one
' pattern. It borrows the transaction's connection or gets a fresh one from DBControl, builds SQL
' in a StringBuilder with bound parameters, runs it, and hands the connection back only when it
' fetched the connection itself. Reads share three helpers: SqlSelect for the column list,
' CarregaDR to copy a reader row into an object, and MontaFiltros to turn a FiltroLogImportacao
' into WHERE conditions on alias P. Salva and Remove open and end their own transaction when none
' is given, and failures reach the caller as an ApplicationException wrapping the cause.
Imports System.Text
Imports System.Data.SqlClient

Public Class DBLogImportacao

	Friend BOLogImportacao As Object

	''' <summary>
	''' Loads the row matching all four alternate-key values into obj and returns True, or returns
	''' False with obj untouched when no row matches. Every key must have a value, because reading
	''' .Value on an empty Nullable throws inside the Try and comes back as the wrapped load error.
	''' The Boolean result is returned typed as Object.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOLogImportacao, CodSingular as Nullable(Of Integer), CodUnidade as Nullable(Of Integer), DataHora as Nullable(Of Date), MesAno as Nullable(Of Date), Optional ByVal Trans As Object = Nothing) As Object
		Dim oConn As SqlConnection = Nothing
		Dim sb As StringBuilder
		' Errors raised after the connection is obtained are stored here and thrown only after the
		' connection has been released below.
		Dim oExption As ApplicationException = Nothing
		Dim oDr As SqlDataReader = Nothing
		Dim bRet As Boolean = False

		' With no transaction, a connection is fetched here and must be released at the end. With
		' a transaction, its connection is borrowed and left open for the caller. Trans is typed
		' Object, so Connection is resolved at run time.
		If Trans Is Nothing Then
			Try
				' A failure to connect is thrown at once, since nothing has been acquired yet that
				' would need releasing.
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch e As Exception
				Throw New ApplicationException("LogImportacao: Erro durante a conexão com o banco de dados. ", e)
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlCommand

				sb = New StringBuilder
				' SqlSelect already ends with the FROM clause and alias, so the key conditions
				' follow it directly.
				sb.Append(SqlSelect)

				sb.Append("WHERE  COD_SINGULAR = @COD_SINGULAR ")
				oCmd.Parameters.AddWithValue("@COD_SINGULAR", CodSingular.Value)
				sb.Append("AND  COD_UNIDADE = @COD_UNIDADE ")
				oCmd.Parameters.AddWithValue("@COD_UNIDADE", CodUnidade.Value)
				sb.Append("AND  DATA_HORA = @DATA_HORA ")
				oCmd.Parameters.AddWithValue("@DATA_HORA", DataHora.Value)
				sb.Append("AND  MES_ANO = @MES_ANO ")
				oCmd.Parameters.AddWithValue("@MES_ANO", MesAno.Value)

				oCmd.CommandText = sb.ToString
				oCmd.Connection = oConn

				' A command on a connection with an open transaction has to be enlisted in it, so
				' the transaction is attached whenever one was passed.
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				oDr = oCmd.ExecuteReader()
				If oDr.Read() Then
					bRet = True
					CarregaDR(oDr, obj)
				End If
				' Closing the reader frees the connection for further commands. oDr is cleared so
				' a later failure does not try to close it again.
				oDr.Close()
				oDr = Nothing
			End Using
		Catch ex As Exception
			' If the failure happened mid-read the reader is still open, and closing it here lets
			' the connection be released or reused.
			DBControl.FechaDataReader(oDr)
			oExption = New ApplicationException("Erro durante a carga do LogImportacao. ", ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not oExption Is Nothing Then
			Throw oExption
		End If

		Return bRet
	End Function

	''' <summary>
	''' Fills oList with one item per log row, labelled by its four key fields, leaving out the CODs
	''' listed in oExceptionList. A positive nMaxReg caps the count. The list is cleared only after
	''' the query executes, so a query that fails to execute leaves the previous items in place.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro as FiltroLogImportacao, oExceptionList as Object, Optional nMaxReg as Integer = 0, Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExption As ApplicationException = Nothing
		Dim oDr As SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch e As Exception
				Throw New ApplicationException("LogImportacao: Erro durante a conexão com o banco de dados. ", e)
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlCommand
				sb = New StringBuilder
				sb.Append("SELECT	")
				If nMaxReg > 0 Then
					' TOP is placed between SELECT and the column list; nMaxReg = 50 gives "SELECT
					' TOP 50 COD, ...".
					sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				' Column 1 is a label joining COD_SINGULAR, COD_UNIDADE, DATA_HORA and MES_ANO
				' with " - ". Style 120 renders each date as yyyy-mm-dd hh:mi:ss in 19 characters.
				' A NULL DATA_HORA becomes an empty piece, so singular 5 and unit 12 give "5 - 12
				' -  - " followed by the MES_ANO text.
				sb.Append("COD, CAST(COD_SINGULAR AS VARCHAR(11)) + ' - ' + CAST(COD_UNIDADE AS VARCHAR(11)) + ' - ' + ISNULL(CONVERT(VARCHAR(19), DATA_HORA, 120), '') + ' - ' + CONVERT(VARCHAR(19), MES_ANO, 120) ")
				sb.Append("FROM	LOGS_IMPORTACAO AS P ")
				' MontaFiltros sets bWhere when it writes WHERE, so the exclusion clause below
				' knows whether to open with WHERE or join with AND.
				MontaFiltros(Filtro, sb, oCmd, bWhere)
				If Not oExceptionList Is Nothing Then
					' Items is reached late-bound; each entry is read as a SyleNia.ListItem and
					' only its Value is used.
					If oExceptionList.Items.Count > 0 Then
						If Not bWhere Then
							sb.Append(" WHERE ")
							bWhere = True
						Else
							sb.Append(" AND ")
						End If
						' Each excluded item gets its own parameter @EXC0, @EXC1 and so on, bound
						' to its Value, so three items yield "COD NOT IN ( @EXC0,@EXC1,@EXC2 )". A
						' missing or empty list adds no clause at all, which keeps an empty NOT IN
						' () out of the SQL.
						sb.Append(" COD NOT IN ( ")
						Dim csv As New StringBuilder
						Dim nExc As Integer = 0

						For Each item As SyleNia.ListItem In oExceptionList.Items
							If csv.Length > 0 Then
								csv.Append(",")
							End If
							csv.Append("@EXC" & nExc.ToString)
							oCmd.Parameters.AddWithValue("@EXC" & nExc.ToString, item.Value)
							nExc += 1
						Next

						sb.Append(csv.ToString)
						sb.Append(" ) ")
					End If
				End If
				' Sorts by the second select-list column, the composed label, so items come out in
				' label text order rather than numeric key order.
				sb.Append("ORDER BY 2 ")

				oCmd.CommandText = sb.ToString
				oCmd.Connection = oConn

				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				oDr = oCmd.ExecuteReader()
				
				' The clear happens only after ExecuteReader succeeded, so the old items survive a
				' query that cannot run.
				oList.Items.Clear

				' The label from column 1 is passed first and the COD from column 0 second, with
				' both converted to String for the ListItem constructor.
				While oDr.Read()
					oList.Items.Add( _
						new SyleNia.ListItem(CType(oDr(1),String), CType(oDr(0),String)) _
					)
				End While
				oDr.Close()
				oDr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDr)
			oExption = New ApplicationException("Erro durante a carga do LogImportacao. ", ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not oExption Is Nothing Then
			Throw oExption
		End If
	End Sub

	''' <summary>
	''' Inserts obj when _Cod has no value, and otherwise updates the row with that COD, writing all
	''' twelve data columns either way. Without Trans, the work runs in a transaction that is
	''' opened, committed or rolled back here. With Trans, the caller owns commit and rollback.
	''' After an insert, obj._Cod holds the new identity; a failed insert resets it so obj still
	''' reads as unsaved.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOLogImportacao, Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExption As ApplicationException = Nothing

		' Nothing converts to False for a Boolean, so the flag stays False unless the insert
		' branch sets it.
		Dim bIsInsert As Boolean = Nothing

		' bTransBegin is True when the caller supplied the transaction. It decides who commits,
		' rolls back and releases the connection in every exit path below.
		Dim bTransBegin As Boolean
		If Trans Is Nothing Then
			bTransBegin = False
			Try
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch e As Exception
				Throw New ApplicationException("LogImportacao: Erro durante a conexão com o banco de dados. ", e)
			End Try
		Else
			bTransBegin = True
			oConn = Trans.Connection
		End If

		Try
			' A local transaction makes the write and the identity lookup after it a single unit.
			If Not bTransBegin Then Trans = oConn.BeginTransaction

			Using oCmd As New SqlCommand
				oCmd.Connection = oConn
				oCmd.Transaction = Trans

				sb = New StringBuilder

				With oCmd

					If Not obj._Cod.HasValue Then
						bIsInsert = True
						sb.Append("INSERT INTO LOGS_IMPORTACAO( ")
						sb.Append("	COD_SINGULAR ")
						sb.Append("	,COD_UNIDADE ")
						sb.Append("	,COD_USUARIO ")
						sb.Append("	,DATA_HORA ")
						sb.Append("	,MES_ANO ")
						sb.Append("	,NOME_ARQUIVO ")
						sb.Append("	,QTDE_ATUALIZADOS ")
						sb.Append("	,QTDE_ERRO ")
						sb.Append("	,QTDE_EXCLUIDOS ")
						sb.Append("	,QTDE_INCLUIDOS ")
						sb.Append("	,QTDE_LIDOS ")
						sb.Append("	,QTDE_TOTAL ")
						sb.Append(") VALUES ( ")
						sb.Append("	@COD_SINGULAR ")
						sb.Append("	,@COD_UNIDADE ")
						sb.Append("	,@COD_USUARIO ")
						sb.Append("	,@DATA_HORA ")
						sb.Append("	,@MES_ANO ")
						sb.Append("	,@NOME_ARQUIVO ")
						sb.Append("	,@QTDE_ATUALIZADOS ")
						sb.Append("	,@QTDE_ERRO ")
						sb.Append("	,@QTDE_EXCLUIDOS ")
						sb.Append("	,@QTDE_INCLUIDOS ")
						sb.Append("	,@QTDE_LIDOS ")
						sb.Append("	,@QTDE_TOTAL ")
						sb.Append(") ")
					Else
						sb.Append("UPDATE LOGS_IMPORTACAO SET ")
						sb.Append("	COD_SINGULAR = @COD_SINGULAR ")
						sb.Append("	,COD_UNIDADE = @COD_UNIDADE ")
						sb.Append("	,COD_USUARIO = @COD_USUARIO ")
						sb.Append("	,DATA_HORA = @DATA_HORA ")
						sb.Append("	,MES_ANO = @MES_ANO ")
						sb.Append("	,NOME_ARQUIVO = @NOME_ARQUIVO ")
						sb.Append("	,QTDE_ATUALIZADOS = @QTDE_ATUALIZADOS ")
						sb.Append("	,QTDE_ERRO = @QTDE_ERRO ")
						sb.Append("	,QTDE_EXCLUIDOS = @QTDE_EXCLUIDOS ")
						sb.Append("	,QTDE_INCLUIDOS = @QTDE_INCLUIDOS ")
						sb.Append("	,QTDE_LIDOS = @QTDE_LIDOS ")
						sb.Append("	,QTDE_TOTAL = @QTDE_TOTAL ")
						sb.Append("WHERE	COD = @COD ")
						' @COD is bound only for the update; the insert leaves the key to the
						' database and reads it back afterwards.
						.Parameters.AddWithValue("@COD", obj._Cod.Value)
					End If

					' Each nullable field is bound either as its value or as DBNull. The explicit
					' SqlDbType gives the NULL parameter a fixed type.
					If obj._CodSingular.HasValue Then
						.Parameters.AddWithValue("@COD_SINGULAR", obj._CodSingular.Value)
					Else
						.Parameters.Add("@COD_SINGULAR", SqlDbType.Int)
						.Parameters("@COD_SINGULAR").Value = DBNull.Value
					End If
					If obj._CodUnidade.HasValue Then
						.Parameters.AddWithValue("@COD_UNIDADE", obj._CodUnidade.Value)
					Else
						.Parameters.Add("@COD_UNIDADE", SqlDbType.Int)
						.Parameters("@COD_UNIDADE").Value = DBNull.Value
					End If
					If obj._CodUsuario.HasValue Then
						.Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
					Else
						.Parameters.Add("@COD_USUARIO", SqlDbType.Int)
						.Parameters("@COD_USUARIO").Value = DBNull.Value
					End If
					If obj._DataHora.HasValue Then
						.Parameters.AddWithValue("@DATA_HORA", obj._DataHora.Value)
					Else
						.Parameters.Add("@DATA_HORA", SqlDbType.DateTime)
						.Parameters("@DATA_HORA").Value = DBNull.Value
					End If
					If obj._MesAno.HasValue Then
						.Parameters.AddWithValue("@MES_ANO", obj._MesAno.Value)
					Else
						.Parameters.Add("@MES_ANO", SqlDbType.DateTime)
						.Parameters("@MES_ANO").Value = DBNull.Value
					End If
					' In VB an empty string and Nothing compare equal, so both are stored as NULL.
					' CarregaDR maps NULL back to String.Empty, so the value round-trips.
					If obj._NomeArquivo = String.Empty Then
						.Parameters.Add("@NOME_ARQUIVO", SqlDbType.VarChar)
						.Parameters("@NOME_ARQUIVO").Value = DBNull.Value
					Else
						.Parameters.AddWithValue("@NOME_ARQUIVO", obj._NomeArquivo)
					End If
					If obj._QtdeAtualizados.HasValue Then
						.Parameters.AddWithValue("@QTDE_ATUALIZADOS", obj._QtdeAtualizados.Value)
					Else
						.Parameters.Add("@QTDE_ATUALIZADOS", SqlDbType.Int)
						.Parameters("@QTDE_ATUALIZADOS").Value = DBNull.Value
					End If
					If obj._QtdeErro.HasValue Then
						.Parameters.AddWithValue("@QTDE_ERRO", obj._QtdeErro.Value)
					Else
						.Parameters.Add("@QTDE_ERRO", SqlDbType.Int)
						.Parameters("@QTDE_ERRO").Value = DBNull.Value
					End If
					If obj._QtdeExcluidos.HasValue Then
						.Parameters.AddWithValue("@QTDE_EXCLUIDOS", obj._QtdeExcluidos.Value)
					Else
						.Parameters.Add("@QTDE_EXCLUIDOS", SqlDbType.Int)
						.Parameters("@QTDE_EXCLUIDOS").Value = DBNull.Value
					End If
					If obj._QtdeIncluidos.HasValue Then
						.Parameters.AddWithValue("@QTDE_INCLUIDOS", obj._QtdeIncluidos.Value)
					Else
						.Parameters.Add("@QTDE_INCLUIDOS", SqlDbType.Int)
						.Parameters("@QTDE_INCLUIDOS").Value = DBNull.Value
					End If
					If obj._QtdeLidos.HasValue Then
						.Parameters.AddWithValue("@QTDE_LIDOS", obj._QtdeLidos.Value)
					Else
						.Parameters.Add("@QTDE_LIDOS", SqlDbType.Int)
						.Parameters("@QTDE_LIDOS").Value = DBNull.Value
					End If
					If obj._QtdeTotal.HasValue Then
						.Parameters.AddWithValue("@QTDE_TOTAL", obj._QtdeTotal.Value)
					Else
						.Parameters.Add("@QTDE_TOTAL", SqlDbType.Int)
						.Parameters("@QTDE_TOTAL").Value = DBNull.Value
					End If
					.CommandText = sb.ToString

					' For an update, zero affected rows means no row with this COD was found,
					' which is reported as a change by another user. GoTo leaves the Try, but the
					' Finally still runs before the exception is thrown at fim.
					If .ExecuteNonQuery = 0 Then
						oExption = new ApplicationException("Este Log de Importacao foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
						If Not bTransBegin Then
							' Only a transaction opened here is rolled back; a caller's
							' transaction is left for the caller to end.
							Trans.Rollback
							Trans.Dispose
							Trans = Nothing
						End If
						GoTo fim
					End If
				End With

				' @@IDENTITY gives the last identity value produced in this connection's session,
				' read inside the same transaction right after the INSERT. The parameters are
				' cleared because this query uses none.
				If bIsInsert Then
					oCmd.Parameters.Clear
					oCmd.CommandText = "SELECT @@IDENTITY"
					obj._Cod = CType(oCmd.ExecuteScalar,Integer)
				End If

			End Using

			' A caller's transaction is never committed here, so the caller's later steps stay in
			' the same unit.
			If Not bTransBegin Then
				Trans.Commit
				Trans.Dispose
				Trans = Nothing
			End If

		Catch sqlex As SqlException
			' Duplicate-key errors become a message naming the alternate key (COD_SINGULAR,
			' COD_UNIDADE, DATA_HORA, MES_ANO). Any other SQL error gets the generic save message.
			If sqlex.Number = SQL_CHAVE_DUPLICADA Or sqlex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				oExption = New ApplicationException("Este Log de Importação já está cadastrado no sistema. Não pode haver repetição entre (COD_SINGULAR,COD_UNIDADE,DATA_HORA,MES_ANO)  ", sqlex)
			Else
				oExption = New ApplicationException("Erro durante a gravação do Log de Importação. ", sqlex)
			End If
			If Not bTransBegin AndAlso Trans IsNot Nothing Then
				' A transaction's Connection becomes Nothing once it has completed, so rollback is
				' attempted only while it is still live.
				If Trans.Connection IsNot Nothing Then Trans.Rollback
				Trans.Dispose
				Trans = Nothing
			End If
			' Throwing from the Catch still runs the Finally, so the identity reset and connection
			' release happen before the caller sees the error.
			Throw oExption

		Catch ex As Exception
			oExption = New ApplicationException("Erro durante a gravação do Log de Importação. ", ex)
			If Not bTransBegin AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback
				Trans.Dispose
				Trans = Nothing
			End If
			Throw oExption
		Finally
			' Runs on every exit path, including the GoTo. A failed insert clears the identity,
			' and a connection fetched here is released.
			If bIsInsert AndAlso oExption IsNot Nothing Then obj._Cod = Nothing
			If Not bTransBegin Then DBControl.ReleaseDBConnection(oConn)
		End Try

		' Reached by the zero-rows jump and by normal completion; only the jump carries an
		' exception to throw.
		fim:

		If Not oExption Is Nothing Then
			Throw oExption
		End If
	End Sub

	''' <summary>
	''' Deletes the row whose COD is obj._Cod, inside a local transaction when none is given; obj
	''' itself is not changed. A _Cod without a value throws inside the Try and is reported as a
	''' removal error after the rollback.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOLogImportacao, optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExption As ApplicationException = Nothing


		Dim bTransBegin As Boolean
		If Trans Is Nothing Then
			bTransBegin = False
			Try
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch e As Exception
				Throw New ApplicationException("LogImportacao: Erro durante a conexão com o banco de dados. ", e)
			End Try
		Else
			bTransBegin = True
			oConn = Trans.Connection
		End If

		Try
			If Not bTransBegin Then Trans = oConn.BeginTransaction

			Using oCmd As New SqlCommand
				oCmd.Connection = oConn
				oCmd.Transaction = Trans
				With oCmd
					sb = New StringBuilder
					sb.Append("DELETE FROM LOGS_IMPORTACAO ")
					sb.Append("WHERE	COD = @COD ")
					.Parameters.AddWithValue("@COD", obj._Cod.Value)

					.CommandText = sb.ToString
					' The affected-row count is not examined, so removing a COD that no longer
					' exists completes without error.
					.ExecuteNonQuery()
				End With
			End Using

			If Not bTransBegin Then
				Trans.Commit
				Trans.Dispose
				Trans = Nothing
			End If
		Catch sqlex As SqlException
			' A dependency violation gets its own message. The exception is stored rather than
			' thrown, so the connection can be released first.
			If sqlex.Number = SQL_POSSUI_DEPENDENCIAS Then
				oExption = New ApplicationException("Este Log de Importação não pode ser removido porque outros objetos dependem dele.", sqlex)
			Else
				oExption = New ApplicationException("Erro durante a remoção do Log de Importação. ", sqlex)
			End If
			If Not bTransBegin AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback
				Trans.Dispose
				Trans = Nothing
			End If
		Catch ex As Exception
			oExption = New ApplicationException("Erro durante a remoção do Log de Importação. ", ex)
			If Not bTransBegin AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback
				Trans.Dispose
				Trans = Nothing
			End If
		End Try

		' This runs after both success and failure, because the Catch blocks store the error
		' instead of throwing it.
		If Not bTransBegin Then DBControl.ReleaseDBConnection(oConn)

		If Not oExption Is Nothing Then
			Throw oExption
		End If
	End Sub

	''' <summary>
	''' Returns one row per distinct month found in MES_ANO, as text in a single column named
	''' MES_ANO.
	''' </summary>
	Public Shared Function CarregaDTComboMesAno(optional ByVal Trans As Object = Nothing) As DataTable
		Dim oConn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExption As ApplicationException = Nothing
		Dim oDt As New DataTable

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch e As Exception
				Throw New ApplicationException("LogImportacao: Erro durante a conexão com o banco de dados. ", e)
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlCommand
				sb = New StringBuilder
				sb.Append(" SELECT ")
				' Style 103 renders dd/mm/yyyy in 10 characters, and SUBSTRING from position 4 for
				' 7 characters keeps mm/yyyy. All dates in one month therefore collapse into one
				' DISTINCT row. There is no ORDER BY, so row order is up to the server.
				sb.Append("  DISTINCT SUBSTRING (CONVERT (VARCHAR (10), MES_ANO, 103), 4, 7) AS 'MES_ANO' ")
				sb.Append(" FROM LOGS_IMPORTACAO ")

				oCmd.CommandText = sb.ToString
				oCmd.Connection = oConn

				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				Dim oDa As New SqlDataAdapter(oCmd)
				' Fill builds the DataTable's columns from the result, so the table's shape
				' follows the select list.
				oDa.Fill(oDt)
				oDa.Dispose()
			End Using
		Catch ex As Exception
			' A failed fill is reported only after the connection is released, and no partial
			' table is returned.
			oExption = New ApplicationException("Erro durante a carga do data table do Log de Importacao. ", ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not oExption Is Nothing Then
			Throw oExption
		End If
		Return oDt
	End Function

	''' <summary>
	''' Returns, for each file name, the log row with the latest DATA_HORA, joined to its user and
	''' singular. MontaFiltros conditions apply to P, and a positive nMaxReg adds TOP.
	''' </summary>
	Public Shared Function CarregaDT(Filtro As FiltroLogImportacao, Optional nMaxReg as Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
		Dim oConn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExption As ApplicationException = Nothing
		Dim oDt As New DataTable
		Dim bWhere As Boolean = False

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch e As Exception
				Throw New ApplicationException("LogImportacao: Erro durante a conexão com o banco de dados. ", e)
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlCommand
				sb = New StringBuilder
				sb.Append(" SELECT ")
				If nMaxReg > 0 Then
					' Replace runs while the builder holds only " SELECT ", so the SELECT keywords
					' of the subqueries appended later are not touched. Moving it after those
					' appends would put TOP into each of them.
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If
				sb.Append("  SI.CODIGO ")
				sb.Append("	,SI.NOME ")
				sb.Append("	,P.NOME_ARQUIVO ")
				sb.Append("	,P.QTDE_ERRO ")
				sb.Append("	,P.QTDE_LIDOS ")
				sb.Append("	,P.QTDE_TOTAL ")
				sb.Append(" FROM	( ")
				' X finds each NOME_ARQUIVO's latest DATA_HORA, and the join back to T recovers
				' that row's COD. If two rows share a file name and that exact latest time, both
				' pass through. For example, file A logged at 10:00 and at 11:00 keeps only the
				' 11:00 row.
				sb.Append("     SELECT T.NOME_ARQUIVO, T.DATA_HORA, T.COD FROM(   ")
				sb.Append("             SELECT NOME_ARQUIVO, MAX(DATA_HORA) AS DATA_HORA ")
				sb.Append("             FROM LOGS_IMPORTACAO GROUP BY NOME_ARQUIVO) X ")
				sb.Append("     INNER JOIN LOGS_IMPORTACAO T ON X.NOME_ARQUIVO = T.NOME_ARQUIVO AND X.DATA_HORA = T.DATA_HORA) S ")
				sb.Append(" INNER JOIN LOGS_IMPORTACAO P ON P.COD = S.COD ")
				' The inner joins drop logs whose COD_USUARIO or COD_SINGULAR has no match, and
				' NULL codes never match.
				sb.Append(" INNER JOIN USUARIOS U ON U.COD_USUARIO = P.COD_USUARIO ")
				sb.Append(" INNER JOIN SINGULARES SI ON SI.COD_SINGULAR = P.COD_SINGULAR ")
				' Filters apply to P, which is already the latest row per file. They narrow the
				' result after that choice rather than selecting among a file's older rows.
				MontaFiltros(Filtro, sb, oCmd, bWhere)
				' With TOP, the rows kept are the first nMaxReg in SI.CODIGO order.
				sb.Append(" ORDER BY SI.CODIGO  ")

				oCmd.CommandText = sb.ToString
				oCmd.Connection = oConn

				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				Dim oDa As New SqlDataAdapter(oCmd)
				oDa.Fill(oDt)
				oDa.Dispose()
			End Using
		Catch ex As Exception
			oExption = New ApplicationException("Erro durante a carga do data table do Log de Importacao. ", ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not oExption Is Nothing Then
			Throw oExption
		End If
		Return oDt
	End Function

	''' <summary>
	''' Runs the same latest-row-per-file query as CarregaDT, with more columns renamed for display.
	''' It adds the user's LOGIN and DATA_HORA and sorts by SI.COD_EXTERNO.
	''' </summary>
	Public Shared Function CarregaDTConsulta(Filtro As FiltroLogImportacao, Optional nMaxReg as Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
		Dim oConn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExption As ApplicationException = Nothing
		Dim oDt As New DataTable
		Dim bWhere As Boolean = False

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch e As Exception
				Throw New ApplicationException("LogImportacao: Erro durante a conexão com o banco de dados. ", e)
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlCommand
				sb = New StringBuilder
				sb.Append(" SELECT ")
				If nMaxReg > 0 Then
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If
				' Uses the same mm/yyyy cut as CarregaDTComboMesAno, so these values read the same
				' as that method's entries.
				sb.Append(" SUBSTRING (CONVERT (VARCHAR (10), P.MES_ANO, 103), 4, 7) AS 'MES_ANO' ")
				sb.Append("  ,SI.COD_EXTERNO AS COD_SINGULAR")
				sb.Append("	,SI.NOME AS SINGULAR ")
				sb.Append("	,P.NOME_ARQUIVO ")
				sb.Append("	,P.QTDE_LIDOS AS LIDOS ")
				sb.Append("	,P.QTDE_INCLUIDOS AS INCLUIDOS ")
				sb.Append("	,P.QTDE_ATUALIZADOS AS ATUALIZADOS ")
				sb.Append("	,P.QTDE_EXCLUIDOS AS EXCLUIDOS ")
				sb.Append("	,P.QTDE_ERRO AS COM_ERRO")
				sb.Append("	,P.QTDE_TOTAL AS INCL_e_ATUAL ")
				sb.Append("	,U.LOGIN ")
				sb.Append("	,P.DATA_HORA ")
				sb.Append(" FROM	( ")
				sb.Append("     SELECT T.NOME_ARQUIVO, T.DATA_HORA, T.COD FROM(   ")
				sb.Append("             SELECT NOME_ARQUIVO, MAX(DATA_HORA) AS DATA_HORA ")
				sb.Append("             FROM LOGS_IMPORTACAO GROUP BY NOME_ARQUIVO) X ")
				sb.Append("     INNER JOIN LOGS_IMPORTACAO T ON X.NOME_ARQUIVO = T.NOME_ARQUIVO AND X.DATA_HORA = T.DATA_HORA) S ")
				sb.Append(" INNER JOIN LOGS_IMPORTACAO P ON P.COD = S.COD ")
				sb.Append(" INNER JOIN USUARIOS U ON U.COD_USUARIO = P.COD_USUARIO ")
				sb.Append(" INNER JOIN SINGULARES SI ON SI.COD_SINGULAR = P.COD_SINGULAR ")
				MontaFiltros(Filtro, sb, oCmd, bWhere)
				sb.Append(" ORDER BY SI.COD_EXTERNO  ")

				oCmd.CommandText = sb.ToString
				oCmd.Connection = oConn

				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				Dim oDa As New SqlDataAdapter(oCmd)
				oDa.Fill(oDt)
				oDa.Dispose()
			End Using
		Catch ex As Exception
			oExption = New ApplicationException("Erro durante a carga do data table do Log de Importacao. ", ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not oExption Is Nothing Then
			Throw oExption
		End If
		Return oDt
	End Function

	''' <summary>
	''' Returns each row passing the filter as a new BOLogImportacao, at most nMaxReg of them when
	''' nMaxReg is positive. No match yields an empty array.
	''' </summary>
	Public Shared Function CarregaArray(Filtro as FiltroLogImportacao, Optional nMaxReg as Integer = 0, Optional ByVal Trans As Object = Nothing) As BOLogImportacao()
		Dim oConn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExption As ApplicationException = Nothing
		Dim oDr as SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim arr as New System.Collections.ArrayList
		Dim obj As BOLogImportacao

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch e As Exception
				Throw New ApplicationException("LogImportacao: Erro durante a conexão com o banco de dados. ", e)
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlCommand
				sb = New StringBuilder
				sb.Append(SqlSelect)
				If nMaxReg > 0 Then
					' SqlSelect contains a single SELECT, so Replace inserts TOP exactly once.
					' There is no ORDER BY, so which rows TOP keeps is up to the server.
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If
				MontaFiltros(Filtro, sb, oCmd, bWhere)

				oCmd.CommandText = sb.ToString
				oCmd.Connection = oConn

				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				oDr = oCmd.ExecuteReader()
				Do While oDr.Read()
					' A fresh object per row is needed, because CarregaDR fills the instance in
					' place and the list keeps references.
					obj = New BOLogImportacao
					CarregaDR(oDr, obj)
					arr.Add(obj)
				Loop
				oDr.Close()
				oDr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDr)
			oExption = New ApplicationException("Erro durante a carga do array do Log de Importacao. ", ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not oExption Is Nothing Then
			Throw oExption
		End If

		' ToArray with the element type builds a typed BOLogImportacao array rather than an Object
		' array.
		Return CType(arr.ToArray(GetType(BOLogImportacao)),BOLogImportacao())
	End Function

	''' <summary>
	''' Copies the current reader row into obj by column name, so the reader must expose all
	''' thirteen SqlSelect columns. NULL becomes Nothing for the nullable fields and String.Empty
	''' for NOME_ARQUIVO. The caller's instance is filled in place.
	''' </summary>
	Protected Shared Sub CarregaDR(oDR As SqlDataReader, ByRef obj As BOLogImportacao)
		If oDR("COD") IsNot DBNull.Value Then obj._Cod = CType(oDR("COD"), Nullable(Of Integer)) Else obj._Cod = Nothing
		If oDR("COD_SINGULAR") IsNot DBNull.Value Then obj._CodSingular = CType(oDR("COD_SINGULAR"), Nullable(Of Integer)) Else obj._CodSingular = Nothing
		If oDR("COD_UNIDADE") IsNot DBNull.Value Then obj._CodUnidade = CType(oDR("COD_UNIDADE"), Nullable(Of Integer)) Else obj._CodUnidade = Nothing
		If oDR("COD_USUARIO") IsNot DBNull.Value Then obj._CodUsuario = CType(oDR("COD_USUARIO"), Nullable(Of Integer)) Else obj._CodUsuario = Nothing
		If oDR("DATA_HORA") IsNot DBNull.Value Then obj._DataHora = CType(oDR("DATA_HORA"), Nullable(Of Date)) Else obj._DataHora = Nothing
		If oDR("MES_ANO") IsNot DBNull.Value Then obj._MesAno = CType(oDR("MES_ANO"), Nullable(Of Date)) Else obj._MesAno = Nothing
		If oDR("NOME_ARQUIVO") IsNot DBNull.Value Then obj._NomeArquivo = CType(oDR("NOME_ARQUIVO"),String) Else obj._NomeArquivo = String.Empty
		If oDR("QTDE_ATUALIZADOS") IsNot DBNull.Value Then obj._QtdeAtualizados = CType(oDR("QTDE_ATUALIZADOS"), Nullable(Of Integer)) Else obj._QtdeAtualizados = Nothing
		If oDR("QTDE_ERRO") IsNot DBNull.Value Then obj._QtdeErro = CType(oDR("QTDE_ERRO"), Nullable(Of Integer)) Else obj._QtdeErro = Nothing
		If oDR("QTDE_EXCLUIDOS") IsNot DBNull.Value Then obj._QtdeExcluidos = CType(oDR("QTDE_EXCLUIDOS"), Nullable(Of Integer)) Else obj._QtdeExcluidos = Nothing
		If oDR("QTDE_INCLUIDOS") IsNot DBNull.Value Then obj._QtdeIncluidos = CType(oDR("QTDE_INCLUIDOS"), Nullable(Of Integer)) Else obj._QtdeIncluidos = Nothing
		If oDR("QTDE_LIDOS") IsNot DBNull.Value Then obj._QtdeLidos = CType(oDR("QTDE_LIDOS"), Nullable(Of Integer)) Else obj._QtdeLidos = Nothing
		If oDR("QTDE_TOTAL") IsNot DBNull.Value Then obj._QtdeTotal = CType(oDR("QTDE_TOTAL"), Nullable(Of Integer)) Else obj._QtdeTotal = Nothing
	End Sub

	''' <summary>
	''' Loads the row with primary key Cod into obj. It returns False and leaves obj unchanged when
	''' no row has that COD.
	''' </summary>
	Public Shared Function Carrega(ByRef obj as BOLogImportacao, Cod as Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim oConn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExption As ApplicationException = Nothing
		Dim oDr as SqlDataReader = Nothing
		Dim bRet As Boolean = False

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch e As Exception
				Throw New ApplicationException("LogImportacao: Erro durante a conexão com o banco de dados. ", e)
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			sb = New StringBuilder
			sb.Append(SqlSelect)
			sb.Append("WHERE  COD = @COD ")

			' The SQL is complete before the command is built, so the constructor takes the text
			' and the connection together.
			Using oCmd As New SqlCommand(sb.ToString, oConn)
				oCmd.Parameters.AddWithValue("@COD", Cod)
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				oDr = oCmd.ExecuteReader()
				If oDr.Read() Then
					bRet = True
					CarregaDR(oDr, obj)
				End If
				oDr.Close()
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDr)
			oExption = New ApplicationException("Erro durante a carga do Log de Importacao. ", ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not oExption Is Nothing Then
			Throw oExption
		End If

		Return bRet
	End Function

	Protected Shared Sub MontaFiltros(Filtro as FiltroLogImportacao, ByRef sb as StringBuilder, ByRef oCmd as SqlCommand, ByRef bWhere as Boolean)
		If Not Filtro is Nothing Then
			If Filtro.Cod.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD = @Cod ")
				oCmd.Parameters.AddWithValue("@Cod", Filtro.Cod.Value)
			End If
			If Filtro.CodI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD >= @CodI ")
				oCmd.Parameters.AddWithValue("@CodI", Filtro.CodI.Value)
			End If
			If Filtro.CodF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD <= @CodF ")
				oCmd.Parameters.AddWithValue("@CodF", Filtro.CodF.Value)
			End If
			' With bWhere False, CodSingular = 3 and QtdeErroI = 1 produce " WHERE P.COD_SINGULAR
			' = @CodSingular AND P.QTDE_ERRO >= @QtdeErroI ".
			If Filtro.CodSingular.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_SINGULAR = @CodSingular ")
				oCmd.Parameters.AddWithValue("@CodSingular", Filtro.CodSingular.Value)
			End If
			If Filtro.CodSingularI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_SINGULAR >= @CodSingularI ")
				oCmd.Parameters.AddWithValue("@CodSingularI", Filtro.CodSingularI.Value)
			End If
			If Filtro.CodSingularF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_SINGULAR <= @CodSingularF ")
				oCmd.Parameters.AddWithValue("@CodSingularF", Filtro.CodSingularF.Value)
			End If
			If Filtro.CodUnidade.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_UNIDADE = @CodUnidade ")
				oCmd.Parameters.AddWithValue("@CodUnidade", Filtro.CodUnidade.Value)
			End If
			If Filtro.CodUnidadeI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_UNIDADE >= @CodUnidadeI ")
				oCmd.Parameters.AddWithValue("@CodUnidadeI", Filtro.CodUnidadeI.Value)
			End If
			If Filtro.CodUnidadeF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_UNIDADE <= @CodUnidadeF ")
				oCmd.Parameters.AddWithValue("@CodUnidadeF", Filtro.CodUnidadeF.Value)
			End If
			If Filtro.CodUsuario.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO = @CodUsuario ")
				oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
			End If
			If Filtro.CodUsuarioI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
				oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
			End If
			If Filtro.CodUsuarioF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
				oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
			End If
			' The date filters compare full date-time values, so an equality test on DATA_HORA
			' matches only the exact same instant.
			If Filtro.DataHora.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_HORA = @DataHora ")
				oCmd.Parameters.AddWithValue("@DataHora", Filtro.DataHora.Value)
			End If
			If Filtro.DataHoraI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_HORA >= @DataHoraI ")
				oCmd.Parameters.AddWithValue("@DataHoraI", Filtro.DataHoraI.Value)
			End If
			If Filtro.DataHoraF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_HORA <= @DataHoraF ")
				oCmd.Parameters.AddWithValue("@DataHoraF", Filtro.DataHoraF.Value)
			End If
			If Filtro.MesAno.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.MES_ANO = @MesAno ")
				oCmd.Parameters.AddWithValue("@MesAno", Filtro.MesAno.Value)
			End If
			If Filtro.MesAnoI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.MES_ANO >= @MesAnoI ")
				oCmd.Parameters.AddWithValue("@MesAnoI", Filtro.MesAnoI.Value)
			End If
			If Filtro.MesAnoF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.MES_ANO <= @MesAnoF ")
				oCmd.Parameters.AddWithValue("@MesAnoF", Filtro.MesAnoF.Value)
			End If
			' Both Nothing and an empty string skip this filter. Otherwise the value goes to LIKE
			' unchanged, so any % or _ wildcards must already be in it, and a value without them
			' behaves as an exact match.
			If Filtro.NomeArquivo <> String.Empty Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.NOME_ARQUIVO LIKE @NomeArquivo ")
				oCmd.Parameters.AddWithValue("@NomeArquivo", Filtro.NomeArquivo)
			End If
			If Filtro.QtdeAtualizados.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.QTDE_ATUALIZADOS = @QtdeAtualizados ")
				oCmd.Parameters.AddWithValue("@QtdeAtualizados", Filtro.QtdeAtualizados.Value)
			End If
			If Filtro.QtdeAtualizadosI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.QTDE_ATUALIZADOS >= @QtdeAtualizadosI ")
				oCmd.Parameters.AddWithValue("@QtdeAtualizadosI", Filtro.QtdeAtualizadosI.Value)
			End If
			If Filtro.QtdeAtualizadosF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.QTDE_ATUALIZADOS <= @QtdeAtualizadosF ")
				oCmd.Parameters.AddWithValue("@QtdeAtualizadosF", Filtro.QtdeAtualizadosF.Value)
			End If
			If Filtro.QtdeErro.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.QTDE_ERRO = @QtdeErro ")
				oCmd.Parameters.AddWithValue("@QtdeErro", Filtro.QtdeErro.Value)
			End If
			If Filtro.QtdeErroI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.QTDE_ERRO >= @QtdeErroI ")
				oCmd.Parameters.AddWithValue("@QtdeErroI", Filtro.QtdeErroI.Value)
			End If
			If Filtro.QtdeErroF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.QTDE_ERRO <= @QtdeErroF ")
				oCmd.Parameters.AddWithValue("@QtdeErroF", Filtro.QtdeErroF.Value)
			End If
			If Filtro.QtdeExcluidos.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.QTDE_EXCLUIDOS = @QtdeExcluidos ")
				oCmd.Parameters.AddWithValue("@QtdeExcluidos", Filtro.QtdeExcluidos.Value)
			End If
			If Filtro.QtdeExcluidosI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.QTDE_EXCLUIDOS >= @QtdeExcluidosI ")
				oCmd.Parameters.AddWithValue("@QtdeExcluidosI", Filtro.QtdeExcluidosI.Value)
			End If
			If Filtro.QtdeExcluidosF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.QTDE_EXCLUIDOS <= @QtdeExcluidosF ")
				oCmd.Parameters.AddWithValue("@QtdeExcluidosF", Filtro.QtdeExcluidosF.Value)
			End If
			If Filtro.QtdeIncluidos.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.QTDE_INCLUIDOS = @QtdeIncluidos ")
				oCmd.Parameters.AddWithValue("@QtdeIncluidos", Filtro.QtdeIncluidos.Value)
			End If
			If Filtro.QtdeIncluidosI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.QTDE_INCLUIDOS >= @QtdeIncluidosI ")
				oCmd.Parameters.AddWithValue("@QtdeIncluidosI", Filtro.QtdeIncluidosI.Value)
			End If
			If Filtro.QtdeIncluidosF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.QTDE_INCLUIDOS <= @QtdeIncluidosF ")
				oCmd.Parameters.AddWithValue("@QtdeIncluidosF", Filtro.QtdeIncluidosF.Value)
			End If
			If Filtro.QtdeLidos.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.QTDE_LIDOS = @QtdeLidos ")
				oCmd.Parameters.AddWithValue("@QtdeLidos", Filtro.QtdeLidos.Value)
			End If
			If Filtro.QtdeLidosI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = true
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.QTDE_LIDOS >= @QtdeLidosI ")
				oCmd.Parameters.AddWithValue("@QtdeLidosI", Filtro.QtdeLidosI.Value)
			End If
			If Filtro.QtdeLidosF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.QTDE_LIDOS <= @QtdeLidosF ")
				oCmd.Parameters.AddWithValue("@QtdeLidosF", Filtro.QtdeLidosF.Value)
			End If
			If Filtro.QtdeTotal.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.QTDE_TOTAL = @QtdeTotal ")
				oCmd.Parameters.AddWithValue("@QtdeTotal", Filtro.QtdeTotal.Value)
			End If
			If Filtro.QtdeTotalI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.QTDE_TOTAL >= @QtdeTotalI ")
				oCmd.Parameters.AddWithValue("@QtdeTotalI", Filtro.QtdeTotalI.Value)
			End If
			If Filtro.QtdeTotalF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.QTDE_TOTAL <= @QtdeTotalF ")
				oCmd.Parameters.AddWithValue("@QtdeTotalF", Filtro.QtdeTotalF.Value)
			End If
		End If
	End Sub

	''' <summary>
	''' Supplies the column list shared by CarregaAK1, CarregaArray and Carrega. It ends with FROM
	''' and alias P so callers append WHERE conditions directly, and its columns are exactly the
	''' ones CarregaDR reads by name.
	''' </summary>
	Protected Shared Function SqlSelect() as String
		Dim sb As New StringBuilder
		sb.Append("SELECT	COD ")
		sb.Append("	,COD_SINGULAR ")
		sb.Append("	,COD_UNIDADE ")
		sb.Append("	,COD_USUARIO ")
		sb.Append("	,DATA_HORA ")
		sb.Append("	,MES_ANO ")
		sb.Append("	,NOME_ARQUIVO ")
		sb.Append("	,QTDE_ATUALIZADOS ")
		sb.Append("	,QTDE_ERRO ")
		sb.Append("	,QTDE_EXCLUIDOS ")
		sb.Append("	,QTDE_INCLUIDOS ")
		sb.Append("	,QTDE_LIDOS ")
		sb.Append("	,QTDE_TOTAL ")
		sb.Append("FROM	LOGS_IMPORTACAO AS P ")
		Return sb.ToString
	End Function

End Class
