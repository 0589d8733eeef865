' Reads, writes and deletes rows of the LIGACOES table. Rows come back as BOLigacao objects or as
' DataTables. SqlSelect supplies the column list, MontaFiltros adds a WHERE clause from a
' FiltroLigacao, and CarregaDR copies one reader row into the object's fields. Every public method
' either joins the caller's transaction or borrows a connection from DBControl and returns it
' before rethrowing. Errors are rethrown as ApplicationException with messages from ML.Valor. The
' only shared state is the cached EhView flag. Unless Force is passed, an update needs a TSTAMP
' already read by a load, an earlier Salva or UpdateStamp.
Option Explicit On

Imports TeldeRex

''' <summary>
''' Every member that does work is Shared, so no DBLigacao instance is needed. The calls share no
''' state between them apart from _EhView, and each one opens and releases its own connection unless
''' a transaction is passed in.
''' </summary>
Public Class DBLigacao
    Friend BOLigacao As Object

#Region "Singleton Properties"
    ''' <summary>
    ''' Holds the cached answer for EhView. It stays unset (no value) until the first read, and
    ''' afterwards it is never cleared. The table check therefore runs once per process, not once
    ''' per query.
    ''' </summary>
    Private Shared _EhView As Boolean?

    ''' <summary>
    ''' Reports whether LIGACOES_PRINCIPAL exists in the DataWarehouse database. MontaFiltros reads
    ''' it only when it filters by CodChamado against DataWarehouse, so it decides which of the two
    ''' forms of that filter is written.
    ''' </summary>
    Public Shared ReadOnly Property EhView
        Get
            If Not _EhView.HasValue Then
                ' The lookup always targets DataWarehouse, whatever database the calling query
                ' uses. The result is stored before it is returned, so later reads skip the
                ' database round trip.
                _EhView = DBControl.VerificaExistenciaTabela("LIGACOES_PRINCIPAL", eDatabases.DataWarehouse)
            End If

            Return _EhView.Value
        End Get
    End Property
#End Region


    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Carrega um(a) Ligacao.
    ''' </summary>
    ''' <returns>True se o registro foi encontrado</returns>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Public Shared Function Carrega(ByRef obj As BOLigacao, ByVal CodLigacao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        'objetos de banco
        Dim cn As SqlClient.SqlConnection = Nothing
        ' Loads one row by primary key into the obj the caller supplies. If the key is found,
        ' every mapped field is overwritten and True is returned. If no row matches, obj is left
        ' unchanged and False is returned. obj must not be Nothing, because its CurrentDB selects
        ' the connection when no transaction is given.
        Dim sb As Text.StringBuilder
        Dim exc As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRetorno As Boolean = False

        'abre a conexao
        If Trans Is Nothing Then
            ' A failure to get a connection is wrapped and thrown at once. Nothing has been
            ' acquired yet, so there is nothing to release.
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLIGACOESSingular")), ex)
            End Try
        Else
            ' Trans is declared As Object, so .Connection() is resolved at run time. The caller
            ' must pass a SqlTransaction: the same object is later assigned to the command's
            ' Transaction, and the command then runs on the transaction's connection without a new
            ' one being opened.
            cn = Trans.Connection()
        End If

        Try
            'instancia os objetos de banco
            sb = New Text.StringBuilder

            'monta o sql
            sb.Append(SqlSelect)

            'filtros
            sb.Append("WHERE  P.COD_LIGACAO = @COD_LIGACAO ")

            'passa os parametros
            Using oCmd = New SqlClient.SqlCommand(sb.ToString(), cn)
                ' The key travels as a parameter, so no value is pasted into the SQL text. The
                ' SELECT from SqlSelect already aliases LIGACOES as P, which is why the filter is
                ' written as P.COD_LIGACAO.
                oCmd.Parameters.AddWithValue("@COD_LIGACAO", CodLigacao)

                'vincula com a transacao se houver
                If Not (Trans Is Nothing) Then oCmd.Transaction = Trans

                'dispara o select no Banco de dados
                oDR = oCmd.ExecuteReader()

                'preenche os campos
                If oDR.Read() Then
                    ' Only the first row is read. COD_LIGACAO is the key, so at most one row is
                    ' expected, and any extra row would be ignored.
                    bRetorno = True
                    'instancia os objetos
                    CarregaDR(oDR, obj)
                End If

                'fecha o DataReader
                oDR.Close()
            End Using

        Catch ex As Exception
            ' The reader is closed and the error is stored rather than thrown at once. This lets
            ' the connection be returned to the pool below before the wrapped exception leaves the
            ' method.
            DBControl.FechaDataReader(oDR)
            exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLIGACOESSingular")), ex)
        End Try

        'devolve o objeto de conexao do pool
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        ' The stored exception is thrown only after the connection has been released, so a failed
        ' load does not keep a pooled connection.
        If Not (exc Is Nothing) Then
            Throw exc
        End If

        Return bRetorno

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Carrega um(a) Ligacao.
    ''' </summary>
    ''' <returns>Array de objetos preenchido, ou com Lenght = 0 se não encontrar nada.</returns>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Public Shared Function CarregaArray(ByVal Filtro As FiltroLigacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOLigacao()
        'objetos de banco
        Dim cn As SqlClient.SqlConnection = Nothing
        ' Runs SqlSelect plus the filter built from Filtro, and returns one new BOLigacao per row.
        ' The result is an array with Length 0 when nothing matches. UseDB chooses the database
        ' only when no transaction is given; with Trans, the transaction's connection decides.
        Dim sb As Text.StringBuilder
        Dim exc As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        ' The flag starts False and is passed to MontaFiltros as its bWhere argument. SqlSelect
        ' ends at FROM with no WHERE, so the first active filter must write WHERE and each later
        ' one must write AND.
        Dim bRetorno As Boolean = False
        'cria o arraylist de retorno
        Dim list As New ArrayList

        'abre a conexao
        If Trans Is Nothing Then
            Try
                ' The connection comes from UseDB, which defaults to Producao. It does not come
                ' from any object's CurrentDB, because no object exists yet.
                cn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSSingular")), ex)
            End Try
        Else
            cn = Trans.Connection()
        End If

        Try
            ' Chama o BD
            Using oCmd As New SqlClient.SqlCommand
                'instancia os objetos de banco
                sb = New Text.StringBuilder

                'monta o sql
                sb.Append(SqlSelect)

                'filtros
                MontaFiltros(Filtro, sb, oCmd, bRetorno, UseDB)

                'prepara o comando para executar
                oCmd.CommandText = sb.ToString()
                ' The command text and its parameters were both filled by MontaFiltros on this
                ' same command, so the SQL and the parameter collection agree before the command
                ' runs.
                oCmd.Connection = cn

                'vincula com a transacao se houver
                If Not (Trans Is Nothing) Then oCmd.Transaction = Trans

                'dispara o select no Banco de dados
                oDR = oCmd.ExecuteReader()

                'preenche o arraylist
                Do While oDR.Read()
                    'instancia os objetos
                    Dim obj As New BOLigacao
                    ' Each row gets a new object. A single instance must not be reused across
                    ' rows, because CarregaDR overwrites every field and all array entries would
                    ' otherwise share the last row.
                    CarregaDR(oDR, obj)
                    list.Add(obj)
                Loop

                'fecha o DataReader
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHAMADOSSingular")), ex)
        End Try

        'devolve o objeto de conexao do pool
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If Not (exc Is Nothing) Then
            Throw exc
        End If

        ' Retorna objetos encontrados
        Return CType(list.ToArray(GetType(BOLigacao)), BOLigacao())
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Carrega um(a) Ligacao.
    ''' </summary>
    ''' <returns>True se o registro foi encontrado</returns>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Public Shared Function CarregaPrvCNN(ByRef obj As BOLigacao, ByVal PrvCNN As Long, Optional ByVal Trans As Object = Nothing) As Boolean
        'objetos de banco
        Dim cn As SqlClient.SqlConnection = Nothing
        ' Finds the newest call for a PRV_CNN value among calls whose start time is within the
        ' last day. It fills obj and returns True, or returns False and leaves obj unchanged. As
        ' in Carrega, obj.CurrentDB picks the database when no transaction is given.
        Dim sb As Text.StringBuilder
        Dim exc As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRetorno As Boolean = False

        'abre a conexao
        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLIGACOESSingular")), ex)
            End Try
        Else
            cn = Trans.Connection()
        End If

        Try
            'instancia os objetos de banco
            sb = New Text.StringBuilder

            'monta o sql
            sb.Append(SqlSelect)

            'filtros
            sb.Append("WHERE  P.PRV_CNN = @PRV_CNN and P.HORA_INICIO >GETDATE()-1 ")

            ' GETDATE()-1 is the current server time minus one day, so older calls are excluded.
            ' Sorting by COD_LIGACAO descending puts the highest key first, and that row is the
            ' one read below.
            sb.Append("order by P.COD_LIGACAO desc ")

            ' The replace turns the leading SELECT from SqlSelect into SELECT TOP 1, so the server
            ' returns only the highest key. It replaces every occurrence of the word, and it
            ' relies on the built text holding SELECT just once.
            sb.Replace("SELECT", "SELECT TOP 1 ")

            'passa os parametros
            Using oCmd = New SqlClient.SqlCommand(sb.ToString(), cn)
                ' PrvCNN arrives as a Long and is sent as a numeric parameter.
                ' FiltroLigacao.PrvCnn, by contrast, is compared as text with LIKE in
                ' MontaFiltros.
                oCmd.Parameters.AddWithValue("@PRV_CNN", PrvCNN)

                'vincula com a transacao se houver
                If Not (Trans Is Nothing) Then oCmd.Transaction = Trans

                'dispara o select no Banco de dados
                oDR = oCmd.ExecuteReader()

                'preenche os campos
                If oDR.Read() Then
                    bRetorno = True
                    'instancia os objetos
                    CarregaDR(oDR, obj)
                End If

                'fecha o DataReader
                oDR.Close()
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLIGACOESSingular")), ex)
        End Try

        'devolve o objeto de conexao do pool
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If Not (exc Is Nothing) Then
            Throw exc
        End If

        Return bRetorno
    End Function


    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Cria o where e inclui os parametros do WHERE no Command.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroLigacao, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean, ByVal database As eDatabases)
        ' Appends one condition per set field of Filtro, joined with AND, and adds the matching
        ' parameters to oCmd. bWhere is ByRef and both reads and updates the caller's state, so
        ' the caller must pass False when its SQL has no WHERE yet. A Nothing filter adds nothing
        ' and leaves the query unfiltered.
        If Not (Filtro Is Nothing) Then

            ' In VB, a Nothing string compares equal to String.Empty, so Nothing and "" both skip
            ' the filter. The value is passed to LIKE unchanged: the caller supplies any % or _
            ' wildcards, and without them the match is exact.
            If Filtro.Assinante <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ASSINANTE LIKE @Assinante ")
                oCmd.Parameters.AddWithValue("@Assinante", Filtro.Assinante)
            End If
            ' The exact value and the I/F bounds are independent of each other. Setting
            ' ClassificacaoI = 2 and ClassificacaoF = 4 yields P.CLASSIFICACAO >= 2 AND
            ' P.CLASSIFICACAO <= 4, an inclusive range. The same I/F pattern repeats for the later
            ' numeric and date fields.
            If Filtro.Classificacao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CLASSIFICACAO = @Classificacao ")
                oCmd.Parameters.AddWithValue("@Classificacao", Filtro.Classificacao.Value)
            End If
            If Filtro.ClassificacaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CLASSIFICACAO >= @ClassificacaoI ")
                oCmd.Parameters.AddWithValue("@ClassificacaoI", Filtro.ClassificacaoI.Value)
            End If
            If Filtro.ClassificacaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CLASSIFICACAO <= @ClassificacaoF ")
                oCmd.Parameters.AddWithValue("@ClassificacaoF", Filtro.ClassificacaoF.Value)
            End If
            If Filtro.CodBairro.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BAIRRO = @CodBairro ")
                oCmd.Parameters.AddWithValue("@CodBairro", Filtro.CodBairro.Value)
            End If
            If Filtro.CodBairroI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BAIRRO >= @CodBairroI ")
                oCmd.Parameters.AddWithValue("@CodBairroI", Filtro.CodBairroI.Value)
            End If
            If Filtro.CodBairroF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BAIRRO <= @CodBairroF ")
                oCmd.Parameters.AddWithValue("@CodBairroF", Filtro.CodBairroF.Value)
            End If
            If Filtro.CodChamado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' On DataWarehouse with LIGACOES_PRINCIPAL present, the linked call codes are
                ' first fetched through BODecisao and then written into the SQL. On any other
                ' database the link is resolved in a subquery over DECISOES and PACIENTES.
                If (database = eDatabases.DataWarehouse AndAlso EhView) Then
                    ' The lookup runs as a separate query against the same database, with no
                    ' transaction. It does not take part in any transaction the outer caller may
                    ' hold.
                    Dim lsCodigos = BODecisao.CarregaArrayCodLigacao(New FiltroDecisao() With {.CodChamado = Filtro.CodChamado}, 0, Nothing, database)
                    If (lsCodigos.Length > 0) Then
                        ' The codes are joined with commas into the IN list. For example, codes 15
                        ' and 22 produce ( P.COD_CHAMADO = @CodChamado OR P.COD_LIGACAO IN ( 15,22
                        ' )). When the lookup finds nothing, the else branch keeps only the direct
                        ' column match, so the IN clause is never left empty.
                        sb.AppendFormat("	( P.COD_CHAMADO = @CodChamado OR P.COD_LIGACAO IN ( {0} )) ", String.Join(",", lsCodigos.Select(Function(x) Convert.ToString(x)).ToArray()))
                    Else
                        sb.Append("	P.COD_CHAMADO = @CodChamado ")
                    End If
                Else
                    ' A call matches if it belongs to the chamado directly, or if a decision on
                    ' one of that chamado's patients points to it. Inside the subquery, P is
                    ' rebound to PACIENTES, so P.COD_CHAMADO there refers to the patient's
                    ' chamado.
                    sb.Append("	( P.COD_CHAMADO = @CodChamado OR P.COD_LIGACAO IN ( SELECT D.COD_LIGACAO FROM DECISOES D INNER JOIN PACIENTES P	ON D.COD_PACIENTE = P.COD_PACIENTE WHERE P.COD_CHAMADO = @CodChamado )) ")
                End If
                ' The parameter is added once for every branch. All three SQL forms reference
                ' @CodChamado.
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            End If
            If Filtro.CodLigacao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_LIGACAO = @CodLigacao ")
                oCmd.Parameters.AddWithValue("@CodLigacao", Filtro.CodLigacao.Value)
            End If
            If Filtro.CodLigacaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_LIGACAO >= @CodLigacaoI ")
                oCmd.Parameters.AddWithValue("@CodLigacaoI", Filtro.CodLigacaoI.Value)
            End If
            If Filtro.CodLigacaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_LIGACAO <= @CodLigacaoF ")
                oCmd.Parameters.AddWithValue("@CodLigacaoF", Filtro.CodLigacaoF.Value)
            End If
            If Filtro.CodUsuario.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.cod_usuario = @CodUsuario ")
                oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
            End If
            If Filtro.CodUsuarioI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.cod_usuario >= @CodUsuarioI ")
                oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
            End If
            If Filtro.CodUsuarioF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.cod_usuario <= @CodUsuarioF ")
                oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
            End If
            If Filtro.Endereco <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ENDERECO LIKE @Endereco ")
                oCmd.Parameters.AddWithValue("@Endereco", Filtro.Endereco)
            End If
            If Filtro.HoraClassificacao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORA_CLASSIFICACAO = @HoraClassificacao ")
                oCmd.Parameters.AddWithValue("@HoraClassificacao", Filtro.HoraClassificacao.Value)
            End If
            If Filtro.HoraClassificacaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORA_CLASSIFICACAO >= @HoraClassificacaoI ")
                oCmd.Parameters.AddWithValue("@HoraClassificacaoI", Filtro.HoraClassificacaoI.Value)
            End If
            If Filtro.HoraClassificacaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORA_CLASSIFICACAO <= @HoraClassificacaoF ")
                oCmd.Parameters.AddWithValue("@HoraClassificacaoF", Filtro.HoraClassificacaoF.Value)
            End If
            If Filtro.HoraFim.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORA_FIM = @HoraFim ")
                oCmd.Parameters.AddWithValue("@HoraFim", Filtro.HoraFim.Value)
            End If
            If Filtro.HoraFimI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORA_FIM >= @HoraFimI ")
                oCmd.Parameters.AddWithValue("@HoraFimI", Filtro.HoraFimI.Value)
            End If
            If Filtro.HoraFimF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORA_FIM <= @HoraFimF ")
                oCmd.Parameters.AddWithValue("@HoraFimF", Filtro.HoraFimF.Value)
            End If
            If Filtro.HoraInicio.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORA_INICIO = @HoraInicio ")
                oCmd.Parameters.AddWithValue("@HoraInicio", Filtro.HoraInicio.Value)
            End If
            If Filtro.HoraInicioI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORA_INICIO >= @HoraInicioI ")
                oCmd.Parameters.AddWithValue("@HoraInicioI", Filtro.HoraInicioI.Value)
            End If
            If Filtro.HoraInicioF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORA_INICIO <= @HoraInicioF ")
                oCmd.Parameters.AddWithValue("@HoraInicioF", Filtro.HoraInicioF.Value)
            End If
            If Filtro.Numeral <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NUMERAL LIKE @Numeral ")
                oCmd.Parameters.AddWithValue("@Numeral", Filtro.Numeral)
            End If
            ' PRV_CNN is filtered here as text with LIKE, taken from the filter's string property.
            ' CarregaPrvCNN instead compares it with equality against a numeric parameter.
            If Filtro.PrvCnn <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.PRV_CNN LIKE @PrvCnn ")
                oCmd.Parameters.AddWithValue("@PrvCnn", Filtro.PrvCnn)
            End If
            If Filtro.Ramal <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.RAMAL LIKE @Ramal ")
                oCmd.Parameters.AddWithValue("@Ramal", Filtro.Ramal)
            End If
            If Filtro.Sentido.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SENTIDO = @Sentido ")
                oCmd.Parameters.AddWithValue("@Sentido", Filtro.Sentido.Value)
            End If
            If Filtro.SentidoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SENTIDO >= @SentidoI ")
                oCmd.Parameters.AddWithValue("@SentidoI", Filtro.SentidoI.Value)
            End If
            If Filtro.SentidoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SENTIDO <= @SentidoF ")
                oCmd.Parameters.AddWithValue("@SentidoF", Filtro.SentidoF.Value)
            End If
            ' Unlike the other text fields, TELEFONE uses equality, not LIKE, so wildcard
            ' characters in the value are matched literally.
            If Filtro.Telefone <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TELEFONE = @Telefone ")
                oCmd.Parameters.AddWithValue("@Telefone", Filtro.Telefone)
            End If
            If Filtro.TempoEspera.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_ESPERA = @TempoEspera ")
                oCmd.Parameters.AddWithValue("@TempoEspera", Filtro.TempoEspera.Value)
            End If
            If Filtro.TempoEsperaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_ESPERA >= @TempoEsperaI ")
                oCmd.Parameters.AddWithValue("@TempoEsperaI", Filtro.TempoEsperaI.Value)
            End If
            If Filtro.TempoEsperaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_ESPERA <= @TempoEsperaF ")
                oCmd.Parameters.AddWithValue("@TempoEsperaF", Filtro.TempoEsperaF.Value)
            End If

            'para campos que estejam nas outras em outras tabelas FKs prevê a filtragem
            'de forma que se algum dos dois esteja como Empty, que filtre ou não filtre
            'pelo outro
            If Filtro.NomeUsuario <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' If the SQL built so far already joins PESSOAS as P1, as CarregaDT and
                ' CarregaDTEndereco do, the name is tested on P1.NOME directly. Otherwise the user
                ' ids are resolved through USUARIOS and PESSOAS in a subquery. The search is
                ' upper-cased, so the alias may appear in either case.
                If Not (sb.ToString.ToUpper().Contains("PESSOAS P1") Or sb.ToString.ToUpper().Contains("PESSOAS AS P1")) Then
                    sb.Append(" P.COD_USUARIO IN ( ")
                    sb.Append("    SELECT   U.COD_USUARIO ")
                    sb.Append("    FROM     USUARIOS U ")
                    sb.Append("     INNER JOIN PESSOAS P1    ON U.COD_PESSOA = P1.COD_PESSOA  ")
                    sb.Append(" WHERE   P1.NOME LIKE @NomeUsuario ) ")
                Else
                    sb.Append("	P1.NOME LIKE @NomeUsuario ")
                End If
                oCmd.Parameters.AddWithValue("@NomeUsuario", Filtro.NomeUsuario)
            End If
            ' Place filters apply only when CodBairro is not set, and only the narrowest one that
            ' is set is used, in the order city, then state, then country. If CodCidade = 5 and
            ' CodEstado = 2 are both set, only the city condition is written.
            If Not Filtro.CodBairro.HasValue Then
                If Filtro.CodCidade.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' This text check is case-sensitive and looks for a BAIRROS join with alias B.
                    ' For example, CarregaDTEndereco joins BAIRROS B, so the city is tested on
                    ' B.COD_CIDADE. A query built from SqlSelect has no such join and gets the
                    ' P.COD_BAIRRO IN subquery instead.
                    If (sb.ToString.Contains("BAIRROS AS B") Or sb.ToString.Contains("BAIRROS B")) Then
                        sb.Append("	B.COD_CIDADE = @CodCidade ")
                    Else
                        sb.Append("	P.COD_BAIRRO IN ( ")
                        sb.Append("     SELECT COD_BAIRRO ")
                        sb.Append("     FROM    BAIRROS B1 ")
                        sb.Append("     WHERE   B1.COD_CIDADE = @CodCidade ) ")
                    End If
                    oCmd.Parameters.AddWithValue("@CodCidade", Filtro.CodCidade.Value)
                ElseIf Filtro.CodEstado.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' The CIDADES patterns end with a space, so the alias must be exactly C. A
                    ' join written as CIDADES CI does not match and falls through to the next
                    ' test.
                    If (sb.ToString.Contains("CIDADES AS C ") Or sb.ToString.Contains("CIDADES C ")) Then
                        sb.Append("	C.COD_ESTADO = @CodEstado ")
                    ElseIf (sb.ToString.Contains("BAIRROS AS B") Or sb.ToString.Contains("BAIRROS B")) Then
                        sb.Append("	B.COD_CIDADE IN ( ")
                        sb.Append("     SELECT COD_CIDADE ")
                        sb.Append("     FROM CIDADES ")
                        sb.Append("     WHERE COD_ESTADO = @CodEstado ) ")
                    Else
                        sb.Append("	P.COD_BAIRRO IN ( ")
                        sb.Append("     SELECT B1.COD_BAIRRO ")
                        sb.Append("     FROM CIDADES C1 ")
                        sb.Append("         INNER JOIN BAIRROS B1   ON B1.COD_CIDADE = C1.COD_CIDADE ")
                        sb.Append("     WHERE C1.COD_ESTADO = @CodEstado ) ")
                    End If
                    oCmd.Parameters.AddWithValue("@CodEstado", Filtro.CodEstado.Value)
                ElseIf Filtro.CodPais.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' The checks run from the widest join the query already has down to none. A
                    ' query with no place joins reaches the last branch, which walks BAIRROS,
                    ' CIDADES and ESTADOS from P.COD_BAIRRO.
                    If (sb.ToString.Contains("ESTADOS AS E") Or sb.ToString.Contains("ESTADOS E")) Then
                        sb.Append("	E.COD_PAIS = @CodPais ")
                    ElseIf (sb.ToString.Contains("CIDADES AS C ") Or sb.ToString.Contains("CIDADES C ")) Then
                        sb.Append("	C.COD_ESTADO IN ( SELECT COD_ESTADO FROM ESTADOS WHERE COD_PAIS = @CodPais ) ")
                    ElseIf (sb.ToString.Contains("BAIRROS AS B") Or sb.ToString.Contains("BAIRROS B")) Then
                        sb.Append("	B.COD_CIDADE IN ( ")
                        sb.Append("     SELECT CIDADES.COD_CIDADE ")
                        sb.Append("     FROM CIDADES ")
                        sb.Append("         INNER JOIN ESTADOS ON CIDADES.COD_ESTADO = ESTADOS.COD_ESTADO ")
                        sb.Append("     WHERE ESTADOS.COD_PAIS = @CodPais ) ")
                    Else
                        sb.Append("	P.COD_BAIRRO IN ( ")
                        sb.Append("     SELECT B1.COD_BAIRRO ")
                        sb.Append("     FROM BAIRROS B1 ")
                        sb.Append("         INNER JOIN CIDADES C1 ON B1.COD_CIDADE = C1.COD_CIDADE ")
                        sb.Append("         INNER JOIN ESTADOS E1 ON C1.COD_ESTADO = E1.COD_ESTADO ")
                        sb.Append("     WHERE E1.COD_PAIS = @CodPais ) ")
                    End If
                    oCmd.Parameters.AddWithValue("@CodPais", Filtro.CodPais.Value)
                End If
            End If

            ' This is a plain flag with no parameter. When true, it keeps only calls that have an
            ' end time.
            If Filtro.FiltraHoraFim Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" P.HORA_FIM IS NOT NULL ")
            End If

            ' SemChamado is ignored when CodChamado is set, because asking for a chamado and for
            ' no chamado at the same time would return nothing.
            If Filtro.SemChamado AndAlso Not Filtro.CodChamado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" P.COD_CHAMADO IS NULL ")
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

            If Filtro.NumeroTelefoneExterno.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The length of the TELEFONE string is compared, not its value. With
                ' NumeroTelefoneExterno = 8, a TELEFONE of 32221234 (8 characters) passes, while a
                ' 4-digit extension does not.
                sb.Append("	LEN(P.TELEFONE) >= @NumeroTelefoneExterno ")
                oCmd.Parameters.AddWithValue("@NumeroTelefoneExterno", Filtro.NumeroTelefoneExterno.Value)
            End If

            If Filtro.DuracaoMinima.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The comparison is strictly greater than. A call from 10:00:00 to 10:01:30 lasts
                ' 90 seconds, so it passes with DuracaoMinima = 60 and fails with 90. A NULL
                ' HORA_FIM makes DATEDIFF NULL, so calls without an end time are left out.
                sb.Append("	DATEDIFF(second, P.HORA_INICIO, P.HORA_FIM) > @DuracaoMinima ")
                oCmd.Parameters.AddWithValue("@DuracaoMinima", Filtro.DuracaoMinima.Value)
            End If

        End If

    End Sub


    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Monta o SELECT do BD
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Protected Shared Function SqlSelect() As String
        ' Builds the column list shared by Carrega, CarregaArray and CarregaPrvCNN. CarregaDR
        ' reads columns by name, so every column it reads must stay in this list.
        Dim sb As New Text.StringBuilder

        sb.Append("SELECT	ASSINANTE ")
        sb.Append("	,CLASSIFICACAO ")
        sb.Append("	,COD_BAIRRO ")
        sb.Append("	,COD_CHAMADO ")
        sb.Append("	,COD_LIGACAO ")
        sb.Append("	,cod_usuario ")
        sb.Append("	,ENDERECO ")
        sb.Append("	,HORA_CLASSIFICACAO ")
        sb.Append("	,HORA_FIM ")
        sb.Append("	,HORA_INICIO ")
        sb.Append("	,NUMERAL ")
        sb.Append("	,PRV_CNN ")
        sb.Append("	,RAMAL ")
        sb.Append("	,SENTIDO ")
        sb.Append("	,TELEFONE ")
        sb.Append("	,TEMPO_ESPERA ")
        ' TSTAMP is the row version, cast to INT so it fits the integer field _Tstamp. Salva
        ' compares it in the concurrency check.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("	,COD_SERVICO ")
        ' The SELECT ends at FROM with alias P and has no WHERE. Callers append WHERE or call
        ' MontaFiltros, whose conditions all refer to P.
        sb.Append("FROM	LIGACOES P ")


        Return sb.ToString

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Carrega as propriedades a partir do DataRow.
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOLigacao)
        ' para cada propriedade da tabela
        ' que possa vir vazio colocar uma linha neste "if" como o exemplo
        If oDR("ASSINANTE") IsNot DBNull.Value Then
            ' Copies the current reader row into obj's fields. Null text columns become
            ' String.Empty, and null numeric and date columns become Nothing. Salva writes an
            ' empty string back as NULL, so a null text value survives a load and save unchanged.
            obj._Assinante = CType(oDR("ASSINANTE"), String)
        Else
            obj._Assinante = String.Empty
        End If
        If oDR("CLASSIFICACAO") IsNot DBNull.Value Then
            obj._Classificacao = CType(oDR("CLASSIFICACAO"), Integer?)
        Else
            obj._Classificacao = Nothing
        End If
        If oDR("COD_BAIRRO") IsNot DBNull.Value Then
            obj._CodBairro = CType(oDR("COD_BAIRRO"), Integer?)
        Else
            obj._CodBairro = Nothing
        End If
        If oDR("COD_CHAMADO") IsNot DBNull.Value Then
            obj._CodChamado = CType(oDR("COD_CHAMADO"), Integer?)
        Else
            obj._CodChamado = Nothing
        End If
        If oDR("COD_LIGACAO") IsNot DBNull.Value Then
            obj._CodLigacao = CType(oDR("COD_LIGACAO"), Integer?)
        Else
            obj._CodLigacao = Nothing
        End If
        If oDR("cod_usuario") IsNot DBNull.Value Then
            obj._CodUsuario = CType(oDR("cod_usuario"), Integer?)
        Else
            obj._CodUsuario = Nothing
        End If
        If oDR("ENDERECO") IsNot DBNull.Value Then
            obj._Endereco = CType(oDR("ENDERECO"), String)
        Else
            obj._Endereco = String.Empty
        End If
        If oDR("HORA_CLASSIFICACAO") IsNot DBNull.Value Then
            obj._HoraClassificacao = CType(oDR("HORA_CLASSIFICACAO"), DateTime?)
        Else
            obj._HoraClassificacao = Nothing
        End If
        If oDR("HORA_FIM") IsNot DBNull.Value Then
            obj._HoraFim = CType(oDR("HORA_FIM"), DateTime?)
        Else
            obj._HoraFim = Nothing
        End If
        If oDR("HORA_INICIO") IsNot DBNull.Value Then
            obj._HoraInicio = CType(oDR("HORA_INICIO"), DateTime?)
        Else
            obj._HoraInicio = Nothing
        End If
        If oDR("NUMERAL") IsNot DBNull.Value Then
            obj._Numeral = CType(oDR("NUMERAL"), String)
        Else
            obj._Numeral = String.Empty
        End If
        If oDR("PRV_CNN") IsNot DBNull.Value Then
            obj._PrvCnn = CType(oDR("PRV_CNN"), String)
        Else
            obj._PrvCnn = String.Empty
        End If
        If oDR("RAMAL") IsNot DBNull.Value Then
            obj._Ramal = CType(oDR("RAMAL"), String)
        Else
            obj._Ramal = String.Empty
        End If
        If oDR("SENTIDO") IsNot DBNull.Value Then
            obj._Sentido = CType(oDR("SENTIDO"), Integer?)
        Else
            obj._Sentido = Nothing
        End If
        If oDR("TELEFONE") IsNot DBNull.Value Then
            obj._Telefone = CType(oDR("TELEFONE"), String)
        Else
            obj._Telefone = String.Empty
        End If
        If oDR("TEMPO_ESPERA") IsNot DBNull.Value Then
            ' TEMPO_ESPERA is read as Single. This matches the SqlDbType.Real that Salva uses when
            ' it writes a null for this column.
            obj._TempoEspera = CType(oDR("TEMPO_ESPERA"), Single)
        Else
            obj._TempoEspera = Nothing
        End If

        If oDR("TSTAMP") IsNot DBNull.Value Then
            ' The value is already an INT thanks to the CAST in SqlSelect. This is the value that
            ' an update without Force compares against.
            obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If

        If oDR("COD_SERVICO") IsNot DBNull.Value Then
            obj._CodServico = CType(oDR("COD_SERVICO"), Integer?)
        Else
            obj._CodServico = Nothing
        End If

    End Sub


    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Salva o objeto no banco de dados.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Public Shared Sub Salva(ByRef obj As BOLigacao, Optional ByVal Trans As Object = Nothing, Optional ByVal Force As Boolean = False)
        'objetos de banco
        Dim cn As SqlClient.SqlConnection = Nothing
        ' Inserts or updates one row from obj's fields. Without Trans, the method opens its own
        ' connection and transaction, commits on success and rolls back on failure. With Trans, it
        ' only runs commands inside that transaction, and the caller commits or rolls back. After
        ' success, obj holds the key and current stamp, except as noted for SaveAs.
        Dim sb As Text.StringBuilder
        Dim exc As ApplicationException = Nothing
        Dim bInsert As Boolean
        ' Records whether this call owns the transaction. Every rollback, commit and connection
        ' release below is guarded by this flag, so a caller's transaction is never ended here.
        Dim bExternTrans As Boolean

        'se não vem um objeto de trans, abre uma conexão e uma transação
        If Trans Is Nothing Then
            bExternTrans = False
            Try
                ' The database comes from obj.CurrentDB, so obj must not be Nothing.
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLIGACOESSingular")), ex)
            End Try
        Else
            bExternTrans = True
            cn = Trans.Connection()
        End If

        Try
            If Not bExternTrans Then
                ' Trans is reused to hold the method's own transaction, so the rollback code below
                ' handles both cases through the same variable.
                Trans = cn.BeginTransaction()
            End If

            Using cm As New SqlClient.SqlCommand
                ' seta o objeto de conexão ao comando SQL
                cm.Connection = cn
                ' vincula o objeto command à transação
                cm.Transaction = CType(Trans, SqlClient.SqlTransaction)

                sb = New Text.StringBuilder

                With cm
                    ' verifica se é um insert ou update
                    ' se não foi passada a chave primária do objeto
                    If (Not obj._CodLigacao.HasValue) Or (obj.SaveAs And obj._CodLigacao.HasValue) Then
                        bInsert = True
                        'monta um insert
                        sb.Append("INSERT INTO LIGACOES( ")
                        sb.Append("	ASSINANTE ")
                        sb.Append("	,CLASSIFICACAO ")
                        sb.Append("	,COD_BAIRRO ")
                        sb.Append("	,COD_CHAMADO ")
                        sb.Append("	,cod_usuario ")
                        sb.Append("	,ENDERECO ")
                        sb.Append("	,HORA_CLASSIFICACAO ")
                        sb.Append("	,HORA_FIM ")
                        sb.Append("	,HORA_INICIO ")
                        sb.Append("	,NUMERAL ")
                        sb.Append("	,PRV_CNN ")
                        sb.Append("	,RAMAL ")
                        sb.Append("	,SENTIDO ")
                        sb.Append("	,TELEFONE ")
                        sb.Append("	,TEMPO_ESPERA ")
                        sb.Append("	,COD_SERVICO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@ASSINANTE ")
                        sb.Append("	,@CLASSIFICACAO ")
                        sb.Append("	,@COD_BAIRRO ")
                        sb.Append("	,@COD_CHAMADO ")
                        sb.Append("	,@cod_usuario ")
                        sb.Append("	,@ENDERECO ")
                        sb.Append("	,@HORA_CLASSIFICACAO ")
                        sb.Append("	,@HORA_FIM ")
                        sb.Append("	,@HORA_INICIO ")
                        sb.Append("	,@NUMERAL ")
                        sb.Append("	,@PRV_CNN ")
                        sb.Append("	,@RAMAL ")
                        sb.Append("	,@SENTIDO ")
                        sb.Append("	,@TELEFONE ")
                        sb.Append("	,@TEMPO_ESPERA ")
                        sb.Append("	,@COD_SERVICO ")
                        sb.Append(") ")

                        'para o caso de um SaveAs
                        If obj.SaveAs AndAlso obj._CodLigacao.HasValue Then
                            ' A SaveAs insert with a key supplies that key. The identity read
                            ' after the insert is therefore skipped, and obj._CodLigacao keeps
                            ' the given value. A SaveAs with no key stays a plain insert.
                            bInsert = False
                            ' The replacement adds the column right after CLASSIFICACAO in both
                            ' lists, so names and values stay aligned. The values list holds
                            ' ,@CLASSIFICACAO, which does not contain the text ,CLASSIFICACAO, so
                            ' the first replace touches only the column list.
                            sb.Replace(",CLASSIFICACAO", ",CLASSIFICACAO ,COD_LIGACAO ")
                            sb.Replace(",@CLASSIFICACAO", ",@CLASSIFICACAO ,@COD_LIGACAO ")
                        End If
                    Else
                        'monta um update
                        sb.Append("UPDATE LIGACOES SET ")
                        sb.Append("	ASSINANTE = @ASSINANTE ")
                        sb.Append("	,CLASSIFICACAO = @CLASSIFICACAO ")
                        sb.Append("	,COD_BAIRRO = @COD_BAIRRO ")
                        sb.Append("	,COD_CHAMADO = @COD_CHAMADO ")
                        sb.Append("	,cod_usuario = @cod_usuario ")
                        sb.Append("	,ENDERECO = @ENDERECO ")
                        sb.Append("	,HORA_CLASSIFICACAO = @HORA_CLASSIFICACAO ")
                        sb.Append("	,HORA_FIM = @HORA_FIM ")
                        sb.Append("	,HORA_INICIO = @HORA_INICIO ")
                        sb.Append("	,NUMERAL = @NUMERAL ")
                        sb.Append("	,PRV_CNN = @PRV_CNN ")
                        sb.Append("	,RAMAL = @RAMAL ")
                        sb.Append("	,SENTIDO = @SENTIDO ")
                        sb.Append("	,TELEFONE = @TELEFONE ")
                        sb.Append("	,TEMPO_ESPERA = @TEMPO_ESPERA ")
                        sb.Append("	,COD_SERVICO = @COD_SERVICO ")
                        sb.Append("WHERE	COD_LIGACAO = @COD_LIGACAO ")

                        ' In the update branch the key is always set, because a missing key would
                        ' have sent control to the insert branch.
                        .Parameters.AddWithValue("@COD_LIGACAO", obj._CodLigacao.Value)
                        If Not Force Then
                            ' Optimistic concurrency. The stamp read as INT at load time is
                            ' compared with the row's stamp cast to INT. If another
                            ' writer changed the row since the load, no row matches,
                            ' ExecuteNonQuery returns 0 and the save fails with
                            ' WDadoAlteradoM. Force skips this check, so the update overwrites
                            ' whatever is stored.
                            sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                            ' If the object has no stamp, .Value throws. The general handler below
                            ' then rolls back and reports a save error. Passing Force avoids this,
                            ' since the stamp is then not read.
                            .Parameters.AddWithValue("@TSTAMP", obj._Tstamp.Value)
                        End If
                    End If

                    ' This fills @COD_LIGACAO only for the SaveAs insert. That case never enters
                    ' the update branch, so the parameter is added exactly once.
                    If obj.SaveAs AndAlso obj._CodLigacao.HasValue Then
                        .Parameters.AddWithValue("@COD_LIGACAO", obj._CodLigacao.Value)
                    End If

                    'prepara os parametros
                    If obj._Assinante <> String.Empty Then
                        ' An empty string is sent as SQL NULL, not as "", so the table never
                        ' receives an empty string from this method.
                        .Parameters.AddWithValue("@ASSINANTE", obj._Assinante)
                    Else
                        ' When the value is null, the parameter gets an explicit type. DBNull
                        ' carries no type of its own, so the column's type is declared here.
                        .Parameters.Add("@ASSINANTE", SqlDbType.VarChar)
                        .Parameters("@ASSINANTE").Value = DBNull.Value
                    End If
                    If obj._Classificacao.HasValue Then
                        .Parameters.AddWithValue("@CLASSIFICACAO", obj._Classificacao.Value)
                    Else
                        .Parameters.Add("@CLASSIFICACAO", SqlDbType.Int)
                        .Parameters("@CLASSIFICACAO").Value = DBNull.Value
                    End If
                    If obj._CodBairro.HasValue Then
                        .Parameters.AddWithValue("@COD_BAIRRO", obj._CodBairro.Value)
                    Else
                        .Parameters.Add("@COD_BAIRRO", SqlDbType.Int)
                        .Parameters("@COD_BAIRRO").Value = DBNull.Value
                    End If
                    If obj._CodChamado.HasValue Then
                        .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
                    Else
                        .Parameters.Add("@COD_CHAMADO", SqlDbType.Int)
                        .Parameters("@COD_CHAMADO").Value = DBNull.Value
                    End If
                    If obj._CodUsuario.HasValue Then
                        .Parameters.AddWithValue("@cod_usuario", obj._CodUsuario.Value)
                    Else
                        .Parameters.Add("@cod_usuario", SqlDbType.Int)
                        .Parameters("@cod_usuario").Value = DBNull.Value
                    End If
                    If obj._Endereco <> String.Empty Then
                        .Parameters.AddWithValue("@ENDERECO", obj._Endereco)
                    Else
                        .Parameters.Add("@ENDERECO", SqlDbType.VarChar)
                        .Parameters("@ENDERECO").Value = DBNull.Value
                    End If
                    If obj._HoraClassificacao.HasValue Then
                        .Parameters.AddWithValue("@HORA_CLASSIFICACAO", obj._HoraClassificacao.Value)
                    Else
                        .Parameters.Add("@HORA_CLASSIFICACAO", SqlDbType.DateTime)
                        .Parameters("@HORA_CLASSIFICACAO").Value = DBNull.Value
                    End If
                    If obj._HoraFim.HasValue Then
                        .Parameters.AddWithValue("@HORA_FIM", obj._HoraFim.Value)
                    Else
                        .Parameters.Add("@HORA_FIM", SqlDbType.DateTime)
                        .Parameters("@HORA_FIM").Value = DBNull.Value
                    End If
                    If obj._HoraInicio.HasValue Then
                        .Parameters.AddWithValue("@HORA_INICIO", obj._HoraInicio.Value)
                    Else
                        .Parameters.Add("@HORA_INICIO", SqlDbType.DateTime)
                        .Parameters("@HORA_INICIO").Value = DBNull.Value
                    End If
                    If obj._Numeral <> String.Empty Then
                        .Parameters.AddWithValue("@NUMERAL", obj._Numeral)
                    Else
                        .Parameters.Add("@NUMERAL", SqlDbType.VarChar)
                        .Parameters("@NUMERAL").Value = DBNull.Value
                    End If
                    If obj._PrvCnn <> String.Empty Then
                        .Parameters.AddWithValue("@PRV_CNN", obj._PrvCnn)
                    Else
                        .Parameters.Add("@PRV_CNN", SqlDbType.VarChar)
                        .Parameters("@PRV_CNN").Value = DBNull.Value
                    End If
                    If obj._Ramal <> String.Empty Then
                        .Parameters.AddWithValue("@RAMAL", obj._Ramal)
                    Else
                        .Parameters.Add("@RAMAL", SqlDbType.VarChar)
                        .Parameters("@RAMAL").Value = DBNull.Value
                    End If
                    If obj._Sentido.HasValue Then
                        .Parameters.AddWithValue("@SENTIDO", obj._Sentido.Value)
                    Else
                        .Parameters.Add("@SENTIDO", SqlDbType.Int)
                        .Parameters("@SENTIDO").Value = DBNull.Value
                    End If
                    If obj._Telefone <> String.Empty Then
                        .Parameters.AddWithValue("@TELEFONE", obj._Telefone)
                    Else
                        .Parameters.Add("@TELEFONE", SqlDbType.VarChar)
                        .Parameters("@TELEFONE").Value = DBNull.Value
                    End If
                    If obj._TempoEspera.HasValue Then
                        .Parameters.AddWithValue("@TEMPO_ESPERA", obj._TempoEspera.Value)
                    Else
                        .Parameters.Add("@TEMPO_ESPERA", SqlDbType.Real)
                        .Parameters("@TEMPO_ESPERA").Value = DBNull.Value
                    End If

                    If obj._CodServico.HasValue Then
                        .Parameters.AddWithValue("@COD_SERVICO", obj._CodServico.Value)
                    Else
                        .Parameters.Add("@COD_SERVICO", SqlDbType.Int)
                        .Parameters("@COD_SERVICO").Value = DBNull.Value

                    End If

                    'monta o comando SQL
                    .CommandText = sb.ToString()

                    ' Zero affected rows can only happen on the update path: the key is gone, or,
                    ' without Force, the stamp no longer matches. The method then reports the data
                    ' as changed by someone else, rolls back its own transaction, and leaves an
                    ' external one for the caller to handle.
                    If .ExecuteNonQuery() = 0 Then
                        exc = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabLIGACOESSingular")))
                        If Not bExternTrans Then
                            'faz o rolback
                            Trans.Rollback()
                            'descarta a transacao
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try skips the identity and stamp reads and the commit. The Finally
                        ' block still runs, and the exception stored in exc is thrown after the
                        ' Try block ends.
                        Exit Try
                    End If

                End With

                If bInsert Then
                    cm.Parameters.Clear()
                    ' The parameters are cleared because the command object is reused. @@IDENTITY
                    ' returns the session's last generated identity, and it runs on the same
                    ' connection and transaction as the insert.
                    cm.CommandText = "SELECT @@IDENTITY"
                    obj._CodLigacao = CInt(cm.ExecuteScalar())
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value. A SaveAs copy keeps its source's stamp.
                If Not obj.SaveAs Then
                    cm.Parameters.Clear()
                    cm.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM LIGACOES WHERE COD_LIGACAO = @COD_LIGACAO"
                    cm.Parameters.AddWithValue("@COD_LIGACAO", obj._CodLigacao.Value)
                    obj._Tstamp = CInt(cm.ExecuteScalar())
                End If
            End Using

            'commita
            If Not bExternTrans Then
                Trans.Commit()
                'descarta a transacao
                Trans.Dispose()
                Trans = Nothing
            End If


        Catch ex As SqlClient.SqlException
            ' Both duplicate-key codes map to the already-registered message. Any other SQL error
            ' becomes the generic save error. The original exception is kept as InnerException in
            ' both cases.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                exc = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabLIGACOESSingular"), String.Empty), ex)
            Else
                exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabLIGACOESSingular")), ex)
            End If
            If Not bExternTrans AndAlso Trans IsNot Nothing Then
                'faz o rolback
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                'descarta a transacao
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing here still runs the Finally block below, which resets a failed insert and
            ' releases the connection.
            Throw exc
        Catch ex As Exception
            exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabLIGACOESSingular")), ex)
            If Not bExternTrans AndAlso Trans IsNot Nothing Then
                'faz o rolback
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                'descarta a transacao
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw exc
        Finally
            ' If an insert fails, the key and stamp assigned during this call are cleared, so obj
            ' still looks new and a retry inserts again. SaveAs objects keep their values.
            If bInsert AndAlso Not obj.SaveAs AndAlso exc IsNot Nothing Then obj._CodLigacao = Nothing : obj._Tstamp = Nothing
            If Not bExternTrans Then
                'devolve o objeto de conexao do pool
                DBControl.ReleaseDBConnection(cn)
            End If
        End Try

        ' This is reached only through the Exit Try path for zero affected rows. Every other error
        ' has already been thrown from the Catch blocks.
        If Not (exc Is Nothing) Then
            Throw exc
        End If

    End Sub

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Remove o objeto do banco de dados.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Public Shared Sub Remove(ByRef obj As BOLigacao, Optional ByVal Trans As Object = Nothing)
        'objetos de banco
        Dim cn As SqlClient.SqlConnection = Nothing
        ' Deletes the row matching obj._CodLigacao, in its own transaction or in the caller's. The
        ' stamp is not checked. The affected-row count is not checked either, so deleting a row
        ' that no longer exists does not raise an error. obj's fields, including the key, stay as
        ' they were.
        Dim sb As Text.StringBuilder
        Dim exc As ApplicationException = Nothing
        Dim bExternTrans As Boolean

        'se não vem um objeto de trans, abre uma conexão e uma transação
        If Trans Is Nothing Then
            bExternTrans = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLIGACOESSingular")), ex)
            End Try
        Else
            bExternTrans = True
            cn = Trans.Connection()
        End If

        Try
            If Not bExternTrans Then
                ' The method opens its own transaction only when none was passed. This keeps the
                ' same commit and rollback pattern as Salva, even though only one statement runs.
                Trans = cn.BeginTransaction()
            End If

            ' Inicia objeto de banco
            Using cm As New SqlClient.SqlCommand
                ' Prepara Command
                ' seta o objeto de conexão ao comando SQL
                cm.Connection = cn
                ' vincula o objeto command à transação
                cm.Transaction = CType(Trans, SqlClient.SqlTransaction)

                With cm
                    'instancia o objeto de sql
                    sb = New Text.StringBuilder

                    'monta um delete
                    sb.Append("DELETE FROM LIGACOES ")
                    sb.Append("WHERE	COD_LIGACAO = @COD_LIGACAO ")

                    'prepara os parametros
                    .Parameters.AddWithValue("@COD_LIGACAO", obj._CodLigacao.Value)

                    'monta um comando SQL
                    .CommandText = sb.ToString()

                    'dispara o comando
                    .ExecuteNonQuery()
                End With
            End Using

            'commita
            If Not bExternTrans Then
                Trans.Commit()
                'descarta a transacao
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' SQL_POSSUI_DEPENDENCIAS maps to the dependency message, shown when other rows still
            ' reference this call. Any other SQL error becomes the generic removal error.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                exc = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabLIGACOESSingular")), ex)
            Else
                exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabLIGACOESSingular")), ex)
            End If
            If Not bExternTrans AndAlso Trans IsNot Nothing Then
                'faz o rolback
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                'descarta a transacao
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabLIGACOESSingular")), ex)
            If Not bExternTrans AndAlso Trans IsNot Nothing Then
                'faz o rolback
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                'descarta a transacao
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        'devolve o objeto de conexao do pool
        If Not bExternTrans Then DBControl.ReleaseDBConnection(cn)

        If Not (exc Is Nothing) Then
            Throw exc
        End If

    End Sub

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Carrega um(a) Ligacao.
    ''' </summary>
    ''' <returns>DataTable com os resultados.</returns>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Public Shared Function CarregaDT(ByVal Filtro As FiltroLigacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal IncluiChamado As Boolean = False, Optional ByVal UseDB As eDatabases = eDatabases.Producao, Optional ByVal sFiltroServicos As String = "") As DataTable
        'objetos de banco
        Dim cn As SqlClient.SqlConnection = Nothing
        ' Returns a flat DataTable for listings, with the user's name, and with the chamado's
        ' situation and motive when IncluiChamado is set. nMaxReg greater than 0 adds TOP n.
        ' MontaFiltros adds the WHERE after the joins, and ordering is by start time, newest
        ' first.
        Dim sb As Text.StringBuilder
        Dim exc As ApplicationException = Nothing
        Dim bFiltrado As Boolean = False

        ' Inicia objeto de retorno
        Dim dt As New DataTable

        'abre a conexao
        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLIGACOESSingular")), ex)
            End Try
        Else
            cn = Trans.Connection()
        End If

        Try
            ' Chama o BD
            Using oCmd As New SqlClient.SqlCommand
                'instancia os objetos de banco
                sb = New Text.StringBuilder
                sb.Append("SELECT	")
                ' TOP comes right after SELECT. With nMaxReg = 50 the query starts SELECT TOP 50,
                ' and 0 or any negative value means no limit.
                If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString())
                sb.Append("P.COD_LIGACAO, ")
                'comando para fazer buscas por letra de telefonistas contendo nulls
                sb.Append("ISNULL(P1.NOME, '') AS NOME, ")
                sb.Append("P.HORA_INICIO, ")
                sb.Append("P.SENTIDO, ")
                sb.Append("P.CLASSIFICACAO, ")
                sb.Append("P.RAMAL, ")
                sb.Append("P.TELEFONE, ")
                ' A call without a chamado reports 0 in this column, not NULL, so callers can test
                ' for 0 instead of DBNull.
                sb.Append("ISNULL(P.COD_CHAMADO,0) AS COD_CHAMADO, ")
                sb.Append("P.ENDERECO, ")
                sb.Append("P.NUMERAL, ")
                sb.Append("P.TEMPO_ESPERA, ")
                If Not IncluiChamado Then
                    sb.Append("P.COD_BAIRRO ")
                Else
                    'Na utilização por enquanto
                    sb.Append("P.COD_BAIRRO, ")
                    sb.Append("C.SITUACAO as SITUACAO_CHAMADO, ")
                    sb.Append("C.MOTIVO as MOTIVO_CHAMADO ")
                End If
                ' READPAST skips rows locked by other transactions instead of waiting for them, so
                ' rows being written at that moment can be missing from the result.
                sb.Append("FROM	LIGACOES P WITH(READPAST) ")
                sb.Append("     LEFT JOIN USUARIOS U       ON P.COD_USUARIO = U.COD_USUARIO ")
                ' This join uses the alias P1, which MontaFiltros detects, so a NomeUsuario filter
                ' on this query tests P1.NOME directly. Because the joins are LEFT, calls without
                ' a user stay in the result with an empty name.
                sb.Append("     LEFT JOIN PESSOAS P1       ON U.COD_PESSOA = P1.COD_PESSOA ")

                If IncluiChamado Then
                    sb.Append("     LEFT JOIN CHAMADOS C WITH(READPAST)      ON C.COD_CHAMADO = P.COD_CHAMADO ")
                End If

                'filtros
                MontaFiltros(Filtro, sb, oCmd, bFiltrado, UseDB)

                'orderna
                sb.Append("ORDER BY 3 ")
                ' ORDER BY 3 refers to the third selected column. After COD_LIGACAO and NOME that
                ' is P.HORA_INICIO, so a nonzero nMaxReg keeps the most recent calls.
                sb.Append("DESC ")

                'prepara o comando para executar
                oCmd.CommandText = sb.ToString()
                oCmd.Connection = cn

                'vincula com a transacao se houver
                If Not (Trans Is Nothing) Then oCmd.Transaction = Trans

                'dispara o select no Banco de dados
                dt = New DataTable
                ' The adapter runs the command and loads every row into dt. If the query fails,
                ' the empty table created above is discarded, because the stored exception is
                ' thrown instead.
                Dim da As New SqlClient.SqlDataAdapter(oCmd)

                da.Fill(dt)
                da.Dispose()

            End Using

        Catch ex As Exception
            exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabLIGACOESSingular")), ex)
        End Try

        'devolve o objeto de conexao do pool
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If Not (exc Is Nothing) Then
            Throw exc
        End If

        'retorna um objeto preenchido
        Return dt

    End Function

    ''' <summary>
    ''' Returns the latest start time among the filtered calls. A call that shares PRV_CNN with
    ''' others counts with the earliest start of that group. For example, calls of group X at 10:00
    ''' and 10:05 plus an ungrouped call at 10:03 give 10:00, 10:00 and 10:03, so the result is
    ''' 10:03. With no matching rows the result is Nothing.
    ''' </summary>
    Public Shared Function MaiorHoraInicio(Optional Filtro As FiltroLigacao = Nothing, Optional Trans As Object = Nothing) As Date?
        'objetos de banco
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As New System.Text.StringBuilder
        Dim exc As ApplicationException = Nothing
        Dim retorno As Date? = Nothing
        Dim filtrado As Boolean = False

        'abre a conexao
        If Trans Is Nothing Then
            Try
                ' This method always uses Producao when no transaction is given, and it passes
                ' Producao to MontaFiltros as well. The DataWarehouse branch of the CodChamado
                ' filter therefore never applies here.
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLIGACOESSingular")), ex)
            End Try
        Else
            cn = Trans.Connection()
        End If

        Try

            Using oCmd As New SqlClient.SqlCommand
                'instancia os objetos de banco
                sb.Append("select top 1 case ")
                sb.Append(" when prv_cnn is null then hora_inicio ")
                ' The inner query scans the whole table for the group, not only the filtered rows.
                ' A group's earliest start can therefore come from a call that the filter
                ' excludes.
                sb.Append(" else (select min(hora_inicio) from ligacoes l where l.prv_cnn = p.prv_cnn) ")
                sb.Append(" end ")
                sb.Append(" from ligacoes p ")

                'filtros
                MontaFiltros(Filtro, sb, oCmd, filtrado, eDatabases.Producao)

                ' Sorting by the computed column in descending order, combined with TOP 1, selects
                ' the maximum.
                sb.Append(" order by 1 desc ")

                'prepara o comando para executar
                oCmd.Connection = cn
                oCmd.CommandText = sb.ToString()

                'vincula com a transacao se houver
                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                'dispara o select no Banco de dados
                retorno = oCmd.ExecuteScalar

            End Using

        Catch ex As Exception
            exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLIGACOESSingular")), ex)
        End Try

        'devolve o objeto de conexao do pool
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If exc IsNot Nothing Then
            Throw exc
        End If

        'retorna um objeto preenchido
        Return retorno

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Carrega um(a) Ligacao.
    ''' <para>
    ''' utilizada para impressao de listagem de pacientes com decisao
    ''' </para>
    ''' </summary>
    ''' <returns>DataTable com os resultados.</returns>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Public Shared Function CarregaDTEndereco(ByVal Filtro As FiltroLigacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        'objetos de banco
        Dim cn As SqlClient.SqlConnection = Nothing
        ' Used for printing address lists. Without a transaction it opens a UseDB connection.
        Dim sb As Text.StringBuilder
        ' Lists calls with the user's name and the bairro and city names. USUARIOS and PESSOAS are
        ' joined with INNER JOIN, so calls without a user are left out. Bairro and city use outer
        ' joins, so a missing bairro leaves those columns null.
        Dim exc As ApplicationException = Nothing
        Dim bFiltrado As Boolean = False

        ' Inicia objeto de retorno
        Dim dt As New DataTable

        'abre a conexao
        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLIGACOESSingular")), ex)
            End Try
        Else
            cn = Trans.Connection()
        End If

        Try
            ' Chama o BD
            Using oCmd As New SqlClient.SqlCommand
                'instancia os objetos de banco
                sb = New Text.StringBuilder
                sb.Append("SELECT	")
                If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString())
                sb.Append("P.COD_LIGACAO, ")
                sb.Append("P1.NOME, ")
                sb.Append("P.HORA_INICIO, ")
                sb.Append("P.SENTIDO, ")
                sb.Append("P.CLASSIFICACAO, ")
                sb.Append("P.RAMAL, ")
                sb.Append("P.TELEFONE, ")
                sb.Append("ISNULL(P.COD_CHAMADO,0) AS COD_CHAMADO, ")
                sb.Append("P.ENDERECO, ")
                sb.Append("P.NUMERAL, ")
                sb.Append("C.NOME AS CIDADE, ")
                sb.Append("B.NOME AS BAIRRO ")
                sb.Append("FROM	LIGACOES P ")
                sb.Append("     INNER JOIN USUARIOS U       ON P.COD_USUARIO = U.COD_USUARIO ")
                sb.Append("     INNER JOIN PESSOAS P1       ON U.COD_PESSOA = P1.COD_PESSOA ")
                ' Because of the BAIRROS B and CIDADES C aliases, MontaFiltros uses B.COD_CIDADE
                ' for a city filter and C.COD_ESTADO for a state filter, with no extra subqueries.
                sb.Append("     LEFT OUTER JOIN BAIRROS B   ON P.COD_BAIRRO = B.COD_BAIRRO ")
                sb.Append("     LEFT OUTER JOIN CIDADES C   ON B.COD_CIDADE = C.COD_CIDADE ")

                'filtros
                MontaFiltros(Filtro, sb, oCmd, bFiltrado, UseDB)

                'orderna
                sb.Append("ORDER BY 3,2 ")

                'prepara o comando para executar
                oCmd.CommandText = sb.ToString()
                ' The sort is by start time ascending and then by name, the third and second
                ' columns, so each start time is broken down by user in alphabetical order.
                oCmd.Connection = cn

                'vincula com a transacao se houver
                If Not (Trans Is Nothing) Then oCmd.Transaction = Trans

                'dispara o select no Banco de dados
                dt = New DataTable
                Dim da As New SqlClient.SqlDataAdapter(oCmd)

                da.Fill(dt)
                da.Dispose()

            End Using

        Catch ex As Exception
            exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabLIGACOESSingular")), ex)
        End Try

        'devolve o objeto de conexao do pool
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If Not (exc Is Nothing) Then
            Throw exc
        End If

        'retorna um objeto preenchido
        Return dt

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Carrega um(a) Ligacao.
    ''' </summary>
    ''' <returns>DataTable com os resultados.</returns>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Public Shared Function CarregaDTAbertura(ByVal Filtro As FiltroLigacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal IncluiChamado As Boolean = False, Optional ByVal UseDB As eDatabases = eDatabases.Producao, Optional ByVal sFiltroServicos As String = "") As DataTable
        'objetos de banco
        Dim cn As SqlClient.SqlConnection = Nothing
        ' Returns calls for opening screens. With IncluiChamado, it adds the chamado's situation
        ' and motive, the patient name, the patient's most recent decision with its regulator, and
        ' the bairro and city of the chamado's origin place. The start-time order is ascending,
        ' and it becomes descending when IncluiChamado is set.
        Dim sb As Text.StringBuilder
        Dim exc As ApplicationException = Nothing
        Dim bFiltrado As Boolean = False

        ' Inicia objeto de retorno
        Dim dt As New DataTable

        'abre a conexao
        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLIGACOESSingular")), ex)
            End Try
        Else
            cn = Trans.Connection()
        End If

        Try
            ' Chama o BD
            Using oCmd As New SqlClient.SqlCommand
                'instancia os objetos de banco
                sb = New Text.StringBuilder
                sb.Append("SELECT	")
                If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString())
                sb.Append("P.COD_LIGACAO, ")
                sb.Append("P.HORA_INICIO, ")
                sb.Append("P.SENTIDO, ")
                sb.Append("P.CLASSIFICACAO, ")
                sb.Append("P.RAMAL, ")
                sb.Append("P.TELEFONE, ")
                sb.Append("ISNULL(P.COD_CHAMADO,0) AS COD_CHAMADO, ")
                sb.Append("P.ENDERECO, ")
                sb.Append("P.NUMERAL, ")
                If Not IncluiChamado Then
                    sb.Append("P.COD_BAIRRO ")
                Else
                    'Na utilização por enquanto
                    sb.Append("B.COD_BAIRRO ")
                    ' With IncluiChamado, COD_BAIRRO and the bairro name come from the chamado's
                    ' origin place through LOCAIS, not from the call's own P.COD_BAIRRO.
                    sb.Append(" , b.NOME AS BAIRRO ")
                    sb.Append(" , CI.NOME AS CIDADE ")
                    sb.Append(" , pc.NOME AS NOMEPACIENTE ")
                    sb.Append(" , C.SITUACAO as SITUACAO_CHAMADO, ")
                    sb.Append("C.MOTIVO as MOTIVO_CHAMADO, ")
                    sb.Append("D.DECISAO as DECISAO_CHAMADO, ")
                    sb.Append("PE.NOME as REGULADOR_CHAMADO ")
                End If
                ' READUNCOMMITTED reads rows that other transactions have not committed yet, so
                ' the result can include data that is later rolled back.
                sb.Append("FROM	LIGACOES P WITH(READUNCOMMITTED) ")

                If IncluiChamado Then
                    sb.Append("    LEFT OUTER JOIN CHAMADOS C WITH(READUNCOMMITTED)      ON C.COD_CHAMADO = P.COD_CHAMADO ")
                    ' Each patient of the chamado yields its own row, so a call whose chamado has
                    ' two patients appears twice, once per patient.
                    sb.Append("    LEFT OUTER JOIN PACIENTES PC WITH(READUNCOMMITTED)      ON PC.COD_CHAMADO = C.COD_CHAMADO ")
                    ' Only the decision with the highest COD_DECISAO for each patient is joined,
                    ' so each patient contributes a single decision row.
                    sb.Append("    LEFT OUTER JOIN DECISOES D WITH(READUNCOMMITTED)      ON PC.COD_PACIENTE = D.COD_PACIENTE AND D.COD_DECISAO = (SELECT MAX(COD_DECISAO) FROM DECISOES WITH(READUNCOMMITTED) WHERE COD_PACIENTE = PC.COD_PACIENTE) ")
                    sb.Append("    LEFT OUTER JOIN USUARIOS U WITH(READUNCOMMITTED) ON U.COD_USUARIO = D.COD_USUARIO ")
                    sb.Append("    LEFT OUTER JOIN PESSOAS PE WITH(READUNCOMMITTED) ON PE.COD_PESSOA = U.COD_PESSOA ")
                    ' The place must belong to the same chamado and also be its origin
                    ' (COD_ORIGEM). The bairro and city joins hang off this place, and the city
                    ' alias CI does not match MontaFiltros' CIDADES C pattern.
                    sb.Append("    left outer join LOCAIS l WITH(READUNCOMMITTED) on l.COD_CHAMADO = c.COD_CHAMADO and c.COD_ORIGEM = l.COD_LOCAL ")
                    sb.Append("    LEFT OUTER JOIN BAIRROS B WITH(READUNCOMMITTED) ON B.COD_BAIRRO = l.COD_BAIRRO ")
                    sb.Append("    LEFT OUTER JOIN CIDADES CI WITH(READUNCOMMITTED) ON CI.COD_CIDADE = B.COD_CIDADE  ")


                End If

                'filtros
                MontaFiltros(Filtro, sb, oCmd, bFiltrado, UseDB)

                'orderna
                sb.Append("ORDER BY P.HORA_INICIO ")
                ' Without IncluiChamado the order is oldest first, and with it newest first.
                ' Combined with nMaxReg, this decides whether TOP keeps the oldest calls or the
                ' newest ones.
                If IncluiChamado Then sb.Append("DESC ")

                'prepara o comando para executar
                oCmd.CommandText = sb.ToString()
                oCmd.Connection = cn

                'vincula com a transacao se houver
                If Not (Trans Is Nothing) Then oCmd.Transaction = Trans

                'dispara o select no Banco de dados
                dt = New DataTable
                Dim da As New SqlClient.SqlDataAdapter(oCmd)

                da.Fill(dt)
                da.Dispose()

            End Using

        Catch ex As Exception
            exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabLIGACOESSingular")), ex)
        End Try

        'devolve o objeto de conexao do pool
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If Not (exc Is Nothing) Then
            Throw exc
        End If

        'retorna um objeto preenchido
        Return dt

    End Function


    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Preenche TSTAMP.
    ''' </summary>
    ''' <returns>Toca o timestamp</returns>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Public Shared Sub UpdateStamp(ByRef obj As BOLigacao, Optional ByVal Trans As Object = Nothing)
        'objetos de banco
        Dim cn As SqlClient.SqlConnection = Nothing
        ' Reads the current stamp so that a later Salva without Force compares against the
        ' value now in the table. CodLigacao must have a value. If the row no longer exists,
        ' ExecuteScalar returns Nothing and _Tstamp becomes Nothing. Without a transaction it
        ' uses obj.CurrentDB.
        Dim sb As Text.StringBuilder
        ' The stamp is read through the same CAST used in SqlSelect and in Salva's check, so the
        ' three values can be compared.
        Dim exc As ApplicationException = Nothing

        'abre a conexao
        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLIGACOESSingular")), ex)
            End Try
        Else
            cn = Trans.Connection()
        End If

        Try
            'instancia os objetos de banco
            sb = New Text.StringBuilder

            'monta o sql
            sb.Append("SELECT CAST([TSTAMP] AS INT) AS [TSTAMP] ")
            sb.Append("  FROM LIGACOES ")
            sb.Append(" WHERE COD_LIGACAO = @COD_LIGACAO ")

            'passa os parametros
            Using oCmd = New SqlClient.SqlCommand(sb.ToString(), cn)
                ' The key is read through the public CodLigacao property, not the _CodLigacao
                ' field. An object without a key makes .Value throw, and that error is reported as
                ' a load error.
                oCmd.Parameters.AddWithValue("@COD_LIGACAO", obj.CodLigacao.Value)

                'vincula com a transacao se houver
                If Not (Trans Is Nothing) Then oCmd.Transaction = Trans

                'dispara o select no Banco de dados
                obj._Tstamp = CType(oCmd.ExecuteScalar(), Integer?)

            End Using

        Catch ex As Exception
            exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabLIGACOESSingular")), ex)
        End Try

        'devolve o objeto de conexao do pool
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If Not (exc Is Nothing) Then
            Throw exc
        End If
    End Sub


End Class
