' Data-access code for the JUSTIFICATIVAS_CHECAGENS_PRESCRICOES table (COD_JCP, NOME, TSTAMP,
' ATIVO). It loads rows into BOJustificativaChecagemPrescricao objects, list items or a DataTable,
' and saves or deletes them through SqlCommand objects run by a BOOpcoes instance. Every public
' method takes a default Opcoes from InicializaMAT when none is passed, calls
' InicializaConnection, builds its SQL in a StringBuilder, runs it and then calls
' FinalizaConnection; errors are turned into an ApplicationException by Opcoes. The read methods
' start from SqlSelect, add conditions through MontaFiltros, which reports through bWhere whether
' WHERE is already written, and map rows with CarregaDR. Salva and Remove work inside a
' transaction, which they commit or roll back themselves only when Opcoes.bTExterna is false.
Imports SyleNia
Imports TeldeRex
Imports System.Data.SqlClient
Public Class DBJustificativaChecagemPrescricao
	Friend BOJustificativaChecagemPrescricao As Object

	'Classe de DAO da tabela Justificativas_Checagens_Prescricoes

	Public Shared Function Carrega(ByRef obj As BOJustificativaChecagemPrescricao, CodJcp As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
		' Returns True and fills obj from the row whose COD_JCP equals CodJcp, or returns False
		' and leaves obj untouched. The converted exception is kept in ex instead of being thrown
		' in the Catch, so FinalizaConnection still runs before it reaches the caller.
		Dim ex As ApplicationException = Nothing
		Dim sSQL As System.Text.StringBuilder
		Dim oDR As SqlDataReader = Nothing
		Dim bRet As Boolean = False

		If Opcoes Is Nothing Then
			Opcoes = EVTADOR.BOOpcoes.InicializaMAT
		End If

		Opcoes.InicializaConnection(ML.Valor("TabJustificativasChecagensPrescricoesSingular"), eGenero.Feminino)

		Try
			sSQL = New System.Text.StringBuilder
			sSQL.Append(SqlSelect())

			' SqlSelect ends with the alias P and a trailing space, so the WHERE clause can be
			' appended directly.
			sSQL.Append("WHERE  COD_JCP = @COD_JCP ")

			Using oCmd As New SqlCommand
				oCmd.Parameters.AddWithValue("@COD_JCP", CodJcp)
				oDR = Opcoes.ExecutaDataReader(oCmd, sSQL.ToString)
				If (oDR.Read) Then
					bRet = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
			End Using
		Catch ex1 As Exception
			' Closes the reader if the failure happened after ExecutaDataReader had opened it.
			DBControl.FechaDataReader(oDR)
			ex = Opcoes.ExceptionInConsulta(ex1, eMetodoDaException.Consulta)
		End Try

		Opcoes.FinalizaConnection(False)

		If Not ex Is Nothing Then
			Throw ex
		End If

		Return bRet
	End Function

	''' <summary>
	''' Same flow as Carrega, but it matches NOME with =, not with the LIKE used by MontaFiltros. If
	''' several rows share the name, only the first one read is mapped.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOJustificativaChecagemPrescricao, Nome As String, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
		Dim ex As ApplicationException = Nothing
		Dim sSQL As System.Text.StringBuilder
		Dim oDR As SqlDataReader = Nothing
		Dim bRet As Boolean = False

		If Opcoes Is Nothing Then
			Opcoes = BOOpcoes.InicializaMAT
		End If

		Opcoes.InicializaConnection(ML.Valor("TabJustificativasChecagensPrescricoesSingular"), eGenero.Feminino)

		Try
			Using oCmd As New SqlClient.SqlCommand
				sSQL = New System.Text.StringBuilder
				sSQL.Append(SqlSelect())

				sSQL.Append("WHERE  NOME = @NOME ")

				oCmd.Parameters.AddWithValue("@NOME", Nome)
				oDR = Opcoes.ExecutaDataReader(oCmd, sSQL.ToString)

				If oDR.Read Then
					bRet = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
				' Cleared after closing, so a failure later in the Using block does not pass the
				' closed reader to FechaDataReader.
				oDR = Nothing
			End Using
		Catch ex1 As Exception
			DBControl.FechaDataReader(oDR)
			ex = Opcoes.ExceptionInConsulta(ex1, eMetodoDaException.Consulta)
		End Try

		Opcoes.FinalizaConnection(False)

		If Not ex Is Nothing Then
			Throw ex
		End If

		Return bRet
	End Function

	''' <summary>
	''' Fills oList with one ListItem per row, with NOME as text and COD_JCP as value, sorted by
	''' name. Codes found in oExceptionList are left out. Both lists are typed Object, so their
	''' Items members are resolved at run time.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroJustificativaChecagemPrescricao, oExceptionList As Object, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
		Dim ex As ApplicationException = Nothing
		Dim sSQL As System.Text.StringBuilder
		Dim oDR As SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		If Opcoes Is Nothing Then
			Opcoes = BOOpcoes.InicializaMAT()
		End If

		Opcoes.InicializaConnection(ML.Valor("TabJustificativasChecagensPrescricoesSingular"), eGenero.Feminino)

		Try
			Using oCmd As New SqlCommand
				sSQL = New System.Text.StringBuilder
				sSQL.Append("SELECT" & vbTab)
				' A MaxReg of 0 or less means no limit. MaxReg = 50 gives "SELECT<tab>TOP 50
				' COD_JCP, NOME".
				If MaxReg > 0 Then
					sSQL.AppendFormat("TOP {0} ", MaxReg.ToString())
				End If
				sSQL.Append("COD_JCP, NOME ")
				' The alias P is required because MontaFiltros writes its conditions as P.ATIVO,
				' P.COD_JCP and so on.
				sSQL.Append("FROM" & vbTab & "JUSTIFICATIVAS_CHECAGENS_PRESCRICOES AS P ")

				MontaFiltros(Filtro, sSQL, oCmd, bWhere)

				If (Not (oExceptionList Is Nothing)) AndAlso (oExceptionList.Items.Count > 0) Then
					' bWhere was set by MontaFiltros when it already wrote WHERE, so the exclusion
					' goes in with AND.
					If (Not bWhere) Then
						sSQL.Append(" WHERE ")
						bWhere = True
					Else
						sSQL.Append(" AND ")
					End If

					' The earlier check skips this block for an empty list, which would produce
					' the invalid "NOT IN ( )". Items with values 3 and 7 give "COD_JCP NOT IN (
					' @EXC0,@EXC1 )", with 3 and 7 bound as parameters.
					sSQL.Append(" COD_JCP NOT IN ( ")
					Dim oLI As ListItem
					Dim oTexto As System.Text.StringBuilder
					Dim nExc As Integer = 0
					oTexto = New System.Text.StringBuilder
					For Each oLI In oExceptionList.Items
						If (oTexto.Length > 0) Then
							oTexto.Append(",")
						End If
						oTexto.Append("@EXC" & nExc.ToString())
						oCmd.Parameters.AddWithValue("@EXC" & nExc.ToString(), oLI.Value)
						nExc += 1
					Next
					sSQL.Append(oTexto.ToString())
					sSQL.Append(" ) ")
				End If

				' Column 2 of this select list is NOME.
				sSQL.Append("ORDER BY 2 ")

				oDR = Opcoes.ExecutaDataReader(oCmd, sSQL.ToString)
				' The list is cleared only after the query has run, so a failed query leaves the
				' old items in place.
				oList.Items.Clear()
				While (oDR.Read)
					oList.Items.Add(New ListItem(oDR(1).ToString(), CType(oDR(0), String)))
				End While
				oDR.Close()
				oDR = Nothing
			End Using
		Catch ex1 As Exception
			DBControl.FechaDataReader(oDR)
			ex = Opcoes.ExceptionInConsulta(ex1, eMetodoDaException.Consulta)
		End Try

		Opcoes.FinalizaConnection(False)

		If Not ex Is Nothing Then
			Throw ex
		End If
	End Sub

	''' <summary>
	''' Returns every row that matches Filtro as a typed array, or an empty array when nothing
	''' matches.
	''' </summary>
	Public Shared Function CarregaArray(Filtro As FiltroJustificativaChecagemPrescricao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOJustificativaChecagemPrescricao()
		Dim ex As ApplicationException = Nothing
		Dim sSQL As System.Text.StringBuilder
		Dim oDR As SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		Dim Lista As New ArrayList
		If Opcoes Is Nothing Then
			Opcoes = EVTADOR.BOOpcoes.InicializaMAT
		End If

		Opcoes.InicializaConnection(ML.Valor("TabJustificativasChecagensPrescricoesSingular"), eGenero.Feminino)

		Try
			Using oCmd As New SqlCommand
				sSQL = New System.Text.StringBuilder
				sSQL.Append(SqlSelect())

				' CONFIGURACAO_DE_TOP (LIMITA O NUMERO DE REGISTROS DA QUERY):
				If MaxReg > 0 Then
					' The SqlSelect text holds "SELECT" only at its start, and no filter has been
					' appended yet. MaxReg = 10 therefore turns "SELECT<tab>COD_JCP" into "SELECT
					' TOP 10<tab>COD_JCP".
					sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				End If


				' FILTROS 
				MontaFiltros(Filtro, sSQL, oCmd, bWhere)

				oDR = Opcoes.ExecutaDataReader(oCmd, sSQL.ToString)
				While (oDR.Read)
					Dim o As New BOJustificativaChecagemPrescricao
					CarregaDR(oDR, o)
					Lista.Add(o)
				End While
				oDR.Close()
				oDR = Nothing
			End Using
		Catch ex1 As Exception
			DBControl.FechaDataReader(oDR)
			ex = Opcoes.ExceptionInConsulta(ex1, eMetodoDaException.Consulta)
		End Try

		Opcoes.FinalizaConnection(False)

		If Not ex Is Nothing Then
			Throw ex
		End If

		' ArrayList.ToArray with the element type builds a BOJustificativaChecagemPrescricao
		' array, so the CType cast succeeds.
		Return CType(Lista.ToArray(GetType(BOJustificativaChecagemPrescricao)), BOJustificativaChecagemPrescricao())
	End Function

	''' <summary>
	''' Runs the same filtered query as CarregaArray, but ExecutaDataAdapter returns it as a
	''' DataTable whose columns are those of SqlSelect. No reader exists here, so the Catch has
	''' nothing to close.
	''' </summary>
	Public Shared Function CarregaDT(Filtro As FiltroJustificativaChecagemPrescricao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As Data.DataTable
		Dim ex As ApplicationException = Nothing
		Dim sSQL As System.Text.StringBuilder
		Dim bWhere As Boolean = False

		Dim lista As New DataTable
		If Opcoes Is Nothing Then
			Opcoes = BOOpcoes.InicializaMAT()
		End If

		Opcoes.InicializaConnection(ML.Valor("TabJustificativasChecagensPrescricoesSingular"), eGenero.Feminino)

		Try
			Using oCmd As New SqlClient.SqlCommand
				sSQL = New System.Text.StringBuilder
				sSQL.Append(SqlSelect())

				' CONFIGURACAO_DE_TOP (LIMITA O NUMERO DE REGISTROS DA QUERY):
				If MaxReg > 0 Then
					sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				End If

				MontaFiltros(Filtro, sSQL, oCmd, bWhere)

				lista = Opcoes.ExecutaDataAdapter(oCmd, sSQL.ToString)
			End Using
		Catch ex1 As Exception
			ex = Opcoes.ExceptionInConsulta(ex1, eMetodoDaException.Consulta)
		End Try

		Opcoes.FinalizaConnection(False)

		If Not ex Is Nothing Then
			Throw ex
		End If

		Return lista
	End Function

	Protected Shared Sub MontaFiltros(Filtro As FiltroJustificativaChecagemPrescricao, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
		If Not Filtro Is Nothing Then
			If (Filtro.Ativo.HasValue) Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.ATIVO = @Ativo ")
				oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
			End If

			If (Filtro.CodJcp.HasValue) Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_JCP = @CodJcp ")
				oCmd.Parameters.AddWithValue("@CodJcp", Filtro.CodJcp.Value)
			End If

			If (Filtro.CodJcpI.HasValue) Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_JCP >= @CodJcpI ")
				oCmd.Parameters.AddWithValue("@CodJcpI", Filtro.CodJcpI.Value)
			End If

			If (Filtro.CodJcpF.HasValue) Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_JCP <= @CodJcpF ")
				oCmd.Parameters.AddWithValue("@CodJcpF", Filtro.CodJcpF.Value)
			End If

			' The text is bound unchanged. LIKE wildcards must already be in Filtro.Nome; without
			' them the condition works as an exact match.
			If (Not Filtro.Nome = String.Empty) Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.NOME LIKE @Nome ")
				oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
			End If

			If (Filtro.Timestamp.HasValue) Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' Unlike the other filters, this value is formatted into the SQL text, not bound
				' as a parameter. The integer cast matches the form SqlSelect returns, so only
				' rows with a larger stamp are kept.
				sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
			End If

		End If
	End Sub

	''' <summary>
	''' Shared column list for every typed read. TSTAMP is cast to INT so CarregaDR can read it as
	''' an Integer and Salva can compare it in the same form. The text has no WHERE clause.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sSQL As New System.Text.StringBuilder
		sSQL.Append("SELECT" & vbTab & "COD_JCP ")
		sSQL.Append(vbTab & ",NOME ")
		sSQL.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sSQL.Append(" ,ATIVO ")
		sSQL.Append("FROM" & vbTab & "JUSTIFICATIVAS_CHECAGENS_PRESCRICOES P ")
		Return sSQL.ToString()
	End Function

	''' <summary>
	''' Copies the current row into obj's fields, so the caller must already have called Read.
	''' DBNull becomes Nothing for the nullable fields and String.Empty for NOME. Salva writes an
	''' empty NOME back as NULL, so a NULL name survives a round trip.
	''' </summary>
	Protected Shared Sub CarregaDR(oDR As SqlDataReader, ByRef obj As BOJustificativaChecagemPrescricao)
		If Not oDR("COD_JCP") Is System.DBNull.Value Then
			obj._CodJcp = DirectCast(oDR("COD_JCP"), Integer?)
		Else
			obj._CodJcp = Nothing
		End If

		If Not oDR("NOME") Is System.DBNull.Value Then
			obj._Nome = CType(oDR("NOME"), String)
		Else
			obj._Nome = String.Empty
		End If

		If Not oDR("TSTAMP") Is System.DBNull.Value Then
			obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?)
		Else
			obj._Tstamp = Nothing
		End If

		If Not oDR("ATIVO") Is System.DBNull.Value Then
			obj._Ativo = DirectCast(oDR("ATIVO"), Boolean?)
		Else
			obj._Ativo = Nothing
		End If

	End Sub

	''' <summary>
	''' Inserts when _CodJcp is Nothing and updates otherwise. It then reads the new code and the
	''' stored TSTAMP back into obj, so the object matches the row.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOJustificativaChecagemPrescricao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim ex As ApplicationException = Nothing
		Dim sSQL As System.Text.StringBuilder
		Dim bInclusao As Boolean

		If Opcoes Is Nothing Then
			Opcoes = EVTADOR.BOOpcoes.InicializaMAT
		End If

		Opcoes.InicializaConnection(ML.Valor("TabJustificativasChecagensPrescricoesSingular"), eGenero.Feminino)
		' A True value means the caller owns the transaction, so this method neither commits nor
		' rolls back.
		Dim bTExterna As Boolean = Opcoes.bTExterna

		Try
			Opcoes.IniciaTransacao()

			Using oCmd As New SqlCommand
				sSQL = New System.Text.StringBuilder

				With oCmd
					If obj._CodJcp Is Nothing Then
						bInclusao = True
						sSQL.Append("INSERT INTO JUSTIFICATIVAS_CHECAGENS_PRESCRICOES( ")
						sSQL.Append(vbTab & "NOME ")
						sSQL.Append(vbTab & ",ATIVO ")
						sSQL.Append(") VALUES ( ")
						sSQL.Append(vbTab & "@NOME ")
						sSQL.Append(vbTab & ",@ATIVO ")
						sSQL.Append(") ")
					Else
						sSQL.Append("UPDATE JUSTIFICATIVAS_CHECAGENS_PRESCRICOES SET ")
						sSQL.Append(vbTab & "NOME = @NOME ")
						sSQL.Append(vbTab & ",ATIVO = @ATIVO ")
						sSQL.Append("WHERE" & vbTab & "COD_JCP = @COD_JCP ")
						.Parameters.AddWithValue("@COD_JCP", CInt(obj._CodJcp))
						' Optimistic concurrency: the stamp read as INT by SqlSelect is compared
						' with the row's stamp cast the same way, so a row changed since it was loaded matches nothing and
						' the update affects zero rows.
						sSQL.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If

					' An empty NOME and a Nothing ATIVO are stored as NULL, with explicit VarChar
					' and Bit types because DBNull gives AddWithValue no type.
					If Not obj._Nome = String.Empty Then
						.Parameters.AddWithValue("@NOME", obj._Nome)
					Else
						.Parameters.Add("@NOME", SqlDbType.VarChar)
						.Parameters("@NOME").Value = System.DBNull.Value
					End If
					If Not obj._Ativo Is Nothing Then
						.Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
					Else
						.Parameters.Add("@ATIVO", SqlDbType.Bit)
						.Parameters("@ATIVO").Value = System.DBNull.Value
					End If

					' For an update, zero affected rows means the code no longer exists or its
					' stamp has changed. Exit Try skips the read-back, Finally resets a failed
					' insert, and ex is thrown at the end.
					If Opcoes.ExecutaNonQuery(oCmd, sSQL.ToString) = 0 Then
						ex = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
						If Not bTExterna Then Opcoes.RollbackTransacao(True)
						Exit Try
					End If

				End With

				If bInclusao Then
					oCmd.Parameters.Clear()
					' Runs on the same oCmd, so it uses the connection and transaction that
					' ExecutaNonQuery left on the command.
					oCmd.CommandText = "SELECT @@IDENTITY"
					obj._CodJcp = CType(oCmd.ExecuteScalar(), Integer)
				End If
				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value.
				oCmd.Parameters.Clear()
				oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM JUSTIFICATIVAS_CHECAGENS_PRESCRICOES WHERE COD_JCP = @COD_JCP"
				oCmd.Parameters.AddWithValue("@COD_JCP", obj._CodJcp.Value)
				obj._Tstamp = CInt(oCmd.ExecuteScalar())
			End Using

			If (Not bTExterna) Then
				Opcoes.CommitTransacao(True)
			End If


		Catch ex1 As Exception
			' The Catch rethrows at once, and Finally still runs before the exception leaves the
			' method.
			ex = Opcoes.ExceptionInSalva(ex1, eMetodoDaException.Manutencao, "frmJustificativasChecagensPrescricoesColNome")
			If (Not bTExterna) Then
				Opcoes.RollbackTransacao(True)
			End If
			Throw ex
		Finally
			' After a failed insert, the code and stamp are cleared so obj still counts as new and
			' a retry inserts again. An update keeps its values.
			If bInclusao AndAlso ex IsNot Nothing Then obj._CodJcp = Nothing : obj._Tstamp = Nothing
			Opcoes.FinalizaConnection(True)
		End Try

		If Not ex Is Nothing Then
			Throw ex
		End If
	End Sub

	''' <summary>
	''' Records the removal through BOJustificativaChecagemPrescricaoRemocao using the same Opcoes,
	''' inside the same transaction, then deletes the row. A rollback undoes both steps. The
	''' affected row count is not checked.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOJustificativaChecagemPrescricao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim ex As ApplicationException = Nothing
		Dim sSQL As System.Text.StringBuilder

		If Opcoes Is Nothing Then
			Opcoes = BOOpcoes.InicializaMAT()
		End If

		Opcoes.InicializaConnection(ML.Valor("TabJustificativasChecagensPrescricoesSingular"), eGenero.Feminino)
		Dim bTExterna As Boolean = Opcoes.bTExterna

		Try
			Opcoes.IniciaTransacao()

			' ======= GUARDA REGISTRO DE REMOCOES =====
			Dim oRem As New BOJustificativaChecagemPrescricaoRemocao
			' obj must already carry _CodJcp, which it gets from a load or a successful Salva.
			oRem.CodJcp = CInt(obj._CodJcp)
			oRem.Salva(Opcoes)

			Using oCmd As New SqlCommand
				sSQL = New System.Text.StringBuilder

				sSQL.Append("DELETE FROM JUSTIFICATIVAS_CHECAGENS_PRESCRICOES ")
				sSQL.Append("WHERE" & vbTab & "COD_JCP = @COD_JCP ")
				oCmd.Parameters.AddWithValue("@COD_JCP", CInt(obj._CodJcp))
				Opcoes.ExecutaNonQuery(oCmd, sSQL.ToString)
			End Using

			If (Not bTExterna) Then
				Opcoes.CommitTransacao(True)
			End If
		Catch ex1 As Exception
			' Unlike Salva, the exception is held in ex and thrown only after Finally has called
			' FinalizaConnection.
			ex = Opcoes.ExceptionInExclusao(ex1, eMetodoDaException.Exclusao)
			If (Not bTExterna) Then
				Opcoes.RollbackTransacao(True)
			End If
		Finally
			Opcoes.FinalizaConnection(True)
		End Try

		If Not ex Is Nothing Then
			Throw ex
		End If
	End Sub


End Class
