Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex
Imports SyleNia

''' <summary>
''' The data-access methods are all Shared, so callers use them without creating an instance.
''' </summary>
Public Class DBLocalEquipe

    Friend BOLocalEquipe As Object

#Region "CARREGAMENTO"

    ''' <summary>
    '''  Carrega do banco de dados o objeto Local Equipe
    '''  filtrando pela chave primaria
    ''' </summary>
    ''' <param name="obj">Referencia do objeto a ser carregado</param>
    ''' <param name="CodLocalEquipe">Chave Primaria do tipo Integer</param>
    ''' <param name="Trans">Conexao com o banco de dados (opcional)</param>
    ''' <returns>Boolean</returns>
    Public Shared Function Carrega(ByRef obj As EVTADOR.BOLocalEquipe, _
                    ByVal CodLocalEquipe As Integer, _
                    Optional ByVal Trans As Object = Nothing) As Boolean

        ' Loads one row by primary key into obj and returns True. When no row matches, it returns
        ' False and leaves obj untouched. obj must not be Nothing, because its CurrentDB picks the
        ' database when no transaction is given.
        Dim cn As SqlConnection = Nothing
        Dim sb As StringBuilder
        ' Errors raised after the connection is obtained are held here instead of being thrown at
        ' once. This lets the connection be released first and the exception be rethrown
        ' afterwards.
        Dim appException As ApplicationException = Nothing
        Dim rd As SqlDataReader = Nothing
        Dim ret As Boolean = False

        ' Without a transaction, a fresh connection is requested from DBControl. With one, the
        ' transaction's connection is reused and must not be released here, because the caller
        ' owns it.
        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                ' A failure to connect is thrown immediately, since there is no connection to
                ' release yet.
                Throw New ApplicationException( _
                    String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOCAIS_EQUIPESSingular")), ex)
            End Try
        Else
            ' Trans is typed Object and read late-bound. It must be a SqlTransaction whose
            ' Connection is still set, because the same object is cast for cm.Transaction below.
            cn = CType(Trans.Connection, SqlConnection)
        End If
        Try
            sb = New StringBuilder
            ' SqlSelect already ends with the FROM clause and alias P, so the WHERE clause can be
            ' appended directly.
            sb.Append(SqlSelect())
            sb.Append("WHERE  COD_LOCAL_EQUIPE = @COD_LOCAL_EQUIPE ")

            Using cm As New SqlCommand(sb.ToString(), cn)
                cm.Parameters.AddWithValue("@COD_LOCAL_EQUIPE", CodLocalEquipe)

                ' A command on a connection with a pending local transaction must be enlisted in
                ' that transaction, or SqlClient refuses to execute it.
                If Not Trans Is Nothing Then
                    cm.Transaction = CType(Trans, SqlTransaction)
                End If
                rd = cm.ExecuteReader()
                ' Only the first row is read; with a primary-key filter there is at most one.
                If rd.Read Then
                    ret = True
                    CarregaDR(rd, obj)
                End If
                rd.Close()
            End Using
        Catch ex As Exception
            ' rd is Nothing if ExecuteReader never returned, so DBControl.FechaDataReader gets
            ' either that or the reader that was open when the failure happened.
            DBControl.FechaDataReader(rd)
            appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLOCAIS_EQUIPESSingular")), ex)
        End Try

        ' Only a connection this method acquired itself is released; one that came from Trans
        ' stays open for the caller.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If
        If Not appException Is Nothing Then
            Throw appException
        End If

        Return ret
    End Function

    ''' <summary>
    '''  Carrega do banco de dados o objeto Local Equipe
    '''  filtrando pela chave ALTERNATIVA
    ''' </summary>
    ''' <param name="obj">Referencia do objeto a ser carregado</param>
    ''' <param name="CodEquipe">CodEquipe do tipo Integer?</param>
    ''' <param name="CodLocal">CodLocal do tipo Integer?</param>
    ''' <param name="Trans">Conexao com o banco de dados (opcional)</param>
    ''' <returns>Boolean</returns>
    Public Shared Function CarregaAK1(ByRef obj As EVTADOR.BOLocalEquipe, _
                    ByVal CodEquipe As Integer?, _
                    ByVal CodLocal As Integer?, _
                    Optional ByVal Trans As Object = Nothing)

        ' Loads a row by the alternate key, team code plus location code, with the same
        ' connection, error and return handling as Carrega. Both arguments must have values.
        ' Reading .Value of an empty Integer? throws inside the Try, and that surfaces as the
        ' wrapped load error. The function declares no return type, so the Boolean result comes
        ' back as Object.
        Dim cn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing
        Dim rd As SqlDataReader = Nothing
        Dim ret As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException( _
                   String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOCAIS_EQUIPESSingular")), ex)
            End Try
        Else
            cn = CType(Trans.Connection, SqlConnection)
        End If
        Try
            ' Unlike Carrega, the command is created empty. It gets its text and connection only
            ' after the SQL and parameters are built.
            Using cm As New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect())
                sb.Append("WHERE  COD_EQUIPE = @COD_EQUIPE ")
                ' Each clause is appended together with its parameter, so the parameter names in
                ' the text and in the collection stay in step.
                cm.Parameters.AddWithValue("@COD_EQUIPE", CodEquipe.Value)
                sb.Append("AND  COD_LOCAL = @COD_LOCAL ")
                cm.Parameters.AddWithValue("@COD_LOCAL", CodLocal.Value)

                cm.CommandText = sb.ToString()
                cm.Connection = cn

                If Not Trans Is Nothing Then
                    cm.Transaction = CType(Trans, SqlTransaction)
                End If
                rd = cm.ExecuteReader()
                If rd.Read Then
                    ret = True
                    CarregaDR(rd, obj)
                End If
                rd.Close()
                ' rd is cleared once it is closed, so a failure from here on does not hand a
                ' closed reader to FechaDataReader in the Catch.
                rd = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(rd)
            appException = New ApplicationException( _
                    String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLOCAIS_EQUIPESSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If
        If Not appException Is Nothing Then
            Throw appException
        End If
        Return ret
    End Function

    ''' <summary>
    '''  Carrega o List Control passado com itens do tipo SyleNia.ListItem
    '''  do banco de dados cujo índice pode ser conferido neste método
    ''' </summary>
    ''' <param name="oList">Control do tipo List a ser carregado</param>
    ''' <param name="Filtro">Objeto do tipo Filtro</param>
    ''' <param name="oExceptionList">List Control para conferência de intens já inseridos na Lista</param>
    ''' <param name="nMaxReg">Número máximo de registros para carga (Opcional)</param>
    ''' <param name="Trans">Conexao com o banco de dados (opcional)</param>
    ''' <remarks>
    ''' Chave [2]:
    '''   CodLocalEquipe
    '''   
    ''' Display Members [2]:
    '''   CodEquipe + CodLocal
    ''' </remarks>

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                              ByVal Filtro As FiltroLocalEquipe, _
                              ByVal oExceptionList As Object, _
                              Optional ByVal nMaxReg As Integer = 0, _
                              Optional ByVal Trans As Object = Nothing)

        ' Fills oList with one item per matching row and leaves out keys that oExceptionList
        ' already holds as item values. The text of each item is "COD_EQUIPE - COD_LOCAL" and its
        ' value is COD_LOCAL_EQUIPE. oList and oExceptionList are late-bound, so each must expose
        ' an Items collection, and the exception items are read as SyleNia.ListItem. Without a
        ' transaction, reads go to eDatabases.Producao.
        Dim cn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing
        Dim rd As SqlDataReader = Nothing
        ' bWhere records whether a WHERE has been written, so each later condition knows whether
        ' to start with WHERE or with AND. MontaFiltros updates it by reference.
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException( _
                    String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOCAIS_EQUIPESSingular")), ex)
            End Try
        Else
            cn = CType(Trans.Connection, SqlConnection)
        End If
        Try
            Using cm As New SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT	")
                ' An nMaxReg of zero or below adds no limit. For example, 50 gives "SELECT TOP 50
                ' COD_LOCAL_EQUIPE, ...".
                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString())
                End If
                ' VARCHAR(11) holds any INT, including the sign of -2147483648. For example, team
                ' 12 and location 7 give "12 - 7". Under the default NULL concatenation rule, a
                ' NULL code makes the whole text NULL.
                sb.Append("COD_LOCAL_EQUIPE, CAST(COD_EQUIPE AS VARCHAR(11)) + ' - ' + CAST(COD_LOCAL AS VARCHAR(11)) ")
                sb.Append("FROM	LOCAIS_EQUIPES AS P ")

                ' Filters are written first so that MontaFiltros can open the WHERE clause; the
                ' exclusion below then joins with AND.
                MontaFiltros(Filtro, sb, cm, bWhere)

                ' A missing or empty exception list adds no clause at all, which avoids writing an
                ' empty NOT IN ( ) that SQL Server would reject.
                If (Not oExceptionList Is Nothing) AndAlso (oExceptionList.Items.Count > 0) Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(" COD_LOCAL_EQUIPE NOT IN ( ")
                    Dim oStr As New StringBuilder
                    Dim nExc As Integer = 0
                    ' Each excluded key is bound as its own numbered parameter, and the separator
                    ' is added only once oStr is non-empty. For example, three items yield "NOT IN
                    ' ( @ExcCodLocalEquipe0,@ExcCodLocalEquipe1,@ExcCodLocalEquipe2 )".
                    For Each oItem As SyleNia.ListItem In oExceptionList.Items
                        If oStr.Length > 0 Then
                            oStr.Append(",")
                        End If
                        oStr.Append("@ExcCodLocalEquipe" & nExc.ToString())
                        cm.Parameters.AddWithValue("@ExcCodLocalEquipe" & nExc.ToString(), oItem.Value)
                        nExc += 1
                    Next
                    sb.Append(oStr.ToString())
                    sb.Append(" ) ")
                End If

                ' Sorts by the team and then the location shown in the display text.
                sb.Append("ORDER BY COD_EQUIPE, COD_LOCAL ")
                cm.CommandText = sb.ToString()
                cm.Connection = cn
                If Not Trans Is Nothing Then
                    cm.Transaction = CType(Trans, SqlTransaction)
                End If
                rd = cm.ExecuteReader()
                ' The list is cleared only after the query has run, so a failed query leaves the
                ' previous items in place.
                oList.Items.Clear()
                Do While rd.Read
                    ' The display text (column 1) is passed first and the key (column 0) second. A
                    ' NULL display column becomes an empty string through DBNull.ToString.
                    oList.Items.Add(New SyleNia.ListItem(rd.Item(1).ToString(), CStr(rd.Item(0))))
                Loop
                rd.Close()
                rd = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(rd)
            appException = New ApplicationException( _
                    String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabLOCAIS_EQUIPESPlural")), ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If
        If Not appException Is Nothing Then
            Throw appException
        End If
    End Sub
    ''' <summary>
    '''  Carrega e retorna um DataTable do Local Equipe
    '''  filtrando por atributos não chave
    ''' </summary>
    ''' <param name="Filtro">Objeto do tipo Filtro</param>
    ''' <param name="nMaxReg">Número máximo de registros para carga (Opcional)</param>
    ''' <param name="Trans">Conexao com o banco de dados (opcional)</param>
    ''' <returns>DataTable</returns>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroLocalEquipe, _
                Optional ByVal nMaxReg As Integer = 0, _
                Optional ByVal Trans As Object = Nothing) As DataTable

        ' Returns the matching rows as a DataTable with the columns COD_EQUIPE, COD_LOCAL,
        ' COD_LOCAL_EQUIPE and EQUIPE_RESTRITA, without the stamp. The table is empty when nothing
        ' matches. Without a transaction, it reads from eDatabases.Producao.
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim dt As New DataTable
        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException( _
                    String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOCAIS_EQUIPESSingular")), ex)
            End Try
        Else
            cn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If
        Try
            Using cm As New SqlClient.SqlCommand

                sb = New StringBuilder
                sb.Append("SELECT	")
                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString())
                End If
                sb.Append("  COD_EQUIPE ")
                sb.Append("	,COD_LOCAL ")
                sb.Append("	,COD_LOCAL_EQUIPE ")
                sb.Append("	,EQUIPE_RESTRITA ")
                sb.Append("FROM	LOCAIS_EQUIPES P ")

                MontaFiltros(Filtro, sb, cm, bWhere)

                ' The ORDER BY ordinals refer to positions in the select list: 3 is
                ' COD_LOCAL_EQUIPE and 2 is COD_LOCAL. Reordering the columns above changes the
                ' sort.
                sb.Append(" ORDER BY 3,2 ")
                cm.CommandText = sb.ToString()
                cm.Connection = cn
                If Not Trans Is Nothing Then
                    cm.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                dt = New DataTable
                ' The adapter executes cm's SELECT and fills dt itself, so no reader variable
                ' exists for the Catch to close.
                Dim da As New SqlClient.SqlDataAdapter(cm)
                da.Fill(dt)
                da.Dispose()
            End Using
        Catch ex As Exception
            appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLOCAIS_EQUIPESSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If
        If Not appException Is Nothing Then
            Throw appException
        End If

        Return dt
    End Function

    ''' <summary>
    '''  Carrega e retorna um Array do objeto Local Equipe de acordo com os filtros
    ''' </summary>
    ''' <param name="Filtro">Objeto do tipo Filtro</param>
    ''' <param name="nMaxReg">Número máximo de registros para carga (Opcional)</param>
    ''' <param name="Trans">Conexao com o banco de dados (opcional)</param>
    ''' <returns>Array de Local Equipe</returns>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroLocalEquipe, _
                Optional ByVal nMaxReg As Integer = 0, _
                Optional ByVal Trans As Object = Nothing) As EVTADOR.BOLocalEquipe()

        ' Creates one BOLocalEquipe per row through CarregaDR, collects them in an ArrayList and
        ' returns them as a typed array, which is empty when nothing matches. No ORDER BY is
        ' added, so the order of the rows is left to the server. With TOP, the choice of which
        ' rows are kept is also left to the server.
        Dim cn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing
        Dim rd As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim alParams As New ArrayList
        Dim obj As EVTADOR.BOLocalEquipe

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Locais Equipes: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            cn = CType(Trans.Connection, SqlConnection)
        End If
        Try
            Using cm As New SqlCommand
                sb = New StringBuilder
                sb.Append(DBLocalEquipe.SqlSelect())
                If nMaxReg > 0 Then
                    ' The replacement works because the text from SqlSelect contains "SELECT"
                    ' once. For example, 20 turns "SELECT\tCOD_EQUIPE" into "SELECT TOP
                    ' 20\tCOD_EQUIPE".
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                MontaFiltros(Filtro, sb, cm, bWhere)

                cm.CommandText = sb.ToString()
                cm.Connection = cn
                If Not Trans Is Nothing Then
                    cm.Transaction = CType(Trans, SqlTransaction)
                End If
                rd = cm.ExecuteReader()
                Do While rd.Read()
                    ' A new object is created for each row, so the array elements never share
                    ' state.
                    obj = New EVTADOR.BOLocalEquipe
                    CarregaDR(rd, obj)
                    alParams.Add(obj)
                Loop
                rd.Close()
                rd = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(rd)
            appException = New ApplicationException("Erro durante a carga do array de locais equipes. ", ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If
        If Not appException Is Nothing Then
            Throw appException
        End If
        ' ToArray with the element type produces a BOLocalEquipe() rather than Object(), which
        ' makes the CType succeed.
        Return CType(alParams.ToArray(GetType(EVTADOR.BOLocalEquipe)), EVTADOR.BOLocalEquipe())
    End Function

    ''' <summary>
    '''  Retorna a quantidade de equipes restritas disponiveis em LOCAIS_EQUIPES
    ''' </summary>
    ''' <param name="Filtro">Objeto do tipo Filtro</param>
    ''' <param name="Trans">Conexao com o banco de dados (opcional)</param>
    ''' <returns>Integer</returns>
    Public Shared Function RestritasSemUso(ByVal Filtro As FiltroLocalEquipe, _
                    Optional ByVal Trans As Object = Nothing) As Integer
        ' Counts the restricted links matching the filter that have no event yet. It runs two
        ' COUNT queries on one command and subtracts the second result from the first. Both
        ' queries pass the same filter through MontaFiltros, which writes alias P, and both
        ' queries define P on LOCAIS_EQUIPES.
        Dim nRet As Integer
        Dim cn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException( _
                                String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOCAIS_EQUIPESSingular")), ex)
            End Try
        Else
            cn = CType(Trans.Connection, SqlConnection)
        End If
        Try
            Using cm As New SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT COUNT(*) ")
                sb.Append("  FROM LOCAIS_EQUIPES AS P ")
                sb.Append(" WHERE EQUIPE_RESTRITA = 1 ")
                ' bWhere is set because a WHERE has already been written, so MontaFiltros
                ' continues with AND.
                bWhere = True

                MontaFiltros(Filtro, sb, cm, bWhere)

                cm.CommandText = sb.ToString()
                cm.Connection = cn
                If Not Trans Is Nothing Then
                    cm.Transaction = CType(Trans, SqlTransaction)
                End If
                ' ExecuteScalar returns Object, and the value is converted implicitly to Integer.
                Dim nTotal As Integer = cm.ExecuteScalar()

                sb = New StringBuilder
                ' The parameters are cleared because MontaFiltros adds the same names again for
                ' the second query; otherwise each name would be declared twice.
                cm.Parameters.Clear()

                sb = New StringBuilder
                sb.Append("SELECT COUNT(DISTINCT P.COD_LOCAL_EQUIPE) ")
                ' This query joins each link to its location, the decisions at that location and
                ' the events of those decisions that carry the link's team. COUNT(DISTINCT) makes
                ' a link with several events count once.
                sb.Append("  FROM LOCAIS_EQUIPES P INNER JOIN LOCAIS L ON P.COD_LOCAL=L.COD_LOCAL INNER JOIN ")
                sb.Append("       DECISOES D ON D.COD_LOCAL=L.COD_LOCAL INNER JOIN ")
                sb.Append("       EVENTOS E ON D.COD_DECISAO=E.COD_DECISAO AND P.COD_EQUIPE = E.COD_EQUIPE AND P.EQUIPE_RESTRITA = 1 ")
                ' No WHERE precedes this point, yet bWhere is True, so the filter conditions begin
                ' with AND and extend the ON clause of the last inner join. For inner joins, that
                ' restricts the rows in the same way a WHERE clause would.
                bWhere = True
                MontaFiltros(Filtro, sb, cm, bWhere)
                cm.CommandText = sb.ToString()
                Dim nUtilizada As Integer = cm.ExecuteScalar()

                ' The result is restricted links matching the filter, minus those with events.
                ' For example, 5 restricted links of which 2 have events give 3.
                nRet = nTotal - nUtilizada
            End Using
        Catch ex As Exception
            appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabLOCAIS_EQUIPESPlural")), ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If
        If Not appException Is Nothing Then
            Throw appException
        End If

        Return nRet
    End Function


    ''' <summary>
    '''  Monta todos os filtros "WHERE" da instrução SQL e
    '''  adiciona SqlParamater no SqlCommand de acordo com o 
    '''  objeto Filtro de Local Equipe
    ''' </summary>
    ''' <param name="Filtro">Objeto do tipo Filtro de Local Equipe</param>
    ''' <param name="sb">Instrução SQL</param>
    ''' <param name="oCmd">Objeto Command</param>
    ''' <param name="bWhere">Booleano conferindo se já foi adicionado algum filtro</param>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroLocalEquipe, _
                     ByRef sb As StringBuilder, _
                     ByRef oCmd As SqlCommand, _
                     ByRef bWhere As Boolean)

        ' Each filter property that has a value adds one condition and, except for Timestamp, one
        ' parameter. A Nothing filter, or one with no values, adds nothing and leaves bWhere
        ' unchanged. Conditions are joined with AND, so CodEquipeI 10 and CodEquipeF 20 give "
        ' WHERE P.COD_EQUIPE >= @CodEquipeI AND P.COD_EQUIPE <= @CodEquipeF ", an inclusive range.
        ' Callers must alias LOCAIS_EQUIPES as P, or strip "P." as Excluir does.
        If Not Filtro Is Nothing Then
            ' An equality filter and a range filter on the same column may both be set; every
            ' condition must hold.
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

            If Filtro.CodLocal.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_LOCAL = @CodLocal ")
                oCmd.Parameters.AddWithValue("@CodLocal", Filtro.CodLocal.Value)
            End If

            If Filtro.CodLocalI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_LOCAL >= @CodLocalI ")
                oCmd.Parameters.AddWithValue("@CodLocalI", Filtro.CodLocalI.Value)
            End If

            If Filtro.CodLocalF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_LOCAL <= @CodLocalF ")
                oCmd.Parameters.AddWithValue("@CodLocalF", Filtro.CodLocalF.Value)
            End If

            ' The key filters follow the same pattern, so a single key or a range of keys can be
            ' combined with the team and location filters.
            If Filtro.CodLocalEquipe.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_LOCAL_EQUIPE = @CodLocalEquipe ")
                oCmd.Parameters.AddWithValue("@CodLocalEquipe", Filtro.CodLocalEquipe.Value)
            End If

            If Filtro.CodLocalEquipeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_LOCAL_EQUIPE >= @CodLocalEquipeI ")
                oCmd.Parameters.AddWithValue("@CodLocalEquipeI", Filtro.CodLocalEquipeI.Value)
            End If

            If Filtro.CodLocalEquipeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_LOCAL_EQUIPE <= @CodLocalEquipeF ")
                oCmd.Parameters.AddWithValue("@CodLocalEquipeF", Filtro.CodLocalEquipeF.Value)
            End If

            ' The Boolean value is bound as a bit parameter and compared with the stored flag.
            If Filtro.EquipeRestrita.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.EQUIPE_RESTRITA = @EquipeRestrita ")
                oCmd.Parameters.AddWithValue("@EquipeRestrita", Filtro.EquipeRestrita.Value)
            End If

            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Keeps the rows whose stamp, cast to INT, is greater than the given value. The
                ' number is formatted into the SQL text, so no parameter is added for it.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If
        End If
    End Sub

    ''' <summary>
    '''  Retorna as colunas necessarias para carga do objeto LocalEquipe,
    '''  para que seja montada a instrução SQL
    ''' </summary>
    ''' <returns>String</returns>
    Protected Shared Function SqlSelect() As String
        ' CarregaDR reads these columns by name, and MontaFiltros relies on the alias P. TSTAMP is
        ' cast to INT and aliased back to TSTAMP, so CarregaDR and the concurrency check in Salva
        ' work with the same integer form. The text stops before any WHERE, so callers append
        ' their own conditions.
        Dim sb As New StringBuilder
        sb.Append("SELECT	COD_EQUIPE ")
        sb.Append("	,COD_LOCAL ")
        sb.Append("	,COD_LOCAL_EQUIPE ")
        sb.Append("	,EQUIPE_RESTRITA ")
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")

        sb.Append("FROM	LOCAIS_EQUIPES P ")
        Return sb.ToString()
    End Function

    ''' <summary>
    '''  Carrega as propriedades do objeto LocalEquipe a partir de um 
    '''  SqlDataReader, a ser utilizado após execução da instrução SQL
    ''' </summary>
    ''' <param name="oDR">Data Reader do ADO.net do tipo SqlDataReader</param>
    ''' <param name="obj">Objeto Local Equipe a ser carregado</param>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, _
                 ByRef obj As EVTADOR.BOLocalEquipe)

        ' Copies each column into obj's backing fields and maps DBNull to Nothing. The reader must
        ' already be positioned on a row and must contain all five columns named as in SqlSelect.
        If oDR("COD_EQUIPE") IsNot DBNull.Value Then
            obj._CodEquipe = CType(oDR("COD_EQUIPE"), Integer?)
        Else
            obj._CodEquipe = Nothing
        End If

        If oDR("COD_LOCAL") IsNot DBNull.Value Then
            obj._CodLocal = CType(oDR("COD_LOCAL"), Integer?)
        Else
            obj._CodLocal = Nothing
        End If

        If oDR("COD_LOCAL_EQUIPE") IsNot DBNull.Value Then
            obj._CodLocalEquipe = CType(oDR("COD_LOCAL_EQUIPE"), Integer?)
        Else
            obj._CodLocalEquipe = Nothing
        End If

        If oDR("EQUIPE_RESTRITA") IsNot DBNull.Value Then
            obj._EquipeRestrita = CType(oDR("EQUIPE_RESTRITA"), Boolean?)
        Else
            obj._EquipeRestrita = Nothing
        End If

        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
    End Sub


#End Region

#Region "PERSISTENCIA"

    ''' <summary>
    '''  Salva as informações do objeto Local Equipe no banco de dados.
    '''  Executa uma instrução INSERT caso seja a primeira vez que o objeto será salvo
    '''  ou uma instrução UPDATE caso o objeto já tenha sido salvo anteriomente.
    ''' </summary>
    ''' <param name="obj">Objeto a ser salvo</param>
    ''' <param name="Trans">Conexão com o banco de dados(Opcional)</param>
    Public Shared Sub Salva(ByRef obj As EVTADOR.BOLocalEquipe, _
                           Optional ByVal Trans As Object = Nothing)

        ' bInsert is True only for inserts that let the database generate the key. It triggers the
        ' @@IDENTITY read-back, and in Finally it triggers the key reset when the save failed.
        Dim bInsert As Boolean

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing
        ' bExternalTrans records whether the caller supplied the transaction. Only when it did not
        ' does this method commit, roll back and release the connection.
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException( _
       String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOCAIS_EQUIPESSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            cn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If
        Try
            If Not bExternalTrans Then
                ' The method opens its own transaction, so the write and the stamp read-back
                ' commit together or not at all.
                Trans = cn.BeginTransaction()
            End If

            Using cm As New SqlClient.SqlCommand
                cm.Connection = cn
                cm.Transaction = CType(Trans, SqlClient.SqlTransaction)

                sb = New StringBuilder
                With cm
                    ' The SaveAs flag picks among three cases. With no key, a plain INSERT runs
                    ' and the identity is read back. With key 5 and SaveAs, an INSERT runs that
                    ' includes COD_LOCAL_EQUIPE 5. With key 5 and no SaveAs, an UPDATE runs for
                    ' key 5, provided the stamp still matches.
                    If (Not obj._CodLocalEquipe.HasValue) Or (obj.SaveAs And obj._CodLocalEquipe.HasValue) Then
                        bInsert = True
                        sb.Append("INSERT INTO LOCAIS_EQUIPES( ")
                        sb.Append("	COD_EQUIPE ")
                        sb.Append("	,COD_LOCAL ")
                        sb.Append("	,EQUIPE_RESTRITA ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_EQUIPE ")
                        sb.Append("	,@COD_LOCAL ")
                        sb.Append("	,@EQUIPE_RESTRITA ")
                        sb.Append(") ")

                        If obj.SaveAs AndAlso obj._CodLocalEquipe.HasValue Then
                            bInsert = False
                            ' These replacements add the key column after COD_LOCAL in both the
                            ' column list and the values list. ",@COD_LOCAL" does not contain
                            ' ",COD_LOCAL", so each replacement hits one place. bInsert is cleared
                            ' because the key is supplied, so no identity read and no reset
                            ' follow.
                            sb.Replace(",COD_LOCAL", ",COD_LOCAL ,COD_LOCAL_EQUIPE ")
                            sb.Replace(",@COD_LOCAL", ",@COD_LOCAL ,@COD_LOCAL_EQUIPE ")
                        End If

                    Else
                        sb.Append("UPDATE LOCAIS_EQUIPES SET ")
                        sb.Append("	COD_EQUIPE = @COD_EQUIPE ")
                        sb.Append("	,COD_LOCAL = @COD_LOCAL ")
                        sb.Append("	,EQUIPE_RESTRITA = @EQUIPE_RESTRITA ")
                        sb.Append("WHERE	COD_LOCAL_EQUIPE = @COD_LOCAL_EQUIPE ")
                        .Parameters.AddWithValue("@COD_LOCAL_EQUIPE", obj._CodLocalEquipe.Value)
                        ' Optimistic concurrency check. The row is updated only if its
                        ' rowversion still matches the value read by SqlSelect, which casts
                        ' TSTAMP to INT. The row's stamp is cast to INT here too, so both
                        ' sides must keep using the same cast. If another writer changed the
                        ' row, zero rows match and the check below reports the data as
                        ' changed.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    If obj.SaveAs AndAlso obj._CodLocalEquipe.HasValue Then
                        ' This binds the explicit key for the SaveAs insert. The UPDATE branch
                        ' binds its own key, and it is never entered when this condition holds.
                        .Parameters.AddWithValue("@COD_LOCAL_EQUIPE", obj._CodLocalEquipe.Value)
                    End If

                    ' Empty properties are bound as DBNull with an explicit Int or Bit type, so
                    ' the column receives NULL.
                    If obj._CodEquipe.HasValue Then
                        .Parameters.AddWithValue("@COD_EQUIPE", obj._CodEquipe.Value)
                    Else
                        .Parameters.Add("@COD_EQUIPE", SqlDbType.Int)
                        .Parameters("@COD_EQUIPE").Value = DBNull.Value
                    End If

                    If obj._CodLocal.HasValue Then
                        .Parameters.AddWithValue("@COD_LOCAL", obj._CodLocal.Value)
                    Else
                        .Parameters.Add("@COD_LOCAL", SqlDbType.Int)
                        .Parameters("@COD_LOCAL").Value = DBNull.Value
                    End If

                    If obj._EquipeRestrita.HasValue Then
                        .Parameters.AddWithValue("@EQUIPE_RESTRITA", obj._EquipeRestrita.Value)
                    Else
                        .Parameters.Add("@EQUIPE_RESTRITA", SqlDbType.Bit)
                        .Parameters("@EQUIPE_RESTRITA").Value = DBNull.Value
                    End If

                    .CommandText = sb.ToString()
                    ' Zero affected rows means, for an UPDATE, that the key is gone or another
                    ' writer has changed the stamp. An owned transaction is rolled back; an
                    ' external one is left to the caller. The GoTo leaves the Using and the Try,
                    ' so Finally still releases the connection before exit_function throws.
                    If .ExecuteNonQuery() = 0 Then
                        appException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabLOCAIS_EQUIPESSingular")))
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        GoTo exit_function
                    End If
                End With
                ' @@IDENTITY, read on the same connection and transaction, returns the last
                ' identity value generated in the session, which is the key of the row just
                ' inserted.
                If bInsert Then
                    With cm
                        .Parameters.Clear()
                        .CommandText = "SELECT @@IDENTITY"
                        obj._CodLocalEquipe = CInt(.ExecuteScalar())
                    End With
                End If
                'Descarrega o command
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value. A SaveAs copy keeps its source's stamp.
                If Not obj.SaveAs Then
                    cm.Parameters.Clear()
                    cm.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM LOCAIS_EQUIPES WHERE COD_LOCAL_EQUIPE = @COD_LOCAL_EQUIPE"
                    cm.Parameters.AddWithValue("@COD_LOCAL_EQUIPE", obj._CodLocalEquipe.Value)
                    obj._Tstamp = CInt(cm.ExecuteScalar())
                End If
            End Using

            ' The commit comes only after the write and the stamp read-back have both succeeded.
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' SQL errors whose numbers match either duplicate-key constant produce a message
            ' naming team and location as the pair that must not repeat. Any other SQL error
            ' produces the generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                appException = New ApplicationException( _
                String.Format(ML.Valor("WErroJaCadastradoM"), _
                              ML.Valor("TabLOCAIS_EQUIPESSingular"), _
                              String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmLocaisEquipesColCOD_EQUIPE"), ML.Valor("frmLocaisEquipesColCOD_LOCAL"))), ex)
            Else
                appException = New ApplicationException( _
                String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                              ML.Valor("TabLOCAIS_EQUIPESSingular")), ex)
            End If
            ' Rollback is attempted only while the transaction still has a connection. After some
            ' server errors, SqlClient has already ended the transaction and cleared Connection,
            ' and Rollback would then throw.
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from inside the Catch still runs Finally, so the key reset and the
            ' connection release happen before the exception leaves.
            Throw appException
        Catch ex As Exception
            appException = New ApplicationException( _
                String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                              ML.Valor("TabLOCAIS_EQUIPESSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw appException
        Finally
            ' A failed insert may already have received its identity value; resetting the key
            ' returns obj to the no-key state. A retry therefore inserts again instead of updating
            ' a row that was rolled back.
            If bInsert AndAlso appException IsNot Nothing Then obj._CodLocalEquipe = Nothing
            If Not bExternalTrans Then
                DBControl.ReleaseDBConnection(cn)
            End If
        End Try
' Reached after success with no held error, and through the GoTo when no row was written, in which
' case the held exception is thrown here.
exit_function:
        If Not appException Is Nothing Then
            Throw appException
        End If
    End Sub

    ''' <summary>
    '''  Remove o objeto LocalEquipe no banco de dados
    ''' </summary>
    ''' <param name="obj">Objeto a ser removido</param>
    ''' <param name="Trans">Conexão com o banco de dados(Opcional)</param>
    Public Shared Sub Remove(ByRef obj As EVTADOR.BOLocalEquipe, _
                            Optional ByVal Trans As Object = Nothing)

        ' Deletes the row with obj's key, which must have a value. Reading .Value otherwise throws
        ' inside the Try and is reported as a removal error. A key that matches no row raises
        ' nothing, and obj's fields are left as they were.
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException( _
                    String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOCAIS_EQUIPESSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            cn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If
        Try
            If Not bExternalTrans Then
                Trans = cn.BeginTransaction()
            End If

            Using cm As New SqlClient.SqlCommand
                cm.Connection = cn
                cm.Transaction = CType(Trans, SqlClient.SqlTransaction)

                With cm
                    'Prepara a instrução SQL
                    sb = New StringBuilder
                    sb.Append("DELETE FROM LOCAIS_EQUIPES ")
                    sb.Append("WHERE	COD_LOCAL_EQUIPE = @COD_LOCAL_EQUIPE ")
                    .Parameters.AddWithValue("@COD_LOCAL_EQUIPE", obj._CodLocalEquipe.Value)

                    'Executa o command
                    .CommandText = sb.ToString()
                    .ExecuteNonQuery()
                End With
                'Descarrega o command
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' The dependency error number gets the WErroDependenciaM message; every other SQL
            ' error gets the generic removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                appException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), _
                                                                      ML.Valor("TabLOCAIS_EQUIPESSingular")), ex)
            Else
                appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                                                                      ML.Valor("TabLOCAIS_EQUIPESSingular")), ex)
            End If
            ' Unlike Salva, these Catch blocks only hold the error. It is thrown after the
            ' connection has been released below.
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                                                                  ML.Valor("TabLOCAIS_EQUIPESSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        If Not bExternalTrans Then
            DBControl.ReleaseDBConnection(cn)
        End If
        If Not appException Is Nothing Then
            Throw appException
        End If
    End Sub

    ''' <summary>
    '''  Exclui várias ocorrências de LocalEquipe de acordo com o filtro
    '''  passado por parâmetro
    ''' </summary>
    ''' <param name="Filtro">Objeto Filtro do tipo FiltroLocalEquipe</param>
    ''' <param name="Trans">Conexão com o banco de dados(Opcional)</param>
    Public Shared Sub Excluir(ByVal Filtro As FiltroLocalEquipe, _
                            Optional ByVal Trans As Object = Nothing)

        ' Deletes every row matching the filter in one statement. A Nothing filter, or one with no
        ' values, adds no WHERE, so every row of LOCAIS_EQUIPES is deleted. Without a transaction,
        ' it runs against eDatabases.Producao.
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing
        Dim bExternalTrans As Boolean
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException( _
                    String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOCAIS_EQUIPESSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            cn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If
        Try
            If Not bExternalTrans Then
                Trans = cn.BeginTransaction()
            End If

            Using cm As New SqlClient.SqlCommand
                cm.Connection = cn
                cm.Transaction = CType(Trans, SqlClient.SqlTransaction)

                With cm
                    'Prepara a instrução SQL
                    sb = New StringBuilder
                    sb.Append("DELETE FROM LOCAIS_EQUIPES ")
                    MontaFiltros(Filtro, sb, cm, bWhere)
                    ' The DELETE names the table without alias P, so "P." is stripped from the
                    ' whole text. For example, " WHERE \tP.COD_LOCAL = @CodLocal " becomes " WHERE
                    ' \tCOD_LOCAL = @CodLocal ", and the parameter names, which contain no "P.",
                    ' are unaffected.
                    .CommandText = sb.ToString().Replace("P.", "")

                    'Executa o command
                    .ExecuteNonQuery()
                End With
                'Descarrega o command
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' The same mapping as in Remove applies: a dependency error gets WErroDependenciaM,
            ' and any other SQL failure gets the generic removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                appException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), _
                                                                      ML.Valor("TabLOCAIS_EQUIPESSingular")), ex)
            Else
                appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                                                                      ML.Valor("TabLOCAIS_EQUIPESSingular")), ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                                                                  ML.Valor("TabLOCAIS_EQUIPESSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' The connection is released before the held error is thrown, and only when this method
        ' acquired it itself.
        If Not bExternalTrans Then
            DBControl.ReleaseDBConnection(cn)
        End If
        If Not appException Is Nothing Then
            Throw appException
        End If
    End Sub

#End Region


End Class
