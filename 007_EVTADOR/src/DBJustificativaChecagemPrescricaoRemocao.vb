Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex

''' <summary>
''' Data access for JUSTIFICATIVAS_CHECAGENS_PRESCRICOES_REMOCOES. Every method opens the
''' connection through Opcoes and closes it before returning or rethrowing.
''' </summary>
Public Class DBJustificativaChecagemPrescricaoRemocao

	Friend BOJustificativaChecagemPrescricaoRemocao As Object

#Region "Carrega"

	Public Shared Function Carrega(ByRef obj As BOJustificativaChecagemPrescricaoRemocao, _
								   ByVal CodJcp As Integer, _
								   Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean

		Dim ex As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim bRet As Boolean = False
		Dim sql As StringBuilder

		' Inicializa variaveis locais caso necessario
		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT

		' Inicializa conexao com o banco de dados
		Opcoes.InicializaConnection(ML.Valor("TabJustificativasChecagensPrescricoesRemocoesSingular"), eGenero.Feminino)

		Try

			' Monta SQL
			sql = New StringBuilder
			sql.Append(SqlSelect())
			sql.Append("WHERE  COD_JCP = @COD_JCP ")

			' Executa comando
			Using oCmd As New SqlCommand
				oCmd.Parameters.AddWithValue("@COD_JCP", CodJcp)

				dr = Opcoes.ExecutaDataReader(oCmd, sql.ToString())

				' Only the first row is read. A missing row leaves obj untouched and returns
				' False.
				If dr.Read() Then
					bRet = True
					CarregaDR(dr, obj)
				End If

				dr.Close()
			End Using

		Catch ex1 As Exception
			' Trata erro

			DBControl.FechaDataReader(dr)

			' Seta exception
			ex = Opcoes.ExceptionInConsulta(ex1, eMetodoDaException.Consulta)

		End Try

		' Finaliza a conexao com o banco de dados
		Opcoes.FinalizaConnection(False)

		' The error is thrown only after FinalizaConnection, so the connection is closed even
		' when the query fails.
		If ex IsNot Nothing Then Throw ex

		Return bRet

	End Function

	Public Shared Function CarregaArray(ByVal Filtro As FiltroJustificativaChecagemPrescricaoRemocao, _
														 Optional ByVal Opcoes As BOOpcoes = Nothing, _
														 Optional ByVal MaxReg As Integer = 0) As BOJustificativaChecagemPrescricaoRemocao()

		Dim ex As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim sql As StringBuilder
		Dim bWhere As Boolean = False
		Dim arList As New ArrayList

		' Inicializa variaveis locais caso necessario
		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()

		' Inicializa conexao com o banco de dados
		Opcoes.InicializaConnection(ML.Valor("TabJustificativasChecagensPrescricoesRemocoesSingular"), eGenero.Feminino)

		Try

			' Executa comando
			Dim obj As BOJustificativaChecagemPrescricaoRemocao
			Using oCmd As New SqlCommand

				' Monta SQL
				sql = New StringBuilder
				sql.Append(SqlSelect())
				' For example, MaxReg = 50 turns "SELECT COD_JCP" into "SELECT TOP 50
				' COD_JCP". This relies on SqlSelect containing the word SELECT exactly once.
				If MaxReg > 0 Then sql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString)) ' Refatorar chamadas com TOP

				' SqlSelect ends without a WHERE, so bWhere starts False and the first filter
				' adds the WHERE.
				MontaFiltros(Filtro, sql, oCmd, bWhere)

				dr = Opcoes.ExecutaDataReader(oCmd, sql.ToString())

				While dr.Read
					obj = New BOJustificativaChecagemPrescricaoRemocao
					CarregaDR(dr, obj)
					arList.Add(obj)
				End While

				dr.Close()
				dr = Nothing
			End Using

		Catch ex1 As Exception
			' Trata erro

			DBControl.FechaDataReader(dr)

			' Seta exception
			ex = Opcoes.ExceptionInConsulta(ex1, eMetodoDaException.Consulta)

		End Try

		' Finaliza a conexao com o banco de dados
		Opcoes.FinalizaConnection(False)

		If ex IsNot Nothing Then Throw ex

		' The typed overload returns an array of the business object. No rows gives an empty
		' array, not Nothing.
		Return arList.ToArray(GetType(BOJustificativaChecagemPrescricaoRemocao))

	End Function

	Public Shared Function CarregaDT(ByVal Filtro As FiltroJustificativaChecagemPrescricaoRemocao, _
												  Optional ByVal Opcoes As BOOpcoes = Nothing, _
												  Optional ByVal MaxReg As Integer = 0) As DataTable

		Dim ex As ApplicationException = Nothing
		Dim sql As StringBuilder
		Dim bWhere As Boolean = False
		Dim dt As New DataTable

		' Inicializa variaveis locais caso necessario
		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()

		' Inicializa conexao com o banco de dados
		Opcoes.InicializaConnection(ML.Valor("TabJustificativasChecagensPrescricoesRemocoesSingular"), eGenero.Feminino)

		Try

			' Executa comando
			Using oCmd As New SqlCommand

				' Monta SQL
				sql = New StringBuilder
				sql.Append(SqlSelect())
				If MaxReg > 0 Then sql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString)) ' Refatorar chamadas com TOP

				MontaFiltros(Filtro, sql, oCmd, bWhere)

				dt = Opcoes.ExecutaDataAdapter(oCmd, sql.ToString())

			End Using

		Catch ex1 As Exception
			' Trata erro

			' Seta exception
			ex = Opcoes.ExceptionInConsulta(ex1, eMetodoDaException.Consulta)

		End Try

		' Finaliza a conexao com o banco de dados
		Opcoes.FinalizaConnection(False)

		If ex IsNot Nothing Then Throw ex

		Return dt

	End Function

	Protected Overloads Shared Sub MontaFiltros(ByVal Filtro As FiltroJustificativaChecagemPrescricaoRemocao, _
															  ByRef sb As StringBuilder, _
															  ByRef oCmd As SqlCommand, _
															  ByRef bWhere As Boolean)

		If Filtro IsNot Nothing Then

			' Filtro por CodJcp
			If Filtro.CodJcp.HasValue Then
				If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
				' Each condition has its own parameter name, so several can sit on the same
				' command. The alias P must match the one used in SqlSelect and RemoveAll.
				sb.Append("	P.COD_JCP = @CodJcp ")
				oCmd.Parameters.AddWithValue("@CodJcp", Filtro.CodJcp.Value)
			End If

			' Filtro por CodJcpI
			If Filtro.CodJcpI.HasValue Then
				If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
				sb.Append("	P.COD_JCP >= @CodJcpI ")
				oCmd.Parameters.AddWithValue("@CodJcpI", Filtro.CodJcpI.Value)
			End If

			' Filtro por CodJcpF
			If Filtro.CodJcpF.HasValue Then
				If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
				sb.Append("	P.COD_JCP <= @CodJcpF ")
				oCmd.Parameters.AddWithValue("@CodJcpF", Filtro.CodJcpF.Value)
			End If

			' Filtro por Datahora
			If Filtro.Datahora.HasValue Then
				If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
				sb.Append("	P.DATAHORA = @Datahora ")
				oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
			End If

			' Filtro por DatahoraI
			If Filtro.DatahoraI.HasValue Then
				If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
				sb.Append("	P.DATAHORA >= @DatahoraI ")
				oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
			End If

			' Filtro por DatahoraF
			If Filtro.DatahoraF.HasValue Then
				If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
				sb.Append("	P.DATAHORA <= @DatahoraF ")
				oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
			End If

		End If

	End Sub

