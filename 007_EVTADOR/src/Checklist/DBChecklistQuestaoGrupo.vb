Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports SyleNia
Imports SAPHPBO
Imports TeldeRex

Namespace Checklist
Public Class DBChecklistQuestaoGrupo

#Region "Carrega"

	''' --------------------------------------------------------------------------------
	''' <summary>
	''' Carrega Objeto ChecklistQuestaoGrupo com CodChecklistQuestaoGrupo informado
	''' </summary>
	''' <param name="obj">Objeto que será carregado</param>
	''' <param name="CodChecklistQuestaoGrupo">Chave de procura: CodChecklistQuestaoGrupo</param>
	''' <param name="Trans">Transação (opcional)</param>
	''' <returns>Boolean: False = Registro não encontrado, True = Registro carregado</returns>
	''' --------------------------------------------------------------------------------
	Public Shared Function Carrega(ByRef obj As BOChecklistQuestaoGrupo, _
								   ByVal CodChecklistQuestaoGrupo As Integer, _
								   Optional ByVal Trans As Object = Nothing) As Boolean

		' Conexao
		Dim cn As SqlConnection = Nothing
		' SQL
		Dim sql As StringBuilder
		' Excessao
		Dim ExcRet As ApplicationException = Nothing
		' DataReader
		Dim dr As SqlDataReader = Nothing
		' Flag de retorno
		Dim Ret As Boolean = False

		' Usa conexao da transacao, se houver
		If Trans Is Nothing Then
			' Conexao
			Try
				' If no connection can be opened the error is thrown at once, since there is
				' nothing to release yet.
				cn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")), ex)
			End Try
		Else
			' Trans is late-bound and must be a SqlTransaction with an open connection. That
			' connection is left open for the caller.
			cn = Trans.Connection
		End If

		' Rotina de carga de ChecklistQuestaoGrupo
		Try
			' SQL
			sql = New StringBuilder
			sql.Append(SqlSelect())
			sql.Append("WHERE  COD_CHECKLIST_QUESTAO_GRUPO = @COD_CHECKLIST_QUESTAO_GRUPO ")
			' Carregando...
			Using cmd As New SqlCommand(sql.ToString(), cn)
				' Parametros
				cmd.Parameters.AddWithValue("@COD_CHECKLIST_QUESTAO_GRUPO", CodChecklistQuestaoGrupo)
				' Transacao?
				If Not Trans Is Nothing Then
					cmd.Transaction = Trans
				End If
				' Executa
				dr = cmd.ExecuteReader()
				' Carrega o resultado
				If dr.Read() Then
					' Only the first row is read. When none matches, obj keeps its values and
					' False is returned. obj must not be Nothing.
					Ret = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
			End Using

		Catch ex As Exception
			' Fecha DataReader
			DBControl.FechaDataReader(dr)
			' Gera excessao
			ExcRet = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")), ex)
		End Try

		' Libera conexao
		If Trans Is Nothing Then
			' Only a connection opened here is released. Errors wait in ExcRet until after this
			' point, so a failed query still releases the connection.
			DBControl.ReleaseDBConnection(cn)
		End If

		' Gera excessao, se tiver
		If Not ExcRet Is Nothing Then
			Throw ExcRet
		End If

		' Retorna
		Return Ret

	End Function

	Public Shared Function CarregaAK1(ByRef obj As BOChecklistQuestaoGrupo, _
									  ByVal CodChecklistGrupo As Integer, _
									  ByVal CodChecklistQuestao As Integer, _
									  Optional ByVal Trans As Object = Nothing) As Object

		' Conexao
		Dim cn As SqlConnection = Nothing
		' SQL
		Dim sql As StringBuilder
		' Excessao
		Dim ExcRet As ApplicationException = Nothing
		' DataReader
		Dim dr As SqlDataReader = Nothing
		' Flag de retorno
		Dim Ret As Boolean = False

		' Usa conexao da transacao, se houver
		If Trans Is Nothing Then
			' Conexao
			Try
				cn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")), ex)
			End Try
		Else
			cn = Trans.Connection
		End If

		' Rotina de carga de ChecklistQuestaoGrupo
		Try
			Using cmd As New SqlCommand()
				' SQL
				sql = New StringBuilder
				sql.Append(SqlSelect())
				sql.Append("WHERE  COD_CHECKLIST_GRUPO = @CodChecklistGrupo ")
				cmd.Parameters.AddWithValue("@CodChecklistGrupo", CodChecklistGrupo)
				sql.Append("AND  COD_CHECKLIST_QUESTAO = @CodChecklistQuestao ")
				cmd.Parameters.AddWithValue("@CodChecklistQuestao", CodChecklistQuestao)
				cmd.CommandText = sql.ToString()
				cmd.Connection = cn
				' Transacao?
				If Not Trans Is Nothing Then
					cmd.Transaction = Trans
				End If
				' Executa
				dr = cmd.ExecuteReader()
				' Carrega o resultado
				If dr.Read() Then
					' Returns True or False as Object, loading the first row for the group and
					' question pair.
					Ret = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
				dr = Nothing
			End Using

		Catch ex As Exception
			' Fecha DataReader
			DBControl.FechaDataReader(dr)
			' Gera excessao
			ExcRet = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")), ex)
		End Try


		' Libera conexao
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If

		' Gera excessao, se tiver
		If Not ExcRet Is Nothing Then
			Throw ExcRet
		End If

		Return Ret

	End Function

	Public Shared Function CarregaAK2(ByRef obj As BOChecklistQuestaoGrupo, _
									  ByVal CodChecklistGrupo As Integer, _
									  ByVal Ordem As Integer, _
									  Optional ByVal Trans As Object = Nothing) As Object

		' Conexao
		Dim cn As SqlConnection = Nothing
		' SQL
		Dim sql As StringBuilder
		' Excessao
		Dim ExcRet As ApplicationException = Nothing
		' DataReader
		Dim dr As SqlDataReader = Nothing
		' Flag de retorno
		Dim Ret As Boolean = False

		' Usa conexao da transacao, se houver
		If Trans Is Nothing Then
			' Conexao
			Try
				cn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")), ex)
			End Try
		Else
			cn = Trans.Connection
		End If

		' Rotina de carga de ChecklistQuestaoGrupo
		Try
			Using cmd As New SqlCommand()
				' SQL
				sql = New StringBuilder
				sql.Append(SqlSelect())
				sql.Append("WHERE  ORDEM = @Ordem ")
				cmd.Parameters.AddWithValue("@Ordem", Ordem)
				sql.Append("AND  COD_CHECKLIST_GRUPO = @CodChecklistGrupo ")
				cmd.Parameters.AddWithValue("@CodChecklistGrupo", CodChecklistGrupo)
				cmd.CommandText = sql.ToString()
				cmd.Connection = cn
				' Transacao?
				If Not Trans Is Nothing Then
					cmd.Transaction = Trans
				End If
				' Executa
				dr = cmd.ExecuteReader()
				' Carrega o resultado
				If dr.Read() Then
					' Returns True or False as Object, loading the first row for the group and
					' order pair.
					Ret = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
				dr = Nothing
			End Using

		Catch ex As Exception
			' Fecha DataReader
			DBControl.FechaDataReader(dr)
			' Gera excessao
			ExcRet = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")), ex)
		End Try

		' Libera conexao
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If

		' Gera excessao, se tiver
		If Not ExcRet Is Nothing Then
			Throw ExcRet
		End If

		Return Ret

	End Function

	''' --------------------------------------------------------------------------------
	''' <summary>
	''' Cria uma lista de ChecklistQuestaoGrupoes com valores mínimos de preenchimento
	''' </summary>
	''' <param name="oList">Lista que sera retornada</param>
	''' <param name="oExceptionList">Lista com CODs de ChecklistQuestaoGrupoes que NÃO serão carregados (opcional)</param>
	''' <param name="Trans">Transação (opcional)</param>
	''' <remarks>
	''' Retorna registros com campos
	'''		Text = COD_CHECKLIST_GRUPO - COD_CHECKLIST_QUESTAO, 
	'''		Value = codChecklistQuestaoGrupo
	''' </remarks>
	''' --------------------------------------------------------------------------------
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
											 ByVal Filtro As FiltroChecklistQuestaoGrupo, _
											 ByVal oExceptionList As Object, _
											 Optional ByVal nMaxReg As Integer = 0, _
											 Optional ByVal Trans As Object = Nothing)
		' Conexao
		Dim cn As SqlConnection = Nothing
		' SQL
		Dim sql As StringBuilder
		' Excessão
		Dim ExcRet As ApplicationException = Nothing
		' DataReader
		Dim dr As SqlDataReader = Nothing
		' Flag de controle
		Dim bWhere As Boolean = False
		' Usa conexão da transação, se houver
		If Trans Is Nothing Then
			' Conexao
			Try
				cn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")), ex)
			End Try
		Else
			cn = Trans.Connection
		End If

		' Carrega a lista
		Try
			Using cmd As New SqlCommand()
				' SQL
				sql = New StringBuilder
				sql.Append("SELECT	")
				If nMaxReg > 0 Then
					' nMaxReg is an Integer, so only digits reach the SQL text. 0 or a negative
					' value means no limit.
					sql.AppendFormat("TOP {0} ", nMaxReg.ToString())
				End If
				sql.Append("COD_CHECKLIST_QUESTAO_GRUPO, CAST(COD_CHECKLIST_GRUPO AS VARCHAR(11)) + ' - ' + CAST(COD_CHECKLIST_QUESTAO AS VARCHAR(11)) ")
				sql.Append("FROM	CHECKLIST_QUESTOES_GRUPOS AS P ")
				MontaFiltros(Filtro, sql, cmd, bWhere)

				' bWhere carries over from MontaFiltros, so this clause starts with WHERE only
				' when no filter was added.
				If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If Not bWhere Then
						sql.Append(" WHERE ")
						bWhere = True
					Else
						sql.Append(" AND ")
					End If
					sql.Append(" COD_CHECKLIST_QUESTAO_GRUPO NOT IN ( ")
					' One parameter per excluded item, named by position. Three items give "NOT IN
					' ( @Exc0,@Exc1,@Exc2 )". SQL Server allows at most 2100 parameters per
					' command, counting those from MontaFiltros. A Nothing or empty list adds no
					' clause.
					Dim Ids As New StringBuilder
					Dim nExc As Integer = 0
					For Each Item As ListItem In oExceptionList.Items
						If Ids.Length > 0 Then
							Ids.Append(",")
						End If
						Ids.Append("@Exc" & nExc.ToString())
						cmd.Parameters.AddWithValue("@Exc" & nExc.ToString(), Item.Value)
						nExc += 1
					Next
					sql.Append(Ids.ToString())
					sql.Append(" ) ")
				End If

				sql.Append("ORDER BY COD_CHECKLIST_GRUPO, COD_CHECKLIST_QUESTAO ")

				cmd.CommandText = sql.ToString()
				cmd.Connection = cn
				' Transacao?
				If Not Trans Is Nothing Then
					cmd.Transaction = Trans
				End If
				' Executa
				dr = cmd.ExecuteReader()
				' Limpa
				oList.Items.Clear()
				' Carrega o resultado
				While dr.Read()
					' oList was cleared only after ExecuteReader succeeded, so a query that fails
					' to run leaves its earlier items in place. Column 1 becomes the item text and
					' column 0 the value.
					oList.Items.Add(New ListItem(CType(dr(1), String), CType(dr(0), String)))
				End While
				dr.Close()
				dr = Nothing
			End Using

		Catch ex As Exception
			' Fecha DataReader
			DBControl.FechaDataReader(dr)
			' Gera excessao
			ExcRet = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")), ex)
		End Try

		' Libera conexao
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If

		' Gera excessao, se tiver
		If Not ExcRet Is Nothing Then
			Throw ExcRet
		End If
	End Sub

	''' --------------------------------------------------------------------------------
	''' <summary>
	''' Cria uma lista de ChecklistQuestaoGrupoes com valores mínimos de preenchimento
	''' </summary>
	''' <param name="oList">Lista que sera retornada</param>
	''' <param name="oExceptionList">Lista com CODs de ChecklistQuestaoGrupoes que NÃO serão carregados (opcional)</param>
	''' <param name="Trans">Transação (opcional)</param>
	''' <remarks>
	''' Retorna registros com campos
	'''		Text = COD_CHECKLIST_GRUPO, 
	'''		Value = codChecklistQuestaoGrupo
	''' </remarks>
	''' --------------------------------------------------------------------------------
	Public Shared Sub CarregaListaAK2Excecao(ByVal oList As Object, _
											 ByVal Filtro As FiltroChecklistQuestaoGrupo, _
											 ByVal oExceptionList As Object, _
											 Optional ByVal nMaxReg As Integer = 0, _
											 Optional ByVal Trans As Object = Nothing)
		' Conexao
		Dim cn As SqlConnection = Nothing
		' SQL
		Dim sql As StringBuilder
		' Excessão
		Dim ExcRet As ApplicationException = Nothing
		' DataReader
		Dim dr As SqlDataReader = Nothing
		' Flag de controle
		Dim bWhere As Boolean = False
		' Usa conexão da transação, se houver
		If Trans Is Nothing Then
			' Conexao
			Try
				cn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")), ex)
			End Try
		Else
			cn = Trans.Connection
		End If

		' Carrega a lista
		Try
			Using cmd As New SqlCommand()
				' SQL
				sql = New StringBuilder
				sql.Append("SELECT	")
				If nMaxReg > 0 Then
					sql.AppendFormat("TOP {0} ", nMaxReg.ToString())
				End If
				sql.Append("COD_CHECKLIST_QUESTAO_GRUPO, COD_CHECKLIST_GRUPO,   ORDEM ")
				sql.Append("FROM	CHECKLIST_QUESTOES_GRUPOS AS P ")
				MontaFiltros(Filtro, sql, cmd, bWhere)

				If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If Not bWhere Then
						sql.Append(" WHERE ")
						bWhere = True
					Else
						sql.Append(" AND ")
					End If
					sql.Append(" COD_CHECKLIST_QUESTAO_GRUPO NOT IN ( ")
					Dim Ids As New StringBuilder
					Dim nExc As Integer = 0
					For Each Item As ListItem In oExceptionList.Items
						If Ids.Length > 0 Then
							Ids.Append(",")
						End If
						Ids.Append("@Exc" & nExc.ToString())
						cmd.Parameters.AddWithValue("@Exc" & nExc.ToString(), Item.Value)
						nExc += 1
					Next
					sql.Append(Ids.ToString())
					sql.Append(" ) ")
				End If

				sql.Append("ORDER BY COD_CHECKLIST_GRUPO, ORDEM ")
				cmd.CommandText = sql.ToString()
				cmd.Connection = cn
				' Transacao?
				If Not Trans Is Nothing Then
					cmd.Transaction = Trans
				End If
				' Executa
				dr = cmd.ExecuteReader()
				' Limpa
				oList.Items.Clear()
				' Carrega o resultado
				While dr.Read()
					oList.Items.Add(New ListItem(CType(dr(1), String), CType(dr(0), String)))
				End While
				dr.Close()
				dr = Nothing
			End Using

		Catch ex As Exception
			' Fecha DataReader
			DBControl.FechaDataReader(dr)
			' Gera excessao
			ExcRet = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")), ex)
		End Try

		' Libera conexao
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If

		' Gera excessao, se tiver
		If Not ExcRet Is Nothing Then
			Throw ExcRet
		End If
	End Sub

	''' --------------------------------------------------------------------------------
	''' <summary>
	''' Carrega um Array de ChecklistQuestaoGrupo
	''' </summary>
	''' <param name="Filtro">Filtro</param>
	''' <param name="Trans">Transação (opcional)</param>
	''' <returns>Array de BOs ChecklistQuestaoGrupo</returns>
	''' --------------------------------------------------------------------------------
	Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistQuestaoGrupo, _
										Optional ByVal nMaxReg As Integer = 0, _
										Optional ByVal Trans As Object = Nothing) As BOChecklistQuestaoGrupo()

		' Conexao
		Dim cn As SqlConnection = Nothing
		' SQL
		Dim sql As StringBuilder
		' Excessao
		Dim ExcRet As ApplicationException = Nothing
		' DataReader
		Dim dr As SqlDataReader = Nothing
		' Flag Where
		Dim bWhere As Boolean = False
		' Arraylist que conterá todos os BOs carregados
		Dim ArrRet As New ArrayList
		' BO
		Dim boT As BOChecklistQuestaoGrupo

		' Usa conexao da transacao, se houver
		If Trans Is Nothing Then
			' Conexao
			Try
				cn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")), ex)
			End Try
		Else
			cn = Trans.Connection()
		End If

		' Carrega objeto
		Try
			' SQL
			Using cmd As New SqlCommand()
				sql = New StringBuilder
				sql.Append(SqlSelect())

				' Filtros
				If nMaxReg > 0 Then
					sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
				End If
				MontaFiltros(Filtro, sql, cmd, bWhere)

				' Executa
				cmd.CommandText = sql.ToString()
				cmd.Connection = cn
				' Transacao?
				If Not Trans Is Nothing Then
					cmd.Transaction = Trans
				End If
				dr = cmd.ExecuteReader()
				' Carrega o objeto
				While dr.Read()
					boT = New BOChecklistQuestaoGrupo
					CarregaDR(dr, boT)
					ArrRet.Add(boT)
				End While
				dr.Close()
				dr = Nothing

			End Using

		Catch ex As Exception
			' Fecha DataReader
			DBControl.FechaDataReader(dr)
			' Gera excessao
			ExcRet = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")), ex)
		End Try

		' Libera conexao
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If

		If Not ExcRet Is Nothing Then
			Throw ExcRet
		End If

		' No rows give an empty array, never Nothing.
		Return CType(ArrRet.ToArray(GetType(BOChecklistQuestaoGrupo)), BOChecklistQuestaoGrupo())

	End Function

	''' --------------------------------------------------------------------------------
	''' <summary>
	''' Monta INNER/LEFT JOIN e WHERE de SQLs de Carrega() 
	''' </summary>
	''' <param name="Filtro">Filtro com dados para ser usado para montagem de WHERE</param>
	''' <param name="sb">StringBuilder que sofrerá as adições do SQL</param>
	''' <param name="oCmd">Parâmetros SQL</param>
	''' <param name="bWhere">Controla se o próximo filtro deve usar "WHERE" ou "AND"</param>
	''' --------------------------------------------------------------------------------
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChecklistQuestaoGrupo, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
		' Verifica se tem filtro
		If Not Filtro Is Nothing Then
			' CodChecklistGrupo
			If Filtro.CodChecklistGrupo.HasValue Then
				' Every condition is joined with AND. A filter is used only when it has a value,
				' so a Filtro with no values, or Nothing, adds nothing.
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' The "P." prefix requires every caller to alias CHECKLIST_QUESTOES_GRUPOS as P,
				' as SqlSelect and the list queries do.
				sb.Append("	P.COD_CHECKLIST_GRUPO = @CodChecklistGrupo ")
				' Parameter names are fixed, so the command must not already hold
				' @CodChecklistGrupo, @CodChecklistQuestaoGrupo, @CodChecklistQuestao or @Ordem.
				oCmd.Parameters.AddWithValue("@CodChecklistGrupo", Filtro.CodChecklistGrupo.Value)
			End If
			' CodChecklistQuestaoGrupo
			If Filtro.CodChecklistQuestaoGrupo.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHECKLIST_QUESTAO_GRUPO = @CodChecklistQuestaoGrupo ")
				oCmd.Parameters.AddWithValue("@CodChecklistQuestaoGrupo", Filtro.CodChecklistQuestaoGrupo.Value)
			End If
			' CodChecklistQuestao
			If Filtro.CodChecklistQuestao.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHECKLIST_QUESTAO = @CodChecklistQuestao ")
				oCmd.Parameters.AddWithValue("@CodChecklistQuestao", Filtro.CodChecklistQuestao.Value)
			End If
			' Ordem
			If Filtro.Ordem.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.ORDEM = @Ordem ")
				oCmd.Parameters.AddWithValue("@Ordem", Filtro.Ordem.Value)
			End If

			' OrdemI
			If Filtro.OrdemI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' OrdemI is inclusive and OrdemF exclusive: OrdemI = 1 and OrdemF = 4 select ORDEM
				' 1, 2 and 3.
				sb.Append("	P.ORDEM >= @OrdemI ")
				oCmd.Parameters.AddWithValue("@OrdemI", Filtro.OrdemI.Value)
			End If

			' OrdemF
			If Filtro.OrdemF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.ORDEM < @OrdemF ")
				oCmd.Parameters.AddWithValue("@OrdemF", Filtro.OrdemF.Value)
			End If
			' Timestamp
			If Filtro.Timestamp.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' Keeps rows whose TSTAMP, in the same INT form SqlSelect returns, is greater than
				' the value the caller holds.
				sb.Append(" CAST(P.TSTAMP AS INT) > @Timestamp ")
				oCmd.Parameters.AddWithValue("@Timestamp", Filtro.Timestamp.Value)
			End If

			' Questao Ativa
			If Filtro.QuestaoAtiva.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' Keeps only links whose question in CHECKLIST_QUESTOES has ATIVO equal to the
				' filter value.
				sb.Append(" P.COD_CHECKLIST_QUESTAO IN (  ")
				sb.Append(" SELECT Q.COD_CHECKLIST_QUESTAO FROM CHECKLIST_QUESTOES Q WHERE Q.ATIVO = @QuestaoAtiva ) ")
				oCmd.Parameters.AddWithValue("@QuestaoAtiva", Filtro.QuestaoAtiva.Value)
			End If

		End If
	End Sub

	''' --------------------------------------------------------------------------------
	''' <summary>
	''' Monta SELECT das consultas de Carrega()
	''' </summary>
	''' --------------------------------------------------------------------------------
	Protected Shared Function SqlSelect() As String
		Dim sql As New StringBuilder
		sql.Append("SELECT	COD_CHECKLIST_GRUPO ")
		sql.Append("	,COD_CHECKLIST_QUESTAO_GRUPO ")
		sql.Append("	,COD_CHECKLIST_QUESTAO ")
		sql.Append("	,ORDEM ")
		' TSTAMP comes back as INT to fill obj._Tstamp. Salva casts the row's TSTAMP to INT for the
		' concurrency check, so both casts must change together.
		sql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sql.Append("FROM	CHECKLIST_QUESTOES_GRUPOS P ")
		Return sql.ToString()
	End Function

	''' --------------------------------------------------------------------------------
	''' <summary>
	''' Carrega o objeto a partir de um DataReader
	''' </summary>
	''' <param name="oDR">DataReader do resultado de uma consulta SQL</param>
	''' <param name="obj">Objeto a ser carregado</param>
	''' --------------------------------------------------------------------------------
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOChecklistQuestaoGrupo)

		' CodChecklistGrupo
		If Not oDR("COD_CHECKLIST_GRUPO") Is DBNull.Value Then
			' Columns are read by name, so the result set must contain all five columns of
			' SqlSelect. The list queries return other columns and do not use this. A NULL column
			' sets the field to Nothing.
			obj._CodChecklistGrupo = oDR("COD_CHECKLIST_GRUPO")
		Else
			obj._CodChecklistGrupo = Nothing
		End If
		' CodChecklistQuestaoGrupo
		If Not oDR("COD_CHECKLIST_QUESTAO_GRUPO") Is DBNull.Value Then
			obj._CodChecklistQuestaoGrupo = oDR("COD_CHECKLIST_QUESTAO_GRUPO")
		Else
			obj._CodChecklistQuestaoGrupo = Nothing
		End If
		' CodChecklistQuestao
		If Not oDR("COD_CHECKLIST_QUESTAO") Is DBNull.Value Then
			obj._CodChecklistQuestao = oDR("COD_CHECKLIST_QUESTAO")
		Else
			obj._CodChecklistQuestao = Nothing
		End If
		' Ordem
		If Not oDR("ORDEM") Is DBNull.Value Then
			obj._Ordem = oDR("ORDEM")
		Else
			obj._Ordem = Nothing
		End If
		' Tstamp
		If Not oDR("TSTAMP") Is DBNull.Value Then
			obj._Tstamp = oDR("TSTAMP")
		Else
			obj._Tstamp = Nothing
		End If
	End Sub

