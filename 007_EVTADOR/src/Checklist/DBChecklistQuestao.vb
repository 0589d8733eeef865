' Loads, lists, saves and deletes rows of CHECKLIST_QUESTOES, copying them to and from
' BOChecklistQuestao objects. The single-row and array loads build their SQL from SqlSelect and
' fill objects through CarregaDR, the list methods append WHERE clauses through MontaFiltros, and
' Salva writes column values through ParametrosSqlCommand. Each public method takes an optional
' Trans: without it the method gets its own connection from DBControl and releases it before
' returning, and with it the method runs on Trans.Connection and leaves the connection and the
' transaction to the caller. Database errors are rethrown as ApplicationException with the
' original as inner exception, and optimistic concurrency rests on the INT-cast TSTAMP read here
' and compared by Salva.
Imports System.Text
Imports TeldeRex
Imports SyleNia
Namespace Checklist
Public Class DBChecklistQuestao

	''' <summary>
	''' Fills obj from the row whose COD_CHECKLIST_QUESTAO equals CodChecklistQuestao and returns
	''' True; when no row matches it returns False and leaves obj as it was. A failure after the
	''' connection is obtained is held in exc, so the connection is released first and only then is
	''' the error rethrown.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOChecklistQuestao, ByVal CodChecklistQuestao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim exc As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing

		Dim Ret As Boolean = False

		' Trans is late-bound, so whatever is passed must expose Connection and be accepted as the
		' command's Transaction below.
		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_QUESTOESSingular")), ex)
			End Try
		Else
			' The caller's connection is used as is and is not released here, as the check on
			' Trans at the end of the method shows.
			oConn = Trans.Connection
		End If
		Try
			sSQL = New StringBuilder
			sSQL.Append(SqlSelect)
			' SqlSelect ends with its FROM clause and a trailing space, so the WHERE can follow it
			' directly.
			sSQL.Append("WHERE  COD_CHECKLIST_QUESTAO = @COD_CHECKLIST_QUESTAO ")

			Using oCmd As New SqlClient.SqlCommand(sSQL.ToString, oConn)
				oCmd.Parameters.AddWithValue("@COD_CHECKLIST_QUESTAO", CodChecklistQuestao)
				If Trans IsNot Nothing Then
					' A command on a connection with a pending transaction must be enlisted in it,
					' so the caller's Trans is set on every command in this class.
					oCmd.Transaction = Trans
				End If

				dr = oCmd.ExecuteReader
				' Only the first row is read, since the lookup is by the question's code.
				If dr.Read Then
					Ret = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
			End Using
		Catch ex As Exception
			' The reader may still be open, or still Nothing if the command failed before
			' ExecuteReader; either way it is handed to DBControl.FechaDataReader before the error
			' is wrapped.
			DBControl.FechaDataReader(dr)
			exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_QUESTOESSingular")), ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If
		If exc IsNot Nothing Then
			Throw exc
		End If

		Return Ret
	End Function


	''' <summary>
	''' Same lookup as Carrega but matching NOME with equality rather than the LIKE used by
	''' MontaFiltros; if several rows share the name, only the first one the server returns is
	''' loaded. The Boolean result comes back boxed in the Object return type.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOChecklistQuestao, _
Nome As String, _
 Optional ByVal Trans As Object = Nothing) As Object
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim exc As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing

		Dim Ret As Boolean = False

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_QUESTOESSingular")), ex)
			End Try
		Else
			oConn = Trans.Connection
		End If
		Try
			Using oCmd As New SqlClient.SqlCommand()
				sSQL = New StringBuilder
				sSQL.Append(SqlSelect)
				sSQL.Append("WHERE  NOME = @NOME ")
				oCmd.Parameters.AddWithValue("@NOME", Nome)

				oCmd.CommandText = sSQL.ToString
				oCmd.Connection = oConn
				If Trans IsNot Nothing Then
					oCmd.Transaction = Trans
				End If

				dr = oCmd.ExecuteReader
				If dr.Read Then
					Ret = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
				' Clearing dr after Close means a later failure in the Using block hands Nothing,
				' not a closed reader, to FechaDataReader.
				dr = Nothing

			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_QUESTOESSingular")), ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If
		If exc IsNot Nothing Then
			Throw exc
		End If

		Return Ret
	End Function


	''' <summary>
	''' Fills oList with one ListItem per question, ordered by NOME, leaving out every code found in
	''' the Value of oExceptionList's items. Both lists are late-bound and must expose Items;
	''' oList.Items is cleared only after the query has run, so a failing query leaves the old items
	''' in place.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroChecklistQuestao, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim exc As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_QUESTOESSingular")), ex)
			End Try
		Else
			oConn = Trans.Connection
		End If
		Try
			Using oCmd As New SqlClient.SqlCommand()
				sSQL = New StringBuilder
				sSQL.Append("SELECT	")
				' nMaxReg of zero or less means no limit; for example nMaxReg = 20 gives SELECT
				' TOP 20 COD_CHECKLIST_QUESTAO, NOME.
				If nMaxReg > 0 Then
					sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString())
				End If
				sSQL.Append("COD_CHECKLIST_QUESTAO, NOME ")
				' The alias P is required because MontaFiltros qualifies its columns as P.ATIVO,
				' P.NOME and so on.
				sSQL.Append("FROM	CHECKLIST_QUESTOES AS P ")
				MontaFiltros(Filtro, sSQL, oCmd, bWhere)
				' bWhere, set by MontaFiltros when it wrote a WHERE, decides whether the exclusion
				' joins with WHERE or AND. An empty exception list adds no clause at all, so no
				' empty NOT IN () is produced.
				If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If bWhere = False Then
						sSQL.Append(" WHERE ")
						bWhere = True
					Else
						sSQL.Append(" AND ")
					End If
					sSQL.Append(" COD_CHECKLIST_QUESTAO NOT IN ( ")
					Dim strItens As New StringBuilder
					Dim nItem As Integer = 0
					' Each excluded code becomes its own parameter; for two items the text becomes
					' NOT IN ( @Excecao0,@Excecao1 ), each parameter holding that item's Value.
					For Each oItem As ListItem In oExceptionList.Items
						If strItens.Length > 0 Then
							strItens.Append(",")
						End If
						strItens.Append("@Excecao" & nItem.ToString())
						oCmd.Parameters.AddWithValue("@Excecao" & nItem.ToString(), oItem.Value)
						nItem += 1
					Next
					sSQL.Append(strItens.ToString)
					sSQL.Append(" ) ")
				End If
				sSQL.Append("ORDER BY NOME ")

				oCmd.CommandText = sSQL.ToString
				oCmd.Connection = oConn
				If Trans IsNot Nothing Then
					oCmd.Transaction = Trans
				End If

				dr = oCmd.ExecuteReader
				oList.Items.Clear()
				While dr.Read
					' Columns are read by position, so the SELECT order COD_CHECKLIST_QUESTAO,
					' NOME must be kept: dr(1), the name, is passed first and dr(0), the code,
					' second.
					oList.Items.Add(New ListItem(CStr(dr(1)), CStr(dr(0))))
				End While
				dr.Close()
				dr = Nothing

			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCHECKLIST_QUESTOESSingular")), ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If
		If exc IsNot Nothing Then
			Throw exc
		End If
	End Sub


	''' <summary>
	''' Returns one BOChecklistQuestao for each row that passes Filtro, in the order the server
	''' returns them, since no ORDER BY is added. A Nothing filter loads the whole table, limited to
	''' nMaxReg rows when that is above zero; no rows give an empty array, not Nothing.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistQuestao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOChecklistQuestao()
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim exc As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim aList As New Collections.ArrayList
		Dim obj As BOChecklistQuestao

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_QUESTOESSingular")), ex)
			End Try
		Else
			oConn = Trans.Connection
		End If
		Try
			Using oCmd As New SqlClient.SqlCommand()
				sSQL = New StringBuilder
				sSQL.Append(SqlSelect)
				If nMaxReg > 0 Then
					' Replace acts on every SELECT in the builder, so it must run before
					' MontaFiltros, whose CodChecklistGrupo subquery also contains SELECT. Here it
					' turns the one SELECT of SqlSelect into, for nMaxReg = 50, SELECT TOP 50
					' followed by the column list.
					sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
				End If
				MontaFiltros(Filtro, sSQL, oCmd, bWhere)

				oCmd.CommandText = sSQL.ToString
				oCmd.Connection = oConn
				If Trans IsNot Nothing Then
					oCmd.Transaction = Trans
				End If

				dr = oCmd.ExecuteReader
				While dr.Read
					' A new object per row, so no two array entries share an instance.
					obj = New BOChecklistQuestao
					CarregaDR(dr, obj)
					aList.Add(obj)
				End While
				dr.Close()
				dr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabCHECKLIST_QUESTOESSingular")), ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If
		If exc IsNot Nothing Then
			Throw exc
		End If

		' ToArray with the element type builds a typed array, which CType can then cast to
		' BOChecklistQuestao().
		Return CType(aList.ToArray(GetType(BOChecklistQuestao)), BOChecklistQuestao())
	End Function


	'-------------------------------------------------------------------------------------------
	' [método auxiliar] Monta Filtros SQLCommand
	'-------------------------------------------------------------------------------------------
	' Data   : 03/11/2010
	'-------------------------------------------------------------------------------------------
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChecklistQuestao, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
		' Appends one condition for each filter value that is set and adds its parameter to oCmd.
		' bWhere is shared with the caller, so the first condition opens with WHERE and the rest
		' join with AND. A Nothing Filtro adds nothing and leaves bWhere untouched. For Ativo =
		' True and Nome = 'abc%' the text gains WHERE P.ATIVO = @Ativo AND P.NOME LIKE @Nome.
		If Filtro IsNot Nothing Then
			If Filtro.Ativo.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.ATIVO = @Ativo ")
				oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
			End If
			If Filtro.CodChecklistQuestao.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHECKLIST_QUESTAO = @CodChecklistQuestao ")
				oCmd.Parameters.AddWithValue("@CodChecklistQuestao", Filtro.CodChecklistQuestao.Value)
			End If
			' Nome goes to LIKE unchanged, so the caller supplies any % or _ wildcards; without
			' them the match is exact.
			If Filtro.Nome <> String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.NOME LIKE @Nome ")
				oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
			End If
			If Filtro.Timestamp.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' The Timestamp value is written into the SQL text rather than passed as a
				' parameter, and keeps rows whose INT-cast TSTAMP is greater than it.
				sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
			End If

			' Não tem coluna no banco

			If Filtro.CodChecklistGrupo.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' The group code is matched through CHECKLIST_QUESTOES_GRUPOS, so only questions
				' linked to that group pass, and the IN subquery yields each question once even if
				' it is linked several times.
				sb.Append("	P.COD_CHECKLIST_QUESTAO IN ( SELECT QG.COD_CHECKLIST_QUESTAO FROM CHECKLIST_QUESTOES_GRUPOS QG WHERE QG.COD_CHECKLIST_GRUPO = @CodChecklistGrupo) ")
				oCmd.Parameters.AddWithValue("@CodChecklistGrupo", Filtro.CodChecklistGrupo.Value)
			End If

		End If
	End Sub


	''' <summary>
	''' Builds the column list used by Carrega, CarregaAK1 and CarregaArray. It ends with the FROM
	''' clause, alias P and a trailing space, so callers append WHERE or filter text directly.
	''' CarregaDR reads these columns by name, so every column read there must be listed here.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New StringBuilder
		sb.Append("SELECT	ATIVO ")
		sb.Append("	,CASAS_DECIMAIS ")
		sb.Append("	,COD_CHECKLIST_QUESTAO ")
		sb.Append("	,LIMITE_CHARS ")
		sb.Append("	,NOME ")
		sb.Append("	,OBRIGATORIO ")
		sb.Append("	,REGRAS_TIPO ")
		sb.Append("	,TIPO_QUESTAO ")
		sb.Append("	,ULTIMO_VALOR ")
		sb.Append("	,VALOR_PADRAO ")
		' TSTAMP is cast to INT so it fits obj._Tstamp. Salva compares it as INT for the concurrency
		' check.
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM	CHECKLIST_QUESTOES P ")
		Return sb.ToString
	End Function


	''' <summary>
	''' Copies one reader row into obj's fields by column name, so the reader must come from a query
	''' built on SqlSelect. NULL becomes Nothing in nullable fields and String.Empty in NOME,
	''' REGRAS_TIPO and VALOR_PADRAO; ParametrosSqlCommand writes empty strings back as NULL, so the
	''' two mappings round-trip.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOChecklistQuestao)
		If Not oDR("ATIVO") Is DBNull.Value Then
			obj._Ativo = CType(oDR("ATIVO"), Boolean?)
		Else
			obj._Ativo = Nothing
		End If
		If Not oDR("CASAS_DECIMAIS") Is DBNull.Value Then
			obj._CasasDecimais = CType(oDR("CASAS_DECIMAIS"), Integer?)
		Else
			obj._CasasDecimais = Nothing
		End If
		If Not oDR("COD_CHECKLIST_QUESTAO") Is DBNull.Value Then
			obj._CodChecklistQuestao = CType(oDR("COD_CHECKLIST_QUESTAO"), Integer?)
		Else
			obj._CodChecklistQuestao = Nothing
		End If
		If Not oDR("LIMITE_CHARS") Is DBNull.Value Then
			obj._LimiteChars = CType(oDR("LIMITE_CHARS"), Integer?)
		Else
			obj._LimiteChars = Nothing
		End If
		If Not oDR("NOME") Is DBNull.Value Then
			obj._Nome = CType(oDR("NOME"), String)
		Else
			obj._Nome = String.Empty
		End If
		If Not oDR("OBRIGATORIO") Is DBNull.Value Then
			obj._Obrigatorio = CType(oDR("OBRIGATORIO"), Boolean?)
		Else
			obj._Obrigatorio = Nothing
		End If
		If Not oDR("REGRAS_TIPO") Is DBNull.Value Then
			obj._RegrasTipo = CType(oDR("REGRAS_TIPO"), String)
		Else
			obj._RegrasTipo = String.Empty
		End If
		If Not oDR("TIPO_QUESTAO") Is DBNull.Value Then
			obj._TipoQuestao = CType(oDR("TIPO_QUESTAO"), Integer?)
		Else
			obj._TipoQuestao = Nothing
		End If
		If Not oDR("ULTIMO_VALOR") Is DBNull.Value Then
			obj._UltimoValor = CType(oDR("ULTIMO_VALOR"), Boolean?)
		Else
			obj._UltimoValor = Nothing
		End If
		If Not oDR("VALOR_PADRAO") Is DBNull.Value Then
			obj._ValorPadrao = CType(oDR("VALOR_PADRAO"), String)
		Else
			obj._ValorPadrao = String.Empty
		End If
		' Reads the INT produced by the CAST in SqlSelect, the value Salva later sends as @TSTAMP.
		If Not oDR("TSTAMP") Is DBNull.Value Then
			obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
		Else
			obj._Tstamp = Nothing
		End If
	End Sub


	''' <summary>
	''' Inserts when obj has no id and updates otherwise. obj._Tstamp is refreshed after the
	''' write, so a later Salva of the same object compares against the value just saved.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOChecklistQuestao, Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim exc As ApplicationException = Nothing
		' bTransExterno records whether the caller owns the transaction, and with it who commits,
		' rolls back and releases the connection.
		Dim bTransExterno As Boolean
		Dim bInsert As Boolean

		If Trans Is Nothing Then
			bTransExterno = False
			Try
				oConn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_QUESTOESSingular")), ex)
			End Try
		Else
			bTransExterno = True
			oConn = Trans.Connection
		End If
		Try
			If bTransExterno = False Then
				' Without a caller's transaction, the write and the follow-up reads of identity
				' and TSTAMP share one local transaction, committed only after all of them
				' succeed.
				Trans = oConn.BeginTransaction
			End If

			Using oCmd As New SqlClient.SqlCommand()
				oCmd.Connection = oConn
				oCmd.Transaction = Trans

				sSQL = New StringBuilder
				With oCmd
					' A missing code selects INSERT; any code, even one with no matching row,
					' selects UPDATE, which then affects no row and ends in the WDadoAlteradoM
					' error.
					If Not obj._CodChecklistQuestao.HasValue Then
						bInsert = True

						' COD_CHECKLIST_QUESTAO and TSTAMP are left out of the INSERT; the code is
						' read back through @@IDENTITY and the stamp by the SELECT after it.
						sSQL.Append("INSERT INTO CHECKLIST_QUESTOES( ")
						sSQL.Append("	ATIVO ")
						sSQL.Append("	,CASAS_DECIMAIS ")
						sSQL.Append("	,LIMITE_CHARS ")
						sSQL.Append("	,NOME ")
						sSQL.Append("	,OBRIGATORIO ")
						sSQL.Append("	,REGRAS_TIPO ")
						sSQL.Append("	,TIPO_QUESTAO ")
						sSQL.Append("	,ULTIMO_VALOR ")
						sSQL.Append("	,VALOR_PADRAO ")
						sSQL.Append(") VALUES ( ")
						sSQL.Append("	@ATIVO ")
						sSQL.Append("	,@CASAS_DECIMAIS ")
						sSQL.Append("	,@LIMITE_CHARS ")
						sSQL.Append("	,@NOME ")
						sSQL.Append("	,@OBRIGATORIO ")
						sSQL.Append("	,@REGRAS_TIPO ")
						sSQL.Append("	,@TIPO_QUESTAO ")
						sSQL.Append("	,@ULTIMO_VALOR ")
						sSQL.Append("	,@VALOR_PADRAO ")
						sSQL.Append(") ")
					Else
						sSQL.Append("UPDATE CHECKLIST_QUESTOES SET ")
						sSQL.Append("	ATIVO = @ATIVO ")
						sSQL.Append("	,CASAS_DECIMAIS = @CASAS_DECIMAIS ")
						sSQL.Append("	,LIMITE_CHARS = @LIMITE_CHARS ")
						sSQL.Append("	,NOME = @NOME ")
						sSQL.Append("	,OBRIGATORIO = @OBRIGATORIO ")
						sSQL.Append("	,REGRAS_TIPO = @REGRAS_TIPO ")
						sSQL.Append("	,TIPO_QUESTAO = @TIPO_QUESTAO ")
						sSQL.Append("	,ULTIMO_VALOR = @ULTIMO_VALOR ")
						sSQL.Append("	,VALOR_PADRAO = @VALOR_PADRAO ")
						sSQL.Append("WHERE	COD_CHECKLIST_QUESTAO = @COD_CHECKLIST_QUESTAO ")
						' The row is updated only if its TSTAMP still equals the value read by
						' CarregaDR or by the last Salva, both as INT; the row's TSTAMP is cast to
						' INT for the comparison. If another writer changed or deleted the
						' row, no row is affected.
						sSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")

						oCmd.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If

					' @COD_CHECKLIST_QUESTAO is added there only when obj has a code, which is the
					' UPDATE case, so the INSERT never carries it.
					ParametrosSqlCommand(oCmd, obj)

					.CommandText = sSQL.ToString
					' Zero rows affected is treated as a concurrency conflict; the error is built
					' but not thrown here, so Finally and the Throw at the end of the method
					' handle it.
					If .ExecuteNonQuery = 0 Then
						exc = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCHECKLIST_QUESTOESSingular")))
						' When the caller supplied Trans, bTransExterno is True and this method
						' never commits, rolls back or releases. The caller owns the transaction
						' and must roll it back after the exception.
						If bTransExterno = False Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						' Exit Try skips the identity and TSTAMP reads and the commit and goes
						' straight to Finally; the Using still disposes the command.
						Exit Try
					End If

				End With

				If bInsert = True Then
					' Obtém o Identity
					oCmd.Parameters.Clear()
					' @@IDENTITY runs on the same connection and transaction as the INSERT, so it
					' returns the identity generated there.
					oCmd.CommandText = "SELECT @@IDENTITY"
					obj._CodChecklistQuestao = CInt(oCmd.ExecuteScalar)
				End If

				' The stamp is read back after both insert and update, so obj._Tstamp matches the
				' row as just written.
				oCmd.Parameters.Clear()
				oCmd.Parameters.AddWithValue("@COD_CHECKLIST_QUESTAO", obj._CodChecklistQuestao.Value)
				oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHECKLIST_QUESTOES WHERE COD_CHECKLIST_QUESTAO = @COD_CHECKLIST_QUESTAO"
				obj._Tstamp = CInt(oCmd.ExecuteScalar)
			End Using

			If bTransExterno = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlClient.SqlException
			' Both duplicate-key error numbers are reported as a repeated NOME, the only column
			' named in the message.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				exc = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCHECKLIST_QUESTOESSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmChecklistQuestaosColNOME"))), ex)
			Else
				exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_QUESTOESSingular")), ex)
			End If
			If bTransExterno = False AndAlso Trans IsNot Nothing Then
				' Rollback is skipped when the transaction has no connection left, as
				' SqlTransaction reports once it has already ended. Throwing from this Catch still
				' runs Finally, which resets a failed insert and releases the connection.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw exc
		Catch ex As Exception
			exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_QUESTOESSingular")), ex)
			If bTransExterno = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw exc
		Finally
			' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
			If bInsert AndAlso exc IsNot Nothing Then obj._CodChecklistQuestao = Nothing : obj._Tstamp = Nothing
			' Released only when the connection was obtained here; this runs on success, on the
			' zero-rows path and after the throws in both Catch blocks.
			If bTransExterno = False Then
				DBControl.ReleaseDBConnection(oConn)
			End If
		End Try
		' Only the zero-rows path reaches here with exc set, since both Catch blocks have already
		' thrown.
		If exc IsNot Nothing Then
			Throw exc
		End If
	End Sub


	''' <summary>
	''' Deletes the row with obj's code without checking TSTAMP or the affected row count, so
	''' deleting a row that is already gone succeeds silently. obj is left unchanged, still holding
	''' its code and stamp.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOChecklistQuestao, Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim exc As ApplicationException = Nothing
		Dim bTransExterno As Boolean

		If Trans Is Nothing Then
			bTransExterno = False
			Try
				oConn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_QUESTOESSingular")), ex)
			End Try
		Else
			bTransExterno = True
			oConn = Trans.Connection
		End If
		Try
			If bTransExterno = False Then
				Trans = oConn.BeginTransaction
			End If

			Using oCmd As New SqlClient.SqlCommand()
				oCmd.Connection = oConn
				oCmd.Transaction = Trans

				With oCmd
					sSQL = New StringBuilder
					sSQL.Append("DELETE FROM CHECKLIST_QUESTOES ")
					sSQL.Append("WHERE	COD_CHECKLIST_QUESTAO = @COD_CHECKLIST_QUESTAO ")
					' An obj with no code makes .Value throw inside the Try, which surfaces as the
					' generic removal error below.
					.Parameters.AddWithValue("@COD_CHECKLIST_QUESTAO", obj._CodChecklistQuestao.Value)

					.CommandText = sSQL.ToString
					.ExecuteNonQuery()
				End With
			End Using

			If bTransExterno = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlClient.SqlException
			' SQL_POSSUI_DEPENDENCIAS gets its own WErroDependenciaM message; any other SQL error
			' gets the generic removal message.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				exc = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCHECKLIST_QUESTOESSingular")), ex)
			Else
				exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHECKLIST_QUESTOESSingular")), ex)
			End If
			' Unlike Salva, these Catch blocks only record exc, so the connection is released
			' below before the error is thrown.
			If bTransExterno = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCHECKLIST_QUESTOESSingular")), ex)
			If bTransExterno = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		If bTransExterno = False Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If exc IsNot Nothing Then
			Throw exc
		End If
	End Sub

	''' <summary>
	''' Adds one parameter per column that Salva writes. A null value gets an explicitly typed
	''' parameter set to DBNull.Value, and an empty string in NOME, REGRAS_TIPO or VALOR_PADRAO is
	''' stored as NULL, the counterpart of CarregaDR turning NULL into String.Empty.
	''' </summary>
	Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOChecklistQuestao)
		With oCmd
			' Present only for objects that already have a code; the UPDATE's WHERE needs it and
			' the INSERT does not name it.
			If obj._CodChecklistQuestao.HasValue Then
				.Parameters.AddWithValue("@COD_CHECKLIST_QUESTAO", obj._CodChecklistQuestao.Value)
			End If
			If obj._Ativo.HasValue Then
				.Parameters.AddWithValue("@ATIVO", obj._Ativo)
			Else
				.Parameters.Add("@ATIVO", SqlDbType.Bit)
				.Parameters("@ATIVO").Value = DBNull.Value
			End If
			If obj._CasasDecimais.HasValue Then
				.Parameters.AddWithValue("@CASAS_DECIMAIS", obj._CasasDecimais.Value)
			Else
				.Parameters.Add("@CASAS_DECIMAIS", SqlDbType.Int)
				.Parameters("@CASAS_DECIMAIS").Value = DBNull.Value
			End If
			If obj._LimiteChars.HasValue Then
				.Parameters.AddWithValue("@LIMITE_CHARS", obj._LimiteChars.Value)
			Else
				.Parameters.Add("@LIMITE_CHARS", SqlDbType.Int)
				.Parameters("@LIMITE_CHARS").Value = DBNull.Value
			End If
			If obj._Nome <> String.Empty Then
				.Parameters.AddWithValue("@NOME", obj._Nome)
			Else
				.Parameters.Add("@NOME", SqlDbType.VarChar)
				.Parameters("@NOME").Value = DBNull.Value
			End If
			If obj._Obrigatorio.HasValue Then
				.Parameters.AddWithValue("@OBRIGATORIO", obj._Obrigatorio)
			Else
				.Parameters.Add("@OBRIGATORIO", SqlDbType.Bit)
				.Parameters("@OBRIGATORIO").Value = DBNull.Value
			End If
			If obj._RegrasTipo <> String.Empty Then
				.Parameters.AddWithValue("@REGRAS_TIPO", obj._RegrasTipo)
			Else
				.Parameters.Add("@REGRAS_TIPO", SqlDbType.VarChar)
				.Parameters("@REGRAS_TIPO").Value = DBNull.Value
			End If
			If obj._TipoQuestao.HasValue Then
				.Parameters.AddWithValue("@TIPO_QUESTAO", obj._TipoQuestao.Value)
			Else
				.Parameters.Add("@TIPO_QUESTAO", SqlDbType.Int)
				.Parameters("@TIPO_QUESTAO").Value = DBNull.Value
			End If
			If obj._UltimoValor.HasValue Then
				.Parameters.AddWithValue("@ULTIMO_VALOR", obj._UltimoValor)
			Else
				.Parameters.Add("@ULTIMO_VALOR", SqlDbType.Bit)
				.Parameters("@ULTIMO_VALOR").Value = DBNull.Value
			End If
			If obj._ValorPadrao <> String.Empty Then
				.Parameters.AddWithValue("@VALOR_PADRAO", obj._ValorPadrao)
			Else
				.Parameters.Add("@VALOR_PADRAO", SqlDbType.VarChar)
				.Parameters("@VALOR_PADRAO").Value = DBNull.Value
			End If
		End With
	End Sub

End Class
End Namespace
