' Reads and writes rows of the CHECKLIST_VALORES_INTERVALOS table, each holding one question's
' code, a conformity flag, up to four interval bounds, a text and a stamp. The read methods start
' from the SqlSelect text, add a WHERE clause (fixed, or built by MontaFiltros), run it and map
' each row into a BOChecklistValorIntervalo through CarregaDR. Salva and Remove write through
' parameters, and ParametrosSqlCommand supplies Salva's values. An update succeeds only while
' TSTAMP, cast to INT, still matches. Each method takes an optional Trans: when given, its
' connection and transaction are used and left open; otherwise the method opens its own
' connection, and its own transaction for writes, and releases the connection before any later
' failure reaches the caller.
Imports TeldeRex

Namespace Checklist
''' <summary>
''' All members are Shared and the class keeps no state between calls, so each call works with its
''' own command and reader.
''' </summary>
Public Class DBChecklistValorIntervalo
''' <summary>
''' Loads the row with the given code into obj through CarregaDR and returns True if one was found.
''' When nothing matches, obj is left as it was and False is returned; only the first row read is
''' used.
''' </summary>
Public Shared Function Carrega(ByRef obj As BOChecklistValorIntervalo, ByVal CodChecklistValorIntervalo As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
	Dim cn As SqlClient.SqlConnection = Nothing
	Dim sb As Text.StringBuilder
	Dim ex As ApplicationException = Nothing
	Dim oDR As SqlClient.SqlDataReader = Nothing
	Dim bFound As Boolean = False

	' Without a caller's transaction, the method takes its own connection and releases it below.
	' With one, Trans is read late-bound and its connection stays with the caller.
	If Trans Is Nothing Then
		Try
			cn = DBControl.GetDBConnection(eDatabases.CHK)
		Catch e As Exception
			' Erro de comunicação com o banco
			Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_VALORES_INTERVALOSSingular")), e)
		End Try
	Else
		cn = Trans.Connection
	End If

	' From here on any failure is kept in ex instead of being thrown, so the connection release
	' below still runs before the error reaches the caller.
	Try
		sb = New Text.StringBuilder
		sb.Append(SqlSelect())
		sb.Append("WHERE  COD_CHECKLIST_VALOR_INTERVALO = @COD_CHECKLIST_VALOR_INTERVALO ")

		' Execute query
		Using cm As New SqlClient.SqlCommand(sb.ToString(), cn)
			cm.Parameters.AddWithValue("@COD_CHECKLIST_VALOR_INTERVALO", CodChecklistValorIntervalo)
			If Not Trans Is Nothing Then
				' A command on a connection with a pending local transaction must be enlisted in
				' that transaction, or SqlClient refuses to execute it.
				cm.Transaction = CType(Trans, SqlClient.SqlTransaction)
			End If

			oDR = cm.ExecuteReader

			If oDR.Read Then
				bFound = True
				CarregaDR(oDR, obj)
			End If

			oDR.Close()
		End Using
	Catch e As Exception
		' The reader can still be open if the failure came while reading, so it is handed to
		' DBControl.FechaDataReader before the error is wrapped.
		DBControl.FechaDataReader(oDR)
		ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_VALORES_INTERVALOSSingular")), e)
	End Try

	If Trans Is Nothing Then
		DBControl.ReleaseDBConnection(cn)
	End If

	If Not ex Is Nothing Then
		Throw ex
	End If

	Return bFound
End Function

''' <summary>
''' Finds the row for one question whose four bounds all equal the given values, treating a Nothing
''' bound as a required NULL. It fills obj through CarregaDR and returns whether a row was found.
''' </summary>
Public Shared Function CarregaAK1(ByRef obj As BOChecklistValorIntervalo, ByVal CodChecklistQuestao As Int32, ByVal MaiorAberto As Decimal?, ByVal MaiorFechado As Decimal?, ByVal MenorAberto As Decimal?, ByVal MenorFechado As Decimal?, Optional ByVal Trans As Object = Nothing)
	Dim cn As SqlClient.SqlConnection = Nothing
	Dim sb As Text.StringBuilder
	Dim ex As ApplicationException = Nothing
	Dim oDR As SqlClient.SqlDataReader = Nothing
	Dim bFound As Boolean = False

	If Trans Is Nothing Then
		Try
			cn = DBControl.GetDBConnection(eDatabases.CHK)
		Catch e As Exception
			' Erro de comunicação com o banco
			Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_VALORES_INTERVALOSSingular")), e)
		End Try
	Else
		cn = Trans.Connection
	End If

	Try
		Using cm As New SqlClient.SqlCommand
			sb = New Text.StringBuilder
			sb.Append(SqlSelect())
			sb.Append("WHERE  COD_CHECKLIST_QUESTAO = @CodChecklistQuestao ")
			cm.Parameters.AddWithValue("@CodChecklistQuestao", CodChecklistQuestao)
			' In SQL, = never matches NULL, so each missing bound becomes IS NULL. Example:
			' MaiorAberto Nothing, MaiorFechado 10, MenorAberto 5, MenorFechado Nothing gives
			' MAIOR_ABERTO IS NULL AND MAIOR_FECHADO = @MaiorFechado AND MENOR_ABERTO =
			' @MenorAberto AND MENOR_FECHADO IS NULL.
			If Not MaiorAberto Is Nothing Then
				sb.Append("AND  MAIOR_ABERTO = @MaiorAberto ")
				cm.Parameters.AddWithValue("@MaiorAberto", MaiorAberto)
			Else
				sb.Append("AND  MAIOR_ABERTO IS NULL ")
			End If
			If Not MaiorFechado Is Nothing Then
				sb.Append("AND  MAIOR_FECHADO = @MaiorFechado ")
				cm.Parameters.AddWithValue("@MaiorFechado", MaiorFechado)
			Else
				sb.Append("AND  MAIOR_FECHADO IS NULL ")
			End If
			If Not MenorAberto Is Nothing Then
				sb.Append("AND  MENOR_ABERTO = @MenorAberto ")
				cm.Parameters.AddWithValue("@MenorAberto", MenorAberto)
			Else
				sb.Append("AND  MENOR_ABERTO IS NULL ")
			End If
			If Not MenorFechado Is Nothing Then
				sb.Append("AND  MENOR_FECHADO = @MenorFechado ")
				cm.Parameters.AddWithValue("@MenorFechado", MenorFechado)
			Else
				sb.Append("AND  MENOR_FECHADO IS NULL ")
			End If
			' The text is assigned only after every clause is appended, because clauses and their
			' parameters are added together above.
			cm.CommandText = sb.ToString
			cm.Connection = cn
			If Not Trans Is Nothing Then
				cm.Transaction = CType(Trans, SqlClient.SqlTransaction)
			End If

			' Execute query
			oDR = cm.ExecuteReader

			If oDR.Read Then
				bFound = True
				CarregaDR(oDR, obj)
			End If

			oDR.Close()
			' Clearing the variable means the catch below gets Nothing rather than a reader that
			' is already closed.
			oDR = Nothing
		End Using
	Catch e As Exception
		DBControl.FechaDataReader(oDR)
		ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_VALORES_INTERVALOSSingular")), e)
	End Try

	If Trans Is Nothing Then
		DBControl.ReleaseDBConnection(cn)
	End If

	If Not ex Is Nothing Then
		Throw ex
	End If

	Return bFound
End Function

''' <summary>
''' Fills oList.Items with one SyleNia.ListItem per matching row, skipping rows whose code is in
''' oExceptionList. Each item's text is obj.Intervalo and its value is the code as a string. Both
''' lists are late-bound and must expose Items. oList is cleared only after the reader opens, so a
''' failure before that leaves it unchanged.
''' </summary>
Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroChecklistValorIntervalo, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
	Dim cn As SqlClient.SqlConnection = Nothing
	Dim sb As Text.StringBuilder
	Dim ex As ApplicationException = Nothing
	Dim oDR As SqlClient.SqlDataReader = Nothing
	Dim bWhere As Boolean = False

	If Trans Is Nothing Then
		Try
			cn = DBControl.GetDBConnection(eDatabases.CHK)
		Catch e As Exception
			' Erro de comunicação com o banco
			Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_VALORES_INTERVALOSSingular")), e)
		End Try
	Else
		cn = Trans.Connection
	End If

	Try
		Using cm As New SqlClient.SqlCommand
			sb = New Text.StringBuilder
			sb.Append(SqlSelect())
			' This must run before any filter is appended, because Replace changes every SELECT in
			' the builder, and here the builder holds only the SqlSelect text. Example: nMaxReg 50
			' gives SELECT TOP 50 followed by the columns; 0 or less returns all rows.
			If nMaxReg > 0 Then
				sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
			End If
			' bWhere comes back True if MontaFiltros wrote a WHERE, which decides whether the
			' exclusion begins with WHERE or AND.
			MontaFiltros(Filtro, sb, cm, bWhere)
			If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' Each excluded value gets its own numbered parameter, so three items produce NOT
				' IN ( @Exc0,@Exc1,@Exc2 ). A missing or empty list adds no clause, which also
				' avoids an empty NOT IN ().
				sb.Append(" P.COD_CHECKLIST_VALOR_INTERVALO NOT IN ( ")
				Dim sl As New Text.StringBuilder
				Dim nExc As Int32 = 0
				For Each Item As SyleNia.ListItem In oExceptionList.Items
					If sl.Length > 0 Then
						sl.Append(",")
					End If
					sl.Append("@Exc" & nExc.ToString())
					cm.Parameters.AddWithValue("@Exc" & nExc.ToString(), Item.Value)
					nExc += 1
				Next
				sb.Append(sl.ToString())
				sb.Append(" ) ")
			End If
			' Orders rows by the smallest non-null bound among the four, then by each bound in
			' turn. Example: a row with MENOR_FECHADO 5 and MAIOR_ABERTO 10 sorts by 5, ahead of a
			' row whose only bound is MENOR_ABERTO 7. A row with no bounds has a NULL key, which
			' SQL Server places first in ascending order.
			sb.Append("ORDER BY (select min(i) from (values (P.MENOR_ABERTO), (P.MENOR_FECHADO), (P.MAIOR_ABERTO), (P.MAIOR_FECHADO)) AS T(i) WHERE I is not null), " & _
				" P.MENOR_ABERTO, " & _
				" P.MENOR_FECHADO, P.MAIOR_ABERTO, P.MAIOR_FECHADO ")
			cm.CommandText = sb.ToString
			cm.Connection = cn
			If Not Trans Is Nothing Then
				cm.Transaction = CType(Trans, SqlClient.SqlTransaction)
			End If

			' Execute query
			oDR = cm.ExecuteReader()
			oList.Items.Clear()
			Do While oDR.Read
				Dim obj As New BOChecklistValorIntervalo
				CarregaDR(oDR, obj)
				oList.Items.Add(New SyleNia.ListItem(obj.Intervalo, CStr(obj.CodChecklistValorIntervalo.Value)))
			Loop

			oDR.Close()
			oDR = Nothing
		End Using
	Catch e As Exception
		DBControl.FechaDataReader(oDR)
		ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCHECKLIST_VALORES_INTERVALOSSingular")), e)
	End Try

	If Trans Is Nothing Then
		DBControl.ReleaseDBConnection(cn)
	End If

	If Not ex Is Nothing Then
		Throw ex
	End If
End Sub

''' <summary>
''' Returns every row matching Filtro as an array of loaded objects, in the same order as the list
''' method. When nothing matches, the array is empty rather than Nothing.
''' </summary>
Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistValorIntervalo, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOChecklistValorIntervalo()
	Dim cn As SqlClient.SqlConnection = Nothing
	Dim sb As Text.StringBuilder
	Dim ex As ApplicationException = Nothing
	Dim oDR As SqlClient.SqlDataReader = Nothing
	Dim bWhere As Boolean = False
	' The ArrayList gathers an unknown number of rows, and ToArray with the element type turns it
	' into a typed array at the end.
	Dim al As New ArrayList
	Dim Item As BOChecklistValorIntervalo

	If Trans Is Nothing Then
		Try
			cn = DBControl.GetDBConnection(eDatabases.CHK)
		Catch e As Exception
			' Erro de comunicação com o banco
			Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_VALORES_INTERVALOSSingular")), e)
		End Try
	Else
		cn = Trans.Connection
	End If

	Try
		Using cm As New SqlClient.SqlCommand
			sb = New Text.StringBuilder
			sb.Append(SqlSelect())
			If nMaxReg > 0 Then
				sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
			End If
			MontaFiltros(Filtro, sb, cm, bWhere)
			sb.Append("ORDER BY (select min(i) from (values (P.MENOR_ABERTO), (P.MENOR_FECHADO), (P.MAIOR_ABERTO), (P.MAIOR_FECHADO)) AS T(i) WHERE I is not null), " & _
				" P.MENOR_ABERTO, " & _
				" P.MENOR_FECHADO, P.MAIOR_ABERTO, P.MAIOR_FECHADO ")
			cm.CommandText = sb.ToString
			cm.Connection = cn
			If Not Trans Is Nothing Then
				cm.Transaction = CType(Trans, SqlClient.SqlTransaction)
			End If

			' Execute query
			oDR = cm.ExecuteReader()
			Do While oDR.Read()
				Item = New BOChecklistValorIntervalo
				CarregaDR(oDR, Item)
				al.Add(Item)
			Loop

			oDR.Close()
			oDR = Nothing
		End Using
	Catch e As Exception
		DBControl.FechaDataReader(oDR)
		ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabCHECKLIST_VALORES_INTERVALOSSingular")), e)
	End Try

	If Trans Is Nothing Then
		DBControl.ReleaseDBConnection(cn)
	End If

	If Not ex Is Nothing Then
		Throw ex
	End If

	Return CType(al.ToArray(GetType(BOChecklistValorIntervalo)), BOChecklistValorIntervalo())
End Function


''' <summary>
''' Appends one condition for each filter property that has a value, with a single WHERE and AND
''' between conditions, and adds the matching parameter to oCmd. bWhere is shared with the caller
''' both ways: pass True if sb already holds a WHERE, and read it afterwards to continue the clause.
''' A Nothing Filtro, or one with no values, adds nothing.
''' </summary>
Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChecklistValorIntervalo, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
	If Not Filtro Is Nothing Then
	
		If Not Filtro.Conforme Is Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			' Conditions use the alias P that SqlSelect gives the table.
			sb.Append("	P.CONFORME = @Conforme ")
			oCmd.Parameters.AddWithValue("@Conforme", Filtro.Conforme.Value)
		End If

		If Not Filtro.CodChecklistQuestao Is Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_CHECKLIST_QUESTAO = @CodChecklistQuestao ")
			oCmd.Parameters.AddWithValue("@CodChecklistQuestao", Filtro.CodChecklistQuestao.Value)
		End If

		If Not Filtro.CodChecklistValorIntervalo Is Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_CHECKLIST_VALOR_INTERVALO = @CodChecklistValorIntervalo ")
			oCmd.Parameters.AddWithValue("@CodChecklistValorIntervalo", Filtro.CodChecklistValorIntervalo.Value)
		End If

		If Not Filtro.Timestamp Is Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If

			' Keeps rows whose stamp, cast to INT the same way SqlSelect reads it, is greater than
			' the given value. The value is written into the text rather than added as a
			' parameter.
			sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
		End If


	End If
End Sub


''' <summary>
''' Builds the shared SELECT and FROM with no WHERE or ORDER BY, so each reader appends its own
''' clauses. The table alias P is relied on by MontaFiltros and the ORDER BY. TSTAMP comes back cast
''' to INT under its own name, the form CarregaDR stores and Salva compares.
''' </summary>
Protected Shared Function SqlSelect() As String
	Dim sb As New Text.StringBuilder
	sb.Append("SELECT" & vbTab & "CONFORME ")
	
	sb.Append(vbTab & ",COD_CHECKLIST_QUESTAO ")
	sb.Append(vbTab & ",COD_CHECKLIST_VALOR_INTERVALO ")
	sb.Append(" ,MAIOR_ABERTO ")
	sb.Append(" ,MAIOR_FECHADO ")
	sb.Append(" ,MENOR_ABERTO ")
	sb.Append(" ,MENOR_FECHADO ")
	sb.Append(vbTab & ",ORIENTACAO ")
	
	sb.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")

	sb.Append("FROM" & vbTab & "CHECKLIST_VALORES_INTERVALOS P ")

	Return sb.ToString()
