' Reads and writes rows of the APRESENTACOES_REMOCOES table for BOApresentacaoRemocao objects
' through shared methods. Every method takes a BOOpcoes, or creates one with InicializaMAT when
' none is passed. It opens the connection with InicializaConnection, runs its SQL through that
' object, and calls FinalizaConnection before rethrowing any converted error. Queries start from
' SqlSelect, get their WHERE clause from MontaFiltros, and map each row with CarregaDR. Salva,
' Remove and RemoveAll wrap their statement in a transaction, which they commit or roll back
' themselves only when the BOOpcoes has no external transaction.
Imports TeldeRex

Public Class DBApresentacaoRemocao

	Friend BOApresentacaoRemocao As Object

    ''' <summary>
    ''' Fills obj from the first row whose COD_APRESENTACAO equals CodApresentacao and returns True.
    ''' When no row matches, obj is left unchanged and False is returned. A query error closes the
    ''' reader, is converted by ExceptionInConsulta, and is thrown only after FinalizaConnection has
    ''' run.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOApresentacaoRemocao, ByVal CodApresentacao As Integer, _
			Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean

		Dim sSql As System.Text.StringBuilder
		Dim eReturn As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bExist As Boolean = False

		If (Opcoes Is Nothing) Then Opcoes = BOOpcoes.InicializaMAT()
		Opcoes.InicializaConnection(ML.Valor("TabApresentacoesRemocoesSingular"), eGenero.Feminino)

		Try
			sSql = New System.Text.StringBuilder()
			sSql.Append(SqlSelect)
			' SqlSelect ends after the table alias, so the WHERE clause is appended directly. The
			' parameter name here differs from the @CodApresentacao used by MontaFiltros.
			sSql.Append("WHERE  ")
			sSql.Append("COD_APRESENTACAO = @COD_APRESENTACAO ")


			Using oComm As New SqlClient.SqlCommand
				oComm.Parameters.AddWithValue("@COD_APRESENTACAO", CodApresentacao)
				oDR = Opcoes.ExecutaDataReader(oComm, sSql.ToString)
				' Only the first row is read, even if more rows match.
				If (oDR.Read) Then
					bExist = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
			End Using
	Catch Exc As Exception
			DBControl.FechaDataReader(oDR)
        eReturn = Opcoes.ExceptionInConsulta(Exc, eMetodoDaException.Consulta)
		End Try

		Opcoes.FinalizaConnection(False)

		If eReturn IsNot Nothing Then
			Throw eReturn
		End If

		Return bExist

	End Function

	''' <summary>
	''' Returns every matching row as a new object, in reader order. No match gives an empty array,
	''' not Nothing, and a MaxReg of zero or less means no row limit.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroApresentacaoRemocao, _
			Optional ByVal Opcoes As BOOpcoes = Nothing, _
			Optional ByVal MaxReg As Integer = 0) As BOApresentacaoRemocao()

		Dim sSql As System.Text.StringBuilder
		Dim eReturn As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bHasWhere As Boolean = False
		Dim ArrayReturn As New ArrayList

		If (Opcoes Is Nothing) Then Opcoes = BOOpcoes.InicializaMAT()
		Opcoes.InicializaConnection(ML.Valor("TabApresentacoesRemocoesSingular"), eGenero.Feminino)

		Try
			Using oComm As New SqlClient.SqlCommand
				sSql = New System.Text.StringBuilder()
				sSql.Append(SqlSelect)
				If (MaxReg > 0) Then
					sSql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				End If
				MontaFiltros(Filtro, sSql, oComm, bHasWhere)

				oDR = Opcoes.ExecutaDataReader(oComm, sSql.ToString)
				Do While oDR.Read
					Dim obj As New BOApresentacaoRemocao()
					CarregaDR(oDR, obj)
					ArrayReturn.Add(obj)
				Loop
				oDR.Close()
				oDR = Nothing
			End Using
	Catch Exc As Exception
			DBControl.FechaDataReader(oDR)
        eReturn = Opcoes.ExceptionInConsulta(Exc, eMetodoDaException.Consulta)
		End Try

		Opcoes.FinalizaConnection(False)

		If eReturn IsNot Nothing Then
			Throw eReturn
		End If

		Return DirectCast(ArrayReturn.ToArray(GetType(BOApresentacaoRemocao)), BOApresentacaoRemocao())

	End Function

	''' <summary>
	''' Runs the same query as CarregaArray but fills a DataTable through ExecutaDataAdapter. The
	''' columns keep the names from SqlSelect, including the cast TSTAMP.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroApresentacaoRemocao, _
		Optional ByVal Opcoes As BOOpcoes = Nothing, _
		Optional ByVal MaxReg As Integer = 0) As DataTable

		Dim sSql As System.Text.StringBuilder
		Dim eReturn As ApplicationException = Nothing
		Dim bHasWhere As Boolean = False
		Dim DT As New DataTable

		If (Opcoes Is Nothing) Then Opcoes = BOOpcoes.InicializaMAT()
		Opcoes.InicializaConnection(ML.Valor("TabApresentacoesRemocoesSingular"), eGenero.Feminino)

		Try
			Using oComm As New SqlClient.SqlCommand
				sSql = New System.Text.StringBuilder()
				sSql.Append(SqlSelect)
				If (MaxReg > 0) Then
					sSql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				End If
				MontaFiltros(Filtro, sSql, oComm, bHasWhere)

				DT = Opcoes.ExecutaDataAdapter(oComm, sSql.ToString)
			End Using
	Catch Exc As Exception
			eReturn = Opcoes.ExceptionInConsulta(Exc, eMetodoDaException.Consulta)
		End Try

		Opcoes.FinalizaConnection(False)

		If eReturn IsNot Nothing Then
			Throw eReturn
		End If

		Return DT

	End Function

	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroApresentacaoRemocao, _
			ByRef sb As System.Text.StringBuilder, _
			ByRef oCmd As SqlClient.SqlCommand,
			ByRef bWhere As Boolean)

		' With no filter nothing is appended, so the query reads every row, or RemoveAll deletes
		' every row.
		If (Filtro Is Nothing) Then
			Return
		End If


		If Filtro.CodApresentacao Is Nothing = False Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_APRESENTACAO = @CodApresentacao ")
			oCmd.Parameters.AddWithValue("@CodApresentacao", Filtro.CodApresentacao.Value)
		End If
		If Filtro.CodApresentacaoI Is Nothing = False Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_APRESENTACAO >= @CodApresentacaoI ")
			oCmd.Parameters.AddWithValue("@CodApresentacaoI", Filtro.CodApresentacaoI.Value)
		End If
		If Filtro.CodApresentacaoF Is Nothing = False Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_APRESENTACAO <= @CodApresentacaoF ")
			oCmd.Parameters.AddWithValue("@CodApresentacaoF", Filtro.CodApresentacaoF.Value)
		End If
		' Datahora tests exact equality with the stored date and time, while DatahoraI and
		' DatahoraF give an inclusive range.
		If Filtro.Datahora Is Nothing = False Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.DATAHORA = @Datahora ")
			oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
		End If
		If Filtro.DatahoraI Is Nothing = False Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.DATAHORA >= @DatahoraI ")
			oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
		End If
		If Filtro.DatahoraF Is Nothing = False Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.DATAHORA <= @DatahoraF ")
			oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
		End If
	End Sub

	''' <summary>
	''' Builds the shared column list with the alias P that MontaFiltros relies on. It has no WHERE,
	''' and its single "SELECT" word is where CarregaArray and CarregaDT insert TOP.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sSql As New System.Text.StringBuilder()

		sSql.Append("SELECT	COD_APRESENTACAO ")
		sSql.Append("	,DATAHORA ")
		' TSTAMP is cast to INT so CarregaDR can unbox it as Integer.
		sSql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sSql.Append("FROM	APRESENTACOES_REMOCOES P ")

		Return sSql.ToString

	End Function

	''' <summary>
	''' Copies the current reader row into obj's backing fields, and a DBNull column becomes
	''' Nothing. DirectCast needs the boxed value to be exactly Integer or Date, so a change of
	''' column type makes this throw.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOApresentacaoRemocao)
		If oDR("COD_APRESENTACAO") IsNot DBNull.Value Then
			obj._CodApresentacao = DirectCast(oDR("COD_APRESENTACAO"), Integer)
		Else
			obj._CodApresentacao = Nothing
		End If
		If oDR("DATAHORA") IsNot DBNull.Value Then
			obj._Datahora = DirectCast(oDR("DATAHORA"), Date)
		Else
			obj._Datahora = Nothing
		End If
		If oDR("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer)
		Else
			obj._Tstamp = Nothing
		End If
	End Sub

	''' <summary>
	''' Inserts obj as a new row. DATAHORA is set by the server with GETDATE(), so obj._Datahora is
	''' ignored, and obj is not refreshed with the stored time or TSTAMP.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOApresentacaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)

		Dim sSql As System.Text.StringBuilder
		Dim eReturn As ApplicationException = Nothing
		Dim bTExterna As Boolean

		If (Opcoes Is Nothing) Then Opcoes = BOOpcoes.InicializaMAT()
		Opcoes.InicializaConnection(ML.Valor("TabApresentacoesRemocoesSingular"), eGenero.Feminino)
		' Read after InicializaConnection. When True, the caller's transaction is in use and this
		' method neither commits nor rolls back.
		bTExterna = Opcoes.bTExterna
		Try
			Opcoes.IniciaTransacao()

			Using oComm As New SqlClient.SqlCommand
				With oComm
					sSql = New System.Text.StringBuilder()
					sSql.Append("INSERT INTO APRESENTACOES_REMOCOES( ")
					sSql.Append("	COD_APRESENTACAO ")
					sSql.Append("	,DATAHORA ")
					sSql.Append(") VALUES ( ")
					sSql.Append("	@COD_APRESENTACAO ")
					sSql.Append("	,GETDATE() ")
					sSql.Append(") ")
					' .Value throws when obj._CodApresentacao has no value, and that error reaches
					' the Catch block like a database error.
					.Parameters.AddWithValue("@COD_APRESENTACAO", obj._CodApresentacao.Value)
					' If no row is inserted, that counts as a failure. A transaction of this method
					' is rolled back, Exit Try skips the commit, and the error is thrown after the
					' connection is finished.
					If Opcoes.ExecutaNonQuery(oComm, sSql.ToString) = 0 Then
						eReturn = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
						If Not bTExterna Then Opcoes.RollbackTransacao(True)
						Exit Try
					End If
				End With
			End Using
			If Not bTExterna Then Opcoes.CommitTransacao(True)

		Catch Exc As Exception
			' The converted error is thrown from here at once, and Finally still runs
			' FinalizaConnection as it leaves. The check after End Try therefore only handles the
			' zero-rows case.
			eReturn = Opcoes.ExceptionInSalva(Exc, eMetodoDaException.Manutencao, "frmApresentacoesRemocoesColCOD_APRESENTACAO")
			If Not bTExterna Then Opcoes.RollbackTransacao(True)
			Throw eReturn
		Finally
			Opcoes.FinalizaConnection(True)
		End Try

		If eReturn IsNot Nothing Then
			Throw eReturn
		End If

	End Sub

	''' <summary>
	''' Deletes the row with obj's code. Unlike Salva, the affected-row count is not checked, so
	''' removing a row that does not exist completes without error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOApresentacaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)

		Dim sSql As System.Text.StringBuilder
		Dim eReturn As ApplicationException = Nothing
		Dim bTExterna As Boolean

		If (Opcoes Is Nothing) Then Opcoes = BOOpcoes.InicializaMAT()
		Opcoes.InicializaConnection(ML.Valor("TabApresentacoesRemocoesSingular"), eGenero.Feminino)
		bTExterna = Opcoes.bTExterna
		Try
			Opcoes.IniciaTransacao()

			Using oComm As New SqlClient.SqlCommand
				sSql = New System.Text.StringBuilder()
				sSql.Append("DELETE FROM APRESENTACOES_REMOCOES ")
				sSql.Append("WHERE	COD_APRESENTACAO = @COD_APRESENTACAO ")
				oComm.Parameters.AddWithValue("@COD_APRESENTACAO", obj._CodApresentacao.Value)
				Opcoes.ExecutaNonQuery(oComm, sSql.ToString)
			End Using
			If Not bTExterna Then Opcoes.CommitTransacao(True)

		Catch Exc As Exception
			' Errors, including a missing obj._CodApresentacao, are converted and held until after
			' FinalizaConnection.
			eReturn = Opcoes.ExceptionInExclusao(Exc, eMetodoDaException.Exclusao)
			If Not bTExterna Then Opcoes.RollbackTransacao(True)
		Finally
			Opcoes.FinalizaConnection(True)
		End Try

		If eReturn IsNot Nothing Then

			Throw eReturn
		End If

	End Sub


	''' <summary>
	''' Deletes every row that matches Filtro in one statement, using the same conditions as
	''' CarregaArray. Nothing or an empty filter adds no WHERE and so removes every row in the
	''' table.
	''' </summary>
	Public Shared Sub RemoveAll(ByVal Filtro As FiltroApresentacaoRemocao, _
			Optional ByVal Opcoes As BOOpcoes = Nothing)

		Dim sSql As System.Text.StringBuilder
		Dim eReturn As ApplicationException = Nothing
		Dim bTExterna As Boolean

		If (Opcoes Is Nothing) Then Opcoes = BOOpcoes.InicializaMAT()
		Opcoes.InicializaConnection(ML.Valor("TabApresentacoesRemocoesSingular"), eGenero.Feminino)
		bTExterna = Opcoes.bTExterna
		Try
			Opcoes.IniciaTransacao()

			Using oComm As New SqlClient.SqlCommand
				sSql = New System.Text.StringBuilder()
				sSql.Append("DELETE P FROM APRESENTACOES_REMOCOES P ")
				' A literal False is passed to the ByRef flag, so MontaFiltros writes the WHERE
				' itself and its change to the flag is discarded.
				MontaFiltros(Filtro, sSql, oComm, False)
				Opcoes.ExecutaNonQuery(oComm, sSql.ToString)
			End Using
			If Not bTExterna Then Opcoes.CommitTransacao(True)

		Catch Exc As Exception
			eReturn = Opcoes.ExceptionInExclusao(Exc, eMetodoDaException.Exclusao)
			If Not bTExterna Then Opcoes.RollbackTransacao(True)
		Finally
			Opcoes.FinalizaConnection(True)
		End Try

		If eReturn IsNot Nothing Then

			Throw eReturn
		End If

	End Sub

End Class
