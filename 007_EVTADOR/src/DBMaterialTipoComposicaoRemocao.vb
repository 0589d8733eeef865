' Reads, inserts and deletes rows of the MATERIAIS_TIPOS_COMPOSICAO_REMOCOES table and maps them
' to BOMaterialTipoComposicaoRemocao objects. Every public method follows the same sequence:
' default the BOOpcoes, open its connection, run a parameterized command, record any exception,
' always finalize the connection, and only then rethrow. Queries share SqlSelect for the column
' list and the table alias P, and MontaFiltros for the optional WHERE clause. CarregaDR copies one
' reader row into an object. Writes run inside a transaction that is committed or rolled back here
' only when the caller did not supply an external one.
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports TeldeRex

Public Class DBMaterialTipoComposicaoRemocao

	Friend BOMaterialTipoComposicaoRemocao As Object

#Region "Carrega"

	Public Shared Function Carrega(ByRef obj As BOMaterialTipoComposicaoRemocao, ByVal CodMtc As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
		Dim oExc As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bCarregou As Boolean = False
		' When no options are passed, a default set from BOOpcoes.InicializaMAT is used. The same
		' fallback appears in every public method.
		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
		Opcoes.InicializaConnection(ML.Valor("TabMateriaisTiposComposicaoRemocoesSingular"), eGenero.Masculino)
		Try
			Dim sb As New StringBuilder
			' SqlSelect ends with the alias "P ", so the key condition can be appended directly
			' after it.
			sb.Append(SqlSelect)
			sb.Append("WHERE  COD_MTC = @COD_MTC ")
			Using oCmd As New SqlCommand
				oCmd.Parameters.AddWithValue("@COD_MTC", CodMtc)
				oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
				' Only the first row is read. The method returns True only if a row exists, and
				' obj is left untouched otherwise.
				If oDR.Read Then
					bCarregou = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oExc = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try
		' The connection is finalized before the captured exception is rethrown, so a failed query
		' still releases it.
		Opcoes.FinalizaConnection(False)
		If oExc IsNot Nothing Then
			Throw oExc
		Else
			Return bCarregou
		End If
	End Function

	Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialTipoComposicaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOMaterialTipoComposicaoRemocao()
		Dim oExc As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bExistFilter As Boolean = False
		Dim oArray As New ArrayList
		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
		Opcoes.InicializaConnection(ML.Valor("TabMateriaisTiposComposicaoRemocoesSingular"), eGenero.Masculino)
		Try
			Using oCmd As New SqlCommand
				Dim sb As New StringBuilder
				Dim obj As BOMaterialTipoComposicaoRemocao
				sb.Append(SqlSelect)
				' A positive MaxReg limits the result set. For example, MaxReg = 50 turns
				' "SELECT\tCOD_MTC" into "SELECT TOP 50\tCOD_MTC". Zero or a negative value
				' returns all matching rows.
				If MaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				MontaFiltros(Filtro, sb, oCmd, bExistFilter)
				oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
				Do While oDR.Read
					obj = New BOMaterialTipoComposicaoRemocao
					' Each row gets a fresh object, so the array never shares instances between
					' rows.
					CarregaDR(oDR, obj)
					oArray.Add(obj)
				Loop
				oDR.Close()
				oDR = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oExc = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try
		Opcoes.FinalizaConnection(False)
		If oExc IsNot Nothing Then
			Throw oExc
		Else
			' ToArray with the element type produces a typed BOMaterialTipoComposicaoRemocao
			' array. When there are no rows, the array is empty rather than Nothing.
			Return oArray.ToArray(GetType(BOMaterialTipoComposicaoRemocao))
		End If
	End Function

	Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialTipoComposicaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
		Dim oExc As ApplicationException = Nothing
		Dim bExistFilter As Boolean = False
		Dim oDT As New DataTable
		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
		Opcoes.InicializaConnection(ML.Valor("TabMateriaisTiposComposicaoRemocoesSingular"), eGenero.Masculino)
		Try
			Using oCmd As New SqlCommand
				Dim sb As New StringBuilder
				sb.Append(SqlSelect)
				If MaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				MontaFiltros(Filtro, sb, oCmd, bExistFilter)
				' Uses the same filtered SQL as CarregaArray but returns raw columns in a
				' DataTable instead of mapped objects.
				oDT = Opcoes.ExecutaDataAdapter(oCmd, sb.ToString)
			End Using
		Catch ex As Exception
			oExc = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try
		Opcoes.FinalizaConnection(False)
		If oExc IsNot Nothing Then
			Throw oExc
		Else
			Return oDT
		End If
	End Function

	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroMaterialTipoComposicaoRemocao, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		If Filtro IsNot Nothing Then
			If Filtro.CodMtc.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' Values are bound as parameters rather than concatenated into the SQL. Each
				' parameter name is unique, so exact, lower and upper bounds can be combined.
				sb.Append("	P.COD_MTC = @CodMtc ")
				oCmd.Parameters.AddWithValue("@CodMtc", Filtro.CodMtc.Value)
			End If

			If Filtro.CodMtcI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_MTC >= @CodMtcI ")
				oCmd.Parameters.AddWithValue("@CodMtcI", Filtro.CodMtcI.Value)
			End If

			If Filtro.CodMtcF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_MTC <= @CodMtcF ")
				oCmd.Parameters.AddWithValue("@CodMtcF", Filtro.CodMtcF.Value)
			End If

			If Filtro.Datahora.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' Datahora matches an exact timestamp, while DatahoraI and DatahoraF below form an
				' inclusive range.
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

	' Nao esquecer que colunas binarias deverao ser tratadas em outro local
	'(One to Many, Many to Many, Serialização, etc)
	Protected Shared Function SqlSelect() As String
		Dim sb As New StringBuilder
		sb.Append("SELECT	COD_MTC ")
		sb.Append("	,DATAHORA ")
		' TSTAMP is cast to INT so the reader yields a plain integer instead of a binary
		' rowversion value.
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM	MATERIAIS_TIPOS_COMPOSICAO_REMOCOES P ")
		Return sb.ToString
	End Function

	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOMaterialTipoComposicaoRemocao)
		' Database NULLs become Nothing on the object's fields instead of raising a cast error.
		If oDR("COD_MTC") IsNot DBNull.Value Then obj._CodMtc = oDR("COD_MTC") Else obj._CodMtc = Nothing
		If oDR("DATAHORA") IsNot DBNull.Value Then obj._Datahora = oDR("DATAHORA") Else obj._Datahora = Nothing
		If oDR("TSTAMP") IsNot DBNull.Value Then obj._Tstamp = oDR("TSTAMP") Else obj._Tstamp = Nothing
	End Sub

