''' <summary>
''' Reads, inserts and deletes rows of PROTOCOLOS_PRESCRICOES_REMOCOES for
''' BOProtocoloPrescricaoRemocao objects through shared methods. Each method takes an optional
''' BOOpcoes and creates one with InicializaMAT when none is given. Every method opens the
''' connection through Opcoes first and calls FinalizaConnection afterwards, holding any wrapped
''' exception until then so the connection is released before the error is thrown. Queries start
''' from the column list in SqlSelect, are narrowed by MontaFiltros, and have each row mapped by
''' CarregaDR. Salva, Remove and RemoveAll commit or roll back only when Opcoes.bTExterna was False
''' on entry.
''' </summary>
Public Class DBProtocoloPrescricaoRemocao

	Friend BOProtocoloPrescricaoRemocao As Object

	''' <summary>
	''' Looks up one row by its key and fills obj in place through CarregaDR. Returns True when a
	''' row was found; otherwise it returns False and leaves obj untouched. Any error is wrapped by
	''' ExceptionInConsulta and thrown only after FinalizaConnection(False) has run.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOProtocoloPrescricaoRemocao, ByVal CodProtocoloPrescricao As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
		Dim sb As System.Text.StringBuilder
		Dim oEx As System.ApplicationException = Nothing
		Dim oDR As System.Data.SqlClient.SqlDataReader = Nothing
		Dim bRetorno As Boolean = False

		If Opcoes Is Nothing Then
			Opcoes = BOOpcoes.InicializaMAT()
		End If
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabProtocoloPrescricaoRemocoesSingular"), eGenero.Masculino)

		Try
			sb = New System.Text.StringBuilder
			sb.Append(SqlSelect())
			' SqlSelect ends with a space, so the WHERE clause can be appended directly.
			sb.Append("WHERE  COD_PROTOCOLO_PRESCRICAO = @COD_PROTOCOLO_PRESCRICAO ")
			Using oCmd As New System.Data.SqlClient.SqlCommand
				oCmd.Parameters.AddWithValue("@COD_PROTOCOLO_PRESCRICAO", CodProtocoloPrescricao)
				oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
				' Only the first row is read; any further rows with the same key are ignored.
				If oDR.Read Then
					bRetorno = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
			End Using
		Catch ex As Exception
			' Handed to DBControl.FechaDataReader because the Close after the read is skipped when
			' an exception is raised.
			DBControl.FechaDataReader(oDR)
			oEx = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try

		Opcoes.FinalizaConnection(False)
		If oEx IsNot Nothing Then Throw oEx
		Return bRetorno
	End Function

	''' <summary>
	''' Returns every row matching Filtro as new BOProtocoloPrescricaoRemocao objects, in the order
	''' the reader yields them. When nothing matches, the result is an empty array, not Nothing.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroProtocoloPrescricaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOProtocoloPrescricaoRemocao()
		Dim sb As System.Text.StringBuilder
		Dim oEx As System.ApplicationException = Nothing
		Dim oDR As System.Data.SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim lista As New System.Collections.ArrayList

		If Opcoes Is Nothing Then
			Opcoes = BOOpcoes.InicializaMAT()
		End If
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabProtocoloPrescricaoRemocoesSingular"), eGenero.Masculino)

		Try
			Dim oBO As BOProtocoloPrescricaoRemocao
			Using oCmd As New System.Data.SqlClient.SqlCommand
				sb = New System.Text.StringBuilder
				sb.Append(SqlSelect())
				' A MaxReg of 0 or less means no limit. For MaxReg = 50 the text starts "SELECT
				' TOP 50" followed by the column list. Replace changes every occurrence of SELECT,
				' and it runs before MontaFiltros, so the filter text is not touched.
				If MaxReg > 0 Then
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				End If
				' bWhere starts False because SqlSelect has no WHERE, so the first filter opens
				' the clause.
				MontaFiltros(Filtro, sb, oCmd, bWhere)
				oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
				While oDR.Read
					oBO = New BOProtocoloPrescricaoRemocao
					CarregaDR(oDR, oBO)
					lista.Add(oBO)
				End While
				oDR.Close()
				oDR = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oEx = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try

		Opcoes.FinalizaConnection(False)
		If oEx IsNot Nothing Then Throw oEx
		' Passing the element type to ToArray is what lets the DirectCast to the typed array
		' succeed; the parameterless ToArray gives Object(), which would fail the cast.
		Return DirectCast(lista.ToArray(GetType(BOProtocoloPrescricaoRemocao)), BOProtocoloPrescricaoRemocao())
	End Function

	''' <summary>
	''' Runs the same query as CarregaArray but returns the raw rows as a DataTable from
	''' ExecutaDataAdapter instead of mapped objects, so there is no reader to close on failure.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroProtocoloPrescricaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As System.Data.DataTable
		Dim sb As System.Text.StringBuilder
		Dim oEx As System.ApplicationException = Nothing
		Dim bWhere As Boolean = False
		Dim dt As New System.Data.DataTable

		If Opcoes Is Nothing Then
			Opcoes = BOOpcoes.InicializaMAT()
		End If
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabProtocoloPrescricaoRemocoesSingular"), eGenero.Masculino)

		Try
			Using oCmd As New System.Data.SqlClient.SqlCommand
				sb = New System.Text.StringBuilder
				sb.Append(SqlSelect())
				If MaxReg > 0 Then
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				End If
				MontaFiltros(Filtro, sb, oCmd, bWhere)
				dt = Opcoes.ExecutaDataAdapter(oCmd, sb.ToString)
			End Using
		Catch ex As Exception
			oEx = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try

		Opcoes.FinalizaConnection(False)
		If oEx IsNot Nothing Then Throw oEx
		Return dt
	End Function

