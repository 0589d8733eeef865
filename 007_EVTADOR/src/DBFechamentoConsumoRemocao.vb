' Reads, inserts and deletes rows of FECHAMENTO_CONSUMO_REMOCOES and maps each row onto a
' BOFechamentoConsumoRemocao. Every public method works the same way: it takes a BOOpcoes (or
' creates one with BOOpcoes.InicializaMAT), initializes its connection, and runs parameterized
' SQL. It then converts any error with an Opcoes.ExceptionIn... helper and finalizes the
' connection before throwing. Reads share SqlSelect for the column list and CarregaDR for row
' mapping, and MontaFiltros supplies the WHERE clause for CarregaArray, CarregaDT and RemoveAll
' against the alias P. Write methods commit or roll back only when the BOOpcoes did not already
' carry an external transaction.
Imports System.Text

Imports SAPHPBO
Imports TeldeRex
Public Class DBFechamentoConsumoRemocao
	Friend BOFechamentoConsumoRemocao As Object

	''' <summary>
	''' Fills the caller's object from the row with this key and returns True, or returns False and
	''' leaves obj untouched when no row matches. Errors are held in Excecao so that
	''' FinalizaConnection still runs before the converted exception is thrown.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOFechamentoConsumoRemocao, ByVal CodFechamentoConsumo As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
		Dim strSql As StringBuilder
		Dim Excecao As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bRet As Boolean = False

		If Not Opcoes Is Nothing Then
		Else
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(ML.Valor("TabFechamentoConsumoRemocoesSingular"), eGenero.Masculino)

		Try
			strSql = New StringBuilder
			strSql.Append(SqlSelect())
			' SqlSelect ends with a space after the alias P, so this clause can be appended
			' directly.
			strSql.Append("WHERE  COD_FECHAMENTO_CONSUMO = @COD_FECHAMENTO_CONSUMO ")
			Using oCmd As New SqlClient.SqlCommand
				oCmd.Parameters.AddWithValue("@COD_FECHAMENTO_CONSUMO", CodFechamentoConsumo)
				oDR = Opcoes.ExecutaDataReader(oCmd, strSql.ToString())
				' Only the first row is read; any further rows with the same key are ignored.
				If oDR.Read() Then
					bRet = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			Excecao = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try
		Opcoes.FinalizaConnection(False)
		If Not Excecao Is Nothing Then
			Throw Excecao
		End If
		Return bRet
	End Function
	''' <summary>
	''' Returns one new object per matching row, in reader order, and an empty array when nothing
	''' matches; a MaxReg of 0 or less means no row limit.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroFechamentoConsumoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOFechamentoConsumoRemocao()
		Dim strSql As StringBuilder
		Dim Excecao As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim oAL As New ArrayList()
		If Not Opcoes Is Nothing Then
		Else
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(ML.Valor("TabFechamentoConsumoRemocoesSingular"), eGenero.Masculino)
		Try
			Dim oCmd As New SqlClient.SqlCommand
			Try
				Dim obj As BOFechamentoConsumoRemocao
				strSql = New StringBuilder
				strSql.Append(SqlSelect())

				' Example: MaxReg = 50 turns the text into "SELECT TOP 50 COD_FECHAMENTO_CONSUMO
				' ...". Replace changes every occurrence, and SqlSelect's text contains the word
				' only once; this also runs before MontaFiltros appends its conditions.
				If MaxReg > 0 Then
					strSql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				End If
				MontaFiltros(Filtro, strSql, oCmd, bWhere)
				oDR = Opcoes.ExecutaDataReader(oCmd, strSql.ToString())
				Do While oDR.Read()
					obj = New BOFechamentoConsumoRemocao
					CarregaDR(oDR, obj)
					oAL.Add(obj)
				Loop
				oDR.Close()
				' Cleared after closing, so if a later step fails the Catch block receives Nothing
				' instead of the closed reader.
				oDR = Nothing
			Finally
				If Not oCmd Is Nothing Then
					oCmd.Dispose()
				End If
			End Try
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			Excecao = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try
		Opcoes.FinalizaConnection(False)
		If Not Excecao Is Nothing Then
			Throw Excecao
		End If
		Return oAL.ToArray(GetType(BOFechamentoConsumoRemocao))
	End Function
	''' <summary>
	''' Runs the same query as CarregaArray, with the same TOP limit and filters, but the rows come
	''' back as a DataTable from Opcoes.ExecutaDataAdapter.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroFechamentoConsumoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
		Dim strSql As StringBuilder
		Dim Excecao As ApplicationException = Nothing
		Dim bWhere As Boolean = False
		Dim oDt As New DataTable
		If Not Opcoes Is Nothing Then
		Else
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(ML.Valor("TabFechamentoConsumoRemocoesSingular"), eGenero.Masculino)
		Try
			Dim oCmd As New SqlClient.SqlCommand
			Try
				strSql = New StringBuilder
				strSql.Append(SqlSelect())

				If MaxReg > 0 Then
					strSql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				End If
				MontaFiltros(Filtro, strSql, oCmd, bWhere)
				oDt = Opcoes.ExecutaDataAdapter(oCmd, strSql.ToString())
			Finally
				If Not oCmd Is Nothing Then
					oCmd.Dispose()
				End If
			End Try
		Catch ex As Exception
			Excecao = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try
		Opcoes.FinalizaConnection(False)
		If Not Excecao Is Nothing Then
			Throw Excecao
		End If
		Return oDt
	End Function

	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroFechamentoConsumoRemocao, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
		If Not Filtro Is Nothing Then

			If Filtro.CodFechamentoConsumo.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_FECHAMENTO_CONSUMO = @CodFechamentoConsumo ")
				oCmd.Parameters.AddWithValue("@CodFechamentoConsumo", Filtro.CodFechamentoConsumo.Value)
			End If

			If Filtro.CodFechamentoConsumoI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_FECHAMENTO_CONSUMO >= @CodFechamentoConsumoI ")
				oCmd.Parameters.AddWithValue("@CodFechamentoConsumoI", Filtro.CodFechamentoConsumoI.Value)
			End If

			If Filtro.CodFechamentoConsumoF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_FECHAMENTO_CONSUMO <= @CodFechamentoConsumoF ")
				oCmd.Parameters.AddWithValue("@CodFechamentoConsumoF", Filtro.CodFechamentoConsumoF.Value)
			End If

			If Filtro.Datahora.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATAHORA = @Datahora ")
				oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
			End If

			If Filtro.DatahoraI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATAHORA >= @DatahoraI ")
				oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
			End If

			If Filtro.DatahoraF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATAHORA <= @DatahoraF ")
				oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
			End If
		End If
	End Sub

	''' <summary>
	''' Holds the column list shared by every read; the alias P is what MontaFiltros' conditions
	''' refer to.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim strSql As New StringBuilder
		strSql.Append("SELECT	COD_FECHAMENTO_CONSUMO ")
		strSql.Append("	,DATAHORA ")
		strSql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		strSql.Append("FROM	FECHAMENTO_CONSUMO_REMOCOES P ")
		Return strSql.ToString()
	End Function

	''' <summary>
	''' Copies the row the reader is already positioned on into obj's fields and turns DBNull into
	''' Nothing for each column.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOFechamentoConsumoRemocao)
		If Not oDR("COD_FECHAMENTO_CONSUMO") Is DBNull.Value Then
			obj._CodFechamentoConsumo = DirectCast(oDR("COD_FECHAMENTO_CONSUMO"), Integer?)
		Else
			obj._CodFechamentoConsumo = Nothing
		End If
		If Not oDR("DATAHORA") Is DBNull.Value Then
			obj._Datahora = DirectCast(oDR("DATAHORA"), DateTime?)
		Else
			obj._Datahora = Nothing
		End If
		If Not oDR("TSTAMP") Is DBNull.Value Then
			' DirectCast only accepts a boxed Integer here, which holds because SqlSelect casts
			' TSTAMP to INT.
			obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?)
		Else
			obj._Tstamp = Nothing
		End If
	End Sub

	''' <summary>
	''' Inserts a new row and has no update path. The key comes from obj._CodFechamentoConsumo, and
	''' the server sets DATAHORA with GETDATE(), so obj._Datahora is not written. A key without a
	''' value makes .Value throw, and that error goes through ExceptionInSalva.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOFechamentoConsumoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim strSql As StringBuilder
		Dim Excecao As ApplicationException = Nothing
		If Not Opcoes Is Nothing Then
		Else
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(ML.Valor("TabFechamentoConsumoRemocoesSingular"), eGenero.Masculino)
		' Captured before IniciaTransacao, so that when the caller owns the transaction this
		' method leaves commit and rollback to the caller.
		Dim bTransExterna As Boolean = Opcoes.bTExterna
		Try
			Opcoes.IniciaTransacao()
			Using oCmd As New SqlClient.SqlCommand
				strSql = New StringBuilder
				strSql.Append("INSERT INTO FECHAMENTO_CONSUMO_REMOCOES( ")
				strSql.Append("	COD_FECHAMENTO_CONSUMO ")
				strSql.Append("	,DATAHORA ")
				strSql.Append(") VALUES ( ")
				strSql.Append("	@COD_FECHAMENTO_CONSUMO ")
				strSql.Append("	,GETDATE() ")
				strSql.Append(") ")

				oCmd.Parameters.AddWithValue("@COD_FECHAMENTO_CONSUMO", obj._CodFechamentoConsumo.Value)

				' Zero affected rows counts as a failure: an exception is prepared, this method's
				' own transaction is rolled back, and Exit Try skips the commit. The exception is
				' thrown after Finally has finalized the connection.
				If Opcoes.ExecutaNonQuery(oCmd, strSql.ToString()) = 0 Then
					Excecao = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
					If Not bTransExterna Then Opcoes.RollbackTransacao(True)
					Exit Try
				End If
			End Using
			If Not bTransExterna Then
				Opcoes.CommitTransacao(True)
			End If
		Catch ex As Exception
			Excecao = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmFechamentoConsumoRemocoesColCOD_FECHAMENTO_CONSUMO")
			If Not bTransExterna Then
				Opcoes.RollbackTransacao(True)
			End If
			Throw Excecao
		Finally
			Opcoes.FinalizaConnection(True)
		End Try
		If Not Excecao Is Nothing Then
			Throw Excecao
		End If
	End Sub

	''' <summary>
	''' Deletes by obj's key without checking the affected row count, so a key with no row completes
	''' without error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOFechamentoConsumoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim strSql As StringBuilder
		Dim Excecao As ApplicationException = Nothing
		If Not Opcoes Is Nothing Then
		Else
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(ML.Valor("TabFechamentoConsumoRemocoesSingular"), eGenero.Masculino)
		Dim bTransExterna As Boolean = Opcoes.bTExterna

		Try
			Opcoes.IniciaTransacao()
			Dim oCmd As New SqlClient.SqlCommand
			Try
				strSql = New StringBuilder
				strSql.Append("DELETE FROM FECHAMENTO_CONSUMO_REMOCOES ")
				strSql.Append("WHERE	COD_FECHAMENTO_CONSUMO = @COD_FECHAMENTO_CONSUMO ")
				oCmd.Parameters.AddWithValue("@COD_FECHAMENTO_CONSUMO", obj._CodFechamentoConsumo.Value)

				Opcoes.ExecutaNonQuery(oCmd, strSql.ToString())
			Finally
				If Not oCmd Is Nothing Then
					oCmd.Dispose()
				End If
			End Try
			If Not bTransExterna Then
				Opcoes.CommitTransacao(True)
			End If
		Catch ex As Exception
			Excecao = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
			If Not bTransExterna Then
				Opcoes.RollbackTransacao(True)
			End If
		Finally
			Opcoes.FinalizaConnection(True)
		End Try
		If Not Excecao Is Nothing Then
			Throw Excecao
		End If
	End Sub

	''' <summary>
	''' Deletes every row that matches Filtro; "DELETE P FROM ... P" keeps the alias that
	''' MontaFiltros refers to. With Filtro set to Nothing, or with no filter values, no WHERE is
	''' appended and every row of the table is deleted.
	''' </summary>
	Public Shared Sub RemoveAll(ByVal Filtro As FiltroFechamentoConsumoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim strSql As StringBuilder
		Dim Excecao As ApplicationException = Nothing
		If Not Opcoes Is Nothing Then
		Else
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(ML.Valor("TabFechamentoConsumoRemocoesSingular"), eGenero.Masculino)
		Dim bTransExterna As Boolean = Opcoes.bTExterna

		Try
			Opcoes.IniciaTransacao()
			Dim oCmd As New SqlClient.SqlCommand
			Try
				strSql = New StringBuilder
				strSql.Append("DELETE P FROM FECHAMENTO_CONSUMO_REMOCOES P ")
				' The literal False goes to the ByRef bWhere as a temporary, so the first
				' condition opens WHERE and the updated flag is discarded.
				MontaFiltros(Filtro, strSql, oCmd, False)
				Opcoes.ExecutaNonQuery(oCmd, strSql.ToString())
			Finally
				If Not oCmd Is Nothing Then
					oCmd.Dispose()
				End If
			End Try
			If Not bTransExterna Then
				Opcoes.CommitTransacao(True)
			End If
		Catch ex As Exception
			Excecao = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
			If Not bTransExterna Then
				Opcoes.RollbackTransacao(True)
			End If
		Finally
			Opcoes.FinalizaConnection(True)
		End Try
		If Not Excecao Is Nothing Then
			Throw Excecao
		End If
	End Sub


End Class
