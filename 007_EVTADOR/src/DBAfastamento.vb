' Reads and writes AFASTAMENTOS rows for BOAfastamento objects through parameterized SQL Server
' commands. Most public routines work the same way. They take a connection from DBControl unless a
' transaction object is passed in, in which case they reuse that transaction's connection and
' enlist their commands in it. They then build the SQL and release the connection only if they
' opened it themselves. Queries start from SqlSelect, take their WHERE conditions from
' MontaFiltros and copy each row into an object through CarregaDR. Failures are wrapped in
' ApplicationException with messages from ML.Valor and raised after the routine's own connection
' is released.
Imports SyleNia
Imports TeldeRex

#Region "Classe - DBAfastamento"

''' <summary>
''' Every routine here is Shared; callers pass in the BOAfastamento to load, save or remove, or a
''' filter object, rather than creating an instance of this class.
''' </summary>
Public Class DBAfastamento

    Friend BOAfastamento As Object

#Region "Funções e Rotinas Públicas (Carrega, Salva, Remove)"

    ''' <summary>
    ''' Rotina de Carga de um objeto (BOAfastamento) a partir do banco de dados.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOAfastamento, ByVal CodAfastamento as Integer,
                          Optional ByVal Trans As Object = Nothing) as Boolean
        Dim oDBConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As System.Text.StringBuilder
        ' oError holds a failure from the query block so that the connection can be released
        ' before the error is raised at the end.
        Dim oError As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bExiste As Boolean = False

        ' With no transaction, the routine opens its own connection on the database the object
        ' reports in CurrentDB. A failure at this point is wrapped and thrown at once, because
        ' nothing has been acquired yet that would need releasing.
        If Trans Is Nothing Then
            Try
                oDBConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAFASTAMENTOSSingular")), ex)
            End Try
        Else
            ' Trans is late-bound. Its Connection is reused, so this routine must not release it;
            ' the check before the release enforces that.
            oDBConn = Trans.Connection
        End If

        Try
            sSQL = New System.Text.StringBuilder()
            sSQL.Append(SqlSelect)
            ' The column is unqualified; SqlSelect reads from AFASTAMENTOS alone, so it resolves
            ' to that table.
            sSQL.Append("WHERE  COD_AFASTAMENTO = @COD_AFASTAMENTO ")

            Using oCmd As New SqlClient.SqlCommand(sSQL.ToString, oDBConn)
                oCmd.Parameters.AddWithValue("@COD_AFASTAMENTO", CodAfastamento)
                ' SqlClient refuses to run a command on a connection with a pending local
                ' transaction unless the command carries that transaction, so every command built
                ' on a caller's connection is enlisted this way.
                If Trans IsNot Nothing Then oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)

                oDR = oCmd.ExecuteReader()
                ' Only the first row is read. The return value tells the caller whether the code
                ' was found, and obj keeps its earlier field values when it was not.
                If oDR.Read Then
                    bExiste = True
                    DBAfastamento.CarregaDR(oDR, obj)
                End If
                ' The reader is closed inside the Using so the connection is free for the caller's
                ' next command on the same transaction.
                oDR.Close()
            End Using

        Catch ex As Exception
            ' oDR may still be Nothing here if the failure came before ExecuteReader returned.
            DBControl.FechaDataReader(oDR)
            oError = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabAFASTAMENTOSSingular")), ex)
        End Try

        ' Released only when this routine opened the connection; a caller's transaction keeps its
        ' connection open.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oDBConn)

        If oError IsNot Nothing Then Throw oError
        Return bExiste
    End Function

    ''' <summary>
    ''' Rotina de carga de uma ARRAY de objetos (BOAfastamento) a partir do banco de dados.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroAfastamento, Optional ByVal nMaxReg As Integer = 0,
                                          Optional ByVal Trans As Object = Nothing) As BOAfastamento()
        Dim oDBConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As System.Text.StringBuilder
        Dim oError As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim objArray As New ArrayList
        Dim obj As BOAfastamento


        If Trans Is Nothing Then
            Try
                ' Always connects to eDatabases.Producao; there is no object here whose CurrentDB
                ' could be asked.
                oDBConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                ' This message is fixed text, not a lookup through ML.Valor like the other
                ' routines use.
                Throw New ApplicationException("Afastamento: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oDBConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sSQL = New System.Text.StringBuilder()
                sSQL.Append(SqlSelect)
                ' The join supplies the X alias that the name filter in MontaFiltros refers to.
                ' Because it is a LEFT JOIN, leaves without a matching person are still returned,
                ' and no PESSOAS column is selected.
                sSQL.Append("LEFT JOIN PESSOAS X ON X.COD_PESSOA = P.COD_PESSOA ")
                If nMaxReg > 0 Then
                    ' This runs before the filters are appended, so it only touches the leading
                    ' SELECT from SqlSelect. Example: nMaxReg 50 gives "SELECT TOP 50
                    ' P.COD_AFASTAMENTO ...".
                    sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                ' bWhere starts as False because SqlSelect has no WHERE. The first filter opens
                ' the WHERE and the rest join with AND.
                MontaFiltros(Filtro, sSQL, oCmd, bWhere)
                ' CommandText is assigned only after MontaFiltros has finished, because the
                ' filters extend the SQL text while adding their parameters to this same command.
                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oDBConn
                If Trans IsNot Nothing Then oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)

                ' Each row becomes a new BOAfastamento. An empty result yields an empty array, not
                ' Nothing.
                oDR = oCmd.ExecuteReader()
                While oDR.Read
                    obj = New BOAfastamento()
                    CarregaDR(oDR, obj)
                    objArray.Add(obj)
                End While
                oDR.Close()
                ' Clearing oDR after closing it leaves the catch block with no open reader to
                ' close.
                oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oError = New ApplicationException("Erro durante a carga do array de Afastamento. ", ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oDBConn)

        If oError IsNot Nothing Then Throw oError
        ' ArrayList.ToArray with an element type builds an array of that type, which CType then
        ' casts to BOAfastamento().
        Return CType(objArray.ToArray(GetType(BOAfastamento)), BOAfastamento())
    End Function


    ''' <summary>
    ''' Looks up a leave by the pair of leave type and start date, the same pair named in Salva's
    ''' duplicate-key message. It fills obj and returns True when a row matches. Both arguments are
    ''' read through .Value, so each must hold a value; otherwise Nullable raises
    ''' InvalidOperationException, which the catch reports as a load error.
    ''' </summary>
    Public Shared  Function CarregaAK1(ByRef obj As BOAfastamento, ByVal CodAfastamentoTipo As Integer?, 
									ByVal DataInicio As DateTime?, Optional ByVal Trans As Object = Nothing)
        Dim oDBConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As System.Text.StringBuilder
        Dim oError As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bExiste As Boolean = False

        If Trans Is Nothing Then
            Try
                oDBConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAFASTAMENTOSSingular")), ex)
            End Try
        Else
            oDBConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand

                sSQL = New System.Text.StringBuilder()
                sSQL.Append(SqlSelect)

                ' The columns are unqualified, and the DATA_INICIO comparison is an exact DateTime
                ' match, so the time part must match as well.
                sSQL.Append("WHERE  COD_AFASTAMENTO_TIPO = @COD_AFASTAMENTO_TIPO ")
                oCmd.Parameters.AddWithValue("@COD_AFASTAMENTO_TIPO", CodAfastamentoTipo.Value)

                sSQL.Append("AND  DATA_INICIO = @DATA_INICIO ")
                oCmd.Parameters.AddWithValue("@DATA_INICIO", DataInicio.Value)


                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oDBConn
                If Trans IsNot Nothing Then oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)

                    oDR = oCmd.ExecuteReader()
                ' Only the first matching row is loaded, even if the pair occurs more than once.
                If oDR.Read Then
                    bExiste = True
                        DBAfastamento.CarregaDR( oDR, obj)
                End If

                    oDR.Close()
                    oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oError = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabAFASTAMENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oDBConn)

        If oError IsNot Nothing Then Throw oError
        Return bExiste
    End Function

    ''' <summary>
    ''' Fills a late-bound list control with one item per leave. It leaves out the codes whose
    ''' values already appear in oExceptionList. Each item shows person name, leave reason and start
    ''' date, and its value is the leave code.
    ''' </summary>
    Public Shared  Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroAfastamento, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0,
	Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        Dim oDBConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As System.Text.StringBuilder
        Dim oError As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                ' Uses the database given in UseDB, which is production by default.
                oDBConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAFASTAMENTOSSingular")), ex)
            End Try
        Else
            oDBConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand

                sSQL = New System.Text.StringBuilder()
                ' The SELECT is built here instead of taken from SqlSelect. That way TOP goes
                ' straight after SELECT and only the four display columns are read. Their order
                ' matters because the loop below reads them by position: 0 code, 1 start date, 2
                ' reason, 3 name.
                sSQL.Append("SELECT	")
                If nMaxReg > 0 Then
                    sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sSQL.Append("P.COD_AFASTAMENTO, P.DATA_INICIO, C.MOTIVO, X.NOME ")
                sSQL.Append("FROM	AFASTAMENTOS AS P ")
                ' The INNER JOINs drop leaves with no matching person or leave type. The P and X
                ' aliases are the ones MontaFiltros writes.
                sSQL.Append("     INNER JOIN PESSOAS X ON X.COD_PESSOA = P.COD_PESSOA ")
                sSQL.Append("     INNER JOIN AFASTAMENTO_TIPOS C ON C.COD_AFASTAMENTO_TIPO = P.COD_AFASTAMENTO_TIPO ")

                ' bWhere comes back True if any filter was written, which tells the exclusion
                ' clause below whether to open WHERE or continue with AND.
                Call MontaFiltros(Filtro, sSQL, oCmd, bWhere)

                ' A Nothing or empty exception list adds no exclusion at all.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then 
                    If bWhere = False Then
                        sSQL.Append(" WHERE ")
                        bWhere = True
                    Else
                        sSQL.Append(" AND ")
                    End If
                    sSQL.Append(" COD_AFASTAMENTO NOT IN ( ")
                    Dim oCods As New System.Text.StringBuilder
                    Dim nExcecao As Integer = 0
                    ' Each excluded value gets its own numbered parameter, which keeps the values
                    ' out of the SQL text. For example, three items give NOT IN (
                    ' @CodExcecao0,@CodExcecao1,@CodExcecao2 ).
                    For Each oItem As ListItem In oExceptionList.Items
                        If oCods.Length > 0 Then oCods.Append(",")
                        oCods.Append("@CodExcecao" & nExcecao.ToString)
                        oCmd.Parameters.AddWithValue("@CodExcecao" & nExcecao.ToString, oItem.Value)
                        nExcecao += 1
                    Next
                    sSQL.Append(oCods.ToString)
                    sSQL.Append(" ) ")
                End If

                ' The ordering is positional: the second selected column is P.DATA_INICIO, so
                ' items appear by start date.
                sSQL.Append("ORDER BY 2 ")


                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oDBConn
                If Trans IsNot Nothing Then oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)

                    oDR = oCmd.ExecuteReader()
                    ' The list is cleared only after ExecuteReader returns, so a query that fails
                    ' to run leaves the previous items in place.
                    oList.Items.Clear()
                    while  oDR.Read()
                        Dim sData as DateTime = Nothing
                        ' The start date is turned into text and parsed again under the current
                        ' culture before it is formatted below.
                        sData = date.Parse( oDR.Item(1).ToString)

                        ' The item text has the form "name - reason (dd/MM/yyyy)", built from
                        ' columns 3, 2 and the parsed date. The item value is the leave code
                        ' converted to a string.
                        oList.Items.Add(New ListItem(String.Format("{0} - {1} ({2})", oDR.Item(3),   oDR.Item(2),  Format(sData, "dd/MM/yyyy")  ), CType(oDR.Item(0), String)))

					End While
                    oDR.Close()
                    oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oError = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabAFASTAMENTOSPlural")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oDBConn)

        If oError IsNot Nothing Then Throw oError
    End Sub

#End Region

#Region "Rotinas Privadas"

    ''' <summary>
    ''' Método que monta os filtros
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroAfastamento, _
                                             ByRef sb As System.Text.StringBuilder, _
                                              ByRef oCmd As SqlClient.SqlCommand, _
                                              ByRef bWhere As Boolean)

		' A Nothing filter adds no conditions and leaves bWhere as it was. Otherwise each field
		' that is set adds one condition and its parameter to the same command.
		If Filtro IsNot Nothing then

            '
            ' Coluna COD_AFASTAMENTO
            '
            If Filtro.CodAfastamento.HasValue then
                ' This WHERE/AND switch repeats in every block, so each condition works whether it
                ' comes first or later. Callers that append their own conditions afterwards rely
                ' on the updated bWhere to continue correctly.
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	COD_AFASTAMENTO = @CodAfastamento ")
                oCmd.Parameters.AddWithValue("@CodAfastamento", Filtro.CodAfastamento.Value)
			End If

            If Filtro.CodAfastamentoI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	COD_AFASTAMENTO >= @CodAfastamentoI ")
                oCmd.Parameters.AddWithValue("@CodAfastamentoI", Filtro.CodAfastamentoI.Value)
            End If

            If Filtro.CodAfastamentoF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	COD_AFASTAMENTO <= @CodAfastamentoF ")
                oCmd.Parameters.AddWithValue("@CodAfastamentoF", Filtro.CodAfastamentoF.Value)
            End If

            '
            ' Coluna COD_AFASTAMENTO_TIPO
            '
            If Filtro.CodAfastamentoTipo.HasValue then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_AFASTAMENTO_TIPO = @CodAfastamentoTipo ")
                oCmd.Parameters.AddWithValue("@CodAfastamentoTipo", Filtro.CodAfastamentoTipo.Value)
			End If

            If Filtro.CodAfastamentoTipoI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_AFASTAMENTO_TIPO >= @CodAfastamentoTipoI ")
                oCmd.Parameters.AddWithValue("@CodAfastamentoTipoI", Filtro.CodAfastamentoTipoI.Value)
            End If

            If Filtro.CodAfastamentoTipoF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_AFASTAMENTO_TIPO <= @CodAfastamentoTipoF ")
                oCmd.Parameters.AddWithValue("@CodAfastamentoTipoF", Filtro.CodAfastamentoTipoF.Value)
            End If

            '
            ' Coluna COD_CENTRAL
            '
            If Filtro.CodCentral.HasValue then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Columns that AFASTAMENTO_TIPOS or PESSOAS could also hold are prefixed with P,
                ' so they resolve when those tables are joined.
                sb.Append("	P.COD_CENTRAL = @CodCentral ")
                oCmd.Parameters.AddWithValue("@CodCentral", Filtro.CodCentral.Value)
			End If

            If Filtro.CodCentralI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CENTRAL >= @CodCentralI ")
                oCmd.Parameters.AddWithValue("@CodCentralI", Filtro.CodCentralI.Value)
            End If

            If Filtro.CodCentralF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CENTRAL <= @CodCentralF ")
                oCmd.Parameters.AddWithValue("@CodCentralF", Filtro.CodCentralF.Value)
            End If

            '
            ' Coluna COD_PESSOA
            '
            If Filtro.CodPessoa.HasValue then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The P. and X. prefixes refer to the aliases of the queries in
                ' CarregaListaAK1Excecao and CarregaArray. SqlSelect defines the P alias.
                sb.Append("	P.COD_PESSOA = @CodPessoa ")
                oCmd.Parameters.AddWithValue("@CodPessoa", Filtro.CodPessoa.Value)
			End If

            If Filtro.CodPessoaI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PESSOA >= @CodPessoaI ")
                oCmd.Parameters.AddWithValue("@CodPessoaI", Filtro.CodPessoaI.Value)
            End If

            If Filtro.CodPessoaF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PESSOA <= @CodPessoaF ")
                oCmd.Parameters.AddWithValue("@CodPessoaF", Filtro.CodPessoaF.Value)
            End If

            '
            ' Coluna DATA_INICIO
            '
            If Filtro.DataInicio.HasValue then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	DATA_INICIO = @DataInicio ")
                oCmd.Parameters.AddWithValue("@DataInicio", Filtro.DataInicio.Value)
			End If


            ' When VerificaConflito is set, DataInicioI is not used as a lower bound here; the
            ' overlap test further down uses it as the start of the new leave instead.
            If Filtro.DataInicioI.HasValue AndAlso Not Filtro.VerificaConflito Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	DATA_INICIO >= @DataInicioI ")
                oCmd.Parameters.AddWithValue("@DataInicioI", Filtro.DataInicioI.Value)
            End If

            If Filtro.DataInicioF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	DATA_INICIO <= @DataInicioF ")
                oCmd.Parameters.AddWithValue("@DataInicioF", Filtro.DataInicioF.Value)
            End If

            '
            ' Coluna DIAS_AFASTAMENTO
            '
            If Filtro.DiasAfastamento.HasValue And Not Filtro.VerificaConflito Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' DiasAfastamento is an exact-length filter only outside conflict checks. With
                ' VerificaConflito set, it is the length of the new leave in the overlap test.
                sb.Append("	P.DIAS_AFASTAMENTO = @DiasAfastamento ")
                oCmd.Parameters.AddWithValue("@DiasAfastamento", Filtro.DiasAfastamento.Value)
			End If

            If Filtro.DiasAfastamentoI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	DIAS_AFASTAMENTO >= @DiasAfastamentoI ")
                oCmd.Parameters.AddWithValue("@DiasAfastamentoI", Filtro.DiasAfastamentoI.Value)
            End If

            If Filtro.DiasAfastamentoF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	DIAS_AFASTAMENTO <= @DiasAfastamentoF ")
                oCmd.Parameters.AddWithValue("@DiasAfastamentoF", Filtro.DiasAfastamentoF.Value)
            End If
            ' An empty or Nothing name adds no condition. The text goes into LIKE as given, so
            ' wildcards come from the caller; for example, "Mar%" matches names that start with
            ' Mar. The condition needs the PESSOAS join, which CarregaArray and
            ' CarregaListaAK1Excecao add.
            If Not String.IsNullOrEmpty(Filtro.NomePessoa) Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	X.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.NomePessoa)
            End If

            ' This block runs only when VerificaConflito, DataInicioI and DiasAfastamento are all
            ' set. With VerificaConflito set but no DiasAfastamento, DataInicioI adds no date
            ' condition at all.
            If Filtro.DataInicioI.HasValue AndAlso Filtro.DiasAfastamento.HasValue AndAlso Filtro.VerificaConflito Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Conflict test: matches an existing leave whose period contains either the new
                ' start or the new end, or that starts inside the new period. The period runs from
                ' DATA_INICIO to DATA_INICIO plus DIAS_AFASTAMENTO, with both ends inclusive.
                ' Example: an existing start on day 8 with 3 days spans day 8 to day 11, so a new
                ' leave starting on day 10 matches.
                sb.Append(" ( @DataInicioI BETWEEN DATA_INICIO AND DATEADD(day, DIAS_AFASTAMENTO,DATA_INICIO) OR @DataFim BETWEEN DATA_INICIO AND DATEADD(day, DIAS_AFASTAMENTO,DATA_INICIO) OR DATA_INICIO BETWEEN @DataInicioI AND @DataFim )")
                ' @DataFim is the end of the new leave, its start plus its day count; for example,
                ' a start on day 10 with DiasAfastamento 5 gives day 15. @DataInicioI is added
                ' here because the lower-bound block above was skipped.
                oCmd.Parameters.AddWithValue("@DataFim",  Filtro.DataInicioI.Value.AddDays(CDbl( Filtro.DiasAfastamento.Value ))  )
                oCmd.Parameters.AddWithValue("@DataInicioI", Filtro.DataInicioI.Value)
            End If

            ' Keeps leaves whose period overlaps the search window, with both ends inclusive,
            ' whichever of the two starts first. For example, a window from day 1 to day 7 and a
            ' leave starting on day 6 with 4 days (day 6 to day 10) match through the leave's
            ' start.
            If Filtro.DataInicioPesquisaI.HasValue AndAlso Filtro.DataInicioPesquisaF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" ( DATA_INICIO BETWEEN @DataInicioI AND @DataFim ")
                sb.Append(" OR DATEADD(day, DIAS_AFASTAMENTO, DATA_INICIO) BETWEEN @DataInicioI AND @DataFim ")
                sb.Append(" OR @DataInicioI BETWEEN DATA_INICIO AND DATEADD(day, DIAS_AFASTAMENTO, DATA_INICIO) ")
                sb.Append(" OR @DataFim BETWEEN DATA_INICIO AND DATEADD(day, DIAS_AFASTAMENTO, DATA_INICIO) )")

                oCmd.Parameters.AddWithValue("@DataInicioI", Filtro.DataInicioPesquisaI.Value)
                oCmd.Parameters.AddWithValue("@DataFim", Filtro.DataInicioPesquisaF.Value)


            End If

        End If
    End Sub

    ''' <summary>
    ''' Rotina que devolve a string com o Comando do SQL do SELECT
    ''' </summary>
    Protected Shared Function SqlSelect() as String
		Dim sb as new System.Text.StringBuilder

        ' The text has no WHERE and ends with a space after the P alias, so callers can append
        ' JOIN or WHERE text directly. These column names are the ones CarregaDR reads by name.
        sb.Append("SELECT	P.COD_AFASTAMENTO ")
        sb.Append("	,P.COD_AFASTAMENTO_TIPO ")
        sb.Append("	,P.COD_CENTRAL ")
        sb.Append("	,P.COD_PESSOA ")
        sb.Append("	,P.DATA_INICIO ")
        sb.Append("	,P.DIAS_AFASTAMENTO ")
        sb.Append("FROM	AFASTAMENTOS AS P ")

		return sb.ToString
    End Function

    ''' <summary>
    ''' Rotina que preenche o objeto com os dados lidos a partir do SqlDataReader
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOAfastamento)

		' Each column is checked against DBNull and mapped to Nothing, so the object's nullable
		' fields mirror NULL columns. Every field is overwritten, so nothing is left from an
		' earlier load. The reader must expose all six SqlSelect columns by name.
		If oDR("COD_AFASTAMENTO") IsNot System.DBNull.Value Then
            obj._CodAfastamento = CType(oDR("COD_AFASTAMENTO"), Int32?)
        Else
            obj._CodAfastamento = Nothing
        End If

        If oDR("COD_AFASTAMENTO_TIPO") IsNot System.DBNull.Value Then
            obj._CodAfastamentoTipo = CType(oDR("COD_AFASTAMENTO_TIPO"), Int32?)
        Else
            obj._CodAfastamentoTipo = Nothing
        End If

        If oDR("COD_CENTRAL") IsNot System.DBNull.Value Then
            obj._CodCentral = CType(oDR("COD_CENTRAL"), Int32?)
        Else
            obj._CodCentral = Nothing
        End If

        If oDR("COD_PESSOA") IsNot System.DBNull.Value Then
            obj._CodPessoa = CType(oDR("COD_PESSOA"), Int32?)
        Else
            obj._CodPessoa = Nothing
        End If

        If oDR("DATA_INICIO") IsNot System.DBNull.Value Then
            obj._DataInicio = CType(oDR("DATA_INICIO"), DateTime?)
        Else
            obj._DataInicio = Nothing
        End If

        If oDR("DIAS_AFASTAMENTO") IsNot System.DBNull.Value Then
            obj._DiasAfastamento = CType(oDR("DIAS_AFASTAMENTO"), Int32?)
        Else
            obj._DiasAfastamento = Nothing
        End If


    End Sub

