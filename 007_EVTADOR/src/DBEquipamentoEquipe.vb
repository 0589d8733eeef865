' Reads and writes rows of the EQUIPAMENTOS_EQUIPES table: single rows into a BOEquipamentoEquipe,
' filtered sets as an array, list items or a DataTable, plus insert, update and delete. Every
' public method shares one connection rule: without Trans it opens its own connection and releases
' it at the end; with Trans it borrows Trans.Connection and leaves it open for the caller. Reads
' share SqlSelect for the column list and CarregaDR for mapping, and filtered reads pass one
' command through MontaFiltros, which appends conditions and parameters to it. Salva and Remove
' repeat each change on a second EQUIPAMENTOS_EQUIPES table in the UserDW database, inside the
' same transaction. Failures are wrapped in ApplicationException.
Imports System.DateTime
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

Public Class DBEquipamentoEquipe
Inherits Object

	Friend BOEquipamentoEquipe As Object

	''' <summary>
	''' Loads the row whose COD_EQ_EQ equals CodEqEq into obj and returns True, or returns False and
	''' leaves obj unchanged when no row matches. The database comes from obj.CurrentDB, so obj must
	''' already exist before it is loaded.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOEquipamentoEquipe, ByVal CodEqEq As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sSQL As System.Text.StringBuilder
		Dim appEx As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bRet As Boolean = False
		If Trans Is Nothing Then
			Try
				oConn = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				' A connection failure is thrown at once because there is nothing yet to release.
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPAMENTOS_EQUIPESSingular")), ex)
			End Try
		Else
			' Trans is typed Object, so Connection and the later Transaction assignment are
			' resolved at run time; it must be an SqlTransaction whose connection is open.
			oConn = Trans.Connection
		End If
		Try
			sSQL = New StringBuilder
			sSQL.Append(SqlSelect)
			' SqlSelect ends with its FROM clause and has no WHERE, so the key condition can be
			' appended directly.
			sSQL.Append("WHERE  COD_EQ_EQ = @COD_EQ_EQ ")
			Using oCmd As New SqlClient.SqlCommand(sSQL.ToString, oConn)
				oCmd.Parameters.AddWithValue("@COD_EQ_EQ", CodEqEq)
				If Not Trans Is Nothing Then
					oCmd.Transaction = Trans
				End If
				dr = oCmd.ExecuteReader
				If dr.Read Then
					bRet = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
			End Using
		Catch ex As Exception
			' The error is kept in appEx instead of thrown here, so the connection below is still
			' released; it is thrown after that.
			FechaDataReader(dr)
			appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabEQUIPAMENTOS_EQUIPESSingular")), ex)
		End Try
		' The connection is released only when this method opened it; a borrowed connection
		' belongs to the caller's transaction.
		If Trans Is Nothing Then
			ReleaseDBConnection(oConn)
		End If
		If Not appEx Is Nothing Then
			Throw appEx
		End If
		Return bRet
	End Function


	''' <summary>
	''' Looks up by NOME, and by COD_EQUIPE when CodEquipe has a value. If several rows match,
	''' only the first row read is loaded. The result is a Boolean returned as Object.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOEquipamentoEquipe, ByVal CodEquipe As Nullable(Of Integer), ByVal Nome As String, Optional ByVal Trans As Object = Nothing) As Object
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sSQL As System.Text.StringBuilder
		Dim appEx As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bRet As Boolean = False
		If Trans Is Nothing Then
			Try
				oConn = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPAMENTOS_EQUIPESSingular")), ex)
			End Try
		Else
			oConn = Trans.Connection
		End If
		Try
			Using oCmd As New SqlClient.SqlCommand()
				sSQL = New StringBuilder
				sSQL.Append(SqlSelect)
				sSQL.Append("WHERE  NOME = @NOME ")
				' NOME is compared with =, unlike the Nome filter in MontaFiltros, which uses
				' LIKE.
				oCmd.Parameters.AddWithValue("@NOME", Nome)
				If CodEquipe.HasValue Then
					sSQL.Append("AND    COD_EQUIPE = @COD_EQUIPE ")
					oCmd.Parameters.AddWithValue("@COD_EQUIPE", CodEquipe.Value)
				End If
				' Parameters were added before the text was complete; SqlCommand binds them by
				' name, so the order does not matter.
				oCmd.CommandText = sSQL.ToString
				oCmd.Connection = oConn
				If Not Trans Is Nothing Then
					oCmd.Transaction = Trans
				End If
				dr = oCmd.ExecuteReader
				If dr.Read Then
					bRet = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
				dr = Nothing
			End Using
		Catch ex As Exception
			FechaDataReader(dr)
			appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabEQUIPAMENTOS_EQUIPESSingular")), ex)
		End Try
		If Trans Is Nothing Then
			ReleaseDBConnection(oConn)
		End If
		If Not appEx Is Nothing Then
			Throw appEx
		End If
		Return bRet
	End Function


	''' <summary>
	''' Fills oList.Items with one SyleNia.ListItem per row from the production database, keyed by
	''' COD_EQ_EQ and sorted by display text, leaving out every COD_EQ_EQ found in
	''' oExceptionList.Items. oList and oExceptionList are late-bound and must expose an Items
	''' collection; oExceptionList may be Nothing.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object,
				ByVal Filtro As FiltroEquipamentoEquipe,
				ByVal oExceptionList As Object,
				Optional ByVal nMaxReg As Integer = 0,
				Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sSQL As System.Text.StringBuilder
		Dim appEx As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		If Trans Is Nothing Then
			Try
				oConn = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPAMENTOS_EQUIPESSingular")), ex)
			End Try
		Else
			oConn = Trans.Connection
		End If
		Try
			' A missing filter becomes an empty one so Filtro.CodEquipe can be read below; an
			' empty filter adds no conditions.
			If Filtro Is Nothing Then Filtro = New FiltroEquipamentoEquipe
			Using oCmd As New SqlClient.SqlCommand()
				sSQL = New StringBuilder
				sSQL.Append("SELECT	")
				' Zero or a negative nMaxReg means no limit; 50 gives "SELECT TOP 50 ".
				If nMaxReg > 0 Then sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				' When the filter fixes one team, the text is the plain NOME; otherwise the team
				' name is joined on the left, so a row "Radio" in team "Norte" shows as
				' "Norte\Radio", and a row without a team uses the WSemEquipe text instead.
				If Filtro.CodEquipe.HasValue Then
					sSQL.Append("COD_EQ_EQ, NOME ")
					sSQL.Append("FROM	EQUIPAMENTOS_EQUIPES AS P ")
				Else
					' The text goes inside a quoted SQL literal, so single quotes are removed to
					' keep the literal closed.
					sSQL.AppendFormat("P.COD_EQ_EQ, ISNULL(E.NOME,'{0}') + '\' + P.NOME ", ML.Valor("WSemEquipe").Replace("'", ""))
					sSQL.Append("FROM	EQUIPAMENTOS_EQUIPES AS P ")
					sSQL.Append(" LEFT OUTER JOIN EQUIPES E    ON P.COD_EQUIPE = E.COD_EQUIPE ")
				End If
				' bWhere comes back set when MontaFiltros wrote a WHERE, so the exclusion clause
				' below knows whether to open with WHERE or AND.
				MontaFiltros(Filtro, sSQL, oCmd, bWhere)
				' An empty exception list is skipped because NOT IN with an empty list is not
				' valid SQL.
				If (Not oExceptionList Is Nothing) AndAlso (oExceptionList.Items.Count > 0) Then
					If Not bWhere Then
						sSQL.Append(" WHERE ")
						bWhere = True
					Else
						sSQL.Append(" AND ")
					End If
					sSQL.Append(" COD_EQ_EQ NOT IN ( ")
					Dim xBld As New Text.StringBuilder
					Dim nExc As Integer = 0
					' Each excluded value gets its own numbered parameter; three items produce
					' "@Exc0,@Exc1,@Exc2".
					For Each oItem As SyleNia.ListItem In oExceptionList.Items
						If xBld.Length > 0 Then xBld.Append(",")
						xBld.Append("@Exc" & nExc.ToString)
						oCmd.Parameters.AddWithValue("@Exc" & nExc.ToString, oItem.Value)
						nExc += 1
					Next
					sSQL.Append(xBld.ToString)
					sSQL.Append(" ) ")
				End If
				' ORDER BY 2 sorts by the second selected column, which is the display text in
				' both branches.
				sSQL.Append("ORDER BY 2 ")
				oCmd.CommandText = sSQL.ToString
				oCmd.Connection = oConn
				If Not Trans Is Nothing Then
					oCmd.Transaction = Trans
				End If
				dr = oCmd.ExecuteReader
				' The list is cleared only after the query has executed, so a query that fails to
				' run leaves the previous items in place.
				oList.Items.Clear()
				Do While dr.Read
					' dr(1) is the display column and dr(0) the COD_EQ_EQ key, matching the order
					' of the SELECT in both branches.
					oList.Items.Add(New SyleNia.ListItem(dr(1), dr(0)))
				Loop
				dr.Close()
				dr = Nothing
			End Using
		Catch ex As Exception
			FechaDataReader(dr)
			appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabEQUIPAMENTOS_EQUIPESPlural")), ex)
		End Try
		If Trans Is Nothing Then
			ReleaseDBConnection(oConn)
		End If
		If Not appEx Is Nothing Then
			Throw appEx
		End If
	End Sub


	''' <summary>
	''' Returns one new BOEquipamentoEquipe per row that matches Filtro, read from the production
	''' database unless Trans is given, in the order the server returns them since no ORDER BY is
	''' added. Filtro may be Nothing, and then every row is returned.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroEquipamentoEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEquipamentoEquipe()
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sSQL As System.Text.StringBuilder
		Dim appEx As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim ArrayList As New ArrayList
		Dim obj As BOEquipamentoEquipe
		If Trans Is Nothing Then
			Try
				oConn = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPAMENTOS_EQUIPESSingular")), ex)
			End Try
		Else
			oConn = Trans.Connection
		End If
		Try
			Using oCmd As New SqlClient.SqlCommand()
				sSQL = New StringBuilder
				sSQL.Append(SqlSelect)
				' Replace changes every "SELECT" in the text; SqlSelect holds only one, so nMaxReg
				' 10 yields "SELECT TOP 10" before the column list.
				If nMaxReg > 0 Then sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				MontaFiltros(Filtro, sSQL, oCmd, bWhere)
				oCmd.CommandText = sSQL.ToString
				oCmd.Connection = oConn
				If Not Trans Is Nothing Then
					oCmd.Transaction = Trans
				End If
				dr = oCmd.ExecuteReader
				Do While dr.Read
					obj = New BOEquipamentoEquipe
					CarregaDR(dr, obj)
					ArrayList.Add(obj)
				Loop
				dr.Close()
				dr = Nothing
			End Using
		Catch ex As Exception
			FechaDataReader(dr)
			appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabEQUIPAMENTOS_EQUIPESPlural")), ex)
		End Try
		If Trans Is Nothing Then
			ReleaseDBConnection(oConn)
		End If
		If Not appEx Is Nothing Then
			Throw appEx
		End If
		' The typed ToArray returns a BOEquipamentoEquipe array, zero-length when no row matched.
		Return ArrayList.ToArray(GetType(BOEquipamentoEquipe))
	End Function


	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEquipamentoEquipe,
				ByRef sb As System.Text.StringBuilder,
				ByRef oCmd As SqlClient.SqlCommand,
				ByRef bWhere As Boolean)
		If Not Filtro Is Nothing Then
			If Filtro.CodEqEq.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_EQ_EQ = @CodEqEq ")
				oCmd.Parameters.AddWithValue("@CodEqEq", Filtro.CodEqEq.Value)
			End If
			If Filtro.CodEqEqI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_EQ_EQ >= @CodEqEqI ")
				oCmd.Parameters.AddWithValue("@CodEqEqI", Filtro.CodEqEqI.Value)
			End If
			If Filtro.CodEqEqF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_EQ_EQ <= @CodEqEqF ")
				oCmd.Parameters.AddWithValue("@CodEqEqF", Filtro.CodEqEqF.Value)
			End If
			If Filtro.CodEquipe.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_EQUIPE = @CodEquipe ")
				oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
			End If
			If Filtro.CodEquipeI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_EQUIPE >= @CodEquipeI ")
				oCmd.Parameters.AddWithValue("@CodEquipeI", Filtro.CodEquipeI.Value)
			End If
			If Filtro.CodEquipeF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_EQUIPE <= @CodEquipeF ")
				oCmd.Parameters.AddWithValue("@CodEquipeF", Filtro.CodEquipeF.Value)
			End If
			' LIKE uses the value as given, so callers supply any wildcards; without them it
			' matches exactly. In VB a Nothing string equals String.Empty, so both skip the
			' condition.
			If Filtro.Identificador <> String.Empty Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.IDENTIFICADOR LIKE @Identificador ")
				oCmd.Parameters.AddWithValue("@Identificador", Filtro.Identificador)
			End If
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
			If Filtro.SituacaoI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.SITUACAO >= @SituacaoI ")
				oCmd.Parameters.AddWithValue("@SituacaoI", Filtro.SituacaoI.Value)
			End If
			If Filtro.SituacaoF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.SITUACAO <= @SituacaoF ")
				oCmd.Parameters.AddWithValue("@SituacaoF", Filtro.SituacaoF.Value)
			End If
		End If
	End Sub


	''' <summary>
	''' Builds the shared column list and FROM clause with alias P but no WHERE; callers append
	''' conditions or replace SELECT. The column names here must match those CarregaDR reads.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New System.Text.StringBuilder
		sb.Append("SELECT	COD_EQ_EQ ")
		sb.Append("	,COD_EQUIPE ")
		sb.Append("	,FIXO ")
		sb.Append("	,NOME ")
		sb.Append("	,IDENTIFICADOR ")
		sb.Append("	,SITUACAO ")
		' TSTAMP is cast to INT so CarregaDR can hold it in a Nullable(Of Integer). Salva
		' casts the column the same way to compare, so both casts must stay paired.
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM	EQUIPAMENTOS_EQUIPES P ")
		Return sb.ToString
	End Function


	''' <summary>
	''' Copies the reader's current row into obj by column name. DBNull becomes Nothing for numeric
	''' and Boolean fields and String.Empty for text, so after loading an empty text cannot be told
	''' apart from NULL.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOEquipamentoEquipe)
		If oDR("COD_EQ_EQ") IsNot DBNull.Value Then
			obj._CodEqEq = CType(oDR("COD_EQ_EQ"), Nullable(Of Integer))
		Else
			obj._CodEqEq = Nothing
		End If
		If oDR("COD_EQUIPE") IsNot DBNull.Value Then
			obj._CodEquipe = CType(oDR("COD_EQUIPE"), Nullable(Of Integer))
		Else
			obj._CodEquipe = Nothing
		End If
		If oDR("FIXO") IsNot DBNull.Value Then
			obj._Fixo = CType(oDR("FIXO"), Nullable(Of Boolean))
		Else
			obj._Fixo = Nothing
		End If
		If oDR("IDENTIFICADOR") IsNot DBNull.Value Then
			obj._Identificador = oDR("IDENTIFICADOR")
		Else
			' ParametrosSqlCommand sends String.Empty back as NULL, so a NULL text column keeps
			' its value through a load and save.
			obj._Identificador = String.Empty
		End If
		If oDR("NOME") IsNot DBNull.Value Then
			obj._Nome = oDR("NOME")
		Else
			obj._Nome = String.Empty
		End If
		If oDR("SITUACAO") IsNot DBNull.Value Then
			obj._Situacao = CType(oDR("SITUACAO"), Nullable(Of Integer))
		Else
			obj._Situacao = Nothing
		End If
		If oDR("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = CType(oDR("TSTAMP"), Nullable(Of Integer))
		Else
			obj._Tstamp = Nothing
		End If
	End Sub


	''' <summary>
	''' Inserts when obj._CodEqEq has no value and updates otherwise, then repeats the change on the
	''' history table and reloads TSTAMP, all in one transaction. Without Trans it opens, commits
	''' and releases its own connection and transaction; with Trans the caller commits or rolls
	''' back.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOEquipamentoEquipe, Optional ByVal Trans As Object = Nothing)
		Dim bInclusao As Boolean
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sSQL As System.Text.StringBuilder
		Dim appEx As ApplicationException = Nothing
		Dim bExternalTrans As Boolean
		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				oConn = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPAMENTOS_EQUIPESSingular")), ex)
			End Try
		Else
			bExternalTrans = True
			oConn = Trans.Connection
		End If
		Try
			If bExternalTrans = False Then
				Trans = oConn.BeginTransaction
			End If
			Using oCmd As New SqlClient.SqlCommand()
				oCmd.Connection = oConn
				oCmd.Transaction = Trans
				' SET XACT_ABORT ON makes any run-time error abort the whole transaction,
				' including the part run through the linked server.
				If UtilizarLinkServer Then
					oCmd.CommandText = "SET XACT_ABORT ON"
					oCmd.ExecuteNonQuery()
				End If
				Dim TrCodHistorico As String
				sSQL = New StringBuilder
				With oCmd
					' A missing key marks a new record; COD_EQ_EQ is generated by the database,
					' and neither statement writes TSTAMP.
					If Not obj._CodEqEq.HasValue Then
						bInclusao = True
						sSQL.Append("INSERT INTO EQUIPAMENTOS_EQUIPES( ")
						sSQL.Append("	COD_EQUIPE ")
						sSQL.Append("	,FIXO ")
						sSQL.Append("	,IDENTIFICADOR ")
						sSQL.Append("	,NOME ")
						sSQL.Append("	,SITUACAO ")
						sSQL.Append(") VALUES ( ")
						sSQL.Append("	@COD_EQUIPE ")
						sSQL.Append("	,@FIXO ")
						sSQL.Append("	,@IDENTIFICADOR ")
						sSQL.Append("	,@NOME ")
						sSQL.Append("	,@SITUACAO ")
						sSQL.Append(") ")
					Else
						sSQL.Append("UPDATE EQUIPAMENTOS_EQUIPES SET ")
						sSQL.Append("	COD_EQUIPE = @COD_EQUIPE ")
						sSQL.Append("	,FIXO = @FIXO ")
						sSQL.Append("	,IDENTIFICADOR = @IDENTIFICADOR ")
						sSQL.Append("	,NOME = @NOME ")
						sSQL.Append("	,SITUACAO = @SITUACAO ")
						sSQL.Append("WHERE	COD_EQ_EQ = @COD_EQ_EQ ")
						' The update matches only while the stored TSTAMP equals the value read
						' earlier; if obj was loaded with 1200 and another save moved it to 1201,
						' no row is affected and WDadoAlteradoM is raised.
						sSQL.Append("AND	CAST([TSTAMP] AS INT) = @TSTAMP ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If
					' ParametrosSqlCommand adds @COD_EQ_EQ only when the key has a value, so the
					' insert receives none, and its SQL uses none.
					ParametrosSqlCommand(oCmd, obj)
					.CommandText = sSQL.ToString
					' Zero rows on an insert raises the same error. GoTo Sai skips the history
					' write and the commit; Finally then runs and appEx is thrown below.
					If .ExecuteNonQuery = 0 Then
						appEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabEQUIPAMENTOS_EQUIPESSingular")))
						If bExternalTrans = False Then
							' Only the transaction opened here is rolled back; with an external
							' Trans the caller must roll it back.
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						GoTo Sai
					End If
				End With
				If UtilizarLinkServer Then
					' The history table lives in the UserDW database, reached through
					' SAPH_Historico when a linked server is used.
					TrCodHistorico = String.Format("SAPH_Historico.{0}.dbo.EQUIPAMENTOS_EQUIPES", UserDW)
				Else
					TrCodHistorico = String.Format("{0}.dbo.EQUIPAMENTOS_EQUIPES", UserDW)
				End If
				sSQL = New StringBuilder
				If bInclusao Then
					oCmd.Parameters.Clear()
					' @@IDENTITY is read right after the insert, before the history insert runs,
					' so it returns the key just generated on this connection.
					oCmd.CommandText = "SELECT @@IDENTITY"
					obj._CodEqEq = CInt(oCmd.ExecuteScalar())
					' The history row holds only COD_EQ_EQ, COD_EQUIPE, FIXO and NOME;
					' IDENTIFICADOR and SITUACAO are not copied.
					sSQL.Append(String.Format("INSERT INTO {0}(COD_EQ_EQ, COD_EQUIPE, FIXO, NOME ", TrCodHistorico))
					sSQL.Append(") VALUES ( ")
					sSQL.Append("	@COD_EQ_EQ ")
					sSQL.Append("	,@COD_EQUIPE ")
					sSQL.Append("	,@FIXO ")
					sSQL.Append("	,@NOME ")
					sSQL.Append(") ")
				Else
					' The history update matches by key; when the history row is missing no row is
					' affected and the same error and rollback follow.
					oCmd.Parameters.Clear()
					sSQL.Append(String.Format("UPDATE {0} SET ", TrCodHistorico))
					sSQL.Append("	COD_EQUIPE = @COD_EQUIPE ")
					sSQL.Append("	,FIXO = @FIXO ")
					sSQL.Append("	,NOME = @NOME ")
					sSQL.Append("WHERE	COD_EQ_EQ = @COD_EQ_EQ ")
				End If
				' Parameters are rebuilt here because obj._CodEqEq now holds the new key, so
				' @COD_EQ_EQ exists for the history insert.
				ParametrosSqlCommand(oCmd, obj)
				oCmd.CommandText = sSQL.ToString
				If oCmd.ExecuteNonQuery = 0 Then
					appEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabEQUIPAMENTOS_EQUIPESSingular")))
					If bExternalTrans = False Then
						Trans.Rollback()
						Trans.Dispose()
						Trans = Nothing
					End If
					GoTo Sai
				End If
				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value.
				oCmd.Parameters.Clear()
				oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM EQUIPAMENTOS_EQUIPES WHERE COD_EQ_EQ = @COD_EQ_EQ"
				oCmd.Parameters.AddWithValue("@COD_EQ_EQ", obj._CodEqEq.Value)
				obj._Tstamp = CInt(oCmd.ExecuteScalar())
			End Using
			If bExternalTrans = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If


' Target of the GoTo jumps on zero affected rows; nothing follows it inside the Try, so control
' passes to Finally.
Sai:
		Catch ex As SqlException
			' Duplicate-key errors get the already-registered message naming NOME as the column
			' that cannot repeat; SqlException is caught before Exception because it is the
			' narrower type.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				appEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabEQUIPAMENTOS_EQUIPESSingular"), _
				String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmEquipamentosEquipesColNOME"))), ex)
			Else
				appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabEQUIPAMENTOS_EQUIPESSingular")), ex)
			End If
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				' An SqlTransaction's Connection becomes Nothing once the server has ended it, as
				' XACT_ABORT can do, so Rollback is attempted only while it is still live.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw appEx
		Catch ex As Exception
			appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabEQUIPAMENTOS_EQUIPESSingular")), ex)
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw appEx
		Finally
			' A failed insert clears the key taken from @@IDENTITY, so obj stays marked as new and
			' a retry inserts again; Finally runs on every path.
			If bInclusao AndAlso appEx IsNot Nothing Then obj._CodEqEq = Nothing
			If bExternalTrans = False Then
				ReleaseDBConnection(oConn)
			End If
		End Try
		' Only the GoTo Sai path reaches here with appEx set, because both catch blocks have
		' already thrown.
		If Not appEx Is Nothing Then
			Throw appEx
		End If
	End Sub


	''' <summary>
	''' Deletes the row keyed by obj._CodEqEq and then its history row in one transaction; obj must
	''' have a key, its fields are left unchanged, and deleting zero rows is not treated as an
	''' error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOEquipamentoEquipe, Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sSQL As System.Text.StringBuilder
		Dim appEx As ApplicationException = Nothing
		Dim bExternalTrans As Boolean
		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				oConn = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPAMENTOS_EQUIPESSingular")), ex)
			End Try
		Else
			bExternalTrans = True
			oConn = Trans.Connection
		End If
		Try
			If bExternalTrans = False Then
				Trans = oConn.BeginTransaction
			End If
			Using oCmd As New SqlClient.SqlCommand()
				oCmd.Connection = oConn
				oCmd.Transaction = Trans
				With oCmd
					If UtilizarLinkServer Then
						oCmd.CommandText = "SET XACT_ABORT ON"
						oCmd.ExecuteNonQuery()
					End If
					sSQL = New StringBuilder
					sSQL.Append("DELETE FROM EQUIPAMENTOS_EQUIPES ")
					sSQL.Append("WHERE	COD_EQ_EQ = @COD_EQ_EQ ")
					.Parameters.AddWithValue("@COD_EQ_EQ", obj._CodEqEq.Value)
					.CommandText = sSQL.ToString
					.ExecuteNonQuery()
					sSQL = New StringBuilder
					If UtilizarLinkServer Then
						' The key is written as a literal; key 15 gives "DELETE FROM
						' <UserDW>.dbo.EQUIPAMENTOS_EQUIPES WHERE COD_EQ_EQ = 15", and the
						' @COD_EQ_EQ parameter still on the command goes unused.
						sSQL.Append(String.Format("DELETE FROM {1} WHERE COD_EQ_EQ = {0} ", obj._CodEqEq.Value, String.Format("SAPH_Historico.{0}.dbo.EQUIPAMENTOS_EQUIPES", UserDW)))
					Else
						sSQL.Append(String.Format("DELETE FROM {1} WHERE COD_EQ_EQ = {0} ", obj._CodEqEq.Value, String.Format("{0}.dbo.EQUIPAMENTOS_EQUIPES", UserDW)))
					End If
					.CommandText = sSQL.ToString
					.ExecuteNonQuery()
				End With
			End Using
			If bExternalTrans = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlException
			' A delete blocked by dependent rows gets the dependency message; every other error
			' gets the generic removal message.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				appEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabEQUIPAMENTOS_EQUIPESSingular")), ex)
			Else
				appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabEQUIPAMENTOS_EQUIPESSingular")), ex)
			End If
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabEQUIPAMENTOS_EQUIPESSingular")), ex)
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try
		' Unlike Salva, errors are thrown only after the own connection is released.
		If bExternalTrans = False Then
			ReleaseDBConnection(oConn)
		End If
		If Not appEx Is Nothing Then
			Throw appEx
		End If
	End Sub
	''' <summary>
	''' Returns every row whose COD_EQUIPE equals CodEquipe as a DataTable with the SqlSelect
	''' columns, read from the production database unless Trans is given; the table is empty when
	''' none match.
	''' </summary>
	Public Shared Function CarregaDT(ByVal CodEquipe As Integer, Optional ByVal Trans As Object = Nothing) As DataTable
		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sSQL As System.Text.StringBuilder
		Dim appEx As ApplicationException = Nothing
		Dim RetTable As New DataTable
		If Trans Is Nothing Then
			Try
				oConn = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPAMENTOS_EQUIPESSingular")), ex)
			End Try
		Else
			oConn = Trans.Connection
		End If
		Try
			Using oCmd As New SqlClient.SqlCommand()
				sSQL = New StringBuilder
				sSQL.Append(SqlSelect)
				sSQL.Append("WHERE  COD_EQUIPE = @CodEquipe ")
				oCmd.Parameters.AddWithValue("@CodEquipe", CodEquipe)
				oCmd.CommandText = sSQL.ToString
				oCmd.Connection = oConn
				If Not Trans Is Nothing Then
					oCmd.Transaction = Trans
				End If
				RetTable = New DataTable
				Dim dataAdapter As New SqlClient.SqlDataAdapter(oCmd)
				dataAdapter.Fill(RetTable)
				dataAdapter.Dispose()
			End Using
		Catch ex As Exception
			appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabEQUIPAMENTOS_EQUIPESSingular")), ex)
		End Try
		If Trans Is Nothing Then
			ReleaseDBConnection(oConn)
		End If
		If Not appEx Is Nothing Then
			Throw appEx
		End If
		Return RetTable
	End Function

	''' <summary>
	''' Adds one parameter per column from obj. A missing value or an empty text is sent as DBNull
	''' with an explicit SQL type, so the column is stored as NULL. FIXO is read through the Fixo
	''' property while the other columns come from fields.
	''' </summary>
	Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOEquipamentoEquipe)
		With oCmd
			If obj._CodEqEq.HasValue Then
				.Parameters.AddWithValue("@COD_EQ_EQ", obj._CodEqEq.Value)
			End If
			If obj._CodEquipe.HasValue Then
				.Parameters.AddWithValue("@COD_EQUIPE", obj._CodEquipe.Value)
			Else
				.Parameters.Add("@COD_EQUIPE", SqlDbType.Int)
				.Parameters("@COD_EQUIPE").Value = DBNull.Value
			End If
			If obj.Fixo.HasValue Then
				.Parameters.AddWithValue("@FIXO", obj.Fixo.Value)
			Else
				.Parameters.Add("@FIXO", SqlDbType.Bit)
				.Parameters("@FIXO").Value = DBNull.Value
			End If
			If obj._Identificador <> String.Empty Then
				.Parameters.AddWithValue("@IDENTIFICADOR", obj._Identificador)
			Else
				.Parameters.Add("@IDENTIFICADOR", SqlDbType.VarChar)
				.Parameters("@IDENTIFICADOR").Value = DBNull.Value
			End If
			If obj._Nome <> String.Empty Then
				.Parameters.AddWithValue("@NOME", obj._Nome)
			Else
				.Parameters.Add("@NOME", SqlDbType.VarChar)
				.Parameters("@NOME").Value = DBNull.Value
			End If
			If obj._Situacao.HasValue Then
				.Parameters.AddWithValue("@SITUACAO", obj._Situacao.Value)
			Else
				.Parameters.Add("@SITUACAO", SqlDbType.Int)
				.Parameters("@SITUACAO").Value = DBNull.Value
			End If
		End With
	End Sub

End Class
