Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Data
Imports TeldeRex
Imports System.Data.SqlClient

''' <summary>
''' Data access for OBSERVACOES rows. Every method is Shared and takes an optional Trans that must
''' be a SqlTransaction; when Trans is given, its connection is used and is neither released nor
''' committed here.
''' </summary>
Public Class DBObservacao

	Friend BOObservacao As Object

#Region " Carrega "

	''' <summary>
	''' Carrega do Banco de Dados através de sua PK para o Objeto
	''' </summary>
	''' <param name="obj">
	'''	Instância do Objeto que se deseja carregar
	''' </param>
	''' <param name="CodObs">
	'''	CodObs. Parâmetro para Carga a partir de um índice exclusivo.
	''' </param>
	''' <param name="Trans">
	'''	Transação corrente para executar o comando.
	'''	Passar Nothing (ou não passar o parâmetro) para uma transação automática. Apropriado para uma única chamada ao Banco de Dados
	'''	Passar um objeto SqlTransaction válido para transações explícitas. Apropriado para várias chamadas ao Banco de Dados dentro da mesma transação. Se o objeto não for válido uma exceção será disparada 
	''' </param>
	''' <returns>Falso se o objeto não foi encontrado; Verdadeiro se o objeto foi encontrado</returns>
	Public Overloads Shared Function Carrega(ByRef obj As BOObservacao, ByVal CodObs As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

		Dim conn As SqlClient.SqlConnection = Nothing
		Dim ExcecaoTratada As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim encontrado As Boolean = False
		Dim sb As StringBuilder

		' Without Trans, a connection is obtained here and released before returning. Errors are
		' held in ExcecaoTratada and thrown only after that release.
		If (Trans Is Nothing) Then
			Try
				conn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch excecao As Exception
				Throw New ApplicationException( _
					String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabOBSERVACOESSingular")), excecao)
			End Try
		Else
			conn = Trans.Connection
		End If

		Try

			sb = New StringBuilder
			sb.Append(SqlSelect)
			' SqlSelect ends with a space after the alias P, so the WHERE clause can follow
			' directly.
			sb.Append("WHERE  COD_OBS = @COD_OBS ")

			Using oCmd As New SqlCommand(sb.ToString, conn)

				oCmd.Parameters.AddWithValue("@COD_OBS", CodObs)
				If Not Trans Is Nothing Then
					oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If
				oDR = oCmd.ExecuteReader
				' When no row matches, obj is left untouched and False is returned.
				If oDR.Read Then
					encontrado = True

					CarregaDR(oDR, obj)
				End If
				oDR.Close()
			End Using
		Catch excecao As Exception
			' The reader is closed before the connection is released, since an open reader blocks
			' other commands on that connection.
			DBControl.FechaDataReader(oDR)
			ExcecaoTratada = New ApplicationException( _
				String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabOBSERVACOESSingular")), excecao)

		End Try

		If (Trans Is Nothing) Then
			DBControl.ReleaseDBConnection(conn)
		End If

		If Not ExcecaoTratada Is Nothing Then
			Throw ExcecaoTratada
		End If

		Return encontrado

	End Function

	''' <summary>
	''' Monta filtro da CarregaDT
	''' </summary>
	Protected Overloads Shared Sub MontaFiltros(ByVal Filtro As FiltroObservacao, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

		' Conditions are ANDed in the order below. bWhere tells whether WHERE was already written
		' and is passed back to the caller. A Nothing filter, or one with no values set, adds
		' nothing. Parameters go onto oCmd, so that same command must run the SQL.
		If Not Filtro Is Nothing Then

			If Filtro.CodChamado.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHAMADO = @CodChamado ")
				oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
			End If
			If Filtro.CodChamadoI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHAMADO >= @CodChamadoI ")
				oCmd.Parameters.AddWithValue("@CodChamadoI", Filtro.CodChamadoI.Value)
			End If
			If Filtro.CodChamadoF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHAMADO <= @CodChamadoF ")
				oCmd.Parameters.AddWithValue("@CodChamadoF", Filtro.CodChamadoF.Value)
			End If
			If Filtro.CodObs.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_OBS = @CodObs ")
				oCmd.Parameters.AddWithValue("@CodObs", Filtro.CodObs.Value)
			End If
			If Filtro.CodObsI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_OBS >= @CodObsI ")
				oCmd.Parameters.AddWithValue("@CodObsI", Filtro.CodObsI.Value)
			End If
			If Filtro.CodObsF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_OBS <= @CodObsF ")
				oCmd.Parameters.AddWithValue("@CodObsF", Filtro.CodObsF.Value)
			End If
			If Filtro.CodUsuario.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO = @CodUsuario ")
				oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
			End If
			If Filtro.CodUsuarioI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
				oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
			End If
			If Filtro.CodUsuarioF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
				oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
			End If
			If Filtro.Datahora.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATAHORA = @Datahora ")
				oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
			End If
			If Filtro.DatahoraI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATAHORA >= @DatahoraI ")
				oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
			End If
			If Filtro.DatahoraF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATAHORA <= @DatahoraF ")
				oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
			End If
			If Filtro.Obs <> String.Empty Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' Obs is passed as given, so wildcards such as % must be part of the filter value.
				' Without them, LIKE acts like equality, so "abc" matches only "abc".
				sb.Append("	P.OBS LIKE @Obs ")
				oCmd.Parameters.AddWithValue("@Obs", Filtro.Obs)
			End If
			If Filtro.TipoObservacao.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.TIPO_OBSERVACAO = @TipoObservacao ")
				oCmd.Parameters.AddWithValue("@TipoObservacao", Filtro.TipoObservacao.Value)
			End If
		End If

	End Sub

	''' <summary>
	''' Monta o SQL de Carga
	''' </summary>
	Protected Overloads Shared Function SqlSelect() As String

		Dim sbSQL As New StringBuilder

		sbSQL.Append("SELECT	COD_CHAMADO ")
		sbSQL.Append("	,COD_OBS ")
		sbSQL.Append("	,COD_USUARIO ")
		sbSQL.Append("	,DATAHORA ")
		sbSQL.Append("	,OBS ")
		sbSQL.Append("	,TIPO_OBSERVACAO ")
		' TSTAMP is read as INT so it fits the Integer? _Tstamp that Salva sends back for the
		' concurrency check.
		sbSQL.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sbSQL.Append("FROM	OBSERVACOES P ")

		Return sbSQL.ToString

	End Function

	''' <summary>
	''' Carrega um objeto a partir de um SqlDataReader
	''' </summary>
	''' <param name="oDR">
	'''	SqlDataReader contendo as colunas necessárias para carrega a Classe
	''' </param>
	''' <param name="obj">
	'''	Referência do Objeto que será carregado
	''' </param>
	Protected Overloads Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOObservacao)

		' NULL columns become Nothing, except OBS, which becomes String.Empty. The reader must
		' expose all seven columns by name, as SqlSelect does. The CarregaDT query lacks TSTAMP
		' and COD_USUARIO, so its rows cannot go through here.
		If oDR.Item("COD_CHAMADO") IsNot DBNull.Value Then _
			obj._CodChamado = CType(oDR.Item("COD_CHAMADO"), Integer?) _
		Else _
			obj._CodChamado = Nothing
		If oDR.Item("COD_OBS") IsNot DBNull.Value Then _
			obj._CodObs = CType(oDR.Item("COD_OBS"), Integer?) _
		Else _
			obj._CodObs = Nothing
		If oDR.Item("COD_USUARIO") IsNot DBNull.Value Then _
			obj._CodUsuario = CType(oDR.Item("COD_USUARIO"), Integer?) _
		Else _
			obj._CodUsuario = Nothing
		If oDR.Item("DATAHORA") IsNot DBNull.Value Then _
			obj._Datahora = CType(oDR.Item("DATAHORA"), DateTime?) _
		Else _
			obj._Datahora = Nothing
		If oDR.Item("OBS") IsNot DBNull.Value Then _
			obj._Obs = CType(oDR.Item("OBS"), String) _
		Else _
			obj._Obs = String.Empty
		If oDR.Item("TSTAMP") IsNot DBNull.Value Then _
			obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer?) _
		Else _
			obj._Tstamp = Nothing
		If oDR.Item("TIPO_OBSERVACAO") IsNot DBNull.Value Then _
			obj._TipoObservacao = CType(oDR.Item("TIPO_OBSERVACAO"), Integer?) _
		Else _
			obj._TipoObservacao = Nothing

	End Sub

#End Region

#Region " Salva "

	''' <summary>
	''' Salva um objeto no Banco de Dados
	''' </summary>
	''' <param name="obj">
	''' 	Objeto à ser Salvo
	''' </param>
	''' <param name="Trans">
	'''	Transação corrente para executar o comando.
	'''	Passar Nothing (ou não passar o parâmetro) para uma transação automática. Apropriado para uma única chamada ao Banco de Dados
	'''	Passar um objeto SqlTransaction válido para transações explícitas. Apropriado para várias chamadas ao Banco de Dados dentro da mesma transação. Se o objeto não for válido uma exceção será disparada 
	''' </param>
	Public Overloads Shared Sub Salva(ByRef obj As BOObservacao, Optional ByVal Trans As Object = Nothing)

		Dim conn As SqlConnection = Nothing
		Dim bTransExterna As Boolean
		Dim sql As StringBuilder
		Dim ExcecaoTratada As ApplicationException = Nothing
		Dim bInclusao As Boolean

		If Trans Is Nothing Then
			bTransExterna = False
			Try
				conn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch excecao As Exception
				Throw New ApplicationException( _
					String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabOBSERVACOESSingular")), excecao)
			End Try
		Else
			bTransExterna = True
			conn = Trans.Connection
		End If

		Try
			' A local transaction is opened only when the caller passed none. It must exist before
			' the command runs, because SQL Server rejects commands without it on a connection
			' that has a pending transaction.
			If Not bTransExterna Then Trans = conn.BeginTransaction()
			Using oCmd As New SqlCommand()
				oCmd.Connection = conn
				oCmd.Transaction = Trans

				sql = New StringBuilder
				With oCmd
					' Insert when the note has no key yet, or when SaveAs is set on a note that
					' already has one. COD_OBS is not in the column list, so the database supplies
					' it.
					If (Not obj._CodObs.HasValue) Or (obj.SaveAs And obj._CodObs.HasValue) Then
						bInclusao = True
						sql.Append("INSERT INTO OBSERVACOES( ")
						sql.Append("	COD_CHAMADO ")
						sql.Append("	,COD_USUARIO ")
						sql.Append("	,DATAHORA ")
						sql.Append("	,OBS ")
						sql.Append("	,TIPO_OBSERVACAO ")
						sql.Append(") VALUES ( ")
						sql.Append("	@COD_CHAMADO ")
						sql.Append("	,@COD_USUARIO ")
						sql.Append("	,@DATAHORA ")
						sql.Append("	,@OBS ")
						sql.Append("	,@TIPO_OBSERVACAO ")
						sql.Append(") ")
					Else
						sql.Append("UPDATE OBSERVACOES SET ")
						sql.Append("	COD_CHAMADO = @COD_CHAMADO ")
						sql.Append("	,COD_USUARIO = @COD_USUARIO ")
						sql.Append("	,DATAHORA = @DATAHORA ")
						sql.Append("	,OBS = @OBS ")
						sql.Append("	,TIPO_OBSERVACAO = @TIPO_OBSERVACAO ")
						sql.Append("WHERE	COD_OBS = @COD_OBS ")
						.Parameters.AddWithValue("@COD_OBS", obj._CodObs.Value)
						' Optimistic concurrency: the row is updated only if its TSTAMP still
						' equals the value last read for this note. SqlSelect cast that value to INT, so
						' the column is cast to INT here to compare.
						sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If
					If obj._CodChamado.HasValue Then
						.Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
					Else
						' An explicit SqlDbType gives the NULL value a declared type matching the
						' column.
						.Parameters.Add("@COD_CHAMADO", SqlDbType.Int)
						.Parameters.Item("@COD_CHAMADO").Value = DBNull.Value
					End If
					If obj._CodUsuario.HasValue Then
						.Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
					Else
						.Parameters.Add("@COD_USUARIO", SqlDbType.Int)
						.Parameters.Item("@COD_USUARIO").Value = DBNull.Value
					End If
					If obj._Datahora.HasValue Then
						.Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
					Else
						.Parameters.Add("@DATAHORA", SqlDbType.DateTime)
						.Parameters.Item("@DATAHORA").Value = DBNull.Value
					End If
					' An empty Obs is stored as NULL, and CarregaDR turns NULL back into
					' String.Empty, so the round trip is stable.
					If obj._Obs <> String.Empty Then
						.Parameters.AddWithValue("@OBS", obj._Obs)
					Else
						.Parameters.Add("@OBS", SqlDbType.Text)
						.Parameters.Item("@OBS").Value = DBNull.Value
					End If
					If obj._TipoObservacao.HasValue Then
						.Parameters.AddWithValue("@TIPO_OBSERVACAO", obj._TipoObservacao.Value)
					Else
						.Parameters.Add("@TIPO_OBSERVACAO", SqlDbType.Int)
						.Parameters.Item("@TIPO_OBSERVACAO").Value = DBNull.Value
					End If

					.CommandText = sql.ToString
					Dim nRegAfetados As Integer = .ExecuteNonQuery
					' Zero rows means either no row with this COD_OBS exists or another writer
					' changed TSTAMP since the load. Both cases are reported as data changed by
					' someone else.
					If nRegAfetados = 0 Then
						ExcecaoTratada = _
							New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabOBSERVACOESSingular")))
						' Only a transaction begun here is rolled back. A caller's transaction is
						' left for the caller to decide. Exit Try skips the commit, and the
						' exception is thrown after the Finally releases the connection.
						If Not bTransExterna Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
				End With

				' The new key is read back only for plain inserts outside DataWarehouse; with
				' SaveAs, obj keeps its old COD_OBS. This must run on the same connection and
				' transaction, before the commit. Parameters are cleared because this query has
				' none.
				If bInclusao And Not obj.SaveAs And Not (obj.CurrentDB = eDatabases.DataWarehouse) Then
					oCmd.Parameters.Clear()
					oCmd.CommandText = "SELECT @@IDENTITY"
					' A failure here is ignored: obj._CodObs keeps its previous value, and the
					' insert is still committed.
					Try
						obj._CodObs = CInt((oCmd.ExecuteScalar))
					Catch
					End Try
				End If
				If (Not bInclusao) Or (bInclusao And Not obj.SaveAs And Not (obj.CurrentDB = eDatabases.DataWarehouse)) Then
					If obj._CodObs.HasValue Then
						oCmd.Parameters.Clear()
						oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM OBSERVACOES WHERE COD_OBS = @COD_OBS"
						oCmd.Parameters.AddWithValue("@COD_OBS", obj._CodObs.Value)
						obj._Tstamp = CType(oCmd.ExecuteScalar, Integer?)
					End If
				End If
			End Using

			If Not bTransExterna Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch excecao As SqlException
			' 2601 and 2627 are SQL Server duplicate-key errors on a unique index or constraint.
			If excecao.Number = SQL_CHAVE_DUPLICADA Or excecao.Number = SQL_CHAVE_INDICE_DUPLICADA Then 'Viola uma restrição de índice
				ExcecaoTratada = New ApplicationException( _
					String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabOBSERVACOESSingular"), _
					String.Empty), excecao)
			Else
				ExcecaoTratada = New ApplicationException( _
					String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabOBSERVACOESSingular")), excecao)
			End If
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			' Thrown from inside the Catch; the Finally still releases a connection obtained here.
			' The later check at the end of the method is only reached on the zero-rows path.
			Throw ExcecaoTratada
		Catch excecao As Exception
			ExcecaoTratada = New ApplicationException( _
				String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabOBSERVACOESSingular")), excecao)
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw ExcecaoTratada
		Finally
			If Not bTransExterna Then
				DBControl.ReleaseDBConnection(conn)
			End If
		End Try

		If Not ExcecaoTratada Is Nothing Then
			Throw ExcecaoTratada
		End If

	End Sub

#End Region

#Region " Remove "

	''' <summary>
	''' Remove o objeto do Banco de Dados
	''' </summary>
	''' <param name="obj">
	'''	Objeto que se deseja remover
	''' </param>
	''' <param name="Trans">
	'''	Transação corrente para executar o comando.
	'''	Passar Nothing (ou não passar o parâmetro) para uma transação automática. Apropriado para uma única chamada ao Banco de Dados
	'''	Passar um objeto SqlTransaction válido para transações explícitas. Apropriado para várias chamadas ao Banco de Dados dentro da mesma transação. Se o objeto não for válido uma exceção será disparada 
	''' </param>
	Public Overloads Shared Sub Remove(ByRef obj As BOObservacao, Optional ByVal Trans As Object = Nothing)

		Dim conn As SqlConnection = Nothing
		Dim bTransExterna As Boolean
		Dim sql As StringBuilder
		Dim ExcecaoTratada As ApplicationException = Nothing

		If Trans Is Nothing Then
			bTransExterna = False
			Try
				conn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch excecao As Exception
				Throw New ApplicationException( _
					String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabOBSERVACOESSingular")), excecao)

			End Try
		Else
			bTransExterna = True
			conn = Trans.Connection
		End If

		Try
			If Not bTransExterna Then Trans = conn.BeginTransaction()
			Using oCmd As New SqlCommand()
				oCmd.Connection = conn
				oCmd.Transaction = Trans

				With oCmd
					sql = New StringBuilder
					sql.Append("DELETE FROM OBSERVACOES ")
					sql.Append("WHERE	COD_OBS = @COD_OBS ")
					' A note with no key makes .Value throw. The general Catch reports that as a
					' removal error. A key that matches no row deletes nothing and raises no
					' error.
					.Parameters.AddWithValue("@COD_OBS", obj._CodObs.Value)

					.CommandText = sql.ToString
					.ExecuteNonQuery()
				End With
			End Using

			If Not bTransExterna Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch excecao As SqlException
			' 547 is a constraint conflict: other rows still reference this note.
			If excecao.Number = SQL_POSSUI_DEPENDENCIAS Then 'Conflito de chave estrangeira
				ExcecaoTratada = New ApplicationException( _
					String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabOBSERVACOESSingular")), excecao)
			Else
				ExcecaoTratada = New ApplicationException( _
					String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabOBSERVACOESSingular")), excecao)
			End If
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch excecao As Exception
			ExcecaoTratada = New ApplicationException( _
				String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabOBSERVACOESSingular")), excecao)
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		If Not bTransExterna Then
			DBControl.ReleaseDBConnection(conn)
		End If

		If Not ExcecaoTratada Is Nothing Then
			Throw ExcecaoTratada
		End If

	End Sub

#End Region

#Region " Carrega Vários "

	''' <summary>
	''' Carrega uma lista de observações e as retorna em um DataTable
	''' </summary>
	''' <param name="Filtro">
	'''	Filtros de carga. Passar Nothing para carregar a coleção completa e/ou Se todos os elementos
	'''	de filtro for nulo o resultado será o mesmo de passar Nothing no parâmetro chamado
	''' </param>
	''' <param name="nMaxReg">
	'''	Número máximo de elementos à serem retornados. Passar o valor 0 (Zero) para retornar todos
	'''	os elementos
	''' </param>
	''' <param name="Trans">
	'''	Transação corrente para executar o comando.
	'''	Passar Nothing (ou não passar o parâmetro) para uma transação automática. Apropriado para uma única chamada ao Banco de Dados
	'''	Passar um objeto SqlTransaction válido para transações explícitas. Apropriado para várias chamadas ao Banco de Dados dentro da mesma transação. Se o objeto não for válido uma exceção será disparada 
	''' </param>
	''' <checked>2-08-03-2005</checked>
	''' <returns>DataTable com o resultado da carga</returns>
    Public Overloads Shared Function CarregaDT(ByVal Filtro As FiltroObservacao, Optional ByVal nMaxReg As Integer = 0, _
			Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable

        Dim conn As SqlClient.SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim ExcecaoTratada As ApplicationException = Nothing
		Dim bWhere As Boolean = False
		' With no matching rows, an empty DataTable is returned.
		Dim dt As New DataTable

		If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(UseDB)
            Catch excecao As Exception
                Throw New ApplicationException( _
                    String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabOBSERVACOESSingular")), excecao)
            End Try
		Else
			conn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlCommand()

				sql = New StringBuilder
				sql.Append("SELECT	")
				' TOP is added only for positive nMaxReg; 0 or a negative number returns every
				' row. Combined with ORDER BY DATAHORA, TOP 10 yields the ten oldest notes.
				If nMaxReg > 0 Then
					sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				sql.Append("P.COD_OBS, ")
				sql.Append("P.COD_CHAMADO, ")
				sql.Append("P.DATAHORA, ")
				sql.Append("P.OBS, ")
				sql.Append("P.TIPO_OBSERVACAO, ")
				' USUARIO is the person's name, or the login when the user has no linked person.
				' The INNER JOIN drops notes whose COD_USUARIO matches no user, including a NULL
				' COD_USUARIO. FUNCAO is NULL without a person, and NOMEFUNCAO becomes '' instead.
				sql.Append("ISNULL(E.NOME, U.LOGIN) AS USUARIO, ")
				sql.Append("E.COD_FP as FUNCAO, ")
				sql.Append("ISNULL(FP.NOME_CURTO,'') as NOMEFUNCAO ")
				sql.Append("FROM	OBSERVACOES P ")
				sql.Append("     INNER JOIN USUARIOS U ON U.COD_USUARIO = P.COD_USUARIO ")
				sql.Append("     LEFT OUTER JOIN PESSOAS E ON E.COD_PESSOA = U.COD_PESSOA ")
				sql.Append("     LEFT OUTER JOIN FUNCOES_PROFISSIONAIS FP ON FP.COD_FP = E.COD_FP ")
				MontaFiltros(Filtro, sql, oCmd, bWhere)
				' ORDER BY must follow the WHERE clause that MontaFiltros appends.
				sql.Append("ORDER BY P.DATAHORA ")

				With oCmd
					.CommandText = sql.ToString
					.Connection = conn
					If Not Trans Is Nothing Then
						.Transaction = CType(Trans, SqlClient.SqlTransaction)
					End If

					dt = New DataTable
					Dim da As New SqlDataAdapter(oCmd)
					da.Fill(dt)
					da.Dispose()

				End With
			End Using

		Catch excecao As Exception
			ExcecaoTratada = New ApplicationException( _
				String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabOBSERVACOESSingular")), excecao)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(conn)
		End If

		If Not ExcecaoTratada Is Nothing Then
			Throw ExcecaoTratada
		End If

		Return dt

	End Function

	''' <summary>
	''' Carrega uma lista de objetos e os retorna como um Array preenchido
	''' </summary>
	''' <param name="Filtro">
	'''	Filtros de carga. Passar Nothing para carregar a coleção completa e/ou Se todos os elementos
	'''	de filtro for nulo o resultado será o mesmo de passar Nothing no parâmetro chamado
	''' </param>
	''' <param name="nMaxReg">
	'''	Número máximo de elementos à serem retornados. Passar o valor 0 (Zero) para retornar todos
	'''	os elementos
	''' </param>
	''' <param name="Trans">
	'''	Transação corrente para executar o comando.
	'''	Passar Nothing (ou não passar o parâmetro) para uma transação automática. Apropriado para uma única chamada ao Banco de Dados
	'''	Passar um objeto SqlTransaction válido para transações explícitas. Apropriado para várias chamadas ao Banco de Dados dentro da mesma transação. Se o objeto não for válido uma exceção será disparada 
	''' </param>
	''' <checked>2-08-03-2005</checked>
	''' <returns>Array de objetos Observacao com o resultado da carga</returns>
	Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroObservacao, Optional ByVal nMaxReg As Integer = 0, _
			Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOObservacao()

		Dim conn As SqlClient.SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim ExcecaoTratada As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
		Dim al As New ArrayList

        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(UseDB)
            Catch excecao As Exception
                Throw New ApplicationException( _
                    String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSSingular")), excecao)
            End Try
        Else
            conn = Trans.Connection
        End If

		Try
			Using oCmd As New SqlCommand()

				sql = New StringBuilder
				sql.Append(SqlSelect)
				If nMaxReg > 0 Then sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				MontaFiltros(Filtro, sql, oCmd, bWhere)

				With oCmd
					.CommandText = sql.ToString
					.Connection = conn
					If Not Trans Is Nothing Then
						.Transaction = CType(Trans, SqlClient.SqlTransaction)
					End If

					oDR = .ExecuteReader
					While oDR.Read
                        Dim obj As New BOObservacao

                        CarregaDR(oDR, obj)

						al.Add(obj)

					End While
                    oDR.Close() : oDR = Nothing

                End With
			End Using

		Catch excecao As Exception
			DBControl.FechaDataReader(oDR)
			ExcecaoTratada = New ApplicationException( _
				String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHAMADOSSingular")), excecao)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(conn)
		End If

		If Not ExcecaoTratada Is Nothing Then
			Throw ExcecaoTratada
		End If

		' The ArrayList is copied into a typed array; an empty result gives a zero-length array,
		' not Nothing.
		Return DirectCast(al.ToArray(GetType(BOObservacao)), BOObservacao())

	End Function

#End Region

End Class
