' Reads and writes CHECKLIST_TERMOS rows for BOChecklistTermo objects through SqlClient commands.
' Each public method works in one of two modes. If Trans is Nothing, it opens its own connection
' through DBControl.GetDBConnection and releases it at the end. Otherwise it runs on
' Trans.Connection and leaves committing and releasing to the caller. Reads start from SqlSelect,
' add the WHERE clause from MontaFiltros and map rows with CarregaDR. Writes fill parameters
' through ParametrosSqlCommand and keep TSTAMP in its INT form for the update check. Failures are
' wrapped in ApplicationException and reach the caller only after any locally opened connection is
' released.
Imports TeldeRex

Namespace Checklist
Public Class DBChecklistTermo

#Region " Carrega "
	''' <summary>
	''' Fills the caller's obj from the row whose COD_CHECKLIST_TERMO equals the code and returns
	''' True. When no row matches, it returns False and leaves obj untouched. obj must already
	''' exist, because CarregaDR only assigns its fields.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOChecklistTermo, CodChecklistTermo As Integer, Optional Trans As Object = Nothing) As Boolean
		Dim gConex As SqlClient.SqlConnection = Nothing
		Dim sb As System.Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bReturn As Boolean = False
		' A connection failure is thrown at once, since there is nothing to release yet.
		If (Trans Is Nothing) Then
			Try
				gConex = DBControl.GetDBConnection(eDatabases.CHK)
			Catch erro As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TERMOSSingular")), erro)
			End Try
		Else : gConex = Trans.Connection
		End If
		Try
			sb = New System.Text.StringBuilder
			sb.Append(SqlSelect)
			sb.Append("WHERE  COD_CHECKLIST_TERMO = @COD_CHECKLIST_TERMO ")
			Using oCmd As New SqlClient.SqlCommand(sb.ToString, gConex)
				oCmd.Parameters.AddWithValue("@COD_CHECKLIST_TERMO", CodChecklistTermo)
				If Not (Trans Is Nothing) Then oCmd.Transaction = Trans
				oDR = oCmd.ExecuteReader()
				If oDR.Read() Then
					bReturn = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
			End Using
		Catch erro As Exception
			DBControl.FechaDataReader(oDR)
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_TERMOSSingular")), erro)
		End Try
		' A connection taken from Trans belongs to the caller and is not released here.
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(gConex)
		If Not (ex Is Nothing) Then Throw ex
		Return bReturn
	End Function

	''' <summary>
	''' Same flow as Carrega, but it looks the row up by NOME. The True/False result comes back
	''' typed as Object.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOChecklistTermo, Nome As String, Optional Trans As Object = Nothing) As Object
		Dim gConex As SqlClient.SqlConnection = Nothing
		Dim sb As System.Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bReturn As Boolean = False
		If (Trans Is Nothing) Then
			Try
				gConex = DBControl.GetDBConnection(eDatabases.CHK)
			Catch erro As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TERMOSSingular")), erro)
			End Try
		Else : gConex = Trans.Connection
		End If
		Try
			Using oCmd As New SqlClient.SqlCommand
				sb = New System.Text.StringBuilder
				sb.Append(SqlSelect)
				sb.Append("WHERE  NOME = @NOME ")
				oCmd.Parameters.AddWithValue("@NOME", Nome)
				oCmd.CommandText = sb.ToString
				oCmd.Connection = gConex
				If Not (Trans Is Nothing) Then oCmd.Transaction = Trans
				oDR = oCmd.ExecuteReader()
				If oDR.Read() Then
					bReturn = True
					CarregaDR(oDR, obj)
				End If
				' Setting oDR to Nothing after closing keeps the error path from handing an
				' already closed reader to FechaDataReader.
				oDR.Close() : oDR = Nothing
			End Using
		Catch erro As Exception
			DBControl.FechaDataReader(oDR)
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_TERMOSSingular")), erro)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(gConex)
		If Not (ex Is Nothing) Then Throw ex
		Return bReturn
	End Function
#End Region

#Region " CarregaLista "
	''' <summary>
	''' Refills oList with NOME/code pairs that pass the filter, minus the codes held in
	''' oExceptionList. When nMaxReg is greater than zero, at most that many rows are kept.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroChecklistTermo, oExceptionList As Object, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing)
		Dim gConex As SqlClient.SqlConnection = Nothing
		Dim sb As System.Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim Where As Boolean = False
		If (Trans Is Nothing) Then
			Try
				gConex = DBControl.GetDBConnection(eDatabases.CHK)
			Catch erro As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TERMOSSingular")), erro)
			End Try
		Else : gConex = Trans.Connection
		End If
		Try
			Using oCmd As New SqlClient.SqlCommand
				sb = New System.Text.StringBuilder
				sb.Append("SELECT	")
				' TOP goes between SELECT and the column list. For example, nMaxReg = 20 gives
				' "SELECT TOP 20 COD_CHECKLIST_TERMO, NOME".
				If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
				sb.Append("COD_CHECKLIST_TERMO, NOME ")
				' The alias P lets the P.-prefixed conditions from MontaFiltros resolve against
				' this table.
				sb.Append("FROM	CHECKLIST_TERMOS AS P ")
				' Where comes back True if MontaFiltros wrote a WHERE, so the exclusion clause
				' below joins with AND instead.
				MontaFiltros(Filtro, sb, oCmd, Where)
				' An empty exception list adds nothing, which avoids an invalid empty NOT IN ().
				If Not (oExceptionList Is Nothing) AndAlso oExceptionList.Items.Count > 0 Then
					If Not Where Then
						sb.Append(" WHERE ")
						Where = True
					Else
						sb.Append(" AND ")
					End If
					sb.Append(" COD_CHECKLIST_TERMO NOT IN ( ")
					Dim itmLst As SyleNia.ListItem
					Dim sValues As New System.Text.StringBuilder
					Dim nIdx As Integer = 0
					' Each excluded value gets its own numbered parameter. Three items give "NOT
					' IN ( @EXC0,@EXC1,@EXC2 )", with each item's Value bound to the matching
					' name.
					For Each itmLst In oExceptionList.Items
						If sValues.Length > 0 Then sValues.Append(",")
						sValues.Append("@EXC" & nIdx.ToString)
						oCmd.Parameters.AddWithValue("@EXC" & nIdx.ToString, itmLst.Value)
						nIdx += 1
					Next
					sb.Append(sValues.ToString)
					sb.Append(" ) ")
				End If
				' InicioNull is nullable. Only an explicit False, meaning rows with an INICIO,
				' sorts by INICIO. True or Nothing makes the condition false and sorts by NOME.
				If Not Filtro.InicioNull Then
					sb.Append("ORDER BY INICIO ")
				Else : sb.Append("ORDER BY NOME ")
				End If
				oCmd.CommandText = sb.ToString
				oCmd.Connection = gConex
				If Not (Trans Is Nothing) Then oCmd.Transaction = Trans
				oDR = oCmd.ExecuteReader()
				' The list is cleared only after the query ran, so a failed query leaves the
				' previous items in place.
				oList.Items.Clear()
				While oDR.Read()
					' Columns are read by position: index 1 is NOME and index 0 is
					' COD_CHECKLIST_TERMO, in the order of the SELECT above.
					oList.Items.Add(New SyleNia.ListItem(oDR(1), oDR(0)))
				End While
				oDR.Close() : oDR = Nothing
			End Using
		Catch erro As Exception
			DBControl.FechaDataReader(oDR)
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCHECKLIST_TERMOSSingular")), erro)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(gConex)
		If Not (ex Is Nothing) Then Throw ex
	End Sub

