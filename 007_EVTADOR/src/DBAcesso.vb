' Reads and writes rows of the ACESSOS table for BOAcesso objects through SqlClient, and runs two
' aggregate queries that compare per-user counts of OPERACAO 1 and OPERACAO 2 rows. Each public
' method either opens its own connection with GetDBConnection and releases it at the end, or
' reuses the connection of a transaction passed in, leaving commit and release to the caller. The
' loaders share three helpers: SqlSelect for the column list, MontaFiltros for the WHERE clause
' and its parameters, and CarregaDR to copy one reader row into the object's underscore fields.
' Salva and Remove start and finish their own transaction when none is given. Failures are wrapped
' in ApplicationException and rethrown only after the connection has been released.
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.CompilerServices
Imports System
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports SAPHPBO.DBControl

Public Class DBAcesso
	Friend BOAcesso As Object
	''' <summary>
	''' Loads the one row whose COD_ACESSO equals CodAcesso into obj and returns True. When no row
	''' matches it returns False and leaves obj's fields as they were. obj.CurrentDB picks the
	''' database only when no transaction is passed.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOAcesso, ByVal CodAcesso As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim sqlcon As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim erro As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim lRet As Boolean = False
		If Trans Is Nothing Then
			Try
				sqlcon = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
			End Try
		Else
			' Trans is late-bound Object; with a caller's transaction its connection is reused, so
			' Trans must be a SqlTransaction for the cast below to succeed.
			sqlcon = CType(Trans.Connection, SqlConnection)
		End If
		Try
			sb = New StringBuilder
			' SqlSelect ends with "FROM ACESSOS P " and a trailing space, so the WHERE clause can
			' be appended directly.
			sb.Append(SqlSelect)
			sb.Append("WHERE  COD_ACESSO = @COD_ACESSO ")
			Using cmd As New SqlCommand(sb.ToString, sqlcon)
				cmd.Parameters.AddWithValue("@COD_ACESSO", CodAcesso)
				If Not Trans Is Nothing Then
					' SqlClient rejects a command on a connection with a pending transaction
					' unless the command carries that transaction.
					cmd.Transaction = DirectCast(Trans, SqlTransaction)
				End If
				dr = cmd.ExecuteReader()
				If dr.Read() Then
					lRet = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			' The error is stored rather than thrown, so the connection release below still runs
			' before it is raised.
			erro = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
		End Try
		' Only a connection this method opened is released; a caller's transaction connection
		' stays open for its later commands.
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(sqlcon)
		End If
		If Not erro Is Nothing Then
			Throw erro
		End If
		Return lRet
	End Function
	''' <summary>
	''' Appends one condition for each filter field that is set, starting with WHERE for the first
	''' and AND after it, and tracks which one is needed through the ByRef bWhere. Each condition
	''' adds its named parameter to oCmd. Nullable fields count as set when not Nothing, and string
	''' fields when not empty. A Nothing Filtro adds nothing, so every row matches. Callers pass
	''' False because their SQL carries no WHERE yet.
	''' </summary>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroAcesso, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		If Not Filtro Is Nothing Then
			If Not Filtro.CodPerfil Is Nothing Then
				' CodPerfil is resolved through a separate query: the profile's user links are
				' loaded and their user codes go into an IN list, so users 4 and 9 give
				' "P.COD_USUARIO IN (4,9)". That query is run without Trans.
				Dim oUsuariosPerfil As BOUsuarioPerfil() = BOUsuarioPerfil.CarregaArray(New FiltroUsuarioPerfil() With {
						.CodPerfil = Filtro.CodPerfil}, 0, Nothing)
				' x.CodUsuario.Value throws when a link has no user code.
				Dim oUsuarios As List(Of Integer) = oUsuariosPerfil.ToList.Select(Function(x) x.CodUsuario.Value).ToList
				' An empty profile, or a CodUsuario outside the profile, can match nothing. In
				' that case a false condition is appended and Return skips every remaining filter.
				If oUsuarios.Count = 0 OrElse (Filtro.CodUsuario IsNot Nothing AndAlso Not oUsuarios.Contains(Filtro.CodUsuario.Value)) Then
					sb.Append("WHERE 1=0")
					Return
				Else
					If bWhere = False Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					' The codes are Integer values joined straight into the text, so no parameters
					' are needed for the list.
					sb.Append(String.Format("	P.COD_USUARIO IN ({0})", String.Join(",", oUsuarios.ToArray)))
				End If
			End If
			If Not Filtro.CodAcesso Is Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_ACESSO = @CodAcesso ")
				oCmd.Parameters.AddWithValue("@CodAcesso", Filtro.CodAcesso.Value)
			End If
			If Not Filtro.CodAcessoI Is Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_ACESSO >= @CodAcessoI ")
				oCmd.Parameters.AddWithValue("@CodAcessoI", Filtro.CodAcessoI.Value)
			End If
			If Not Filtro.CodAcessoF Is Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_ACESSO <= @CodAcessoF ")
				oCmd.Parameters.AddWithValue("@CodAcessoF", Filtro.CodAcessoF.Value)
			End If
			If Not Filtro.CodUsuario Is Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO = @CodUsuario ")
				oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
			End If
			If Not Filtro.CodUsuarioI Is Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
				oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
			End If
			If Not Filtro.CodUsuarioF Is Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
				oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
			End If
			If Not Filtro.DataHora Is Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_HORA = @DataHora ")
				oCmd.Parameters.AddWithValue("@DataHora", Filtro.DataHora.Value)
			End If
			If Not Filtro.DataHoraI Is Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_HORA >= @DataHoraI ")
				oCmd.Parameters.AddWithValue("@DataHoraI", Filtro.DataHoraI.Value)
			End If
			If Not Filtro.DataHoraF Is Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_HORA <= @DataHoraF ")
				oCmd.Parameters.AddWithValue("@DataHoraF", Filtro.DataHoraF.Value)
			End If
			' In VB a Nothing string compares equal to String.Empty, so an unset Estacao adds no
			' filter. The value is bound as given to LIKE, so wildcards must already be in it.
			' Without one, only the whole text matches.
			If Filtro.Estacao <> String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.ESTACAO LIKE @Estacao ")
				oCmd.Parameters.AddWithValue("@Estacao", Filtro.Estacao)
			End If
			' Obs is handled like Estacao: an empty or Nothing value adds no filter, and any
			' wildcards must come with the value.
			If Filtro.Obs <> String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.OBS LIKE @Obs ")
				oCmd.Parameters.AddWithValue("@Obs", Filtro.Obs)
			End If
			' OPERACAO is filtered like the code fields: an exact value, an inclusive lower bound
			' and an inclusive upper bound.
			If Not Filtro.Operacao Is Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.OPERACAO = @Operacao ")
				oCmd.Parameters.AddWithValue("@Operacao", Filtro.Operacao.Value)
			End If
			If Not Filtro.OperacaoI Is Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.OPERACAO >= @OperacaoI ")
				oCmd.Parameters.AddWithValue("@OperacaoI", Filtro.OperacaoI.Value)
			End If
			If Not Filtro.OperacaoF Is Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.OPERACAO <= @OperacaoF ")
				oCmd.Parameters.AddWithValue("@OperacaoF", Filtro.OperacaoF.Value)
			End If
			If Filtro.NomeUsuario <> String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' The text searched is the query built so far. When it does not name PESSOAS P1,
				' as the CarregaArray select does not, the name is matched through a subquery.
				If Not (sb.ToString.ToUpper.Contains("PESSOAS P1") Or sb.ToString.ToUpper.Contains("PESSOAS AS P1")) Then
					sb.Append(" P.COD_USUARIO IN ( ")
					sb.Append("    SELECT   U.COD_USUARIO ")
					sb.Append("    FROM     USUARIOS U ")
					sb.Append("     INNER JOIN PESSOAS P1    ON U.COD_PESSOA = P1.COD_PESSOA  ")
					sb.Append(" WHERE   P1.NOME LIKE @NomeUsuario ) ")
				Else
					sb.Append("	P1.NOME LIKE @NomeUsuario ")
				End If

				' One @NomeUsuario parameter serves either form of the name condition.
				oCmd.Parameters.AddWithValue("@NomeUsuario", Filtro.NomeUsuario)
			End If
		End If
	End Sub
	''' <summary>
	''' Builds the column list that CarregaDR reads by name. The table alias P is what MontaFiltros'
	''' P. prefixes refer to. The text contains a single "SELECT", which CarregaArray relies on for
	''' its TOP replacement.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New StringBuilder
		sb.Append("SELECT	COD_ACESSO ")
		sb.Append("	,COD_USUARIO ")
		sb.Append("	,DATA_HORA ")
		sb.Append("	,ESTACAO ")
		sb.Append("	,OBS ")
		sb.Append("	,OPERACAO ")
		' TSTAMP is read as INT so it fits an Integer? field; Salva compares it as INT for
		' its concurrency check.
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM	ACESSOS P ")
		Return sb.ToString
	End Function
	''' <summary>
	''' Copies each column into obj's fields. DBNull becomes Nothing for nullable fields and
	''' String.Empty for text fields. A NULL and an empty text therefore look the same afterward,
	''' and Salva writes an empty text back as NULL. The reader must carry all seven columns named
	''' as SqlSelect names them.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOAcesso)
		If oDR("COD_ACESSO") IsNot DBNull.Value Then
			obj._CodAcesso = CType(oDR("COD_ACESSO"), Integer?)
		Else
			obj._CodAcesso = Nothing
		End If
		If oDR("COD_USUARIO") IsNot DBNull.Value Then
			obj._CodUsuario = CType(oDR("COD_USUARIO"), Integer?)
		Else
			obj._CodUsuario = Nothing
		End If
		If oDR("DATA_HORA") IsNot DBNull.Value Then
			obj._DataHora = CType(oDR("DATA_HORA"), DateTime?)
		Else
			obj._DataHora = Nothing
		End If
		If oDR("ESTACAO") IsNot DBNull.Value Then
			obj._Estacao = CType(oDR("ESTACAO"), String)
		Else
			obj._Estacao = String.Empty
		End If
		If oDR("OBS") IsNot DBNull.Value Then
			obj._Obs = CType(oDR("OBS"), String)
		Else
			obj._Obs = String.Empty
		End If
		If oDR("OPERACAO") IsNot DBNull.Value Then
			obj._Operacao = CType(oDR("OPERACAO"), Integer?)
		Else
			obj._Operacao = Nothing
		End If
		If oDR("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
		Else
			obj._Tstamp = Nothing
		End If
	End Sub
	''' <summary>
	''' Writes obj in one of three ways. With no key it inserts and reads back the new identity.
	''' With SaveAs and a key it inserts a row under that key. Otherwise it updates the row under
	''' the TSTAMP check. Everything runs in Trans, or in a transaction opened here and committed at
	''' the end. On success obj holds its key and, unless SaveAs is set, the stored stamp.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOAcesso, Optional ByVal Trans As Object = Nothing)
		Dim sqlcon As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim erro As ApplicationException = Nothing
		Dim lteminsert As Boolean
		Dim bTransExterna As Boolean
		If Trans Is Nothing Then
			bTransExterna = False
			Try
				sqlcon = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
			End Try
		Else
			bTransExterna = True
			sqlcon = CType(Trans.Connection, SqlConnection)
		End If
		Try
			If bTransExterna = False Then
				' A transaction is opened here so the write and the follow-up reads of identity
				' and stamp either all take effect or none do.
				Trans = sqlcon.BeginTransaction()
			End If
			Using cmd As New SqlCommand
				cmd.Connection = sqlcon
				cmd.Transaction = DirectCast(Trans, SqlTransaction)

				sb = New StringBuilder
				With cmd
					' And binds tighter than Or, so the test reads as "no key, or SaveAs with a
					' key". Key 7 without SaveAs updates row 7; key 7 with SaveAs inserts a row
					' keyed 7; no key inserts whatever SaveAs holds.
					If obj._CodAcesso Is Nothing Or obj.SaveAs And obj._CodAcesso IsNot Nothing Then
						lteminsert = True
						sb.Append("INSERT INTO ACESSOS( ")
						sb.Append("	COD_USUARIO ")
						sb.Append("	,DATA_HORA ")
						sb.Append("	,ESTACAO ")
						sb.Append("	,OBS ")
						sb.Append("	,OPERACAO ")
						sb.Append(") VALUES ( ")
						sb.Append("	@COD_USUARIO ")
						sb.Append("	,@DATA_HORA ")
						sb.Append("	,@ESTACAO ")
						sb.Append("	,@OBS ")
						sb.Append("	,@OPERACAO ")
						sb.Append(") ")
						If obj.SaveAs AndAlso obj._CodAcesso IsNot Nothing Then
							' lteminsert is cleared because the key is already known. No identity
							' is read back, and a failure does not clear the key.
							lteminsert = False
							' SaveAs with a key keeps the caller's key, so COD_ACESSO goes into the
							' column list right after DATA_HORA. The first Replace cannot touch the
							' VALUES list because there the text reads ",@DATA_HORA"; the second
							' adds the matching value in the same position. With no key SaveAs stays
							' a plain insert.
							sb.Replace(",DATA_HORA", ",DATA_HORA ,COD_ACESSO ")
							sb.Replace(",@DATA_HORA", ",@DATA_HORA ,@COD_ACESSO ")
						End If
					Else
						sb.Append("UPDATE ACESSOS SET ")
						sb.Append("	COD_USUARIO = @COD_USUARIO ")
						sb.Append("	,DATA_HORA = @DATA_HORA ")
						sb.Append("	,ESTACAO = @ESTACAO ")
						sb.Append("	,OBS = @OBS ")
						sb.Append("	,OPERACAO = @OPERACAO ")
						sb.Append("WHERE	COD_ACESSO = @COD_ACESSO ")
						' In this branch the key is always set, so .Value cannot fail here.
						.Parameters.AddWithValue("@COD_ACESSO", obj._CodAcesso.Value)
						' Optimistic concurrency: the row is changed only if its TSTAMP still
						' equals the value read in SqlSelect, which arrives as INT and is compared
						' with the row's stamp cast to INT here. If another writer changed the row first, no row
						' matches and the zero-row check below raises the changed-data error.
						sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If
					' The key parameter for a SaveAs insert is added here. The update branch has
					' already added its own, so no name is added twice.
					If obj.SaveAs AndAlso obj._CodAcesso IsNot Nothing Then
						.Parameters.AddWithValue("@COD_ACESSO", obj._CodAcesso.Value)
					End If
					' Every value column gets a parameter. A set value goes through AddWithValue;
					' an unset one is a typed parameter holding DBNull, so the column is written
					' as NULL.
					If obj._CodUsuario IsNot Nothing Then
						.Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
					Else
						.Parameters.Add("@COD_USUARIO", SqlDbType.Int)
						.Parameters("@COD_USUARIO").Value = DBNull.Value
					End If
					If obj._DataHora IsNot Nothing Then
						.Parameters.AddWithValue("@DATA_HORA", obj._DataHora.Value)
					Else
						.Parameters.Add("@DATA_HORA", SqlDbType.DateTime)
						.Parameters("@DATA_HORA").Value = DBNull.Value
					End If
					If obj._Estacao <> String.Empty Then
						.Parameters.AddWithValue("@ESTACAO", obj._Estacao)
					Else
						.Parameters.Add("@ESTACAO", SqlDbType.VarChar)
						.Parameters("@ESTACAO").Value = DBNull.Value
					End If
					If obj._Obs <> String.Empty Then
						.Parameters.AddWithValue("@OBS", obj._Obs)
					Else
						.Parameters.Add("@OBS", SqlDbType.VarChar)
						.Parameters("@OBS").Value = DBNull.Value
					End If
					If obj._Operacao IsNot Nothing Then
						.Parameters.AddWithValue("@OPERACAO", obj._Operacao.Value)
					Else
						.Parameters.Add("@OPERACAO", SqlDbType.Int)
						.Parameters("@OPERACAO").Value = DBNull.Value
					End If

					.CommandText = sb.ToString
					' Zero affected rows means the key is gone or its stamp changed. The error is
					' stored, an owned transaction is rolled back, and Exit Try skips the identity
					' and stamp reads and the commit. The error is raised at the end of the
					' method, after Finally has run.
					If .ExecuteNonQuery = 0 Then
						erro = New ApplicationException(String.Format(TeldeRex.ML.Valor("WDadoAlteradoM"), TeldeRex.ML.Valor("TabACESSOSSingular")))
						If bTransExterna = False Then
							Trans.Rollback
							Trans.Dispose
							Trans = Nothing
						End If
						Exit Try
					End If
				End With
				If lteminsert Then
					cmd.Parameters.Clear()
					' The command still runs on the same connection and transaction, so @@IDENTITY
					' returns the identity generated in this session by the insert just made.
					cmd.CommandText = "SELECT @@IDENTITY"
					obj._CodAcesso = CInt(cmd.ExecuteScalar)
				End If
				' The stored TSTAMP is read back in its INT form, so the next update of this
				' object compares against the current value. A SaveAs copy keeps its source's stamp.
				If Not obj.SaveAs Then
					cmd.Parameters.Clear()
					cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM ACESSOS WHERE COD_ACESSO = @COD_ACESSO"
					cmd.Parameters.AddWithValue("@COD_ACESSO", obj._CodAcesso.Value)
					' This read runs inside the same uncommitted transaction, so it sees the row
					' just written.
					obj._Tstamp = CInt(cmd.ExecuteScalar())
				End If
			End Using
			If bTransExterna = False Then
				Trans.Commit()
				Trans.Dispose
				Trans = Nothing
			End If
		Catch ex As SqlClient.SqlException
			' Duplicate-key error numbers give the "already registered" message; every other SQL
			' error gives the generic write message.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				erro = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroJaCadastradoM"), TeldeRex.ML.Valor("TabACESSOSSingular"), String.Empty), ex)
			Else
				erro = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
			End If
			If bTransExterna = False AndAlso Trans IsNot Nothing Then
				' Once a transaction is finished or its connection is lost,
				' SqlTransaction.Connection is Nothing and Rollback would throw, so rollback is
				' skipped in that case.
				If Trans.Connection IsNot Nothing Then Trans.Rollback
				Trans.Dispose
				Trans = Nothing
			End If
			' Throwing from Catch still runs Finally, which releases the connection first.
			Throw erro
		Catch ex As Exception
			erro = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
			If bTransExterna = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback
				Trans.Dispose
				Trans = Nothing
			End If
			Throw erro
		Finally
			' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
			If lteminsert AndAlso erro IsNot Nothing Then obj._CodAcesso = Nothing : obj._Tstamp = Nothing
			' Finally runs on every exit path, including the throws above, so an owned connection
			' is always released.
			If bTransExterna = False Then
				DBControl.ReleaseDBConnection(sqlcon)
			End If
		End Try
		' Reached only through the zero-rows path, which stores the error and leaves the Try with
		' Exit Try.
		If Not erro Is Nothing Then Throw erro

	End Sub
	''' <summary>
	''' Deletes the row keyed by obj._CodAcesso, in the caller's transaction or in one opened and
	''' committed here. There is no TSTAMP check, and a missing row is not an error because the
	''' affected count is ignored. A Nothing key makes .Value throw inside the Try, which rolls back
	''' and reports a removal error. obj itself is left unchanged.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOAcesso, Optional ByVal Trans As Object = Nothing)
		Dim sqlcon As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim erro As ApplicationException = Nothing
		Dim bTransExterna As Boolean
		If Trans Is Nothing Then
			bTransExterna = False
			Try
				sqlcon = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
			End Try
		Else
			bTransExterna = True
			sqlcon = CType(Trans.Connection, SqlConnection)
		End If
		Try
			If bTransExterna = False Then
				Trans = sqlcon.BeginTransaction()
			End If

			Using cmd As New SqlCommand
				cmd.Connection = sqlcon
				cmd.Transaction = DirectCast(Trans, SqlTransaction)
				With cmd
					sb = New StringBuilder
					sb.Append("DELETE FROM ACESSOS ")
					sb.Append("WHERE	COD_ACESSO = @COD_ACESSO ")
					.Parameters.AddWithValue("@COD_ACESSO", obj._CodAcesso.Value)
					.CommandText = sb.ToString
					.ExecuteNonQuery
				End With
			End Using
			If bTransExterna = False Then
				Trans.Commit()
				Trans.Dispose
				Trans = Nothing
			End If
		Catch ex As SqlClient.SqlException
			' An error number equal to SQL_POSSUI_DEPENDENCIAS gives the dependency message; every
			' other number gives the generic removal message.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				erro = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDependenciaM"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
			Else
				erro = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
			End If
			If bTransExterna = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback
				Trans.Dispose
				Trans = Nothing
			End If
		Catch ex As Exception
			erro = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
			If bTransExterna = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback
				Trans.Dispose
				Trans = Nothing
			End If

		End Try
		' Neither Catch throws, so control always reaches this release before the stored error is
		' raised.
		If bTransExterna = False Then
			DBControl.ReleaseDBConnection(sqlcon)
		End If
		If Not erro Is Nothing Then Throw erro
	End Sub

	''' <summary>
	''' Returns every matching row as a BOAcesso array, or an empty array when none match. With no
	''' transaction the database is chosen by UseDB, not by any object's CurrentDB. A positive
	''' nMaxReg caps the row count.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroAcesso, Optional nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As BOAcesso()
		Dim sqlcon As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim erro As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim lteminstru As Boolean = False
		Dim arrayRet As New ArrayList
		Dim obj As BOAcesso
		If Trans Is Nothing Then
			Try
				sqlcon = GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException("Acesso: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			sqlcon = CType(Trans.Connection, SqlConnection)
		End If

		Try
			Using cmd As New SqlCommand
				sb = New StringBuilder
				sb.Append(SqlSelect)
				' The TOP replacement runs before MontaFiltros, so the SELECT inside the
				' NomeUsuario subquery is not touched. nMaxReg 50 gives "SELECT TOP 50 COD_ACESSO
				' ...".
				If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))

				' lteminstru starts False because SqlSelect has no WHERE, so the first filter
				' opens one.
				MontaFiltros(Filtro, sb, cmd, lteminstru)

				' Without OrdemDecrescente no ORDER BY is added, so row order, and which rows TOP
				' keeps, are left to the server.
				If Not Filtro Is Nothing AndAlso Filtro.OrdemDecrescente Then
					sb.Append(" order by data_hora desc")
				End If
				cmd.CommandText = sb.ToString
				cmd.Connection = sqlcon
				If Not Trans Is Nothing Then
					cmd.Transaction = DirectCast(Trans, SqlTransaction)
				End If
				dr = cmd.ExecuteReader()
				While dr.Read
					' A new object is made for each row, so every element of the array is
					' independent.
					obj = New BOAcesso
					CarregaDR(dr, obj)
					arrayRet.Add(obj)
				End While
				dr.Close()
				dr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			erro = New ApplicationException("Erro durante a carga do array de Acesso. ", ex)
		End Try
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(sqlcon)
		End If
		If Not erro Is Nothing Then
			Throw erro
		End If
		' ArrayList.ToArray with a Type builds a typed BOAcesso array, empty when no rows were
		' read.
		Return CType(arrayRet.ToArray(GetType(BOAcesso)), BOAcesso())
	End Function
	''' <summary>
	''' Returns rows for display with COD_ACESSO, NOME, DATA_HORA, OPERACAO, ESTACAO and OBS. The
	''' user's name comes from joining USUARIOS and PESSOAS. Because the joins are inner, access
	''' rows with no matching user or person are left out. The same filters as CarregaArray apply,
	''' and a positive nMaxReg adds TOP.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroAcesso, Optional nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As DataTable
		Dim sqlcon As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim erro As ApplicationException = Nothing
		Dim lteminstru As Boolean = False

		Dim dt As New DataTable
		If Trans Is Nothing Then
			Try
				sqlcon = GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
			End Try
		Else
			sqlcon = CType(Trans.Connection, SqlConnection)
		End If

		Try
			Using cmd As New SqlCommand
				sb = New StringBuilder
				sb.Append("SELECT	")
				If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
				sb.Append("P.COD_ACESSO, ")
				sb.Append("P1.NOME, ")
				sb.Append("P.DATA_HORA, ")
				sb.Append("P.OPERACAO, ")
				sb.Append("P.ESTACAO, ")
				sb.Append("P.OBS ")
				sb.Append("FROM	ACESSOS P ")
				sb.Append("     INNER JOIN USUARIOS U       ON P.COD_USUARIO = U.COD_USUARIO ")
				' P1 is named here, so MontaFiltros matches a NomeUsuario filter on P1.NOME
				' directly instead of through its subquery.
				sb.Append("     INNER JOIN PESSOAS P1       ON U.COD_PESSOA = P1.COD_PESSOA ")
				MontaFiltros(Filtro, sb, cmd, lteminstru)
				If Not Filtro Is Nothing AndAlso Filtro.OrdemDecrescente Then
					' The ordinals refer to the select list: 3 is DATA_HORA and 2 is NOME. Rows
					' sort by time, newest first when OrdemDecrescente is set, with the name
					' breaking ties in ascending order.
					sb.Append("ORDER BY 3 DESC, 2 ")
				Else
					sb.Append("ORDER BY 3, 2 ")
				End If
				cmd.CommandText = sb.ToString
				cmd.Connection = sqlcon
				If Not Trans Is Nothing Then
					cmd.Transaction = DirectCast(Trans, SqlTransaction)
				End If
				dt = New DataTable
				Dim oDA As New SqlDataAdapter(cmd)
				oDA.Fill(dt)
				oDA.Dispose
			End Using
		Catch ex As Exception
			erro = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
		End Try
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(sqlcon)
		End If
		If Not erro Is Nothing Then
			Throw erro
		End If
		Return dt
	End Function


	''' <summary>
	''' For each user, subtracts the count of OPERACAO 2 rows from the count of OPERACAO 1 rows,
	''' optionally within one ESTACAO, and returns COD_USUARIO and DIFF. Only Filtro.Estacao is
	''' used, and Filtro is read without a Nothing check. With no transaction it always queries the
	''' production database.
	''' </summary>
	Public Shared Function DiferencaLogin(ByVal Filtro As FiltroAcesso, ByVal Trans As Object) As DataTable
		Dim sqlcon As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim erro As ApplicationException = Nothing

		Dim dt As New DataTable

		If Trans Is Nothing Then
			Try
				sqlcon = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
			End Try
		Else
			sqlcon = CType(Trans.Connection, SqlConnection)
		End If

		Try
			Using cmd As New SqlCommand
				sb = New StringBuilder
				' Example: a user with four OPERACAO 1 rows and three OPERACAO 2 rows gets DIFF 1
				' and is kept, while one with two of each gets 0 and is dropped. Users with only
				' OPERACAO 2 rows never appear, because X drives the LEFT JOIN.
				sb.Append("SELECT X.COD_USUARIO, X.T-ISNULL(Y.T, 0) AS DIFF ")
				sb.Append("  FROM ")
				sb.Append("       (SELECT COD_USUARIO, COUNT(*) AS T ")
				sb.Append("          FROM ACESSOS ")
				' Counts rows with OPERACAO 1 in X and OPERACAO 2 in Y (none is 0); only rows where the first
				' count exceeds the second are returned.
				sb.Append("         WHERE OPERACAO=1 ")
				' Here Estacao is compared with = rather than LIKE, so it must match exactly. Both
				' subqueries share the one @Estacao parameter added below.
				If Filtro.Estacao <> String.Empty Then sb.Append("           AND ESTACAO = @Estacao ")
				sb.Append("         GROUP BY COD_USUARIO) X LEFT JOIN ")
				sb.Append("       (SELECT COD_USUARIO, COUNT(*) AS T ")
				sb.Append("          FROM ACESSOS ")
				sb.Append("         WHERE OPERACAO=2 ")
				If Filtro.Estacao <> String.Empty Then sb.Append("           AND ESTACAO = @Estacao ")
				sb.Append("         GROUP BY COD_USUARIO) Y ON X.COD_USUARIO = Y.COD_USUARIO ")
				sb.Append("  WHERE X.T-ISNULL(Y.T, 0) > 0 ")
				If Filtro.Estacao <> String.Empty Then cmd.Parameters.AddWithValue("@Estacao", Filtro.Estacao)


				cmd.CommandText = sb.ToString
				cmd.Connection = sqlcon
				If Not Trans Is Nothing Then
					cmd.Transaction = DirectCast(Trans, SqlTransaction)
				End If
				dt = New DataTable
				Dim oDA As New SqlDataAdapter(cmd)
				oDA.Fill(dt)
				oDA.Dispose
			End Using
		Catch ex As Exception
			erro = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
		End Try
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(sqlcon)
		End If
		If Not erro Is Nothing Then
			Throw erro
		End If
		Return dt

	End Function

	''' <summary>
	''' Adds up the same per-user difference over all users and stations. There is no "&gt; 0"
	''' filter, so negative differences reduce the total. Users A with 2 and B with -1 give 1. With
	''' no transaction it always uses the production database.
	''' </summary>
	Public Shared Function UsuariosLogados(ByVal Trans As Object) As Integer

		Dim sqlcon As SqlConnection = Nothing
		Dim objret As Object = Nothing
		Dim sb As StringBuilder
		Dim erro As ApplicationException = Nothing
		If Trans Is Nothing Then
			Try
				sqlcon = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
			End Try
		Else
			sqlcon = CType(Trans.Connection, SqlConnection)
		End If

		Try
			Using cmd As New SqlCommand
				sb = New StringBuilder
				' SUM over COUNT values yields INT, which reaches .NET as Int32.
				sb.Append("SELECT SUM(X.T-ISNULL(Y.T, 0)) AS TOTAL ")
				sb.Append("  FROM ")
				sb.Append("       (SELECT COD_USUARIO, COUNT(*) AS T ")
				sb.Append("          FROM ACESSOS ")
				sb.Append("         WHERE OPERACAO=1 ")
				sb.Append("         GROUP BY COD_USUARIO) X LEFT JOIN ")
				sb.Append("       (SELECT COD_USUARIO, COUNT(*) AS T ")
				sb.Append("          FROM ACESSOS ")
				sb.Append("         WHERE OPERACAO=2 ")
				sb.Append("         GROUP BY COD_USUARIO) Y ON X.COD_USUARIO = Y.COD_USUARIO ")

				cmd.CommandText = sb.ToString
				cmd.Connection = sqlcon
				If Not Trans Is Nothing Then
					cmd.Transaction = DirectCast(Trans, SqlTransaction)
				End If

				objret = cmd.ExecuteScalar

			End Using
		Catch ex As Exception
			erro = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
		End Try
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(sqlcon)
		End If
		If Not erro Is Nothing Then
			Throw erro
		End If

		' With no OPERACAO 1 rows, SUM returns NULL and ExecuteScalar gives DBNull, which fails
		' the Int32 type check, so 0 is returned.
		If Not objret Is Nothing AndAlso objret.GetType.Name = "Int32" Then
			Return CInt(objret)
		Else
			Return 0
		End If

	End Function


End Class
