Imports System.Text
Imports TeldeRex
#Disable Warning BC42105 ' Nem todos os caminhos de código retornam um valor
#Disable Warning BC42105 ' Nem todos os caminhos de código retornam um valor
#Disable Warning BC42105 ' Nem todos os caminhos de código retornam um valor
#Disable Warning BC42105 ' Nem todos os caminhos de código retornam um valor
''' <summary>
''' Data access for INCIDENTES. Each method uses the connection of the given transaction and leaves
''' it open. Without a transaction it opens its own connection and releases it at the end.
''' </summary>
Public Class DBIncidente
	Friend BOIncidente As Object

#Region "CARREGA"

	''' <summary>Carrega os dados da tabela INCIDENTES</summary>
	''' <param name="obj">objeto do BO</param>
	''' <param name="Trans">Transação atrelado a conexão a ser utilizada</param>
	''' <remarks></remarks>
	Public Overloads Shared Function Carrega(ByRef obj As BOIncidente, ByVal CodIncidente As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim Cn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		' Load errors are stored here and thrown only after the connection is released, so a
		' failure does not leave an open connection behind.
		Dim excThrow As ApplicationException = Nothing
		Dim Dr As SqlClient.SqlDataReader = Nothing
		Dim bRet As Boolean = False

		If Trans Is Nothing Then
			Try
				'Obtem uma conexão
				Cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch excDB As Exception
				'erro na conexao com o BD
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINCIDENTESSingular")), excDB)
			End Try
		Else
			' Trans is late-bound and must be a SqlClient.SqlTransaction, because it is cast to
			' that type when the command is set up.
			Cn = Trans.Connection
		End If

		Try
			'Monta a string SQL
			sb = New StringBuilder()
			sb.Append(SqlSelect())
			sb.Append("WHERE  COD_INCIDENTE = @COD_INCIDENTE ")

			'configura o comando
			Using Cmd As New SqlClient.SqlCommand(sb.ToString(), Cn)
				Cmd.Parameters.AddWithValue("@COD_INCIDENTE", CodIncidente)
				If Not Trans Is Nothing Then
					Cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If
				Dr = Cmd.ExecuteReader()
				' Only the first row is read. COD_INCIDENTE is the key, so there is at most one.
				If Dr.Read() Then
					bRet = True
					CarregaDR(Dr, obj)
				End If
				Dr.Close()
			End Using

		Catch excDB As Exception
			'erro durante carga dos dados
			DBControl.FechaDataReader(Dr)
			excThrow = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINCIDENTESSingular")), excDB)
		End Try

		If Trans Is Nothing Then
			'libera a conexao com o BD
			DBControl.ReleaseDBConnection(Cn)
		End If

		'Eleva agora a exceção para fora do Try/Catch
		If Not excThrow Is Nothing Then
			Throw excThrow
		End If

		Return bRet
	End Function

	''' <summary>Carrega os dados da tabela INCIDENTES</summary>
	''' <param name="obj">objeto do BO</param>
	''' <param name="Trans">Transação atrelado a conexão a ser utilizada</param>
	''' <remarks></remarks>
	Public Overloads Shared Function CarregaAK1(ByRef obj As BOIncidente, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)
		Dim Cn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim excThrow As ApplicationException = Nothing
		Dim Dr As SqlClient.SqlDataReader = Nothing
		Dim bRet As Boolean = False

		If Trans Is Nothing Then
			Try
				'Obtem uma conexão
				Cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch excDB As Exception
				'erro na conexao com o BD
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINCIDENTESSingular")), excDB)
			End Try
		Else
			Cn = Trans.Connection
		End If

		Try
			'configura o comando
			Using Cmd As New SqlClient.SqlCommand()
				'Monta a string SQL
				sb = New StringBuilder()
				sb.Append(SqlSelect())
				sb.Append("WHERE  NOME = @NOME ")

				Cmd.Parameters.AddWithValue("@NOME", Nome)
				Cmd.CommandText = sb.ToString()
				Cmd.Connection = Cn
				If Not Trans Is Nothing Then
					Cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If
				Dr = Cmd.ExecuteReader()
				If Dr.Read() Then
					bRet = True
					CarregaDR(Dr, obj)
				End If
				Dr.Close()
				Dr = Nothing
			End Using

		Catch excDB As Exception
			'erro durante carga dos dados
			DBControl.FechaDataReader(Dr)
			excThrow = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINCIDENTESSingular")), excDB)
		End Try

		If Trans Is Nothing Then
			'libera a conexao com o BD
			DBControl.ReleaseDBConnection(Cn)
		End If

		'Eleva agora a exceção para fora do Try/Catch
		If Not excThrow Is Nothing Then
			Throw excThrow
		End If

		Return bRet
	End Function
#End Region

#Region "LISTAS"

	''' <summary>Carrega uma lista de objetos do tipo BOIncidente</summary>
	''' <param name="oList">objeto da lista a ser preenchida</param>
	''' <param name="Filtro">objeto com dados para filtro</param>
	''' <param name="Trans">Transação atrelado a conexão a ser utilizada</param>
	''' <remarks></remarks>
	Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroIncidente, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		Dim Cn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim excThrow As ApplicationException = Nothing
		Dim Dr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		If Trans Is Nothing Then
			Try
				'Obtem uma conexão
				Cn = DBControl.GetDBConnection(UseDB)
			Catch excDB As Exception
				'erro na conexao com o BD
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINCIDENTESSingular")), excDB)
			End Try
		Else
			Cn = Trans.Connection
		End If

		Try
			Using cmd As New SqlClient.SqlCommand()
				'Monta a string SQL
				sb = New StringBuilder()
				sb.Append("SELECT	")
				' nMaxReg of 0 or less means no row limit. For example, 50 gives "SELECT TOP 50
				' COD_INCIDENTE, NOME".
				If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
				sb.Append("COD_INCIDENTE, NOME ")
				sb.Append("FROM	INCIDENTES AS P ")

				'Define os filtros
				MontaFiltros(Filtro, sb, cmd, bWhere)

				' One parameter per excluded item, so three items give "COD_INCIDENTE NOT IN (
				' @EXC0,@EXC1,@EXC2 )". An empty or Nothing list adds no clause, because "NOT IN (
				' )" is invalid SQL.
				If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If Not bWhere Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					sb.Append(" COD_INCIDENTE NOT IN ( ")
					Dim slb As New StringBuilder
					Dim nExc As Integer = 0
					For Each li As SyleNia.ListItem In oExceptionList.Items
						If slb.Length > 0 Then
							slb.Append(",")
						End If
						slb.Append("@EXC" & nExc.ToString)
						cmd.Parameters.AddWithValue("@EXC" & nExc.ToString, li.Value)
						nExc += 1
					Next
					sb.Append(slb.ToString)
					sb.Append(" ) ")
				End If

				' Sorts by NOME, the second selected column.
				sb.Append("ORDER BY 2 ")

				cmd.CommandText = sb.ToString
				cmd.Connection = Cn
				If Not Trans Is Nothing Then
					cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If
				Dr = cmd.ExecuteReader
				' The list is cleared only after the query runs, so a failed query leaves the
				' previous items in place.
				oList.Items.Clear()
				Do While Dr.Read
					' Item text is NOME and item value is the code as a string.
					oList.Items.Add(New SyleNia.ListItem(If(Dr(1) Is DBNull.Value, String.Empty, CType(Dr(1), String)), CType(Dr(0), String)))
				Loop
				Dr.Close()
				Dr = Nothing
			End Using

		Catch excDB As Exception
			'erro durante carga dos dados
			DBControl.FechaDataReader(Dr)
			excThrow = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINCIDENTESPlural")), excDB)
		End Try

		If Trans Is Nothing Then
			'Libera a conexao com o BD
			DBControl.ReleaseDBConnection(Cn)
		End If

		'Eleva agora a exceção para fora do Try/Catch
		If Not excThrow Is Nothing Then
			Throw excThrow
		End If

	End Sub

	''' <summary>Carrega a contagem e o maior timestamp do filtro inputado</summary>
	''' <param name="oDados">objeto a receber as contagens</param>
	''' <param name="oFiltro">objeto com o filtro</param>
	''' <param name="Trans">Transação atrelado a conexão a ser utilizada</param>
	Public Overloads Shared Sub InfoDados(ByRef oDados As CacheInfoDados, ByVal oFiltro As FiltroIncidente, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		Dim Cn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim excThrow As ApplicationException = Nothing
		Dim Dr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		If Trans Is Nothing Then
			Try
				'Obtem uma conexão
				Cn = DBControl.GetDBConnection(UseDB)
			Catch excDB As Exception
				'erro na conexao com o BD
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINCIDENTESSingular")), excDB)
			End Try
		Else
			Cn = Trans.Connection
		End If

		Try
			Using cmd As New SqlClient.SqlCommand()
				'Monta a string SQL
				sb = New StringBuilder()
				sb.Append("SELECT	")
				sb.Append("COUNT(*) CONTA,   ")
				' Aggregates without GROUP BY always return one row. With no match, CONTA is 0 and
				' MAX_TS is NULL, so nMaxTS becomes Nothing.
				sb.Append("CAST(MAX( P.[TSTAMP]) AS INT ) MAX_TS ")
				sb.Append("FROM	INCIDENTES AS P ")

				'Define os filtros
				MontaFiltros(oFiltro, sb, cmd, bWhere)

				cmd.CommandText = sb.ToString
				cmd.Connection = Cn
				If Not Trans Is Nothing Then
					cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If
				Dr = cmd.ExecuteReader
				If Dr.Read Then
					If Not Dr("CONTA") Is DBNull.Value Then
						oDados.nConta = CType(Dr("CONTA"), Integer)
					End If
					If Not Dr("MAX_TS") Is DBNull.Value Then
						oDados.nMaxTS = CType(Dr("MAX_TS"), Integer?)
					Else
						oDados.nMaxTS = Nothing
					End If
				End If
				Dr.Close()
				Dr = Nothing
			End Using

		Catch excDB As Exception
			'erro durante carga dos dados
			DBControl.FechaDataReader(Dr)
			excThrow = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINCIDENTESPlural")), excDB)
		End Try

		If Trans Is Nothing Then
			'Libera a conexao com o BD
			DBControl.ReleaseDBConnection(Cn)
		End If

		'Eleva agora a exceção para fora do Try/Catch
		If Not excThrow Is Nothing Then
			Throw excThrow
		End If

	End Sub

	''' <summary>Preenche a clausula WHERE com os dados do filtro</summary>
	''' <param name="Filtro">Filtro a ser analisado</param>
	''' <param name="sb">String Builder do comando SQL</param>
	''' <param name="oCmd">Comando SQL a receber os parametros</param>
	''' <param name="bWhere">Flag para indicar multiplas clausulas WHERE</param>
	''' <remarks></remarks>
	Protected Shared Sub MontaFiltros(Filtro As FiltroIncidente, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
		' The first criterion opens WHERE and later ones use AND. bWhere is ByRef so that the
		' caller can append more conditions correctly.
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

			If Filtro.CodIncidente.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_INCIDENTE = @CodIncidente ")
				oCmd.Parameters.AddWithValue("@CodIncidente", Filtro.CodIncidente.Value)
			End If
			If Filtro.CodIncidenteI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' CodIncidenteI and CodIncidenteF are inclusive bounds, so I=10 and F=20 keep
				' codes 10 through 20.
				sb.Append("	P.COD_INCIDENTE >= @CodIncidenteI ")
				oCmd.Parameters.AddWithValue("@CodIncidenteI", Filtro.CodIncidenteI.Value)
			End If
			If Filtro.CodIncidenteF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_INCIDENTE <= @CodIncidenteF ")
				oCmd.Parameters.AddWithValue("@CodIncidenteF", Filtro.CodIncidenteF.Value)
			End If

			' In VB, Nothing compares equal to String.Empty, so a Nothing Nome also skips this
			' filter. The value is passed to LIKE as-is, and any wildcards must come from the
			' caller.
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
		End If
	End Sub

#End Region

	''' <summary>
	''' Retorna string com SQL para SELECT
	''' </summary>
	''' <remarks></remarks>
	Protected Shared Function SqlSelect() As String

		Dim sb As New StringBuilder

		sb.Append("SELECT	ATIVO ")
		sb.Append("	,COD_INCIDENTE ")
		sb.Append("	,NOME ")
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM	INCIDENTES AS P ")

		Return sb.ToString
	End Function


	''' <summary>Retorna uma array de objetos do tipo BOIncidente conforme 
	''' filtro</summary>
	''' <param name="Filtro">objeto de filtro</param>
	''' <param name="Trans">Conexão a ser utilizada (defaul é via Control)</param>
	''' <returns>array de objetos BOIncidente</returns>
	''' <remarks>Não retorna erro se não houver registros</remarks>
	Overloads Public Shared Function CarregaArray(ByVal Filtro As FiltroIncidente, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOIncidente()
		Dim Cn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim excThrow As ApplicationException = Nothing
		Dim Dr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim al As New ArrayList
		Dim bo As BOIncidente

		If Trans Is Nothing Then
			Try
				'Obtem uma conexão
				Cn = DBControl.GetDBConnection(UseDB)
			Catch excDB As Exception
				'erro na conexao com o BD
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINCIDENTESSingular")), excDB)
			End Try
		Else
			Cn = Trans.Connection
		End If

		Try
			'configura o comando
			Using Cmd As New SqlClient.SqlCommand()

				'Monta a string SQL
				sb = New StringBuilder()
				sb.Append(SqlSelect())
				If nMaxReg > 0 Then
					' Replace changes every "SELECT" in the text, and SqlSelect contains exactly
					' one.
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If
				' Alias P is required, because MontaFiltros writes P.ATIVO, P.COD_INCIDENTE and
				' P.NOME.
				sb.Append(" P ")

				'Define os filtros
				MontaFiltros(Filtro, sb, Cmd, bWhere)

				Cmd.CommandText = sb.ToString()
				Cmd.Connection = Cn
				If Not Trans Is Nothing Then
					Cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If
				Dr = Cmd.ExecuteReader()
				Do While (Dr.Read())
					bo = New BOIncidente
					CarregaDR(Dr, bo)
					al.Add(bo)
				Loop
				Dr.Close()
				Dr = Nothing
			End Using

		Catch excDB As Exception
			'erro durante carga dos dados
			DBControl.FechaDataReader(Dr)
			excThrow = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINCIDENTESSingular")), excDB)
		End Try

		If Trans Is Nothing Then
			'libera a conexao com o BD
			DBControl.ReleaseDBConnection(Cn)
		End If

		'Eleva agora a exceção para fora do Try/Catch 
		If Not excThrow Is Nothing Then
			Throw excThrow
		End If

		' With no rows the result is an empty array, never Nothing.
		Return DirectCast(al.ToArray(GetType(BOIncidente)), BOIncidente())

	End Function

	''' <summary>Carrega os dados do DataReader para o objeto passado como argumento</summary>
	''' <param name="oDR">Objeto DataReader</param>
	''' <param name="obj">Objeto a ser carregado</param>
	''' <remarks></remarks>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOIncidente)
		' NULL columns become Nothing, except NOME, which becomes String.Empty.
		If Not oDR("ATIVO") Is System.DBNull.Value Then
			obj._Ativo = CType(oDR("ATIVO"), Boolean?)
		Else
			obj._Ativo = Nothing
		End If
		If Not oDR("COD_INCIDENTE") Is System.DBNull.Value Then
			obj._CodIncidente = CType(oDR("COD_INCIDENTE"), Integer?)
		Else
			obj._CodIncidente = Nothing
		End If
		If Not oDR("NOME") Is System.DBNull.Value Then
			obj._Nome = CType(oDR("NOME"), String)
		Else
			obj._Nome = String.Empty
		End If
		If Not oDR("TSTAMP") Is System.DBNull.Value Then
			obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
		Else
			obj._Tstamp = Nothing
		End If
	End Sub

	''' <summary>Grava os dados do BO</summary>
	''' <param name="obj">Objeto da regra de negocios</param>
	''' <param name="Trans">Conexão a ser utilizada (defaul é via Control)</param>
	''' <remarks>Dispara erro em caso de falha</remarks>
	Overloads Public Shared Sub Salva(ByRef obj As BOIncidente, Optional ByVal Trans As Object = Nothing)
		Dim Cn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim excThrow As ApplicationException = Nothing
		Dim bExternalTrans As Boolean
		Dim bInsert As Boolean
		Dim sTabHistorico As String

		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				'Obtem uma conexão
				Cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch excDB As Exception
				'erro na conexao com o BD
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINCIDENTESSingular")), excDB)
			End Try
		Else
			' bExternalTrans is True only when the caller passed a transaction. The caller then owns
			' begin, commit, rollback and connection release, and this method never touches them.
			bExternalTrans = True
			Cn = Trans.Connection
		End If

		Try
			If Not bExternalTrans Then
				'TRANSAÇÃO iniciada somente se nenhuma foi informada
				Trans = Cn.BeginTransaction
			End If

			Using cmd As New SqlClient.SqlCommand()
				cmd.Connection = Cn
				cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

				If DBControl.UtilizarLinkServer Then
					' With a linked server the history write becomes a distributed transaction,
					' which SQL Server runs only with XACT_ABORT ON. Any error then aborts the
					' whole transaction.
					cmd.CommandText = "SET XACT_ABORT ON"
					cmd.ExecuteNonQuery()
				End If

				'Monta a string SQL
				sb = New StringBuilder()

				'monta o INSERT ou UPDATE conforme a chave
				With cmd
					If Not obj._CodIncidente.HasValue Then
						'INSERT
						bInsert = True
						sb.Append("INSERT INTO INCIDENTES( ")
						sb.Append("	ATIVO ")
						sb.Append("	,NOME ")
						sb.Append(") VALUES ( ")
						sb.Append("	@ATIVO ")
						sb.Append("	,@NOME ")
						sb.Append(") ")
					Else
						'UPDATE
						sb.Append("UPDATE INCIDENTES SET ")
						sb.Append("	ATIVO = @ATIVO ")
						sb.Append("	,NOME = @NOME ")
						sb.Append("WHERE	COD_INCIDENTE = @COD_INCIDENTE ")
						' Optimistic concurrency check. TSTAMP is read as INT by SqlSelect and
						' the row's stamp is cast to INT here, so both casts must stay in step. If the row was changed
						' or deleted since it was loaded, the UPDATE affects 0 rows and the
						' concurrency branch below runs.
						sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If

					'parametros
					ParametrosSqlCommand(cmd, obj)

					.CommandText = sb.ToString()
					' Zero rows means the concurrency check failed. Exit Try skips the history
					' write and the commit, Finally releases the connection, and the exception is
					' raised after the Try. A caller-owned transaction is not rolled back here;
					' the caller decides.
					If .ExecuteNonQuery() = 0 Then
						'Insert naõ foi executado, erro de concorrencia de dados
						excThrow = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabINCIDENTESSingular")))
						'Desfaz a transação, se houver alguma
						If bExternalTrans = False Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
				End With

				If DBControl.UtilizarLinkServer Then
					' The history copy lives in the database named by DBControl.UserDW, reached
					' through the SAPH_Historico linked server when UtilizarLinkServer is set.
					sTabHistorico = String.Format("SAPH_Historico.{0}.dbo.INCIDENTES", DBControl.UserDW)
				Else
					sTabHistorico = String.Format("{0}.dbo.INCIDENTES", DBControl.UserDW)
				End If

				sb = New StringBuilder

				'Insert na tabela histórica
				If bInsert Then
					' Cleared so that ParametrosSqlCommand can re-add the parameters, now
					' including the new key, without duplicate names.
					cmd.Parameters.Clear()
					' Must run on the same connection and transaction right after the INSERT, with
					' no other insert in between. The new key is stored in obj and becomes
					' @COD_INCIDENTE for the history row.
					cmd.CommandText = "SELECT @@IDENTITY"
					obj._CodIncidente = CType(cmd.ExecuteScalar, Integer)
					'monta string SQL para a tabela histórica
					sb.Append(String.Format("INSERT INTO {0}(ATIVO, COD_INCIDENTE, NOME ", sTabHistorico))
					sb.Append(") VALUES ( ")
					sb.Append("	@ATIVO ")
					sb.Append("	,@COD_INCIDENTE ")
					sb.Append("	,@NOME ")
					sb.Append(") ")
				Else
					'Update na tabela histórica
					cmd.Parameters.Clear()
					sb.Append(String.Format("UPDATE {0} SET ", sTabHistorico))
					sb.Append("	ATIVO = @ATIVO ")
					sb.Append("	,NOME = @NOME ")
					sb.Append("WHERE	COD_INCIDENTE = @COD_INCIDENTE ")
				End If

				'parametros
				ParametrosSqlCommand(cmd, obj)

				cmd.CommandText = sb.ToString()
				' A missing history row also counts as a concurrency error, and the main write is
				' undone with it.
				If cmd.ExecuteNonQuery() = 0 Then
					'Insert naõ foi executado, erro de concorrencia de dados
					excThrow = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabINCIDENTESSingular")))
					'Desfaz a transação, se houver alguma
					If bExternalTrans = False Then
						Trans.Rollback()
						If bInsert Then obj._CodIncidente = Nothing
						Trans.Dispose()
						Trans = Nothing
					End If
					Exit Try
				End If

				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value.
				cmd.Parameters.Clear()
				cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM INCIDENTES WHERE COD_INCIDENTE = @COD_INCIDENTE"
				cmd.Parameters.AddWithValue("@COD_INCIDENTE", obj._CodIncidente.Value)
				obj._Tstamp = CInt(cmd.ExecuteScalar())
			End Using

			' The main and history writes are committed together, so neither persists without the
			' other.
			If bExternalTrans = False Then
				'TRANSAÇÃO commit somente se estiver rodando local
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch excSql As SqlClient.SqlException
			'chave única repetida (registro duplicado)
			If excSql.Number() = SQL_CHAVE_DUPLICADA Or excSql.Number() = SQL_CHAVE_INDICE_DUPLICADA Then
				excThrow = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabINCIDENTESSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmIncidentesColNOME"))), excSql)
			Else
				excThrow = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabINCIDENTESSingular")), excSql)
			End If
			'Desfaz a transação, se houver alguma
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				If bInsert Then obj._CodIncidente = Nothing : obj._Tstamp = Nothing
				Trans.Dispose()
				Trans = Nothing
			End If
			' Salva throws directly from its catch blocks; Finally still releases the connection.
			' The final check below is reached only through Exit Try.
			Throw excThrow

		Catch excDB As Exception
			'erro durante carga dos dados
			excThrow = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabINCIDENTESSingular")), excDB)
			'Desfaz a transação, se houver alguma
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				If bInsert Then obj._CodIncidente = Nothing : obj._Tstamp = Nothing
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw excThrow

		Finally
			'Libera a conexao com o BD
			If Not bExternalTrans Then
				DBControl.ReleaseDBConnection(Cn)
			End If

		End Try

		'Eleva agora a exceção para fora do Try/Catch
		If Not excThrow Is Nothing Then
			Throw excThrow
		End If
	End Sub

	''' <summary>Deleta o objeto BOIncidente</summary>
	''' <param name="obj">Objeto da regra de negocios</param>
	''' <param name="Trans">Conexão a ser utilizada (defaul é via Control)</param>
	''' <remarks>Nao retorna erro se registro já não existir</remarks>
	Overloads Public Shared Sub Remove(ByRef obj As BOIncidente, Optional ByVal Trans As Object = Nothing)
		Dim Cn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim excThrow As ApplicationException = Nothing
		Dim bExternalTrans As Boolean

		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				'Obtem uma conexão
				Cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch excDB As Exception
				'erro na conexao com o BD
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINCIDENTESSingular")), excDB)
			End Try
		Else
			bExternalTrans = True
			Cn = Trans.Connection
		End If

		Try
			If Not bExternalTrans Then
				'TRANSAÇÃO iniciada somente se nenhuma foi informada
				Trans = Cn.BeginTransaction
			End If

			Using cmd As New SqlClient.SqlCommand()
				cmd.Connection = Cn
				cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
				With cmd

					If DBControl.UtilizarLinkServer Then
						cmd.CommandText = "SET XACT_ABORT ON"
						cmd.ExecuteNonQuery()
					End If

					'Monta a string SQL
					sb = New StringBuilder()
					sb.Append("DELETE FROM INCIDENTES ")
					sb.Append("WHERE	COD_INCIDENTE = @COD_INCIDENTE ")
					' _CodIncidente must have a value. Otherwise .Value throws, and the error is
					' reported as a removal error.
					.Parameters.AddWithValue("@COD_INCIDENTE", obj._CodIncidente.Value)
					.CommandText = sb.ToString()
					' The affected-row count is not checked, so removing a record that no longer
					' exists is not an error. The history row is deleted in the same transaction.
					.ExecuteNonQuery()

					sb = New StringBuilder

					'Monta a string SQL para a tabela de histórico 
					If DBControl.UtilizarLinkServer Then
						' The key is written into the SQL text. The @COD_INCIDENTE parameter from
						' the previous command is still attached but not referenced.
						sb.Append(String.Format("DELETE FROM {1} WHERE COD_INCIDENTE = {0} ", obj._CodIncidente.Value, String.Format("SAPH_Historico.{0}.dbo.INCIDENTES", DBControl.UserDW)))
					Else
						sb.Append(String.Format("DELETE FROM {1} WHERE COD_INCIDENTE = {0} ",
								  obj._CodIncidente.Value, String.Format("{0}.dbo.INCIDENTES", DBControl.UserDW)))
					End If

					.CommandText = sb.ToString()
					.ExecuteNonQuery()
				End With
			End Using

			If Not bExternalTrans Then
				'Commits if no error and local running
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch sqlEx As System.Data.SqlClient.SqlException
			' 547 is SQL Server's constraint violation, so another table still references this
			' record.
			If sqlEx.Number() = SQL_POSSUI_DEPENDENCIAS Then
				excThrow = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabINCIDENTESSingular")), sqlEx)
			Else
				excThrow = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabINCIDENTESSingular")), sqlEx)
			End If
			'Desfaz a transação, se houver alguma
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch excDB As Exception
			excThrow = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabINCIDENTESSingular")), excDB)
			'Desfaz a transação, se houver alguma
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		If Not bExternalTrans Then
			'Libera a conexao com o BD
			DBControl.ReleaseDBConnection(Cn)
		End If

		'Eleva agora a exceção para fora do Try/Catch 
		If Not excThrow Is Nothing Then
			Throw excThrow
		End If
	End Sub

	Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, obj As BOIncidente)
		With oCmd
			If obj._CodIncidente.HasValue Then
				.Parameters.AddWithValue("@COD_INCIDENTE", obj._CodIncidente.Value)
			End If
			'(impede erro quando o bit estiver com NULL)
			If obj._Ativo.HasValue Then
				.Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
			Else
				.Parameters.Add("@ATIVO", SqlDbType.Bit)
				.Parameters("@ATIVO").Value = DBNull.Value
			End If
			' An empty NOME is saved as NULL, and CarregaDR reads NULL back as String.Empty.
			If obj._Nome <> String.Empty Then
				.Parameters.AddWithValue("@NOME", obj._Nome)
			Else
				.Parameters.Add("@NOME", SqlDbType.VarChar)
				.Parameters("@NOME").Value = DBNull.Value
			End If
		End With
	End Sub
End Class
#Enable Warning BC42105 ' Nem todos os caminhos de código retornam um valor
#Enable Warning BC42105 ' Nem todos os caminhos de código retornam um valor
#Enable Warning BC42105 ' Nem todos os caminhos de código retornam um valor
#Enable Warning BC42105 ' Nem todos os caminhos de código retornam um valor
