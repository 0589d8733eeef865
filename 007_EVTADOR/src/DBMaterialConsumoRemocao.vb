' Reads, inserts and deletes rows of MATERIAIS_CONSUMO_REMOCOES, keyed by COD_MC, and maps them
' onto BOMaterialConsumoRemocao objects. Each public method gets a BOOpcoes (defaulting to
' BOOpcoes.InicializaMAT), opens its connection, and runs SQL built from SqlSelect, MontaFiltros
' or an INSERT/DELETE text. It then converts failures with an Opcoes.ExceptionIn... helper and
' calls FinalizaConnection before any exception leaves. Salva, Remove and RemoveAll begin a
' transaction and finish it themselves unless Opcoes.bTExterna shows that the caller owns it.
Imports System.Text

Imports SAPHPBO
Imports TeldeRex
Public Class DBMaterialConsumoRemocao
	Friend BOMaterialConsumoRemocao As Object

	''' <summary>
	''' Returns True and fills obj when a row with this COD_MC exists; otherwise it returns False
	''' and leaves obj unchanged.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOMaterialConsumoRemocao, ByVal CodMc As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
		Dim strSql As StringBuilder
		Dim Excecao As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bRet As Boolean = False

		' A supplied BOOpcoes is used unchanged; only a missing one is replaced with
		' BOOpcoes.InicializaMAT.
		If Not Opcoes Is Nothing Then
		Else
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(ML.Valor("TabMateriaisConsumoRemocoesSingular"), eGenero.Masculino)

		Try
			strSql = New StringBuilder
			strSql.Append(SqlSelect())
			strSql.Append("WHERE  COD_MC = @COD_MC ")
			Using oCmd As New SqlClient.SqlCommand
				oCmd.Parameters.AddWithValue("@COD_MC", CodMc)
				oDR = Opcoes.ExecutaDataReader(oCmd, strSql.ToString())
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
	''' Builds the filtered, optionally TOP-limited query and materializes each row into a new
	''' BOMaterialConsumoRemocao; no matches give an empty array.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialConsumoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOMaterialConsumoRemocao()
		Dim strSql As StringBuilder
		Dim Excecao As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim oAL As New ArrayList()
		If Not Opcoes Is Nothing Then
		Else
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(ML.Valor("TabMateriaisConsumoRemocoesSingular"), eGenero.Masculino)
		Try
			Dim oCmd As New SqlClient.SqlCommand
			Try
				Dim obj As BOMaterialConsumoRemocao
				strSql = New StringBuilder
				strSql.Append(SqlSelect())

				' Example: MaxReg = 10 produces "SELECT TOP 10 COD_MC ..."; the value 0 (the
				' default) or any negative number leaves the query unlimited.
				If MaxReg > 0 Then
					strSql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				End If
				MontaFiltros(Filtro, strSql, oCmd, bWhere)
				oDR = Opcoes.ExecutaDataReader(oCmd, strSql.ToString())
				Do While oDR.Read()
					' A fresh object is needed per row because CarregaDR writes into whatever
					' instance it receives.
					obj = New BOMaterialConsumoRemocao
					CarregaDR(oDR, obj)
					oAL.Add(obj)
				Loop
				oDR.Close()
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
		' Passing the element type makes ToArray return a typed array instead of Object().
		Return oAL.ToArray(GetType(BOMaterialConsumoRemocao))
	End Function
	''' <summary>
	''' Returns the same rows as CarregaArray, as a DataTable filled by Opcoes.ExecutaDataAdapter;
	''' there is no reader to close here, so the Catch block only converts the error.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialConsumoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
		Dim strSql As StringBuilder
		Dim Excecao As ApplicationException = Nothing
		Dim bWhere As Boolean = False
		Dim oDt As New DataTable
		If Not Opcoes Is Nothing Then
		Else
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(ML.Valor("TabMateriaisConsumoRemocoesSingular"), eGenero.Masculino)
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

	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroMaterialConsumoRemocao, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
		If Not Filtro Is Nothing Then

			If Filtro.CodMc.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_MC = @CodMc ")
				oCmd.Parameters.AddWithValue("@CodMc", Filtro.CodMc.Value)
			End If

			If Filtro.CodMcI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_MC >= @CodMcI ")
				oCmd.Parameters.AddWithValue("@CodMcI", Filtro.CodMcI.Value)
			End If

			If Filtro.CodMcF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_MC <= @CodMcF ")
				oCmd.Parameters.AddWithValue("@CodMcF", Filtro.CodMcF.Value)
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
	''' TSTAMP is cast to INT in SQL so that CarregaDR can unbox it as Integer?; the trailing space
	''' after P allows direct appending.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim strSql As New StringBuilder
		strSql.Append("SELECT	COD_MC ")
		strSql.Append("	,DATAHORA ")
		strSql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		strSql.Append("FROM	MATERIAIS_CONSUMO_REMOCOES P ")
		Return strSql.ToString()
	End Function

	''' <summary>
	''' Any column holding DBNull becomes Nothing in the matching nullable field; the reader must
	''' already have been advanced with Read.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOMaterialConsumoRemocao)
		If Not oDR("COD_MC") Is DBNull.Value Then
			obj._CodMc = DirectCast(oDR("COD_MC"), Integer?)
		Else
			obj._CodMc = Nothing
		End If
		If Not oDR("DATAHORA") Is DBNull.Value Then
			obj._Datahora = DirectCast(oDR("DATAHORA"), DateTime?)
		Else
			obj._Datahora = Nothing
		End If
		If Not oDR("TSTAMP") Is DBNull.Value Then
			obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?)
		Else
			obj._Tstamp = Nothing
		End If
	End Sub

	''' <summary>
	''' Inserts one row with obj._CodMc and a server-side GETDATE() timestamp; obj._Datahora and
	''' obj._Tstamp are not used. obj._CodMc must have a value.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOMaterialConsumoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim strSql As StringBuilder
		Dim Excecao As ApplicationException = Nothing
		If Not Opcoes Is Nothing Then
		Else
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(ML.Valor("TabMateriaisConsumoRemocoesSingular"), eGenero.Masculino)
		' When a transaction is already active on Opcoes, neither the commit below nor the
		' rollbacks are performed here.
		Dim bTransExterna As Boolean = Opcoes.bTExterna
		Try
			Opcoes.IniciaTransacao()
			Using oCmd As New SqlClient.SqlCommand
				strSql = New StringBuilder
				strSql.Append("INSERT INTO MATERIAIS_CONSUMO_REMOCOES( ")
				strSql.Append("	COD_MC ")
				strSql.Append("	,DATAHORA ")
				strSql.Append(") VALUES ( ")
				strSql.Append("	@COD_MC ")
				strSql.Append("	,GETDATE() ")
				strSql.Append(") ")

				oCmd.Parameters.AddWithValue("@COD_MC", obj._CodMc.Value)

				' A zero row count becomes an error: own transaction rolled back, commit skipped
				' through Exit Try, exception thrown after the connection is finalized.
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
			' The converted exception is thrown immediately, after the rollback of this method's
			' own transaction; the Finally block still calls FinalizaConnection before it
			' propagates.
			Excecao = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmMateriaisConsumoRemocoesColCOD_MATERIAL_CONSUMO")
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
	''' Deletes the row with obj._CodMc; the affected row count is ignored, so a missing row is not
	''' an error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOMaterialConsumoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim strSql As StringBuilder
		Dim Excecao As ApplicationException = Nothing
		If Not Opcoes Is Nothing Then
		Else
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(ML.Valor("TabMateriaisConsumoRemocoesSingular"), eGenero.Masculino)
		Dim bTransExterna As Boolean = Opcoes.bTExterna

		Try
			Opcoes.IniciaTransacao()
			Dim oCmd As New SqlClient.SqlCommand
			Try
				strSql = New StringBuilder
				strSql.Append("DELETE FROM MATERIAIS_CONSUMO_REMOCOES ")
				strSql.Append("WHERE	COD_MC = @COD_MC ")
				oCmd.Parameters.AddWithValue("@COD_MC", obj._CodMc.Value)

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
	''' Deletes all rows that match Filtro, with the same conditions used by CarregaArray. An empty
	''' or Nothing filter appends no WHERE and removes every row of the table.
	''' </summary>
	Public Shared Sub RemoveAll(ByVal Filtro As FiltroMaterialConsumoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim strSql As StringBuilder
		Dim Excecao As ApplicationException = Nothing
		If Not Opcoes Is Nothing Then
		Else
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(ML.Valor("TabMateriaisConsumoRemocoesSingular"), eGenero.Masculino)
		Dim bTransExterna As Boolean = Opcoes.bTExterna

		Try
			Opcoes.IniciaTransacao()
			Dim oCmd As New SqlClient.SqlCommand
			Try
				strSql = New StringBuilder
				strSql.Append("DELETE P FROM MATERIAIS_CONSUMO_REMOCOES P ")
				' False is passed by value into the ByRef flag, so the first condition starts the
				' WHERE clause.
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