End Function

''' <summary>
''' Copies the current reader row into obj by column name, so the order of the SELECT columns does
''' not matter. Each DBNull becomes Nothing, except ORIENTACAO, which becomes String.Empty. The
''' caller must already have called Read successfully.
''' </summary>
Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOChecklistValorIntervalo)
	

	If oDR("CONFORME") IsNot System.DBNull.Value Then
		obj._Conforme = CType(oDR("CONFORME"), Boolean?)
	Else
		obj._Conforme = Nothing
	End If
	
	If oDR("COD_CHECKLIST_QUESTAO") IsNot System.DBNull.Value Then
		obj._CodChecklistQuestao = CType(oDR("COD_CHECKLIST_QUESTAO"), Int32?)
	Else
		obj._CodChecklistQuestao = Nothing
	End If
	If oDR("COD_CHECKLIST_VALOR_INTERVALO") IsNot System.DBNull.Value Then
		obj._CodChecklistValorIntervalo = CType(oDR("COD_CHECKLIST_VALOR_INTERVALO"), Int32?)
	Else
		obj._CodChecklistValorIntervalo = Nothing
	End If
	If oDR("MAIOR_ABERTO") IsNot System.DBNull.Value Then
		obj._MaiorAberto = CType(oDR("MAIOR_ABERTO"), Decimal?)
	Else
		obj._MaiorAberto = Nothing
	End If
	If oDR("MAIOR_FECHADO") IsNot System.DBNull.Value Then
		obj._MaiorFechado = CType(oDR("MAIOR_FECHADO"), Decimal?)
	Else
		obj._MaiorFechado = Nothing
	End If
	If oDR("MENOR_ABERTO") IsNot System.DBNull.Value Then
		obj._MenorAberto = CType(oDR("MENOR_ABERTO"), Decimal?)
	Else
		obj._MenorAberto = Nothing
	End If
	If oDR("MENOR_FECHADO") IsNot System.DBNull.Value Then
		obj._MenorFechado = CType(oDR("MENOR_FECHADO"), Decimal?)
	Else
		obj._MenorFechado = Nothing
	End If
	
	' ParametrosSqlCommand sends an empty Orientacao back as NULL, so NULL and empty text come
	' back as the same value.
	If oDR("ORIENTACAO") IsNot System.DBNull.Value Then
		obj._Orientacao = CStr(oDR("ORIENTACAO"))
	Else
		obj._Orientacao = String.Empty
	End If
	
	If oDR("TSTAMP") IsNot System.DBNull.Value Then
		' TSTAMP already arrives as an INT from the cast in SqlSelect, so it fits the Int32?
		' field.
		obj._Tstamp = CType(oDR("TSTAMP"), Int32?)
	Else
		obj._Tstamp = Nothing
	End If

End Sub


''' <summary>
''' Inserts obj when it has no code and updates it otherwise, always inside a transaction: the
''' caller's if given, else one begun and committed here. On success obj holds the stored stamp,
''' plus the new code after an insert; a failed insert clears both again.
''' </summary>
Public Shared Sub Salva(ByRef obj As BOChecklistValorIntervalo, Optional ByVal Trans As Object = Nothing)
	Dim cn As SqlClient.SqlConnection = Nothing
	Dim sb As Text.StringBuilder
	Dim ex As ApplicationException = Nothing
	Dim WithTrans As Boolean
	Dim bInsert As Boolean
	' Obtém a connection a ser utilizada
	If Trans Is Nothing Then
		WithTrans = False
		Try
			cn = DBControl.GetDBConnection(eDatabases.CHK)
		Catch e As Exception
			' Erro de comunicação com o banco
			Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_VALORES_INTERVALOSSingular")), e)
		End Try
	Else
		WithTrans = True
		cn = Trans.Connection
	End If
	Try
		' Inicia uma transação SQL
		If Not WithTrans Then
			' The write and the reads that follow share this transaction, so a failure anywhere
			' before Commit undoes the write.
			Trans = cn.BeginTransaction
		End If
		Using cm As New SqlClient.SqlCommand
			cm.Connection = cn
			cm.Transaction = CType(Trans, SqlClient.SqlTransaction)
			sb = New Text.StringBuilder
			With cm
				' A Nothing code is the only sign of a new row; the database assigns the key, and
				' it is read back below.
				If obj._CodChecklistValorIntervalo Is Nothing Then
					bInsert = True
					sb.Append("INSERT INTO CHECKLIST_VALORES_INTERVALOS( ")
					sb.Append(vbTab & "COD_CHECKLIST_QUESTAO ")
					sb.Append(vbTab & ",CONFORME ")
					sb.Append(" ,MAIOR_ABERTO ")
					sb.Append(" ,MAIOR_FECHADO ")
					sb.Append(" ,MENOR_ABERTO ")
					sb.Append(" ,MENOR_FECHADO ")
					sb.Append(vbTab & ",ORIENTACAO ")
					sb.Append(") VALUES ( ")

					sb.Append(vbTab & "@COD_CHECKLIST_QUESTAO ")
					sb.Append(vbTab & ",@CONFORME ")
					sb.Append(" ,@MAIOR_ABERTO ")
					sb.Append(" ,@MAIOR_FECHADO ")
					sb.Append(" ,@MENOR_ABERTO ")
					sb.Append(" ,@MENOR_FECHADO ")
					sb.Append(vbTab & ",@ORIENTACAO ")
					sb.Append(") ")
				Else
					sb.Append("UPDATE CHECKLIST_VALORES_INTERVALOS SET ")
					sb.Append(vbTab & "COD_CHECKLIST_QUESTAO = @COD_CHECKLIST_QUESTAO ")
					sb.Append(vbTab & ",CONFORME = @CONFORME ")
					sb.Append(" ,MAIOR_ABERTO = @MAIOR_ABERTO ")
					sb.Append(" ,MAIOR_FECHADO = @MAIOR_FECHADO ")
					sb.Append(" ,MENOR_ABERTO = @MENOR_ABERTO ")
					sb.Append(" ,MENOR_FECHADO = @MENOR_FECHADO ")
					sb.Append(vbTab & ",ORIENTACAO = @ORIENTACAO ")
					sb.Append("WHERE" & vbTab & "COD_CHECKLIST_VALOR_INTERVALO = @COD_CHECKLIST_VALOR_INTERVALO ")
					' The row is updated only if its TSTAMP still equals the value read by
					' CarregaDR. SqlSelect cast it to INT, and the row's stamp is cast the same way
					' for the comparison.
					sb.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
					.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
				End If
				' Adds the column values for both statements. The code parameter is added only
				' when obj already has a code, which is what the UPDATE's WHERE uses.
				ParametrosSqlCommand(cm, obj)
				.CommandText = sb.ToString
				' An UPDATE that matches no row means the code no longer exists or the stamp has
				' changed since obj was loaded. The error is kept in ex, an own transaction is
				' rolled back here, and Exit Try leaves through Finally, so the error is thrown at
				' the end.
				If .ExecuteNonQuery() = 0 Then
					' Nenhum registro alterado. 
					ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCHECKLIST_VALORES_INTERVALOSSingular")))
					If Not WithTrans Then
						Trans.Rollback()
						Trans.Dispose()
						Trans = Nothing
					End If
					Exit Try
				End If
			End With
			' Retorna a chave primaria gerada
			If bInsert Then
				' @@IDENTITY gives the last identity value created in this session; it is read on
				' the same connection and transaction right after the INSERT.
				cm.Parameters.Clear()
				cm.CommandText = "SELECT @@IDENTITY"
				obj._CodChecklistValorIntervalo = CType(cm.ExecuteScalar(), Int32)
			End If
			' The stored TSTAMP is read back in its INT form, so the next update of this
			' object compares against the current value.
			cm.Parameters.Clear()
			cm.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHECKLIST_VALORES_INTERVALOS WHERE COD_CHECKLIST_VALOR_INTERVALO = @COD_CHECKLIST_VALOR_INTERVALO"
			cm.Parameters.AddWithValue("@COD_CHECKLIST_VALOR_INTERVALO", obj._CodChecklistValorIntervalo.Value)
			obj._Tstamp = CInt(cm.ExecuteScalar())
		End Using
		If Not WithTrans Then
			Trans.Commit()
			Trans.Dispose()
			Trans = Nothing
		End If
	Catch e As SqlClient.SqlException
		' Violacao de PK ou UNIQUE
		If e.Number = SQL_CHAVE_DUPLICADA Or e.Number = SQL_CHAVE_INDICE_DUPLICADA Then
			ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCHECKLIST_VALORES_INTERVALOSSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmChecklistValorIntervalosColVALOR"))), e)
		Else
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_VALORES_INTERVALOSSingular")), e)
		End If
		If Not WithTrans AndAlso Trans IsNot Nothing Then
			' Rollback is attempted only while the transaction still has a connection, since
			' SqlTransaction.Connection is Nothing once it has been committed or rolled back.
			If Trans.Connection IsNot Nothing Then Trans.Rollback()
			Trans.Dispose()
			Trans = Nothing
		End If
		' Finally still runs before this leaves the method, clearing a failed insert's code and
		' stamp and releasing an own connection.
		Throw ex
	Catch e As Exception
		ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_VALORES_INTERVALOSSingular")), e)
		If Not WithTrans AndAlso Trans IsNot Nothing Then
			If Trans.Connection IsNot Nothing Then Trans.Rollback()
			Trans.Dispose()
			Trans = Nothing
		End If
		Throw ex
	Finally
		' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
		If bInsert AndAlso ex IsNot Nothing Then obj._CodChecklistValorIntervalo = Nothing : obj._Tstamp = Nothing
		If Not WithTrans Then
			DBControl.ReleaseDBConnection(cn)
		End If
	End Try
	' Reached only after the no-row case above, where ex was set without being thrown.
	If Not ex Is Nothing Then
		Throw ex
	End If
