' Provides shared data-access routines for the SOS_CHAMADOS table: loading one row by key, loading
' filtered rows into an array or a DataTable, saving (insert or update) and deleting. Every public
' routine follows one pattern: it either gets its own connection from DBControl or borrows the
' connection of a caller's transaction, runs a parameterised SqlCommand, releases the connection
' only if it obtained it, and surfaces failures wrapped in ApplicationException. The loaders share
' SqlSelect for the column list and MontaFiltros for the WHERE clause, and the reader-based
' loaders map rows through CarregaDR. A new column must therefore be added to SqlSelect, to
' CarregaDR and to both statement branches of Salva. Salva and Remove start, commit and roll back
' their own transaction when none is given; with an outside transaction they leave all of that,
' and the connection, to the caller.
Imports System.Text
Imports System.Data.SqlClient

Namespace SOSDaldaren

    ''' <summary>
    ''' Classe de acesso a dados da tabela SOS_CHAMADOS
    ''' </summary>
    ''' <remarks>
    ''' Essa classe foi ampla e totalmente gerada por template, apresentando os métodos CRUD básicos, um método de carga por filtro e outro de remoção por filtro.
    ''' Usar esses métodos para acesso aos dados da tabela. Caso acesso personalizado seja necessário, criar dentro dessa classe novos métodos de acesso.<br/>
    ''' Métodos sugeridos de carga:<br/>
    ''' CARREGA - carregar um objeto do banco de dados por chave primário<br/>
    ''' CARREGAARRAY - carregar uma coleção de objetos por filtro<br/>
    ''' CARREGADT - carregar um DataTable por filtro <br/>
    ''' CARREGAPADRAO - carrega apenas atributos preenchidos do objeto
    ''' </remarks>
    Public Class DBSOSChamado