#End Region

#Region "Salva, Remove"

	''' --------------------------------------------------------------------------------
	''' <summary>
	''' Salva dados do objeto na base
	''' </summary>
	''' <param name="obj">Objeto que terá seus dados salvos</param>
	''' <param name="Trans">Transação. Opcional - se informado o objeto Transaction, 
	''' no caso de NÃO ter acontecido erro, NÃO executa NEM Rollback NEM Commit
	''' </param>
	''' --------------------------------------------------------------------------------
	Public Shared Sub Salva(ByRef obj As BOChecklistQuestaoGrupo, _
							Optional ByVal Trans As Object = Nothing)

		' Conexao
		Dim cn As SqlConnection = Nothing
		' SQL
		Dim sql As StringBuilder
		' Flag de Insert 
		Dim bInsert As Boolean
		' Excessao
		Dim ExcRet As ApplicationException = Nothing
		' Transação local
		Dim bExternalTrans As Boolean

		' Usa conexao da transacao, se houver
		If Trans Is Nothing Then
			bExternalTrans = False
			' Conexao
			Try
				cn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")), ex)
			End Try
		Else
			' bExternalTrans is True when the caller passed Trans. The caller then owns commit,
			' rollback and the connection, and this method only uses them.
			bExternalTrans = True
			cn = Trans.Connection
		End If

		Try

			' Trans?
			If Not bExternalTrans Then
				' Inicia transacao
				Trans = cn.BeginTransaction()
			End If

			' Grava objeto
			Using cmd As New SqlCommand()
				cmd.Connection = cn
				cmd.Transaction = Trans

				sql = New StringBuilder
				With cmd
					' A key without a value means a new row: INSERT, then the generated key is
					' read back. Otherwise UPDATE by key and TSTAMP.
					If Not obj._CodChecklistQuestaoGrupo.HasValue Then
						bInsert = True
						' Insert
						sql.Append("INSERT INTO CHECKLIST_QUESTOES_GRUPOS( ")
						sql.Append("	COD_CHECKLIST_GRUPO ")
						sql.Append("	,COD_CHECKLIST_QUESTAO ")
						sql.Append("	,ORDEM ")
						sql.Append(") VALUES ( ")
						sql.Append("	@COD_CHECKLIST_GRUPO ")
						sql.Append("	,@COD_CHECKLIST_QUESTAO ")
						sql.Append("	,@ORDEM ")
						sql.Append(") ")
					Else
						' Update
						sql.Append("UPDATE CHECKLIST_QUESTOES_GRUPOS SET ")
						sql.Append("	COD_CHECKLIST_GRUPO = @COD_CHECKLIST_GRUPO ")
						sql.Append("	,COD_CHECKLIST_QUESTAO = @COD_CHECKLIST_QUESTAO ")
						sql.Append("	,ORDEM = @ORDEM ")
						sql.Append("WHERE	COD_CHECKLIST_QUESTAO_GRUPO = @COD_CHECKLIST_QUESTAO_GRUPO ")
						' Optimistic concurrency: the row is updated only while its TSTAMP still
						' equals the value CarregaDR read. SqlSelect returns it cast to INT, so the
						' row's stamp is cast the same way here. If another save changed the row, or it was deleted,
						' no row matches and ExecuteNonQuery returns 0.
						sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If

					' Parametros
					ParametrosSqlCommand(cmd, obj)
					' Executa SQL
					.CommandText = sql.ToString()
					' Zero rows means a concurrency conflict, not a SQL error. Exit Try leaves the
					' Using (disposing cmd) and runs Finally, and ExcRet is thrown at the end.
					' With a caller's transaction nothing is rolled back here, so the caller
					' decides what to do.
					If .ExecuteNonQuery() = 0 Then
						' Erro
						ExcRet = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")))
						If Not bExternalTrans Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If

				End With

				' Recupera identity
				If bInsert Then
					cmd.Parameters.Clear()
					' Must run on the same connection and transaction, before the commit, so
					' @@IDENTITY reflects the INSERT just executed. Parameters are cleared because
					' this query takes none.
					cmd.CommandText = "SELECT @@IDENTITY"
					obj._CodChecklistQuestaoGrupo = CInt(cmd.ExecuteScalar())
				End If
				' The stored TSTAMP is read back in its INT form, so the next update of this
				' object compares against the current value.
				cmd.Parameters.Clear()
				cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHECKLIST_QUESTOES_GRUPOS WHERE COD_CHECKLIST_QUESTAO_GRUPO = @COD_CHECKLIST_QUESTAO_GRUPO"
				cmd.Parameters.AddWithValue("@COD_CHECKLIST_QUESTAO_GRUPO", obj._CodChecklistQuestaoGrupo.Value)
				obj._Tstamp = CInt(cmd.ExecuteScalar())


			End Using

			' Faz o commit
			If Not bExternalTrans Then
				' Commits only a transaction begun in this method.
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlException
			' 2601 and 2627 are SQL Server's duplicate key errors for a unique index and a unique
			' constraint. Both get the "already registered" message, and any other error gets the
			' generic save message.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				ExcRet = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular"), String.Format("{0} {1} e {2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("TabCHECKLIST_TIPOSSingular"), ML.Valor("TabCHECKLIST_GRUPOSSingular"))), ex)
			Else
				ExcRet = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")), ex)
			End If
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			' Throwing from the Catch still runs Finally first, so the connection is released
			' before the error leaves.
			Throw ExcRet
		Catch ex As Exception
			ExcRet = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")), ex)
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw ExcRet
		Finally
			' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
			If bInsert AndAlso ExcRet IsNot Nothing Then obj._CodChecklistQuestaoGrupo = Nothing : obj._Tstamp = Nothing
			' Libera conexao
			If Not bExternalTrans Then
				DBControl.ReleaseDBConnection(cn)
			End If
		End Try
		' Gera excessao, se tiver
		If Not ExcRet Is Nothing Then
			Throw ExcRet
		End If

	End Sub

	''' --------------------------------------------------------------------------------
	''' <summary>
	''' Remove objeto da tab da base
	''' </summary>
	''' <param name="obj">Objeto que terá seu registro removido</param>
	''' <param name="Trans">Transação. Opcional - se informado o objeto Transaction, 
	''' no caso de NÃO ter acontecido erro, NÃO executa NEM Rollback NEM Commit
	''' </param>
	''' --------------------------------------------------------------------------------
	Public Shared Sub Remove(ByRef obj As BOChecklistQuestaoGrupo, _
							Optional ByVal Trans As Object = Nothing)
		' Conexao
		Dim cn As SqlConnection = Nothing
		' SQL
		Dim sql As StringBuilder
		' Excessao
		Dim ExcRet As ApplicationException = Nothing
		' Transação local
		Dim bExternalTrans As Boolean

		' Usa conexao da transacao, se houver
		If Trans Is Nothing Then
			bExternalTrans = False
			' Conexao
			Try
				cn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")), ex)
			End Try
		Else
			bExternalTrans = True
			cn = Trans.Connection
		End If

		Try

			' Trans?
			If Not bExternalTrans Then
				' Inicia transacao
				Trans = cn.BeginTransaction()
			End If

			' Remove com SqlCommand
			Using cmd As New SqlClient.SqlCommand
				cmd.Connection = cn
				cmd.Transaction = Trans
				With cmd
					' SQL
					sql = New StringBuilder
					sql.Append("DELETE FROM CHECKLIST_QUESTOES_GRUPOS ")
					sql.Append("WHERE	COD_CHECKLIST_QUESTAO_GRUPO = @COD_CHECKLIST_QUESTAO_GRUPO ")
					' .Value throws when obj has no key, and that lands in the generic Catch. A
					' key with no matching row deletes nothing and raises no error, because the
					' affected row count is ignored.
					.Parameters.AddWithValue("@COD_CHECKLIST_QUESTAO_GRUPO", obj._CodChecklistQuestaoGrupo.Value)
					.CommandText = sql.ToString()
					' Executa
					.ExecuteNonQuery()
				End With
			End Using

			' Faz o commit
			If Not bExternalTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlException
			' 547 is SQL Server's constraint conflict error, raised when other rows still
			' reference this one.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				ExcRet = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")), ex)
			Else
				ExcRet = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")), ex)
			End If
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			ExcRet = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCHECKLIST_QUESTOES_GRUPOSSingular")), ex)
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		' Libera conexao
		If Not bExternalTrans Then
			DBControl.ReleaseDBConnection(cn)
		End If
		' Gera excessao, se tiver
		If Not ExcRet Is Nothing Then
			' Errors wait in ExcRet until the connection has been released, so a failed delete
			' does not keep a connection opened here.
			Throw ExcRet
		End If

	End Sub

	''' --------------------------------------------------------------------------------
	''' <summary>
	''' Função de uso interno, monta os parametros para SQLs de insert/update
	''' </summary>
	''' <param name="oCmd">Command que ganhará os parametros</param>
	''' <param name="obj">Objeto que contém os dados</param>
	''' --------------------------------------------------------------------------------
	Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOChecklistQuestaoGrupo)
		With oCmd
			If obj._CodChecklistQuestaoGrupo.HasValue Then
				' Added only for an update, since the INSERT text has no key parameter.
				.Parameters.AddWithValue("@COD_CHECKLIST_QUESTAO_GRUPO", obj._CodChecklistQuestaoGrupo.Value)
			End If
			' CodChecklistGrupo
			If obj._CodChecklistGrupo.HasValue Then
				.Parameters.AddWithValue("@COD_CHECKLIST_GRUPO", obj._CodChecklistGrupo)
			Else
				' NULL values are sent with an explicit Int type, since DBNull alone carries no
				' SQL type.
				.Parameters.Add("@COD_CHECKLIST_GRUPO", SqlDbType.Int)
				.Parameters("@COD_CHECKLIST_GRUPO").Value = DBNull.Value
			End If
			' CodChecklistQuestao
			If obj._CodChecklistQuestao.HasValue Then
				.Parameters.AddWithValue("@COD_CHECKLIST_QUESTAO", obj._CodChecklistQuestao)
			Else
				.Parameters.Add("@COD_CHECKLIST_QUESTAO", SqlDbType.Int)
				.Parameters("@COD_CHECKLIST_QUESTAO").Value = DBNull.Value
			End If
			' Ordem
			If obj._Ordem.HasValue Then
				.Parameters.AddWithValue("@ORDEM", obj._Ordem.Value)
			Else
				.Parameters.Add("@ORDEM", SqlDbType.Int)
				.Parameters("@ORDEM").Value = DBNull.Value
			End If

		End With
	End Sub

#End Region

End Class
End Namespace