#End Region


#Region "Salva"

	Public Shared Sub Salva(ByRef obj As BOMaterialTipoComposicaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim oExc As ApplicationException = Nothing
		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
		Opcoes.InicializaConnection(ML.Valor("TabMateriaisTiposComposicaoRemocoesSingular"), eGenero.Masculino)
		' The flag is read before IniciaTransacao. When it is True, the caller owns the
		' transaction, and commit and rollback are skipped here.
		Dim bTExterna As Boolean = Opcoes.bTExterna

		Try
			Opcoes.IniciaTransacao()
			Using oCmd As New SqlCommand
				Dim sb As New StringBuilder
				With oCmd
					sb.Append("INSERT INTO MATERIAIS_TIPOS_COMPOSICAO_REMOCOES( ")
					sb.Append("	COD_MTC ")
					sb.Append("	,DATAHORA ")
					sb.Append(") VALUES ( ")
					sb.Append("	@COD_MTC ")
					' DATAHORA is set by the server clock through GETDATE(), so any value already
					' in obj._Datahora is ignored.
					sb.Append("	,GETDATE() ")
					sb.Append(") ")
					.Parameters.AddWithValue("@COD_MTC", obj._CodMtc.Value)
					' Zero affected rows is treated as a failure. The exception is recorded and
					' control jumps past the commit, with Finally still finalizing the connection
					' before the throw at finaliza.
					If Opcoes.ExecutaNonQuery(oCmd, sb.ToString) = 0 Then
						oExc = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
						GoTo finaliza
					End If
				End With
			End Using
			If Not bTExterna Then Opcoes.CommitTransacao(True)
			GoTo finaliza
		Catch ex As Exception
			' The extra argument passes a form field key to ExceptionInSalva along with the error.
			oExc = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmMateriaisTiposComposicaoRemocoesColCOD_MTC")
			If Not bTExterna Then Opcoes.RollbackTransacao(True)
			Throw oExc
		Finally
			Opcoes.FinalizaConnection(True)
		End Try

finaliza:
		If oExc IsNot Nothing Then
			Throw oExc
		End If
	End Sub


#End Region

#Region "Exclui"

	Public Shared Sub Remove(ByRef obj As BOMaterialTipoComposicaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim oExc As ApplicationException = Nothing
		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
		Opcoes.InicializaConnection(ML.Valor("TabMateriaisTiposComposicaoRemocoesSingular"), eGenero.Masculino)
		Dim bTExterna As Boolean = Opcoes.bTExterna

		Try
			Opcoes.IniciaTransacao()
			Using oCmd As New SqlCommand
				Dim sb As New StringBuilder
				sb.Append("DELETE FROM MATERIAIS_TIPOS_COMPOSICAO_REMOCOES ")
				sb.Append("WHERE	COD_MTC = @COD_MTC ")
				' Deletes by key only. Zero affected rows is not treated as an error.
				oCmd.Parameters.AddWithValue("@COD_MTC", obj._CodMtc.Value)
				Opcoes.ExecutaNonQuery(oCmd, sb.ToString)
			End Using
			' The commit happens only for a transaction opened by this call. Inside a caller's
			' transaction, the delete stays pending until the caller commits.
			If Not bTExterna Then Opcoes.CommitTransacao(True)
		Catch ex As Exception
			oExc = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
			If Not bTExterna Then Opcoes.RollbackTransacao(True)
		Finally
			Opcoes.FinalizaConnection(True)
		End Try

		If oExc IsNot Nothing Then
			Throw oExc
		End If
	End Sub

	Public Shared Sub RemoveAll(ByVal Filtro As FiltroMaterialTipoComposicaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim oExc As ApplicationException = Nothing
		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
		Opcoes.InicializaConnection(ML.Valor("TabMateriaisTiposComposicaoRemocoesSingular"), eGenero.Masculino)
		Dim bTExterna As Boolean = Opcoes.bTExterna

		Try
			Opcoes.IniciaTransacao()
			Using oCmd As New SqlCommand
				Dim sb As New StringBuilder
				sb.Append("DELETE P FROM MATERIAIS_TIPOS_COMPOSICAO_REMOCOES P ")
				' The filter uses the alias P from the DELETE P FROM clause. With a Nothing or
				' empty filter, no WHERE is added and every row of the table is deleted.
				MontaFiltros(Filtro, sb, oCmd, False)
				Opcoes.ExecutaNonQuery(oCmd, sb.ToString)
			End Using
			If Not bTExterna Then Opcoes.CommitTransacao(True)
		Catch ex As Exception
			oExc = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
			If Not bTExterna Then Opcoes.RollbackTransacao(True)
		Finally
			Opcoes.FinalizaConnection(True)
		End Try

		' The exception is thrown only after Finally has finalized the connection, matching the
		' pattern used by Remove.
		If oExc IsNot Nothing Then
			Throw oExc
		End If
	End Sub


#End Region

End Class
