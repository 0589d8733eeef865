Imports TeldeRex

Public Class DBAmbulancia
	Friend BOAmbulancia As Object
#Region " Carrega "
	''' <summary>
	''' Carrega um objeto a partir do banco de dados.
	''' </summary>
	''' <param name="obj">Objeto que receberá os dados.</param>
	''' <param name="CodAmb">Indica o objeto a ser carregado.</param>
	''' <param name="Trans">Transação que deve ser utilizada para fazer o acesso ao banco de dados.</param>
	''' <returns>Se não existir ele retorna falso, se existir retorna true.</returns>
	Public Shared Function Carrega(ByRef obj As BOAmbulancia, ByVal CodAmb As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim oConnection As SqlClient.SqlConnection = Nothing
		Dim oSB As Text.StringBuilder
		Dim AppEx As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim ReturnValue As Boolean = False
		If Trans Is Nothing Then
			Try
				oConnection = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAMBULANCIASSingular")), ex)
			End Try
		Else
			oConnection = Trans.Connection
		End If
		Try
			oSB = New Text.StringBuilder
			oSB.Append(SqlSelect)
#If Not CONFIG = "CODEGEN" Then
			oSB.Append("WHERE  COD_AMB = @COD_AMB ")
#End If
			Using oCmd As New SqlClient.SqlCommand(oSB.ToString, oConnection)
				oCmd.Parameters.AddWithValue("@COD_AMB", CodAmb)
				If Trans IsNot Nothing Then
					oCmd.Transaction = Trans
				End If
				oDR = oCmd.ExecuteReader
				' Only the first row is read. When none is found obj is left untouched and False
				' is returned.
				If oDR.Read Then
					ReturnValue = True
					CarregaDR(oDR, obj)
				End If

				oDR.Close()
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			AppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabAMBULANCIASSingular")), ex)
		End Try
		' A connection taken from a caller's transaction is not released here.
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConnection)
		If AppEx IsNot Nothing Then Throw AppEx
		Return ReturnValue
	End Function
#End Region

#Region " Carrega Lista "
	''' <summary>
	''' Carrega uma lista de objetos a partir do banco de dados.
	''' </summary>
	''' <param name="oList">Lista que receberá os dados.</param>
	''' <param name="Filtro">Objeto contendo os filtros a serem aplicados na carga.</param>
	''' <param name="nMaxReg">Número máximo de registros a serem devolvidos.</param>
	''' <param name="Trans">Transação que deve ser utilizada para fazer o acesso ao banco de dados.</param>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroAmbulancia, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		Dim oConnection As SqlClient.SqlConnection = Nothing
		Dim oSB As Text.StringBuilder
		Dim AppEx As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		If Trans Is Nothing Then
			Try
				oConnection = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAMBULANCIASSingular")), ex)
			End Try
		Else
			oConnection = Trans.Connection
		End If
		Try
			If Filtro Is Nothing Then Filtro = New FiltroAmbulancia
			Using oCmd As New SqlClient.SqlCommand
				oSB = New Text.StringBuilder
				oSB.Append("SELECT	")

				If nMaxReg > 0 Then
					' Zero or a negative value means no row limit.
					oSB.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If

#If Not CONFIG = "CODEGEN" Then
				' The label in column 2 gets one level less for each narrower filter. A state
				' filter gives "City\Name", a country filter gives "State\City\Name", and no
				' filter gives "Country\State\City\Name". With a city filter it is just "Name".
				If Filtro.CodCidade.HasValue Then
					oSB.Append("COD_AMB, P.NOME ")
					oSB.Append("FROM	AMBULANCIAS AS P ")
					oSB.Append(" INNER JOIN CIDADES C ON P.COD_CIDADE = C.COD_CIDADE ")
					oSB.Append(" INNER JOIN ESTADOS E ON C.COD_ESTADO = E.COD_ESTADO ")

				ElseIf Filtro.CodEstado.HasValue Then
					oSB.Append("P.COD_AMB, C.NOME + '\' + P.NOME ")
					oSB.Append("FROM	AMBULANCIAS AS P ")
					oSB.Append(" INNER JOIN CIDADES C ON P.COD_CIDADE = C.COD_CIDADE ")
					oSB.Append(" INNER JOIN ESTADOS E ON C.COD_ESTADO = E.COD_ESTADO ")

				ElseIf Filtro.CodPais.HasValue Then
					oSB.Append("P.COD_AMB, E.NOME + '\' + C.NOME + '\' + P.NOME ")
					oSB.Append("FROM	AMBULANCIAS AS P ")
					oSB.Append(" INNER JOIN CIDADES C ON P.COD_CIDADE = C.COD_CIDADE ")
					oSB.Append(" INNER JOIN ESTADOS E ON C.COD_ESTADO = E.COD_ESTADO ")
					oSB.Append(" INNER JOIN PAISES PA ON E.COD_PAIS = PA.COD_PAIS ")

				Else
					oSB.Append("P.COD_AMB, PA.NOME + '\' + E.NOME + '\' + C.NOME + '\' + P.NOME ")
					oSB.Append("FROM	AMBULANCIAS AS P ")
					' Inner joins drop ambulances whose COD_CIDADE is NULL or has no matching city
					' or state.
					oSB.Append(" INNER JOIN CIDADES C ON P.COD_CIDADE = C.COD_CIDADE ")
					oSB.Append(" INNER JOIN ESTADOS E ON C.COD_ESTADO = E.COD_ESTADO ")
					oSB.Append(" INNER JOIN PAISES PA ON E.COD_PAIS = PA.COD_PAIS ")

				End If

				' MontaFiltros sets bWhere so the exclusion clause below knows whether to open
				' WHERE or continue with AND.
				MontaFiltros(Filtro, oSB, oCmd, bWhere)
