' Reads and writes rows of the QUESTOES_GRUPOS_CID10 table for BOQuestaoGrupoCid10 objects through
' shared methods: lookup by id or by the COD_CID10, COD_QUESTAO_GRUPO and DECISAO triple, filtered
' lists, arrays and DataTables, plus save and delete. Queries start from SqlSelect or a similar
' SELECT over alias P, take their WHERE clause from MontaFiltros and map rows onto objects with
' CarregaDR. Each method either borrows the connection of a caller-supplied transaction or takes a
' Producao connection from DBControl and releases it before returning. Errors are wrapped in
' ApplicationException with localized text from ML.Valor. Option Strict Off is needed because
' Trans, oList and oExceptionList are typed Object and used late-bound.
Option Strict Off
Imports SAPHPBO.DBUtil
Imports SyleNia.Valida
Imports TeldeRex
Imports System.Text

Public Class DBQuestaoGrupoCid10

	Friend BOQuestaoGrupoCid10 As Object

#Region " Carrega "
	''' <summary>
	''' Loads the row whose COD_QUESTAO_GRUPO_CID10 equals the given id into obj and returns True.
	''' If no row matches, it returns False and leaves obj untouched. With Trans it runs on
	''' Trans.Connection inside that transaction and never releases it.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOQuestaoGrupoCid10, ByVal CodQuestaoGrupoCid10 As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim dbcnn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim encontrou As Boolean = False

        If Trans Is Nothing Then
            Try
                ' A failure here is rethrown at once as a connection error, since nothing has been
                ' acquired yet that would need releasing.
                dbcnn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ExConn As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                ML.Valor("TabQUESTOES_GRUPOS_CID10Singular")), ExConn)
            End Try
        Else
            ' Trans is late-bound, so it must expose Connection and be assignable to
            ' SqlCommand.Transaction.
            dbcnn = Trans.Connection
        End If

        Try

            sb = New StringBuilder
            sb.Append(SqlSelect())
            sb.Append("WHERE  COD_QUESTAO_GRUPO_CID10 = @COD_QUESTAO_GRUPO_CID10 ")
            Using dbcmd As New SqlClient.SqlCommand(sb.ToString, dbcnn)
                dbcmd.Parameters.AddWithValue("@COD_QUESTAO_GRUPO_CID10", CodQuestaoGrupoCid10)
                ' SqlClient requires a command on a connection with a pending transaction to be
                ' enlisted in it, otherwise ExecuteReader fails.
                If Not Trans Is Nothing Then dbcmd.Transaction = Trans
                dr = dbcmd.ExecuteReader
                If dr.Read Then
                    encontrou = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using

        Catch exdb As Exception
            ' The reader may still be open after an error, so it is closed before the connection
            ' is released. The error is kept in ex rather than thrown, so the release after the
            ' Try always runs first.
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), _
                ML.Valor("TabQUESTOES_GRUPOS_CID10Singular")), exdb)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbcnn)
        If Not ex Is Nothing Then Throw ex
        Return encontrou
	End Function

	''' <summary>
	''' Looks up a row by the three-column key COD_CID10, COD_QUESTAO_GRUPO and DECISAO. It is
	''' declared As Object but returns the Boolean encontrou, which is True when a row was copied
	''' into obj. Each argument is read with .Value, so passing Nothing for any of them raises
	''' InvalidOperationException inside the Try, and the caller receives the wrapped load error.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOQuestaoGrupoCid10, _
			ByVal CodCid10 As System.Nullable(Of Integer), _
			ByVal CodQuestaoGrupo As System.Nullable(Of Integer), _
			ByVal Decisao As System.Nullable(Of Integer), Optional ByVal Trans As Object = Nothing) As Object
		Dim dbcnn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim encontrou As Boolean = False

        If Trans Is Nothing Then
            Try
                dbcnn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ExConn As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                ML.Valor("TabQUESTOES_GRUPOS_CID10Singular")), ExConn)
            End Try
        Else
            dbcnn = Trans.Connection
        End If

        Try

            Using dbcmd As New SqlClient.SqlCommand

                sb = New StringBuilder
                sb.Append(SqlSelect())
                sb.Append("WHERE  COD_CID10 = @COD_CID10 ")
                dbcmd.Parameters.AddWithValue("@COD_CID10", CodCid10.Value)
                sb.Append("AND  COD_QUESTAO_GRUPO = @COD_QUESTAO_GRUPO ")
                dbcmd.Parameters.AddWithValue("@COD_QUESTAO_GRUPO", CodQuestaoGrupo.Value)
                sb.Append("AND  DECISAO = @DECISAO ")
                dbcmd.Parameters.AddWithValue("@DECISAO", Decisao.Value)
                dbcmd.CommandText = sb.ToString
                dbcmd.Connection = dbcnn
                If Not Trans Is Nothing Then dbcmd.Transaction = Trans
                dr = dbcmd.ExecuteReader
                ' If more than one row matched, only the first is mapped.
                If dr.Read Then
                    encontrou = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                ' Clearing dr means the FechaDataReader call in the Catch receives Nothing if
                ' anything after this point fails.
                dr = Nothing
            End Using
        Catch exdb As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), _
                ML.Valor("TabQUESTOES_GRUPOS_CID10Singular")), exdb)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbcnn)
        If Not ex Is Nothing Then Throw ex
        Return encontrou
	End Function

	''' <summary>
	''' Fills oList with one entry per row that matches Filtro, skipping every id that appears as a
	''' Value in oExceptionList.Items. The concatenated label is passed as the first ListItem
	''' argument and COD_QUESTAO_GRUPO_CID10 as the second. oList.Items is cleared only after the
	''' query has run, so a query that fails to execute leaves the previous contents in place.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroQuestaoGrupoCid10, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		Dim dbcnn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		If Trans Is Nothing Then
			Try
				dbcnn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ExConn As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
				ML.Valor("TabQUESTOES_GRUPOS_CID10Singular")), ExConn)
			End Try
        Else
            dbcnn = Trans.Connection
        End If

		Try

			Using dbcmd As New SqlClient.SqlCommand

				sb = New StringBuilder
				sb.Append("SELECT" + vbTab)
				' An nMaxReg of 0 or less means no limit; a value of 20 yields "SELECT\tTOP 20
				' COD_QUESTAO_GRUPO_CID10, ...".
				If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
				' Example: COD_CID10 12, COD_QUESTAO_GRUPO 3 and DECISAO 1 give the label "12 - 3
				' - 1". VARCHAR(11) is wide enough for any INT, including its sign.
				sb.Append("COD_QUESTAO_GRUPO_CID10, CONVERT(VARCHAR(11), COD_CID10) + ' - ' + CONVERT(VARCHAR(11), COD_QUESTAO_GRUPO) + ' - ' + CONVERT(VARCHAR(11), DECISAO) ")
				' The alias P is required because MontaFiltros qualifies every column with "P.".
				sb.Append("FROM" + vbTab + "QUESTOES_GRUPOS_CID10 AS P ")
				' bWhere comes back True if MontaFiltros wrote WHERE, so the exclusion clause
				' below knows whether to start with WHERE or AND.
				MontaFiltros(Filtro, sb, dbcmd, bWhere)
				If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If Not bWhere Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					' Each excluded id becomes its own parameter, so three items produce "NOT IN (
					' @Excecao0,@Excecao1,@Excecao2 )" and the values stay out of the SQL text. An
					' empty or Nothing list adds no clause, so an empty NOT IN is never generated.
					sb.Append(" COD_QUESTAO_GRUPO_CID10 NOT IN ( ")
					Dim sList As New StringBuilder
					Dim itm As SyleNia.ListItem
					Dim nExcecao As Integer = 0
					For Each itm In oExceptionList.Items
						If sList.Length > 0 Then sList.Append(",")
						sList.Append("@Excecao" & nExcecao.ToString)
						dbcmd.Parameters.AddWithValue("@Excecao" & nExcecao.ToString, itm.Value)
						nExcecao += 1
					Next
					sb.Append(sList.ToString)
					sb.Append(" ) ")
				End If

				' Rows are sorted by the label column, so the order is textual: "10 - 1 - 1" comes
				' before "9 - 1 - 1".
				sb.Append("ORDER BY 2 ")
				dbcmd.CommandText = sb.ToString
				dbcmd.Connection = dbcnn
				If Not Trans Is Nothing Then dbcmd.Transaction = Trans
				dr = dbcmd.ExecuteReader
				oList.Items.Clear()
				Do While dr.Read
					' Columns are read by ordinal, not by name: column 0 is the id and column 1
					' the label, matching the SELECT built above.
					oList.Items.Add(New SyleNia.ListItem(CStr(dr(1)), CStr(dr(0))))
				Loop
				dr.Close()
				dr = Nothing
			End Using

		Catch exdb As Exception
			DBControl.FechaDataReader(dr)
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), _
				ML.Valor("TabQUESTOES_GRUPOS_CID10Plural")), exdb)
		End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbcnn)
        If Not ex Is Nothing Then Throw ex
	End Sub

