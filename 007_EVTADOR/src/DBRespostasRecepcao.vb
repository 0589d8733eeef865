' Reads and writes rows of the RESPOSTAS_RECEPCAO table with ADO.NET and copies each write into a
' same-named table in the data-warehouse database named by DBControl.UserDW. The loaders either
' use the column list from SqlSelect and map each row into a BORespostasRecepcao through
' CarregaDR, or fill a list control from a short inline SELECT; most of them get their WHERE
' clauses from MontaFiltros. Every public method takes an optional transaction. When one is
' passed, its connection is reused and left open; otherwise the method gets a connection from
' DBControl and releases it itself. Salva and Remove set the shared Cache back to Nothing after a
' successful write, so the next Valor2Texto call reloads from the database.
Imports System.Data.SqlClient
Imports TeldeRex
''' <summary>
''' Holds only Shared members and one Shared field, so all callers share the same Cache.
''' </summary>
Public Class DBRespostasRecepcao

    Friend BORespostasRecepcao

    ''' <summary>
    ''' Maps COD_RESPOSTA_RECEPCAO to its loaded row. Nothing means "not loaded yet". An empty
    ''' dictionary means "loaded, table empty".
    ''' </summary>
    Public Shared Cache As Dictionary(Of Integer, BORespostasRecepcao) = Nothing

    ''' <summary>
    ''' Returns the Nome for a code from a shared cache. The cache is filled on the first call from
    ''' CarregaArray with an empty filter. Salva and Remove set it back to Nothing, so the next
    ''' call reloads it. A code that is not in the cache throws KeyNotFoundException.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Cod_RespostasRecepcao As Integer) As String
        If Cache Is Nothing Then
            ' An empty filter makes MontaFiltros add no WHERE, so every row is cached, active or
            ' not, in ORDEM order.
            Dim arr As Array = CarregaArray(New FiltroRespostasRecepcao)
            Dim oCache As New Dictionary(Of Integer, BORespostasRecepcao)
            ' CarregaArray returns a zero-based array. With no rows the loop runs from 0 to -1 and
            ' does nothing. Cache then becomes an empty dictionary, and the lookup after the
            ' recursive call throws KeyNotFoundException.
            For i = LBound(arr) To UBound(arr)
                Dim Obj As BORespostasRecepcao = arr(i)
                ' A row with a repeated code makes Add throw and leaves Cache as Nothing. A row
                ' with a NULL code makes Value throw.
                oCache.Add(Obj._CodRespostaRecepcao.Value, Obj)
            Next
            ' The dictionary is published only after every row has been added, so a failed load
            ' never leaves a partly filled Cache behind.
            Cache = oCache

            ' Cache is now set, so the recursive call takes the Else branch and recurses at most
            ' once.
            Return Valor2Texto(Cod_RespostasRecepcao)
        Else
            Return Cache(Cod_RespostasRecepcao).Nome
        End If
    End Function
#Region "Métodos de Criação Automática"

    ''' <summary>
    ''' Returns every row that matches Filtro, ordered by ORDEM. A positive nMaxReg caps the count;
    ''' zero or a negative value means no cap. A Nothing filter adds no condition at all.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroRespostasRecepcao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BORespostasRecepcao()

        Dim oConn As SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim alResults As New ArrayList
        Dim obj As BORespostasRecepcao

        ' Ownership rule used by every method here: a connection opened here is released here, and
        ' a caller's transaction connection is never released or closed.
        If Trans Is Nothing Then
            Try
                ' The database is always Producao, because there is no business object to take
                ' CurrentDB from.
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch e As Exception
                Throw New ApplicationException("TurnoHorario: Erro durante a conexão com o banco de dados. ", e)
            End Try
        Else
            ' Trans is typed Object, so Connection is resolved by late binding; it must be a
            ' SqlTransaction for the cast at the command to succeed.
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try

            Using oCmd As New SqlCommand
                'Cria o comando sql
                sql = New Text.StringBuilder

                sql.Append(SqlSelect())

                If nMaxReg > 0 Then
                    ' Replace changes every "SELECT" in the builder. At this point only
                    ' SqlSelect's single keyword is there, so nMaxReg = 5 gives "SELECT TOP 5
                    ' P.COD_RESPOSTA_RECEPCAO ...". It must run before MontaFiltros appends text.
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                'Monta os filtros do Sql
                MontaFiltros(Filtro, sql, oCmd, bWhere)

                'Ordena o datareader conforme a ordem
                sql.Append(" ORDER BY P.ORDEM ")

                ' MontaFiltros has already added its parameters to this same oCmd, which is why
                ' the command is built before the filters and executed only afterwards.
                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                'Le os dados do banco em um Datareader para carregar o array
                dr = oCmd.ExecuteReader

                'Carrega um array list com os resultados do sql
                Do While dr.Read

                    obj = New BORespostasRecepcao

                    CarregaDR(dr, obj)

                    alResults.Add(obj)

                Loop

                dr.Close()
                dr = Nothing

            End Using

        Catch e As Exception
            ' The error is stored, not thrown, so the connection release below still runs on
            ' failure. The stored exception is thrown only after that release.
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException("Erro durante a carga do array de TurnoHorario. ", e)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        'Verifica se alguma exceção foi capturada
        If ex IsNot Nothing Then Throw ex

        ' Copies the ArrayList into a typed array. No rows gives a zero-length array, not Nothing.
        Return CType(alResults.ToArray(GetType(BORespostasRecepcao)), BORespostasRecepcao())
    End Function

    ''' <summary>
    ''' Loads one row by primary key into the caller's object and returns True. If no row exists it
    ''' returns False and obj keeps its prior values. obj must not be Nothing, because its CurrentDB
    ''' chooses the database.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BORespostasRecepcao, ByVal CodRespostasRecepcao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim oConn As SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bExiste As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabRESPOSTAS_RECEPCAOSingular")), e)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try

            sql = New Text.StringBuilder
            sql.Append(SqlSelect())
            ' SqlSelect ends with a trailing space after the table alias, so the WHERE can be
            ' appended directly.
            sql.Append("WHERE ")
            sql.Append(" COD_RESPOSTA_RECEPCAO")
            sql.Append(" = ")
            sql.Append("@COD_RESPOSTA_RECEPCAO ")

            Using oCmd As New SqlCommand(sql.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_RESPOSTA_RECEPCAO", CodRespostasRecepcao)
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                dr = oCmd.ExecuteReader
                ' The code is the key, so at most one row is expected; only the first row is read
                ' either way.
                If dr.Read Then
                    bExiste = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using

        Catch e As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabRESPOSTAS_RECEPCAOSingular")), e)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If ex IsNot Nothing Then Throw ex

        Return bExiste
    End Function
    ''' <summary>
    ''' Has no As clause, so the result is typed Object and holds the Boolean bExiste. Looks up a
    ''' row by question code and, when given, by exact name, and loads it into obj.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BORespostasRecepcao, ByVal Nome As String, ByVal CodQuestaoRecepcao As Integer, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bExiste As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabRESPOSTAS_RECEPCAOSingular")), e)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try

            Using oCmd As New SqlCommand

                'Cria o comando sql
                sql = New Text.StringBuilder
                sql.Append(SqlSelect())
                sql.Append("WHERE ")
                sql.Append(" COD_QUESTAO_RECEPCAO")
                sql.Append(" = ")
                sql.Append("@COD_QUESTAO_RECEPCAO ")
                oCmd.Parameters.AddWithValue("@COD_QUESTAO_RECEPCAO", CodQuestaoRecepcao)
                ' When Nome is Nothing or empty, only the question filter applies. There is no
                ' ORDER BY, so which of that question's rows is loaded is not fixed.
                If Not String.IsNullOrEmpty(Nome) Then
                    sql.Append(" AND ")
                    sql.Append(" NOME")
                    sql.Append(" = ")
                    sql.Append("@NOME")
                    oCmd.Parameters.AddWithValue("@NOME", Nome)
                End If

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                dr = oCmd.ExecuteReader
                If dr.Read Then
                    bExiste = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                dr = Nothing

            End Using

        Catch e As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabRESPOSTAS_RECEPCAOSingular")), e)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If ex IsNot Nothing Then Throw ex

        Return bExiste
    End Function

    ''' <summary>
    ''' Fills a late-bound list control (anything with an Items collection) with NOME and code pairs
    ''' sorted by name. Codes already present in oExceptionList are left out, so one item cannot be
    ''' offered twice across two lists.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroRespostasRecepcao, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False


        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabRESPOSTAS_RECEPCAOSingular")), e)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try

            Using oCmd As New SqlCommand

                'Cria o comando sql
                sql = New Text.StringBuilder
                ' Unlike CarregaArray, TOP is written directly after SELECT here, because the
                ' query text is built inline.
                sql.Append("SELECT	")
                If nMaxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sql.Append("COD_RESPOSTA_RECEPCAO, NOME ")
                ' The alias P is required, because MontaFiltros qualifies every column with P.
                sql.Append("FROM	RESPOSTAS_RECEPCAO AS P ")
                'Monta os filtros
                MontaFiltros(Filtro, sql, oCmd, bWhere)
                'Filtro para excecao de ckeckeds anterioremnte.
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    ' bWhere comes back from MontaFiltros ByRef and tells whether a WHERE has
                    ' already been written, so this condition is joined with AND instead.
                    If Not bWhere Then
                        sql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sql.Append(" AND ")
                    End If

                    sql.Append(" COD_RESPOSTA_RECEPCAO NOT IN ( ")
                    Dim strExceptionList As New System.Text.StringBuilder
                    Dim nExcecao As Integer = 0
                    ' Each excluded item gets its own numbered parameter. For example, three items
                    ' give "COD_RESPOSTA_RECEPCAO NOT IN ( @Excecao0,@Excecao1,@Excecao2 )".
                    For Each oItem As SyleNia.ListItem In oExceptionList.Items
                        If strExceptionList.Length > 0 Then strExceptionList.Append(",")
                        Dim sParam As String = "@Excecao" & nExcecao.ToString
                        strExceptionList.Append(sParam)
                        oCmd.Parameters.AddWithValue(sParam, oItem.Value)
                        nExcecao += 1
                    Next
                    sql.Append(strExceptionList.ToString)
                    sql.Append(" ) ")

                End If

                ' ORDER BY 2 sorts by the second selected column, NOME.
                sql.Append("ORDER BY 2 ")

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                'Le os dados do banco em um Datareader para carregar o array
                dr = oCmd.ExecuteReader

                ' The list is cleared only after ExecuteReader succeeds, so a failed query leaves
                ' its earlier items in place. A failure while reading leaves it partly filled.
                oList.Items.Clear()
                Do While dr.Read
                    ' Column 1 (NOME) is passed first and column 0 (the code, converted to String)
                    ' second.
                    oList.Items.Add(New SyleNia.ListItem(CType(dr(1), String), CType(dr(0), String)))
                Loop
                dr.Close()
                dr = Nothing
            End Using

        Catch e As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabRESPOSTAS_RECEPCAOPlural")), e)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If ex IsNot Nothing Then Throw ex

    End Sub
    ''' <summary>
    ''' Same as CarregaListaAK1Excecao, except that it also selects ORDEM, sorts by it and hands it
    ''' to each list item.
    ''' </summary>
    Public Shared Sub CarregaListaAK1ExcecaoComOrdem(ByVal oList As Object, ByVal Filtro As FiltroRespostasRecepcao, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False


        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabRESPOSTAS_RECEPCAOSingular")), e)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try

            Using oCmd As New SqlCommand

                'Cria o comando sql
                sql = New Text.StringBuilder
                sql.Append("SELECT	")
                If nMaxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sql.Append("COD_RESPOSTA_RECEPCAO, NOME, ORDEM ")
                sql.Append("FROM	RESPOSTAS_RECEPCAO AS P ")
                'Monta os filtros
                MontaFiltros(Filtro, sql, oCmd, bWhere)
                'Filtro para excecao de ckeckeds anterioremnte.
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sql.Append(" AND ")
                    End If

                    sql.Append(" COD_RESPOSTA_RECEPCAO NOT IN ( ")
                    Dim strExceptionList As New System.Text.StringBuilder
                    Dim nExcecao As Integer = 0
                    For Each oItem As SyleNia.ListItem In oExceptionList.Items
                        If strExceptionList.Length > 0 Then strExceptionList.Append(",")
                        Dim sParam As String = "@Excecao" & nExcecao.ToString
                        strExceptionList.Append(sParam)
                        oCmd.Parameters.AddWithValue(sParam, oItem.Value)
                        nExcecao += 1
                    Next
                    sql.Append(strExceptionList.ToString)
                    sql.Append(" ) ")

                End If

                ' ORDER BY 3 sorts by the third selected column, ORDEM.
                sql.Append("ORDER BY 3 ")

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                'Le os dados do banco em um Datareader para carregar o array
                dr = oCmd.ExecuteReader

                oList.Items.Clear()
                Do While dr.Read
                    ' The If operator is typed Integer?, so a NULL ORDEM reaches the item as
                    ' Nothing instead of 0.
                    oList.Items.Add(New SyleNia.ListItem(CType(dr(1), String), CType(dr(0), String), If(dr.IsDBNull(2), CType(Nothing, Integer?), CType(dr(2), Integer?))))
                Loop
                dr.Close()
                dr = Nothing
            End Using

        Catch e As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabRESPOSTAS_RECEPCAOPlural")), e)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If ex IsNot Nothing Then Throw ex

    End Sub
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroRespostasRecepcao, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

        'Percorre todos os itens para verificar os nullables do filtro
        If Not Filtro Is Nothing Then

            If Filtro.CodRespostaRecepcao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_RESPOSTA_RECEPCAO = @CodRespostaRecepcao ")
                oCmd.Parameters.AddWithValue("@CodRespostaRecepcao", Filtro.CodRespostaRecepcao.Value)
            End If
            If Filtro.CodQuestaoRecepcao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_QUESTAO_RECEPCAO = @CodQuestaoRecepcao ")
                oCmd.Parameters.AddWithValue("@CodQuestaoRecepcao", Filtro.CodQuestaoRecepcao.Value)
            End If
            ' In VB, Nothing = String.Empty is True, so both an empty and a Nothing Nome add no
            ' condition. No wildcards are added, so the caller must put any % into Nome; without
            ' one, LIKE matches the whole value.
            If Not Filtro.Nome = String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If
            ' The parameter value is the nullable itself. HasValue was checked above, so it always
            ' carries a number here.
            If Filtro.Ordem.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ORDEM LIKE @Ordem ")
                oCmd.Parameters.AddWithValue("@Ordem", Filtro.Ordem)
            End If
            If Filtro.Peso.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.PESO LIKE @Peso ")
                oCmd.Parameters.AddWithValue("@Peso", Filtro.Peso)
            End If

            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Keeps only rows whose integer-cast TSTAMP is greater than the given value. The
                ' number is written into the SQL text rather than passed as a parameter.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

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
        End If

    End Sub

    ''' <summary>
    ''' The base query for every loader that uses CarregaDR. TSTAMP is cast to INT so it can be
    ''' stored in Tstamp. Salva compares it in that form.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New Text.StringBuilder
        sb.Append("SELECT	P.COD_RESPOSTA_RECEPCAO ")
        sb.Append("	,P.COD_QUESTAO_RECEPCAO ")
        sb.Append("	,P.NOME ")
        sb.Append("	,P.ORDEM ")
        sb.Append("	,P.PESO ")
        sb.Append("	,P.ATIVO ")
        sb.Append("	,CAST(P.TSTAMP AS INT) AS [TSTAMP] ")
        ' The trailing space after the alias P lets callers append WHERE or ORDER BY directly.
        sb.Append("FROM	RESPOSTAS_RECEPCAO P ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Reads columns by name, so any query passed in must return all seven SqlSelect columns,
    ''' including the TSTAMP alias. A NULL becomes Nothing in each nullable field, and NULL NOME
    ''' becomes String.Empty, which ParametrosSqlCommand turns back into NULL on save.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BORespostasRecepcao)
        If Not oDR.Item("COD_RESPOSTA_RECEPCAO") Is DBNull.Value Then obj._CodRespostaRecepcao = oDR.Item("COD_RESPOSTA_RECEPCAO") Else obj._CodRespostaRecepcao = Nothing
        If Not oDR.Item("COD_QUESTAO_RECEPCAO") Is DBNull.Value Then obj._CodQuestaoRecepcao = oDR.Item("COD_QUESTAO_RECEPCAO") Else obj._CodQuestaoRecepcao = Nothing
        If Not oDR.Item("NOME") Is DBNull.Value Then obj._Nome = oDR.Item("NOME") Else obj._Nome = String.Empty
        If Not oDR.Item("ORDEM") Is DBNull.Value Then obj._Ordem = oDR.Item("ORDEM") Else obj._Ordem = Nothing
        If Not oDR.Item("PESO") Is DBNull.Value Then obj._Peso = oDR.Item("PESO") Else obj._Peso = Nothing
        If Not oDR.Item("TSTAMP") Is DBNull.Value Then obj._Tstamp = oDR.Item("TSTAMP") Else obj._Tstamp = Nothing

        If Not oDR.Item("ATIVO") Is DBNull.Value Then obj._Ativo = oDR.Item("ATIVO") Else obj._Ativo = Nothing
    End Sub

    ''' <summary>
    ''' Runs the same filtered query as CarregaArray, ordered by NOME instead of ORDEM, and returns
    ''' the raw DataTable with SqlSelect's column names.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroRespostasRecepcao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Dim oConn As SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim dt As New DataTable

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabRESPOSTAS_RECEPCAOSingular")), e)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                'Cria o comando sql
                sql = New Text.StringBuilder

                sql.Append(SqlSelect())
                If nMaxReg > 0 Then
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                'Monta os filtros do Sql
                MontaFiltros(Filtro, sql, oCmd, bWhere)

                'Ordena o datareader conforme o nome
                sql.Append(" ORDER BY P.NOME ")

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                'Le os dados do banco em um Datatable para carregar a grid
                dt = New DataTable
                Dim da As New SqlDataAdapter(oCmd)
                ' Fill runs the command on the same connection and transaction that were set just
                ' above.
                da.Fill(dt)
                da.Dispose()
            End Using
        Catch e As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabACESSOSSingular")), e)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        'Verifica se alguma exceção foi capturada
        If Not ex Is Nothing Then Throw ex

        Return dt

    End Function

    ''' <summary>
    ''' Inserts or updates obj and then writes the same change to the warehouse table, inside one
    ''' transaction. Afterwards obj holds its code and its new TSTAMP. Any failure is rethrown as an
    ''' ApplicationException.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BORespostasRecepcao, Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlConnection = Nothing
        Dim bInserting As Boolean
        Dim bIntransaction As Boolean
        Dim sql As Text.StringBuilder
        Dim ex As ApplicationException = Nothing

        If Trans Is Nothing Then
            bIntransaction = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabRESPOSTAS_RECEPCAOSingular")), e)
            End Try
        Else
            bIntransaction = True
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try


            ' A local transaction is opened when the caller has none, so the main row and the
            ' warehouse copy commit or roll back together.
            If Not bIntransaction Then Trans = oConn.BeginTransaction

            Using oCmd As New SqlCommand

                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlTransaction)

                'Para contornar erro de timeout expired quando usando link-server
                If DBControl.UtilizarLinkServer And Not oConn.Database.ToUpper.Contains("DW") Then
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If

                'Cria o comando sql
                sql = New Text.StringBuilder

                With oCmd

                    ' There are three cases. With no code, a plain INSERT runs and the database
                    ' generates the code. With SaveAs set and a code present, an INSERT runs that
                    ' supplies the code explicitly. Otherwise an UPDATE runs for that code.
                    If obj._CodRespostaRecepcao.HasValue = False Or (obj.SaveAs = True And obj._CodRespostaRecepcao.HasValue = True) Then
                        bInserting = True

                        sql.Append("INSERT INTO RESPOSTAS_RECEPCAO( ")
                        sql.Append("	COD_QUESTAO_RECEPCAO ")
                        sql.Append("	,NOME ")
                        sql.Append("	,ORDEM ")
                        sql.Append("	,ATIVO ")
                        sql.Append("	,PESO ")
                        sql.Append(") VALUES ( ")
                        sql.Append("	@COD_QUESTAO_RECEPCAO ")
                        sql.Append("	,@NOME ")
                        sql.Append("	,@ORDEM ")
                        sql.Append("	,@ATIVO ")
                        sql.Append("	,@PESO ")
                        sql.Append(") ")

                        If obj.SaveAs = True AndAlso obj._CodRespostaRecepcao.HasValue Then
                            ' With bInserting False, the later steps treat the row as already
                            ' keyed: no identity is read back, and the warehouse takes its UPDATE
                            ' branch.
                            bInserting = False
                            ' Only the tab-prefixed column name in the column list matches here,
                            ' because the VALUES line has "@" between the tab and the name. The
                            ' second Replace then matches only the parameter, giving
                            ' "COD_QUESTAO_RECEPCAO , COD_RESPOSTA_RECEPCAO" in the list and
                            ' "@COD_QUESTAO_RECEPCAO , @COD_RESPOSTA_RECEPCAO" in VALUES.
                            sql.Replace(vbTab & "COD_QUESTAO_RECEPCAO", vbTab & "COD_QUESTAO_RECEPCAO , COD_RESPOSTA_RECEPCAO ")
                            sql.Replace("@COD_QUESTAO_RECEPCAO", "@COD_QUESTAO_RECEPCAO , @COD_RESPOSTA_RECEPCAO ")
                        End If

                    Else
                        sql.Append("UPDATE RESPOSTAS_RECEPCAO SET ")
                        sql.Append("	COD_QUESTAO_RECEPCAO = @COD_QUESTAO_RECEPCAO ")
                        sql.Append("	,NOME = @NOME ")
                        sql.Append("	,ORDEM = @ORDEM ")
                        sql.Append("	,PESO = @PESO ")
                        sql.Append("	,ATIVO = @ATIVO ")
                        sql.Append("WHERE	COD_RESPOSTA_RECEPCAO = @COD_RESPOSTA_RECEPCAO ")
                        ' Optimistic concurrency check. The row is updated only if its TSTAMP
                        ' still matches the value read by CarregaDR, compared in the INT form
                        ' that SqlSelect produces. If another session changed the row, zero rows
                        ' are affected and the check below reports WDadoAlteradoF.
                        sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    'parametros do Sql
                    ParametrosSqlCommand(oCmd, obj)

                    'Executa o comando sql
                    .CommandText = sql.ToString

                    'Verifica se violou cc de tempctto
                    If .ExecuteNonQuery = 0 Then
                        ' For an UPDATE, zero rows means the stamp no longer matched or the code
                        ' no longer exists. Either way the change is reported as data altered by
                        ' someone else.
                        ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabRESPOSTAS_RECEPCAOSingular")))
                        If Not bIntransaction Then
                            ' Only a transaction opened by this method is rolled back here. A
                            ' caller's transaction is left to the caller, who receives the
                            ' exception.
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try skips the Catch blocks and goes to Finally, which clears a code
                        ' assigned during this insert and releases the connection. The stored ex
                        ' is then thrown by the check at the end of the method.
                        Exit Try
                    End If
                    ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                    ' current value. The DataWarehouse copy has no TSTAMP, and a SaveAs copy keeps
                    ' its source's stamp.
                    If obj.CurrentDB <> eDatabases.DataWarehouse AndAlso Not obj.SaveAs Then
                        .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM RESPOSTAS_RECEPCAO WHERE COD_RESPOSTA_RECEPCAO = " & If(bInserting, "@@IDENTITY", "@COD_RESPOSTA_RECEPCAO")
                        obj._Tstamp = CInt(.ExecuteScalar)
                    End If
                End With

#Region "Grava os dados no Data Warehouse"
                ' The warehouse copy is skipped when the current database name already contains
                ' "DW", that is, when obj is being saved straight to the warehouse.
                If Not oConn.Database.ToUpper.Contains("DW") Then

                    Dim DwTable As String

                    ' With a linked server, the table is reached by a four-part name through
                    ' SAPH_Historico; otherwise by a three-part name on the same server.
                    If DBControl.UtilizarLinkServer Then
                        'A linha abaixo foi adicionada para conciliar o DB em formato de Link server
                        DwTable = String.Format("SAPH_Historico.{0}.dbo.RESPOSTAS_RECEPCAO", DBControl.UserDW)
                    Else
                        DwTable = String.Format("{0}.dbo.RESPOSTAS_RECEPCAO", DBControl.UserDW)
                    End If


                    'Cria o comando Sql
                    sql = New Text.StringBuilder

                    If bInserting Then

                        'Recupera o identity
                        oCmd.Parameters.Clear()
                        ' The parameters were cleared first so this scalar query runs alone. It
                        ' reads the identity produced by the INSERT above on the same connection.
                        oCmd.CommandText = "SELECT @@IDENTITY"
                        ' Assigning the new code to obj lets ParametrosSqlCommand add
                        ' @COD_RESPOSTA_RECEPCAO, so the warehouse row gets the same key as the
                        ' main row.
                        obj._CodRespostaRecepcao = CType(oCmd.ExecuteScalar(), Integer)

                        ' The warehouse insert supplies the code explicitly, taken from the main
                        ' table's identity.
                        sql.Append(String.Format("INSERT INTO {0}(COD_RESPOSTA_RECEPCAO, COD_QUESTAO_RECEPCAO, NOME, ORDEM, PESO, ATIVO ", DwTable))
                        sql.Append(") VALUES ( ")
                        sql.Append("	@COD_RESPOSTA_RECEPCAO ")
                        sql.Append("	,@COD_QUESTAO_RECEPCAO ")
                        sql.Append("	,@NOME ")
                        sql.Append("	,@ORDEM ")
                        sql.Append("	,@PESO ")
                        sql.Append("	,@ATIVO ")
                        sql.Append(") ")

                    Else
                        ' The main UPDATE's parameters, including @TSTAMP, are dropped so
                        ' ParametrosSqlCommand can rebuild the set once from obj.
                        oCmd.Parameters.Clear()
                        sql.Append(String.Format("UPDATE {0} SET ", DwTable))
                        sql.Append("	COD_QUESTAO_RECEPCAO = @COD_QUESTAO_RECEPCAO ")
                        sql.Append("	,NOME = @NOME ")
                        sql.Append("	,ORDEM = @ORDEM ")
                        sql.Append("	,PESO = @PESO ")
                        sql.Append("	,ATIVO = @ATIVO ")
                        sql.Append("WHERE	COD_RESPOSTA_RECEPCAO = @COD_RESPOSTA_RECEPCAO ")
                    End If

                    'parametros do Sql
                    ParametrosSqlCommand(oCmd, obj)

                    'Executa o comando sql
                    oCmd.CommandText = sql.ToString

                    'Verifica se atualizou algum dado
                    If oCmd.ExecuteNonQuery = 0 Then
                        ' A warehouse UPDATE that matches no row fails the whole save with the
                        ' same data-altered message, rolling back the main-table change as well
                        ' when the transaction is local.
                        ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabRESPOSTAS_RECEPCAOSingular")))
                        If Not bIntransaction Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If

                End If
#End Region

            End Using

            ' Commits only a transaction this method opened. With a caller's transaction,
            ' committing is the caller's job.
            If Not bIntransaction Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Reached only after every statement has succeeded. With a caller's transaction, Cache
            ' is cleared even though that transaction is not yet committed.
            Cache = Nothing

        Catch sqlex As SqlException

            'Viola uma chave única
            If sqlex.Number = SQL_CHAVE_DUPLICADA Or sqlex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                If sqlex.Message.Contains("RESPOSTAS_RECEPCAO_AK1") Then
                    ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabRESPOSTAS_RECEPCAOSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmRespostasRecepcaoColNOME"))), sqlex)
                Else
                    ex = New ApplicationException(String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmRespostasRecepcaoColORDEM")), sqlex)
                End If
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabRESPOSTAS_RECEPCAOSingular")), sqlex)
            End If
            ' Trans.Connection is Nothing once the transaction has already ended, for example
            ' after SQL Server rolled it back under XACT_ABORT. In that case Rollback is skipped
            ' and the transaction is only disposed.
            If Not bIntransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from a Catch still runs Finally, so the connection is released and the
            ' inserted code reset before the caller sees the error.
            Throw ex


        Catch e As Exception
            'Verifica se foi setada alguma exceção, caso contrário seta erro de gravação genérico
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabRESPOSTAS_RECEPCAOSingular")), e)
            If Not bIntransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ex

        Finally
            ' An insert that failed gives obj back its empty code, so a retry inserts again
            ' instead of trying to update a row that was never committed.
            If bInserting AndAlso ex IsNot Nothing Then obj._CodRespostaRecepcao = Nothing
            ' A caller's connection is never released here. It stays open for the caller's
            ' transaction.
            If Not bIntransaction Then DBControl.ReleaseDBConnection(oConn)
        End Try

        'Joga a exceção na rotina chamadora
        If Not ex Is Nothing Then Throw ex
    End Sub

    ''' <summary>
    ''' Deletes the row by code from the main table and then from the warehouse table, inside one
    ''' transaction. obj must carry a code; without one, .Value throws and the error is reported as
    ''' a removal failure.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BORespostasRecepcao, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bIntransaction As Boolean

        If Trans Is Nothing Then
            bIntransaction = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabRESPOSTAS_RECEPCAOSingular")), e)
            End Try
        Else
            bIntransaction = True
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try

            If Not bIntransaction Then Trans = oConn.BeginTransaction()

            Using oCmd As New SqlCommand

                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlTransaction)

                'Para contornar erro de timeout expired quando usando link-server
                If DBControl.UtilizarLinkServer Then
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If
                sql = New Text.StringBuilder
                sql.Append("DELETE FROM RESPOSTAS_RECEPCAO ")
                sql.Append("WHERE	COD_RESPOSTA_RECEPCAO = @COD_RESPOSTA_RECEPCAO ")

                oCmd.Parameters.AddWithValue("@COD_RESPOSTA_RECEPCAO", obj._CodRespostaRecepcao.Value)
                oCmd.CommandText = sql.ToString
                ' The affected-row count is not checked, so removing a code that no longer exists
                ' completes without error.
                oCmd.ExecuteNonQuery()

#Region "Remove os dados no Data Warehouse"
                sql = New Text.StringBuilder
                ' The code is an Integer written into the SQL text. As in Salva, a linked server
                ' uses the four-part name through SAPH_Historico.
                If DBControl.UtilizarLinkServer Then
                    sql.Append(String.Format("DELETE FROM {1} WHERE COD_RESPOSTA_RECEPCAO = {0} ", obj._CodRespostaRecepcao.Value, String.Format("SAPH_Historico.{0}.dbo.RESPOSTAS_RECEPCAO", DBControl.UserDW)))
                Else
                    sql.Append(String.Format("DELETE FROM {1} WHERE COD_RESPOSTA_RECEPCAO = {0} ", obj._CodRespostaRecepcao.Value, String.Format("{0}.dbo.RESPOSTAS_RECEPCAO", DBControl.UserDW)))
                End If
                oCmd.CommandText = sql.ToString
                oCmd.ExecuteNonQuery()
#End Region

            End Using

            If Not bIntransaction Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
            Cache = Nothing

        Catch sqlex As SqlException
            'Verifica violação de fk
            If sqlex.Number = SQL_POSSUI_DEPENDENCIAS Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabRESPOSTAS_RECEPCAOSingular")), sqlex)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabRESPOSTAS_RECEPCAOSingular")), sqlex)
            End If
            If Not bIntransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch e As Exception
            'Verifica se foi setada alguma exceção, caso contrário seta erro genérico de remoção
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabRESPOSTAS_RECEPCAOSingular")), e)
            If Not bIntransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Neither Catch rethrows, so the connection is released here first and the stored
        ' exception is thrown afterwards.
        If Not bIntransaction Then DBControl.ReleaseDBConnection(oConn)

        'Joga a exceção na rotina chamadora
        If Not ex Is Nothing Then Throw ex

    End Sub
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BORespostasRecepcao)
        With oCmd

            If obj._CodRespostaRecepcao.HasValue Then .Parameters.AddWithValue("@COD_RESPOSTA_RECEPCAO", obj._CodRespostaRecepcao.Value)
            If obj._CodQuestaoRecepcao.HasValue Then .Parameters.AddWithValue("@COD_QUESTAO_RECEPCAO", obj._CodQuestaoRecepcao.Value) Else .Parameters.Add("@COD_QUESTAO_RECEPCAO", SqlDbType.VarChar).Value = DBNull.Value
            ' An empty or Nothing name is stored as NULL. CarregaDR later reads it back as
            ' String.Empty, so the value survives a load and save unchanged.
            If Not obj._Nome = String.Empty Then .Parameters.AddWithValue("@NOME", obj._Nome) Else .Parameters.Add("@NOME", SqlDbType.VarChar).Value = DBNull.Value
            If obj._Ordem.HasValue Then .Parameters.AddWithValue("@ORDEM", obj._Ordem.Value) Else .Parameters.Add("@ORDEM", SqlDbType.Int).Value = DBNull.Value
            If obj._Peso.HasValue Then .Parameters.AddWithValue("@PESO", obj._Peso.Value) Else .Parameters.Add("@PESO", SqlDbType.Int).Value = DBNull.Value
            If obj._Ativo.HasValue Then .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value) Else .Parameters.Add("@ATIVO", SqlDbType.Bit).Value = DBNull.Value

        End With
    End Sub

#End Region

#Region "Métodos Customizados"

#End Region

End Class
