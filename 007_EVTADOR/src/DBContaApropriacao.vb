' Loads, saves and deletes rows of CONTAS_APROPRIACOES through shared methods that map each row
' onto a BOContaApropriacao, and builds a TISS batch XML file from the bills tied to one
' appropriation. The read methods join SqlSelect to the optional WHERE clauses that MontaFiltros
' appends and binds, then pass each row to CarregaDR. Every public method either borrows the
' connection of a caller's transaction or takes its own from DBControl and releases it, and wraps
' failures in ApplicationException. Salva and Remove open their own transaction when none is given
' and commit only after SalvaLog, so the log entry and the data change succeed or fail together.
' GeraAquivoTISS serializes the message twice, the first pass only to compute the MD5 hash stored
' in the epilogue.
Imports System.Data.SqlClient
Imports System.Text
Imports SyleNia
Imports TeldeRex
Imports System.Xml
Imports EVTADOR.ct_loteGuias
Imports System.Xml.Schema
Imports System.Xml.Serialization


''' <summary>
''' Each shared method works out ownership from Trans. When Trans is Nothing it gets, uses and
''' releases its own DataWarehouse connection. When Trans is given it reuses Trans.Connection and
''' leaves commit, rollback and release to the caller.
''' </summary>
Public Class DBContaApropriacao
	Friend BOContaApropriacao As Object

	''' <summary>
	''' Fills obj from the row whose COD_APROPRIACAO equals CodApropriacao and returns True. When no
	''' row matches it returns False and leaves obj as it was. Errors raised after the connection is
	''' obtained are held in objException, so the connection is released before the wrapped
	''' exception is thrown.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOContaApropriacao, ByVal CodApropriacao As Integer _
				, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim dbConn As SqlConnection = Nothing
		Dim sqlCmd As StringBuilder
		Dim objException As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim bOK As Boolean = False
		If Trans Is Nothing Then
			Try
				dbConn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
			Catch e As Exception
				Throw New ApplicationException("ContaApropriacao: Erro durante a conexão com o banco de dados. ", e)
			End Try
		Else
			' Trans is late bound, so it must expose Connection and be castable to SqlTransaction.
			dbConn = CType(Trans.Connection, SqlConnection)
		End If
		Try
			sqlCmd = New StringBuilder()
			sqlCmd.Append(SqlSelect())
			sqlCmd.Append("WHERE  COD_APROPRIACAO = @COD_APROPRIACAO ")
			Using oCmd As New SqlCommand(sqlCmd.ToString(), dbConn)
				oCmd.Parameters.AddWithValue("@COD_APROPRIACAO", CodApropriacao)
				' SqlClient refuses to run a command on a connection that has a pending
				' transaction unless the command is enlisted in it, so every query here attaches
				' Trans.
				If (Not Trans Is Nothing) Then
					oCmd.Transaction = CType(Trans, SqlTransaction)
				End If
				dr = oCmd.ExecuteReader()
				' Only the first row is read, and only that row is copied into obj.
				If dr.Read() Then
					bOK = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
			End Using
		Catch e As Exception
			' The reader may still be open when an exception lands here, so it is closed before
			' the connection is released below.
			DBControl.FechaDataReader(dr)
			objException = New ApplicationException("Erro durante a carga da ContaApropriacao. ", e)
		End Try
		' Only a connection this method acquired is released; a borrowed one stays open for the
		' caller's transaction.
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbConn)
		If Not objException Is Nothing Then
			Throw objException
		End If
		Return bOK
	End Function

	''' <summary>
	''' Returns one new BOContaApropriacao per row that matches Filtro, in the order the server
	''' returns them, because SqlSelect has no ORDER BY. An empty match gives an empty array, not
	''' Nothing. An nMaxReg of zero or less means no row limit.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroContaApropriacao _
				, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing _
			) As BOContaApropriacao()
		Dim dbConn As SqlConnection = Nothing
		Dim sqlCmd As StringBuilder
		Dim objException As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim alObj As New ArrayList()
		If Trans Is Nothing Then
			Try
				dbConn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
			Catch e As Exception
				Throw New ApplicationException("ContaApropriacao: Erro durante a conexão com o banco de dados. ", e)
			End Try
		Else
			dbConn = CType(Trans.Connection, SqlConnection)
		End If
		Try
			Using sqlCmd1 As New SqlCommand()
				Dim obj As BOContaApropriacao
				sqlCmd = New StringBuilder()
				sqlCmd.Append(SqlSelect())
				' Replace rewrites every "SELECT" in the builder, and at this point the text holds
				' only SqlSelect's single SELECT. For nMaxReg = 50 the query therefore begins
				' "SELECT TOP 50" followed by COD_APROPRIACAO.
				If nMaxReg > 0 Then sqlCmd.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
				' bWhere starts False because SqlSelect stops at the FROM clause, so the first
				' filter opens with WHERE.
				MontaFiltros(Filtro, sqlCmd, sqlCmd1, bWhere)
				sqlCmd1.CommandText = sqlCmd.ToString()
				sqlCmd1.Connection = dbConn
				If (Not Trans Is Nothing) Then
					sqlCmd1.Transaction = CType(Trans, SqlTransaction)
				End If
				dr = sqlCmd1.ExecuteReader()
				While dr.Read()
					obj = New BOContaApropriacao()
					CarregaDR(dr, obj)
					alObj.Add(obj)
				End While
				dr.Close()
				dr = Nothing
			End Using
		Catch e As Exception
			DBControl.FechaDataReader(dr)
			objException = New ApplicationException("Erro durante a carga do array de ContaApropriacao. ", e)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbConn)
		If Not objException Is Nothing Then
			Throw objException
		End If
		' ToArray with the element type builds a typed array, so the cast to BOContaApropriacao()
		' succeeds even when the list is empty.
		Return CType(alObj.ToArray(GetType(BOContaApropriacao)), BOContaApropriacao())
	End Function

	''' <summary>
	''' Runs the same query as CarregaArray but returns the raw columns in a DataTable filled by
	''' SqlDataAdapter, so TSTAMP arrives already cast to INT. An empty match gives a table with no
	''' rows.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroContaApropriacao _
				, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing _
			) As DataTable
		Dim dbConn As SqlConnection = Nothing
		Dim sqlCmd As StringBuilder
		Dim objException As ApplicationException = Nothing
		Dim dt As New DataTable()
		Dim bWhere As Boolean = False
		If Trans Is Nothing Then
			Try
				dbConn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
			Catch e As Exception
				Throw New ApplicationException("ContaApropriacao: Erro durante a conexão com o banco de dados. ", e)
			End Try
		Else
			dbConn = CType(Trans.Connection, SqlConnection)
		End If
		Try
			Using sqlCmd1 As New SqlCommand()
				sqlCmd = New StringBuilder()
				sqlCmd.Append(SqlSelect())
				If nMaxReg > 0 Then sqlCmd.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
				MontaFiltros(Filtro, sqlCmd, sqlCmd1, bWhere)
				sqlCmd1.CommandText = sqlCmd.ToString()
				sqlCmd1.Connection = dbConn
				If (Not Trans Is Nothing) Then
					sqlCmd1.Transaction = CType(Trans, SqlTransaction)
				End If
				Dim da As New SqlDataAdapter(sqlCmd1)
				da.Fill(dt)
				da.Dispose()
			End Using
		Catch e As Exception
			objException = New ApplicationException("Erro durante a carga do data table de ContaApropriacao. ", e)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbConn)
		If Not objException Is Nothing Then
			Throw objException
		End If
		Return dt
	End Function

	''' <summary>
	''' Sums CONTAS_ITENS.VALOR over items flagged APROPRIADO = 1 whose account belongs to an
	''' appropriation that passes Filtro.
	''' </summary>
	Public Shared Function CalculaTotal(ByVal Filtro As FiltroContaApropriacao _
				, Optional ByVal Trans As Object = Nothing _
			) As Decimal
		Dim dbConn As SqlConnection = Nothing
		Dim sqlCmd As StringBuilder
		Dim objException As ApplicationException = Nothing
		' bWhere starts True because the base query already carries WHERE CI.APROPRIADO = 1, so
		' every filter MontaFiltros adds is joined with AND.
		Dim bWhere As Boolean = True
		Dim TotalGeral As Decimal = 0
		If Trans Is Nothing Then
			Try
				dbConn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
			Catch e As Exception
				Throw New ApplicationException("ContaApropriacao: Erro durante a conexão com o banco de dados. ", e)
			End Try
		Else
			dbConn = CType(Trans.Connection, SqlConnection)
		End If
		Try
			Using sqlCmd1 As New SqlCommand()
				sqlCmd = New StringBuilder()

				' ISNULL turns the sum of an empty set into 0, so the Decimal cast below never
				' meets DBNull. The alias P on CONTAS_APROPRIACOES matches the P. prefix that
				' MontaFiltros writes.
				sqlCmd.Append(" SELECT ISNULL(SUM(CI.VALOR),0) FROM CONTAS_ITENS CI ")
				sqlCmd.Append(" INNER JOIN CONTAS C ON C.COD_CONTA = CI.COD_CONTA ")
				sqlCmd.Append(" INNER JOIN CONTAS_APROPRIACOES P ON P.COD_APROPRIACAO = C.COD_APROPRIACAO ")
				sqlCmd.Append(" WHERE CI.APROPRIADO = 1 ")

				MontaFiltros(Filtro, sqlCmd, sqlCmd1, bWhere)
				sqlCmd1.CommandText = sqlCmd.ToString()
				sqlCmd1.Connection = dbConn
				If (Not Trans Is Nothing) Then
					sqlCmd1.Transaction = CType(Trans, SqlTransaction)
				End If
				TotalGeral = CType(sqlCmd1.ExecuteScalar(), Decimal)
			End Using
		Catch e As Exception
			objException = New ApplicationException("Erro durante a carga do data table de ContaApropriacao. ", e)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbConn)
		If Not objException Is Nothing Then
			Throw objException
		End If
		Return TotalGeral
	End Function

	' Carrega lista comobox / checkboxlist / radiobuttonlist do acesso 1
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroContaApropriacao, ByVal oExceptionList As Object _
				, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing _
				, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		' Replaces the items of oList with one ListItem per appropriation, leaving out codes found
		' in oExceptionList. Each item's value is COD_APROPRIACAO and its text is "code -
		' dd/mm/yyyy" (CONVERT style 103). Both lists are late bound and must expose an Items
		' collection.
		Dim dbConn As SqlConnection = Nothing
		Dim sqlCmd As StringBuilder
		Dim objException As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		If Trans Is Nothing Then
			Try
				dbConn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
			Catch e As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPESSingular")), e)
			End Try
		Else
			dbConn = CType(Trans.Connection, SqlConnection)
		End If
		Try
			Dim li As ListItem
			Using sqlCmd1 As New SqlCommand()
				sqlCmd = New StringBuilder()
				sqlCmd.Append("SELECT	")
				' TOP is appended directly after SELECT, so no Replace is needed here, unlike in
				' CarregaArray.
				If nMaxReg > 0 Then sqlCmd.AppendFormat("TOP {0} ", nMaxReg.ToString())
				sqlCmd.Append("COD_APROPRIACAO, CONVERT(VARCHAR, COD_APROPRIACAO) + ' - ' + CONVERT(VARCHAR(10), DATA, 103) ")
				sqlCmd.Append("FROM	CONTAS_APROPRIACOES AS P ")
				MontaFiltros(Filtro, sqlCmd, sqlCmd1, bWhere)

				' The whole exclusion is skipped when the list is empty. Example: three exception
				' items with no other filter append " WHERE  COD_APROPRIACAO NOT IN (
				' @Excecao0,@Excecao1,@Excecao2 ) ", and each item's Value is bound to its own
				' parameter.
				If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If Not bWhere Then
						sqlCmd.Append(" WHERE ")
						bWhere = True
					Else
						sqlCmd.Append(" AND ")
					End If
					sqlCmd.Append(" COD_APROPRIACAO NOT IN ( ")
					Dim sb As New StringBuilder
					Dim nExcecao As Integer = 0
					For Each li In oExceptionList.Items
						If sb.Length > 0 Then
							sb.Append(",")
						End If
						sb.Append("@Excecao" & nExcecao.ToString())
						sqlCmd1.Parameters.AddWithValue("@Excecao" & nExcecao.ToString(), li.Value)
						nExcecao += 1
					Next
					sqlCmd.Append(sb.ToString())
					sqlCmd.Append(" ) ")
				End If

				' Sorts by the display text, so the order is textual: "10 - ..." comes before "9 -
				' ...".
				sqlCmd.Append("ORDER BY 2 ")
				sqlCmd1.CommandText = sqlCmd.ToString()
				sqlCmd1.Connection = dbConn
				If (Not Trans Is Nothing) Then
					sqlCmd1.Transaction = CType(Trans, SqlTransaction)
				End If
				dr = sqlCmd1.ExecuteReader()
				' The list is cleared only after the query has run, so a failed query leaves the
				' previous items in place.
				oList.Items.Clear()
				While dr.Read()
					' Column 1, the composed text, is shown to the user; column 0, the code,
					' becomes the item value.
					oList.Items.Add(New ListItem(CType(dr(1), String), CType(dr(0), String)))
				End While
				dr.Close()
				dr = Nothing
			End Using
		Catch e As Exception
			DBControl.FechaDataReader(dr)
			objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabCONTAAPROPRIACAOPlural")), e)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbConn)
		If Not objException Is Nothing Then
			Throw objException
		End If
	End Sub

	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroContaApropriacao _
					, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		If Not Filtro Is Nothing Then
			If Filtro.CodApropriacao.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_APROPRIACAO = @CodApropriacao ")
				oCmd.Parameters.AddWithValue("@CodApropriacao", Filtro.CodApropriacao.Value)
			End If
			If Filtro.CodApropriacaoI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_APROPRIACAO >= @CodApropriacaoI ")
				oCmd.Parameters.AddWithValue("@CodApropriacaoI", Filtro.CodApropriacaoI.Value)
			End If
			If Filtro.CodApropriacaoF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_APROPRIACAO <= @CodApropriacaoF ")
				oCmd.Parameters.AddWithValue("@CodApropriacaoF", Filtro.CodApropriacaoF.Value)
			End If
			If Filtro.Data.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA = @Data ")
				oCmd.Parameters.AddWithValue("@Data", Filtro.Data.Value)
			End If
			If Filtro.DataI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' Unlike the other filters, the DataI bound is written into the SQL text from its
				' Year, Month and Day rather than passed as a parameter, so its time of day never
				' reaches the query.
				sb.AppendFormat("  P.DATA >= CONVERT(DATETIME, '{0}-{1}-{2}', 101)  ", Filtro.DataI.Value.Year, Filtro.DataI.Value.Month, Filtro.DataI.Value.Day)
			End If
			If Filtro.DataF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' The DataF upper bound is built the same way and also adds no parameter to oCmd.
				sb.AppendFormat("  P.DATA <= CONVERT(DATETIME, '{0}-{1}-{2}', 101)  ", Filtro.DataF.Value.Year, Filtro.DataF.Value.Month, Filtro.DataF.Value.Day)
			End If
			If Filtro.Situacao.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.SITUACAO = @Situacao ")
				oCmd.Parameters.AddWithValue("@Situacao", Filtro.Situacao.Value)
			End If
			If Filtro.SituacaoI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.SITUACAO >= @SituacaoI ")
				oCmd.Parameters.AddWithValue("@SituacaoI", Filtro.SituacaoI.Value)
			End If
			If Filtro.SituacaoF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.SITUACAO <= @SituacaoF ")
				oCmd.Parameters.AddWithValue("@SituacaoF", Filtro.SituacaoF.Value)
			End If
		End If
	End Sub

	''' <summary>
	''' Base query for Carrega, CarregaArray and CarregaDT. It ends at the FROM clause with alias P
	''' and no WHERE, which those methods rely on when they append clauses. The column names here
	''' are the ones CarregaDR reads by name.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New StringBuilder
		sb.Append("SELECT	COD_APROPRIACAO ")
		sb.Append("	,DATA ")
		sb.Append("	,SITUACAO ")
		' TSTAMP is returned as INT so it fits the object's Integer? field. Salva compares it with
		' the row's TSTAMP cast to INT the same way.
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM	CONTAS_APROPRIACOES AS P ")

		Return sb.ToString()
	End Function

	''' <summary>
	''' Copies each column into the matching field of obj and turns DBNull into Nothing. Because it
	''' reads by column name, any query passed here must return COD_APROPRIACAO, DATA, SITUACAO and
	''' TSTAMP, and the reader must already be positioned on a row.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOContaApropriacao)
		If oDR("COD_APROPRIACAO") IsNot DBNull.Value Then
			obj._CodApropriacao = CType(oDR("COD_APROPRIACAO"), Integer?)
		Else
			obj._CodApropriacao = Nothing
		End If
		If oDR("DATA") IsNot DBNull.Value Then
			obj._Data = CType(oDR("DATA"), DateTime?)
		Else
			obj._Data = Nothing
		End If
		If oDR("SITUACAO") IsNot DBNull.Value Then
			obj._Situacao = CType(oDR("SITUACAO"), Integer?)
		Else
			obj._Situacao = Nothing
		End If
		If oDR("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
		Else
			obj._Tstamp = Nothing
		End If
	End Sub

	''' <summary>
	''' Inserts obj when _CodApropriacao is Nothing, otherwise updates it, guarded by the TSTAMP
	''' value obj was loaded with. It then refreshes _CodApropriacao and _Tstamp from the database
	''' and writes the log through obj.SalvaLog, all inside one transaction. When a caller's
	''' transaction is given, this method neither commits nor rolls it back.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOContaApropriacao _
			, ByVal oLog As BOLogInfo _
			, Optional ByVal Trans As Object = Nothing)
		Dim dbConn As SqlConnection = Nothing
		Dim sqlCmd As StringBuilder
		Dim objException As ApplicationException = Nothing
		Dim bInTrans As Boolean
		Dim bInsert As Boolean
		If Trans Is Nothing Then
			bInTrans = False
			Try
				dbConn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
			Catch e As Exception
				Throw New ApplicationException("ContaApropriacao: Erro durante a conexão com o banco de dados. ", e)
			End Try
		Else
			bInTrans = True
			dbConn = CType(Trans.Connection, SqlConnection)
		End If
		Try
			' The transaction is opened after the connection is acquired, so every statement below
			' and SalvaLog run inside it.
			If Not bInTrans Then Trans = dbConn.BeginTransaction()
			Using oCmd As New SqlCommand()
				oCmd.Connection = dbConn
				oCmd.Transaction = CType(Trans, SqlTransaction)
				sqlCmd = New StringBuilder()
				With oCmd
					' A Nothing key marks a new record. Only DATA and SITUACAO are written, so the
					' key comes from the database.
					If obj._CodApropriacao Is Nothing Then
						bInsert = True

						sqlCmd.Append("INSERT INTO CONTAS_APROPRIACOES( ")
						sqlCmd.Append("	DATA ")
						sqlCmd.Append("	,SITUACAO ")
						sqlCmd.Append(") VALUES ( ")
						sqlCmd.Append("	@DATA ")
						sqlCmd.Append("	,@SITUACAO ")
						sqlCmd.Append(") ")
					Else
						sqlCmd.Append("UPDATE CONTAS_APROPRIACOES SET ")
						sqlCmd.Append("	DATA = @DATA ")
						sqlCmd.Append("	,SITUACAO = @SITUACAO ")

						sqlCmd.Append("WHERE	COD_APROPRIACAO = @COD_APROPRIACAO ")
						.Parameters.AddWithValue("@COD_APROPRIACAO", obj._CodApropriacao.Value)

						' Optimistic concurrency: the update matches only if the row's TSTAMP,
						' cast to INT as in SqlSelect, still equals the value obj carries. If
						' another save has changed the row in between, no rows are affected.
						sqlCmd.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If
					If obj._Data.HasValue Then
						.Parameters.AddWithValue("@DATA", obj._Data.Value)
					Else
						' A null value goes in as a typed parameter set to DBNull.Value, so the
						' column is stored as NULL.
						.Parameters.Add("@DATA", SqlDbType.DateTime)
						.Parameters("@DATA").Value = DBNull.Value
					End If
					If obj._Situacao.HasValue Then
						.Parameters.AddWithValue("@SITUACAO", obj._Situacao.Value)
					Else
						.Parameters.Add("@SITUACAO", SqlDbType.Int)
						.Parameters("@SITUACAO").Value = DBNull.Value
					End If
					.CommandText = sqlCmd.ToString()
					Dim nReg As Integer = .ExecuteNonQuery()
					' Zero affected rows means the key no longer exists or TSTAMP no longer
					' matches. The exception is only stored, the owned transaction is rolled back,
					' and Exit Try jumps to Finally, skipping the reload and the log. The
					' exception is thrown at the end of the method, and a caller's transaction is
					' left for the caller to roll back.
					If nReg = 0 Then
						objException = New ApplicationException("Esta ContaApropriacao foi alterada recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
						If Not bInTrans Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
				End With
				' SELECT @@IDENTITY returns the last identity value created on this connection, so
				' it must run right after the INSERT on the same connection and transaction.
				If bInsert Then
					oCmd.Parameters.Clear()

					oCmd.CommandText = "SELECT @@IDENTITY"
					obj._CodApropriacao = CType(oCmd.ExecuteScalar(), Integer)
				End If
				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value.
				oCmd.Parameters.Clear()
				oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CONTAS_APROPRIACOES WHERE COD_APROPRIACAO = @COD_APROPRIACAO"
				oCmd.Parameters.AddWithValue("@COD_APROPRIACAO", obj._CodApropriacao.Value)
				obj._Tstamp = CType(oCmd.ExecuteScalar(), Integer)
			End Using

			' SalvaLog receives Trans, so the log entry commits or rolls back together with the
			' data change. Salva passes False here, where Remove passes True.
			obj.SalvaLog(oLog, False, Trans)

			If Not bInTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch e As SqlException
			' Duplicate-key errors, identified by SQL_CHAVE_DUPLICADA and
			' SQL_CHAVE_INDICE_DUPLICADA, get their own message; every other SQL error gets the
			' generic one.
			If e.Number = SQL_CHAVE_DUPLICADA Or e.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				objException = New ApplicationException("Esta contaapropriacao já está cadastrada no sistema. ", e)
			Else
				objException = New ApplicationException("Erro durante a gravação da contaapropriacao. ", e)
			End If
			If Not bInTrans AndAlso Trans IsNot Nothing Then
				' Rollback is attempted only while Trans.Connection is set, because a transaction
				' the server has already ended reports no connection and Rollback on it would
				' throw.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw objException
		Catch e As Exception
			objException = New ApplicationException("Erro durante a gravação da contaapropriacao. ", e)
			If Not bInTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw objException
		Finally
			' For a failed insert, the key read back from @@IDENTITY is cleared again so obj still
			' counts as new and a retry inserts instead of updating. This runs on every exit path,
			' including the stale-row Exit Try.
			If bInsert AndAlso objException IsNot Nothing Then obj._CodApropriacao = Nothing
			' Releasing in Finally also covers the paths that throw from the Catch blocks.
			If Not bInTrans Then DBControl.ReleaseDBConnection(dbConn)
		End Try
		' Reached with an exception only through the stale-row path, because the Catch blocks
		' throw directly.
		If Not objException Is Nothing Then
			Throw objException
		End If
	End Sub

	''' <summary>
	''' Deletes the appropriation together with its CONTAS rows and their CONTAS_ITENS, children
	''' first so no deleted row is still referenced by a later delete. It then logs through SalvaLog
	''' with True, all in one transaction. obj._CodApropriacao must have a value; otherwise .Value
	''' throws and the error is reported as a generic removal failure.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOContaApropriacao _
			, ByVal oLog As BOLogInfo _
			, Optional ByVal Trans As Object = Nothing)
		Dim dbConn As SqlConnection = Nothing
		Dim sqlCmd As StringBuilder
		Dim objException As ApplicationException = Nothing
		Dim bInTrans As Boolean
		If Trans Is Nothing Then
			bInTrans = False
			Try
				dbConn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
			Catch e As Exception
				Throw New ApplicationException("ContaApropriacao: Erro durante a conexão com o banco de dados. ", e)
			End Try
		Else
			bInTrans = True
			dbConn = CType(Trans.Connection, SqlConnection)
		End If
		Try
			If Not bInTrans Then Trans = dbConn.BeginTransaction()
			Using oCmd As New SqlCommand()
				oCmd.Connection = dbConn
				' All three deletes share this one command, and its parameters are cleared and
				' rebound before each statement.
				oCmd.Transaction = CType(Trans, SqlTransaction)
				With oCmd
					'remove ITENS
					sqlCmd = New StringBuilder()
					sqlCmd.Append("DELETE FROM CONTAS_ITENS ")
					' Items are found through their accounts, so this delete must run before
					' CONTAS loses the rows that link them to the appropriation.
					sqlCmd.Append("WHERE	COD_CONTA IN (SELECT COD_CONTA FROM CONTAS WHERE COD_APROPRIACAO =  @COD_APROPRIACAO) ")
					.Parameters.Clear()
					.Parameters.AddWithValue("@COD_APROPRIACAO", obj._CodApropriacao.Value)

					.CommandText = sqlCmd.ToString()
					.ExecuteNonQuery()

					'remove CONTAS
					sqlCmd = New StringBuilder()
					sqlCmd.Append("DELETE FROM CONTAS ")
					sqlCmd.Append("WHERE	COD_APROPRIACAO = @COD_APROPRIACAO ")
					.Parameters.Clear()
					.Parameters.AddWithValue("@COD_APROPRIACAO", obj._CodApropriacao.Value)

					.CommandText = sqlCmd.ToString()
					.ExecuteNonQuery()

					'remove APROPRIACOES
					sqlCmd = New StringBuilder()
					sqlCmd.Append("DELETE FROM CONTAS_APROPRIACOES ")
					sqlCmd.Append("WHERE	COD_APROPRIACAO = @COD_APROPRIACAO ")
					.Parameters.Clear()
					.Parameters.AddWithValue("@COD_APROPRIACAO", obj._CodApropriacao.Value)

					.CommandText = sqlCmd.ToString()
					.ExecuteNonQuery()
				End With
			End Using

			obj.SalvaLog(oLog, True, Trans)

			If Not bInTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch Ex As SqlException
			' SQL_POSSUI_DEPENDENCIAS identifies a reference from elsewhere that still points at
			' these rows. The owned transaction is then rolled back, so none of the three deletes
			' persists.
			If Ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				objException = New ApplicationException("Esta contaapropriacao não pode ser removida porque outros objetos dependem dela. ", Ex)
			Else
				objException = New ApplicationException("Erro durante a remoção da contaapropriacao. ", Ex)
			End If
			If Not bInTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch Ex As Exception
			objException = New ApplicationException("Erro durante a remoção da contaapropriacao. ", Ex)
			If Not bInTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try
		' Unlike Salva, the error is held until the connection is released and thrown only here.
		If Not bInTrans Then DBControl.ReleaseDBConnection(dbConn)
		If Not objException Is Nothing Then
			Throw objException
		End If
	End Sub