#Region "Funções e Sub Privadas de Controle de Estrutura"

	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroProtocoloPrescricaoRemocao, ByRef sb As System.Text.StringBuilder, ByRef oCmd As System.Data.SqlClient.SqlCommand, ByRef bWhere As Boolean)
		' A Nothing filter, or one with no values set, adds no condition. Queries then return
		' every row, and RemoveAll deletes every row.
		If Filtro Is Nothing Then Exit Sub

		If Filtro.CodProtocoloPrescricao.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_PROTOCOLO_PRESCRICAO = @CodProtocoloPrescricao ")
			oCmd.Parameters.AddWithValue("@CodProtocoloPrescricao", Filtro.CodProtocoloPrescricao.Value)
		End If

		If Filtro.CodProtocoloPrescricaoI.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_PROTOCOLO_PRESCRICAO >= @CodProtocoloPrescricaoI ")
			oCmd.Parameters.AddWithValue("@CodProtocoloPrescricaoI", Filtro.CodProtocoloPrescricaoI.Value)
		End If

		If Filtro.CodProtocoloPrescricaoF.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_PROTOCOLO_PRESCRICAO <= @CodProtocoloPrescricaoF ")
			oCmd.Parameters.AddWithValue("@CodProtocoloPrescricaoF", Filtro.CodProtocoloPrescricaoF.Value)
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

	End Sub

	Protected Shared Function SqlSelect() As String
		Dim sb As New System.Text.StringBuilder

		sb.Append("SELECT	COD_PROTOCOLO_PRESCRICAO ")
		sb.Append("	,DATAHORA ")
		' The CAST to INT lets CarregaDR unbox TSTAMP as Integer?.
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		' The alias P is required by the conditions MontaFiltros writes.
		sb.Append("FROM	PROTOCOLOS_PRESCRICOES_REMOCOES P ")

		Return sb.ToString
	End Function

	''' <summary>
	''' Copies the three columns into obj's backing fields and maps DBNull to Nothing. DirectCast
	''' succeeds only when the reader returns a boxed Integer or Date for each column.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As System.Data.SqlClient.SqlDataReader, ByRef obj As BOProtocoloPrescricaoRemocao)
		If oDR("COD_PROTOCOLO_PRESCRICAO") IsNot DBNull.Value Then obj._CodProtocoloPrescricao = DirectCast(oDR("COD_PROTOCOLO_PRESCRICAO"), Integer?) Else obj._CodProtocoloPrescricao = Nothing
		If oDR("DATAHORA") IsNot DBNull.Value Then obj._Datahora = DirectCast(oDR("DATAHORA"), Date?) Else obj._Datahora = Nothing
		If oDR("TSTAMP") IsNot DBNull.Value Then obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?) Else obj._Tstamp = Nothing
	End Sub

#End Region

	''' <summary>
	''' Inserts obj as a new row. DATAHORA is set by the server with GETDATE() and is not copied
	''' back into obj, and TSTAMP is not written by this statement.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOProtocoloPrescricaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim sb As System.Text.StringBuilder
		Dim oEx As System.ApplicationException = Nothing

		If Opcoes Is Nothing Then
			Opcoes = BOOpcoes.InicializaMAT()
		End If
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabProtocoloPrescricaoRemocoesSingular"), eGenero.Masculino)
		' Read before IniciaTransacao. When it is True, this method neither commits nor rolls
		' back, leaving that to whoever holds the transaction.
		Dim bTExterna As Boolean = Opcoes.bTExterna

		Try
			Opcoes.IniciaTransacao()
			Using oCmd As New System.Data.SqlClient.SqlCommand
				sb = New System.Text.StringBuilder
				With oCmd
					sb.Append("INSERT INTO PROTOCOLOS_PRESCRICOES_REMOCOES( ")
					sb.Append("	COD_PROTOCOLO_PRESCRICAO ")
					sb.Append("	,DATAHORA ")
					sb.Append(") VALUES ( ")
					sb.Append("	@COD_PROTOCOLO_PRESCRICAO ")
					sb.Append("	,GETDATE() ")
					sb.Append(") ")
					' Value throws when _CodProtocoloPrescricao is Nothing; that exception is
					' caught below and wrapped by ExceptionInSalva.
					.Parameters.AddWithValue("@COD_PROTOCOLO_PRESCRICAO", obj._CodProtocoloPrescricao.Value)
				End With
				' An insert that affects no rows counts as a failure: a transaction of this method is
				' rolled back, and the error is raised after Finally releases the connection.
				If Opcoes.ExecutaNonQuery(oCmd, sb.ToString) = 0 Then
					oEx = Opcoes.ExceptionInExecuteNonQuery(New System.ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
					If Not bTExterna Then Opcoes.RollbackTransacao(True)
					' Exit Try disposes the command on its way out of the Using and skips the
					' commit below.
					Exit Try
				End If
			End Using
			If Not bTExterna Then
				Opcoes.CommitTransacao(True)
			End If
		Catch ex As Exception
			oEx = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmProtocoloPrescricaoRemocoesSingularColCOD_PROTOCOLO_PRESCRICAO")
			If Not bTExterna Then
				Opcoes.RollbackTransacao(True)
			End If
			' The error is thrown inside Catch, yet Finally still releases the connection before
			' it propagates. The check after End Try therefore only sees the zero-row case.
			Throw oEx
		Finally
			Opcoes.FinalizaConnection(True)
		End Try

		If oEx IsNot Nothing Then Throw oEx
	End Sub

	''' <summary>
	''' Deletes the row whose key matches obj._CodProtocoloPrescricao. The affected-row count is not
	''' checked, so a key with no row completes without error, and obj itself is left unchanged.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOProtocoloPrescricaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim sb As System.Text.StringBuilder
		Dim oEx As System.ApplicationException = Nothing

		If Opcoes Is Nothing Then
			Opcoes = BOOpcoes.InicializaMAT()
		End If
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabProtocoloPrescricaoRemocoesSingular"), eGenero.Masculino)
		Dim bTExterna As Boolean = Opcoes.bTExterna

		Try
			Opcoes.IniciaTransacao()
			Using oCmd As New System.Data.SqlClient.SqlCommand
				sb = New System.Text.StringBuilder
				sb.Append("DELETE FROM PROTOCOLOS_PRESCRICOES_REMOCOES ")
				sb.Append("WHERE	COD_PROTOCOLO_PRESCRICAO = @COD_PROTOCOLO_PRESCRICAO ")
				oCmd.Parameters.AddWithValue("@COD_PROTOCOLO_PRESCRICAO", obj._CodProtocoloPrescricao.Value)
				Opcoes.ExecutaNonQuery(oCmd, sb.ToString)
			End Using
			If Not bTExterna Then
				Opcoes.CommitTransacao(True)
			End If
		Catch ex As Exception
			' Unlike Salva, the wrapped error is only stored here and is thrown after Finally has
			' released the connection.
			oEx = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
			If Not bTExterna Then
				Opcoes.RollbackTransacao(True)
			End If
		Finally
			Opcoes.FinalizaConnection(True)
		End Try

		If oEx IsNot Nothing Then Throw oEx
	End Sub

	''' <summary>
	''' Deletes every row matching Filtro in one statement. The conditions are the same ones the
	''' queries use, so a given filter selects the same rows here as in CarregaArray.
	''' </summary>
	Public Shared Sub RemoveAll(ByVal Filtro As FiltroProtocoloPrescricaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim sb As System.Text.StringBuilder
		Dim oEx As System.ApplicationException = Nothing

		If Opcoes Is Nothing Then
			Opcoes = BOOpcoes.InicializaMAT()
		End If
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabProtocoloPrescricaoRemocoesSingular"), eGenero.Masculino)
		Dim bTExterna As Boolean = Opcoes.bTExterna

		Try
			Opcoes.IniciaTransacao()
			Using oCmd As New System.Data.SqlClient.SqlCommand
				sb = New System.Text.StringBuilder
				' Declares the alias P that the conditions from MontaFiltros refer to.
				sb.Append("DELETE P FROM PROTOCOLOS_PRESCRICOES_REMOCOES P ")
				Dim bWhere As Boolean = False
				MontaFiltros(Filtro, sb, oCmd, bWhere)
				Opcoes.ExecutaNonQuery(oCmd, sb.ToString)
			End Using
			If Not bTExterna Then
				Opcoes.CommitTransacao(True)
			End If
		Catch ex As Exception
			oEx = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
			If Not bTExterna Then
				Opcoes.RollbackTransacao(True)
			End If
		Finally
			Opcoes.FinalizaConnection(True)
		End Try

		If oEx IsNot Nothing Then Throw oEx
	End Sub

End Class
