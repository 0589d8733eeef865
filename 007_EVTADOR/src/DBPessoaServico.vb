' Reads and writes the links between people and support services kept in PESSOAS_SERVICOS, through
' shared methods that load one link by key or by person and service, load arrays, fill list
' controls or a string, and save or delete single rows. Each method either opens its own
' connection through DBControl and releases it before an error leaves the method, or borrows the
' connection of a passed transaction and leaves it to the caller. Queries are built in
' StringBuilders. SqlSelect gives the base columns that CarregaDR maps onto a BOPessoaServico, and
' MontaFiltros appends parameterized conditions on alias P while tracking whether WHERE was
' written. SalvaListaCodPessoa and SalvaListaCodServico read the current links with the list
' loaders, then issue inserts and deletes in one transaction. Failures are wrapped in
' ApplicationException.
Imports SyleNia.DBControl
Imports TeldeRex

Public Class DBPessoaServico

    Friend BOPessoaServico As Object
    ''' <summary>
    ''' Both table constants keep their surrounding spaces because they serve two roles: FROM text
    ''' in the list loaders, and markers that MontaFiltros searches the SQL for to decide whether
    ''' alias P1 or S is already joined. Changing the spacing or the alias here changes which
    ''' condition MontaFiltros writes.
    ''' </summary>
    Private Const cTabelaPessoa As String = " PESSOAS P1 "
    Private Const cTabelaServico As String = " SERVICOS_APOIO S "

    ''' <summary>
    ''' Loads the link whose COD_PESSOA_SERVICO equals CodPessoaServico into obj and returns True.
    ''' When no row matches it returns False and leaves obj untouched. With Trans Nothing it opens a
    ''' connection for obj.CurrentDB and releases it. With a transaction it reuses Trans.Connection,
    ''' which stays open. Trans is late bound, so it must expose Connection and be assignable to
    ''' SqlCommand.Transaction.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOPessoaServico, ByVal CodPessoaServico As Integer, _
                                   Optional ByVal Trans As Object = Nothing) As Boolean

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim e As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bLoaded As Boolean = False

        ' A connection failure is rethrown at once, since nothing has been opened yet that would
        ' need releasing.
        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOAS_SERVICOSSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            sb = New System.Text.StringBuilder
            sb.Append(SqlSelect)
            ' This is appended right after SqlSelect's FROM clause, so the key condition is the
            ' only WHERE condition.
            sb.Append("WHERE  COD_PESSOA_SERVICO = @COD_PESSOA_SERVICO ")
            Using oCmd As New SqlClient.SqlCommand(sb.ToString, cn)
                oCmd.Parameters.AddWithValue("@COD_PESSOA_SERVICO", CodPessoaServico)

                ' A command on a connection with a pending local transaction must carry that
                ' transaction, otherwise SqlClient refuses to execute it.
                If Not Trans Is Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader
                ' Only the first row is read. Since the key is matched exactly, at most one link
                ' is expected.
                If oDR.Read Then
                    bLoaded = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' The error is stored rather than thrown, so the connection below is released first.
            ' FechaDataReader may receive Nothing when ExecuteReader itself failed.
            FechaDataReader(oDR)
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabPESSOAS_SERVICOSSingular")), ex)
        End Try
        ' Only a connection opened here is released. A transaction's connection belongs to the
        ' caller.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
        If Not e Is Nothing Then Throw e
        Return bLoaded
    End Function


    ''' <summary>
    ''' Same flow as Carrega, but finds the link by the pair of person and service codes. Both
    ''' arguments must hold values. Reading .Value of an empty Nullable throws
    ''' InvalidOperationException inside the Try, and that comes back as the wrapped load error
    ''' after the connection is released.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOPessoaServico, ByVal CodPessoa As System.Nullable(Of Integer), ByVal CodServico As System.Nullable(Of Integer), _
                                   Optional ByVal Trans As Object = Nothing)

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim e As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bLoaded As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOAS_SERVICOSSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append(SqlSelect)
                sb.Append("WHERE  COD_PESSOA = @COD_PESSOA ")
                ' Each parameter is added together with the condition text that uses it. The
                ' command text is assigned only once the builder is complete.
                oCmd.Parameters.AddWithValue("@COD_PESSOA", CodPessoa.Value)
                sb.Append("AND  COD_SERVICO = @COD_SERVICO ")
                oCmd.Parameters.AddWithValue("@COD_SERVICO", CodServico.Value)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = cn
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bLoaded = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' The reader is set to Nothing after closing, so the catch block never passes an
                ' already closed reader to FechaDataReader.
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabPESSOAS_SERVICOSSingular")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
        If Not e Is Nothing Then Throw e
        Return bLoaded
    End Function


    ''' <summary>
    ''' Returns every link matching Filtro as a typed array. A Nothing filter returns all rows, and
    ''' nMaxReg of zero or less means no limit. Unlike Carrega, it connects to eDatabases.Producao
    ''' whenever no transaction is given.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroPessoaServico, Optional ByVal nMaxReg As Integer = 0, _
                                        Optional ByVal Trans As Object = Nothing) As BOPessoaServico()

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim e As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bFirst As Boolean = False
        Dim al As New ArrayList
        Dim obj As BOPessoaServico

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Pessoa Serviço: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append(SqlSelect)
                ' SqlSelect begins with the six characters SELECT, so inserting at index 6 places
                ' the limit right after the keyword. For example, nMaxReg = 10 gives SELECT TOP 10
                ' followed by the tab and the column list. No ORDER BY is added, so the server
                ' decides which rows TOP keeps.
                If nMaxReg > 0 Then sb.Insert(6, String.Format(" TOP {0}", nMaxReg))
                ' bFirst starts False, so the first condition MontaFiltros writes opens the WHERE
                ' clause.
                MontaFiltros(Filtro, sb, oCmd, bFirst)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = cn
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                oDR = oCmd.ExecuteReader
                Do While oDR.Read
                    ' A new object is created per row so that no fields are shared between rows.
                    ' The list keeps the reader's row order.
                    obj = New BOPessoaServico
                    CarregaDR(oDR, obj)
                    al.Add(obj)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            e = New ApplicationException("Erro durante a carga do array de pessoas servicos. ", ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
        If Not e Is Nothing Then Throw e
        ' ToArray with the element type yields a typed array. Zero rows give an empty array rather
        ' than Nothing.
        Return CType(al.ToArray(GetType(BOPessoaServico)), BOPessoaServico())
    End Function


    ' Metodo para carregar o ComboBox das opções permitidas com Exceção
    ' Parâmetros 
    ' oList                     : O ComboBox que receberá a lista do BD
    ' oExceptionList            : ComboBox com a lista de Exceção (itens que não serão carregados)
    ' nMaxReg                   : Número máximo de registros (0 = sem limite)
    ' Trans                     : Objeto que dá acesso o objeto Transação

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroPessoaServico, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, _
                                   Optional ByVal Trans As Object = Nothing)
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim e As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bFirst As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOAS_SERVICOSSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append("SELECT	")
                If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                ' Each item shows the person code and service code joined by a dash, and carries
                ' COD_PESSOA_SERVICO as its value. For person 12 and service 3 the text is 12 - 3.
                ' The VARCHAR casts make ORDER BY 2 sort this text, so 12 - 3 comes before 3 - 1.
                sb.Append("COD_PESSOA_SERVICO, CAST(COD_PESSOA AS VARCHAR(11)) + ' - ' + CAST(COD_SERVICO AS VARCHAR(11)) ")
                ' The link table gets alias P, which is the alias MontaFiltros writes into its
                ' conditions.
                sb.Append("FROM	PESSOAS_SERVICOS AS P ")

                MontaFiltros(Filtro, sb, oCmd, bFirst)
                ' oExceptionList is late bound: it must expose Items with a Count, and every item
                ' must be a SyleNia.ListItem. Nothing or an empty list adds no NOT IN clause at
                ' all, so no empty parentheses reach the SQL.
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    ' bFirst tells whether MontaFiltros already opened the WHERE clause, so the
                    ' exclusion joins with WHERE or AND accordingly.
                    If Not bFirst Then
                        sb.Append(" WHERE ")
                        bFirst = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(" COD_PESSOA_SERVICO NOT IN ( ")
                    Dim sbCodList As New System.Text.StringBuilder
                    Dim nExcecao As Integer = 0
                    For Each oItem As SyleNia.ListItem In oExceptionList.Items
                        If sbCodList.Length > 0 Then sbCodList.Append(",")
                        ' One numbered parameter is used per excluded value instead of pasting
                        ' codes into the text. Two items give NOT IN ( @Excecao0,@Excecao1 ), with
                        ' each item's Value bound to its own name.
                        sbCodList.AppendFormat("@Excecao{0}", nExcecao)
                        oCmd.Parameters.AddWithValue(String.Format("@Excecao{0}", nExcecao), oItem.Value)
                        nExcecao += 1
                    Next
                    sb.Append(sbCodList.ToString)
                    sb.Append(" ) ")
                End If

                sb.Append("ORDER BY 2 ")
                oCmd.CommandText = sb.ToString
                oCmd.Connection = cn
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                oDR = oCmd.ExecuteReader
                ' The target list is cleared only after the query has run. A failure in
                ' ExecuteReader therefore leaves the old items in place.
                oList.Items.Clear()
                Do While oDR.Read
                    ' Column 1, the combined text, becomes the item text, and column 0, the link
                    ' code, becomes its value.
                    oList.Items.Add(New SyleNia.ListItem(CStr(oDR.Item(1)), CStr(oDR.Item(0))))
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabPESSOAS_SERVICOSPlural")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
        If Not e Is Nothing Then Throw e
    End Sub


    ''' <summary>
    ''' Fills oList with support services relative to person CodPessoa. With Dentro True it lists
    ''' the services linked to the person through PESSOAS_SERVICOS; with Dentro False, the services
    ''' with no link to that person. Each item shows the service name, carries COD_SERVICO as value
    ''' and holds the ATIVO flag. SalvaListaCodPessoa calls it with Dentro True, no filter and its
    ''' own transaction to read the current links.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodPessoa(ByVal oList As Object, ByVal CodPessoa As System.Nullable(Of Integer), _
                                       ByVal Dentro As Boolean, ByVal Filtro As FiltroPessoaServico, Optional ByVal nMaxReg As Integer = 0, _
                                       Optional ByVal Trans As Object = Nothing)

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim e As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bFirst As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOAS_SERVICOSSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append("SELECT	")
                If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                sb.Append("S.COD_SERVICO, S.NOME, S.ATIVO ")
                ' cTabelaServico puts SERVICOS_APOIO under alias S. This lets a ServicoAtivo
                ' filter in MontaFiltros use S.ATIVO directly instead of a subquery.
                sb.AppendFormat("FROM	{0} ", cTabelaServico)
                If Dentro Then
                    ' The inner join keeps only services with a link row under alias P. The person
                    ' condition is appended after MontaFiltros, so it and the filters share one
                    ' WHERE clause.
                    sb.Append(" INNER JOIN PESSOAS_SERVICOS P    ON P.COD_SERVICO = S.COD_SERVICO ")
                Else
                    ' The exclusion subquery opens the WHERE clause itself. That is why bFirst is
                    ' set to True below, so the filters continue with AND.
                    sb.Append(" WHERE   S.COD_SERVICO NOT IN ( ")
                    sb.Append("     SELECT  COD_SERVICO ")
                    sb.Append("     FROM    PESSOAS_SERVICOS ")
                    sb.Append("     WHERE   COD_PESSOA = @CodPessoa ")
                    sb.Append(" ) ")
                    oCmd.Parameters.AddWithValue("@CodPessoa", CodPessoa)
                    bFirst = True
                End If
                MontaFiltros(Filtro, sb, oCmd, bFirst)
                If Dentro Then
                    If Not bFirst Then
                        sb.Append(" WHERE ")
                        bFirst = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' A separate parameter name is used because MontaFiltros adds @CodPessoa when
                    ' Filtro.CodPessoa has a value.
                    sb.Append("	P.COD_PESSOA = @CodPessoaDentro ")
                    oCmd.Parameters.AddWithValue("@CodPessoaDentro", CodPessoa)
                End If

                ' Column 2 is S.NOME, so the services are sorted by name.
                sb.Append("ORDER BY 2 ")
                oCmd.CommandText = sb.ToString
                oCmd.Connection = cn
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                oDR = oCmd.ExecuteReader
                oList.Items.Clear()
                Do While oDR.Read
                    ' The item text is NOME, the value is COD_SERVICO, and the third argument is
                    ' the ATIVO flag. CBool throws on a null ATIVO, which ends the load with the
                    ' wrapped list error.
                    oList.Items.Add(New SyleNia.ListItemAtivo(CStr(oDR.Item(1)), CStr(oDR.Item(0)), CBool(oDR.Item(2))))
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabPESSOAS_SERVICOSPlural")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
        If Not e Is Nothing Then Throw e
    End Sub

    ''' <summary>
    ''' Selects services the same way as CarregaListaFKCodPessoa, but returns the matching service
    ''' codes as one comma-separated string instead of filling a list. Here SERVICOS_APOIO has alias
    ''' P and the link table has alias F, so MontaFiltros conditions on P apply to the service table
    ''' itself. An empty string comes back when nothing matches.
    ''' </summary>
    Public Shared Function CarregaStringFKCodPessoa(ByVal CodPessoa As System.Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroPessoaServico, _
                                                    Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As String

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim e As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bFirst As Boolean = False
        Dim Retorno As String = String.Empty

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOAS_SERVICOSSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append("SELECT	")
                If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                sb.Append("P.COD_SERVICO ")
                ' Because FROM is written with alias P rather than the cTabelaServico text,
                ' MontaFiltros does not find that text. A ServicoAtivo filter therefore uses its
                ' subquery form against P.COD_SERVICO.
                sb.Append("FROM	SERVICOS_APOIO P ")

                If Dentro Then
                    sb.Append(" INNER JOIN PESSOAS_SERVICOS F    ON P.COD_SERVICO = F.COD_SERVICO ")
                Else
                    sb.Append(" WHERE   P.COD_SERVICO NOT IN ( ")
                    sb.Append("     SELECT  COD_SERVICO ")
                    sb.Append("     FROM    PESSOAS_SERVICOS ")
                    sb.Append("     WHERE   COD_PESSOA = @CodPessoa ")
                    sb.Append(" ) ")
                    oCmd.Parameters.AddWithValue("@CodPessoa", CodPessoa)
                    bFirst = True
                End If

                MontaFiltros(Filtro, sb, oCmd, bFirst)
                If Dentro Then
                    If Not bFirst Then
                        sb.Append(" WHERE ")
                        bFirst = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	F.COD_PESSOA = @CodPessoa ")
                    oCmd.Parameters.AddWithValue("@CodPessoa", CodPessoa)
                End If

                ' No ORDER BY is added, so the order of codes in the result is whatever the server
                ' returns.
                oCmd.CommandText = sb.ToString
                oCmd.Connection = cn
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                oDR = oCmd.ExecuteReader
                Retorno = String.Empty
                Do While oDR.Read
                    ' Empty values are skipped. This covers a DBNull code, whose ToString is
                    ' empty.
                    If oDR.Item(0).ToString = String.Empty Then Continue Do
                    ' The first code starts the string, and each later one is appended after a
                    ' comma and a space. For example, codes 4, 7 and 9 give 4, 7, 9.
                    If Retorno = String.Empty Then
                        Retorno = String.Format("{0}", oDR.Item(0))
                    Else
                        Retorno = String.Format("{0}, {1}", Retorno, oDR.Item(0))
                    End If
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabPESSOAS_SERVICOSPlural")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
        If Not e Is Nothing Then Throw e

        Return Retorno
    End Function

    ''' <summary>
    ''' Does for people what CarregaListaFKCodPessoa does for services. With Dentro True it lists
    ''' the people linked to service CodServico; with Dentro False, the people with no link to it.
    ''' Each item shows the name and the short function name, carries COD_PESSOA as value and holds
    ''' the person's ATIVO flag. SalvaListaCodServico uses it with Dentro True to read the current
    ''' links.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodServico(ByVal oList As Object, ByVal CodServico As System.Nullable(Of Integer), ByVal Dentro As Boolean, _
                                               ByVal Filtro As FiltroPessoaServico, Optional ByVal nMaxReg As Integer = 0, _
                                               Optional ByVal Trans As Object = Nothing)

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim e As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bFirst As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOAS_SERVICOSSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append("SELECT	")
                If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                sb.Append(" P1.COD_PESSOA, P1.NOME, P1.COD_FP AS FUNCAO, FP.NOME_CURTO AS NOMEFUNCAO, P1.ATIVO ")
                sb.AppendFormat("FROM	{0} ", cTabelaPessoa)
                ' This is an inner join to FUNCOES_PROFISSIONAIS. A person whose COD_FP has no
                ' matching row there is not listed in either mode.
                sb.Append(" INNER JOIN FUNCOES_PROFISSIONAIS FP ON FP.COD_FP = P1.COD_FP ")
                If Dentro Then
                    ' Link rows get alias P, the alias MontaFiltros uses, while PESSOAS stays P1.
                    ' A PessoaAtivo filter therefore becomes P1.ATIVO.
                    sb.Append(" INNER JOIN PESSOAS_SERVICOS P    ON P1.COD_PESSOA = P.COD_PESSOA ")
                Else
                    ' The subquery opens the WHERE clause, so bFirst is set and later conditions
                    ' are joined with AND.
                    sb.Append(" WHERE   P1.COD_PESSOA NOT IN ( ")
                    sb.Append("     SELECT  COD_PESSOA ")
                    sb.Append("     FROM    PESSOAS_SERVICOS ")
                    sb.Append("     WHERE   COD_SERVICO = @CodServico ")
                    sb.Append(" ) ")
                    oCmd.Parameters.AddWithValue("@CodServico", CodServico)
                    bFirst = True
                End If
                MontaFiltros(Filtro, sb, oCmd, bFirst)
                If Dentro Then
                    If Not bFirst Then
                        sb.Append(" WHERE ")
                        bFirst = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' A separate parameter name avoids a clash with @CodServico, which
                    ' MontaFiltros adds for Filtro.CodServico.
                    sb.Append("	P.COD_SERVICO = @CodServicoDentro ")
                    oCmd.Parameters.AddWithValue("@CodServicoDentro", CodServico)
                End If


                ' Column 2 is P1.NOME, so people are sorted by name.
                sb.Append("ORDER BY 2 ")
                oCmd.CommandText = sb.ToString
                oCmd.Connection = cn
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                oDR = oCmd.ExecuteReader
                oList.Items.Clear()
                Do While oDR.Read
                    ' The text is column 1, the person's name, then a dash, then column 3, the
                    ' short function name. Column 0 gives the value and column 4 the active flag,
                    ' which must not be null for CBool.
                    oList.Items.Add(New SyleNia.ListItemAtivo(String.Format("{0} - {1}", oDR.Item(1), oDR.Item(3)), CStr(oDR.Item(0)), CBool(oDR.Item(4))))
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabPESSOAS_SERVICOSPlural")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
        If Not e Is Nothing Then Throw e
    End Sub


    ''' <summary>
    ''' Makes the stored services of person CodPessoa match the service codes held by oList, inside
    ''' one transaction opened here. Links found only in the database are removed, codes found only
    ''' in oList are inserted, and codes in both are left alone. Either every change is committed or
    ''' the transaction is rolled back, and a failure is rethrown as a wrapped list save error.
    ''' </summary>
    Public Shared Sub SalvaListaCodPessoa(ByVal oList As Object, ByVal CodPessoa As System.Nullable(Of Integer))
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim e As ApplicationException = Nothing
        ' ListBoxBD is only a holder that receives the current links from the list loader.
        Dim ListBoxBD As ListBox = New ListBox
        Dim Trans As SqlClient.SqlTransaction = Nothing

        Try
            cn = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOAS_SERVICOSSingular")), ex)
        End Try
        Try
            Trans = cn.BeginTransaction
            ' The current links must be read through Trans, because the connection now has a
            ' pending transaction. Since a transaction is passed, the loader leaves the connection
            ' open.
            CarregaListaFKCodPessoa(ListBoxBD, CodPessoa, True, Nothing, 0, Trans)

            Dim alBD As New ArrayList
            For Each oItemBD As SyleNia.ListItem In ListBoxBD.Items
                alBD.Add(CInt(oItemBD.Value))
            Next
            ' Both code lists are sorted ascending so that each can be walked once, as in a merge.
            alBD.Sort()
            Dim valuesBD() As Integer = CType(alBD.ToArray(GetType(Integer)), Integer())

            Dim al As New ArrayList
            ' Every item must be a SyleNia.ListItem whose Value converts with CInt. An empty oList
            ' deletes all of the person's links. A code repeated in oList is inserted a second
            ' time, because the first copy already consumed its database match.
            For Each oItem As SyleNia.ListItem In oList.Items
                al.Add(CInt(oItem.Value))
            Next
            al.Sort()
            Dim values() As Integer = CType(al.ToArray(GetType(Integer)), Integer())

            ' idx walks the desired codes and idxBD walks the stored ones. idxBD is never reset,
            ' so each stored code is examined only once.
            Dim idx As Integer = 0
            Dim idxBD As Integer = 0

            Dim bExistBD As Boolean = False

            Dim obj As BOPessoaServico
            While idx < values.Length


                bExistBD = False
                ' For each desired code, smaller stored codes are removed, an equal stored code
                ' marks the desired one as existing, and a larger one stops this loop. Example
                ' with stored 2, 5, 8 and desired 5, 9: 2 is removed and 5 matches. For 9, the
                ' stored 8 is removed and 9 is inserted, leaving 5 and 9.
                While Not bExistBD And idxBD < valuesBD.Length
                    If values(idx) < valuesBD(idxBD) Then
                        ' Exit While skips the increment below, so the larger stored code is
                        ' compared again with the next desired code.
                        Exit While
                    ElseIf values(idx) = valuesBD(idxBD) Then
                        bExistBD = True
                    Else
                        obj = New BOPessoaServico
                        ' The link row is looked up by person and service so its own code is known
                        ' before removal. If the lookup finds no row, nothing is removed.
                        If obj.CarregaAK1(CodPessoa, valuesBD(idxBD), Trans) Then obj.Remove(Trans)
                    End If
                    idxBD += 1
                End While

                If Not bExistBD Then
                    ' A fresh object holding only the person and service codes is saved within
                    ' Trans, which creates the missing link.
                    obj = New BOPessoaServico
                    obj.CodPessoa = CodPessoa
                    obj.CodServico = values(idx)
                    obj.Salva(Trans)
                End If

                idx += 1
            End While

            ' Stored codes larger than every desired code are still unvisited after the main loop,
            ' and they are removed here.
            While idxBD < valuesBD.Length
                obj = New BOPessoaServico
                If obj.CarregaAK1(CodPessoa, valuesBD(idxBD), Trans) Then obj.Remove(Trans)
                idxBD += 1
            End While
            ' The commit happens only after every insert and delete has succeeded.
            Trans.Commit()
        Catch ex As Exception
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaF"), ML.Valor("TabPESSOAS_SERVICOSPlural")), ex)
            If Not Trans Is Nothing Then
                ' After a commit or rollback a SqlTransaction no longer has a Connection. This
                ' check avoids rolling back a transaction that has already ended.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Finally
            ' This runs on both success and failure, so the connection opened here is released
            ' before the stored error is thrown below.
            DBControl.ReleaseDBConnection(cn)
        End Try
        If Not e Is Nothing Then Throw e
    End Sub


    ''' <summary>
    ''' Uses the same sorted merge as SalvaListaCodPessoa with the roles swapped. oList holds person
    ''' codes, and the links of service CodServico are brought in line with it. The stored links are
    ''' read through CarregaListaFKCodServico within the same transaction.
    ''' </summary>
    Public Shared Sub SalvaListaCodServico(ByVal oList As Object, ByVal CodServico As System.Nullable(Of Integer))
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim e As ApplicationException = Nothing
        Dim ListBoxBD As ListBox = New ListBox
        Dim Trans As SqlClient.SqlTransaction = Nothing

        Try
            cn = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOAS_SERVICOSSingular")), ex)
        End Try
        Try
            Trans = cn.BeginTransaction
            CarregaListaFKCodServico(ListBoxBD, CodServico, True, Nothing, 0, Trans)

            Dim alBD As New ArrayList
            For Each oItemBD As SyleNia.ListItem In ListBoxBD.Items
                alBD.Add(CInt(oItemBD.Value))
            Next
            alBD.Sort()
            Dim valuesBD() As Integer = CType(alBD.ToArray(GetType(Integer)), Integer())

            Dim al As New ArrayList
            For Each oItem As SyleNia.ListItem In oList.Items
                al.Add(CInt(oItem.Value))
            Next
            al.Sort()
            Dim values() As Integer = CType(al.ToArray(GetType(Integer)), Integer())

            Dim idx As Integer = 0
            Dim idxBD As Integer = 0

            Dim bExistBD As Boolean = False

            Dim obj As BOPessoaServico
            While idx < values.Length


                bExistBD = False
                While Not bExistBD And idxBD < valuesBD.Length
                    If values(idx) < valuesBD(idxBD) Then
                        Exit While
                    ElseIf values(idx) = valuesBD(idxBD) Then
                        bExistBD = True
                    Else
                        obj = New BOPessoaServico
                        ' The argument order follows CarregaAK1: the stored person code comes
                        ' first, then the fixed service.
                        If obj.CarregaAK1(valuesBD(idxBD), CodServico, Trans) Then obj.Remove(Trans)
                    End If
                    idxBD += 1
                End While

                If Not bExistBD Then
                    obj = New BOPessoaServico
                    obj.CodServico = CodServico
                    ' Here the fixed value is the service, and the varying code taken from oList
                    ' is the person.
                    obj.CodPessoa = values(idx)
                    obj.Salva(Trans)
                End If

                idx += 1
            End While

            ' Stored people above the largest desired code were never visited by the main loop and
            ' are removed here.
            While idxBD < valuesBD.Length
                obj = New BOPessoaServico
                If obj.CarregaAK1(valuesBD(idxBD), CodServico, Trans) Then obj.Remove(Trans)
                idxBD += 1
            End While
            Trans.Commit()
        Catch ex As Exception
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaF"), ML.Valor("TabPESSOAS_SERVICOSPlural")), ex)
            If Not Trans Is Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Finally
            DBControl.ReleaseDBConnection(cn)
        End Try
        If Not e Is Nothing Then Throw e
    End Sub

    ''' <summary>
    ''' Appends one parameterized condition for each Filtro property that has a value, always in the
    ''' same order and on the link table's alias P. bWhere is ByRef: it says whether WHERE already
    ''' exists and becomes True once this method writes it, so callers can keep chaining with AND. A
    ''' Nothing filter adds nothing.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroPessoaServico, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            If Filtro.CodPessoa.HasValue Then
                ' Example: with CodPessoaI 10 and CodPessoaF 20 and bWhere False, the result is
                ' WHERE P.COD_PESSOA >= @CodPessoaI AND P.COD_PESSOA <= @CodPessoaF, which is the
                ' inclusive range 10 to 20.
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PESSOA = @CodPessoa ")
                oCmd.Parameters.AddWithValue("@CodPessoa", Filtro.CodPessoa.Value)
            End If
            If Filtro.CodPessoaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PESSOA >= @CodPessoaI ")
                oCmd.Parameters.AddWithValue("@CodPessoaI", Filtro.CodPessoaI.Value)
            End If
            If Filtro.CodPessoaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PESSOA <= @CodPessoaF ")
                oCmd.Parameters.AddWithValue("@CodPessoaF", Filtro.CodPessoaF.Value)
            End If
            If Filtro.CodPessoaServico.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PESSOA_SERVICO = @CodPessoaServico ")
                oCmd.Parameters.AddWithValue("@CodPessoaServico", Filtro.CodPessoaServico.Value)
            End If
            If Filtro.CodPessoaServicoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PESSOA_SERVICO >= @CodPessoaServicoI ")
                oCmd.Parameters.AddWithValue("@CodPessoaServicoI", Filtro.CodPessoaServicoI.Value)
            End If
            If Filtro.CodPessoaServicoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PESSOA_SERVICO <= @CodPessoaServicoF ")
                oCmd.Parameters.AddWithValue("@CodPessoaServicoF", Filtro.CodPessoaServicoF.Value)
            End If
            If Filtro.CodServico.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SERVICO = @CodServico ")
                oCmd.Parameters.AddWithValue("@CodServico", Filtro.CodServico.Value)
            End If
            If Filtro.CodServicoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SERVICO >= @CodServicoI ")
                oCmd.Parameters.AddWithValue("@CodServicoI", Filtro.CodServicoI.Value)
            End If
            If Filtro.CodServicoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SERVICO <= @CodServicoF ")
                oCmd.Parameters.AddWithValue("@CodServicoF", Filtro.CodServicoF.Value)
            End If
            If Filtro.PessoaAtivo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Verifica se já tem a tabela fazendo JOIN
                If sb.ToString.Contains(cTabelaPessoa) Then
                    ' Only a query whose text already contains the person table constant can use
                    ' P1 directly. Of the queries shown, only CarregaListaFKCodServico builds one.
                    sb.Append("	P1.ATIVO = @PessoaAtivo ")
                Else
                    ' Without the PESSOAS join, the person's state is checked through a subquery
                    ' on P.COD_PESSOA. This form works on queries built from SqlSelect.
                    sb.Append(" P.COD_PESSOA IN ( SELECT COD_PESSOA FROM PESSOAS WHERE ATIVO = @PessoaAtivo) ")
                End If
                ' One parameter serves both forms, so its name is the same whichever text was
                ' written.
                oCmd.Parameters.AddWithValue("@PessoaAtivo", Filtro.PessoaAtivo.Value)
            End If
            If Filtro.ServicoAtivo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Verifica se já tem a tabela fazendo JOIN
                If sb.ToString.Contains(cTabelaServico) Then
                    ' S is the alias given by cTabelaServico, which appears in
                    ' CarregaListaFKCodPessoa's query.
                    sb.Append("	S.ATIVO = @ServicoAtivo ")
                Else
                    sb.Append(" P.COD_SERVICO IN ( SELECT COD_SERVICO FROM SERVICOS_APOIO WHERE ATIVO = @ServicoAtivo) ")
                End If

                oCmd.Parameters.AddWithValue("@ServicoAtivo", Filtro.ServicoAtivo.Value)
            End If

        End If
    End Sub

    ''' <summary>
    ''' This base query is shared by Carrega, CarregaAK1 and CarregaArray. It holds the three
    ''' columns CarregaDR reads by name, from the link table under alias P, so MontaFiltros
    ''' conditions apply. It must start with SELECT followed directly by the tab, because
    ''' CarregaArray inserts TOP at index 6. It ends without WHERE so callers can append their own.
    ''' </summary>
    Protected Overloads Shared Function SqlSelect() As String
        Dim sb As New System.Text.StringBuilder
        sb.Append("SELECT	COD_PESSOA ")
        sb.Append("	,COD_PESSOA_SERVICO ")
        sb.Append("	,COD_SERVICO ")
        sb.Append("FROM	PESSOAS_SERVICOS P ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's fields by column name, turning DBNull into Nothing
    ''' so an empty nullable marks a missing value. The reader must be positioned on a row that has
    ''' all three columns. Because the link code is set here, a later Salva on the same object
    ''' updates instead of inserting.
    ''' </summary>
    Protected Overloads Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOPessoaServico)
        If oDR.Item("COD_PESSOA") IsNot System.DBNull.Value Then
            obj._CodPessoa = oDR.Item("COD_PESSOA")
        Else
            obj._CodPessoa = Nothing
        End If
        If oDR.Item("COD_PESSOA_SERVICO") IsNot System.DBNull.Value Then
            obj._CodPessoaServico = oDR.Item("COD_PESSOA_SERVICO")
        Else
            obj._CodPessoaServico = Nothing
        End If
        If oDR.Item("COD_SERVICO") IsNot System.DBNull.Value Then
            obj._CodServico = oDR.Item("COD_SERVICO")
        Else
            obj._CodServico = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Writes obj as an INSERT when it has no link code yet, otherwise as an UPDATE of that row.
    ''' After an insert it reads the new identity back into obj. With no Trans it opens a connection
    ''' for obj.CurrentDB and runs in its own transaction. With Trans it joins the caller's
    ''' transaction and never commits, rolls back or releases it.
    ''' </summary>
    Public Overloads Shared Sub Salva(ByRef obj As BOPessoaServico, Optional ByVal Trans As Object = Nothing)
        Dim bInsert As Boolean
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim e As ApplicationException = Nothing
        Dim bExternTransaction As Boolean

        If Trans Is Nothing Then
            bExternTransaction = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOAS_SERVICOSSingular")), ex)
            End Try
        Else
            bExternTransaction = True
            cn = Trans.Connection
        End If
        Try
            ' Even a single statement gets its own transaction, so the insert and the identity
            ' read below run together.
            If Not bExternTransaction Then Trans = cn.BeginTransaction

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = cn
                oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                sb = New System.Text.StringBuilder
                With oCmd
                    If obj._CodPessoaServico Is Nothing Then
                        bInsert = True
                        sb.Append("INSERT INTO PESSOAS_SERVICOS( ")
                        sb.Append("	COD_PESSOA ")
                        sb.Append("	,COD_SERVICO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_PESSOA ")
                        sb.Append("	,@COD_SERVICO ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE PESSOAS_SERVICOS SET ")
                        sb.Append("	COD_PESSOA = @COD_PESSOA ")
                        sb.Append("	,COD_SERVICO = @COD_SERVICO ")
                        sb.Append("WHERE	COD_PESSOA_SERVICO = @COD_PESSOA_SERVICO ")
                        .Parameters.AddWithValue("@COD_PESSOA_SERVICO", obj._CodPessoaServico.Value)
                    End If
                    ' A missing person or service code is sent as SQL NULL with an explicit Int
                    ' type, since DBNull alone tells the parameter no type.
                    If Not obj._CodPessoa Is Nothing Then
                        .Parameters.AddWithValue("@COD_PESSOA", obj._CodPessoa.Value)
                    Else
                        .Parameters.Add("@COD_PESSOA", SqlDbType.Int)
                        .Parameters("@COD_PESSOA").Value = System.DBNull.Value
                    End If
                    If Not obj._CodServico Is Nothing Then
                        .Parameters.AddWithValue("@COD_SERVICO", obj._CodServico.Value)
                    Else
                        .Parameters.Add("@COD_SERVICO", SqlDbType.Int)
                        .Parameters("@COD_SERVICO").Value = System.DBNull.Value
                    End If
                    .CommandText = sb.ToString
                    ' Zero affected rows, which an UPDATE yields when the row with that code no
                    ' longer exists, is treated as an error. An own transaction is rolled back. An
                    ' external one is left for the caller to roll back.
                    If .ExecuteNonQuery = 0 Then
                        e = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabPESSOAS_SERVICOSSingular")))
                        If Not bExternTransaction Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try goes to Finally, skipping the commit below. The stored error is
                        ' then thrown at the end of the method.
                        Exit Try
                    End If
                End With
                If bInsert Then
                    oCmd.Parameters.Clear()
                    ' @@IDENTITY returns the last identity value generated on this connection.
                    ' That is why it runs on the same command and transaction right after the
                    ' INSERT.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodPessoaServico = CInt(oCmd.ExecuteScalar)
                End If
            End Using
            If Not bExternTransaction Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' Server errors matching either duplicate-key constant get a separate message that
            ' also names the person and service columns. Other SQL errors get the general save
            ' message.
            If (ex.Number = SQL_CHAVE_DUPLICADA) Or (ex.Number = SQL_CHAVE_INDICE_DUPLICADA) Then
                e = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), _
                                                           ML.Valor("TabPESSOAS_SERVICOSSingular"), _
                                                           String.Format("{0} {1},{2}.", _
                                                                         ML.Valor("WNaoPodeHaverRepeticaoEntre"), _
                                                                         ML.Valor("frmPessoasSERVICOSColCOD_PESSOA"), _
                                                                         ML.Valor("frmPessoasSERVICOSColCOD_SERVICO"))), ex)
            Else
                e = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabPESSOAS_SERVICOSSingular")), ex)
            End If
            ' Only a transaction started here is rolled back and disposed. The Connection check
            ' skips a transaction that has already ended.
            If Not bExternTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw e
        Catch ex As Exception
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabPESSOAS_SERVICOSSingular")), ex)
            If Not bExternTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw e
        Finally
            ' A failed insert resets the link code to Nothing. Calling Salva again on the same
            ' object then inserts, rather than updating a row that was never committed.
            If bInsert AndAlso e IsNot Nothing Then obj._CodPessoaServico = Nothing
            ' Finally runs even though the catch blocks throw, so an own connection is released on
            ' every path.
            If Not bExternTransaction Then DBControl.ReleaseDBConnection(cn)
        End Try
        If Not e Is Nothing Then Throw e
    End Sub


    ''' <summary>
    ''' Deletes the row with obj's link code, in its own transaction when Trans is Nothing or in the
    ''' caller's otherwise. obj must hold a link code: reading .Value of an empty one throws, and
    ''' that comes back as a removal error. The affected row count is not checked, so deleting a
    ''' code that has no row is not reported.
    ''' </summary>
    Public Overloads Shared Sub Remove(ByRef obj As BOPessoaServico, Optional ByVal Trans As Object = Nothing)
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim e As ApplicationException = Nothing
        Dim bExternTransaction As Boolean

        If Trans Is Nothing Then
            bExternTransaction = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOAS_SERVICOSSingular")), ex)
            End Try
        Else
            bExternTransaction = True
            cn = Trans.Connection
        End If
        Try
            If Not bExternTransaction Then Trans = cn.BeginTransaction
            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = cn
                oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                With oCmd
                    sb = New System.Text.StringBuilder
                    sb.Append("DELETE FROM PESSOAS_SERVICOS ")
                    sb.Append("WHERE	COD_PESSOA_SERVICO = @COD_PESSOA_SERVICO ")
                    .Parameters.AddWithValue("@COD_PESSOA_SERVICO", obj._CodPessoaServico.Value)
                    .CommandText = sb.ToString
                    .ExecuteNonQuery()
                End With


            End Using


            If Not bExternTransaction Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' A dependency error from the server gets its own message, so callers can tell a
            ' delete blocked by related rows from other failures.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                e = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabPESSOAS_SERVICOSSingular")), ex)

            Else
                e = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabPESSOAS_SERVICOSSingular")), ex)
            End If
            If Not bExternTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabPESSOAS_SERVICOSSingular")), ex)
            If Not bExternTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Unlike Salva, the catch blocks here only store the error. The connection is released at
        ' this point, before the error is thrown.
        If Not bExternTransaction Then DBControl.ReleaseDBConnection(cn)
        If Not e Is Nothing Then Throw e
    End Sub


End Class