#End Region

#Region " CarregaArray "
	''' <summary>
	''' Returns one new BOChecklistTermo per matching row, in an array. With no match it is an empty
	''' array, not Nothing.
	''' </summary>
	Public Shared Function CarregaArray(Filtro As FiltroChecklistTermo, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOChecklistTermo()
		Dim gConex As SqlClient.SqlConnection = Nothing
		Dim sb As System.Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim Where As Boolean = False
		Dim alReturn As New ArrayList
		If (Trans Is Nothing) Then
			Try
				gConex = DBControl.GetDBConnection(eDatabases.CHK)
			Catch erro As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TERMOSSingular")), erro)
			End Try
		Else : gConex = Trans.Connection
		End If
		Try
			Using oCmd As New SqlClient.SqlCommand
				sb = New System.Text.StringBuilder
				sb.Append(SqlSelect)
				' The TOP is spliced in before MontaFiltros appends anything, so only the SELECT
				' keyword of SqlSelect is rewritten. For nMaxReg = 50 the text starts "SELECT TOP
				' 50".
				If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				MontaFiltros(Filtro, sb, oCmd, Where)
				oCmd.CommandText = sb.ToString
				oCmd.Connection = gConex
				If Not (Trans Is Nothing) Then oCmd.Transaction = Trans
				oDR = oCmd.ExecuteReader()
				While oDR.Read()
					Dim obj As New BOChecklistTermo
					CarregaDR(oDR, obj)
					alReturn.Add(obj)
				End While
				oDR.Close() : oDR = Nothing
			End Using
		Catch erro As Exception
			DBControl.FechaDataReader(oDR)
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabCHECKLIST_TERMOSSingular")), erro)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(gConex)
		If Not (ex Is Nothing) Then Throw ex
		' The untyped ArrayList is turned into a typed BOChecklistTermo array for the caller.
		Return CType(alReturn.ToArray(GetType(BOChecklistTermo)), BOChecklistTermo())
	End Function
#End Region

#Region " Carrega/Filtros/SqlSelect/CarregaDR "
	''' <summary>
	''' Appends one condition per filter property that is set. bWhere is shared by reference so the
	''' first condition opens with WHERE and later ones use AND. The caller's flag also tells it how
	''' to join clauses of its own. A Nothing filter adds no conditions.
	''' </summary>
	Protected Shared Sub MontaFiltros(Filtro As FiltroChecklistTermo, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
		If Not (Filtro Is Nothing) Then
			If Not (Filtro.CodChecklistTermo Is Nothing) Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else : sb.Append(" AND ")
				End If
				' CodChecklistTermo = 5 together with FimNull = True gives " WHERE
				' P.COD_CHECKLIST_TERMO = @CodChecklistTermo AND P.FIM IS NULL ".
				sb.Append("	P.COD_CHECKLIST_TERMO = @CodChecklistTermo ")
				oCmd.Parameters.AddWithValue("@CodChecklistTermo", Filtro.CodChecklistTermo.Value)
			End If
			If Not (Filtro.Fim Is Nothing) Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else : sb.Append(" AND ")
				End If
				sb.Append("	P.FIM = @Fim ")
				oCmd.Parameters.AddWithValue("@Fim", Filtro.Fim.Value)
			End If
			If Not (Filtro.FimI Is Nothing) Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else : sb.Append(" AND ")
				End If
				' FimI and FimF together select the half-open range FimI <= FIM < FimF.
				sb.Append("	P.FIM >= @FimI ")
				oCmd.Parameters.AddWithValue("@FimI", Filtro.FimI.Value)
			End If
			If Not (Filtro.FimF Is Nothing) Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else : sb.Append(" AND ")
				End If
				sb.Append("	P.FIM < @FimF ")
				oCmd.Parameters.AddWithValue("@FimF", Filtro.FimF.Value)
			End If
			If Not (Filtro.FimNull Is Nothing) Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else : sb.Append(" AND ")
				End If
				' True gives "IS  NULL" and False gives "IS NOT NULL". No parameter is needed
				' because only the keyword changes.
				sb.AppendFormat(" P.FIM IS {0} NULL ", IIf(Filtro.FimNull.Value, "", "NOT"))
			End If
			If Not (Filtro.Inicio Is Nothing) Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else : sb.Append(" AND ")
				End If
				sb.Append("	P.INICIO = @Inicio ")
				oCmd.Parameters.AddWithValue("@Inicio", Filtro.Inicio.Value)
			End If
			If Not (Filtro.InicioI Is Nothing) Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else : sb.Append(" AND ")
				End If
				' InicioI and InicioF work like FimI/FimF: inclusive start, exclusive end.
				sb.Append("	P.INICIO >= @InicioI ")
				oCmd.Parameters.AddWithValue("@InicioI", Filtro.InicioI.Value)
			End If
			If Not (Filtro.InicioF Is Nothing) Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else : sb.Append(" AND ")
				End If
				sb.Append("	P.INICIO < @InicioF ")
				oCmd.Parameters.AddWithValue("@InicioF", Filtro.InicioF.Value)
			End If
			If Not (Filtro.InicioNull Is Nothing) Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else : sb.Append(" AND ")
				End If
				sb.AppendFormat(" P.INICIO IS {0} NULL ", IIf(Filtro.InicioNull.Value, "", "NOT"))
			End If
			' In VB a Nothing string equals String.Empty here, so an unset Nome adds no condition
			' either.
			If Filtro.Nome <> String.Empty Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else : sb.Append(" AND ")
				End If
				' LIKE uses the value exactly as given, so any wildcard must already be in
				' Filtro.Nome. Without one, the condition behaves like an equality match.
				sb.Append("	P.NOME LIKE @Nome ")
				oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
			End If
			If Not (Filtro.Timestamp Is Nothing) Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else : sb.Append(" AND ")
				End If
				' Keeps rows whose INT-cast stamp is strictly greater than the given value. The
				' number is written into the SQL text itself instead of a parameter.
				sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
			End If
		End If
	End Sub

	''' <summary>
	''' Returns the shared column list with the alias P and no WHERE, so callers can append filters.
	''' TSTAMP comes back cast to INT under its own name, which is the form CarregaDR and Salva's
	''' check work with.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New System.Text.StringBuilder
		sb.Append("SELECT	ACEITE ")
		sb.Append("	,COD_CHECKLIST_TERMO ")
		sb.Append(" ,FIM ")
		sb.Append(" ,INICIO ")
		sb.Append("	,NOME ")
		sb.Append("	,TITULO ")
		sb.Append("	,TEXTO ")
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM	CHECKLIST_TERMOS P ")
		Return sb.ToString
	End Function

	''' <summary>
	''' Copies one row into obj by column name, so column order does not matter. Each DBNull becomes
	''' String.Empty for text fields and Nothing for the others. ParametrosSqlCommand reverses this,
	''' so an empty string is written back as NULL.
	''' </summary>
	Protected Shared Sub CarregaDR(oDR As SqlClient.SqlDataReader, ByRef obj As BOChecklistTermo)
		If Not (oDR("ACEITE") Is DBNull.Value) Then obj._Aceite = CType(oDR("ACEITE"), String) Else obj._Aceite = String.Empty
		If Not (oDR("COD_CHECKLIST_TERMO") Is DBNull.Value) Then obj._CodChecklistTermo = CType(oDR("COD_CHECKLIST_TERMO"), Integer) Else obj._CodChecklistTermo = Nothing
		If Not (oDR("FIM") Is DBNull.Value) Then obj._Fim = CType(oDR("FIM"), DateTime) Else obj._Fim = Nothing
		If Not (oDR("INICIO") Is DBNull.Value) Then obj._Inicio = CType(oDR("INICIO"), DateTime) Else obj._Inicio = Nothing
		If Not (oDR("NOME") Is DBNull.Value) Then obj._Nome = CType(oDR("NOME"), String) Else obj._Nome = String.Empty
		If Not (oDR("TEXTO") Is DBNull.Value) Then obj._Texto = CType(oDR("TEXTO"), String) Else obj._Texto = String.Empty
		If Not (oDR("TITULO") Is DBNull.Value) Then obj._Titulo = CType(oDR("TITULO"), String) Else obj._Titulo = String.Empty
		If Not (oDR("TSTAMP") Is DBNull.Value) Then obj._Tstamp = CType(oDR("TSTAMP"), Integer) Else obj._Tstamp = Nothing
	End Sub
#End Region

#Region " Salva/Remove "
	''' <summary>
	''' Inserts obj when it has no code, otherwise updates it guarded by its stamp. On success obj
	''' ends up holding its code and the current stored stamp. Without Trans, the whole save runs in
	''' a transaction opened and committed here.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOChecklistTermo, Optional Trans As Object = Nothing)
		Dim gConex As SqlClient.SqlConnection = Nothing
		Dim sb As System.Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim bTransControl As Boolean
		Dim bInsert As Boolean
		If (Trans Is Nothing) Then
			bTransControl = False
			Try
				gConex = DBControl.GetDBConnection(eDatabases.CHK)
			Catch erro As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TERMOSSingular")), erro)
			End Try
		Else
			bTransControl = True
			gConex = Trans.Connection
		End If
		Try
			' The locally opened transaction covers the write and the read-back of the key and
			' stamp, so they commit or roll back together.
			If Not bTransControl Then Trans = gConex.BeginTransaction
			Using oCmd As New SqlClient.SqlCommand
				oCmd.Connection = gConex
				oCmd.Transaction = Trans
				sb = New System.Text.StringBuilder
				With oCmd
					If obj._CodChecklistTermo Is Nothing Then
						bInsert = True
						sb.Append("INSERT INTO CHECKLIST_TERMOS( ")
						sb.Append("	ACEITE ")
						sb.Append("	,FIM ")
						sb.Append("	,INICIO ")
						sb.Append("	,NOME ")
						sb.Append("	,TEXTO ")
						sb.Append("	,TITULO ") : sb.Append(") VALUES ( ")
						sb.Append("	@ACEITE ")
						sb.Append("	,@FIM ")
						sb.Append("	,@INICIO ")
						sb.Append("	,@NOME ")
						sb.Append("	,@TEXTO ")
						sb.Append("	,@TITULO ") : sb.Append(") ")
					Else
						sb.Append("UPDATE CHECKLIST_TERMOS SET ")
						sb.Append("	ACEITE = @ACEITE ")
						sb.Append("	,FIM = @FIM ")
						sb.Append("	,INICIO = @INICIO ")
						sb.Append("	,NOME = @NOME ")
						sb.Append("	,TEXTO = @TEXTO ")
						sb.Append("	,TITULO = @TITULO ")
						sb.Append("WHERE	COD_CHECKLIST_TERMO = @COD_CHECKLIST_TERMO ")
						' The row is updated only if TSTAMP still matches the value read at load
						' time. SqlSelect returns it as INT, and the row's stamp is cast to INT
						' here. If another writer changed or deleted the row in the meantime, no
						' row matches and zero rows are affected.
						sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						' @TSTAMP is added before ParametrosSqlCommand, which does not add it.
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If
					ParametrosSqlCommand(oCmd, obj)
					.CommandText = sb.ToString
					' Zero affected rows means the stamp check failed. The message is recorded, a
					' local transaction is rolled back, and Exit Try skips the commit. The Finally
					' block and the final Throw then report the error. With a caller's transaction
					' nothing is rolled back here.
					If .ExecuteNonQuery = 0 Then
						ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCHECKLIST_TERMOSSingular")))
						If Not bTransControl Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
					If bInsert Then
						' The command is reused, so the old parameters are cleared before each
						' follow-up query.
						oCmd.Parameters.Clear()
						' @@IDENTITY is read on the same connection and transaction right after
						' the INSERT, to pick up the new key.
						oCmd.CommandText = "SELECT @@IDENTITY"
						obj._CodChecklistTermo = CType(oCmd.ExecuteScalar, Integer)
					End If
					' The stored TSTAMP is read back in its INT form, so the next update of this
					' object compares against the current value.
					oCmd.Parameters.Clear()
					oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHECKLIST_TERMOS WHERE COD_CHECKLIST_TERMO = @COD_CHECKLIST_TERMO"
					oCmd.Parameters.AddWithValue("@COD_CHECKLIST_TERMO", obj._CodChecklistTermo.Value)
					obj._Tstamp = CInt(oCmd.ExecuteScalar())
				End With
			End Using
			If Not bTransControl Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch exSql As SqlClient.SqlException
			' Duplicate-key errors get a message that names the NOME column. Any other SQL error
			' gets the general save message.
			If exSql.Number = SQL_CHAVE_DUPLICADA Or exSql.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCHECKLIST_TERMOSSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmChecklistTermosColNOME"))), exSql)
			Else : ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_TERMOSSingular")), exSql)
			End If
			If Not bTransControl AndAlso Trans IsNot Nothing Then
				' Rollback is skipped when the transaction no longer has a connection, since it
				' has then already completed.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw ex
		Catch erro As Exception
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_TERMOSSingular")), erro)
			If Not bTransControl AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw ex
		Finally
			' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
			If bInsert AndAlso ex IsNot Nothing Then obj._CodChecklistTermo = Nothing : obj._Tstamp = Nothing
			' Finally releases a locally opened connection even though the Catch blocks rethrow.
			If Not bTransControl Then DBControl.ReleaseDBConnection(gConex)
		End Try
		If Not (ex Is Nothing) Then Throw ex
	End Sub

	''' <summary>
	''' Deletes the row by obj's code, with no stamp check. A delete that matches no row is not
	''' reported. An obj without a code fails at .Value and ends up as a removal error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOChecklistTermo, Optional Trans As Object = Nothing)
		Dim gConex As SqlClient.SqlConnection = Nothing
		Dim sb As System.Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim bTransControl As Boolean
		If (Trans Is Nothing) Then
			bTransControl = False
			Try
				gConex = DBControl.GetDBConnection(eDatabases.CHK)
			Catch erro As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TERMOSSingular")), erro)
			End Try
		Else
			bTransControl = True
			gConex = Trans.Connection
		End If
		Try
			If Not bTransControl Then Trans = gConex.BeginTransaction
			Using oCmd As New SqlClient.SqlCommand
				oCmd.Connection = gConex
				oCmd.Transaction = Trans
				With oCmd
					sb = New System.Text.StringBuilder
					sb.Append("DELETE FROM CHECKLIST_TERMOS ")
					sb.Append("WHERE	COD_CHECKLIST_TERMO = @COD_CHECKLIST_TERMO ")
					.Parameters.AddWithValue("@COD_CHECKLIST_TERMO", obj._CodChecklistTermo.Value)
					.CommandText = sb.ToString
					.ExecuteNonQuery()
				End With
			End Using
			If Not bTransControl Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch exSql As SqlClient.SqlException
			' A SQL error for rows that still depend on this one gets its own message. Any other
			' SQL error gets the general removal message.
			If exSql.Number = SQL_POSSUI_DEPENDENCIAS Then
				ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCHECKLIST_TERMOSSingular")), exSql)
			Else : ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHECKLIST_TERMOSSingular")), exSql)
			End If
			If Not bTransControl AndAlso Trans IsNot Nothing Then
				Try
					' A failed rollback is swallowed so it does not replace the error already
					' recorded in ex.
					Trans.Rollback()
				Catch
				End Try
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch erro As Exception
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCHECKLIST_TERMOSSingular")), erro)
			If Not bTransControl AndAlso Trans IsNot Nothing Then
				Try
					Trans.Rollback()
				Catch
				End Try
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try
		' Unlike Salva, Remove throws only here, after a locally opened connection has been
		' released.
		If Not bTransControl Then DBControl.ReleaseDBConnection(gConex)
		If Not (ex Is Nothing) Then Throw ex
	End Sub

	Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, obj As BOChecklistTermo)
		With oCmd
			If obj._CodChecklistTermo IsNot Nothing Then .Parameters.AddWithValue("@COD_CHECKLIST_TERMO", obj._CodChecklistTermo.Value)
			If obj._Aceite <> String.Empty Then
				.Parameters.AddWithValue("@ACEITE", obj._Aceite)
			Else : .Parameters.Add("@ACEITE", SqlDbType.VarChar) : .Parameters("@ACEITE").Value = DBNull.Value
			End If
			If obj._Fim IsNot Nothing Then
				.Parameters.AddWithValue("@FIM", obj._Fim.Value)
			Else : .Parameters.Add("@FIM", SqlDbType.DateTime) : .Parameters("@FIM").Value = DBNull.Value
			End If
			If obj._Inicio IsNot Nothing Then
				.Parameters.AddWithValue("@INICIO", obj._Inicio.Value)
			Else : .Parameters.Add("@INICIO", SqlDbType.DateTime) : .Parameters("@INICIO").Value = DBNull.Value
			End If
			If obj._Nome <> String.Empty Then
				.Parameters.AddWithValue("@NOME", obj._Nome)
			Else : .Parameters.Add("@NOME", SqlDbType.VarChar) : .Parameters("@NOME").Value = DBNull.Value
			End If
			If obj._Texto <> String.Empty Then
				.Parameters.AddWithValue("@TEXTO", obj._Texto)
			Else : .Parameters.Add("@TEXTO", SqlDbType.VarChar) : .Parameters("@TEXTO").Value = DBNull.Value
			End If
			If obj._Titulo <> String.Empty Then
				.Parameters.AddWithValue("@TITULO", obj._Titulo)
			Else : .Parameters.Add("@TITULO", SqlDbType.VarChar) : .Parameters("@TITULO").Value = DBNull.Value
			End If
		End With
	End Sub
#End Region

End Class
End Namespace
