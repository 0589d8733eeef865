' Maps rows of the GESTAO_AUTORIZACOES table to and from BOSAPHGestaoAutorizacao objects through
' ADO.NET. Carrega and CarregaArray both start from the query text of SqlSelect and fill objects
' through CarregaDR; CarregaArray also appends a WHERE clause that MontaFiltros builds from a
' filter object. Salva inserts or updates depending on whether the object already has a key, then
' reads back the row's timestamp and, for inserts, the new key; Remove deletes by key. Each of
' these four methods takes an optional Trans: when it is given, the work runs on that
' transaction's connection and committing and releasing stay with the caller. When it is absent,
' the method obtains its own connection from DBControl and releases it before returning; Salva and
' Remove also open and end their own transaction.
#Region "Imports"
Imports System
Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex
#End Region

Namespace SAPHGestao
''' <summary>
''' All members are Shared and the class keeps no fields, so every call receives its state through
''' its parameters and the object being loaded or saved.
''' </summary>
Public Class DBSAPHGestaoAutorizacao

	#Region "Carregar"
	''' <summary>
	''' Carrega um objeto BOSAPHGestaoAutorizacao do banco de dados 
	''' </summary>
	''' <param name="obj">Objeto que será carregado com os dados do banco de dados.</param>
    ''' <param name="CodGestaoAutorizacao">Identifica o registro no banco de dados.</param>
	Public Shared Function Carrega(ByRef obj As BOSAPHGestaoAutorizacao, ByVal CodGestaoAutorizacao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		' Returns True only when a row with the given key is found, and only then fills obj;
		' otherwise obj keeps its previous values. Any error is held in appEx until the connection
		' has been released, and is thrown afterwards.
		Dim oConn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim appEx As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bRet As Boolean = False
		' Without a caller transaction, the connection is chosen by the object's own CurrentDB.
		' With one, Trans is late-bound as Object and its Connection is reused so the read sees
		' the caller's uncommitted changes.
		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException("SAPHGestaoAutorizacao: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			oConn = Trans.Connection
		End If
		Try
			sb = New StringBuilder
			' SqlSelect ends with the table alias and a trailing space, so the WHERE text can be
			' appended directly.
			sb.Append(SqlSelect)
			sb.Append("WHERE  P.COD_GESTAO_AUTORIZACAO = @COD_GESTAO_AUTORIZACAO ")
			Using cmd As New SqlCommand(sb.ToString, oConn)
                cmd.Parameters.AddWithValue("@COD_GESTAO_AUTORIZACAO", CodGestaoAutorizacao)
				If Not Trans Is Nothing Then
					cmd.Transaction = Trans
				End If
				oDR = cmd.ExecuteReader
				' Only the first returned row is read.
				If oDR.Read Then
					bRet = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
			End Using
		Catch ex As Exception
			' On failure the reader may still be open, so it is closed before the connection is
			' released below.
			Call DBControl.FechaDataReader(oDR)
			appEx = New ApplicationException("Erro durante a carga do SAPHGestaoAutorizacao. ", ex)
		End Try
		' A connection that came from the caller's transaction is not released here; its owner
		' releases it.
		If Trans Is Nothing Then
			Call DBControl.ReleaseDBConnection(oConn)
		End If
		If Not appEx Is Nothing Then
			Throw appEx
		End If
		Return bRet
	End Function
	#End Region

	#Region "CarregarArray"
	''' <summary>
	''' Carrega uma coleção de objetos BOSAPHGestaoAutorizacao do banco de dados 
	''' </summary>
	''' <param name="Filtro">Objeto que define os filtros para o SELECT.</param>
	Overloads Shared Function CarregaArray(ByVal Filtro As FiltroSAPHGestaoAutorizacao _
									, Optional ByVal nMaxReg As Integer = 0 _
									, Optional ByVal Trans As Object = Nothing) As BOSAPHGestaoAutorizacao()
		' Returns every row matching the filter, or at most nMaxReg rows when nMaxReg is positive;
		' zero or a negative value means no limit.
		Dim oConn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim appEx As ApplicationException = Nothing
		Dim oCmd As SqlCommand
		Dim oDR As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim oArr As New ArrayList
		Dim obj As BOSAPHGestaoAutorizacao
		If Trans Is Nothing Then
			Try
				' Unlike Carrega, this method has no object from which to read CurrentDB, so
				' without a transaction it always connects to eDatabases.Producao.
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException("SAPHGestaoAutorizacao: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			oConn = Trans.Connection
		End If
		Try
			oCmd = New SqlCommand
			Try
				sb = New StringBuilder
				sb.Append(SqlSelect)
				If nMaxReg > 0 Then
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If
				' bWhere starts False, so the first active filter writes WHERE and every later one
				' writes AND; parameters are added to oCmd in the same pass.
				Call MontaFiltros(Filtro, sb, oCmd, bWhere)
				oCmd.CommandText = sb.ToString
				oCmd.Connection = oConn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				oDR = oCmd.ExecuteReader
				Do While oDR.Read
					obj = New BOSAPHGestaoAutorizacao
					Call CarregaDR(oDR, obj)
					oArr.Add(obj)
				Loop
				oDR.Close()
				oDR = Nothing
			Finally
				' The Finally disposes the command whether or not reading succeeded; the outer
				' Catch then deals with the reader.
				If Not oCmd Is Nothing Then oCmd.Dispose()
			End Try
		Catch ex As Exception
			' Errors while closing the reader are ignored so that the original exception is the
			' one wrapped and rethrown.
			Try
				If Not oDR Is Nothing Then
					oDR.Close()
					oDR = Nothing
				End If
			Catch
			End Try
			appEx = New ApplicationException("Erro durante a carga do array de SAPHGestaoAutorizacao. ", ex)
		End Try
		If Trans Is Nothing Then
			Call DBControl.ReleaseDBConnection(oConn)
		End If
		If Not appEx Is Nothing Then
			Throw appEx
		End If
		' When no rows match, the result is an empty array, not Nothing.
		Return CType(oArr.ToArray(GetType(BOSAPHGestaoAutorizacao)), BOSAPHGestaoAutorizacao())
	End Function

	''' <summary>Esta função monta a cláusula WHERE a ser executada pela instrução SELECT</summary>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroSAPHGestaoAutorizacao _
									, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand _
									, ByRef bWhere As Boolean)
		If Not Filtro Is Nothing Then
			
			If Filtro.CodGestaoAutorizacao.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_GESTAO_AUTORIZACAO = @CodGestaoAutorizacao ")
				oCmd.Parameters.AddWithValue("@CodGestaoAutorizacao", Filtro.CodGestaoAutorizacao.Value)
			End If
			If Filtro.CodUsuario.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
                sb.Append("	P.COD_USUARIO = @CodUsuario ")
                oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
			End If
            If Filtro.CodUsuarioAutorizador.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO_AUTORIZADOR = @CodUsuarioAutorizador ")
                oCmd.Parameters.AddWithValue("@CodUsuarioAutorizador", Filtro.CodUsuarioAutorizador.Value)
            End If
			' An exact Datahora can be set together with the DatahoraI and DatahoraF bounds; all
			' conditions are ANDed.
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
			' DatahoraI and DatahoraF are inclusive bounds and each may be used alone. Setting
			' both gives a closed range on DATAHORA.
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
            If Filtro.DatahoraAutorizacao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_AUTORIZACAO = @DataHoraAutorizacao ")
                oCmd.Parameters.AddWithValue("@DataHoraAutorizacao", Filtro.DatahoraAutorizacao.Value)
            End If
            ' The same inclusive-bound scheme applies to DATAHORA_AUTORIZACAO.
            If Filtro.DatahoraAutorizacaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_AUTORIZACAO >= @DataHoraAutorizacaoI ")
                oCmd.Parameters.AddWithValue("@DataHoraAutorizacaoI", Filtro.DatahoraAutorizacaoI.Value)
            End If
            If Filtro.DatahoraAutorizacaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_AUTORIZACAO <= @DataHoraAutorizacaoF ")
                oCmd.Parameters.AddWithValue("@DataHoraAutorizacaoF", Filtro.DatahoraAutorizacaoF.Value)
            End If
			' Nothing, empty and whitespace-only strings add no condition.
			If Not String.IsNullOrWhiteSpace(Filtro.DetalhesAutorizacao) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' The value switches the operator: "ABC%" or "A_C" are compared with LIKE, while
				' "ABC" uses equality. Because "_" also counts, a value containing a literal
				' underscore is matched as a pattern.
				If Filtro.DetalhesAutorizacao.Contains("%") Or Filtro.DetalhesAutorizacao.Contains("_") Then
					sb.Append("	P.DETALHES_AUTORIZACAO LIKE @DetalhesAutorizacao ")
				Else
					sb.Append("	P.DETALHES_AUTORIZACAO = @DetalhesAutorizacao ")
				End If
				oCmd.Parameters.AddWithValue("@DetalhesAutorizacao", Filtro.DetalhesAutorizacao)
            End If
            ' Same rule as DetalhesAutorizacao: a "%" or "_" in the value selects LIKE, otherwise
            ' equality.
            If Not String.IsNullOrWhiteSpace(Filtro.Instalacao) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                If Filtro.Instalacao.Contains("%") Or Filtro.Instalacao.Contains("_") Then
                    sb.Append("	P.INSTALACAO LIKE @Instalacao ")
                Else
                    sb.Append("	P.INSTALACAO = @Instalacao ")
                End If
                oCmd.Parameters.AddWithValue("@Instalacao", Filtro.Instalacao)
            End If
            If Filtro.Situacao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SITUACAO = @Situacao ")
                oCmd.Parameters.AddWithValue("@Situacao", Filtro.Situacao.Value)
            End If
        End If

    End Sub

    ''' <summary>Esta função monta a instrução SELECT básica a ser utilizada em CarregaArray</summary>
    Protected Shared Function SqlSelect() As String
		' The column names selected here are the ones CarregaDR reads by name, so any column added
		' or renamed must change in both places. The alias P is what the MontaFiltros conditions
		' refer to.
		Dim sb As New StringBuilder
		sb.Append("SELECT	COD_GESTAO_AUTORIZACAO ")
		sb.Append("	,COD_USUARIO ")
        sb.Append("	,COD_USUARIO_AUTORIZADOR ")
		sb.Append("	,DATAHORA ")
		sb.Append("	,DATAHORA_AUTORIZACAO ")
		sb.Append("	,DETALHES_AUTORIZACAO ")
		sb.Append("	,INSTALACAO ")
		sb.Append("	,SITUACAO ")
		' TSTAMP is cast to INT so it fits the object's Integer? field. Salva casts the column
		' to INT too for the comparison, so both casts must stay in step.
		sb.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM	GESTAO_AUTORIZACOES P ")
		Return sb.ToString
	End Function

	''' <summary>Esta função carrega o objeto BOSAPHGestaoAutorizacao com os dados do SELECT</summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOSAPHGestaoAutorizacao)
		' Each column is checked for DBNull before conversion. Nullable numbers and dates become
		' Nothing, while the two text columns become String.Empty instead of Nothing.
		If oDR.Item("COD_GESTAO_AUTORIZACAO") IsNot DBNull.Value Then
			obj._CodGestaoAutorizacao = CType(oDR.Item("COD_GESTAO_AUTORIZACAO"), Integer?)
		Else
			obj._CodGestaoAutorizacao = Nothing
		End If
		If oDR.Item("COD_USUARIO") IsNot DBNull.Value Then
			obj._CodUsuario = CType(oDR.Item("COD_USUARIO"), Integer?)
		Else
			obj._CodUsuario = Nothing
		End If
        If oDR.Item("COD_USUARIO_AUTORIZADOR") IsNot DBNull.Value Then
            obj._CodUsuarioAutorizador = CType(oDR.Item("COD_USUARIO_AUTORIZADOR"), Integer?)
        Else
            obj._CodUsuarioAutorizador = Nothing
        End If
		If oDR.Item("DATAHORA") IsNot DBNull.Value Then
			obj._Datahora = CType(oDR.Item("DATAHORA"), DateTime?)
		Else
			obj._Datahora = Nothing
		End If
		If oDR.Item("DATAHORA_AUTORIZACAO") IsNot DBNull.Value Then
			obj._DatahoraAutorizacao = CType(oDR.Item("DATAHORA_AUTORIZACAO"), DateTime?)
		Else
			obj._DatahoraAutorizacao = Nothing
		End If
		If oDR.Item("DETALHES_AUTORIZACAO") IsNot DBNull.Value Then
			obj._DetalhesAutorizacao = CType(oDR.Item("DETALHES_AUTORIZACAO"), String)
		Else
			obj._DetalhesAutorizacao = String.Empty
		End If
		If oDR.Item("INSTALACAO") IsNot DBNull.Value Then
			obj._Instalacao = CType(oDR.Item("INSTALACAO"), String)
		Else
			obj._Instalacao = String.Empty
		End If
		If oDR.Item("SITUACAO") IsNot DBNull.Value Then
			obj._Situacao = CType(oDR.Item("SITUACAO"), Integer?)
		Else
			obj._Situacao = Nothing
		End If
		If oDR.Item("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer?)
		Else
			obj._Tstamp = Nothing
		End If
	End Sub
	#End Region

	#Region "Salvar"
	''' <summary>
	''' Grava um objeto BOSAPHGestaoAutorizacao no banco de dados. 
	''' </summary>
	''' <param name="obj">BOSAPHGestaoAutorizacao que será gravado.</param>
	Public Shared Sub Salva(ByRef obj As BOSAPHGestaoAutorizacao, Optional ByVal Trans As Object = Nothing)
		' Saves obj as a new row when it has no key and as an update of its row otherwise. On
		' success obj holds the row's current timestamp and, after an insert, its new key.
		Dim oConn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oTrans As SqlTransaction = Nothing, appEx As ApplicationException = Nothing
		Dim bMasterTrans As Boolean
		If Trans Is Nothing Then
			bMasterTrans = False
			Try
				oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSAPHGestaoFilasHistoricoSingular")), ex)
			End Try
		Else
			bMasterTrans = True
			oConn = Trans.Connection
		End If
		' Recorded before any SQL runs, because a successful insert sets the key below; the
		' Finally uses this flag to tell a failed insert from a failed update.
		Dim bInsere As Boolean = Not obj._CodGestaoAutorizacao.HasValue
		Try
			' Without a caller transaction, the write and the read-backs that follow run in a
			' local transaction, so they are committed or rolled back together.
			If Not bMasterTrans Then Trans = oConn.BeginTransaction()
			Using cmd As New SqlCommand
				cmd.Connection = oConn
				cmd.Transaction = Trans
				sb = New StringBuilder
				With cmd
					' An object without a key is inserted and the key column is left for the
					' database to generate; an object with a key is updated.
					If Not obj._CodGestaoAutorizacao.HasValue Then
						sb.Append("INSERT INTO GESTAO_AUTORIZACOES( ")
						sb.Append("	COD_USUARIO ")
                        sb.Append("	,COD_USUARIO_AUTORIZADOR ")
						sb.Append("	,DATAHORA ")
						sb.Append("	,DATAHORA_AUTORIZACAO ")
						sb.Append("	,DETALHES_AUTORIZACAO ")
						sb.Append("	,INSTALACAO ")
						sb.Append("	,SITUACAO ")
						sb.Append(") VALUES ( ")
						sb.Append("	@COD_USUARIO ")
                        sb.Append("	,@COD_USUARIO_AUTORIZADOR ")
						sb.Append("	,@DATAHORA ")
						sb.Append("	,@DATAHORA_AUTORIZACAO ")
						sb.Append("	,@DETALHES_AUTORIZACAO ")
						sb.Append("	,@INSTALACAO ")
						sb.Append("	,@SITUACAO ")
						sb.Append(") ")
					Else
						sb.Append("UPDATE GESTAO_AUTORIZACOES SET ")
						sb.Append("	COD_USUARIO = @COD_USUARIO")
                        sb.Append("	,COD_USUARIO_AUTORIZADOR = @COD_USUARIO_AUTORIZADOR")
						sb.Append("	,DATAHORA = @DATAHORA ")
						sb.Append("	,DATAHORA_AUTORIZACAO = @DATAHORA_AUTORIZACAO ")
						sb.Append("	,DETALHES_AUTORIZACAO = @DETALHES_AUTORIZACAO ")
						sb.Append("	,INSTALACAO = @INSTALACAO ")
						sb.Append("	,SITUACAO = @SITUACAO ")
						sb.Append("WHERE	COD_GESTAO_AUTORIZACAO = @COD_GESTAO_AUTORIZACAO ")
						' Optimistic concurrency: the row is updated only if its TSTAMP still
						' matches, cast to INT, the value read by SqlSelect that the object
						' holds. If another user changed or deleted the row meanwhile, no row
						' matches and ExecuteNonQuery returns 0.
						sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@COD_GESTAO_AUTORIZACAO", obj._CodGestaoAutorizacao.Value)
						' An update needs a loaded timestamp; when _Tstamp has no value, .Value
						' throws and the error is wrapped by the general Catch.
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp.Value)
					End If
                    ' These parameters are shared by the INSERT and the UPDATE text, so they are
                    ' added after either branch.
                    DBControl.AdicionaParametro(.Parameters, obj._CodUsuario _
                                                , "@COD_USUARIO", SqlDbType.Int)
                    DBControl.AdicionaParametro(.Parameters, obj._CodUsuarioAutorizador _
                                                , "@COD_USUARIO_AUTORIZADOR", SqlDbType.Int)
                    DBControl.AdicionaParametro(.Parameters, obj._Datahora _
												, "@DATAHORA", SqlDbType.DateTime)
					DBControl.AdicionaParametro(.Parameters, obj._DatahoraAutorizacao _
												, "@DATAHORA_AUTORIZACAO", SqlDbType.DateTime)
					DBControl.AdicionaParametro(.Parameters, obj._DetalhesAutorizacao _
												, "@DETALHES_AUTORIZACAO", SqlDbType.VarChar)
					DBControl.AdicionaParametro(.Parameters, obj._Instalacao _
												, "@INSTALACAO", SqlDbType.VarChar)
					DBControl.AdicionaParametro(.Parameters, obj._Situacao _
												, "@SITUACAO", SqlDbType.Int)
					.CommandText = sb.ToString
					' For an update, zero affected rows means the timestamp or the row no longer
					' matches. The local transaction is rolled back, and Exit Try skips the
					' read-backs and the commit; appEx is thrown after the Finally has run.
					If .ExecuteNonQuery = 0 Then
						appEx = New ApplicationException("SAPHGestaoAutorizacao:Este registro foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
						If Not bMasterTrans Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
					' The new timestamp is read back on the same connection and transaction. After
					' an insert the key is not yet known, so @@IDENTITY supplies the row just
					' created.
					.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM GESTAO_AUTORIZACOES WHERE COD_GESTAO_AUTORIZACAO = " & If(obj._CodGestaoAutorizacao.HasValue, "@COD_GESTAO_AUTORIZACAO", "@@IDENTITY")
					obj._Tstamp = CInt(.ExecuteScalar)
				End With
				' Only for inserts: the parameters are cleared and the generated key is read into
				' the object, after the timestamp read-back above.
				If Not obj._CodGestaoAutorizacao.HasValue Then
					cmd.Parameters.Clear()
					cmd.CommandText = "SELECT @@IDENTITY"
					obj._CodGestaoAutorizacao = CInt(cmd.ExecuteScalar)
				End If
			End Using
			' Only a transaction opened by this method is committed here; a caller's transaction
			' is left open for the caller.
			If Not bMasterTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlException
			appEx = New ApplicationException("Erro durante a gravação em SAPHGestaoAutorizacao. ", ex)
			' Trans.Connection is checked first because a SqlTransaction that the server has
			' already ended reports no connection, and Rollback would then fail.
			If Not bMasterTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw appEx
		Catch ex As Exception
			appEx = New ApplicationException("Erro durante a gravação em SAPHGestaoAutorizacao. ", ex)
			If Not bMasterTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw appEx
		Finally
			' After a failed insert the key is reset to Nothing, so the object still counts as new
			' and the next Salva inserts again instead of updating.
			If bInsere AndAlso appEx IsNot Nothing Then obj._CodGestaoAutorizacao = Nothing
			' The connection is released here only when this method obtained it; on the caller's
			' transaction it stays open.
			If Not bMasterTrans Then DBControl.ReleaseDBConnection(oConn)
		End Try
		If Not appEx Is Nothing Then
			Throw appEx
		End If
	End Sub
	#End Region

	#Region "Remover"
	''' <summary>
	''' Remove o objeto BOSAPHGestaoAutorizacao do banco de dados. 
	''' </summary>
	''' <param name="obj">BOSAPHGestaoAutorizacao que será removido.</param>
	Public Shared Sub Remove(ByRef obj As BOSAPHGestaoAutorizacao, Optional ByVal Trans As Object = Nothing)
		' Deletes the row whose key is in obj; the key must be set, otherwise .Value throws and
		' the error is wrapped as a removal error. Any error is held in appEx and thrown after
		' cleanup.
		Dim oConn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oTrans As SqlTransaction = Nothing, appEx As ApplicationException = Nothing
		Dim bMasterTrans As Boolean
		If Trans Is Nothing Then
			bMasterTrans = False
			Try
				oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException("SAPHGestaoAutorizacao: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			bMasterTrans = True
			oConn = Trans.Connection
		End If
		Try
			' As in Salva, a local transaction is used only when the caller supplied none.
			If Not bMasterTrans Then Trans = oConn.BeginTransaction()
			Using cmd As New SqlCommand
				cmd.Connection = oConn
				cmd.Transaction = Trans
				With cmd
					sb = New StringBuilder
					sb.Append("DELETE FROM GESTAO_AUTORIZACOES ")
					sb.Append("WHERE	COD_GESTAO_AUTORIZACAO = @COD_GESTAO_AUTORIZACAO ")
					.Parameters.AddWithValue("@COD_GESTAO_AUTORIZACAO", obj._CodGestaoAutorizacao.Value)
					.CommandText = sb.ToString
					.ExecuteNonQuery()
				End With
			End Using
			If Not bMasterTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlException
			' A SqlException whose number equals SQL_POSSUI_DEPENDENCIAS gets a message saying
			' other records depend on this one; every other SQL error gets the generic removal
			' message.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				appEx = New ApplicationException("Este registro de SAPHGestaoFilasHistorico não pode ser removido porque outros objetos dependem dele.", ex)
			Else
				appEx = New ApplicationException("Erro durante a remoção de registro em SAPHGestaoFilasHistorico. ", ex)
			End If
			' Only a local transaction is rolled back; with a caller transaction the error is only
			' wrapped, and rolling back is left to the caller.
			If Not bMasterTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			appEx = New ApplicationException("Erro durante a remoção de registro em SAPHGestaoFilasHistorico. ", ex)
			If Not bMasterTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try
		' The connection is released before any error is rethrown, and only when this method
		' obtained it.
		If Not bMasterTrans Then DBControl.ReleaseDBConnection(oConn)
		If Not appEx Is Nothing Then
			Throw appEx
		End If
	End Sub

	#End Region

End Class
End Namespace