End Sub

''' <summary>
''' Deletes obj's row by code, inside the caller's transaction or one begun here. obj must have a
''' code; without one, reading .Value fails and is reported as a removal error. The row count from
''' ExecuteNonQuery is ignored, so deleting a row that is already gone raises nothing.
''' </summary>
Public Shared Sub Remove(ByRef obj As BOChecklistValorIntervalo, Optional ByVal Trans As Object = Nothing)
	Dim cn As SqlClient.SqlConnection = Nothing
	Dim sb As Text.StringBuilder
	Dim ex As ApplicationException = Nothing
	Dim WithTrans As Boolean
	' Obtém a connection a ser utilizada
	If Trans Is Nothing Then
		WithTrans = False
		Try
			cn = DBControl.GetDBConnection(eDatabases.CHK)
		Catch e As Exception
			' Erro de comunicação com o banco
			Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_VALORES_INTERVALOSSingular")), e)
		End Try
	Else
		WithTrans = True
		cn = Trans.Connection
	End If
	Try
		' Inicia uma transação SQL
		If Not WithTrans Then
			Trans = cn.BeginTransaction
		End If
		Using cm As New SqlClient.SqlCommand
			cm.Connection = cn
			cm.Transaction = Trans
			With cm
				' Monta o SQL de Remoção
				sb = New Text.StringBuilder
				sb.Append("DELETE FROM CHECKLIST_VALORES_INTERVALOS ")
				sb.Append("WHERE" & vbTab & "COD_CHECKLIST_VALOR_INTERVALO = @COD_CHECKLIST_VALOR_INTERVALO ")
				.Parameters.AddWithValue("@COD_CHECKLIST_VALOR_INTERVALO", obj._CodChecklistValorIntervalo.Value)
				.CommandText = sb.ToString
				.ExecuteNonQuery()
			End With
		End Using
		If Not WithTrans Then
			Trans.Commit()
			Trans.Dispose()
			Trans = Nothing
		End If
	Catch e As SqlClient.SqlException
		' A referential integrity violation gets the dependency message instead of the general
		' removal message.
		If e.Number = SQL_POSSUI_DEPENDENCIAS Then ' Violação de integridade referencial 
			ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCHECKLIST_VALORES_INTERVALOSSingular")), e)
		Else
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHECKLIST_VALORES_INTERVALOSSingular")), e)
		End If
		If Not WithTrans Then
			' A failed rollback must not hide the original error or keep the connection.
			Try
				Trans.Rollback()
			Catch
			End Try
			Trans.Dispose()
			Trans = Nothing
		End If
	Catch e As Exception
		ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCHECKLIST_VALORES_INTERVALOSSingular")), e)
		If Not WithTrans Then
			' A failed rollback must not hide the original error or keep the connection.
			Try
				Trans.Rollback()
			Catch
			End Try
			Trans.Dispose()
			Trans = Nothing
		End If
	End Try
	' Errors wait in ex until an own connection has been released here, then they are thrown.
	If Not WithTrans Then
		DBControl.ReleaseDBConnection(cn)
	End If
	If Not ex Is Nothing Then
		Throw ex
	End If
End Sub

''' <summary>
''' Adds one parameter per stored column for Salva's INSERT and UPDATE. Present values go through
''' AddWithValue; missing ones are added with an explicit SqlDbType and DBNull, so the parameter
''' still has a type when its value is NULL.
''' </summary>
Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOChecklistValorIntervalo)
	With oCmd
		If obj._CodChecklistValorIntervalo IsNot Nothing Then .Parameters.AddWithValue("@COD_CHECKLIST_VALOR_INTERVALO", obj._CodChecklistValorIntervalo.Value)
		If obj._CodChecklistQuestao IsNot Nothing Then
			.Parameters.AddWithValue("@COD_CHECKLIST_QUESTAO", obj._CodChecklistQuestao)
		Else
			.Parameters.Add("@COD_CHECKLIST_QUESTAO", SqlDbType.Int)
			.Parameters("@COD_CHECKLIST_QUESTAO").Value = DBNull.Value
		End If
		If obj._Conforme IsNot Nothing Then
			.Parameters.AddWithValue("@CONFORME", obj._Conforme)
		Else
			.Parameters.Add("@CONFORME", SqlDbType.Bit)
			.Parameters("@CONFORME").Value = DBNull.Value
		End If
		If obj._MaiorAberto IsNot Nothing Then
			.Parameters.AddWithValue("@MAIOR_ABERTO", obj._MaiorAberto)
		Else
			.Parameters.Add("@MAIOR_ABERTO", SqlDbType.Decimal)
			.Parameters("@MAIOR_ABERTO").Value = DBNull.Value
		End If
		If obj._MaiorFechado IsNot Nothing Then
			.Parameters.AddWithValue("@MAIOR_FECHADO", obj._MaiorFechado)
		Else
			.Parameters.Add("@MAIOR_FECHADO", SqlDbType.Decimal)
			.Parameters("@MAIOR_FECHADO").Value = DBNull.Value
		End If
		If obj._MenorAberto IsNot Nothing Then
			.Parameters.AddWithValue("@MENOR_ABERTO", obj._MenorAberto)
		Else
			.Parameters.Add("@MENOR_ABERTO", SqlDbType.Decimal)
			.Parameters("@MENOR_ABERTO").Value = DBNull.Value
		End If
		If obj._MenorFechado IsNot Nothing Then
			.Parameters.AddWithValue("@MENOR_FECHADO", obj._MenorFechado)
		Else
			.Parameters.Add("@MENOR_FECHADO", SqlDbType.Decimal)
			.Parameters("@MENOR_FECHADO").Value = DBNull.Value
		End If
		' Empty text is stored as NULL, matching CarregaDR, which maps NULL to String.Empty.
		If obj._Orientacao <> String.Empty Then
			.Parameters.AddWithValue("@ORIENTACAO", obj._Orientacao)
		Else
			.Parameters.Add("@ORIENTACAO", SqlDbType.VarChar)
			.Parameters("@ORIENTACAO").Value = DBNull.Value
		End If

	End With
End Sub

End Class
End Namespace