#End If

				'lista de exceções para o combo - inicio
				If oExceptionList IsNot Nothing Then
					' An empty list adds no clause, since "NOT IN ( )" is not valid SQL.
					If oExceptionList.Items.Count > 0 Then
						If Not bWhere Then
							oSB.Append(" WHERE ")
							bWhere = True
						Else
							oSB.Append(" AND ")
						End If
						oSB.Append(" P.COD_AMB NOT IN ( ")
						Dim oExceptItens As Text.StringBuilder = New Text.StringBuilder()
						Dim nExcept As Int32 = 0
						For Each oItem As SyleNia.ListItem In oExceptionList.Items
							If oExceptItens.Length > 0 Then
								oExceptItens.Append(",")
							End If
							' One parameter per item. For three items the clause is "NOT IN (
							' @EXC0,@EXC1,@EXC2 )".
							oExceptItens.Append("@EXC" & nExcept.ToString)
							oCmd.Parameters.AddWithValue("@EXC" & nExcept.ToString, oItem.Value)
							nExcept += 1
						Next

						oSB.Append(oExceptItens.ToString)
						oSB.Append(" ) ")

					End If
				End If
				'lista de exceções para o combo - fim

				oSB.Append("ORDER BY 2 ")
				oCmd.CommandText = oSB.ToString
				oCmd.Connection = oConnection
				If Trans IsNot Nothing Then
					oCmd.Transaction = Trans
				End If
				oDR = oCmd.ExecuteReader
				' Cleared only after the reader opens, so a failure while building or running the
				' query keeps the previous items.
				oList.Items.Clear()
				Do While oDR.Read
					' Label (column 2) is passed first, code (column 1) second.
					oList.Items.Add(New SyleNia.ListItem(If(oDR.IsDBNull(1), String.Empty, CStr(oDR(1))), CStr(oDR(0))))
				Loop

				oDR.Close()
				oDR = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			AppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabAMBULANCIASSingular")), ex)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConnection)
		If AppEx IsNot Nothing Then Throw AppEx
	End Sub

	''' <summary>
	''' Adiciona ao comando SQL os diferentes filtros que devem ser utilizados.
	''' </summary>
	''' <param name="Filtro">Filtro a ser considerado para a carga.</param>
	''' <param name="sb">Stringbuilder que contem a string a qual deve ser adicionada a filtragem.</param>
	''' <param name="oCmd">Comando que receberá a adição de parâmetros.</param>
	''' <param name="bWhere">Booleano que indica se já foi iniciado o WHERE (para evitar repetição do comando)</param>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroAmbulancia, ByRef sb As System.Text.StringBuilder, ByRef oCmd As System.Data.SqlClient.SqlCommand, ByRef bWhere As Boolean)
		If Filtro IsNot Nothing Then
			If Filtro.Ativo.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.ATIVO = @Ativo ")
				oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
			End If
			If Filtro.CodAmb.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_AMB = @CodAmb ")
				oCmd.Parameters.AddWithValue("@CodAmb", Filtro.CodAmb.Value)
			End If
			If Filtro.CodAmbI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_AMB >= @CodAmbI ")
				oCmd.Parameters.AddWithValue("@CodAmbI", Filtro.CodAmbI.Value)
			End If
			If Filtro.CodAmbF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_AMB <= @CodAmbF ")
				oCmd.Parameters.AddWithValue("@CodAmbF", Filtro.CodAmbF.Value)
			End If
			If Filtro.CodCidade.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CIDADE = @CodCidade ")
				oCmd.Parameters.AddWithValue("@CodCidade", Filtro.CodCidade.Value)
			End If
			If Filtro.CodCidadeI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CIDADE >= @CodCidadeI ")
				oCmd.Parameters.AddWithValue("@CodCidadeI", Filtro.CodCidadeI.Value)
			End If
			If Filtro.CodCidadeF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CIDADE <= @CodCidadeF ")
				oCmd.Parameters.AddWithValue("@CodCidadeF", Filtro.CodCidadeF.Value)
			End If
			' Nothing also compares equal to String.Empty in VB, so both skip the filter.
			' Wildcards for LIKE must come from the caller.
			If Filtro.Nome <> String.Empty Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.NOME LIKE @Nome ")
				oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
			End If
			If Filtro.Telefone <> String.Empty Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.TELEFONE LIKE @Telefone ")
				oCmd.Parameters.AddWithValue("@Telefone", Filtro.Telefone)
			End If
			If Filtro.CodEstado.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' Refers to alias E, so the query must join ESTADOS as E. Every branch of
				' CarregaListaAK1Excecao does.
				sb.Append("	E.COD_ESTADO = @CodEstado ")
				oCmd.Parameters.AddWithValue("@CodEstado", Filtro.CodEstado.Value)
			End If
			If Filtro.CodPais.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' Detected by searching the SQL text, so the join must keep the exact spelling
				' "ESTADOS E" or "ESTADOS AS E". Otherwise the subquery through CIDADES and
				' ESTADOS is used.
				If sb.ToString.Contains("ESTADOS AS E") Or sb.ToString.Contains("ESTADOS E") Then
					sb.Append("	E.COD_PAIS = @CodPais ")
				Else
					sb.Append("	P.COD_CIDADE IN  (SELECT DISTINCT COD_CIDADE FROM CIDADES C1 WHERE C1.COD_ESTADO IN ( SELECT DISTINCT COD_ESTADO FROM ESTADOS E1 WHERE E1.COD_PAIS = @CodPais)) ")
				End If
				oCmd.Parameters.AddWithValue("@CodPais", Filtro.CodPais.Value)
			End If
		End If
	End Sub

	''' <summary>
	'''  Retorna o comando SQL de seleção.
	''' </summary>
	''' <returns>String contendo o comando SQL.</returns>
	Protected Shared Function SqlSelect() As String
		Dim oSB As System.Text.StringBuilder = New Text.StringBuilder
		oSB.Append("SELECT	ATIVO ")
		oSB.Append("	,COD_AMB ")
		oSB.Append("	,COD_CIDADE ")
		oSB.Append("	,NOME ")
		oSB.Append("	,TELEFONE ")
		' TSTAMP is read as INT so it unboxes into the Integer? field. Salva casts the row's
		' TSTAMP to INT for the comparison, so both casts must stay in step.
		oSB.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		oSB.Append("FROM	AMBULANCIAS ")
		Return oSB.ToString
	End Function

	''' <summary>
	''' Carrega um objeto a partir de um SqlDataReader Ativo.
	''' </summary>
	''' <param name="oDR">SQL Data Reader ativo, contendo os dados.</param>
	''' <param name="obj">Objeto a receber os dados.</param>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOAmbulancia)
		' DirectCast unboxes only the exact type, so ATIVO must be bit, COD_AMB and COD_CIDADE
		' int.
		If oDR.Item("ATIVO") IsNot DBNull.Value Then
			obj._Ativo = DirectCast(oDR.Item("ATIVO"), Boolean?)
		Else
			obj._Ativo = Nothing
		End If

		If oDR.Item("COD_AMB") IsNot DBNull.Value Then
			obj._CodAmb = DirectCast(oDR.Item("COD_AMB"), Integer?)
		Else
			obj._CodAmb = Nothing
		End If

		If oDR.Item("COD_CIDADE") IsNot DBNull.Value Then
			obj._CodCidade = DirectCast(oDR.Item("COD_CIDADE"), Integer?)
		Else
			obj._CodCidade = Nothing
		End If

		' NULL becomes String.Empty. ParametrosSqlCommand writes String.Empty back as NULL, so the
		' two round-trip the same.
		If oDR.Item("NOME") IsNot DBNull.Value Then
			obj._Nome = CStr(oDR.Item("NOME"))
		Else
			obj._Nome = String.Empty
		End If

		If oDR.Item("TELEFONE") IsNot DBNull.Value Then
			obj._Telefone = CStr(oDR.Item("TELEFONE"))
		Else
			obj._Telefone = String.Empty
		End If

		If oDR.Item("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = DirectCast(oDR.Item("TSTAMP"), Integer?)
		Else
			obj._Tstamp = Nothing
		End If

	End Sub

#End Region

#Region " Salva "
	''' <summary>
	''' Grava um objeto no banco de dados.
	''' </summary>
	''' <param name="obj">Objeto a ser gravado.</param>
	''' <param name="Trans">Transação que deve ser utilizada para fazer o acesso ao banco de dados.</param>
	Public Shared Sub Salva(ByRef obj As BOAmbulancia, Optional ByVal Trans As Object = Nothing)
		Dim bInsert As Boolean
		Dim oConnection As SqlClient.SqlConnection = Nothing
		Dim oSB As Text.StringBuilder
		Dim AppEx As ApplicationException = Nothing
		Dim bTransExterna As Boolean
		If Trans Is Nothing Then
			bTransExterna = False
			Try
				oConnection = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAMBULANCIASSingular")), ex)
			End Try
		Else
			' Caller owns the transaction: no begin, commit, rollback or release is done here.
			bTransExterna = True
			oConnection = Trans.Connection
		End If

		Try
			'Se não foi passada uma transação, iniciar uma.
			If bTransExterna = False Then Trans = oConnection.BeginTransaction

			Using oCmd As New SqlClient.SqlCommand
				oCmd.Connection = oConnection
				oCmd.Transaction = Trans
				If DBControl.UtilizarLinkServer Then
					' Statements against a linked server inside a transaction need XACT_ABORT ON
					' in SQL Server. It also makes any statement error abort the whole
					' transaction.
					oCmd.CommandText = "SET XACT_ABORT ON"
					oCmd.ExecuteNonQuery()
				End If
				oSB = New Text.StringBuilder
				If obj._CodAmb Is Nothing Then
#If Not CONFIG = "CODEGEN" Then
					bInsert = True
					oSB.Append("INSERT INTO AMBULANCIAS( ")
					oSB.Append("	ATIVO ")
					oSB.Append("	,COD_CIDADE ")
					oSB.Append("	,NOME ")
					oSB.Append("	,TELEFONE ")
					oSB.Append(") VALUES ( ")
					oSB.Append("	@ATIVO ")
					oSB.Append("	,@COD_CIDADE ")
					oSB.Append("	,@NOME ")
					oSB.Append("	,@TELEFONE ")
					oSB.Append(") ")
#End If
				Else
#If Not CONFIG = "CODEGEN" Then
					oSB.Append("UPDATE AMBULANCIAS SET ")
					oSB.Append("	ATIVO = @ATIVO ")
					oSB.Append("	,COD_CIDADE = @COD_CIDADE ")
					oSB.Append("	,NOME = @NOME ")
					oSB.Append("	,TELEFONE = @TELEFONE ")
					oSB.Append("WHERE	COD_AMB = @COD_AMB ")
					' Optimistic concurrency: the update matches only while TSTAMP still holds the
					' value read at load time. Zero rows affected means the record was changed or
					' deleted since then, and that is reported as WDadoAlteradoF.
					oSB.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
					oCmd.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
#End If
				End If
#If Not CONFIG = "CODEGEN" Then
				ParametrosSqlCommand(oCmd, obj)
				oCmd.CommandText = oSB.ToString
				' A transaction opened here is rolled back at once. A caller's transaction is left
				' for the caller to roll back. Exit Try skips the commit, and the final check
				' throws AppEx.
				If oCmd.ExecuteNonQuery = 0 Then
					AppEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabAMBULANCIASSingular")))
					If bTransExterna = False Then
						Trans.Rollback()
						Trans.Dispose()
						Trans = Nothing
					End If
					Exit Try
				End If
#End If

#If Not CONFIG = "CODEGEN" Then
				Dim sTableHistorico As String
				If DBControl.UtilizarLinkServer Then
					' With a linked server the history table gets a four-part name, otherwise a
					' three-part name in the database named by UserDW on the same server.
					sTableHistorico = String.Format("SAPH_Historico.{0}.dbo.AMBULANCIAS", DBControl.UserDW)
				Else
					sTableHistorico = String.Format("{0}.dbo.AMBULANCIAS", DBControl.UserDW)
				End If

				oSB = New Text.StringBuilder

				If bInsert Then
					'Para inserção, retorna-se o código de identificação do objeto (caso tenha sido 
					'agregado pelo Banco de Dados), e faz-se o Insert.
					oCmd.Parameters.Clear()
					' Runs on the same connection and transaction as the insert, so the new code
					' is read before anything else is committed. It must precede
					' ParametrosSqlCommand, which adds @COD_AMB only once _CodAmb is set.
					oCmd.CommandText = "SELECT @@IDENTITY"
					obj._CodAmb = CInt(oCmd.ExecuteScalar)

					oSB.Append(String.Format("INSERT INTO {0}(COD_AMB, ATIVO, TELEFONE, COD_CIDADE, NOME ", sTableHistorico))
					oSB.Append(") VALUES ( ")
					oSB.Append("	@COD_AMB ")
					oSB.Append("	,@ATIVO ")
					oSB.Append("	,@TELEFONE ")
					oSB.Append("	,@COD_CIDADE ")
					oSB.Append("	,@NOME ")
					oSB.Append(") ")
				Else
					'Para update, atualiza-se o registro correspondente no histórico.
					oCmd.Parameters.Clear()
					oSB.Append(String.Format("UPDATE {0} SET ", sTableHistorico))
					oSB.Append("	ATIVO = @ATIVO ")
					oSB.Append("	,COD_CIDADE = @COD_CIDADE ")
					oSB.Append("	,NOME = @NOME ")
					oSB.Append("	,TELEFONE = @TELEFONE ")
					oSB.Append("WHERE	COD_AMB = @COD_AMB ")
				End If
				ParametrosSqlCommand(oCmd, obj)
				oCmd.CommandText = oSB.ToString
				' The history row must exist and accept the write. If it does not, a transaction
				' opened here is rolled back, so the main table change is undone as well.
				If oCmd.ExecuteNonQuery = 0 Then
					AppEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabAMBULANCIASSingular")))
					If bTransExterna = False Then
						Trans.Rollback()
						Trans.Dispose()
						Trans = Nothing
					End If
					Exit Try
				End If
				' The stored TSTAMP is read back in its INT form, so the next update of this
				' object compares against the current value.
				oCmd.Parameters.Clear()
				oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM AMBULANCIAS WHERE COD_AMB = @COD_AMB"
				oCmd.Parameters.AddWithValue("@COD_AMB", obj._CodAmb.Value)
				obj._Tstamp = CInt(oCmd.ExecuteScalar())

#End If
			End Using


			'Se não foi passada uma transação, commitar a transação.
			If bTransExterna = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex2 As SqlClient.SqlException
			' 2601 and 2627 are SQL Server duplicate-key errors for a unique index or constraint.
			' They are shown as "already registered" instead of a generic save error.
			If ex2.Number = SQL_CHAVE_DUPLICADA Or ex2.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				AppEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabAMBULANCIASSingular"), String.Empty), ex2)
			Else
				AppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabAMBULANCIASSingular")), ex2)
			End If
			If bTransExterna = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw AppEx
		Catch ex As Exception
			AppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabAMBULANCIASSingular")), ex)
			If bTransExterna = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw AppEx
		Finally
			' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
			If bInsert AndAlso AppEx IsNot Nothing Then obj._CodAmb = Nothing : obj._Tstamp = Nothing
			' Only a connection obtained here is released. The catch blocks rethrow, so the check
			' after the Try is reached only through Exit Try.
			If bTransExterna = False Then DBControl.ReleaseDBConnection(oConnection)
		End Try
		If AppEx IsNot Nothing Then Throw AppEx
	End Sub

#End Region

#Region " Remove "
	''' <summary>
	''' Remove um objeto do banco de dados.
	''' </summary>
	''' <param name="obj">Objeto a ser removido.</param>
	Public Shared Sub Remove(ByRef obj As BOAmbulancia, Optional ByVal Trans As Object = Nothing)
		Dim oConnection As SqlClient.SqlConnection = Nothing
		Dim oSB As Text.StringBuilder
		Dim AppEx As ApplicationException = Nothing
		Dim bTransExterna As Boolean
		If Trans Is Nothing Then
			bTransExterna = False
			Try
				oConnection = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAMBULANCIASSingular")), ex)
			End Try
		Else
			bTransExterna = True
			oConnection = Trans.Connection
		End If
		Try
			'Se não for passada uma transação, é criada uma. 
			If bTransExterna = False Then Trans = oConnection.BeginTransaction
			Using oCmd As New SqlClient.SqlCommand
				oCmd.Connection = oConnection
				oCmd.Transaction = Trans
				With oCmd
#If Not CONFIG = "CODEGEN" Then
					If DBControl.UtilizarLinkServer Then
						oCmd.CommandText = "SET XACT_ABORT ON"
						oCmd.ExecuteNonQuery()
					End If

					oSB = New Text.StringBuilder
					oSB.Append("DELETE FROM AMBULANCIAS ")
					oSB.Append("WHERE	COD_AMB = @COD_AMB ")
					' _CodAmb must be set. Deleting zero rows is not treated as an error, unlike
					' in Salva. The main row is deleted before the history row, in the same
					' transaction.
					.Parameters.AddWithValue("@COD_AMB", obj._CodAmb.Value)
					.CommandText = oSB.ToString
					.ExecuteNonQuery()

					oSB = New Text.StringBuilder()

					Dim sDatabase = String.Empty
					If DBControl.UtilizarLinkServer Then
						sDatabase = String.Format("SAPH_Historico.{0}.dbo.AMBULANCIAS", DBControl.UserDW)
						oSB.Append(String.Format("DELETE FROM {1} WHERE COD_AMB = {0} ", obj._CodAmb.Value, sDatabase))
					Else
						sDatabase = String.Format("{0}.dbo.AMBULANCIAS", DBControl.UserDW)
						oSB.Append(String.Format("DELETE FROM {1} WHERE COD_AMB = {0} ", obj._CodAmb.Value, sDatabase))
					End If

					.CommandText = oSB.ToString
					.ExecuteNonQuery()
#End If
				End With
			End Using
			'Se não foi passada uma transação, comitar
			If bTransExterna = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex2 As SqlClient.SqlException
			' 547 is SQL Server's constraint-violation error, raised here when other rows still
			' reference this ambulance.
			If ex2.Number = SQL_POSSUI_DEPENDENCIAS Then
				AppEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabAMBULANCIASSingular")), ex2)
			Else
				AppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabAMBULANCIASSingular")), ex2)
			End If
			If bTransExterna = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			AppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabAMBULANCIASSingular")), ex)
			If bTransExterna = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try
		' Catch blocks do not rethrow, so the connection is released before the wrapped error is
		' thrown.
		If bTransExterna = False Then DBControl.ReleaseDBConnection(oConnection)
		If AppEx IsNot Nothing Then Throw AppEx
	End Sub

#End Region


	''' <summary>
	''' Coloca no comando SQL os parâmetros que o compõem.
	''' </summary>
	''' <param name="oCmd">Objeto Command do SQLClient que receberá os parâmetros.</param>
	''' <param name="obj">Objeto usado como fonte de informação para a adição dos parâmetros.</param>
	Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOAmbulancia)
		With oCmd
			' @COD_AMB is added only when the code is known. The insert does not use it, while the
			' history insert depends on it.
			If obj._CodAmb IsNot Nothing Then
				.Parameters.AddWithValue("@COD_AMB", obj._CodAmb.Value)
			End If
			If obj._Ativo IsNot Nothing Then
				.Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
			Else
				' A NULL parameter is given an explicit SqlDbType so its type is fixed instead of
				' inferred from DBNull.
				.Parameters.Add("@ATIVO", SqlDbType.Bit)
				.Parameters("@ATIVO").Value = DBNull.Value
			End If
			If obj._CodCidade IsNot Nothing Then
				.Parameters.AddWithValue("@COD_CIDADE", obj._CodCidade.Value)
			Else
				.Parameters.Add("@COD_CIDADE", SqlDbType.Int)
				.Parameters("@COD_CIDADE").Value = DBNull.Value
			End If
			' Empty or Nothing is stored as NULL, matching how CarregaDR reads NULL back.
			If obj._Nome <> String.Empty Then
				.Parameters.AddWithValue("@NOME", obj._Nome)
			Else
				.Parameters.Add("@NOME", SqlDbType.VarChar)
				.Parameters("@NOME").Value = DBNull.Value
			End If
			If obj._Telefone <> String.Empty Then
				.Parameters.AddWithValue("@TELEFONE", obj._Telefone)
			Else
				.Parameters.Add("@TELEFONE", SqlDbType.VarChar)
				.Parameters("@TELEFONE").Value = DBNull.Value
			End If
		End With
	End Sub

End Class