#End Region

    ''' <summary>
    ''' Deletes the person's rows in ESCALAS_ALOCACAO whose schedule in escalas starts within the
    ''' leave period. The period's dates are read from the stored AFASTAMENTOS row, so only the
    ''' person and leave codes come from obj. The routine always opens its own connection from
    ''' obj.CurrentDB.
    ''' </summary>
    Public Shared Sub ApagarAlocacoes(ByRef obj As BOAfastamento, Optional ByVal Trans As Object = Nothing)
        Dim oDBConn As SqlClient.SqlConnection = Nothing

        Try
            oDBConn = DBControl.GetDBConnection(obj.CurrentDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAFASTAMENTOSSingular")), ex)

        End Try
        
        ' Trans is replaced by a new transaction on this routine's own connection, so a
        ' transaction passed in by the caller is not used.
        Trans = oDBConn. BeginTransaction 
        Using oCmd As New SqlClient.SqlCommand()
        	oCmd.Connection = oDBConn
        	oCmd.Transaction = Trans
            Try
            Dim sSQL As New System.Text.StringBuilder
            oCmd.CommandText = "DELETE from ESCALAS_ALOCACAO where COD_PESSOA=@COD_PESSOA and COD_ESCALAS in "
            oCmd.CommandText &= "(select COD_ESCALAS "
            oCmd.CommandText &= "from escalas "
            oCmd.CommandText &= "where HORARIO_INICIO >= (select data_inicio from AFASTAMENTOS where COD_AFASTAMENTO=@COD_AFASTAMENTO) "
            ' In SQL Server, adding an integer to a datetime adds that many days, and the < makes
            ' the end exclusive. For example, a start on day 3 with 2 days keeps schedules
            ' starting on day 3 and day 4 only.
            oCmd.CommandText &= "and HORARIO_INICIO < (select data_inicio+DIAS_AFASTAMENTO from AFASTAMENTOS where COD_AFASTAMENTO=@COD_AFASTAMENTO))"
            ' Both values come from obj's public properties, so the leave must already be saved
            ' and have a code.
            oCmd.Parameters.AddWithValue("@COD_PESSOA", obj.CodPessoa)
            oCmd.Parameters.AddWithValue("@COD_AFASTAMENTO", obj.CodAfastamento)
            ' The transaction is committed only if at least one allocation row was deleted; when
            ' none was, it is rolled back.
            If oCmd.ExecuteNonQuery = 0 Then

    			Dim ex As New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabAFASTAMENTOSSingular")))
                Trans.Rollback
    			Trans.Dispose
    			Trans = Nothing
            Else
                Trans.Commit
                Trans.Dispose
                Trans = Nothing
            End If
            Catch
                ' SqlTransaction.Connection is Nothing once the transaction has been committed or
                ' rolled back, so the rollback is attempted only while it is still live. The
                ' original exception is then rethrown without wrapping.
                If Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback
                    Trans.Dispose
                    Trans = Nothing
                End If
                Throw
            Finally
                ' The Finally releases the connection on every path, success or failure.
                DBControl.ReleaseDBConnection(oDBConn)
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Rotina que grava o objeto no banco de dados. 
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOAfastamento, Optional ByVal Trans As Object = Nothing)
        ' Inserts when obj has no code and updates otherwise. After an insert, the new identity is
        ' read back into obj.
        Dim oDBConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As System.Text.StringBuilder
        Dim oError As ApplicationException = Nothing
        Dim bIsInsert As Boolean = False

        ' bTransacaoExterna records whether the caller owns the transaction. Only when it is False
        ' does this routine begin, commit, roll back and dispose the transaction and release the
        ' connection.
        Dim bTransacaoExterna As Boolean

        If Trans Is Nothing Then
            bTransacaoExterna = False
            Try
                oDBConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAFASTAMENTOSSingular")), ex)
            End Try

        Else
            bTransacaoExterna = True
            oDBConn = Trans.Connection
        End If

        Try

            If Not bTransacaoExterna Then
                Trans = oDBConn.BeginTransaction
            End If

            Using oCmd As New SqlClient.SqlCommand()
                oCmd.Connection = oDBConn
                oCmd.Transaction = Trans
                
                sSQL = New System.Text.StringBuilder()
                With oCmd
                    ' An insert lets the database assign COD_AFASTAMENTO, so that column is absent
                    ' from the column list. The update uses it only in its WHERE clause.
                    If obj._CodAfastamento Is Nothing Then
                        bIsInsert = True
                        sSQL.Append("INSERT INTO AFASTAMENTOS( ")
                        sSQL.Append("	COD_AFASTAMENTO_TIPO ")
                        sSQL.Append("	,COD_CENTRAL ")
                        sSQL.Append("	,COD_PESSOA ")
                        sSQL.Append("	,DATA_INICIO ")
                        sSQL.Append("	,DIAS_AFASTAMENTO ")
                        sSQL.Append(") VALUES ( ")
                        sSQL.Append("	@COD_AFASTAMENTO_TIPO ")
                        sSQL.Append("	,@COD_CENTRAL ")
                        sSQL.Append("	,@COD_PESSOA ")
                        sSQL.Append("	,@DATA_INICIO ")
                        sSQL.Append("	,@DIAS_AFASTAMENTO ")
                        sSQL.Append(") ")
                    Else
                        sSQL.Append("UPDATE AFASTAMENTOS SET ")
                        sSQL.Append("	COD_AFASTAMENTO_TIPO = @COD_AFASTAMENTO_TIPO ")
                        sSQL.Append("	,COD_CENTRAL = @COD_CENTRAL ")
                        sSQL.Append("	,COD_PESSOA = @COD_PESSOA ")
                        sSQL.Append("	,DATA_INICIO = @DATA_INICIO ")
                        sSQL.Append("	,DIAS_AFASTAMENTO = @DIAS_AFASTAMENTO ")
                        sSQL.Append("WHERE	COD_AFASTAMENTO = @COD_AFASTAMENTO ")
                        .Parameters.AddWithValue("@COD_AFASTAMENTO", obj._CodAfastamento.Value)
                    End If

                    ' A field that is Nothing is sent as DBNull with an explicit SqlDbType instead
                    ' of a type inferred from the value. Both the INSERT and UPDATE texts expect
                    ' all five parameters.
                    If obj._CodAfastamentoTipo.HasValue Then
                        .Parameters.AddWithValue("@COD_AFASTAMENTO_TIPO", obj._CodAfastamentoTipo.Value)
                    Else
                        .Parameters.Add("@COD_AFASTAMENTO_TIPO", SqlDbType.Int)
                        .Parameters("@COD_AFASTAMENTO_TIPO").Value = System.DBNull.Value
                    End If
                    If obj._CodCentral.HasValue then
                        .Parameters.AddWithValue("@COD_CENTRAL", obj._CodCentral.Value)
                    Else
                        .Parameters.Add("@COD_CENTRAL", SqlDbType.Int)
                        .Parameters("@COD_CENTRAL").Value = System.DBNull.Value
                    End If
                    If obj._CodPessoa.HasValue then
                        .Parameters.AddWithValue("@COD_PESSOA", obj._CodPessoa.Value)
                    Else
                        .Parameters.Add("@COD_PESSOA", SqlDbType.Int)
                        .Parameters("@COD_PESSOA").Value = System.DBNull.Value
                    End If
                    If obj._DataInicio.HasValue then
                        .Parameters.AddWithValue("@DATA_INICIO", obj._DataInicio.Value)
                    Else
                        .Parameters.Add("@DATA_INICIO", SqlDbType.DateTime)
                        .Parameters("@DATA_INICIO").Value = System.DBNull.Value
                    End If
                    If obj._DiasAfastamento.HasValue then
                        .Parameters.AddWithValue("@DIAS_AFASTAMENTO", obj._DiasAfastamento.Value)
                    Else
                        .Parameters.Add("@DIAS_AFASTAMENTO", SqlDbType.Int)
                        .Parameters("@DIAS_AFASTAMENTO").Value = System.DBNull.Value
                    End If
                    
                    .CommandText = sSQL.ToString
                    ' Zero affected rows means the update found no row with that code. The error
                    ' is recorded, a transaction this routine owns is rolled back, and Exit Try
                    ' runs the Finally before the error is thrown at the end.
                    If .ExecuteNonQuery() = 0 Then
                        oError = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabAFASTAMENTOSSingular")))
                        If Not bTransacaoExterna Then
                            Trans.Rollback
                            Trans.Dispose
                            Trans = Nothing
                        End If

                        Exit Try
                    End If

                    If bIsInsert Then
                        oCmd.Parameters.Clear()
                        ' SELECT @@IDENTITY runs on the same connection and transaction right
                        ' after the insert and returns the last identity value generated in that
                        ' session.
                        oCmd.CommandText = "SELECT @@IDENTITY"
                        obj._CodAfastamento = CInt(oCmd.ExecuteScalar())
                    End If
                End With
            End Using

            If Not bTransacaoExterna Then
                Trans.Commit
                Trans.Dispose
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' Duplicate-key errors become a message naming leave type and start date as the pair
            ' that may not repeat. Any other SQL error gets the generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oError = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), _
                                              ML.Valor("TabAFASTAMENTOSSingular"), _
                                              String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), _
                                              ML.Valor("frmAfastamentosColCOD_AFASTAMENTO_TIPO"), _
                                              ML.Valor("frmAfastamentosColDATA_INICIO"))), ex)
            Else
                oError = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabAFASTAMENTOSSingular")), ex)
            End If

            If Not bTransacaoExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback
                Trans.Dispose
                Trans = Nothing
            End If
			' The Finally still runs before this exception leaves the method, so an insert's code
			' is cleared and the connection is released.
			throw oError

        Catch ex As Exception
            oError = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabAFASTAMENTOSSingular")), ex)

            If Not bTransacaoExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback
                Trans.Dispose
                Trans = Nothing
            End If
            throw oError

        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code.
            If bIsInsert AndAlso oError IsNot Nothing Then obj._CodAfastamento = Nothing
            ' Only a connection this routine opened is released. A caller's transaction keeps its
            ' connection, and the caller must commit or roll it back.
            If Not bTransacaoExterna Then DBControl.ReleaseDBConnection(oDBConn)
        End Try

        ' This is reached with an error only through the Exit Try path, because both catch blocks
        ' throw directly.
        If oError IsNot Nothing Then Throw oError
    End Sub

    ''' <summary>
    ''' Rotina que remove o objeto no banco de dados. 
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOAfastamento, Optional ByVal Trans As Object = Nothing)
        Dim oDBConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As System.Text.StringBuilder
        Dim oError As ApplicationException = Nothing
        Dim bTransacaoExterna As Boolean

        If Trans Is Nothing Then
            bTransacaoExterna = False
            Try
                oDBConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAFASTAMENTOSSingular")), ex)
            End Try
        Else
            bTransacaoExterna = True
            oDBConn = Trans.Connection
        End If


        Try

            If Not bTransacaoExterna Then
                Trans = oDBConn.BeginTransaction
            End If

            ' The DELETE runs in a transaction even though it is a single statement, so a failure
            ' leaves the caller's or this routine's transaction to be rolled back as a whole.
            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oDBConn
                oCmd.Transaction = Trans

                With oCmd
                    sSQL = New System.Text.StringBuilder()
                    sSQL.Append("DELETE FROM AFASTAMENTOS ")
                    sSQL.Append("WHERE	COD_AFASTAMENTO = @COD_AFASTAMENTO ")

                    ' obj must already have a code. An empty code makes .Value raise
                    ' InvalidOperationException, which is reported as a removal error.
                    .Parameters.AddWithValue("@COD_AFASTAMENTO", obj._CodAfastamento.Value)
                    .CommandText = sSQL.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bTransacaoExterna Then
                Trans.Commit
                Trans.Dispose
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' An error number equal to SQL_POSSUI_DEPENDENCIAS gets the dependency message; any
            ' other SQL error gets the generic removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oError = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabAFASTAMENTOSSingular")), ex)
            Else
                oError = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabAFASTAMENTOSSingular")), ex)
            End If
            If Not bTransacaoExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback
                Trans.Dispose
                Trans = Nothing
            End If

        Catch ex As Exception
            oError = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabAFASTAMENTOSSingular")), ex)

            If Not bTransacaoExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback
                Trans.Dispose
                Trans = Nothing
            End If
        End Try

        ' Unlike in Salva, the catch blocks here only record the error, so the release and the
        ' throw come after the Try. A failure is raised only once this routine's own connection
        ' has been given back.
        If Not bTransacaoExterna Then DBControl.ReleaseDBConnection(oDBConn)

        If oError IsNot Nothing Then Throw oError
    End Sub

End Class
#End Region