#End Region

#Region "CarregaDR"

	Protected Shared Function SqlSelect() As String
		Dim sql As New StringBuilder
		sql.Append("SELECT	COD_JCP ")
		sql.Append("	,DATAHORA ")
		' The column is cast to INT under the same alias, so CarregaDR can read it by the name
		' TSTAMP.
		sql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sql.Append("FROM	JUSTIFICATIVAS_CHECAGENS_PRESCRICOES_REMOCOES P ")
		Return sql.ToString
	End Function

	Protected Overloads Shared Sub CarregaDR(ByVal oDR As SqlDataReader, _
													 ByRef obj As BOJustificativaChecagemPrescricaoRemocao)

		' Database NULLs become Nothing in the object's fields, never DBNull.
		If oDR("COD_JCP") IsNot DBNull.Value Then obj._CodJcp = oDR("COD_JCP") Else obj._CodJcp = Nothing
		If oDR("DATAHORA") IsNot DBNull.Value Then obj._Datahora = oDR("DATAHORA") Else obj._Datahora = Nothing
		If oDR("TSTAMP") IsNot DBNull.Value Then obj._Tstamp = oDR("TSTAMP") Else obj._Tstamp = Nothing

	End Sub

#End Region

#Region "Manutencao"

	Public Shared Sub Salva(ByRef obj As BOJustificativaChecagemPrescricaoRemocao, _
									Optional ByVal Opcoes As BOOpcoes = Nothing)

		Dim ex As ApplicationException = Nothing
		Dim sql As StringBuilder

		' Inicializa variaveis locais caso necessario
		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT

		' Inicializa conexao com o banco de dados
		Opcoes.InicializaConnection(ML.Valor("TabJustificativasChecagensPrescricoesRemocoesSingular"), eGenero.Feminino)

		' Pega estado da transacao
		Dim bTExterna As Boolean = Opcoes.bTExterna

		Try

			' Inicializa transacao, caso nao esteja em uma
			Opcoes.IniciaTransacao()

			Using oCmd As New SqlCommand

				' Monta SQL
				sql = New StringBuilder
				sql.Append("INSERT INTO JUSTIFICATIVAS_CHECAGENS_PRESCRICOES_REMOCOES( ")
				sql.Append("	COD_JCP ")
				sql.Append("	,DATAHORA ")
				sql.Append(") VALUES ( ")
				sql.Append("	@COD_JCP ")
				' DATAHORA is stamped with the server clock, not with obj._Datahora. The
				' object is not updated, so reload it with Carrega to see the stored time.
				sql.Append("	,GETDATE() ")
				sql.Append(") ")

				' Popula parametros no BO
				oCmd.Parameters.AddWithValue("@COD_JCP", obj._CodJcp.Value)

				' Executa comando
				Dim iRet As Integer = Opcoes.ExecutaNonQuery(oCmd, sql.ToString)
				' An insert that affects no rows is treated as a failure. Exit Try skips the
				' commit, Finally still closes the connection, and the exception is thrown
				' afterwards.
				If iRet = 0 Then
					ex = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
					If Not bTExterna Then Opcoes.RollbackTransacao(True)
					Exit Try
				End If
			End Using

			' Commita transacao
			If Not bTExterna Then Opcoes.CommitTransacao(True)

		Catch ex1 As Exception
			' Trata erro

			' Seta exception
			ex = Opcoes.ExceptionInSalva(ex1, eMetodoDaException.Manutencao, "frmJustificativasChecagensPrescricoesRemocoesColCOD_JCP")

			' Rollback transacao
			If Not bTExterna Then Opcoes.RollbackTransacao(True)

			Throw ex

		Finally

			' Finaliza a conexao com o banco de dados
			Opcoes.FinalizaConnection(True)

		End Try

		If ex IsNot Nothing Then Throw ex

	End Sub

	Public Shared Sub Remove(ByRef obj As BOJustificativaChecagemPrescricaoRemocao, _
									 Optional ByVal Opcoes As BOOpcoes = Nothing)

		Dim ex As ApplicationException = Nothing
		Dim sql As StringBuilder

		' Inicializa variaveis locais caso necessario
		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()

		' Inicializa conexao com o banco de dados
		Opcoes.InicializaConnection(ML.Valor("TabJustificativasChecagensPrescricoesRemocoesSingular"), eGenero.Feminino)

		' Pega estado da transacao
		Dim bTExterna As Boolean = Opcoes.bTExterna

		Try

			' Inicializa transacao, caso nao esteja em uma
			Opcoes.IniciaTransacao()

			Using oCmd As New SqlCommand

				' Monta SQL
				sql = New StringBuilder
				sql.Append("DELETE FROM JUSTIFICATIVAS_CHECAGENS_PRESCRICOES_REMOCOES ")
				sql.Append("WHERE	COD_JCP = @COD_JCP ")

				' Popula parametros no BO
				oCmd.Parameters.AddWithValue("@COD_JCP", obj._CodJcp.Value)
				' The affected-row count is not checked, so deleting a COD_JCP that does not
				' exist completes without error.
				Opcoes.ExecutaNonQuery(oCmd, sql.ToString)

			End Using

			' Commita transacao
			If Not bTExterna Then Opcoes.CommitTransacao(True)

		Catch ex1 As Exception
			' Trata erro

			' Seta exception
			ex = Opcoes.ExceptionInExclusao(ex1, eMetodoDaException.Exclusao)

			' Rollback transacao
			If Not bTExterna Then Opcoes.RollbackTransacao(True)

		Finally

			' Finaliza a conexao com o banco de dados
			Opcoes.FinalizaConnection(True)

		End Try

		If ex IsNot Nothing Then Throw ex

	End Sub

	Public Shared Sub RemoveAll(ByVal Filtro As FiltroJustificativaChecagemPrescricaoRemocao, _
											Optional ByVal Opcoes As BOOpcoes = Nothing)

		Dim ex As ApplicationException = Nothing
		Dim sql As StringBuilder

		' Inicializa variaveis locais caso necessario
		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()

		' Inicializa conexao com o banco de dados
		Opcoes.InicializaConnection(ML.Valor("TabJustificativasChecagensPrescricoesRemocoesSingular"), eGenero.Feminino)

		' Pega estado da transacao
		Dim bTExterna As Boolean = Opcoes.bTExterna

		Try

			' Inicializa transacao, caso nao esteja em uma
			Opcoes.IniciaTransacao()

			Using oCmd As New SqlCommand

				' Monta SQL
				sql = New StringBuilder
				sql.Append("DELETE P FROM JUSTIFICATIVAS_CHECAGENS_PRESCRICOES_REMOCOES P ")
				' If Filtro is Nothing or has no values set, no WHERE is added and every row
				' in the table is deleted. The literal False is correct because the DELETE
				' text has no WHERE yet.
				MontaFiltros(Filtro, sql, oCmd, False)
				Opcoes.ExecutaNonQuery(oCmd, sql.ToString)

			End Using

			' Commita transacao
			If Not bTExterna Then Opcoes.CommitTransacao(True)

		Catch ex1 As Exception
			' Trata erro

			' Seta exception
			ex = Opcoes.ExceptionInExclusao(ex1, eMetodoDaException.Exclusao)

			' Rollback transacao
			If Not bTExterna Then Opcoes.RollbackTransacao(True)

		Finally

			' Finaliza a conexao com o banco de dados
			Opcoes.FinalizaConnection(True)

		End Try

		If ex IsNot Nothing Then Throw ex

	End Sub

#End Region

End Class