#Region " Carga de Objetos "

        ''' <summary>
        ''' Carrega um objeto SOSChamado do banco de dados para um objeto BOSOSChamado.
        ''' </summary>
        ''' <param name="obj">Objeto a ser carregado com os registros do banco de dados.</param>
        ''' <param name="CodSosChamado">(INT) </param>
        ''' <param name="Trans">Se Transaction for especificado, utilzia uma conexão com o banco externa.</param>
        ''' <returns>True se carregou algum objeto do banco de dados.</returns>
        Public Shared Function Carrega(ByRef obj As BOSOSChamado, ByVal CodSosChamado As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
            ' cn is either a connection obtained from DBControl or the one owning Trans, and that
            ' choice decides whether it is released at the end.
            Dim cn As SqlConnection = Nothing
            Dim strSQL As StringBuilder
            ' ex holds the wrapped failure so the connection can be released before the exception
            ' leaves the method.
            Dim ex As ApplicationException = Nothing
            Dim dr As SqlDataReader = Nothing
            Dim bRet As Boolean = False

            ' Without a transaction the database is taken from obj.CurrentDB, so obj must already
            ' be an instance even though this method only fills it.
            If Trans Is Nothing Then
                Try
                    cn = DBControl.GetDBConnection(obj.CurrentDB)
                Catch expcn As Exception
                    Throw New ApplicationException("SOSChamado: Erro durante a conexão com o banco de dados. ", expcn)
                End Try
            Else
                ' Trans is typed Object, so Connection here and the later assignment to
                ' cmm.Transaction are resolved by late binding; anything other than a
                ' SqlTransaction fails at run time, not at compile time.
                cn = Trans.Connection
            End If

            Try

                strSQL = New StringBuilder
                strSQL.Append(SqlSelect)

                ' SqlSelect ends with "FROM SOS_CHAMADOS P " and a trailing space, so the WHERE
                ' clause can be appended directly.
                strSQL.Append("WHERE  COD_SOS_CHAMADO = @COD_SOS_CHAMADO ")

                Using cmm As New SqlCommand(strSQL.ToString(), cn)
                    cmm.Parameters.AddWithValue("@COD_SOS_CHAMADO", CodSosChamado)

                    ' When the connection has a pending local transaction, SqlCommand requires
                    ' that transaction on the command or ExecuteReader throws.
                    If Not Trans Is Nothing Then
                        cmm.Transaction = Trans
                    End If
                    dr = cmm.ExecuteReader()

                    ' Only the first row is read, as COD_SOS_CHAMADO is treated as the key. When
                    ' no row matches, obj is left as it was and the result stays False.
                    If dr.Read() Then
                        bRet = True
                        CarregaDR(dr, obj)
                    End If
                    ' The reader is closed before the connection is released or reused by the
                    ' caller's transaction, since a connection without multiple active result sets
                    ' accepts no other command while a reader is open.
                    dr.Close()
                End Using

            Catch exp As Exception
                ' The Close above is skipped when an exception is raised, so the reader is closed
                ' here; dr is still Nothing if the failure came before ExecuteReader.
                DBControl.FechaDataReader(dr)
                ex = New ApplicationException("Erro durante a carga do SOSChamado. ", exp)
            End Try

            ' Only a connection this method obtained is released; one borrowed from Trans stays
            ' open for the caller.
            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(cn)
            End If

            ' The Then branch is empty on purpose: the stored exception is thrown only after the
            ' connection release above, which is why the Catch did not throw it.
            If ex Is Nothing Then
            Else
                Throw ex
            End If

            Return bRet
        End Function


        ''' <summary>
        ''' Carrega um Array de objetos BOSOSChamado 
        ''' </summary>
        ''' <param name="Filtro">Objeto tipo FiltroSOSChamado. Pode ser nulo (Nothing VB/ null C#).</param>
        ''' <param name="nMaxReg">Número máximo de registros a serem retornados.</param>
        ''' <param name="Trans">Objeto com uma conexão a um banco externo.</param>
        ''' <returns>Um Array de objetos BOSOSChamado</returns>
        ''' <remarks>
        ''' Se MaxReg = 0, o mesmo é ignorado, e todos os registros são retornados.
        ''' </remarks>
        Public Shared Function CarregaArray(ByVal Filtro As FiltroSOSChamado, _
                                            Optional ByVal nMaxReg As Integer = 0, _
                                            Optional ByVal database As eDatabases = eDatabases.Producao, _
                                            Optional ByVal Trans As Object = Nothing) As BOSOSChamado()
            ' The database parameter picks the connection only when Trans is Nothing; with a
            ' transaction its connection is used and database is ignored.
            Dim cn As SqlConnection = Nothing
            Dim strSQL As StringBuilder
            Dim ex As ApplicationException = Nothing
            Dim dr As SqlDataReader = Nothing
            Dim bWhere As Boolean = False
            ' Rows are gathered in an ArrayList because their number is not known in advance, and
            ' are turned into a typed array at the end.
            Dim alRet As New ArrayList
            Dim objAux As BOSOSChamado

            If Trans Is Nothing Then
                Try
                    cn = DBControl.GetDBConnection(database)
                Catch expcn As Exception
                    Throw New ApplicationException("SOSChamado: Erro durante a conexão com o banco de dados. ", expcn)
                End Try
            Else
                cn = Trans.Connection
            End If

            Try
                Using cmm As New SqlCommand()
                    strSQL = New StringBuilder
                    strSQL.Append(SqlSelect)

                    ' Example: nMaxReg = 50 turns "SELECT\tCOD_CHAMADO ..." into "SELECT TOP
                    ' 50\tCOD_CHAMADO ...". Replace touches every "SELECT" in the builder, but it
                    ' runs before MontaFiltros, so the subqueries the filter adds are left
                    ' unchanged. Zero or negative values leave the query unlimited.
                    If nMaxReg > 0 Then
                        strSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                    End If

                    ' bWhere starts False, so the first active condition opens with WHERE and the
                    ' rest join with AND; a Nothing filter returns the whole table.
                    MontaFiltros(Filtro, strSQL, cmm, bWhere)

                    cmm.CommandText = strSQL.ToString()
                    ' Parameters were already added to cmm by MontaFiltros; only the text and
                    ' connection are set here.
                    cmm.Connection = cn

                    If Not Trans Is Nothing Then
                        cmm.Transaction = Trans
                    End If
                    dr = cmm.ExecuteReader()

                    ' Each row gets a new BOSOSChamado, filled field by field by CarregaDR.
                    Do While dr.Read()
                        objAux = New BOSOSChamado()
                        CarregaDR(dr, objAux)
                        alRet.Add(objAux)
                    Loop
                    dr.Close()
                    ' dr is cleared after closing so the error path does not act on a reader that
                    ' is already closed.
                    dr = Nothing
                End Using

            Catch exp As Exception
                DBControl.FechaDataReader(dr)
                ex = New ApplicationException("Erro durante a carga do array de SOSChamado. ", exp)
            End Try

            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(cn)
            End If

            If ex Is Nothing Then
            Else
                Throw ex
            End If

            ' ToArray with the element type builds a BOSOSChamado() array; with no rows the result
            ' is an empty array, not Nothing.
            Return CType(alRet.ToArray(GetType(BOSOSChamado)), BOSOSChamado())
        End Function


        ''' <summary>
        ''' Carrega um DataTable de objetos SOSChamado por filtro.
        ''' </summary>
        ''' <param name="Filtro">Objeto tipo FiltroSOSChamado. Pode ser nulo (Nothing VB/ null C#).</param>
        ''' <param name="nMaxReg">Número máximo de registros a serem retornados.</param>
        ''' <param name="Trans">Objeto com uma conexão a um banco externo.</param>
        ''' <returns>Um DataTable de objetos SOSChamadoinfo</returns>
        ''' <remarks>
        ''' Se MaxReg = 0, o mesmo é ignorado, e todos os registros são retornados.
        ''' </remarks>
        Public Shared Function CarregaDT(ByVal Filtro As FiltroSOSChamado, _
                                         Optional ByVal nMaxReg As Integer = 0, _
                                         Optional ByVal Trans As Object = Nothing) As DataTable
            ' Unlike CarregaArray, there is no database parameter: without Trans the Producao
            ' database is always used.
            Dim cn As SqlConnection = Nothing
            Dim strSQL As StringBuilder
            Dim ex As ApplicationException = Nothing
            Dim dt As New DataTable
            Dim bWhere As Boolean = False

            If Trans Is Nothing Then
                Try
                    cn = DBControl.GetDBConnection(eDatabases.Producao)
                Catch expcn As Exception
                    Throw New ApplicationException("SOSChamado: Erro durante a conexão com o banco de dados. ", expcn)
                End Try
            Else
                cn = Trans.Connection
            End If

            Try
                Using cmm As New SqlCommand()
                    strSQL = New StringBuilder
                    strSQL.Append(SqlSelect)
                    If nMaxReg > 0 Then
                        strSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                    End If

                    MontaFiltros(Filtro, strSQL, cmm, bWhere)

                    cmm.CommandText = strSQL.ToString()
                    cmm.Connection = cn
                    If Not Trans Is Nothing Then
                        cmm.Transaction = Trans
                    End If
                    ' The adapter fills dt with one column per name in SqlSelect and one DataRow
                    ' per matching record, so dt keeps its schema even when no row matches.
                    Dim da As New SqlDataAdapter(cmm)

                    da.Fill(dt)
                    da.Dispose()
                End Using
            Catch exp As Exception
                ' No reader is used here, so the error path has nothing to close before wrapping
                ' the exception.
                ex = New ApplicationException("Erro durante a carga do data table de SOSChamado. ", exp)
            End Try

            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(cn)
            End If

            If ex Is Nothing Then
            Else
                Throw ex
            End If

            ' On success dt is returned, possibly with zero rows; on failure the exception above
            ' is thrown and dt is discarded.
            Return dt
        End Function

#End Region

#Region " Carga Auxiliares "

        Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroSOSChamado, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
            If Filtro Is Nothing Then
            Else
                ' Verifica (continua) da montagem do filtro

                ' Tratamento do parametro Cod_Chamado
                If Filtro.CodChamado Is Nothing Then
                Else
                    ' Every condition below repeats this WHERE/AND step, so bWhere turns True at
                    ' the first condition written and stays True.
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.COD_CHAMADO = @CodChamado ")

                    ' Values go in as parameters rather than being concatenated into the text;
                    ' .Value unwraps the Nullable, which was just checked to be set.
                    oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
                End If

                ' Tratamento do parametro Cod_Chamado
                If Filtro.CodChamadoI Is Nothing Then
                Else
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    ' Lower bound, inclusive: rows with COD_CHAMADO equal to CodChamadoI are kept.
                    sb.Append("	P.COD_CHAMADO >= @CodChamadoI ")

                    oCmd.Parameters.AddWithValue("@CodChamadoI", Filtro.CodChamadoI.Value)
                End If

                ' Tratamento do parametro Cod_Chamado
                If Filtro.CodChamadoF Is Nothing Then
                Else
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    ' Upper bound, inclusive; combined with CodChamadoI it forms a closed range.
                    sb.Append("	P.COD_CHAMADO <= @CodChamadoF ")

                    oCmd.Parameters.AddWithValue("@CodChamadoF", Filtro.CodChamadoF.Value)
                End If

                ' Tratamento do parametro Cod_Sos_Chamado
                If Filtro.CodSosChamado Is Nothing Then
                Else
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.COD_SOS_CHAMADO = @CodSosChamado ")

                    oCmd.Parameters.AddWithValue("@CodSosChamado", Filtro.CodSosChamado.Value)
                End If

                ' Tratamento do parametro Cod_Sos_Chamado
                If Filtro.CodSosChamadoI Is Nothing Then
                Else
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    ' Inclusive lower bound on the key.
                    sb.Append("	P.COD_SOS_CHAMADO >= @CodSosChamadoI ")

                    oCmd.Parameters.AddWithValue("@CodSosChamadoI", Filtro.CodSosChamadoI.Value)
                End If

                ' Tratamento do parametro Cod_Sos_Chamado
                If Filtro.CodSosChamadoF Is Nothing Then
                Else
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    ' Inclusive upper bound on the key.
                    sb.Append("	P.COD_SOS_CHAMADO <= @CodSosChamadoF ")

                    oCmd.Parameters.AddWithValue("@CodSosChamadoF", Filtro.CodSosChamadoF.Value)
                End If

                ' Tratamento do parametro Cod_Sos_Ligacao_Completada
                If Filtro.CodSosLigacaoCompletada Is Nothing Then
                Else
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    ' Nullable fields are skipped when Nothing, so a value of 0 is a real filter
                    ' and not "no filter".
                    sb.Append("	P.COD_SOS_LIGACAO_COMPLETADA = @CodSosLigacaoCompletada ")

                    oCmd.Parameters.AddWithValue("@CodSosLigacaoCompletada", Filtro.CodSosLigacaoCompletada.Value)
                End If

                ' Tratamento do parametro Cod_Sos_Ligacao_Completada
                If Filtro.CodSosLigacaoCompletadaI Is Nothing Then
                Else
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.COD_SOS_LIGACAO_COMPLETADA >= @CodSosLigacaoCompletadaI ")

                    oCmd.Parameters.AddWithValue("@CodSosLigacaoCompletadaI", Filtro.CodSosLigacaoCompletadaI.Value)
                End If

                ' Tratamento do parametro Cod_Sos_Ligacao_Completada
                If Filtro.CodSosLigacaoCompletadaF Is Nothing Then
                Else
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.COD_SOS_LIGACAO_COMPLETADA <= @CodSosLigacaoCompletadaF ")

                    oCmd.Parameters.AddWithValue("@CodSosLigacaoCompletadaF", Filtro.CodSosLigacaoCompletadaF.Value)
                End If

                ' Tratamento do parametro Identificador
                If Filtro.Identificador = String.Empty Then
                Else
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    ' In VB, comparing Nothing with String.Empty gives True, so a Nothing
                    ' Identificador also skips this condition. The value is passed as is to LIKE,
                    ' so it matches whole values unless the caller includes % or _ wildcards.
                    sb.Append("	P.identificador LIKE @identificador ")

                    oCmd.Parameters.AddWithValue("@identificador", Filtro.Identificador)
                End If

                ' Tratamento do parametro Chamado_Aberto
                If Filtro.ChamadoAberto Is Nothing Then
                Else
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    If Filtro.ChamadoAberto.Value Then
                        ' True keeps rows whose ticket in CHAMADOS has SITUACAO different from
                        ' both closing statuses. The statuses are converted with CStr and embedded
                        ' as quoted literals, not as parameters.
                        sb.AppendFormat("	P.COD_CHAMADO IN (SELECT C.COD_CHAMADO FROM CHAMADOS C WHERE C.COD_CHAMADO = P.COD_CHAMADO AND SITUACAO <> '{0}' AND SITUACAO <> '{1}' ) ", CStr(BOStatusChamado.FechaCliSistema), CStr(BOStatusChamado.FechaEmpresaSistema))
                    Else
                        ' The False branch uses the same two status literals, compared with = and
                        ' joined by OR instead of <>.
                        sb.AppendFormat("	P.COD_CHAMADO IN (SELECT C.COD_CHAMADO FROM CHAMADOS C WHERE C.COD_CHAMADO = P.COD_CHAMADO AND SITUACAO = '{0}' OR SITUACAO = '{1}' ) ", CStr(BOStatusChamado.FechaCliSistema), CStr(BOStatusChamado.FechaEmpresaSistema))
                    End If
                End If

                ' Tratamento do parametro SemPesquisaSatisfacao
                If Filtro.SemPesquisaSatisfacao Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    ' SemPesquisaSatisfacao is a plain Boolean, so False adds nothing. When True,
                    ' one WHERE/AND step is followed by two conditions joined by AND: the
                    ' closing-status subquery and a NOT EXISTS that drops any ticket with a row in
                    ' SOS_SATISFACAO_RESPOSTAS.
                    sb.AppendFormat("	P.COD_CHAMADO IN (SELECT C.COD_CHAMADO FROM CHAMADOS C WHERE C.COD_CHAMADO = P.COD_CHAMADO AND SITUACAO = '{0}' OR SITUACAO = '{1}' ) ", CStr(BOStatusChamado.FechaCliSistema), CStr(BOStatusChamado.FechaEmpresaSistema))
                    sb.Append(" AND NOT EXISTS ( SELECT 1 FROM SOS_SATISFACAO_RESPOSTAS R WHERE R.COD_CHAMADO = P.COD_CHAMADO ) ")
                End If

                ' Tratamento do parametro NotificacoesFechamentoPendentes
                If Filtro.NotificacoesFechamentoPendentes Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    ' ISNULL counts a NULL counter as 0, so a row never notified is pending. A row
                    ' leaves the result only when both counters reach 1000: AVALIACAO = 1000 with
                    ' BOLETIM NULL still matches, because 0 < 1000. The parentheses keep the OR
                    ' from escaping the AND that joins the other conditions.
                    Const MAX_TENTATIVAS = 1000
                    sb.AppendFormat(" ( ISNULL(P.NOTIFICACAO_AVALIACAO,0) < {0} OR ISNULL(P.NOTIFICACAO_BOLETIM,0) < {0} ) ", CStr(MAX_TENTATIVAS))
                End If

                ' Tratamento do parametro NotificacoesAberturaPendentes
                If Filtro.NotificacoesAberturaPendentes Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    ' The same limit is applied to the opening counter. The Const is declared
                    ' again because each one is scoped to its own If block.
                    Const MAX_TENTATIVAS = 1000
                    sb.AppendFormat(" ISNULL(P.NOTIFICACAO_ABERTURA,0) < {0} ", CStr(MAX_TENTATIVAS))
                End If

                ' Verifica (fim) da montagem do filtro
            End If
        End Sub

        ''' <summary>
        ''' Returns the column list and the FROM clause with alias P, with no WHERE, so MontaFiltros
        ''' can add one. The text begins with "SELECT", which the loaders replace to insert TOP. It
        ''' ends with a space so appended clauses join cleanly.
        ''' </summary>
        Protected Shared Function SqlSelect() As String
            Dim sql As New StringBuilder

            sql.Append("SELECT	COD_CHAMADO ")
            sql.Append("	,COD_SOS_CHAMADO ")
            sql.Append("	,COD_SOS_LIGACAO_COMPLETADA ")
            sql.Append("	,IDENTIFICADOR ")
            sql.Append("	,NOTIFICACAO_ABERTURA ")
            sql.Append("	,NOTIFICACAO_AVALIACAO ")
            sql.Append("	,NOTIFICACAO_BOLETIM ")
            sql.Append("FROM	SOS_CHAMADOS P ")

            Return sql.ToString
        End Function

        ''' <summary>
        ''' Carrega um objeto BOSOSChamado a partir de um DataReader
        ''' </summary>
        ''' <param name="oDR">DataReader com dados de um objeto SOSChamado</param>
        ''' <param name="obj">Objeto a ser carregado com os dados do SOSChamado</param>
        ''' <remarks>
        ''' A ordem de carga e formatação dos campos é a mesma da definição da tabela no documento
        ''' de Modelo de Dados Físico
        ''' </remarks>
        Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOSOSChamado)
            ' CodChamado
            If oDR("COD_CHAMADO") Is DBNull.Value Then
                ' Columns are read by name, so their order in SqlSelect does not matter, but each
                ' name read here must appear there or the reader indexer throws. NULL becomes
                ' Nothing in the Nullable fields, and values from the Object indexer are converted
                ' implicitly.
                obj._CodChamado = Nothing
            Else
                obj._CodChamado = oDR("COD_CHAMADO")
            End If

            ' CodSosChamado
            If oDR("COD_SOS_CHAMADO") Is DBNull.Value Then
                obj._CodSosChamado = Nothing
            Else
                obj._CodSosChamado = oDR("COD_SOS_CHAMADO")
            End If

            ' CodSosLigacaoCompletada
            If oDR("COD_SOS_LIGACAO_COMPLETADA") Is DBNull.Value Then
                obj._CodSosLigacaoCompletada = Nothing
            Else
                obj._CodSosLigacaoCompletada = oDR("COD_SOS_LIGACAO_COMPLETADA")
            End If

            ' Identificador
            If oDR("IDENTIFICADOR") Is DBNull.Value Then
                ' A NULL IDENTIFICADOR becomes String.Empty, not Nothing. Salva writes an empty
                ' value back as NULL, so NULL and an empty string both end up stored as NULL.
                obj._Identificador = String.Empty
            Else
                obj._Identificador = oDR("IDENTIFICADOR")
            End If

            ' NotificacaoAbertura
            If oDR("NOTIFICACAO_ABERTURA") Is DBNull.Value Then
                obj._NotificacaoAbertura = Nothing
            Else
                obj._NotificacaoAbertura = oDR("NOTIFICACAO_ABERTURA")
            End If

            ' NotificacaoAvaliacao
            If oDR("NOTIFICACAO_AVALIACAO") Is DBNull.Value Then
                obj._NotificacaoAvaliacao = Nothing
            Else
                obj._NotificacaoAvaliacao = oDR("NOTIFICACAO_AVALIACAO")
            End If

            ' NotificacaoBoletim
            If oDR("NOTIFICACAO_BOLETIM") Is DBNull.Value Then
                obj._NotificacaoBoletim = Nothing
            Else
                obj._NotificacaoBoletim = oDR("NOTIFICACAO_BOLETIM")
            End If
        End Sub
#End Region

#Region " Salva "


        ''' <summary>
        ''' Salva um objeto SOSChamado no banco de dados. Caso seja um novo registro, é feito um insert. Caso contrário é feito um update.
        ''' </summary>
        ''' <param name="obj">Objeto a ser salvo no banco de dados.</param>
        ''' <param name="Trans">Se Transaction for especificado, utilzia uma conexão com o banco externa.</param>
        ''' <remarks>
        ''' A classe BOSOSChamado possui uma ordem de carga de parâmetros. Essa ordem DEVE ser mantida na
        ''' atribuição de parameters do SqlCommand<br/>
        ''' a ordem é a mesma da procedure modelo que é essa:<br/>
        ''' 1 - @Cod_Chamado int <br/>
        ''' 2 - @Cod_Sos_Chamado int <br/>
        ''' 3 - @Cod_Sos_Ligacao_Completada int <br/>
        ''' 4 - @Identificador varchar <br/>
        ''' 5 - @Notificacao_Abertura int <br/>
        ''' 6 - @Notificacao_Avaliacao int <br/>
        ''' 7 - @Notificacao_Boletim int <br/>
        ''' </remarks>
        Public Shared Sub Salva(ByRef obj As BOSOSChamado, Optional ByVal Trans As Object = Nothing)
            Dim cn As SqlConnection = Nothing
            Dim strSQL As StringBuilder
            Dim ex As ApplicationException = Nothing
            ' bTransExterna records whether the caller owns the transaction, which decides who
            ' commits, rolls back and releases the connection.
            Dim bTransExterna As Boolean

            If Trans Is Nothing Then
                bTransExterna = False
                Try
                    ' The target database follows obj.CurrentDB, the same value that decides
                    ' between insert and update below.
                    cn = DBControl.GetDBConnection(obj.CurrentDB)
                Catch expcn As Exception
                    Throw New ApplicationException("SOSChamado: Erro durante a conexão com o banco de dados. ", expcn)
                End Try
            Else
                bTransExterna = True
                cn = Trans.Connection
            End If
            ' bInsere is taken before anything changes obj, so Finally can clear an identity that
            ' a failed insert already assigned.
            Dim bInsere As Boolean = Not obj._CodSosChamado.HasValue
            Try
                ' Cria a transação
                If bTransExterna Then
                Else
                    ' Without an outside transaction, one is started here so the statement and the
                    ' identity read share it. Trans is ByVal, so the caller's argument stays
                    ' Nothing.
                    Trans = cn.BeginTransaction
                End If

                Using cmm As New SqlCommand()
                    ' Liga e associa a transação
                    cmm.Connection = cn
                    cmm.Transaction = Trans

                    ' Decide sobre insert ou update, e valida a PK
                    Dim bInsert As Boolean = (obj.CodSosChamado Is Nothing) Or (obj.CurrentDB = eDatabases.DataWarehouse)
                    If obj.CodSosChamado Is Nothing Then
                        If obj.CurrentDB = eDatabases.DataWarehouse Then
                            ' This is raised inside the Try, so the general Catch wraps it, rolls
                            ' back an own transaction and throws it again.
                            Throw New ApplicationException("Chave primária não especificada")
                        Else
                        End If
                    Else
                    End If

                    strSQL = New StringBuilder
                    If bInsert Then
                        strSQL.Append("INSERT INTO SOS_CHAMADOS( ")
                        strSQL.Append("	COD_CHAMADO ")
                        ' The key column is listed only when a key is supplied; otherwise the
                        ' database generates it and it is read back after the insert.
                        If obj.CodSosChamado Is Nothing Then
                        Else
                            strSQL.Append("	,COD_SOS_CHAMADO ")
                        End If
                        strSQL.Append("	,COD_SOS_LIGACAO_COMPLETADA ")
                        strSQL.Append("	,IDENTIFICADOR ")
                        strSQL.Append("	,NOTIFICACAO_ABERTURA ")
                        strSQL.Append("	,NOTIFICACAO_AVALIACAO ")
                        strSQL.Append("	,NOTIFICACAO_BOLETIM ")
                        strSQL.Append(") VALUES ( ")
                        strSQL.Append("	@COD_CHAMADO ")
                        If obj._CodSosChamado Is Nothing Then
                        Else
                            strSQL.Append("	,@COD_SOS_CHAMADO ")
                            ' @COD_SOS_CHAMADO is added in only one of the two branches, so each
                            ' command gets it at most once.
                            cmm.Parameters.AddWithValue("@COD_SOS_CHAMADO", obj._CodSosChamado.Value)
                        End If
                        strSQL.Append("	,@COD_SOS_LIGACAO_COMPLETADA ")
                        strSQL.Append("	,@IDENTIFICADOR ")
                        strSQL.Append("	,@NOTIFICACAO_ABERTURA ")
                        strSQL.Append("	,@NOTIFICACAO_AVALIACAO ")
                        strSQL.Append("	,@NOTIFICACAO_BOLETIM ")
                        strSQL.Append(") ")
                    Else
                        strSQL.Append("UPDATE SOS_CHAMADOS ")
                        strSQL.Append("	SET COD_CHAMADO = @COD_CHAMADO ")
                        strSQL.Append("	,COD_SOS_LIGACAO_COMPLETADA = @COD_SOS_LIGACAO_COMPLETADA ")
                        strSQL.Append("	,IDENTIFICADOR = @IDENTIFICADOR ")
                        strSQL.Append("	,NOTIFICACAO_ABERTURA = @NOTIFICACAO_ABERTURA ")
                        strSQL.Append("	,NOTIFICACAO_AVALIACAO = @NOTIFICACAO_AVALIACAO ")
                        strSQL.Append("	,NOTIFICACAO_BOLETIM = @NOTIFICACAO_BOLETIM ")
                        strSQL.Append("WHERE COD_SOS_CHAMADO = @COD_SOS_CHAMADO ")
                        ' .Value cannot fail here because the update branch is reached only when
                        ' CodSosChamado is set.
                        cmm.Parameters.AddWithValue("@COD_SOS_CHAMADO", obj._CodSosChamado.Value)
                    End If
                    ' The remaining parameters are added after the text is built, and their names
                    ' must match the placeholders exactly; SqlClient binds text-command parameters
                    ' by name.
                    With cmm
                        ' Carga de Parametros

                        ' CodChamado
                        If obj._CodChamado Is Nothing Then
                            ' Missing values are sent as NULL with an explicit SqlDbType, so the
                            ' parameter type matches the column.
                            .Parameters.Add("@COD_CHAMADO", SqlDbType.Int)
                            .Parameters("@COD_CHAMADO").Value = DBNull.Value
                        Else
                            .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
                        End If

                        ' CodSosLigacaoCompletada
                        If obj._CodSosLigacaoCompletada Is Nothing Then
                            .Parameters.Add("@COD_SOS_LIGACAO_COMPLETADA", SqlDbType.Int)
                            .Parameters("@COD_SOS_LIGACAO_COMPLETADA").Value = DBNull.Value
                        Else
                            .Parameters.AddWithValue("@COD_SOS_LIGACAO_COMPLETADA", obj._CodSosLigacaoCompletada.Value)
                        End If

                        ' Identificador
                        If obj._Identificador = String.Empty Then
                            ' An empty Identificador, or a Nothing one (VB treats it as equal to
                            ' String.Empty), is stored as NULL.
                            .Parameters.Add("@IDENTIFICADOR", SqlDbType.VarChar)
                            .Parameters("@IDENTIFICADOR").Value = DBNull.Value
                        Else
                            .Parameters.AddWithValue("@IDENTIFICADOR", obj._Identificador)
                        End If

                        ' NotificacaoAbertura
                        If obj._NotificacaoAbertura Is Nothing Then
                            .Parameters.Add("@NOTIFICACAO_ABERTURA", SqlDbType.Int)
                            .Parameters("@NOTIFICACAO_ABERTURA").Value = DBNull.Value
                        Else
                            .Parameters.AddWithValue("@NOTIFICACAO_ABERTURA", obj._NotificacaoAbertura.Value)
                        End If

                        ' NotificacaoAvaliacao
                        If obj._NotificacaoAvaliacao Is Nothing Then
                            .Parameters.Add("@NOTIFICACAO_AVALIACAO", SqlDbType.Int)
                            .Parameters("@NOTIFICACAO_AVALIACAO").Value = DBNull.Value
                        Else
                            .Parameters.AddWithValue("@NOTIFICACAO_AVALIACAO", obj._NotificacaoAvaliacao.Value)
                        End If

                        ' NotificacaoBoletim
                        If obj._NotificacaoBoletim Is Nothing Then
                            .Parameters.Add("@NOTIFICACAO_BOLETIM", SqlDbType.Int)
                            .Parameters("@NOTIFICACAO_BOLETIM").Value = DBNull.Value
                        Else
                            .Parameters.AddWithValue("@NOTIFICACAO_BOLETIM", obj._NotificacaoBoletim.Value)
                        End If
                        .CommandText = strSQL.ToString()
                        ' Zero affected rows means an UPDATE found no row with that key, for
                        ' instance one deleted by another session. An own transaction is rolled
                        ' back here, ex is stored, and Exit Try jumps to Finally without
                        ' committing; the error is thrown at the end. With an outside transaction
                        ' nothing is rolled back and the caller handles it.
                        If cmm.ExecuteNonQuery() = 0 Then
                            ex = New ApplicationException("Este SOSChamado foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
                            If bTransExterna Then
                            Else
                                Trans.Rollback()
                                Trans.Dispose()
                                Trans = Nothing
                            End If
                            Exit Try
                        End If
                    End With
                    ' The generated key is read only after an insert without a key. The INSERT
                    ' parameters are cleared first, and the read runs on the same connection and
                    ' transaction. CInt fails if no identity is available, and that failure
                    ' reaches the general Catch.
                    If obj._CodSosChamado Is Nothing Then
                        cmm.Parameters.Clear()
                        cmm.CommandText = "SELECT @@IDENTITY"
                        obj._CodSosChamado = CInt(cmm.ExecuteScalar())
                    Else
                    End If
                End Using

                ' Finaliza a transação
                If bTransExterna Then
                Else
                    ' Only a transaction started here is committed; an outside one is left to the
                    ' caller.
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch expsql As SqlException
                ' The duplicate-key error numbers SQL_CHAVE_DUPLICADA and
                ' SQL_CHAVE_INDICE_DUPLICADA get a specific message, and any other SqlException a
                ' general one; both keep the original as InnerException.
                If expsql.Number = SQL_CHAVE_DUPLICADA Or expsql.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                    ex = New ApplicationException("Este soschamado já está cadastrado no sistema. ", expsql)
                Else
                    ex = New ApplicationException("Erro durante a gravação do soschamado. ", expsql)
                End If
                If bTransExterna Then
                ElseIf Trans IsNot Nothing Then
                    ' A SqlTransaction's Connection becomes Nothing once the server has ended it,
                    ' so Rollback is skipped then instead of throwing again.
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                ' Finally still runs after this throw, clearing the key of a failed insert and
                ' releasing an own connection.
                Throw ex
            Catch exp As Exception
                ' Catches every other failure, including the missing DataWarehouse key, CInt on
                ' the identity, and late-binding errors on Trans.
                ex = New ApplicationException("Erro durante a gravação do soschamado. ", exp)
                If bTransExterna Then
                ElseIf Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                Throw ex
            Finally
                ' Only a failed insert loses its key: an insert that wrote the identity but then
                ' hit a commit error goes back to Nothing, while a failed update keeps its key.
                If bInsere AndAlso ex IsNot Nothing Then obj._CodSosChamado = Nothing
                If Not bTransExterna Then
                    ' In Finally, so an own connection is released on success, after Exit Try, and
                    ' after either rethrow.
                    DBControl.ReleaseDBConnection(cn)
                End If
            End Try

            ' Reached only after success or after Exit Try, when the zero-rows exception is
            ' waiting in ex.
            If ex Is Nothing Then
            Else
                Throw ex
            End If
        End Sub
#End Region

#Region " Remove "
        ''' <summary>
        ''' Remove um objeto do banco de dados.
        ''' </summary>
        ''' <param name="obj">Objeto a ser removido no banco de dados.</param>
        ''' <param name="Trans">Se Transaction for especificado, utilzia uma conexão com o banco externa.</param>
        ''' <remarks>
        ''' A remoção é sempre por PK, que foi informada na geração deste template.<br/>
        ''' PK - Cod_Sos_Chamado
        ''' </remarks>
        Public Shared Sub Remove(ByRef obj As BOSOSChamado, Optional ByVal Trans As Object = Nothing)
            Dim cn As SqlConnection = Nothing
            Dim strSQL As StringBuilder
            Dim ex As ApplicationException = Nothing
            Dim bTransExterna As Boolean

            If Trans Is Nothing Then
                bTransExterna = False
                Try
                    ' Without Trans the Producao database is always used, unlike Salva, which
                    ' follows obj.CurrentDB.
                    cn = DBControl.GetDBConnection(eDatabases.Producao)
                Catch expcn As Exception
                    Throw New ApplicationException("SOSChamado: Erro durante a conexão com o banco de dados. ", expcn)
                End Try
            Else
                bTransExterna = True
                cn = Trans.Connection
            End If

            Try
                ' Cria a transação
                If bTransExterna Then
                Else
                    Trans = cn.BeginTransaction
                End If

                Using cmm As New SqlCommand()
                    ' Liga e associa a transação
                    cmm.Connection = cn
                    cmm.Transaction = Trans

                    With cmm
                        strSQL = New StringBuilder
                        strSQL.Append("DELETE FROM SOS_CHAMADOS ")
                        strSQL.Append("WHERE	COD_SOS_CHAMADO = @COD_SOS_CHAMADO ")
                        ' .Value throws when obj has no key, and the general Catch wraps that. The
                        ' affected row count is not checked, so deleting a key that does not exist
                        ' completes without error.
                        .Parameters.AddWithValue("@COD_SOS_CHAMADO", obj._CodSosChamado.Value)

                        .CommandText = strSQL.ToString
                        .ExecuteNonQuery()
                    End With
                End Using

                ' Finaliza a transação
                If bTransExterna Then
                Else
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch expsql As SqlException
                ' SQL_POSSUI_DEPENDENCIAS marks a deletion blocked by rows that reference this
                ' one, and gets its own message.
                If expsql.Number = SQL_POSSUI_DEPENDENCIAS Then
                    ex = New ApplicationException("Este soschamado não pode ser removido porque outros objetos dependem dele.", expsql)
                Else
                    ex = New ApplicationException("Erro durante a remoção do soschamado. ", expsql)
                End If
                ' Unlike Salva, these Catch blocks do not throw: ex is stored, the connection is
                ' released below, and the error is thrown afterwards.
                If bTransExterna Then
                ElseIf Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch exp As Exception
                ex = New ApplicationException("Erro durante a remoção do soschamado. ", exp)
                If bTransExterna Then
                ElseIf Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            End Try
            ' A connection borrowed from the caller's transaction is left open; only one obtained
            ' here is released.
            If bTransExterna Then
            Else
                DBControl.ReleaseDBConnection(cn)
            End If
            If ex Is Nothing Then
            Else
                Throw ex
            End If
        End Sub
#End Region
    End Class

End Namespace
