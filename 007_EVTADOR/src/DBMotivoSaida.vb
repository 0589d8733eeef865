' Reads and writes MOTIVOS_SAIDA rows for BOMotivoSaida objects through SqlClient commands. Each
' public method either opens its own connection from DBControl and releases it at the end, or
' reuses the connection of a caller's transaction and leaves releasing it to the caller.
' Single-row loads and CarregaArray share SqlSelect for the column list and CarregaDR to copy a
' reader row into the object's fields, and list loads add their WHERE text through MontaFiltros.
' Salva and Remove run in a transaction they open themselves unless one is passed in. Every
' failure after connecting is wrapped in an ApplicationException and thrown only after cleanup.
Imports TeldeRex
Imports SyleNia

Public Class DBMotivoSaida
    Friend BOMotivoSaida As Object

	#Region "Métodos de Leitura - Carrega"
	'VERIFICAR INCLUSÃO DO CODIGO GRAVADO NO OBJETO AO CARREGAR PELA CHAVE ALTERNADA, A PEDIDO DO FRAMEWORK SYLENIA
	Public Shared Function Carrega(ByRef obj As BOMotivoSaida, _
		   ByVal CodMs As System.Int32, _
		  Optional ByVal Trans As Object = Nothing) As Boolean

		Dim cn As SqlClient.SqlConnection = Nothing
		Dim strSQL As System.Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bRet As Boolean = False

		' With no Trans, a connection is taken for the object's CurrentDB; a connection failure is
		' thrown at once, since nothing else is open yet.
		If (Trans Is Nothing) Then
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch e As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_SAIDASingular")), e)
			End Try
		Else
			' Trans is late-bound, and its Connection is reused so that the read runs inside the
			' caller's transaction and sees its uncommitted changes.
			cn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If

		Try
			strSQL = New System.Text.StringBuilder

			strSQL.Append(SqlSelect())
			strSQL.Append("WHERE  P.COD_MS = @COD_MS ")

			Using comando As New SqlClient.SqlCommand(strSQL.ToString, cn)
				comando.Parameters.AddWithValue("@COD_MS", CodMs)

				If Not (Trans Is Nothing) Then
					comando.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If

				dr = comando.ExecuteReader

				' Only the first row is read; bRet reports whether any row matched, and obj keeps
				' its old field values when none did.
				If (dr.Read) Then
					bRet = True
					CarregaDR(dr, obj)
				End If

				dr.Close()
			End Using

		Catch e As Exception
			' The error is kept in ex rather than thrown here, so the connection below is still
			' released before the exception leaves the method.
			DBControl.FechaDataReader(dr)
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabMOTIVOS_SAIDASingular")), e)
		End Try


		' Only a connection this method opened is released; one borrowed from Trans stays open for
		' the caller.
		If (Trans Is Nothing) Then DBControl.ReleaseDBConnection(cn)

		If Not ex Is Nothing Then Throw ex

		Return bRet
	End Function

	''' <summary>
	''' Same flow as Carrega but matches COD_PERFIL; with no declared return type the result is bRet
	''' returned as Object.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOMotivoSaida, _
		   ByVal CodPerfil As System.Nullable (Of System.Int32), _
		  Optional ByVal Trans As Object = Nothing)

		Dim cn As SqlClient.SqlConnection = Nothing
		Dim strSQL As System.Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bRet As Boolean = False

		If (Trans Is Nothing) Then
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch e As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_SAIDASingular")), e)
			End Try
		Else
			cn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If

		Try
			Using comando As New SqlClient.SqlCommand
				strSQL = New System.Text.StringBuilder

				strSQL.Append(SqlSelect())
				strSQL.Append("WHERE  P.COD_PERFIL = @COD_PERFIL ")
				' If CodPerfil has no value, reading Value throws inside the Try, so the caller
				' gets the load error rather than a query.
				comando.Parameters.AddWithValue("@COD_PERFIL", CodPerfil.Value)

				comando.CommandText = strSQL.ToString()
				comando.Connection = cn

				If Not (Trans Is Nothing) Then
					comando.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If

				dr = comando.ExecuteReader

				' When several rows share the profile, only the first returned is loaded, and the
				' query sets no order.
				If (dr.Read) Then
					bRet = True
					CarregaDR(dr, obj)
				End If

				dr.Close() : dr = Nothing
			End Using
		Catch e As Exception
			DBControl.FechaDataReader(dr)
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabMOTIVOS_SAIDASingular")), e)
		End Try
		If (Trans Is Nothing) Then DBControl.ReleaseDBConnection(cn)
		If Not ex Is Nothing Then Throw ex
		Return bRet
	End Function


	''' <summary>
	''' Fills oList.Items with one ListItem per row, text COD_PERFIL and value COD_MS, leaving out
	''' any COD_MS listed in oExceptionList.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
		   ByVal Filtro As FiltroMotivoSaida, _
		   ByVal oExceptionList As Object, _
		   Optional ByVal nMaxReg As Int32 = 0, _
		  Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)

		Dim cn As SqlClient.SqlConnection = Nothing
		Dim strSQL As System.Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		If (Trans Is Nothing) Then
			Try

				cn = DBControl.GetDBConnection(UseDB)
			Catch e As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_SAIDASingular")), e)
			End Try
		Else
			cn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If

		Try
			Using comando As New SqlClient.SqlCommand
				strSQL = New System.Text.StringBuilder

				strSQL.Append("SELECT	")
				' nMaxReg of zero or less means no limit; 50 gives "SELECT TOP 50 COD_MS,
				' COD_PERFIL".
				If (nMaxReg > 0) Then
					strSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				strSQL.Append("COD_MS, COD_PERFIL ")
				strSQL.Append("FROM	MOTIVOS_SAIDA AS P ")

				' MontaFiltros sets bWhere once it writes WHERE, which decides whether the
				' exclusion clause below starts with WHERE or AND.
				MontaFiltros(Filtro, strSQL, comando, bWhere)
				If (Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0) Then
					If (Not bWhere) Then
						strSQL.Append(" WHERE ")
						bWhere = True
					Else
						strSQL.Append(" AND ")
					End If
					strSQL.Append(" COD_MS NOT IN ( ")
					Dim objE As System.Text.StringBuilder = New System.Text.StringBuilder
					Dim nExc As Integer = 0

					' Each excluded value gets its own parameter: three items give "COD_MS NOT IN
					' ( @EXC0,@EXC1,@EXC2 )".
					For Each item As ListItem In oExceptionList.Items
						If (objE.Length > 0) Then objE.Append(",")
						objE.Append("@EXC" & nExc.ToString)
						comando.Parameters.AddWithValue("@EXC" & nExc.ToString, item.Value)
						nExc += 1
					Next

					strSQL.Append(objE.ToString())
					strSQL.Append(" ) ")
				End If

				' Sorts by the second selected column, COD_PERFIL.
				strSQL.Append("ORDER BY 2 ")


				comando.CommandText = strSQL.ToString()
				comando.Connection = cn

				If Not (Trans Is Nothing) Then
					comando.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If

				dr = comando.ExecuteReader

				' Items are cleared only after the query has run, so a failing query leaves the
				' previous list in place.
				oList.Items.Clear()
				Do While (dr.Read)
					oList.Items.Add(New ListItem(dr(1).ToString(), CStr(dr(0))))
				Loop

				dr.Close() : dr = Nothing
			End Using
		Catch e As Exception
			DBControl.FechaDataReader(dr)
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabMOTIVOS_SAIDAPlural")), e)
		End Try
		If (Trans Is Nothing) Then DBControl.ReleaseDBConnection(cn)
		If Not ex Is Nothing Then Throw ex
	End Sub
	#End Region

	#Region "Métodos de Leitura - Metodos Internos"
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroMotivoSaida, _
	   ByRef sb As System.Text.StringBuilder, _
	   ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
		If (Not Filtro Is Nothing) Then

			If (Filtro.CodMs.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_MS = @CodMs ")
				oCmd.Parameters.AddWithValue("@CodMs", Filtro.CodMs.Value)
			End If

			If (Filtro.CodMsI.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_MS >= @CodMsI ")
				oCmd.Parameters.AddWithValue("@CodMsI", Filtro.CodMsI.Value)
			End If

			If (Filtro.CodMsF.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_MS <= @CodMsF ")
				oCmd.Parameters.AddWithValue("@CodMsF", Filtro.CodMsF.Value)
			End If

			If (Filtro.CodPerfil.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_PERFIL = @CodPerfil ")
				oCmd.Parameters.AddWithValue("@CodPerfil", Filtro.CodPerfil.Value)
			End If

			If (Filtro.CodPerfilI.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_PERFIL >= @CodPerfilI ")
				oCmd.Parameters.AddWithValue("@CodPerfilI", Filtro.CodPerfilI.Value)
			End If

			If (Filtro.CodPerfilF.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_PERFIL <= @CodPerfilF ")
				oCmd.Parameters.AddWithValue("@CodPerfilF", Filtro.CodPerfilF.Value)
			End If

			' In VB a Nothing string equals String.Empty, so both skip this filter; the value is
			' used as the LIKE pattern as given, so any wildcards come from the caller.
			If (Filtro.Motivos <> String.Empty) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.MOTIVOS LIKE @Motivos ")
				oCmd.Parameters.AddWithValue("@Motivos", Filtro.Motivos)
			End If

			If (Filtro.CodUsuario.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' Keeps only rows whose profile is linked to the given user in USUARIOS_PERFIS.
				sb.Append("	P.COD_PERFIL IN (SELECT COD_PERFIL FROM USUARIOS_PERFIS WHERE COD_USUARIO = @CodUsuario) ")
				oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
			End If

		End If
	End Sub

	''' <summary>
	''' Returns the column list and FROM clause with alias P and a trailing space but no WHERE, so
	''' callers append conditions directly.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim strSQL As System.Text.StringBuilder = New System.Text.StringBuilder


		strSQL.Append("SELECT	COD_MS ")
		strSQL.Append("	,COD_PERFIL ")
		strSQL.Append("	,MOTIVOS ")
		' TSTAMP is read as INT to fit the Int32 _Tstamp. Salva casts the column to INT the same way
		' for its concurrency check.
		strSQL.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		strSQL.Append("FROM	MOTIVOS_SAIDA P ")

		Return strSQL.ToString
	End Function

	''' <summary>
	''' Reads columns by name; DBNull becomes Nothing for the integer fields and String.Empty for
	''' MOTIVOS, matching Salva, which writes an empty MOTIVOS as NULL.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOMotivoSaida)

		If (oDR("COD_MS") IsNot DBNull.Value) Then
			obj._CodMs = CType(oDR("COD_MS"), System.Nullable (Of System.Int32))
		Else
			obj._CodMs = Nothing
		End If

		If (oDR("COD_PERFIL") IsNot DBNull.Value) Then
			obj._CodPerfil = CType(oDR("COD_PERFIL"), System.Nullable (Of System.Int32))
		Else
			obj._CodPerfil = Nothing
		End If

		If (oDR("MOTIVOS") IsNot DBNull.Value) Then
			obj._Motivos = CType(oDR("MOTIVOS"), System.String)
		Else
			obj._Motivos = String.Empty
		End If

		If (oDR("TSTAMP") IsNot DBNull.Value) Then
			obj._Tstamp = CType(oDR("TSTAMP"), System.Nullable (Of System.Int32))
		Else
			obj._Tstamp = Nothing
		End If

	End Sub

	''' <summary>
	''' Builds one new BOMotivoSaida per matching row through CarregaDR and returns an empty array
	''' when nothing matches.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroMotivoSaida, _
		   Optional ByVal nMaxReg As Int32 = 0, _
		  Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOMotivoSaida()

		Dim cn As SqlClient.SqlConnection = Nothing
		Dim strSQL As System.Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim list As New ArrayList
		Dim obj As BOMotivoSaida

		If (Trans Is Nothing) Then
			Try
				cn = DBControl.GetDBConnection(UseDB)
			Catch e As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_SAIDASingular")), e)
			End Try
		Else
			cn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If

		Try
			Using comando As New SqlClient.SqlCommand
				strSQL = New System.Text.StringBuilder

				strSQL.Append(SqlSelect())

				If (nMaxReg > 0) Then
					strSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If

				MontaFiltros(Filtro, strSQL, comando, bWhere)

				comando.CommandText = strSQL.ToString()
				comando.Connection = cn

				If Not (Trans Is Nothing) Then
					comando.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If

				dr = comando.ExecuteReader

				Do While (dr.Read)
					obj = New BOMotivoSaida()
					CarregaDR(dr, obj)
					list.Add(obj)
				Loop

				dr.Close() : dr = Nothing
			End Using
		Catch e As Exception
			DBControl.FechaDataReader(dr)
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabMOTIVOS_SAIDASingular")), e)
		End Try
		If (Trans Is Nothing) Then DBControl.ReleaseDBConnection(cn)
		If Not ex Is Nothing Then Throw ex
		Return CType(list.ToArray(GetType(BOMotivoSaida)), BOMotivoSaida())
	End Function
	#End Region

	#Region "Métodos de Alteração - Salva, Remove"
	''' <summary>
	''' Inserts when _CodMs has no value, otherwise updates. bExternalTrans is True when the caller
	''' supplied Trans. In that case this method never commits, rolls back or releases the
	''' connection.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOMotivoSaida, _
		  Optional Trans As Object = Nothing)
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim strSQL As System.Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim bInc As Boolean
		Dim bExternalTrans As Boolean

		If (Trans Is Nothing) Then
			bExternalTrans = False
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch e As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_SAIDASingular")), e)
			End Try
		Else
			bExternalTrans = True
			cn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If


		Try
			If (Not bExternalTrans) Then
				' The transaction is opened here so the write and the TSTAMP read-back commit or
				' roll back together.
				Trans = cn.BeginTransaction
			End If


			Using comando As New SqlClient.SqlCommand
				comando.Connection = cn
				comando.Transaction = CType(Trans, SqlClient.SqlTransaction)
				strSQL = New System.Text.StringBuilder


				If Not obj._CodMs.HasValue Then
					bInc = True

					strSQL.Append("INSERT INTO MOTIVOS_SAIDA( ")
					strSQL.Append("	COD_PERFIL ")
					strSQL.Append("	,MOTIVOS ")
					strSQL.Append(") VALUES ( ")
					strSQL.Append("	@COD_PERFIL ")
					strSQL.Append("	,@MOTIVOS ")
					strSQL.Append(") ")
				Else
					strSQL.Append("UPDATE MOTIVOS_SAIDA SET ")

					strSQL.Append("	COD_PERFIL = @COD_PERFIL ")
					strSQL.Append("	,MOTIVOS = @MOTIVOS ")

					strSQL.Append("WHERE	COD_MS = @COD_MS ")
					comando.Parameters.AddWithValue("@COD_MS", obj._CodMs.Value)

					' Optimistic concurrency: the update matches only while the stored TSTAMP,
					' cast to INT, still equals the value held in obj.
					strSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
					comando.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
				End If

				If obj._CodPerfil.HasValue Then
					comando.Parameters.AddWithValue("@COD_PERFIL", obj._CodPerfil.Value)
				Else
					' A null value needs an explicitly typed parameter, since AddWithValue cannot
					' infer a SQL type from DBNull.
					comando.Parameters.Add("@COD_PERFIL", SqlDbType.Int)
					comando.Parameters("@COD_PERFIL").Value = DBNull.Value
				End If

				' An empty MOTIVOS, or Nothing, which VB treats as equal to String.Empty, is
				' stored as NULL.
				If obj._Motivos<> String.Empty Then
					comando.Parameters.AddWithValue("@MOTIVOS", obj._Motivos)
				Else
					comando.Parameters.Add("@MOTIVOS", SqlDbType.Text)
					comando.Parameters("@MOTIVOS").Value = DBNull.Value
				End If

				comando.CommandText = strSQL.ToString
				' Zero rows affected means the update found no row with that COD_MS and TSTAMP; ex
				' is set, the method's own transaction is rolled back, and Exit Try skips the
				' read-back and commit, while Finally still runs and ex is thrown at the end.
				If (comando.ExecuteNonQuery = 0) Then
					ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabMOTIVOS_SAIDASingular")))
					If (Not bExternalTrans) Then
						Trans.Rollback()
						Trans.Dispose() : Trans = Nothing
					End If
					Exit Try
				End If

				If (bInc) Then
					comando.Parameters.Clear()
					' Reads the identity value generated by the insert on this same connection and
					' stores it as the new key.
					comando.CommandText = "SELECT @@IDENTITY"
					obj._CodMs = CType(comando.ExecuteScalar, System.Int32)
				End If
				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value.
				comando.Parameters.Clear()
				comando.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM MOTIVOS_SAIDA WHERE COD_MS = @COD_MS"
				comando.Parameters.AddWithValue("@COD_MS", obj._CodMs.Value)
				obj._Tstamp = CInt(comando.ExecuteScalar())
			End Using

			If (Not bExternalTrans) Then
				Trans.Commit()
				Trans.Dispose() : Trans = Nothing
			End If

		Catch sqle As SqlClient.SqlException
			' Duplicate-key errors get a message saying that COD_PERFIL values may not repeat.
			If (sqle.Number = SQL_CHAVE_DUPLICADA Or sqle.Number = SQL_CHAVE_INDICE_DUPLICADA) Then
				ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabMOTIVOS_SAIDASingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmMotivosSaidasColCOD_PERFIL"))), sqle)
			Else
				ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabMOTIVOS_SAIDASingular")), sqle)
			End If
			If (Not bExternalTrans) AndAlso Trans IsNot Nothing Then
				' Once a transaction has ended, SqlTransaction.Connection returns Nothing, so this
				' check avoids rolling back a finished transaction.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose() : Trans = Nothing
			End If
			Throw ex
		Catch e As Exception
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabMOTIVOS_SAIDASingular")), e)
			If (Not bExternalTrans) AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose() : Trans = Nothing
			End If
			Throw ex
		Finally
			' A failed insert clears _CodMs so the next Salva inserts again instead of updating a
			' key that was rolled back.
			If bInc AndAlso ex IsNot Nothing Then obj._CodMs = Nothing
			If (Not bExternalTrans) Then
				DBControl.ReleaseDBConnection(cn)
			End If
		End Try

		If Not ex Is Nothing Then Throw ex
	End Sub

	''' <summary>
	''' Deletes by COD_MS with no TSTAMP check, and deleting zero rows is not treated as an error; a
	''' missing _CodMs throws inside the Try and surfaces as a removal error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOMotivoSaida, _
			  Optional Trans As Object = Nothing)
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim strSQL As System.Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim bExternalTrans As Boolean

		If (Trans Is Nothing) Then
			bExternalTrans = False
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch e As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_SAIDASingular")), e)
			End Try
		Else
			bExternalTrans = True
			cn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If

		Try
			If (Not bExternalTrans) Then
				Trans = cn.BeginTransaction
			End If

			Using comando As New SqlClient.SqlCommand
				comando.Connection = cn
				comando.Transaction = CType(Trans, SqlClient.SqlTransaction)
				With comando

					strSQL = New System.Text.StringBuilder
					strSQL.Append("DELETE FROM MOTIVOS_SAIDA ")
					strSQL.Append("WHERE	COD_MS = @COD_MS ")
					.Parameters.AddWithValue("@COD_MS", obj._CodMs.Value)

					.CommandText = strSQL.ToString

					.ExecuteNonQuery()

				End With
			End Using
			If (Not bExternalTrans) Then
				Trans.Commit()
				Trans.Dispose() : Trans = Nothing
			End If

		Catch sqle As SqlClient.SqlException
			' A dependency error number gets a message of its own; other SQL errors get the
			' general removal message.
			If (sqle.Number = SQL_POSSUI_DEPENDENCIAS) Then
				ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabMOTIVOS_SAIDASingular")), sqle)
			Else
				ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabMOTIVOS_SAIDASingular")), sqle)
			End If
			If (Not bExternalTrans) AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose() : Trans = Nothing
			End If
		Catch e As Exception
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabMOTIVOS_SAIDASingular")), e)
			If (Not bExternalTrans) AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose() : Trans = Nothing
			End If
		End Try

		' Runs after either catch, because these catches only record ex instead of throwing.
		If (Not bExternalTrans) Then DBControl.ReleaseDBConnection(cn)

		If Not ex Is Nothing Then Throw ex

	End Sub
	#End Region

End Class
