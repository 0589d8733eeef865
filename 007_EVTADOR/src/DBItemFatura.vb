' Reads and writes rows of the ITENS_FATURAS table for BOItemFatura objects through SqlClient.
' Carrega fetches one row by COD_IT_FATURA using the column list from SqlSelect and copies it into
' the object with CarregaDR. CarregaDT builds a filtered query, optionally TOP-limited, whose
' WHERE clause comes from MontaFiltros, and returns the rows as a DataTable. Salva inserts or
' updates, guarding updates with the integer TSTAMP value loaded earlier, and Remove deletes by
' key. Each public method accepts an optional caller transaction: when one is given, its
' connection is used and the method neither commits nor releases it; otherwise the method borrows
' a connection from DBControl, opens its own transaction for writes, and releases the connection
' before rethrowing any error as an ApplicationException.
Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex

Public Class DBItemFatura

	Friend BOItemFatura As Object
	''' <summary>
	''' Returns True and fills obj when a row with the given key exists; returns False and leaves
	''' obj untouched when none does. Trans is late-bound, so it must expose Connection and be
	''' assignable to SqlCommand.Transaction.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOItemFatura, ByVal CodItFatura As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim cn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim lResult As Boolean = False
		
		' Without a caller transaction a connection is borrowed here and handed back at the end; a
		' failure to get one is thrown at once, since there is nothing to clean up yet.
		If Trans Is Nothing Then
			Try
				cn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabITENS_FATURASSingular")), ex)
			End Try
		Else
			cn = Trans.Connection
		End If
			
		Try
			sb = New StringBuilder
			sb.Append(SqlSelect)
			sb.Append("WHERE  COD_IT_FATURA = @COD_IT_FATURA ")
			
			Using comando As New SqlCommand(sb.ToString, cn)
				comando.Parameters.AddWithValue("@COD_IT_FATURA", CodItFatura)
				' A command on a connection with an open local transaction must be enlisted in it,
				' or SqlClient refuses to run it.
				If Trans IsNot Nothing Then comando.Transaction = Trans
				
				dr = comando.ExecuteReader()
				' Only the first row is read, since the key is expected to match at most one row.
				If (dr.Read()) Then
					lResult = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
			End Using
		Catch ex As Exception
			' The error is kept in oEx instead of thrown, so the connection is released below
			' first; the reader is closed here because the Close above was skipped.
			DBControl.FechaDataReader(dr)
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabITENS_FATURASSingular")), ex)
		End Try
				
		' Only connections obtained by this method are released; a caller's transaction keeps its
		' connection.
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
		
		If oEx IsNot Nothing Then Throw oEx
		
		Return lResult
	End Function
	
	Protected Shared Sub MontaFiltros(Filtro As FiltroItemFatura, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		If Filtro IsNot Nothing Then
			If Filtro.CodChamado.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHAMADO = @CodChamado ")
				oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado)
			End If
			If Filtro.CodChamadoI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHAMADO >= @CodChamadoI ")
				oCmd.Parameters.AddWithValue("@CodChamadoI", Filtro.CodChamadoI)
			End If
			If Filtro.CodChamadoF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHAMADO <= @CodChamadoF ")
				oCmd.Parameters.AddWithValue("@CodChamadoF", Filtro.CodChamadoF)
			End If
			If Filtro.CodFatura.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_FATURA = @CodFatura ")
				oCmd.Parameters.AddWithValue("@CodFatura", Filtro.CodFatura)
			End If
			If Filtro.CodFaturaI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_FATURA >= @CodFaturaI ")
				oCmd.Parameters.AddWithValue("@CodFaturaI", Filtro.CodFaturaI)
			End If
			If Filtro.CodFaturaF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_FATURA <= @CodFaturaF ")
				oCmd.Parameters.AddWithValue("@CodFaturaF", Filtro.CodFaturaF)
			End If
			If Filtro.CodItFatura.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_IT_FATURA = @CodItFatura ")
				oCmd.Parameters.AddWithValue("@CodItFatura", Filtro.CodItFatura)
			End If
			If Filtro.CodItFaturaI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_IT_FATURA >= @CodItFaturaI ")
				oCmd.Parameters.AddWithValue("@CodItFaturaI", Filtro.CodItFaturaI)
			End If
			If Filtro.CodItFaturaF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_IT_FATURA <= @CodItFaturaF ")
				oCmd.Parameters.AddWithValue("@CodItFaturaF", Filtro.CodItFaturaF)
			End If
			If Filtro.Datahora.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATAHORA = @Datahora ")
				oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora)
			End If
			If Filtro.DatahoraI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATAHORA >= @DatahoraI ")
				oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI)
			End If
			If Filtro.DatahoraF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATAHORA <= @DatahoraF ")
				oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF)
			End If
			' In VB a Nothing string equals String.Empty, so both skip this filter. The value goes
			' to LIKE unchanged, so any wildcards must already be in it; without them LIKE matches
			' like an equality test.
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
			If Filtro.Paciente <> String.Empty Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.PACIENTE LIKE @Paciente ")
				oCmd.Parameters.AddWithValue("@Paciente", Filtro.Paciente)
			End If
			If Filtro.Valor.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.VALOR = @Valor ")
				oCmd.Parameters.AddWithValue("@Valor", Filtro.Valor)
			End If
			If Filtro.ValorI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.VALOR >= @ValorI ")
				oCmd.Parameters.AddWithValue("@ValorI", Filtro.ValorI)
			End If
			If Filtro.ValorF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.VALOR <= @ValorF ")
				oCmd.Parameters.AddWithValue("@ValorF", Filtro.ValorF)
			End If
		End If
	End Sub

	''' <summary>
	''' Returns the column list and FROM clause for single-row loads, with no WHERE and a trailing
	''' space so a WHERE can be appended directly; CarregaDR reads these columns by name.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New StringBuilder
		sb.Append("SELECT	COD_CHAMADO ")
		sb.Append("	,COD_FATURA ")
		sb.Append("	,COD_IT_FATURA ")
		sb.Append("	,DATAHORA ")
		sb.Append("	,DESCRICAO ")
		sb.Append("	,PACIENTE ")
		' Read as INT so it fits obj._Tstamp. Salva compares it with the row's stamp cast to INT for the
		' concurrency check.
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("	,VALOR ")
		sb.Append("FROM	ITENS_FATURAS ")
		
		Return sb.ToString
	End Function
	
	''' <summary>
	''' Copies the reader's current row into obj's fields. SQL NULL becomes Nothing for the key,
	''' date, stamp and value fields, and String.Empty for the two text fields, which matches the
	''' empty-string tests Salva uses to write NULL back.
	''' </summary>
	Protected Shared Sub CarregaDR(oDR As SqlDataReader, ByRef obj As BOItemFatura)
		If oDR("COD_CHAMADO") IsNot System.DBNull.Value Then
			obj._CodChamado = oDR("COD_CHAMADO")
		Else
			obj._CodChamado = Nothing
		End If
		If oDR("COD_FATURA") IsNot System.DBNull.Value Then
			obj._CodFatura = oDR("COD_FATURA")
		Else
			obj._CodFatura = Nothing
		End If
		If oDR("COD_IT_FATURA") IsNot System.DBNull.Value Then
			obj._CodItFatura = oDR("COD_IT_FATURA")
		Else
			obj._CodItFatura = Nothing
		End If
		If oDR("DATAHORA") IsNot System.DBNull.Value Then
			obj._Datahora = oDR("DATAHORA")
		Else
			obj._Datahora = Nothing
		End If
		If oDR("DESCRICAO") IsNot System.DBNull.Value Then
			obj._Descricao = oDR("DESCRICAO")
		Else
			obj._Descricao = String.Empty
		End If
		If oDR("PACIENTE") IsNot System.DBNull.Value Then
			obj._Paciente = oDR("PACIENTE")
		Else
			obj._Paciente = String.Empty
		End If
		If oDR("TSTAMP") IsNot System.DBNull.Value Then
			obj._Tstamp = oDR("TSTAMP")
		Else
			obj._Tstamp = Nothing
		End If
		If oDR("VALOR") IsNot System.DBNull.Value Then
			' VALOR is held in obj as Single; Salva sends a missing value as a NULL of
			' SqlDbType.Money.
			obj._Valor = CSng(oDR("VALOR"))
		Else
			obj._Valor = Nothing
		End If
	
	End Sub

	''' <summary>
	''' Inserts when obj has no COD_IT_FATURA and otherwise updates the row with that key. On
	''' success obj holds the new key after an insert, and in both cases the stamp now stored. With
	''' a caller transaction, nothing is committed, rolled back or released here; that is left to
	''' the caller.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOItemFatura, Optional ByVal Trans As Object = Nothing)
		Dim cn As SqlConnection = Nothing
		Dim comando As SqlCommand
		Dim sb As StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim bInsert As Boolean
		Dim GerTrans As Boolean

		
		If Trans Is Nothing Then
			GerTrans = False
			Try
				cn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabITENS_FATURASSingular")), ex)
			End Try
		Else
			GerTrans = True
			cn = Trans.Connection
		End If
		
		Try
			' Without a caller transaction Salva opens its own, so the write and the read-backs
			' below commit or roll back together. Trans is ByVal, so the caller never sees this
			' transaction.
			If Not GerTrans Then Trans = cn.BeginTransaction

			comando = New SqlCommand
			Try
				comando.Connection = cn
				comando.Transaction = Trans
				sb = New StringBuilder
				With comando
					If obj._CodItFatura Is Nothing Then
						bInsert = True
						sb.Append("INSERT INTO ITENS_FATURAS( ")
						sb.Append("	COD_CHAMADO ")
						sb.Append("	,COD_FATURA ")
						sb.Append("	,DATAHORA ")
						sb.Append("	,DESCRICAO ")
						sb.Append("	,PACIENTE ")
						sb.Append("	,VALOR ")
						sb.Append(") VALUES ( ")
						sb.Append("	@COD_CHAMADO ")
						sb.Append("	,@COD_FATURA ")
						sb.Append("	,@DATAHORA ")
						sb.Append("	,@DESCRICAO ")
						sb.Append("	,@PACIENTE ")
						sb.Append("	,@VALOR ")
						sb.Append(") ")
					Else
						sb.Append("UPDATE ITENS_FATURAS SET ")
						sb.Append("	COD_CHAMADO = @COD_CHAMADO ")
						sb.Append("	,COD_FATURA = @COD_FATURA ")
						sb.Append("	,DATAHORA = @DATAHORA ")
						sb.Append("	,DESCRICAO = @DESCRICAO ")
						sb.Append("	,PACIENTE = @PACIENTE ")
						sb.Append("	,VALOR = @VALOR ")
						sb.Append("WHERE	COD_IT_FATURA = @COD_IT_FATURA ")
						.Parameters.AddWithValue("@COD_IT_FATURA", obj._CodItFatura.Value)
						' Optimistic concurrency check. TSTAMP was read as INT by SqlSelect and the
						' row's stamp is cast the same way here, so the UPDATE matches only if the row's [TSTAMP] still
						' equals the value loaded into obj.
						sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If
					
					' Absent values are written as NULL through parameters given an explicit type.
					If obj._CodChamado IsNot Nothing Then
						.Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado)
					Else
						.Parameters.Add("@COD_CHAMADO", SqlDbType.Int)
						.Parameters("@COD_CHAMADO").Value = DBNull.Value
					End If

					If obj._CodFatura IsNot Nothing Then
						.Parameters.AddWithValue("@COD_FATURA", obj._CodFatura)
					Else
						.Parameters.Add("@COD_FATURA", SqlDbType.Int)
						.Parameters("@COD_FATURA").Value = DBNull.Value
					End If

					If obj._Datahora IsNot Nothing Then
						.Parameters.AddWithValue("@DATAHORA", obj._Datahora)
					Else
						.Parameters.Add("@DATAHORA", SqlDbType.DateTime)
						.Parameters("@DATAHORA").Value = DBNull.Value
					End If

					' An empty description is stored as NULL, and CarregaDR turns that NULL back
					' into String.Empty.
					If obj._Descricao <> String.Empty Then
						.Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
					Else
						.Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
						.Parameters("@DESCRICAO").Value = DBNull.Value
					End If

					If obj._Paciente <> String.Empty Then
						.Parameters.AddWithValue("@PACIENTE", obj._Paciente)
					Else
						.Parameters.Add("@PACIENTE", SqlDbType.VarChar)
						.Parameters("@PACIENTE").Value = DBNull.Value
					End If

					If obj._Valor IsNot Nothing Then
						.Parameters.AddWithValue("@VALOR", obj._Valor)
					Else
						.Parameters.Add("@VALOR", SqlDbType.Money)
						.Parameters("@VALOR").Value = DBNull.Value
					End If

					.CommandText = sb.ToString
					' Zero affected rows means the key is gone or the stamp check failed; for
					' example, obj loaded with TSTAMP 1200 while the row now holds 1201 makes the
					' WHERE match nothing. The own transaction is rolled back here, and the GoTo
					' leaves both Try blocks, so their Finally blocks dispose the command and
					' release the connection before Fim throws.
					If .ExecuteNonQuery = 0 Then
						oEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabITENS_FATURASSingular")))
						If Not GerTrans Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						GoTo Fim
					End If
					If bInsert Then
						comando.Parameters.Clear()
						comando.CommandText = "SELECT @@IDENTITY"
						' @@IDENTITY returns the last identity value generated on this connection,
						' which is taken here as the new row's key.
						obj._CodItFatura = CInt(comando.ExecuteScalar())
					End If
					' The stored TSTAMP is read back, so a later Salva on this instance sends the
					' current value.
					comando.Parameters.Clear()
					comando.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM ITENS_FATURAS WHERE COD_IT_FATURA = @COD_IT_FATURA"
					comando.Parameters.AddWithValue("@COD_IT_FATURA", obj._CodItFatura.Value)
					obj._Tstamp = CInt(comando.ExecuteScalar())
				End With
			Finally
				If comando IsNot Nothing Then comando.Dispose()
			End Try
			' The commit comes only after the stamp read-back succeeds, so a failure there also
			' undoes the write.
			If Not GerTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlException
			' Duplicate-key errors get the already-registered message; any other SQL error gets
			' the generic save message.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				oEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabITENS_FATURASSingular"), String.Empty), ex)
			Else
				oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabITENS_FATURASSingular")), ex)
			End If
			If Not GerTrans AndAlso Trans IsNot Nothing Then
				' The Connection test skips Rollback when the transaction has already completed,
				' because SqlTransaction.Connection is Nothing at that point.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw oEx
		Catch ex As Exception
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabITENS_FATURASSingular")), ex)
			If Not GerTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw oEx
		Finally
			' A failed insert, including the zero-rows path, clears the key and stamp again so obj
			' still looks new and the next Salva inserts rather than updates.
			If bInsert AndAlso oEx IsNot Nothing Then obj._CodItFatura = Nothing : obj._Tstamp = Nothing
			If Not GerTrans Then DBControl.ReleaseDBConnection(cn)
		End Try
		
Fim:
		' Reached only after a normal finish or the zero-rows GoTo; both Catch blocks throw before
		' getting here, so a non-null oEx here is the changed-data error.
		If oEx IsNot Nothing Then Throw oEx
	End Sub

	''' <summary>
	''' Deletes the row whose key obj holds. obj must have COD_IT_FATURA set, or .Value fails and is
	''' reported as a removal error. No stamp is compared, a key with no row deletes nothing without
	''' error, and obj's fields are left as they were.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOItemFatura, Optional ByVal Trans As Object = Nothing)
		Dim cn As SqlConnection = Nothing
		Dim comando As SqlCommand
		Dim sb As StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim GerTrans As Boolean
		
		If Trans Is Nothing Then
			GerTrans = False
			Try
				cn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabITENS_FATURASSingular")), ex)
			End Try
		Else
			GerTrans = True
			cn = Trans.Connection
		End If
		
		Try
			If Not GerTrans Then Trans = cn.BeginTransaction

			comando = New SqlCommand
			Try
				comando.Connection = cn
				comando.Transaction = Trans
				With comando
					sb = New StringBuilder
					sb.Append("DELETE FROM ITENS_FATURAS ")
					sb.Append("WHERE	COD_IT_FATURA = @COD_IT_FATURA ")
					.Parameters.AddWithValue("@COD_IT_FATURA", obj._CodItFatura.Value)
					.CommandText = sb.ToString
					.ExecuteNonQuery()
				End With
			Finally
				If comando IsNot Nothing Then comando.Dispose()
			End Try
			If Not GerTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlException
			' A delete blocked by dependent rows gets the dependency message; other SQL errors get
			' the generic removal message.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				oEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabITENS_FATURASSingular")), ex)
			Else
				oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabITENS_FATURASSingular")), ex)
			End If
			If Not GerTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabITENS_FATURASSingular")), ex)
			If Not GerTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try
		' Unlike Salva, the Catch blocks here only store the error, so the connection is released
		' before the throw below.
		If Not GerTrans Then DBControl.ReleaseDBConnection(cn)
		If oEx IsNot Nothing Then Throw oEx
	End Sub
	''' <summary>
	''' Returns the matching rows as a DataTable, at most nMaxReg of them when nMaxReg is above
	''' zero; zero or less returns all of them. UseDB picks the database only when no transaction is
	''' given.
	''' </summary>
	Public Shared Function CarregaDT(Filtro As FiltroItemFatura, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As DataTable
		Dim cn As SqlConnection = Nothing
		Dim comando As SqlCommand
		Dim sb As StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim bWhere As Boolean = False
		Dim dt As New DataTable
			
		If Trans Is Nothing Then
			Try
				cn = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabITENS_FATURASSingular")), ex)
			End Try
		Else
			cn = Trans.Connection
		End If
			
		Try
			comando = New SqlCommand
			Try
				sb = New StringBuilder
				sb.Append("SELECT	")
				If nMaxReg > 0 Then
					' Only positive counts reach this line; for example, 50 gives "SELECT TOP 50
					' ".
					sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				sb.Append("  COD_CHAMADO")
				sb.Append("	,COD_FATURA ")
				sb.Append("	,COD_IT_FATURA ")
				sb.Append("	,DATAHORA ")
				sb.Append("	,DESCRICAO ")
				sb.Append("	,PACIENTE ")
				sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
				sb.Append("	,VALOR ")
				' The alias P is needed by the conditions that MontaFiltros appends.
				sb.Append("FROM	ITENS_FATURAS P ")
				MontaFiltros(Filtro, sb, comando, bWhere)
					
				' Sorts by the first and fourth selected columns, COD_CHAMADO then DATAHORA, so
				' reordering the column list above changes the sort.
				sb.Append("ORDER BY 1,4 ")
					
				comando.CommandText = sb.ToString
				comando.Connection = cn
				If Trans IsNot Nothing Then comando.Transaction = Trans

				dt = New DataTable
				Dim da As New SqlDataAdapter(comando)
				' Fill opens the connection itself only if it is closed, and closes it again
				' afterwards; an open connection is used as it is.
				da.Fill(dt)
				da.Dispose()
			Finally
				If comando IsNot Nothing Then comando.Dispose()
			End Try
		Catch ex As Exception
			' On error the table is discarded, and the exception is thrown only after the
			' connection is released below.
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabITENS_FATURASSingular")), ex)
		End Try
			
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
			
		If oEx IsNot Nothing Then Throw oEx
		Return dt
	End Function
	
End Class
