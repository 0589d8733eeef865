' Reads and writes rows of the CHECKLIST_PERMISSOES_EQUIPES table and copies them into
' BOChecklistPermissaoEquipe objects; each row links a checklist group and permission to an
' optional team type. Every public method either uses the connection of a transaction passed in as
' Trans or takes its own connection from DBControl. It then builds parameterized SQL with a
' StringBuilder and wraps failures in an ApplicationException whose message comes from ML.Valor.
' Reads share SqlSelect for the column list and CarregaDR for mapping, and filtered reads append
' conditions through MontaFiltros. Salva and Remove open and commit their own transaction only
' when none is passed in, and Salva uses TSTAMP, read as INT, to refuse to update a row changed
' since it was loaded.
Option Explicit On

Imports System.Text
Imports TeldeRex

Namespace Checklist
''' <summary>
''' All members are Shared and the class keeps no state between calls, so each call carries its own
''' connection or transaction.
''' </summary>
Public Class DBChecklistPermissaoEquipe

	''' <summary>
	''' Loads the row with the given code into obj and returns True; when no row matches it returns
	''' False and leaves obj as it was. A passed Trans must be a SqlTransaction, because its
	''' Connection is used and the command is enlisted in it.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOChecklistPermissaoEquipe, ByVal CodChecklistPermissaoEquipe As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim er As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bEncontrou As Boolean = False

		'Abre a conexão com o banco de dados
		If Trans Is Nothing Then
			Try
				' A failure to obtain a connection is thrown at once, before any query runs, so
				' there is nothing to release yet.
				cn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_PERMISSOES_EQUIPESSingular")), ex)
			End Try
		Else
			' Trans is declared as Object, so its Connection property is resolved at run time;
			' this line sits outside the Try, so a failure here is not wrapped.
			cn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If

		Try

			sb = New StringBuilder
			sb.Append(SqlSelect())
			sb.Append("WHERE  COD_CHECKLIST_PERMISSAO_EQUIPE = @COD_CHECKLIST_PERMISSAO_EQUIPE ")

			Using cm As New SqlClient.SqlCommand(sb.ToString, cn)
				cm.Parameters.AddWithValue("@COD_CHECKLIST_PERMISSAO_EQUIPE", CodChecklistPermissaoEquipe)
				If Trans IsNot Nothing Then
					cm.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If
				dr = cm.ExecuteReader
				' Only the first matching row is read; any further rows are ignored.
				If dr.Read() Then
					bEncontrou = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
			End Using

		Catch ex As Exception
			' Errors are held in er instead of being thrown, so a connection this method opened is
			' released before the exception leaves. The reader is passed to
			' DBControl.FechaDataReader because the failure may have left it open.
			DBControl.FechaDataReader(dr)
			er = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_PERMISSOES_EQUIPESSingular")), ex)
		End Try

		'Fecha a conexao com o banco
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If

		'Dispara a excecao
		If er IsNot Nothing Then
			Throw er
		End If

		Return bEncontrou

	End Function

	''' <summary>
	''' Finds the row for one group, permission and team-type combination, the same three values
	''' Salva names in its duplicate-key message. Loads that row into obj and returns True when it
	''' is found.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOChecklistPermissaoEquipe, ByVal CodChecklistGrupo As Integer, ByVal CodChecklistPermissao As Integer, ByVal CodTipoEquipe As Integer?, Optional ByVal Trans As Object = Nothing)

		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim er As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bEncontrou As Boolean = False

		'Abre a conexão com o banco de dados
		If Trans Is Nothing Then
			Try
				cn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_PERMISSOES_EQUIPESSingular")), ex)
			End Try
		Else
			cn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If

		Try

			Using cm As New SqlClient.SqlCommand
				sb = New StringBuilder
				sb.Append(SqlSelect())
				sb.Append("WHERE  COD_CHECKLIST_GRUPO = @CodChecklistGrupo ")
				cm.Parameters.AddWithValue("@CodChecklistGrupo", CodChecklistGrupo)

				sb.Append("AND  COD_CHECKLIST_PERMISSAO = @CodChecklistPermissao ")
				cm.Parameters.AddWithValue("@CodChecklistPermissao", CodChecklistPermissao)

				' A missing team type must be matched with IS NULL, because a comparison with =
				' NULL is never true in SQL; e.g. CodTipoEquipe Nothing finds only rows whose
				' COD_TIPO_EQUIPE is NULL, not rows of every team type.
				If CodTipoEquipe.HasValue Then
					sb.Append("AND  COD_TIPO_EQUIPE = @CodTipoEquipe ")
					cm.Parameters.AddWithValue("@CodTipoEquipe", CodTipoEquipe)
				Else
					sb.Append("AND COD_TIPO_EQUIPE IS NULL ")
				End If

				cm.CommandText = sb.ToString
				cm.Connection = cn
				If Trans IsNot Nothing Then
					cm.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If
				dr = cm.ExecuteReader
				If dr.Read() Then
					bEncontrou = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
				dr = Nothing
			End Using

		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			er = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_PERMISSOES_EQUIPESSingular")), ex)
		End Try

		'Fecha a conexao com o banco
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If

		'Dispara a excecao
		If er IsNot Nothing Then Throw er

		Return bEncontrou

	End Function

	''' <summary>
	''' Fills oList.Items with one entry per matching row and leaves out the codes listed in
	''' oExceptionList. oList and oExceptionList are late-bound: each needs an Items collection, and
	''' each exception item must be a SyleNia.ListItem whose Value is a code to skip.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroChecklistPermissaoEquipe, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim er As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		'Abre a conexão com o banco de dados
		If Trans Is Nothing Then
			Try
				cn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_PERMISSOES_EQUIPESSingular")), ex)
			End Try
		Else
			cn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If

		Try

			Using cm As New SqlClient.SqlCommand
				sb = New StringBuilder
				sb.Append("SELECT	")
				' An nMaxReg of 0 or less adds no TOP clause; e.g. 50 gives SELECT TOP 50.
				If nMaxReg > 0 Then
					sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				' The loop below reads these columns by position: 0 is the row code, 1 the
				' permission name, 2 the team type and 3 the permission type. Reordering them
				' breaks both the loop and ORDER BY 2.
				sb.Append("P.COD_CHECKLIST_PERMISSAO_EQUIPE, P1.NOME, P.COD_TIPO_EQUIPE, P1.TIPO_PERMISSAO ")
				sb.Append("FROM	CHECKLIST_PERMISSOES_EQUIPES AS P ")
				sb.Append(" INNER JOIN CHECKLIST_PERMISSOES P1 ON P.COD_CHECKLIST_PERMISSAO = P1.COD_CHECKLIST_PERMISSAO ")
				' MontaFiltros writes conditions on alias P, which is defined just above. bWhere
				' comes back True if it wrote WHERE, so the exception list joins with AND instead.
				MontaFiltros(Filtro, sb, cm, bWhere)

				'ExceptionList
				If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If Not bWhere Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					' Each excluded code gets its own parameter; e.g. two items give NOT IN (
					' @Excecao0,@Excecao1 ). A Nothing or empty list adds no condition.
					sb.Append(" COD_CHECKLIST_PERMISSAO_EQUIPE NOT IN ( ")
					Dim oExceptSB As New StringBuilder
					Dim nExcecao As Integer = 0
					For Each litem As SyleNia.ListItem In oExceptionList.Items
						If oExceptSB.Length > 0 Then oExceptSB.Append(",")
						oExceptSB.Append("@Excecao" & nExcecao.ToString)
						cm.Parameters.AddWithValue("@Excecao" & nExcecao.ToString, litem.Value)
						nExcecao += 1
					Next
					sb.Append(oExceptSB.ToString)
					sb.Append(" ) ")
				End If

				' Sorts by the second selected column, the permission name.
				sb.Append("ORDER BY 2 ")
				cm.CommandText = sb.ToString
				cm.Connection = cn

				If Trans IsNot Nothing Then cm.Transaction = CType(Trans, SqlClient.SqlTransaction)

				dr = cm.ExecuteReader
				' The list is cleared only after the query has run, so a failing query leaves the
				' previous items in place.
				oList.Items.Clear()
                ' All team types are loaded once before the loop and then looked up in memory by
                ' code for each row.
                Dim listTipoEquipe As List(Of BOTipoEquipe) = BOTipoEquipe.CarregaArray(Nothing, 0, Nothing).ToList()
                Do While dr.Read

                    Dim NomeTipoEquipe As String = ""
                    If Not dr(2) Is DBNull.Value Then
                        NomeTipoEquipe = listTipoEquipe.FirstOrDefault(function(x) x.CodTipoEquipe = CInt(dr(2))).Nome
                    End If
                    ' The text follows "{0} {2}({1})". With permission name A, team type name B
                    ' and type text C it gives "A B(C)", and a row with no team type gives "A
                    ' (C)". The item value is the row code.
                    oList.Items.Add(New SyleNia.ListItem(String.Format("{0} {2}({1})", dr(1), BOChecklistTipoPermissao.Valor2Texto(CType(dr(3), eChecklistTipoPermissao)), NomeTipoEquipe), CStr(dr(0))))
                Loop
				dr.Close()
				dr = Nothing

			End Using

		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			er = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCHECKLIST_PERMISSOES_EQUIPESSingular")), ex)
		End Try

		'Fecha a conexao com o banco
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If

		'Dispara a excecao
		If er IsNot Nothing Then Throw er

	End Sub

	''' <summary>
	''' Returns every row matching Filtro, capped at nMaxReg when that is above 0. No match gives an
	''' empty array, not Nothing.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistPermissaoEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOChecklistPermissaoEquipe()

		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim er As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim oArray As New ArrayList
		Dim oItem As BOChecklistPermissaoEquipe

		'Abre a conexão com o banco de dados
		If Trans Is Nothing Then
			Try
				cn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_PERMISSOES_EQUIPESSingular")), ex)
			End Try
		Else
			cn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If

		Try

			Using cm As New SqlClient.SqlCommand
				sb = New StringBuilder
				sb.Append(SqlSelect())
				If nMaxReg > 0 Then
					' Replace changes every SELECT in the text; SqlSelect contains the word once,
					' so only its start becomes SELECT TOP n.
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If
				MontaFiltros(Filtro, sb, cm, bWhere)
				cm.CommandText = sb.ToString
				cm.Connection = cn
				If Trans IsNot Nothing Then
					cm.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If
				dr = cm.ExecuteReader
				Do While dr.Read
					oItem = New BOChecklistPermissaoEquipe
					CarregaDR(dr, oItem)
					oArray.Add(oItem)
				Loop
				dr.Close()
				dr = Nothing
			End Using

		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			er = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabCHECKLIST_PERMISSOES_EQUIPESSingular")), ex)
		End Try

		'Fecha a conexao com o banco
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If

		'Dispara a excecao
		If er IsNot Nothing Then Throw er

		Return CType(oArray.ToArray(GetType(BOChecklistPermissaoEquipe)), BOChecklistPermissaoEquipe())

	End Function

	''' <summary>
	''' Appends one condition for each filter property that has a value, in a fixed order joined
	''' with AND, and adds the matching parameter to oCmd. bWhere says on entry whether the text
	''' already has a WHERE and on return whether it has one now. A Nothing Filtro changes nothing,
	''' and every condition names alias P, so the query must define it.
	''' </summary>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChecklistPermissaoEquipe, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

		If Filtro Is Nothing Then Exit Sub

		If Filtro.CodChecklistGrupo IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_CHECKLIST_GRUPO = @CodChecklistGrupo ")
			oCmd.Parameters.AddWithValue("@CodChecklistGrupo", Filtro.CodChecklistGrupo.Value)
		End If

		If Filtro.CodChecklistPermissaoEquipe IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_CHECKLIST_PERMISSAO_EQUIPE = @CodChecklistPermissaoEquipe ")
			oCmd.Parameters.AddWithValue("@CodChecklistPermissaoEquipe", Filtro.CodChecklistPermissaoEquipe.Value)
		End If

		If Filtro.CodChecklistPermissao IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_CHECKLIST_PERMISSAO = @CodChecklistPermissao ")
			oCmd.Parameters.AddWithValue("@CodChecklistPermissao", Filtro.CodChecklistPermissao.Value)
		End If

		If Filtro.CodTipoEquipe IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_TIPO_EQUIPE = @CodTipoEquipe ")
			oCmd.Parameters.AddWithValue("@CodTipoEquipe", Filtro.CodTipoEquipe.Value)
		End If

		If Filtro.Timestamp IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			' Keeps rows whose stamp, in the same INT form SqlSelect returns, is greater than the
			' filter value.
			sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
		End If

	End Sub

	''' <summary>
	''' Builds the shared column list and FROM clause, with no WHERE, for Carrega, CarregaAK1 and
	''' CarregaArray. The table gets alias P for MontaFiltros, and the column names must match the
	''' ones CarregaDR reads.
	''' </summary>
	Protected Shared Function SqlSelect() As String

		Dim sb As New StringBuilder

		sb.Append("SELECT	COD_CHECKLIST_GRUPO ")
		sb.Append("	,COD_CHECKLIST_PERMISSAO_EQUIPE ")
		sb.Append("	,COD_CHECKLIST_PERMISSAO ")
		sb.Append("	,COD_TIPO_EQUIPE ")
		' TSTAMP is returned as an INT so it fits obj._Tstamp. Salva compares it in that INT form
		' for its change check.
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM	CHECKLIST_PERMISSOES_EQUIPES P ")

		Return sb.ToString

	End Function

	''' <summary>
	''' Copies the current reader row into obj by column name and turns each DBNull into Nothing.
	''' The reader must already be positioned on a row and must include all five SqlSelect columns.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOChecklistPermissaoEquipe)

		If oDR("COD_CHECKLIST_GRUPO") IsNot DBNull.Value Then
			obj._CodChecklistGrupo = CType(oDR("COD_CHECKLIST_GRUPO"), Integer)
		Else
			obj._CodChecklistGrupo = Nothing
		End If
		If oDR("COD_CHECKLIST_PERMISSAO_EQUIPE") IsNot DBNull.Value Then
			obj._CodChecklistPermissaoEquipe = CType(oDR("COD_CHECKLIST_PERMISSAO_EQUIPE"), Integer)
		Else
			obj._CodChecklistPermissaoEquipe = Nothing
		End If
		If oDR("COD_CHECKLIST_PERMISSAO") IsNot DBNull.Value Then
			obj._CodChecklistPermissao = CType(oDR("COD_CHECKLIST_PERMISSAO"), Integer)
		Else
			obj._CodChecklistPermissao = Nothing
		End If
		If oDR("COD_TIPO_EQUIPE") IsNot DBNull.Value Then
			obj._CodTipoEquipe = CType(oDR("COD_TIPO_EQUIPE"), Integer)
		Else
			obj._CodTipoEquipe = Nothing
		End If
		If oDR("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = CType(oDR("TSTAMP"), Integer)
		Else
			obj._Tstamp = Nothing
		End If
	End Sub

	''' <summary>
	''' Inserts obj when its code is Nothing and updates it otherwise, then refreshes obj's code and
	''' stamp from the database. An update that touches no row is reported as changed data, and a
	''' repeated combination is reported as already registered.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOChecklistPermissaoEquipe, Optional ByVal Trans As Object = Nothing)

		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim er As ApplicationException = Nothing
		Dim bTransExterna As Boolean
		Dim bInclusao As Boolean

		'Abre a conexão com o banco de dados
		If Trans Is Nothing Then
			bTransExterna = False
			Try
				cn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_PERMISSOES_EQUIPESSingular")), ex)
			End Try
		Else
			bTransExterna = True
			cn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If

		Try

			' bTransExterna is True when the caller passed a transaction. The caller then owns it, and
			' this method never commits, rolls back, disposes it or releases its connection.
			If Not bTransExterna Then Trans = cn.BeginTransaction()

			Using cm As New SqlClient.SqlCommand
				cm.Connection = cn
				cm.Transaction = CType(Trans, SqlClient.SqlTransaction)
				sb = New StringBuilder
				With cm
					' A Nothing code marks a new object. A successful insert fills the code, so a
					' second Salva of the same object runs as an update.
					If obj._CodChecklistPermissaoEquipe Is Nothing Then
						bInclusao = True
						sb.Append("INSERT INTO CHECKLIST_PERMISSOES_EQUIPES( ")
						sb.Append("	COD_CHECKLIST_GRUPO ")
						sb.Append("	,COD_CHECKLIST_PERMISSAO ")
						sb.Append("	,COD_TIPO_EQUIPE ")
						sb.Append(") VALUES ( ")
						sb.Append("	@COD_CHECKLIST_GRUPO ")
						sb.Append("	,@COD_CHECKLIST_PERMISSAO ")
						sb.Append("	,@COD_TIPO_EQUIPE ")
						sb.Append(") ")
					Else
						sb.Append("UPDATE CHECKLIST_PERMISSOES_EQUIPES SET ")
						sb.Append("	COD_CHECKLIST_GRUPO = @COD_CHECKLIST_GRUPO ")
						sb.Append("	,COD_CHECKLIST_PERMISSAO = @COD_CHECKLIST_PERMISSAO ")
						sb.Append("	,COD_TIPO_EQUIPE = @COD_TIPO_EQUIPE ")
						sb.Append("WHERE	COD_CHECKLIST_PERMISSAO_EQUIPE = @COD_CHECKLIST_PERMISSAO_EQUIPE ")
						' The update matches only while the stored TSTAMP still equals the value
						' read at load or by the last Salva, kept as an INT. If the row was changed or
						' deleted since then, no row matches and the check below reports a
						' conflict.
						sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						' obj._Tstamp holds the value set by CarregaDR or by the previous Salva of
						' this object.
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If

					' Runs for both branches. The code parameter is added only when the code
					' exists, which the update needs; the insert text never names it.
					ParametrosSqlCommand(cm, obj)

					.CommandText = sb.ToString
					' Exit Try skips the identity and stamp reads and the commit. The Finally
					' below still runs, and er is thrown after it.
					If .ExecuteNonQuery = 0 Then
						er = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCHECKLIST_PERMISSOES_EQUIPESSingular")))
						If Not bTransExterna Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If

					If bInclusao Then
						cm.Parameters.Clear()
						cm.CommandText = "SELECT @@IDENTITY"
						' @@IDENTITY is read on the same connection and transaction right after
						' the insert, giving the code the database just generated for the new row.
						obj._CodChecklistPermissaoEquipe = CType(cm.ExecuteScalar, Integer)
					End If

					' The stored TSTAMP is read back in the same INT form SqlSelect returns, so the
					' next update of this object compares against the current value.
					cm.Parameters.Clear()
					cm.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHECKLIST_PERMISSOES_EQUIPES WHERE COD_CHECKLIST_PERMISSAO_EQUIPE = @COD_CHECKLIST_PERMISSAO_EQUIPE"
					cm.Parameters.AddWithValue("@COD_CHECKLIST_PERMISSAO_EQUIPE", obj._CodChecklistPermissaoEquipe.Value)
					obj._Tstamp = CType(cm.ExecuteScalar, Integer)
				End With
			End Using

			If Not bTransExterna Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlClient.SqlException
			' Duplicate-key errors become a message saying that permission, group and team type
			' may not repeat; other SQL errors get the generic save message.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				er = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCHECKLIST_PERMISSOES_EQUIPESSingular"), String.Format("{0} {1},{2} e {3}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("TabCHECKLIST_PERMISSOESSingular"), ML.Valor("TabCHECKLIST_GRUPOSSingular"), ML.Valor("TabTIPOS_EQUIPESSingular"))), ex)
			Else
				er = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_PERMISSOES_EQUIPESSingular")), ex)
			End If
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				' A transaction whose Connection is Nothing has already been committed or rolled
				' back, so Rollback is called only while it is still pending.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw er
		Catch ex As Exception
			er = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_PERMISSOES_EQUIPESSingular")), ex)
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw er
		Finally
			' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
			If bInclusao AndAlso er IsNot Nothing Then obj._CodChecklistPermissaoEquipe = Nothing : obj._Tstamp = Nothing
			' Runs on success, on Exit Try and on a throw alike, and releases only a connection
			' this method opened.
			If Not bTransExterna Then DBControl.ReleaseDBConnection(cn)
		End Try

		'Dispara a excecao
		If er IsNot Nothing Then Throw er

	End Sub

	''' <summary>
	''' Deletes the row whose code is in obj, so obj must have a code; a Nothing code fails on
	''' .Value inside the Try and surfaces as a removal error. The number of deleted rows is not
	''' checked, so a row that no longer exists raises no error. obj's fields are left unchanged.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOChecklistPermissaoEquipe, Optional ByVal Trans As Object = Nothing)

		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim er As ApplicationException = Nothing
		Dim bTransExterna As Boolean

		'Abre a conexão com o banco de dados
		If Trans Is Nothing Then
			bTransExterna = False
			Try
				cn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_PERMISSOES_EQUIPESSingular")), ex)
			End Try
		Else
			bTransExterna = True
			cn = CType(Trans.Connection, SqlClient.SqlConnection)
		End If

		Try

			If Not bTransExterna Then Trans = cn.BeginTransaction()

			Using cm As New SqlClient.SqlCommand
				cm.Connection = cn
				cm.Transaction = CType(Trans, SqlClient.SqlTransaction)
				With cm
					sb = New StringBuilder
					sb.Append("DELETE FROM CHECKLIST_PERMISSOES_EQUIPES ")
					sb.Append("WHERE	COD_CHECKLIST_PERMISSAO_EQUIPE = @COD_CHECKLIST_PERMISSAO_EQUIPE ")
					.Parameters.AddWithValue("@COD_CHECKLIST_PERMISSAO_EQUIPE", obj._CodChecklistPermissaoEquipe.Value)
					.CommandText = sb.ToString
					.ExecuteNonQuery()
				End With
			End Using

			If Not bTransExterna Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlClient.SqlException
			' A delete refused because other rows depend on this one gets the dependency message;
			' any other SQL error gets the removal message.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				er = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCHECKLIST_PERMISSOES_EQUIPESSingular")), ex)
			Else
				er = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHECKLIST_PERMISSOES_EQUIPESSingular")), ex)
			End If
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			er = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCHECKLIST_PERMISSOES_EQUIPESSingular")), ex)
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		'Fecha a conexao com o banco
		If Not bTransExterna Then DBControl.ReleaseDBConnection(cn)

		'Dispara a excecao
		If er IsNot Nothing Then Throw er

	End Sub

	''' <summary>
	''' Adds the parameters Salva's INSERT and UPDATE text uses. A Nothing field becomes an Int
	''' parameter holding DBNull, so the column receives SQL NULL; a parameter left with a Nothing
	''' value would instead count as not supplied.
	''' </summary>
	Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOChecklistPermissaoEquipe)
		With oCmd
			If obj._CodChecklistPermissaoEquipe IsNot Nothing Then
				.Parameters.AddWithValue("@COD_CHECKLIST_PERMISSAO_EQUIPE", obj._CodChecklistPermissaoEquipe.Value)
			End If
			If obj._CodChecklistGrupo IsNot Nothing Then
				.Parameters.AddWithValue("@COD_CHECKLIST_GRUPO", obj._CodChecklistGrupo)
			Else
				.Parameters.Add("@COD_CHECKLIST_GRUPO", SqlDbType.Int)
				.Parameters("@COD_CHECKLIST_GRUPO").Value = DBNull.Value
			End If
			If obj._CodChecklistPermissao IsNot Nothing Then
				.Parameters.AddWithValue("@COD_CHECKLIST_PERMISSAO", obj._CodChecklistPermissao)
			Else
				.Parameters.Add("@COD_CHECKLIST_PERMISSAO", SqlDbType.Int)
				.Parameters("@COD_CHECKLIST_PERMISSAO").Value = DBNull.Value
			End If
			If obj._CodTipoEquipe IsNot Nothing Then
				.Parameters.AddWithValue("@COD_TIPO_EQUIPE", obj._CodTipoEquipe)
			Else
				.Parameters.Add("@COD_TIPO_EQUIPE", SqlDbType.Int)
				.Parameters("@COD_TIPO_EQUIPE").Value = DBNull.Value
			End If
		End With
	End Sub

End Class
End Namespace