#End Region

#Region " Carrega Array e DataTable "
	''' <summary>
	''' Returns each row matching Filtro as a new BOQuestaoGrupoCid10, in whatever order the
	''' database returns them (there is no ORDER BY). The result is capped at nMaxReg when that
	''' value is positive. No match yields an empty array, not Nothing.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroQuestaoGrupoCid10, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOQuestaoGrupoCid10()
		Dim dbcnn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		Dim list As New ArrayList
		Dim obj As BOQuestaoGrupoCid10

		If Trans Is Nothing Then
			Try
				dbcnn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ExConn As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
					ML.Valor("TabQUESTOES_GRUPOS_CID10Singular")), ExConn)
			End Try
        Else
            dbcnn = Trans.Connection
        End If

		Try
			Using dbcmd As New SqlClient.SqlCommand
				sb = New StringBuilder
				sb.Append(SqlSelect())
				' At this point the builder holds only SqlSelect's text, whose single "SELECT" is
				' its first word. So nMaxReg 50 gives "SELECT TOP 50\tCOD_CID10 ...".
				If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				MontaFiltros(Filtro, sb, dbcmd, bWhere)
				dbcmd.CommandText = sb.ToString
				dbcmd.Connection = dbcnn
				If Not Trans Is Nothing Then dbcmd.Transaction = Trans
				dr = dbcmd.ExecuteReader
				Do While dr.Read
					obj = New BOQuestaoGrupoCid10
					CarregaDR(dr, obj)
					list.Add(obj)
				Loop
				dr.Close()
				dr = Nothing
			End Using
		Catch exdb As Exception
			DBControl.FechaDataReader(dr)
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), _
				ML.Valor("TabQUESTOES_GRUPOS_CID10Singular")), exdb)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbcnn)
		If Not ex Is Nothing Then Throw ex
		' The typed ToArray overload converts the ArrayList into a BOQuestaoGrupoCid10() that the
		' caller can use without casting.
		Return CType(list.ToArray(GetType(BOQuestaoGrupoCid10)), BOQuestaoGrupoCid10())
	End Function

	''' <summary>
	''' Runs the same query as CarregaArray but returns a DataTable. Its columns are named as in
	''' SqlSelect, and TSTAMP is already an INT.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroQuestaoGrupoCid10, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
		Dim dbcnn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim dt As New DataTable
		Dim bWhere As Boolean = False

		If Trans Is Nothing Then
			Try
				dbcnn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ExConn As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
					ML.Valor("TabQUESTOES_GRUPOS_CID10Singular")), ExConn)
			End Try
        Else
            dbcnn = Trans.Connection
        End If

		Try
			Using dbcmd As New SqlClient.SqlCommand
				sb = New StringBuilder
				sb.Append(SqlSelect())
				If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				MontaFiltros(Filtro, sb, dbcmd, bWhere)
				dbcmd.CommandText = sb.ToString
				dbcmd.Connection = dbcnn
				If Not Trans Is Nothing Then dbcmd.Transaction = Trans
				' The adapter uses the already-open connection and leaves it open, so the release
				' after the Try still applies. No reader is held here, so the Catch has nothing to
				' close.
				Dim da As New SqlClient.SqlDataAdapter(dbcmd)
				da.Fill(dt)
				da.Dispose()
			End Using
		Catch exdb As Exception
			' Any rows filled before a failure are discarded, because the exception is thrown
			' instead of returning dt.
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), _
				ML.Valor("TabQUESTOES_GRUPOS_CID10Singular")), exdb)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbcnn)
		If Not ex Is Nothing Then Throw ex
		Return dt
	End Function
#End Region

#Region " Carrega AuxiliarDB "
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroQuestaoGrupoCid10, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
		If Not Filtro Is Nothing Then
			If Filtro.CodCid10.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' Values always go through parameters on oCmd, so sb and oCmd must belong to the
				' same query, and oCmd must not already hold parameters with these fixed names.
				sb.Append(vbTab + "P.COD_CID10 = @CodCid10 ")
				oCmd.Parameters.AddWithValue("@CodCid10", Filtro.CodCid10.Value)
			End If
			If Filtro.CodCid10I.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab + "P.COD_CID10 >= @CodCid10I ")
				oCmd.Parameters.AddWithValue("@CodCid10I", Filtro.CodCid10I.Value)
			End If
			If Filtro.CodCid10F.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab + "P.COD_CID10 <= @CodCid10F ")
				oCmd.Parameters.AddWithValue("@CodCid10F", Filtro.CodCid10F.Value)
			End If
			If Filtro.CodQuestaoGrupo.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab + "P.COD_QUESTAO_GRUPO = @CodQuestaoGrupo ")
				oCmd.Parameters.AddWithValue("@CodQuestaoGrupo", Filtro.CodQuestaoGrupo.Value)
			End If
			If Filtro.CodQuestaoGrupoI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab + "P.COD_QUESTAO_GRUPO >= @CodQuestaoGrupoI ")
				oCmd.Parameters.AddWithValue("@CodQuestaoGrupoI", Filtro.CodQuestaoGrupoI.Value)
			End If
			If Filtro.CodQuestaoGrupoF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab + "P.COD_QUESTAO_GRUPO <= @CodQuestaoGrupoF ")
				oCmd.Parameters.AddWithValue("@CodQuestaoGrupoF", Filtro.CodQuestaoGrupoF.Value)
			End If
			If Filtro.CodQuestaoGrupoCid10.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab + "P.COD_QUESTAO_GRUPO_CID10 = @CodQuestaoGrupoCid10 ")
				oCmd.Parameters.AddWithValue("@CodQuestaoGrupoCid10", Filtro.CodQuestaoGrupoCid10.Value)
			End If
			If Filtro.CodQuestaoGrupoCid10I.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab + "P.COD_QUESTAO_GRUPO_CID10 >= @CodQuestaoGrupoCid10I ")
				oCmd.Parameters.AddWithValue("@CodQuestaoGrupoCid10I", Filtro.CodQuestaoGrupoCid10I.Value)
			End If
			If Filtro.CodQuestaoGrupoCid10F.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab + "P.COD_QUESTAO_GRUPO_CID10 <= @CodQuestaoGrupoCid10F ")
				oCmd.Parameters.AddWithValue("@CodQuestaoGrupoCid10F", Filtro.CodQuestaoGrupoCid10F.Value)
			End If
			If Filtro.Decisao.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab + "P.DECISAO = @Decisao ")
				oCmd.Parameters.AddWithValue("@Decisao", Filtro.Decisao.Value)
			End If
			If Filtro.DecisaoI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab + "P.DECISAO >= @DecisaoI ")
				oCmd.Parameters.AddWithValue("@DecisaoI", Filtro.DecisaoI.Value)
			End If
			If Filtro.DecisaoF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab + "P.DECISAO <= @DecisaoF ")
				oCmd.Parameters.AddWithValue("@DecisaoF", Filtro.DecisaoF.Value)
			End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the shared column list over alias P. TSTAMP is cast to INT here so CarregaDR can read
    ''' it with CInt and Salva can compare it in the same form. SELECT appears once, as the first
    ''' word, which CarregaArray and CarregaDT rely on when inserting TOP.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder
        sb.Append("SELECT" + vbTab + "COD_CID10 ")
        sb.Append(vbTab + ",COD_QUESTAO_GRUPO ")
        sb.Append(vbTab + ",COD_QUESTAO_GRUPO_CID10 ")
        sb.Append(vbTab + ",DECISAO ")
		sb.Append(vbTab + ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM" + vbTab + "QUESTOES_GRUPOS_CID10 P ")
		Return sb.ToString
	End Function

	''' <summary>
	''' Copies the current reader row into obj's backing fields by column name. Each DBNull becomes
	''' an empty Nullable, so HasValue reflects the database NULL. The reader must come from a query
	''' that includes all five SqlSelect columns.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOQuestaoGrupoCid10)
		If Not oDR.Item("COD_CID10") Is DBNull.Value Then
			obj._CodCid10 = CType(oDR.Item("COD_CID10"), Integer)
		Else
			obj._CodCid10 = New System.Nullable(Of Integer)()
		End If
		If Not oDR.Item("COD_QUESTAO_GRUPO") Is DBNull.Value Then
			obj._CodQuestaoGrupo = CType(oDR.Item("COD_QUESTAO_GRUPO"), Integer)
		Else
			obj._CodQuestaoGrupo = New System.Nullable(Of Integer)()
		End If
		If Not oDR.Item("COD_QUESTAO_GRUPO_CID10") Is DBNull.Value Then
			obj._CodQuestaoGrupoCid10 = CType(oDR.Item("COD_QUESTAO_GRUPO_CID10"), Integer)
		Else
			obj._CodQuestaoGrupoCid10 = New System.Nullable(Of Integer)()
		End If
		If Not oDR.Item("DECISAO") Is DBNull.Value Then
			obj._Decisao = CType(oDR.Item("DECISAO"), Integer)
		Else
			obj._Decisao = New System.Nullable(Of Integer)()
		End If
        ' TSTAMP is the token that Salva sends back in its update condition.
        If Not oDR.Item("TSTAMP") Is DBNull.Value Then obj._Tstamp = CInt(oDR.Item("TSTAMP")) Else obj._Tstamp = Nothing
	End Sub
#End Region

#Region " Salva "
	''' <summary>
	''' Inserts obj when its _CodQuestaoGrupoCid10 has no value, otherwise updates that row. On
	''' success obj holds the key (for inserts) and the stored TSTAMP. Without Trans it begins,
	''' commits or rolls back its own transaction; with Trans it only runs commands on it. Duplicate
	''' keys and a zero-row write each get their own message.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOQuestaoGrupoCid10, Optional ByVal Trans As Object = Nothing)
		Dim dbcnn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim bExternalTransaction, bNewRecord As Boolean

		If Trans Is Nothing Then
			bExternalTransaction = False
			Try
				dbcnn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ExConn As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
				ML.Valor("TabQUESTOES_GRUPOS_CID10Singular")), ExConn)
			End Try
        Else
            ' bExternalTransaction is True when the caller supplied Trans. In that case this method
            ' never commits, rolls back or releases the connection; the caller owns all three.
            bExternalTransaction = True
            dbcnn = Trans.Connection
        End If

        Try

            ' Trans is ByVal, so assigning the new local transaction here never changes the
            ' caller's variable.
            If Not bExternalTransaction Then Trans = dbcnn.BeginTransaction()

            Using dbcmd As New SqlClient.SqlCommand
                dbcmd.Connection = dbcnn
                dbcmd.Transaction = Trans
                sb = New StringBuilder

                With dbcmd
                    ' No key means the row was never saved. The key column is left out of INSERT
                    ' and read back afterwards with @@IDENTITY.
                    If Not obj._CodQuestaoGrupoCid10.HasValue Then

						bNewRecord = True
						sb.Append("INSERT INTO QUESTOES_GRUPOS_CID10( ")
						sb.Append(vbTab + "COD_CID10 ")
						sb.Append(vbTab + ",COD_QUESTAO_GRUPO ")
						sb.Append(vbTab + ",DECISAO ")
						sb.Append(") VALUES ( ")
						sb.Append(vbTab + "@COD_CID10 ")
						sb.Append(vbTab + ",@COD_QUESTAO_GRUPO ")
						sb.Append(vbTab + ",@DECISAO ")
						sb.Append(") ")
					Else

						sb.Append("UPDATE QUESTOES_GRUPOS_CID10 SET ")
						sb.Append(vbTab + "COD_CID10 = @COD_CID10 ")
						sb.Append(vbTab + ",COD_QUESTAO_GRUPO = @COD_QUESTAO_GRUPO ")
						sb.Append(vbTab + ",DECISAO = @DECISAO ")
						sb.Append("WHERE" + vbTab + "COD_QUESTAO_GRUPO_CID10 = @COD_QUESTAO_GRUPO_CID10 ")
						.Parameters.AddWithValue("@COD_QUESTAO_GRUPO_CID10", obj._CodQuestaoGrupoCid10.Value)
						' Optimistic concurrency check: SqlSelect reads TSTAMP as INT, and it is
						' compared in that INT form with the stored row. If the row
						' was changed or deleted since it was loaded, no row matches and the
						' update affects 0 rows.
						sb.Append("AND" + vbTab + "@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    If obj._CodCid10.HasValue Then
						.Parameters.AddWithValue("@COD_CID10", obj._CodCid10.Value)
					Else
						' The null parameter is given an explicit Int type, so it has a definite
						' SQL type even though its value is DBNull.
						.Parameters.Add("@COD_CID10", SqlDbType.Int)
						.Parameters("@COD_CID10").Value = DBNull.Value
					End If
					If obj._CodQuestaoGrupo.HasValue Then
						.Parameters.AddWithValue("@COD_QUESTAO_GRUPO", obj._CodQuestaoGrupo.Value)
					Else
						.Parameters.Add("@COD_QUESTAO_GRUPO", SqlDbType.Int)
						.Parameters("@COD_QUESTAO_GRUPO").Value = DBNull.Value
					End If
					If obj._Decisao.HasValue Then
						.Parameters.AddWithValue("@DECISAO", obj._Decisao.Value)
					Else
						.Parameters.Add("@DECISAO", SqlDbType.Int)
						.Parameters("@DECISAO").Value = DBNull.Value
					End If

					.CommandText = sb.ToString()

					' Zero rows means the update's id and TSTAMP pair did not match. Exit Try
					' skips the read-backs and the commit, runs the Finally, and the error is then
					' thrown at the end of the method. With an external transaction, the caller
					' decides whether to roll back.
					If .ExecuteNonQuery() = 0 Then
						ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), _
							ML.Valor("TabQUESTOES_GRUPOS_CID10Singular")))
						If Not bExternalTransaction Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
                    End If
				End With

                If bNewRecord Then
                    dbcmd.Parameters.Clear()
                    ' Runs on the same connection and transaction as the INSERT to obtain the new
                    ' key.
                    dbcmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodQuestaoGrupoCid10 = CInt(dbcmd.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                dbcmd.Parameters.Clear()
                dbcmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM QUESTOES_GRUPOS_CID10 WHERE COD_QUESTAO_GRUPO_CID10 = @COD_QUESTAO_GRUPO_CID10"
                dbcmd.Parameters.AddWithValue("@COD_QUESTAO_GRUPO_CID10", obj._CodQuestaoGrupoCid10.Value)
                obj._Tstamp = CInt(dbcmd.ExecuteScalar)
			End Using

			' The commit happens only after the write and both read-backs succeed, so obj's key
			' and TSTAMP match what is committed.
			If Not bExternalTransaction Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch exs As SqlClient.SqlException
			' Both duplicate-key error numbers produce a message naming COD_CID10, COD_QUESTAO and
			' DECISAO as the columns that must not repeat.
			If exs.Number = SQL_CHAVE_DUPLICADA Or exs.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), _
					ML.Valor("TabQUESTOES_GRUPOS_CID10Singular"), _
					String.Format("{0} {1},{2},{3}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), _
						ML.Valor("frmQuestoesGruposCid10ColCOD_CID10"), _
						ML.Valor("frmQuestoesGruposCid10ColCOD_QUESTAO"), _
						ML.Valor("frmQuestoesGruposCid10ColDecisao"))), exs)
			Else
				ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), _
					ML.Valor("TabQUESTOES_GRUPOS_CID10Singular")), exs)
			End If
			If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
				' SqlTransaction.Connection becomes Nothing once the transaction has been
				' committed or rolled back, so Rollback is called only while it is still active.
				' Otherwise a second exception would replace ex.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			' Throwing inside a Catch still runs the Finally, which clears a new key and releases
			' the connection.
			Throw ex

		Catch exdb As Exception
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), _
				ML.Valor("TabQUESTOES_GRUPOS_CID10Singular")), exdb)
			If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw ex

		Finally
			' If an insert assigned a key but a later step failed, the key is cleared so the
			' object is treated as new again. Otherwise the next Salva would issue an UPDATE for a
			' row whose insert may have been rolled back.
			If bNewRecord AndAlso ex IsNot Nothing Then obj._CodQuestaoGrupoCid10 = Nothing
			If Not bExternalTransaction Then DBControl.ReleaseDBConnection(dbcnn)
		End Try

		If Not ex Is Nothing Then Throw ex
	End Sub
