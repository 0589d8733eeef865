' Loads, lists, saves and deletes rows of the FECHAMENTOS table for BOFechamento objects, and
' recomputes their client counts from CLIENTES. Every public method either opens its own
' connection through DBControl, using the object's CurrentDB or UseDB for the list, or reuses the
' connection of the caller's transaction, and it releases only connections it opened itself. The
' single-row loads build on SqlSelect and copy the current reader row through CarregaDR, while the
' list query builds its WHERE through MontaFiltros with a shared bWhere flag. Salva and Remove
' open their own transaction when none is given, and Salva relies on the TSTAMP read by the loads
' for its concurrency check. Failures are wrapped in ApplicationException with localized messages
' from TeldeRex.ML.
Imports System.Text

Public Class DBFechamento

	Friend BOFechamento As Object

	''' <summary>
	''' Loads one row by primary key into obj and returns True only if a row was found; with no
	''' match obj is left untouched and False comes back. Trans is late-bound: when given, its
	''' connection is borrowed and left open for the caller. Query errors are held in exception
	''' until the connection has been released, then rethrown, so a failed read does not leak a
	''' pooled connection.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOFechamento, ByVal CodFechamento As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim bRet As Boolean = False
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sql As StringBuilder
		Dim exception As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		If Trans Is Nothing Then
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabFECHAMENTOSSingular")), ex)
			End Try
		Else
			' The connection belongs to the caller's transaction, so it is not released at the end
			' of this method.
			cn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If
		Try
			sql = New StringBuilder
			sql.Append(SqlSelect)
			sql.Append("WHERE  COD_FECHAMENTO = @COD_FECHAMENTO ")
			Using cmd As New SqlClient.SqlCommand(sql.ToString, cn)
				cmd.Parameters.AddWithValue("@COD_FECHAMENTO", CodFechamento)
				If Trans IsNot Nothing Then cmd.Transaction = Trans
				dr = cmd.ExecuteReader
				If dr.Read Then
					bRet = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
			End Using
		Catch ex As Exception
			' The reader may still be open if the failure happened after ExecuteReader, and it
			' must be closed before the connection goes back to DBControl.
			DBControl.FechaDataReader(dr)
			exception = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabFECHAMENTOSSingular")), ex)
		End Try
		' Runs on both the success and failure paths, before the deferred exception is thrown.
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
		If exception IsNot Nothing Then Throw exception

		Return bRet
	End Function

	''' <summary>
	''' Loads by the alternate key of singular code plus base date and returns whether a row
	''' matched. No return type is declared, so the Boolean comes back as Object. A Nothing
	''' CodSingular or DataBase makes .Value throw inside the Try, and that surfaces as the load
	''' error rather than a null error.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOFechamento, ByVal CodSingular As Global.System.Nullable(Of Integer), ByVal DataBase As Global.System.Nullable(Of Date), Optional ByVal Trans As Object = Nothing)
		Dim bRet As Boolean = False
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sql As StringBuilder
		Dim exception As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		If Trans Is Nothing Then
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabFECHAMENTOSSingular")), ex)
			End Try
		Else
			cn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If
		Try
			Using cmd As New SqlClient.SqlCommand
				sql = New StringBuilder
				sql.Append(SqlSelect)
				sql.Append("WHERE  COD_SINGULAR = @COD_SINGULAR ")
				cmd.Parameters.AddWithValue("@COD_SINGULAR", CodSingular.Value)
				' DATA must equal the given value exactly, time part included, because it is
				' compared with = and not as a range.
				sql.Append("AND  DATA = @DATA_BASE ")
				cmd.Parameters.AddWithValue("@DATA_BASE", DataBase.Value)
				cmd.CommandText = sql.ToString
				cmd.Connection = cn
				If Trans IsNot Nothing Then cmd.Transaction = Trans
				dr = cmd.ExecuteReader
				If dr.Read Then
					bRet = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
				' Cleared so the catch block does not try to close a reader that is already
				' closed.
				dr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			exception = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabFECHAMENTOSSingular")), ex)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
		If exception IsNot Nothing Then Throw exception

		Return bRet
	End Function

	''' <summary>
	''' Fills oList.Items with one entry per matching closing, labelled with the singular name and
	''' the month/year of DATA and valued with COD_FECHAMENTO. Filtro narrows the rows,
	''' oExceptionList holds codes to leave out, and nMaxReg above zero caps the row count. Without
	''' a transaction it connects to UseDB, which defaults to production, not to any object's
	''' CurrentDB.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroFechamento, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sql As StringBuilder
		Dim exception As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		If Trans Is Nothing Then
			Try
				cn = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabFECHAMENTOSSingular")), ex)
			End Try
		Else
			cn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If
		Try
			Using cmd As New SqlClient.SqlCommand
				sql = New StringBuilder
				sql.Append("SELECT	")
				' Zero or a negative value leaves the query unlimited; for example nMaxReg = 50
				' yields "SELECT TOP 50 ...".
				If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
				' Builds the label in SQL: for a singular named ABC and DATA in March 2024 the
				' text is "ABC 3/2024".
				sql.Append("COD_FECHAMENTO, S.NOME +' '+ CAST(MONTH(DATA) AS VARCHAR(2)) +'/'+ CAST(YEAR(DATA) AS VARCHAR(4))  ")
				' The aliases P and S are required because MontaFiltros writes its predicates
				' against P. and S. columns.
				sql.Append("FROM	FECHAMENTOS AS P INNER JOIN ")
				sql.Append("     SINGULARES S ON P.COD_SINGULAR=S.COD_SINGULAR ")
				' bWhere comes back True if any filter was added, so the exclusion clause below
				' knows whether to start with WHERE or AND.
				MontaFiltros(Filtro, sql, cmd, bWhere)

				If oExceptionList IsNot Nothing Then
					If oExceptionList.Items.Count > 0 Then
						If Not bWhere Then
							sql.Append(" WHERE ")
							bWhere = True
						Else
							sql.Append(" AND ")
						End If
						' An empty exception list adds nothing, which avoids an empty NOT IN ( )
						' clause.
						sql.Append(" COD_FECHAMENTO NOT IN ( ")
						Dim oBD As New System.Text.StringBuilder()
						Dim nExc As Integer = 0
						' Each excluded value becomes its own numbered parameter; three items give
						' "NOT IN ( @Exc0,@Exc1,@Exc2 )" with @Exc0 to @Exc2 bound to their
						' Values.
						For Each li As SyleNia.ListItem In oExceptionList.Items
							If oBD.Length > 0 Then oBD.Append(",")
							oBD.Append("@Exc" & nExc.ToString)
							cmd.Parameters.AddWithValue("@Exc" & nExc.ToString, li.Value)
							nExc += 1
						Next
						sql.Append(oBD.ToString)
						sql.Append(" ) ")
					End If
				End If

				' Sorts on the composed label, which is text, so for example "ABC 10/2024" sorts
				' before "ABC 2/2024".
				sql.Append("ORDER BY 2 ")

				cmd.CommandText = sql.ToString
				cmd.Connection = cn
				If Trans IsNot Nothing Then cmd.Transaction = Trans
				dr = cmd.ExecuteReader
				' Cleared only after the query has started, so if ExecuteReader fails the list
				' keeps its old items; a failure partway through reading leaves it partly filled.
				oList.Items.Clear()
				Do While dr.Read
					' The label from column 1 is passed first and the code from column 0 second,
					' both converted to strings.
					oList.Items.Add(New SyleNia.ListItem(CStr(dr.Item(1)), CStr(dr.Item(0))))
				Loop
				dr.Close()
				dr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			exception = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaListaM"), TeldeRex.ML.Valor("TabFECHAMENTOSPlural")), ex)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
		If exception IsNot Nothing Then Throw exception
	End Sub

	''' <summary>
	''' Appends one parameterized predicate for each filter property that is set, joined with AND
	''' after a single WHERE. bWhere is shared with the caller in both directions, so clauses the
	''' caller added earlier or later join the same condition. Plain properties test equality,
	''' I-suffixed ones are inclusive lower bounds and F-suffixed ones inclusive upper bounds, so
	''' setting both gives a range. A Nothing Filtro adds nothing, and the query must alias
	''' FECHAMENTOS as P and SINGULARES as S.
	''' </summary>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroFechamento, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
		If Filtro IsNot Nothing Then
			If Filtro.CodFechamento IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_FECHAMENTO = @CodFechamento ")
				oCmd.Parameters.AddWithValue("@CodFechamento", Filtro.CodFechamento.Value)
			End If
			If Filtro.CodFechamentoI IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_FECHAMENTO >= @CodFechamentoI ")
				oCmd.Parameters.AddWithValue("@CodFechamentoI", Filtro.CodFechamentoI.Value)
			End If
			If Filtro.CodFechamentoF IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_FECHAMENTO <= @CodFechamentoF ")
				oCmd.Parameters.AddWithValue("@CodFechamentoF", Filtro.CodFechamentoF.Value)
			End If
			If Filtro.CodSingular IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_SINGULAR = @CodSingular ")
				oCmd.Parameters.AddWithValue("@CodSingular", Filtro.CodSingular.Value)
			End If
			If Filtro.CodSingularI IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_SINGULAR >= @CodSingularI ")
				oCmd.Parameters.AddWithValue("@CodSingularI", Filtro.CodSingularI.Value)
			End If
			If Filtro.CodSingularF IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_SINGULAR <= @CodSingularF ")
				oCmd.Parameters.AddWithValue("@CodSingularF", Filtro.CodSingularF.Value)
			End If
			If Filtro.CodUsuario IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO = @CodUsuario ")
				oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
			End If
			If Filtro.CodUsuarioI IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
				oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
			End If
			If Filtro.CodUsuarioF IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
				oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
			End If
			If Filtro.Data IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA = @Data ")
				oCmd.Parameters.AddWithValue("@Data", Filtro.Data.Value)
			End If
			If Filtro.DataI IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA >= @DataI ")
				oCmd.Parameters.AddWithValue("@DataI", Filtro.DataI.Value)
			End If
			If Filtro.DataF IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA <= @DataF ")
				oCmd.Parameters.AddWithValue("@DataF", Filtro.DataF.Value)
			End If
			If Filtro.Exclusoes IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.EXCLUSOES = @Exclusoes ")
				oCmd.Parameters.AddWithValue("@Exclusoes", Filtro.Exclusoes.Value)
			End If
			If Filtro.ExclusoesI IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.EXCLUSOES >= @ExclusoesI ")
				oCmd.Parameters.AddWithValue("@ExclusoesI", Filtro.ExclusoesI.Value)
			End If
			If Filtro.ExclusoesF IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.EXCLUSOES <= @ExclusoesF ")
				oCmd.Parameters.AddWithValue("@ExclusoesF", Filtro.ExclusoesF.Value)
			End If
			If Filtro.Inclusoes IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.INCLUSOES = @Inclusoes ")
				oCmd.Parameters.AddWithValue("@Inclusoes", Filtro.Inclusoes.Value)
			End If
			If Filtro.InclusoesI IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.INCLUSOES >= @InclusoesI ")
				oCmd.Parameters.AddWithValue("@InclusoesI", Filtro.InclusoesI.Value)
			End If
			If Filtro.InclusoesF IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.INCLUSOES <= @InclusoesF ")
				oCmd.Parameters.AddWithValue("@InclusoesF", Filtro.InclusoesF.Value)
			End If
			If Filtro.Total IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.TOTAL = @Total ")
				oCmd.Parameters.AddWithValue("@Total", Filtro.Total.Value)
			End If
			If Filtro.TotalI IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.TOTAL >= @TotalI ")
				oCmd.Parameters.AddWithValue("@TotalI", Filtro.TotalI.Value)
			End If
			If Filtro.TotalF IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.TOTAL <= @TotalF ")
				oCmd.Parameters.AddWithValue("@TotalF", Filtro.TotalF.Value)
			End If
			' Nome is bound as given with LIKE, so any wildcards must already be in the value;
			' without them the match is exact.
			If Not String.IsNullOrEmpty(Filtro.Nome) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	S.NOME LIKE @Nome ")
				oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
			End If
		End If
	End Sub

	''' <summary>
	''' Returns the column list shared by the single-row loads. It ends with "FROM FECHAMENTOS " and
	''' a trailing space so callers can append WHERE directly. The table has no alias, so
	''' MontaFiltros's P. and S. predicates do not fit this text.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New StringBuilder
		sb.Append("SELECT	COD_FECHAMENTO ")
		sb.Append("	,COD_SINGULAR ")
		sb.Append("	,COD_USUARIO ")
		sb.Append("	,DATA ")
		sb.Append("	,EXCLUSOES ")
		sb.Append("	,INCLUSOES ")
		sb.Append("	,TOTAL ")
		' The stamp is read as INT so it fits the Integer field that Salva later compares against.
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM	FECHAMENTOS ")
		Return sb.ToString
	End Function

	''' <summary>
	''' Copies the reader's current row into obj by column name, mapping DBNull to Nothing for each
	''' nullable field. It must be called only after Read has returned True, and it writes the
	''' underscore fields directly rather than through properties.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOFechamento)
		If oDR.Item("COD_FECHAMENTO") IsNot DBNull.Value Then obj._CodFechamento = CType(oDR.Item("COD_FECHAMENTO"), Integer) Else obj._CodFechamento = Nothing
		If oDR.Item("COD_SINGULAR") IsNot DBNull.Value Then obj._CodSingular = CType(oDR.Item("COD_SINGULAR"), Integer) Else obj._CodSingular = Nothing
		If oDR.Item("COD_USUARIO") IsNot DBNull.Value Then obj._CodUsuario = CType(oDR.Item("COD_USUARIO"), Integer) Else obj._CodUsuario = Nothing
		If oDR.Item("DATA") IsNot DBNull.Value Then obj._Data = CType(oDR.Item("DATA"), Date) Else obj._Data = Nothing
		If oDR.Item("EXCLUSOES") IsNot DBNull.Value Then obj._Exclusoes = CType(oDR.Item("EXCLUSOES"), Integer) Else obj._Exclusoes = Nothing
		If oDR.Item("INCLUSOES") IsNot DBNull.Value Then obj._Inclusoes = CType(oDR.Item("INCLUSOES"), Integer) Else obj._Inclusoes = Nothing
		If oDR.Item("TOTAL") IsNot DBNull.Value Then obj._Total = CType(oDR.Item("TOTAL"), Integer) Else obj._Total = Nothing
		If oDR.Item("TSTAMP") IsNot DBNull.Value Then obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer) Else obj._Tstamp = Nothing
	End Sub

	''' <summary>
	''' Inserts obj when _CodFechamento is Nothing, otherwise updates the row that has the same key
	''' and stamp. Afterwards it stores the new identity (on insert) and the fresh TSTAMP back into
	''' obj. Without Trans it opens and commits its own transaction, so the write and the read-backs
	''' are atomic. A zero-row update, meaning the row was deleted or changed since it was loaded,
	''' raises the "data changed" error.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOFechamento, Optional ByVal Trans As Object = Nothing)
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sql As StringBuilder
		Dim exception As ApplicationException = Nothing
		Dim bTransExterna As Boolean
		Dim bIsInsert As Boolean
		If Trans Is Nothing Then
			bTransExterna = False
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabFECHAMENTOSSingular")), ex)
			End Try
		Else
			bTransExterna = True
			cn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If
		Try

			' A transaction is opened only when the caller gave none; bTransExterna records who
			' must commit, roll back and release.
			If Not bTransExterna Then
				Trans = cn.BeginTransaction
			End If

			Using cmd As New SqlClient.SqlCommand
				cmd.Connection = cn
				cmd.Transaction = Trans
				sql = New StringBuilder
				With cmd
					' The key being Nothing is the only test for insert versus update, so a loaded
					' object always takes the update path.
					If obj._CodFechamento Is Nothing Then
						bIsInsert = True
						sql.Append("INSERT INTO FECHAMENTOS( ")
						sql.Append("	COD_SINGULAR ")
						sql.Append("	,COD_USUARIO ")
						sql.Append("	,DATA ")
						sql.Append("	,EXCLUSOES ")
						sql.Append("	,INCLUSOES ")
						sql.Append("	,TOTAL ")
						sql.Append(") VALUES ( ")
						sql.Append("	@COD_SINGULAR ")
						sql.Append("	,@COD_USUARIO ")
						sql.Append("	,@DATA ")
						sql.Append("	,@EXCLUSOES ")
						sql.Append("	,@INCLUSOES ")
						sql.Append("	,@TOTAL ")
						sql.Append(") ")
					Else
						sql.Append("UPDATE FECHAMENTOS SET ")
						sql.Append("	COD_SINGULAR = @COD_SINGULAR ")
						sql.Append("	,COD_USUARIO = @COD_USUARIO ")
						sql.Append("	,DATA = @DATA ")
						sql.Append("	,EXCLUSOES = @EXCLUSOES ")
						sql.Append("	,INCLUSOES = @INCLUSOES ")
						sql.Append("	,TOTAL = @TOTAL ")
						sql.Append("WHERE	COD_FECHAMENTO = @COD_FECHAMENTO ")
						.Parameters.AddWithValue("@COD_FECHAMENTO", obj._CodFechamento.Value)
						' TSTAMP was read as an INT by SqlSelect, so the row's stamp is cast to INT
						' here. The row version changes on every write, so a stale value makes the
						' update match zero rows.
						sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If
					If obj._CodSingular IsNot Nothing Then
						.Parameters.AddWithValue("@COD_SINGULAR", obj._CodSingular.Value)
					Else
						' A typed parameter with DBNull stores SQL NULL in the column while
						' keeping an explicit Int type for the parameter.
						.Parameters.Add("@COD_SINGULAR", Data.SqlDbType.Int)
						.Parameters("@COD_SINGULAR").Value = DBNull.Value
					End If
					If obj._CodUsuario IsNot Nothing Then
						.Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
					Else
						.Parameters.Add("@COD_USUARIO", Data.SqlDbType.Int)
						.Parameters("@COD_USUARIO").Value = DBNull.Value
					End If
					If obj._Data IsNot Nothing Then
						.Parameters.AddWithValue("@DATA", obj._Data.Value)
					Else
						.Parameters.Add("@DATA", Data.SqlDbType.DateTime)
						.Parameters("@DATA").Value = DBNull.Value
					End If
					If obj._Exclusoes IsNot Nothing Then
						.Parameters.AddWithValue("@EXCLUSOES", obj._Exclusoes.Value)
					Else
						.Parameters.Add("@EXCLUSOES", Data.SqlDbType.Int)
						.Parameters("@EXCLUSOES").Value = DBNull.Value
					End If
					If obj._Inclusoes IsNot Nothing Then
						.Parameters.AddWithValue("@INCLUSOES", obj._Inclusoes.Value)
					Else
						.Parameters.Add("@INCLUSOES", Data.SqlDbType.Int)
						.Parameters("@INCLUSOES").Value = DBNull.Value
					End If
					If obj._Total IsNot Nothing Then
						.Parameters.AddWithValue("@TOTAL", obj._Total.Value)
					Else
						.Parameters.Add("@TOTAL", Data.SqlDbType.Int)
						.Parameters("@TOTAL").Value = DBNull.Value
					End If
					.CommandText = sql.ToString
					' For an update, zero means the key or stamp no longer matched; the own
					' transaction is rolled back here and Exit Try jumps to the Finally, with the
					' exception thrown at the end of the method.
					If .ExecuteNonQuery = 0 Then
						exception = New ApplicationException(String.Format(TeldeRex.ML.Valor("WDadoAlteradoM"), TeldeRex.ML.Valor("TabFECHAMENTOSSingular")))
						If Not bTransExterna Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
				End With
				If bIsInsert Then
					cmd.Parameters.Clear()
					' Reads the identity generated on this connection by the INSERT just run,
					' inside the same transaction.
					cmd.CommandText = "SELECT @@IDENTITY"
					obj._CodFechamento = CInt(cmd.ExecuteScalar)
				End If
				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value.
				cmd.Parameters.Clear()
				cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM FECHAMENTOS WHERE COD_FECHAMENTO = @COD_FECHAMENTO"
				cmd.Parameters.AddWithValue("@COD_FECHAMENTO", obj._CodFechamento.Value)
				obj._Tstamp = CInt(cmd.ExecuteScalar())
			End Using
			If Not bTransExterna Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlClient.SqlException
			' A duplicate-key error gets a message naming the singular code and base date as the
			' pair that can't repeat, the same pair CarregaAK1 looks up by.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				exception = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroJaCadastradoM"), TeldeRex.ML.Valor("TabFECHAMENTOSSingular"), String.Format("{0} {1},{2}.", TeldeRex.ML.Valor("WNaoPodeHaverRepeticaoEntre"), TeldeRex.ML.Valor("frmFechamentosColCOD_SINGULAR"), TeldeRex.ML.Valor("frmFechamentosColDATA_BASE"))), ex)
			Else
				exception = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), TeldeRex.ML.Valor("TabFECHAMENTOSSingular")), ex)
			End If
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				' A SqlTransaction that has already ended reports Connection as Nothing, and
				' rolling it back again would throw over the original error.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw exception
		Catch ex As Exception
			exception = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), TeldeRex.ML.Valor("TabFECHAMENTOSSingular")), ex)
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw exception
		Finally
			' On a failed insert the object goes back to "new" so a retry inserts again instead of
			' updating a row that was rolled back.
			If bIsInsert AndAlso exception IsNot Nothing Then obj._CodFechamento = Nothing : obj._Tstamp = Nothing
			' The Finally releases the connection even though both catch blocks throw.
			If Not bTransExterna Then DBControl.ReleaseDBConnection(cn)
		End Try
		' Reached only through the Exit Try path after a zero-row update.
		If exception IsNot Nothing Then Throw exception
	End Sub

	''' <summary>
	''' Deletes the row with obj's key, with no stamp check, so it removes the row even if another
	''' user changed it. The affected count is not checked, so a missing row raises no error. A
	''' Nothing key makes .Value throw, which surfaces as the removal error. Errors are held until
	''' the own transaction is rolled back and the connection released, then rethrown.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOFechamento, Optional ByVal Trans As Object = Nothing)
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sql As StringBuilder
		Dim exception As ApplicationException = Nothing
		Dim bTransExterna As Boolean

		If Trans Is Nothing Then
			bTransExterna = False
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabFECHAMENTOSSingular")), ex)
			End Try
		Else
			bTransExterna = True
			cn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If
		Try
			If Not bTransExterna Then
				Trans = cn.BeginTransaction
			End If

			Using cmd As New SqlClient.SqlCommand
				cmd.Connection = cn
				cmd.Transaction = Trans
				With cmd
					sql = New StringBuilder
					sql.Append("DELETE FROM FECHAMENTOS ")
					sql.Append("WHERE	COD_FECHAMENTO = @COD_FECHAMENTO ")
					.Parameters.AddWithValue("@COD_FECHAMENTO", obj._CodFechamento.Value)
					.CommandText = sql.ToString
					.ExecuteNonQuery()
				End With
			End Using
			If Not bTransExterna Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlClient.SqlException
			' A dependency error, meaning other rows still reference this closing, gets its own
			' message instead of the generic removal error.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				exception = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDependenciaM"), TeldeRex.ML.Valor("TabFECHAMENTOSSingular")), ex)
			Else
				exception = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDo"), TeldeRex.ML.Valor("TabFECHAMENTOSSingular")), ex)
			End If
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			exception = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDo"), TeldeRex.ML.Valor("TabFECHAMENTOSSingular")), ex)
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try
		If Not bTransExterna Then DBControl.ReleaseDBConnection(cn)
		If exception IsNot Nothing Then Throw exception
	End Sub

	''' <summary>
	''' Recomputes Total, Inclusoes and Exclusoes on obj for its singular from CLIENTES. Clients are
	''' linked to the singular through CAMPO3 = COD_EXTERNO. Nothing is written to FECHAMENTOS; the
	''' caller must call Salva to store the new values. obj.CodSingular and obj.DataBase must have
	''' values, or the load error is raised.
	''' </summary>
	Public Shared Sub AtualizaValores(ByRef obj As BOFechamento, Optional ByVal Trans As Object = Nothing)
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sql As StringBuilder
		Dim exception As ApplicationException = Nothing
		Dim oVal As Object

		If Trans Is Nothing Then
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabFECHAMENTOSSingular")), ex)
			End Try
		Else
			cn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If
		Try
			Using cmd As New SqlClient.SqlCommand
				sql = New StringBuilder
				sql.Append("SELECT COUNT(*) ")
				sql.Append("  FROM CLIENTES C INNER JOIN ")
				sql.Append("       SINGULARES S ON C.CAMPO3 = S.COD_EXTERNO")
				sql.Append(" WHERE S.COD_SINGULAR = @CodSingular ")
				sql.Append("   AND C.DATA_EXCLUSAO IS NULL ")
				' The same command and this one parameter are reused by all three counts; only
				' CommandText changes between them.
				cmd.Parameters.AddWithValue("@CodSingular", obj.CodSingular.Value)
				cmd.CommandText = sql.ToString
				cmd.Connection = cn
				If Trans IsNot Nothing Then cmd.Transaction = Trans
				oVal = cmd.ExecuteScalar
				' COUNT(*) returns a single number, zero when nothing matches, so the assignment
				' happens on each successful query.
				If oVal IsNot Nothing Then
					If IsNumeric(oVal) Then obj.Total = CInt(oVal)
				End If

				sql = New StringBuilder
				sql.Append("SELECT COUNT(*) ")
				sql.Append("  FROM CLIENTES C INNER JOIN ")
				sql.Append("       SINGULARES S ON C.CAMPO3 = S.COD_EXTERNO")
				sql.Append(" WHERE S.COD_SINGULAR = @CodSingular ")
				' The range covers the calendar month of DataBase as [first day, first day of next
				' month). For DataBase in December 2023 it reads '2023-12-01' to '2024-1-01', with
				' the year taken from AddMonths(1) so the rollover lands in the next year.
				sql.AppendFormat(" AND C.DATA_INCLUSAO >= '{0}-{1}-01' AND C.DATA_INCLUSAO < '{3}-{2}-01' ", obj.DataBase.Value.Year, obj.DataBase.Value.Month, obj.DataBase.Value.AddMonths(1).Month, obj.DataBase.Value.AddMonths(1).Year)
				cmd.CommandText = sql.ToString
				oVal = cmd.ExecuteScalar
				If oVal IsNot Nothing Then
					If IsNumeric(oVal) Then obj.Inclusoes = CInt(oVal)
				End If

				sql = New StringBuilder
				sql.Append("SELECT COUNT(*) ")
				sql.Append("  FROM CLIENTES C INNER JOIN ")
				sql.Append("       SINGULARES S ON C.CAMPO3 = S.COD_EXTERNO")
				sql.Append(" WHERE S.COD_SINGULAR = @CodSingular ")
				' Same month range as the inclusions, applied to DATA_EXCLUSAO. A client added and
				' removed in the same month counts in both figures, because the inclusion query
				' does not filter on DATA_EXCLUSAO.
				sql.AppendFormat(" AND C.DATA_EXCLUSAO >= '{0}-{1}-01' AND C.DATA_EXCLUSAO < '{3}-{2}-01' ", obj.DataBase.Value.Year, obj.DataBase.Value.Month, obj.DataBase.Value.AddMonths(1).Month, obj.DataBase.Value.AddMonths(1).Year)
				cmd.CommandText = sql.ToString
				oVal = cmd.ExecuteScalar
				If oVal IsNot Nothing Then
					If IsNumeric(oVal) Then obj.Exclusoes = CInt(oVal)
				End If
			End Using
		Catch ex As Exception
			exception = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabFECHAMENTOSSingular")), ex)
		End Try
		' Caller-owned connections stay open, and the deferred load error is rethrown only after
		' release.
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
		If exception IsNot Nothing Then Throw exception
	End Sub

End Class
