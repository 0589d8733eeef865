' Reads, lists and writes rows of the CATEGORIAS_ATENCAO table for BOCategoriaAtencao objects, and
' repeats every insert, update and delete on a same-named table in a history database. The loaders
' build a statement from SqlSelect or their own column list, add a key clause or the clauses from
' MontaFiltros, and copy each row into a BO through CarregaDR. Salva and Remove run their
' statements inside a transaction that the caller either passes in or that these methods open and
' close. When Trans is Nothing, each public method gets a connection from DBControl and releases
' it before raising any error from its statements; otherwise it uses Trans.Connection and leaves
' the connection with the caller. The TSTAMP value that CarregaDR reads and Salva refreshes is
' what the update compares to detect rows changed by another session.
Imports System.Text

Public Class DBCategoriaAtencao

    Friend BOCategoriaAtencao As Object

#Region "Carregamentos"

    ''' <summary>
    ''' Carrega um objeto BOCategoriaAtencao do Banco de Dados
    ''' </summary>
    ''' <param name="obj">A instancia do BO a ser carregado</param>
    ''' <param name="CodCA">Chave de busca: CodCA</param>
    ''' <param name="Trans">Transcação a que a instrução está associada</param>
    ''' <returns>False se não foi possível carregar o objeto.</returns>
    Shared Function Carrega(ByRef obj As BOCategoriaAtencao, _
                                ByVal CodCA As Integer, _
                                Optional ByVal Trans As Object = Nothing) As Boolean

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False

        ' Without a transaction, the connection comes from DBControl for obj.CurrentDB, so obj
        ' must already be an instance before the call.
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                ' A connection failure is thrown at once, because nothing has been acquired yet
                ' that would need releasing.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCATEGORIAS_ATENCAOSSingular")), ex)
            End Try
        Else
            ' Trans is late-bound, so any object with a Connection property is accepted here. The
            ' caller keeps ownership of that connection, and it is not released below.
            oConn = Trans.Connection
        End If

        Try

            sb = New Text.StringBuilder
            ' SqlSelect ends with the alias and a trailing space, so the key clause can be
            ' appended directly.
            sb.Append(SqlSelect())
            sb.Append("WHERE  COD_CA = @COD_CA")

            Using cmd As New SqlClient.SqlCommand(sb.ToString, oConn)

                ' Parameters
                cmd.Parameters.AddWithValue("@COD_CA", CodCA)

                ' In ADO.NET, a command on a connection that has an open local transaction must be
                ' enlisted in that transaction, or execution fails.
                If Not Trans Is Nothing Then
                    cmd.Transaction = Trans
                End If

                oDR = cmd.ExecuteReader

                ' Only the first row is read, since COD_CA identifies a single row. When no row
                ' matches, obj is left untouched and the method returns False.
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()

            End Using

        Catch ex As Exception

            ' The error is stored rather than thrown so that the connection release below still
            ' runs. It is raised afterwards, wrapped with a text from ML.Valor.
            DBControl.FechaDataReader(oDR)

            objException = New ApplicationException( _
                String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCATEGORIAS_ATENCAOSSingular")), ex)

        End Try

        ' The connection is released only when this method acquired it.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not objException Is Nothing Then
            Throw objException
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Carrega um objeto BOCategoriaAtencao do Banco de Dados
    ''' </summary>
    ''' <param name="obj">A instancia do BO a ser carregado</param>
    ''' <param name="Nome">Chave de busca: Nome</param>
    ''' <param name="Trans">Transcação a que a instrução está associada</param>
    ''' <returns>False se não foi possível carregar o objeto.</returns>
    Shared Function CarregaAK1(ByRef obj As BOCategoriaAtencao, _
                                ByVal Nome As String, _
                                Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                ' Without a transaction this reads obj.CurrentDB, as Carrega
                ' does.
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCATEGORIAS_ATENCAOSSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlClient.SqlCommand

                sb = New Text.StringBuilder
                sb.Append(SqlSelect())
                ' This matches NOME by equality, not LIKE. If several rows share the name, only
                ' the first row returned is loaded.
                sb.Append("WHERE  NOME = @NOME ")

                ' Parameters
                oCmd.Parameters.AddWithValue("@NOME", Nome)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader

                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' The reader is cleared after closing, so a later failure does not hand an
                ' already-closed reader to FechaDataReader.
                oDR = Nothing

            End Using

        Catch ex As Exception

            DBControl.FechaDataReader(oDR)

            objException = New ApplicationException( _
                String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCATEGORIAS_ATENCAOSSingular")), ex)

        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not objException Is Nothing Then
            Throw objException
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Fills oList.Items with one entry per matching category, using NOME as the text and COD_CA as
    ''' the value. Filtro narrows the rows, and codes found in oExceptionList.Items are left out.
    ''' Both lists are late-bound.
    ''' </summary>
    Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroCategoriaAtencao, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        If Trans Is Nothing Then
            Try
                ' Without a transaction, this method always reads eDatabases.Producao. It takes no
                ' database argument.
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCATEGORIAS_ATENCAOSSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If
        Try

            Using cmd As New SqlClient.SqlCommand

                sb = New Text.StringBuilder
                ' Uses its own two-column SELECT instead of SqlSelect. The table still gets alias
                ' P so that the P.-prefixed predicates from MontaFiltros resolve. With nMaxReg =
                ' 10, the text starts "SELECT<tab>TOP 10 COD_CA, NOME".
                sb.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sb.Append("COD_CA, NOME ")
                sb.Append("FROM" & vbTab & "CATEGORIAS_ATENCAO AS P ")


                ' bWhere is passed ByRef, so the exclusion clause below knows whether MontaFiltros
                ' already opened the WHERE clause.
                DBCategoriaAtencao.MontaFiltros(Filtro, sb, cmd, bWhere)

                If Not oExceptionList Is Nothing Then

                    ' An empty exception list adds no clause at all, because "NOT IN ( )" would
                    ' not be valid SQL.
                    If oExceptionList.Items.Count > 0 Then

                        If Not bWhere Then
                            sb.Append(" WHERE ")
                            bWhere = True
                        Else
                            sb.Append(" AND ")
                        End If

                        sb.Append(" COD_CA NOT IN ( ")

                        Dim sbIn As New Text.StringBuilder
                        Dim oItem As SyleNia.ListItem
                        Dim nExc As Integer = 0
                        ' Each excluded value gets its own parameter. Three items produce "COD_CA
                        ' NOT IN ( @EXC0,@EXC1,@EXC2 )", and the values are bound from each
                        ' ListItem.Value.
                        For Each oItem In oExceptionList.Items
                            If sbIn.Length > 0 Then sbIn.Append(",")
                            sbIn.Append("@EXC" & nExc.ToString)
                            cmd.Parameters.AddWithValue("@EXC" & nExc.ToString, oItem.Value)
                            nExc += 1
                        Next
                        sb.Append(sbIn.ToString)

                        sb.Append(" ) ")

                    End If

                End If

                ' Sorts by the second selected column, NOME, so the list appears in name order.
                sb.Append("ORDER BY 2 ")

                cmd.CommandText = sb.ToString
                cmd.Connection = oConn

                If Not Trans Is Nothing Then cmd.Transaction = Trans
                oDR = cmd.ExecuteReader

                ' The list is cleared only after the query has opened. A failure before this point
                ' leaves the previous items in place.
                oList.Items.Clear()
                Do While oDR.Read
                    ' Column 1 is NOME and column 0 is COD_CA. A NULL NOME makes CStr throw, and
                    ' the whole load is then reported as a list error.
                    oList.Items.Add(New SyleNia.ListItem(CStr(oDR(1)), CStr(oDR(0))))
                Loop
                oDR.Close()
                oDR = Nothing

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            objException = New ApplicationException( _
                String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCATEGORIAS_ATENCAOSPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not objException Is Nothing Then
            Throw objException
        End If
    End Sub

    ''' <summary>
    ''' Retorna um array de BO a partir do filtro estabelecido
    ''' </summary>
    ''' <param name="Filtro">Filtro para seleção dos BO a carregar</param>
    ''' <param name="nMaxReg">Opcional. Número máximo de registros a retornar.</param>
    ''' <param name="Trans">Opcional. Transação associada.</param>
    ''' <returns>Array de BO</returns>
    ''' <remarks>
    ''' Utilizados cada vez que o usuário solicita uma nova lista de objetos, 
    ''' por exemplo, a partir do botão <em>consulta</em> da tela principal.
    ''' </remarks>
    Shared Function CarregaArray( _
                ByVal Filtro As FiltroCategoriaAtencao, _
                Optional ByVal nMaxReg As Integer = 0, _
                Optional ByVal Trans As Object = Nothing, _
                Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOCategoriaAtencao()

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oList As New ArrayList
        Dim obj As BOCategoriaAtencao

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCATEGORIAS_ATENCAOSSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using cmd As New SqlClient.SqlCommand

                sb = New Text.StringBuilder
                sb.Append(SqlSelect())

                ' StringBuilder.Replace changes every "SELECT" in the builder. It runs before
                ' MontaFiltros appends anything, so only the single SELECT from SqlSelect is
                ' affected. With nMaxReg = 5, that SELECT becomes "SELECT TOP 5".
                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' No ORDER BY is added, so the array order is whatever order the server returns.
                MontaFiltros(Filtro, sb, cmd, bWhere)

                cmd.CommandText = sb.ToString
                cmd.Connection = oConn

                If Not Trans Is Nothing Then
                    cmd.Transaction = Trans
                End If

                oDR = cmd.ExecuteReader
                Do While oDR.Read
                    obj = New BOCategoriaAtencao
                    CarregaDR(oDR, obj)
                    oList.Add(obj)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            objException = New ApplicationException( _
                String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCATEGORIAS_ATENCAOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not objException Is Nothing Then
            Throw objException
        End If

        ' ToArray with the element type produces a typed BOCategoriaAtencao array. When no row
        ' matches, the result is a zero-length array, not Nothing.
        Return oList.ToArray(GetType(BOCategoriaAtencao))
    End Function

    Protected Shared Sub MontaFiltros( _
                        ByVal Filtro As FiltroCategoriaAtencao, _
                        ByRef sb As Text.StringBuilder, _
                        ByRef oCmd As SqlClient.SqlCommand, _
                        ByRef bWhere As Boolean)

        If Not Filtro Is Nothing Then

            If Filtro.Ativo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.ATIVO = @Ativo ")
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If

            If Filtro.CodCA.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_CA = @CodCA ")
                oCmd.Parameters.AddWithValue("@CodCA", Filtro.CodCA.Value)
            End If

            If Filtro.CodCAI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' CodCAI and CodCAF are inclusive bounds, and either one can be used alone.
                sb.Append("	P.COD_CA >= @CodCAI ")
                oCmd.Parameters.AddWithValue("@CodCAI", Filtro.CodCAI.Value)
            End If

            If Filtro.CodCAF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_CA <= @CodCAF ")
                oCmd.Parameters.AddWithValue("@CodCAF", Filtro.CodCAF.Value)
            End If

            ' In VB string comparison, Nothing equals String.Empty, so both leave the name filter
            ' out.
            If Filtro.Nome <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' The value goes to LIKE unchanged, so any wildcards must come with the caller's
                ' text. For example, "Ur%" matches names that start with "Ur", and text without a
                ' wildcard matches only that exact name.
                sb.Append("	P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If

            If Filtro.Ordem.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.ORDEM = @Ordem ")
                oCmd.Parameters.AddWithValue("@Ordem", Filtro.Ordem.Value)
            End If

            If Filtro.OrdemI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.ORDEM >= @OrdemI ")
                oCmd.Parameters.AddWithValue("@OrdemI", Filtro.OrdemI.Value)
            End If

            If Filtro.OrdemF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.ORDEM <= @OrdemF ")
                oCmd.Parameters.AddWithValue("@OrdemF", Filtro.OrdemF.Value)
            End If

            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' This value is written into the SQL text instead of being bound as a parameter.
                ' It selects rows whose stamp, read as INT, is strictly greater than the given
                ' value.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

        End If
    End Sub

#End Region

    ''' <summary>
    ''' Returns the shared column list ending in "FROM CATEGORIAS_ATENCAO P " with a trailing space.
    ''' Callers append WHERE clauses directly after it. CarregaArray relies on the text starting
    ''' with SELECT, and MontaFiltros relies on the alias P.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sb As New Text.StringBuilder

        sb.Append("SELECT" & vbTab & "ATIVO ")
        sb.Append("	,COD_CA ")
        sb.Append("	,NOME ")
        sb.Append("	,ORDEM ")
        ' TSTAMP is returned as INT so CarregaDR can store it in an Integer?. Salva compares it
        ' as INT for the concurrency check.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	CATEGORIAS_ATENCAO P ")

        Return sb.ToString
    End Function


    ''' <summary>
    ''' Copies one reader row into the BO's underscore fields by column name, so column order does
    ''' not matter. A NULL becomes Nothing, except NOME, which becomes String.Empty. DirectCast to
    ''' the nullable types works because the boxed values unbox to their underlying types.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOCategoriaAtencao)

        If Not oDR.Item("ATIVO") Is System.DBNull.Value Then obj._Ativo = DirectCast(oDR.Item("ATIVO"), Boolean?) Else obj._Ativo = Nothing
        If Not oDR.Item("COD_CA") Is System.DBNull.Value Then obj._CodCA = DirectCast(oDR.Item("COD_CA"), Integer?) Else obj._CodCA = Nothing
        If Not oDR.Item("NOME") Is System.DBNull.Value Then obj._Nome = CStr(oDR.Item("NOME")) Else obj._Nome = String.Empty
        If Not oDR.Item("ORDEM") Is System.DBNull.Value Then obj._Ordem = DirectCast(oDR.Item("ORDEM"), Integer?) Else obj._Ordem = Nothing
        If Not oDR.Item("TSTAMP") Is System.DBNull.Value Then obj._Tstamp = DirectCast(oDR.Item("TSTAMP"), Integer?) Else obj._Tstamp = Nothing
    End Sub

#Region "Manutenções"

    ''' <summary>
    ''' Persiste o objeto no Banco de Dados
    ''' </summary>
    ''' <param name="obj">A instância do BO a ser gravado.</param>
    ''' <param name="Trans">Transação de Banco de Dados associada.</param>
    ''' <remarks>
    ''' Caso a chave primária já exista cadastrada, a linha correspondente será atualizada.
    ''' Caso a chave primária não exista, a mesma será criada.
    ''' Caso ocorra algum erro na leitura ou gravação dos dados, o sistema irá gerar a exceção <strong>ApplicationException</strong>.
    ''' </remarks>
    Shared Sub Salva(ByRef obj As BOCategoriaAtencao, _
                            ByVal Optional Trans As Object = Nothing)

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim objException As ApplicationException = Nothing
        ' bTransExterna is True when the caller passed Trans. In that case this method never
        ' begins, commits, rolls back or disposes the transaction, and never releases the
        ' connection. On failure the caller must roll back, because statements already run
        ' here stay in its transaction.
        Dim bTransExterna As Boolean
        Dim bInsert As Boolean

        ' Checando Transação
        If Trans Is Nothing Then
            bTransExterna = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCATEGORIAS_ATENCAOSSingular")), ex)
            End Try
        Else
            bTransExterna = True
            oConn = Trans.Connection
        End If

        Try
            If Not bTransExterna Then
                ' Only a transaction begun here is committed or rolled back by this method.
                Trans = oConn.BeginTransaction
            End If

            Using cmd As New SqlClient.SqlCommand

                cmd.Connection = oConn
                cmd.Transaction = Trans

                ' Setando compatibilidade com Link Server
                If DBControl.UtilizarLinkServer Then
                    ' With SET XACT_ABORT ON, SQL Server rolls back the whole transaction on a
                    ' runtime error. SQL Server needs this option for data changes in a
                    ' transaction that reach a linked server.
                    cmd.CommandText = "SET XACT_ABORT ON"
                    cmd.ExecuteNonQuery()
                End If

                ' Preparando a instrução SQL
                sb = New Text.StringBuilder

                ' COD_CA and TSTAMP are left out of the INSERT because the server generates both.
                ' COD_CA is then read back with @@IDENTITY and TSTAMP with a SELECT further down.
                If Not obj._CodCA.HasValue Then
                    bInsert = True
                    sb.Append("INSERT INTO CATEGORIAS_ATENCAO( ")
                    sb.Append("	ATIVO ")
                    sb.Append("	,NOME ")
                    sb.Append("	,ORDEM ")
                    sb.Append(") VALUES ( ")
                    sb.Append("	@ATIVO ")
                    sb.Append("	,@NOME ")
                    sb.Append("	,@ORDEM ")
                    sb.Append(") ")

                Else
                    sb.Append("UPDATE CATEGORIAS_ATENCAO SET ")
                    sb.Append("	ATIVO = @ATIVO ")
                    sb.Append("	,NOME = @NOME ")
                    sb.Append("	,ORDEM = @ORDEM ")
                    sb.Append("WHERE	COD_CA = @COD_CA ")
                    ' Optimistic concurrency check. The row is updated only if its rowversion
                    ' still equals the value CarregaDR read, which SqlSelect cast to INT, as it
                    ' is cast here. If another session changed the row since it was
                    ' loaded, no row matches, and the zero count below raises WDadoAlteradoM.
                    sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                    cmd.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)

                End If

                ' Adds @ATIVO, @NOME and @ORDEM. It adds @COD_CA only when _CodCA has a value,
                ' which matches the UPDATE's WHERE clause and is absent for the INSERT.
                DBCategoriaAtencao.ParametrosSqlCommand(cmd, obj)

                cmd.CommandText = sb.ToString
                ' For an UPDATE, zero rows means the row is gone or its stamp no longer matches.
                ' Either case is reported with WDadoAlteradoM.
                If cmd.ExecuteNonQuery = 0 Then
                    ' Nenhum registro foi alterado: dispara exceção
                    objException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCATEGORIAS_ATENCAOSSingular")))
                    ' Rollback da transação local
                    If Not bTransExterna Then
                        ' After rolling back, Exit Try goes to the Finally block, which releases
                        ' the connection and clears the key of a failed insert. The stored
                        ' exception is then raised at the end of the method.
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If

                ' Grava tabela correspondente no DW
                Dim sTableHist As String
                ' In linked-server mode the history table gets a four-part name through
                ' SAPH_Historico. Otherwise it gets a three-part name. DBControl.UserDW supplies
                ' the database part in both cases.
                If DBControl.UtilizarLinkServer Then
                    sTableHist = String.Format("SAPH_Historico.{0}.dbo.CATEGORIAS_ATENCAO", DBControl.UserDW)
                Else
                    sTableHist = String.Format("{0}.dbo.CATEGORIAS_ATENCAO", DBControl.UserDW)
                End If

                sb = New Text.StringBuilder

                If bInsert Then

                    ' Obtém o Id gerado
                    cmd.Parameters.Clear()
                    ' @@IDENTITY is read on the same connection and transaction, right after the
                    ' INSERT. The parameters are cleared first so this SELECT carries none.
                    cmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodCA = CInt(cmd.ExecuteScalar)

                    ' The history insert includes COD_CA explicitly, so the history row has the
                    ' same key as the main row.
                    sb.Append(String.Format("INSERT INTO {0}(ATIVO, COD_CA, NOME, ORDEM ", sTableHist))
                    sb.Append(") VALUES ( ")
                    sb.Append("	@ATIVO ")
                    sb.Append("	,@COD_CA ")
                    sb.Append("	,@NOME ")
                    sb.Append("	,@ORDEM ")
                    sb.Append(") ")

                Else
                    ' The parameters are cleared before ParametrosSqlCommand runs again, so no
                    ' name such as @ATIVO is added twice. @TSTAMP is not needed by the history
                    ' statement.
                    cmd.Parameters.Clear()
                    sb.Append(String.Format("UPDATE {0} SET ", sTableHist))
                    sb.Append("	ATIVO = @ATIVO ")
                    sb.Append("	,NOME = @NOME ")
                    sb.Append("	,ORDEM = @ORDEM ")
                    sb.Append("WHERE	COD_CA = @COD_CA ")
                End If

                ' At this point _CodCA always has a value, so @COD_CA is added for both the
                ' history INSERT and the history UPDATE.
                DBCategoriaAtencao.ParametrosSqlCommand(cmd, obj)

                cmd.CommandText = sb.ToString
                ' If the history UPDATE finds no row with this COD_CA, it is treated like a
                ' concurrency conflict. With a local transaction, the change to the main table is
                ' undone as well.
                If cmd.ExecuteNonQuery = 0 Then
                    ' Nenhum registro foi alterado: dispara exceção
                    objException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCATEGORIAS_ATENCAOSSingular")))
                    ' Rollback da transação local
                    If Not bTransExterna Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If
                ' The stored TSTAMP is read back in its INT form, so the next update of this
                ' object compares against the current value.
                cmd.Parameters.Clear()
                cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CATEGORIAS_ATENCAO WHERE COD_CA = @COD_CA"
                cmd.Parameters.AddWithValue("@COD_CA", obj._CodCA.Value)
                obj._Tstamp = CInt(cmd.ExecuteScalar())

            End Using

            If Not bTransExterna Then
                ' The commit happens only after the main write, the history write and the stamp
                ' read have all succeeded.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch err As SqlClient.SqlException

            ' Duplicate-key errors get a message about a repeated name, built from ML.Valor texts.
            ' Every other SQL error gets the generic save message.
            If err.Number = SQL_CHAVE_DUPLICADA Or err.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                objException = New Global.System.ApplicationException( _
                    String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCATEGORIAS_ATENCAOSSingular"), _
                    String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmEspecialidadesColNOME"))), err)
            Else
                objException = New Global.System.ApplicationException( _
                    String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCATEGORIAS_ATENCAOSSingular")), err)
            End If

            ' A SqlTransaction whose Connection is Nothing has already completed, for example when
            ' the server rolled it back under XACT_ABORT. Calling Rollback on it would throw, so
            ' the call is skipped.
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            ' The Finally block still runs before this exception leaves the method, so the
            ' connection is released and a failed insert loses its code and stamp.
            Throw objException

        Catch ex As Exception

            objException = New Global.System.ApplicationException( _
                String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCATEGORIAS_ATENCAOSSingular")), ex)

            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw objException

        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If bInsert AndAlso objException IsNot Nothing Then obj._CodCA = Nothing : obj._Tstamp = Nothing
            If Not bTransExterna Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try

        ' This is reached only when Exit Try ran after a zero row count. In that case the conflict
        ' exception is raised after the Finally block has run.
        If Not objException Is Nothing Then
            Throw objException
        End If

    End Sub

    ''' <summary>
    ''' Remove um objeto BOCategoriaAtencao do Banco de Dados
    ''' </summary>
    ''' <param name="obj">A instancia do BO a ser removido</param>
    ''' <param name="Trans">Transação de Banco de Dados associada</param>
    Shared Sub Remove(ByRef obj As BOCategoriaAtencao, _
                            ByVal Optional Trans As Object = Nothing)

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim bTransExterna As Boolean

        ' Checando Transação
        If Trans Is Nothing Then
            bTransExterna = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCATEGORIAS_ATENCAOSSingular")), ex)
            End Try
        Else
            bTransExterna = True
            oConn = Trans.Connection
        End If

        Try
            If Not bTransExterna Then
                Trans = oConn.BeginTransaction
            End If

            Using cmd As New SqlClient.SqlCommand

                cmd.Connection = oConn
                cmd.Transaction = Trans

                With cmd

                    ' Setando compatibilidade com Link Server
                    If DBControl.UtilizarLinkServer Then
                        .CommandText = "SET XACT_ABORT ON"
                        .ExecuteNonQuery()
                    End If

                    ' Preparando a instrução SQL
                    sb = New Text.StringBuilder

                    sb.Append("DELETE FROM CATEGORIAS_ATENCAO ")
                    sb.Append("WHERE	COD_CA = @COD_CA ")
                    .Parameters.AddWithValue("@COD_CA", obj._CodCA.Value)

                    .CommandText = sb.ToString
                    ' The affected row count is not checked, so removing a COD_CA that no longer
                    ' exists completes without an error.
                    .ExecuteNonQuery()

                    ' Grava a tabela do Banco de Dados Historico
                    sb = New Text.StringBuilder
                    If DBControl.UtilizarLinkServer Then
                        ' The key is written into the text here and not bound as a parameter. It
                        ' comes from the Integer in obj._CodCA.
                        sb.Append(String.Format("DELETE FROM {1} WHERE COD_CA = {0} ", obj._CodCA.Value, _
                                                                                  String.Format("SAPH_Historico.{0}.dbo.CATEGORIAS_ATENCAO", _
                                                                                  DBControl.UserDW)))
                    Else
                        sb.Append(String.Format("DELETE FROM {1} WHERE COD_CA = {0} ", obj._CodCA.Value, _
                                                                                  String.Format("{0}.dbo.CATEGORIAS_ATENCAO", _
                                                                                  DBControl.UserDW)))
                    End If

                    .CommandText = sb.ToString
                    .ExecuteNonQuery()

                End With

            End Using

            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch err As SqlClient.SqlException

            ' A dependency error number gets its own message. Unlike Salva, this method raises its
            ' error only after the connection release below.
            If err.Number = SQL_POSSUI_DEPENDENCIAS Then
                objException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCATEGORIAS_ATENCAOSSingular")), err)
            Else
                objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCATEGORIAS_ATENCAOSSingular")), err)
            End If
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As Exception

            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCATEGORIAS_ATENCAOSSingular")), ex)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        End Try

        ' The connection is released only when it was obtained here. An external connection and
        ' its transaction stay with the caller.
        If Not bTransExterna Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not objException Is Nothing Then
            Throw objException
        End If

    End Sub

    ''' <summary>
    ''' Binds the BO's values for Salva's statements. A missing value is bound as a typed parameter
    ''' holding DBNull, so the column is written as NULL. An empty _Nome is also stored as NULL, so
    ''' "" and Nothing end up the same.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOCategoriaAtencao)

        With oCmd

            If obj._Ativo.HasValue Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If

            ' @COD_CA is added only when the key exists. Callers must not add it themselves before
            ' calling, or the name would appear twice; Salva adds only @TSTAMP beforehand.
            If obj._CodCA.HasValue Then
                .Parameters.AddWithValue("@COD_CA", obj._CodCA.Value)
            End If

            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If

            If obj._Ordem.HasValue Then
                .Parameters.AddWithValue("@ORDEM", obj._Ordem.Value)
            Else
                .Parameters.Add("@ORDEM", SqlDbType.Int)
                .Parameters("@ORDEM").Value = DBNull.Value
            End If

        End With

    End Sub

#End Region

End Class