#End Region

#Region " Remove "
	''' <summary>
	''' Deletes the row identified by obj._CodQuestaoGrupoCid10, inside its own transaction unless
	''' Trans is supplied, and leaves obj's fields as they were. An obj without a key raises
	''' InvalidOperationException at .Value inside the Try, which becomes the wrapped removal error.
	''' No TSTAMP condition is applied and the affected-row count is not examined.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOQuestaoGrupoCid10, Optional ByVal Trans As Object = Nothing)
		Dim dbcnn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim bExternalTransaction As Boolean

		If Trans Is Nothing Then
			bExternalTransaction = False
			Try
				dbcnn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ExConn As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
				ML.Valor("TabQUESTOES_GRUPOS_CID10Singular")), ExConn)
			End Try
        Else
            bExternalTransaction = True
            dbcnn = Trans.Connection
        End If

        Try

            If Not bExternalTransaction Then Trans = dbcnn.BeginTransaction()

            Using dbcmd As New SqlClient.SqlCommand
                dbcmd.Connection = dbcnn
                dbcmd.Transaction = Trans

                With dbcmd
                    sb = New StringBuilder
                    sb.Append("DELETE FROM QUESTOES_GRUPOS_CID10 ")
                    sb.Append("WHERE" + vbTab + "COD_QUESTAO_GRUPO_CID10 = @COD_QUESTAO_GRUPO_CID10 ")
                    .Parameters.AddWithValue("@COD_QUESTAO_GRUPO_CID10", obj._CodQuestaoGrupoCid10.Value)
                    .CommandText = sb.ToString()
                    .ExecuteNonQuery()
                End With
            End Using

			If Not bExternalTransaction Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch exdb As SqlClient.SqlException
			' An error number equal to SQL_POSSUI_DEPENDENCIAS gets the WErroDependenciaF message.
			' Any other database error gets the generic removal message.
			If exdb.Number = SQL_POSSUI_DEPENDENCIAS Then
				ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), _
					ML.Valor("TabQUESTOES_GRUPOS_CID10Singular")), exdb)
			Else
				ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), _
					ML.Valor("TabQUESTOES_GRUPOS_CID10Singular")), exdb)
			End If
			If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

        Catch Expt As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), _
                ML.Valor("TabQUESTOES_GRUPOS_CID10Singular")), Expt)
            If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Unlike Salva, the Catch blocks here only record ex, so the connection is released before
        ' the error is thrown.
        If Not bExternalTransaction Then DBControl.ReleaseDBConnection(dbcnn)
        If Not ex Is Nothing Then Throw ex
    End Sub
#End Region

End Class