#Region "TISS"
	''' <summary>
	''' Reads the billed items of appropriation CodApropriacao grouped per account, item code and
	''' patient, and maps each result row to one SP/SADT guide. It serializes the message as XML,
	''' adds an MD5 hash in the epilogue, writes the text to a file under sPath and also returns it
	''' through sConteudoXML. Returns True on success; any failure surfaces as an exception.
	''' </summary>
	Public Shared Function GeraAquivoTISS(ByVal sPath As String, ByVal CodApropriacao As Long, Optional ByVal Trans As Object = Nothing, Optional ByRef sConteudoXML As String = "") As Boolean
		Try

			Dim dbConn As SqlConnection = Nothing
			Dim sqlCmd As System.Text.StringBuilder
			Dim objException As ApplicationException = Nothing
			Dim dt As New DataTable()

			If Trans Is Nothing Then
				Try
					dbConn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
				Catch e As Exception
					Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPESSingular")), e)
				End Try
			Else
				dbConn = CType(Trans.Connection, SqlConnection)
			End If

			Try
				Using sqlCmd1 As New SqlCommand()
					sqlCmd = New StringBuilder()

					sqlCmd.Append(" select ")
					sqlCmd.Append(" '6941923' 'identificadorDespesa' ")
					sqlCmd.Append(" , c2.COD_CONTA C2 ")
					sqlCmd.Append(" , c3.CNPJ as c3 ")
					sqlCmd.Append(" , c3.NOME as c4 ")
					sqlCmd.Append(" , 4 as c6 ")
					' CONVERT style 112 produces yyyymmdd text, which the loop below splits back
					' into a date.
					sqlCmd.Append(" , convert(varchar, c.HORA_INICIO,112) as dataRealizacao ")
					sqlCmd.Append(" , ci.COD_VALOR as c11 ")
					sqlCmd.Append(" , 1 as quantidade ")
					sqlCmd.Append(" , cv.DESCRICAO as c16 ")
					' valorUnitario and valorTotal carry the same sum, matching quantidade fixed
					' at 1.
					sqlCmd.Append(" , sum(ci.VALOR) as valorUnitario ")
					sqlCmd.Append(" , sum(ci.VALOR) as valorTotal ")
					sqlCmd.Append(" , p.nome as Nome ")
					sqlCmd.Append(" , p.COD_CLIENTE ")
					sqlCmd.Append(" , ci.cnes ")
					sqlCmd.Append(" , cv.cod_insumo ")
					sqlCmd.Append(" , c.cod_chamado ")
					sqlCmd.Append(" from CENTRAIS c3, chamados c ")
					sqlCmd.Append(" inner join pacientes p on p.cod_chamado = c.cod_chamado ")
					sqlCmd.Append(" inner JOIN contas c2 ON c2.cod_paciente = p.cod_paciente ")
					sqlCmd.Append(" inner join CONTAS_ITENS ci on c2.COD_CONTA = ci.COD_CONTA ")
					sqlCmd.Append(" inner join CONTAS_VALORES cv on cv.COD_VALOR = ci.COD_VALOR ")

					sqlCmd.AppendFormat(" where c2.COD_APROPRIACAO = {0} ", CodApropriacao)

					sqlCmd.Append(" group by ")
					sqlCmd.Append(" c2.COD_CONTA ")
					sqlCmd.Append(" , c3.CNPJ ")
					sqlCmd.Append(" , c3.NOME ")
					sqlCmd.Append(" , convert(varchar, c.HORA_INICIO,112) ")
					sqlCmd.Append(" , cv.DESCRICAO ")
					sqlCmd.Append(" , ci.COD_VALOR ")
					sqlCmd.Append(" , p.NOME ")
					sqlCmd.Append(" , ci.cnes ")
					sqlCmd.Append(" , cv.cod_insumo ")
					sqlCmd.Append(" , p.COD_CLIENTE ")
					sqlCmd.Append(" , c.cod_chamado ")
					sqlCmd.Append(" order by 1,2 ")

					sqlCmd1.CommandText = sqlCmd.ToString()
					sqlCmd1.Connection = dbConn
					If (Not Trans Is Nothing) Then
						sqlCmd1.Transaction = CType(Trans, SqlTransaction)
					End If

					sqlCmd1.CommandText = sqlCmd.ToString()
					sqlCmd1.Connection = dbConn
					If (Not Trans Is Nothing) Then
						sqlCmd1.Transaction = CType(Trans, SqlTransaction)
					End If
					Dim da As New SqlDataAdapter(sqlCmd1)
					da.Fill(dt)
					da.Dispose()
				End Using

				If dt IsNot Nothing Then

					' The name is sPath, a backslash, a fixed prefix, then the day, month, year,
					' hour, minute and second of the current time and the appropriation number
					' padded to five digits. Day 5 and CodApropriacao 42 give "05" in the day
					' position and "00042" at the end; numbers above 99999 keep all their digits.
					Dim sXmlFile As String = String.Format("{0}\" & "C6941923{1:00}{2:00}{3}{4:00}{5:00}{6:00}{7:00000}.xml", sPath, DateTime.Now.Day, DateTime.Now.Month, DateTime.Now.Year, DateTime.Now.Hour, DateTime.Now.Minute, DateTime.Now.Second, CodApropriacao)

					Dim mensagem As New mensagemTISS
					mensagem.cabecalho = New cabecalhoTransacao()
					mensagem.cabecalho.identificacaoSoftwareGerador = New ct_identificacaoSoftwareGerador
					mensagem.cabecalho.identificacaoSoftwareGerador.nomeAplicativo = "SAPH"
					mensagem.cabecalho.identificacaoSoftwareGerador.versaoAplicativo = "2012"
					mensagem.cabecalho.identificacaoSoftwareGerador.fabricanteAplicativo = "EXEMPLO SOFTWARE"
					mensagem.cabecalho.identificacaoTransacao = New cabecalhoTransacaoIdentificacaoTransacao()
					With mensagem.cabecalho.identificacaoTransacao
						.tipoTransacao = st_tipoTransacao.ENVIO_LOTE_GUIAS
						.sequencialTransacao = "0"
						' The date and the time of the transaction are taken from two separate
						' readings of the clock.
						.dataRegistroTransacao = DateAndTime.Now.Date
						.horaRegistroTransacao = DateAndTime.Now
					End With
					mensagem.cabecalho.origem = New cabecalhoTransacaoOrigem()
					With mensagem.cabecalho.origem
						.ItemElementName = ItemChoiceType1.registroANS
						.Item = "004800930048"
					End With
					mensagem.cabecalho.destino = New cabecalhoTransacaoDestino()
					With mensagem.cabecalho.destino
						.ItemElementName = ItemChoiceType2.registroANS
						.Item = "352501"
					End With
					mensagem.cabecalho.versaoPadrao = st_versao.Item20203

					' oPar is declared as Object so its Item can be assigned through late binding
					' without a cast.
					Dim oPar As Object = New mensagemTISSPrestadorParaOperadora()

					Dim oData As New ct_loteGuias()
					Dim oGuias As New ct_loteGuiasGuias
					Dim their As New ct_guiasGuiaFaturamento


					oGuias = New ct_loteGuiasGuias
					their = New ct_guiasGuiaFaturamento


					mensagem.Item = oPar
					oPar.Item = oData
					oData.guias = oGuias
					' The lot number is the appropriation number itself.
					oData.numeroLote = CodApropriacao

					' With no rows, oGuias is left without an Item and the lot carries no guides.
					If dt.Rows.Count > 0 Then
						' One guide per result row. Because the query groups by account and item
						' code, an account with several item codes produces several guides, each
						' with a single expense.
						Dim guias(0 To dt.Rows.Count - 1) As ct_guiaSP_SADT

						oGuias.Item = their
						their.Items = guias

						For i As Integer = 0 To dt.Rows.Count - 1

							Dim tabela As New ct_tabela

							Dim dataLote As New ct_beneficiario

							guias(i) = New ct_guiaSP_SADT

							guias(i).identificacaoGuiaSADTSP = New ct_cabecalhoGuia
							With guias(i).identificacaoGuiaSADTSP
								.identificacaoFontePagadora = New ct_cabecalhoGuiaIdentificacaoFontePagadora

								.identificacaoFontePagadora.ItemElementName = ItemChoiceType4.registroANS
								.identificacaoFontePagadora.Item = ""

								.dataEmissaoGuia = DateTime.Now.Date
								' The guide number is the row's cod_chamado, so rows that come
								' from the same call share it.
								.numeroGuiaPrestador = dt.Rows(i)("cod_chamado").ToString()
							End With

							Dim outrasDespesas As New ct_outrasDespesas
							Dim despesas As New ct_outrasDespesasDespesa

							Dim servicoExecutante As New ct_guiaSP_SADTPrestadorExecutante()

							With dataLote
								.numeroCarteira = dt.Rows(i)("COD_CLIENTE").ToString()
								.nomeBeneficiario = dt.Rows(i)("NOME").ToString()
								.nomePlano = ""
							End With

							With despesas
								Dim data As String = dt.Rows(i)("dataRealizacao").ToString()
								' dataRealizacao arrives as yyyymmdd. Slicing at (0,4), (4,2) and
								' (6,2) rebuilds it as yyyy-mm-dd before Date.Parse reads it.
								.dataRealizacao = Date.Parse(data.Substring(0, 4) & "-" & data.Substring(4, 2) & "-" & data.Substring(6, 2))
								tabela.codigo = dt.Rows(i)("identificadorDespesa").ToString()
								tabela.descricao = dt.Rows(i)("c16").ToString()
								.tipoDespesa = dt.Rows(i)("identificadorDespesa").ToString()
								.identificadorDespesa = tabela
								.horaInicialSpecified = False
								.horaInicialSpecified = False
								.quantidade = dt.Rows(i)("quantidade").ToString()
								.reducaoAcrescimoSpecified = False
								' This assignment replaces the tipoDespesa set above from the
								' identificadorDespesa column.
								.tipoDespesa = st_outrasDespesas.Item1
								.valorUnitario = dt.Rows(i)("valorunitario").ToString()
								.valorTotal = dt.Rows(i)("valortotal").ToString
								.valorTotalSpecified = True
								.valorUnitarioSpecified = True
								.identificadorDespesa = tabela
								' When the item has a cod_insumo, it overwrites the code taken
								' from identificadorDespesa. tabela is the same object assigned to
								' .identificadorDespesa, so the change appears in the guide.
								If Not String.IsNullOrEmpty(dt.Rows(i)("cod_insumo").ToString()) Then
									.identificadorDespesa.codigo = dt.Rows(i)("cod_insumo").ToString()
								End If
							End With

							servicoExecutante.nomeContratado = dt.Rows(i)("c4").ToString()
							If Not String.IsNullOrEmpty(dt.Rows(i)("cnes").ToString()) Then
								servicoExecutante.identificacao = New ct_identificacaoPrestadorExecutante
								servicoExecutante.identificacao.ItemElementName = ItemChoiceType.codigoPrestadorNaOperadora
								servicoExecutante.identificacao.Item = dt.Rows(i)("cnes").ToString
							End If

							With outrasDespesas
								' Each guide's total equals the valorTotal of its single expense.
								.totalGeralOutrasDespesas = dt.Rows(i)("valortotal").ToString
								.totalGeralOutrasDespesasSpecified = True

							End With

							guias(i).outrasDespesas = outrasDespesas
							guias(i).dadosBeneficiario = dataLote
							guias(i).prestadorExecutante = servicoExecutante
							guias(i).dadosSolicitante = New ct_solicitante
							With guias(i).dadosSolicitante
								.contratado = New ct_contratadoSolicitante
								.contratado.nomeContratado = ""
								.contratado.identificacao = New ct_identificacaoPrestador
								.contratado.identificacao.ItemElementName = ItemChoiceType5.codigoPrestadorNaOperadora
								' The requesting contractor's code is the same cnes value used for
								' the executing provider above.
								.contratado.identificacao.Item = dt.Rows(i)("cnes").ToString
								.profissional = New ct_identificacaoProfissional
								.profissional.nomeProfissional = ""
								.profissional.conselhoProfissional = New ct_conselhoProfissional
								.profissional.conselhoProfissional.ufConselho = st_UF.RS
								.profissional.conselhoProfissional.numeroConselho = ""
								.profissional.conselhoProfissional.siglaConselho = st_conselhoProfissional.CRM
								.profissional.cbos = st_CBOS.Item000000
								.profissional.cbosSpecified = True

							End With

							' Each guide holds exactly one expense: the despesas built for this
							' row.
							outrasDespesas.despesa = New ct_outrasDespesasDespesa() {despesas}

						Next
					End If

					' First pass: the message is serialized without an epilogue only to obtain the
					' text the hash is computed over.
					Dim ser As New XmlSerializer(GetType(mensagemTISS))

					Dim memStr As New System.IO.MemoryStream()
					Dim writer As New System.IO.StreamWriter(memStr)

					Dim names As New XmlSerializerNamespaces()
					names.Add("ansTISS", "http://www.ans.gov.br/padroes/tiss/schemas")
					names.Add("soapenv", "http://schemas.xmlsoap.org/soap/envelope/")
					names.Add("v20", "http://www.ans.gov.br/tiss/ws/tipos/tissLoteGuias/v20203")

					ser.Serialize(writer, mensagem, names)

					memStr.Position = 0
					' The buffer is sized to the stream length, so the whole serialized output is
					' decoded in one read.
					Dim buffer As Byte() = New Byte(CInt(memStr.Length - 1)) {}
					memStr.Read(buffer, 0, CInt(memStr.Length))
					memStr.Close()

					Dim xml As String = New UTF8Encoding().GetString(buffer, 0, buffer.Length)
					' The same replacement and declaration removal run on both passes, so the span
					' hashed here matches the text written to the file.
					xml = xml.Replace("<ansTISS:registroANS>004800930048</ansTISS:registroANS>", String.Format("<ansTISS:codigoPrestadorNaOperadora>{0}<ansTISS:codigoPrestadorNaOperadora>004800930048</ansTISS:codigoPrestadorNaOperadora>{0}</ansTISS:codigoPrestadorNaOperadora>", Environment.NewLine))
					xml = xml.Replace("<?xml version=""1.0"" encoding=""utf-8""?>", "")
					' This drops the line break left in front of the root element once the
					' declaration text is removed (CR LF on Windows, LF elsewhere). It assumes the
					' declaration is the first thing the serializer writes.
					xml = xml.TrimStart()

					mensagem.epilogo = New mensagemTISSEpilogo()
					' The hash covers the text from the first <ansTISS:cabecalho> through the last
					' </ansTISS:prestadorParaOperadora>, encoded as ISO-8859-1. It is stored on
					' mensagem before the second serialization.
					mensagem.epilogo.hash = GeraHash(xml, "<ansTISS:cabecalho>", "</ansTISS:prestadorParaOperadora>", System.Text.Encoding.GetEncoding("ISO-8859-1"))

					Dim serX As New XmlSerializer(GetType(mensagemTISS))
					Dim namesX As New XmlSerializerNamespaces()
					Dim memStrX As New System.IO.MemoryStream()
					Dim writerX As New System.IO.StreamWriter(memStrX)
					namesX.Add("ansTISS", "http://www.ans.gov.br/padroes/tiss/schemas")
					namesX.Add("soapenv", "http://schemas.xmlsoap.org/soap/envelope/")
					namesX.Add("v20", "http://www.ans.gov.br/tiss/ws/tipos/tissLoteGuias/v20203")
					' Second pass: the same object, now carrying the hash, is serialized to give
					' the text that is written to the file and returned.
					serX.Serialize(writerX, mensagem, namesX)
					memStrX.Position = 0
					Dim bufferX As Byte() = New Byte(CInt(memStrX.Length - 1)) {}
					memStrX.Read(bufferX, 0, CInt(memStrX.Length))
					memStrX.Close()
					Dim XML2 As String = New UTF8Encoding().GetString(bufferX, 0, bufferX.Length)
					XML2 = XML2.Replace("<ansTISS:registroANS>004800930048</ansTISS:registroANS>", String.Format("<ansTISS:codigoPrestadorNaOperadora>{0}<ansTISS:codigoPrestadorNaOperadora>004800930048</ansTISS:codigoPrestadorNaOperadora>{0}</ansTISS:codigoPrestadorNaOperadora>", Environment.NewLine))
					XML2 = XML2.Replace("<?xml version=""1.0"" encoding=""utf-8""?>", "")
					XML2 = XML2.TrimStart()
					' File.CreateText overwrites any existing file with the same name.
					Dim arquivo As IO.StreamWriter = IO.File.CreateText(sXmlFile)
					arquivo.Write(XML2)
					arquivo.Close()
					sConteudoXML = XML2
				End If

			Catch e As Exception
				objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabCONTAAPROPRIACAOPlural")), e)
			End Try
			' The connection is released after the file is written and before any wrapped error is
			' thrown.
			If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbConn)
			If Not objException Is Nothing Then
				Throw objException
			End If

			Return True
		Catch ex As Exception
			Throw
		End Try

	End Function

	''' <summary>
	''' Returns the MD5 of the span from the first TagInicio through the end of the last TagFim,
	''' encoded with Enc, as 32 uppercase hex digits. Throws ApplicationException when either tag is
	''' missing.
	''' </summary>
	Private Shared Function GeraHash(ByVal Arquivo As String, ByVal TagInicio As String, ByVal TagFim As String, ByVal Enc As Object) As String
		Dim strOut As String = String.Empty
		Dim md5Provider As New System.Security.Cryptography.MD5CryptoServiceProvider()

		'Verifica se o conteudo existe no arquivo (Para criar um Hash o arquivo tem que ter as duas Tags )
		If Not Arquivo.Contains(TagInicio) Then
			Throw New ApplicationException(String.Format("Tag '{0}' não encontrado no arquivo!", TagInicio))
		End If

		If Not Arquivo.Contains(TagFim) Then
			Throw New ApplicationException(String.Format("Tag '{0}' não encontrado no arquivo!", TagFim))
		End If

		Dim start As Integer = Arquivo.IndexOf(TagInicio)
		Dim finish As Integer = Arquivo.LastIndexOf(TagFim)
		' Example: TagInicio at index 10 and a 33-character TagFim starting at 500 give
		' Substring(10, 523), which ends just after the closing tag.
		Arquivo = Arquivo.Substring(start, finish - start + TagFim.Length)
		Dim tmpSource() As Byte = Enc.GetBytes(Arquivo)
		Dim tmpHash() As Byte = md5Provider.ComputeHash(tmpSource)


		For Each cont As Byte In tmpHash
			' Hex drops leading zeros, so PadLeft restores two digits per byte: byte 10 gives "A",
			' which becomes "0A".
			strOut &= Hex(cont).ToString().PadLeft(2, "0"c)
		Next

		Return strOut
	End Function

	''' <summary>
	''' Has the ValidationEventHandler signature and writes each schema validation message to the
	''' console.
	''' </summary>
	Private Shared Sub ValidationCallBack _
	(ByVal sender As Object, ByVal e As System.Xml.Schema.ValidationEventArgs)
		Console.WriteLine("Validation Error: {0}", e.Message)
	End Sub
#End Region

End Class
