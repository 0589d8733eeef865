' Shared data-access routines for the BAIRROS table, each of which reads or writes through
' SqlClient commands built in a StringBuilder. The load methods fill a BOBairro by code or by city
' plus name, a DataTable, a list of labelled items or an array, and all but the single-row loads
' and the cache load pass their filter through MontaFiltros. SqlSelect supplies the column list
' that CarregaDR reads by name, and ParametrosSqlCommand binds an object's fields for Salva. Every
' method either gets its own connection from DBControl or reuses the connection of the Trans
' passed in, and only releases a connection it obtained itself. Errors are wrapped in an
' ApplicationException and held in exResult, so the connection is released before the exception is
' thrown. Salva and Remove run inside a transaction, begin their own when none is given, and
' repeat each change on a history copy of the table.
Imports SyleNia
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex


Public Class DBBairro
    Friend BOBairro As Object

    ''' <summary>
    ''' Loads the row whose COD_BAIRRO equals CodBairro into obj through CarregaDR and returns True,
    ''' or returns False and leaves obj untouched when no row matches. Without Trans the connection
    ''' is opened for obj.CurrentDB. Trans is late-bound, so it must expose Connection and be
    ''' assignable to SqlCommand.Transaction, as a SqlTransaction is.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOBairro, ByVal CodBairro As Int32, Optional Trans As Object = Nothing) As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim strSql As StringBuilder
        '
        ' Exceções ocorridas durante a carga dos dados.
        ' Mantém o fluxo de referências.
        Dim exResult As ApplicationException = Nothing
        '
        'Data Reader para leitura dos dados
        Dim oDR As SqlDataReader = Nothing
        Dim bResult = False

        If Trans Is Nothing Then
            Try
                ' A connection failure is thrown at once: no reader or command exists yet, so
                ' there is nothing to release.
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBAIRROSSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try


            strSql = New StringBuilder
            strSql.Append(SqlSelect())
            ' SqlSelect ends with "FROM BAIRROS P ", so the WHERE clause can follow directly and
            ' use the alias P.
            strSql.Append("WHERE  P.COD_BAIRRO = @COD_BAIRRO ")
            '
            ' Comando para recuperacao dos dados.
            Using oCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSql.ToString(), oConn)
                ' Mapeamento da clausula where da query de busca.
                oCmd.Parameters.AddWithValue("@COD_BAIRRO", CodBairro)

                ' ADO.NET rejects a command whose connection has a pending local transaction
                ' unless the command is enlisted in it, so Trans must be attached before
                ' executing.
                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader()
                ' Caso encontre o registro monta objeto.
                If oDR.Read() Then
                    bResult = True
                    CarregaDR(oDR, obj)
                End If
                ' The reader is closed inside the Using block, before the connection is released
                ' or handed back to the caller's transaction.
                oDR.Close()

            End Using 'oCmd        

        Catch ex As Exception
            '
            ' Garante que o DataReader será fechado.
            DBControl.FechaDataReader(oDR)
            exResult = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabBAIRROSSingular")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If exResult IsNot Nothing Then Throw exResult
        '
        ' Retorna verdadeiro ou falso (carregou ou não).
        Return bResult
    End Function


    ''' <summary>
    ''' Returns a DataTable with the columns COD_BAIRRO, NOME, CIDADE, ESTADO, PAIS and ATIVO, taken
    ''' from the BAIRROS row and the names of its city, state and country. When no Trans is given
    ''' the connection is always for eDatabases.Producao. An nMaxReg of zero or less means no row
    ''' limit.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroBairro, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Dim oConn As SqlConnection = Nothing
        Dim strSql As StringBuilder
        ' Exceções ocorridas durante a carga dos dados.
        ' Mantém o fluxo de referências.
        Dim exResult As ApplicationException = Nothing
        '
        Dim bWhere As Boolean = False
        Dim odt As New DataTable

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBAIRROSSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand

                strSql = New StringBuilder
                strSql.Append("SELECT	")
                ' Example: with nMaxReg = 50 the text starts "SELECT TOP 50 P.COD_BAIRRO, ...";
                ' with 0 no TOP clause is written.
                If nMaxReg > 0 Then strSql.AppendFormat("TOP {0} ", nMaxReg.ToString())

                strSql.Append("P.COD_BAIRRO, ")
                strSql.Append("P.NOME, ")
                strSql.Append("C.NOME AS CIDADE, ")
                strSql.Append("E.NOME AS ESTADO, ")
                strSql.Append("P1.NOME AS PAIS, ")
                strSql.Append("P.ATIVO ")
                ' READPAST makes SQL Server skip BAIRROS rows locked by other transactions instead
                ' of waiting for them, so rows that are being changed elsewhere can be missing
                ' from the result. Joining CIDADES AS C and ESTADOS AS E lets MontaFiltros find
                ' those aliases in the text and filter on the joined columns directly.
                strSql.Append("FROM	BAIRROS P WITH(READPAST) ")
                strSql.Append("     INNER JOIN CIDADES AS C  ON P.COD_CIDADE = C.COD_CIDADE ")
                strSql.Append("     INNER JOIN ESTADOS AS E  ON E.COD_ESTADO = C.COD_ESTADO ")
                strSql.Append("     INNER JOIN PAISES AS P1  ON P1.COD_PAIS = E.COD_PAIS ")
                '
                MontaFiltros(Filtro, strSql, oCmd, bWhere)

                ' The ORDER BY uses column positions: 3 is CIDADE and 2 is NOME, so rows are
                ' sorted by city name and then by name. Reordering the SELECT list changes the
                ' sort.
                strSql.Append("ORDER BY 3,2 ")
                '
                oCmd.CommandText = strSql.ToString()
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                odt = New DataTable
                Dim dap As New SqlDataAdapter(oCmd)
                dap.Fill(odt)
                dap.Dispose()

            End Using 'oCmd

        Catch ex As Exception
            exResult = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabBAIRROSSingular")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)
        If exResult IsNot Nothing Then Throw exResult
        Return odt
    End Function

    ''' <summary>
    ''' Loads every BAIRROS row with COD_BAIRRO, NOME, CIDADE, UF and ATIVO, with no filter and no
    ''' row limit, sorted by city and then by name.
    ''' </summary>
    Public Shared Function CarregaCache(Optional Trans As Object = Nothing) As DataTable
        Dim oConn As SqlConnection = Nothing
        Dim strSql As StringBuilder
        ' Exceções ocorridas durante a carga dos dados.
        ' Mantém o fluxo de referências.
        Dim exResult As ApplicationException = Nothing
        '
        Dim odt As New DataTable

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBAIRROSSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand

                strSql = New StringBuilder
                strSql.Append("SELECT	")

                strSql.Append("P.COD_BAIRRO, ")
                strSql.Append("P.NOME, ")
                strSql.Append("C.NOME AS CIDADE, ")
                strSql.Append("E.UF, ")
                strSql.Append("P.ATIVO ")
                ' NOLOCK reads without taking shared locks, so the result can include data from
                ' transactions that have not committed yet.
                strSql.Append("FROM	BAIRROS P WITH(nolock) ")
                strSql.Append("     INNER JOIN CIDADES AS C  ON P.COD_CIDADE = C.COD_CIDADE ")
                strSql.Append("     INNER JOIN ESTADOS AS E  ON E.COD_ESTADO = C.COD_ESTADO ")
                ' No PAISES column is selected. The inner join only drops rows whose state has no
                ' matching PAISES row.
                strSql.Append("     INNER JOIN PAISES AS P1  ON P1.COD_PAIS = E.COD_PAIS ")

                strSql.Append("ORDER BY 3,2 ")
                '
                oCmd.CommandText = strSql.ToString()
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                odt = New DataTable
                Dim dap As New SqlDataAdapter(oCmd)
                dap.Fill(odt)
                dap.Dispose()

            End Using 'oCmd

        Catch ex As Exception
            exResult = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabBAIRROSSingular")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)
        If exResult IsNot Nothing Then Throw exResult
        Return odt
    End Function

    ''' <summary>
    ''' Looks up a row by COD_CIDADE and an exact NOME match, not LIKE, and fills obj through
    ''' CarregaDR when a row is found. The Boolean result comes back boxed in the Object return
    ''' type. When several rows match, only the first one read is loaded.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOBairro, ByVal CodCidade As Nullable(Of Int32), ByVal Nome As String, Optional Trans As Object = Nothing) As Object
        Dim oConn As SqlConnection = Nothing
        Dim strSql As StringBuilder
        '
        ' Exceções ocorridas durante a carga dos dados.
        ' Mantém o fluxo de referências.
        Dim exResult As ApplicationException = Nothing
        '
        'Data Reader para leitura dos dados
        Dim oDR As SqlDataReader = Nothing
        Dim bResult = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBAIRROSSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand

                strSql = New StringBuilder
                strSql.Append(SqlSelect())
                strSql.Append("WHERE  P.COD_CIDADE = @COD_CIDADE ")
                ' CodCidade.Value throws when CodCidade has no value. That happens inside the Try,
                ' so the caller receives it as the wrapped load error.
                oCmd.Parameters.AddWithValue("@COD_CIDADE", CodCidade.Value)
                strSql.Append("AND  P.NOME = @NOME ")
                oCmd.Parameters.AddWithValue("@NOME", Nome)
                '
                '
                oCmd.CommandText = strSql.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader()
                ' Caso encontre o registro monta objeto.
                If oDR.Read() Then
                    bResult = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing oDR after closing it means the Catch below never receives a reader that
                ' has already been closed.
                oDR = Nothing

            End Using 'oCmd

        Catch ex As Exception
            '
            ' Garante que o DataReader será fechado.
            DBControl.FechaDataReader(oDR)
            exResult = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabBAIRROSSingular")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If exResult IsNot Nothing Then Throw exResult
        '
        ' Retorna verdadeiro ou falso (carregou ou não).
        Return bResult
    End Function

    Public Shared Function CarregaAK1_2(ByRef obj As BOBairro, ByVal Cidade As String, ByVal Nome As String, Optional Trans As Object = Nothing) As Object
        Dim oConn As SqlConnection = Nothing
        Dim strSql As StringBuilder
        '
        ' Exceções ocorridas durante a carga dos dados.
        ' Mantém o fluxo de referências.
        Dim exResult As ApplicationException = Nothing
        '
        'Data Reader para leitura dos dados
        Dim oDR As SqlDataReader = Nothing
        Dim bResult = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBAIRROSSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand

                strSql = New StringBuilder
                strSql.Append(SqlSelect())
                ' TOP 1 without an ORDER BY takes an arbitrary city when several share the name.
                ' When no city has the name, the subquery yields NULL, no row matches and the
                ' result is False.
                strSql.Append("WHERE  P.COD_CIDADE = (SELECT TOP 1 COD_CIDADE FROM CIDADES WHERE NOME = @COD_CIDADE) ")
                oCmd.Parameters.AddWithValue("@COD_CIDADE", Cidade)
                strSql.Append("AND  P.NOME = @NOME ")
                oCmd.Parameters.AddWithValue("@NOME", Nome)
                '
                '
                oCmd.CommandText = strSql.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader()
                ' Caso encontre o registro monta objeto.
                If oDR.Read() Then
                    bResult = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                oDR = Nothing

            End Using 'oCmd

        Catch ex As Exception
            '
            ' Garante que o DataReader será fechado.
            DBControl.FechaDataReader(oDR)
            exResult = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabBAIRROSSingular")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If exResult IsNot Nothing Then Throw exResult
        '
        ' Retorna verdadeiro ou falso (carregou ou não).
        Return bResult
    End Function


    ''' <summary>
    ''' Fills oList.Items with one entry per BAIRROS row: the value is COD_BAIRRO and the text is a
    ''' label built from names. The label gets shorter as the filter gets narrower: the name alone
    ''' under CodCidade, city plus name under CodEstado, state plus city plus name under CodPais,
    ''' and country, state, city and name otherwise. Codes held in oExceptionList are left out.
    ''' oList and oExceptionList are late-bound and must expose Items.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroBairro, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim strSql As StringBuilder
        ' Exceções ocorridas durante a carga dos dados.
        ' Mantém o fluxo de referências.
        Dim exResult As ApplicationException = Nothing
        'Data Reader para leitura dos dados
        Dim oDR As SqlDataReader = Nothing
        '
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBAIRROSSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            ' A missing filter is replaced by an empty one so that the HasValue checks below do
            ' not fail. MontaFiltros would accept Nothing, but this branch would not.
            If Filtro Is Nothing Then Filtro = New FiltroBairro
            Using oCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand

                strSql = New StringBuilder
                strSql.Append("SELECT	")
                If nMaxReg > 0 Then strSql.AppendFormat("TOP {0} ", nMaxReg.ToString())
                If Filtro.CodCidade.HasValue Then
                    strSql.Append("COD_BAIRRO, NOME ")
                    strSql.Append("FROM	BAIRROS AS P ")
                ElseIf Filtro.CodEstado.HasValue Then
                    ' The backslash is an ordinary character in T-SQL strings and separates the
                    ' name levels, so a city A and a row B give the label "A\B".
                    strSql.Append("P.COD_BAIRRO, C.NOME + '\' + P.NOME ")
                    strSql.Append("FROM	BAIRROS AS P ")
                    strSql.Append(" INNER JOIN CIDADES C    ON P.COD_CIDADE = C.COD_CIDADE ")
                ElseIf Filtro.CodPais.HasValue Then
                    strSql.Append("P.COD_BAIRRO, E.NOME + '\' + C.NOME + '\' + P.NOME ")
                    strSql.Append("FROM	BAIRROS AS P ")
                    strSql.Append(" INNER JOIN CIDADES C    ON P.COD_CIDADE = C.COD_CIDADE ")
                    strSql.Append(" INNER JOIN ESTADOS E    ON C.COD_ESTADO = E.COD_ESTADO ")
                Else
                    strSql.Append("P.COD_BAIRRO, PA.NOME + '\' + E.NOME + '\' + C.NOME + '\' + P.NOME ")
                    strSql.Append("FROM	BAIRROS AS P ")
                    strSql.Append(" INNER JOIN CIDADES C    ON P.COD_CIDADE = C.COD_CIDADE ")
                    strSql.Append(" INNER JOIN ESTADOS E    ON C.COD_ESTADO = E.COD_ESTADO ")
                    strSql.Append(" INNER JOIN PAISES PA    ON E.COD_PAIS = PA.COD_PAIS ")
                End If
                ' The joins chosen above decide how MontaFiltros writes its CodEstado, CodPais, UF
                ' and NomeCidade conditions, because it searches the text for "CIDADES C" and
                ' "ESTADOS E". Example: with only CodPais set, ESTADOS E is already joined, so the
                ' condition becomes E.COD_PAIS = @CodPais.
                MontaFiltros(Filtro, strSql, oCmd, bWhere)
                '
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        strSql.Append(" WHERE ")
                        bWhere = True
                    Else
                        strSql.Append(" AND ")
                    End If
                    ' Each excluded item gets its own parameter, so three items produce
                    ' "COD_BAIRRO NOT IN ( @EX0,@EX1,@EX2 )" with each ListItem.Value bound by
                    ' name.
                    strSql.Append(" COD_BAIRRO NOT IN ( ")
                    Dim strExIDs As New StringBuilder
                    Dim oItem As SyleNia.ListItem
                    Dim nEx As Integer = 0
                    For Each oItem In oExceptionList.Items
                        If strExIDs.Length > 0 Then strExIDs.Append(",")
                        strExIDs.Append("@EX" & nEx.ToString())
                        oCmd.Parameters.AddWithValue("@EX" & nEx.ToString(), oItem.Value)
                        nEx += 1
                    Next
                    strSql.Append(strExIDs.ToString())
                    strSql.Append(" ) ")
                End If
                ' Position 2 is the label, so items are sorted by the full name path and group
                ' under their country, state and city prefixes.
                strSql.Append("ORDER BY 2 ")
                '
                oCmd.CommandText = strSql.ToString()
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader()

                ' Monta a coleção de objetos.
                oList.Items.Clear()
                ' The list is cleared only once the query has executed. A failure while building
                ' or executing the query keeps the earlier items, and a failure while reading
                ' leaves a partial list.
                While oDR.Read()
                    ' Column 1, the label, is passed first and column 0, COD_BAIRRO, second. CStr
                    ' turns both into strings.
                    oList.Items.Add(New SyleNia.ListItem(CStr(oDR(1)), CStr(oDR(0))))
                End While
                oDR.Close()
                oDR = Nothing

            End Using 'oCmd

        Catch ex As Exception
            '
            ' Garante que o DataReader será fechado.
            DBControl.FechaDataReader(oDR)
            ' List loads use their own message key and the plural table name.
            exResult = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabBAIRROSPlural")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)
        If exResult IsNot Nothing Then Throw exResult


    End Sub

    ''' <summary>
    ''' Builds one new BOBairro per row from the SqlSelect columns, after filtering with
    ''' MontaFiltros. There is no ORDER BY, so the order of the array is not defined. When no row
    ''' matches, the result is an empty array.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroBairro, Optional ByVal nMaxReg As Int32 = 0, Optional Trans As Object = Nothing) As BOBairro()
        Dim oConn As SqlConnection = Nothing
        Dim strSql As StringBuilder
        ' Exceções ocorridas durante a carga dos dados.
        ' Mantém o fluxo de referências.
        Dim exResult As ApplicationException = Nothing
        'Data Reader para leitura dos dados
        Dim oDR As SqlDataReader = Nothing
        '
        Dim bWhere As Boolean = False
        Dim al As New ArrayList
        Dim oBairro As BOBairro

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBAIRROSSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand

                strSql = New StringBuilder
                strSql.Append(SqlSelect())
                ' Replace touches every "SELECT" in the builder. At this point the builder holds
                ' only SqlSelect's single SELECT, so it becomes "SELECT TOP n ATIVO ...". This has
                ' to run before MontaFiltros, whose subqueries also contain SELECT.
                If nMaxReg > 0 Then strSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))

                ' SqlSelect joins no other table, so the city, state, country and UF conditions
                ' take their P.COD_CIDADE IN (...) subquery form here.
                MontaFiltros(Filtro, strSql, oCmd, bWhere)

                '
                oCmd.CommandText = strSql.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader()

                ' Monta a coleção de objetos.
                While oDR.Read()
                    oBairro = New BOBairro
                    CarregaDR(oDR, oBairro)
                    al.Add(oBairro)
                End While
                oDR.Close()
                oDR = Nothing

            End Using 'oCmd

        Catch ex As Exception
            '
            ' Garante que o DataReader será fechado.
            DBControl.FechaDataReader(oDR)
            exResult = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabBAIRROSPlural")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)
        If exResult IsNot Nothing Then Throw exResult
        '
        ' Retorna coleção de objetos.
        Return CType(al.ToArray(GetType(BOBairro)), BOBairro())

    End Function

    ''' <summary>
    ''' Appends one condition for each filter property that is set, in a fixed order. The first
    ''' condition is prefixed with WHERE and the rest with AND, based on bWhere, which is passed
    ''' ByRef so callers can keep appending. Nullable properties apply when HasValue and strings
    ''' when not empty, and a Nothing filter adds nothing. Every condition names the alias P, so the
    ''' query must alias BAIRROS as P. Each value is bound as a named parameter except Timestamp.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroBairro, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

        If Filtro Is Nothing Then Exit Sub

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
            ' Together with CodBairroF this forms an inclusive range: I = 10 and F = 20 match
            ' codes 10 through 20.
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

        If Filtro.CodCidade.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_CIDADE = @CodCidade ")
            oCmd.Parameters.AddWithValue("@CodCidade", Filtro.CodCidade.Value)
        End If

        If Filtro.CodCidadeI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_CIDADE >= @CodCidadeI ")
            oCmd.Parameters.AddWithValue("@CodCidadeI", Filtro.CodCidadeI.Value)
        End If

        If Filtro.CodCidadeF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_CIDADE <= @CodCidadeF ")
            oCmd.Parameters.AddWithValue("@CodCidadeF", Filtro.CodCidadeF.Value)
        End If

        ' In VB, a Nothing string compares equal to String.Empty, so a Nome of Nothing adds no
        ' condition either.
        If Filtro.Nome <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' LIKE receives the value unchanged, so the caller supplies any wildcards. Without
            ' them the condition behaves as an equality test.
            sb.Append("	P.NOME LIKE @Nome ")
            oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
        End If

        If Filtro.CodEstado.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' This searches all the text built so far for the city join written by CarregaDT
            ' ("CIDADES AS C") or by CarregaListaAK1Excecao ("CIDADES C"). When the join is
            ' present the condition uses it; otherwise it reaches the state through a subquery on
            ' P.COD_CIDADE.
            If sb.ToString().Contains("CIDADES AS C") Or sb.ToString().Contains("CIDADES C") Then
                sb.Append("	C.COD_ESTADO = @CodEstado ")
            Else
                sb.Append("	P.COD_CIDADE IN ( ")
                sb.Append("     SELECT COD_CIDADE ")
                sb.Append("     FROM CIDADES ")
                sb.Append("     WHERE COD_ESTADO = @CodEstado ) ")
            End If
            oCmd.Parameters.AddWithValue("@CodEstado", Filtro.CodEstado.Value)
        ElseIf Filtro.CodPais.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' Three forms are possible: filter on the joined state's country, go from the joined
            ' city through a state subquery, or, with neither join, use a two-table subquery from
            ' P.COD_CIDADE.
            If sb.ToString().Contains("ESTADOS AS E") Or sb.ToString().Contains("ESTADOS E") Then
                sb.Append("	E.COD_PAIS = @CodPais ")
            ElseIf sb.ToString().Contains("CIDADES AS C") Or sb.ToString().Contains("CIDADES C") Then
                sb.Append("	C.COD_ESTADO IN ( SELECT COD_ESTADO FROM ESTADOS WHERE COD_PAIS = @CodPais ) ")
            Else
                sb.Append("	P.COD_CIDADE IN ( ")
                sb.Append("     SELECT CIDADES.COD_CIDADE ")
                sb.Append("     FROM CIDADES ")
                sb.Append("         INNER JOIN ESTADOS ON CIDADES.COD_ESTADO = ESTADOS.COD_ESTADO ")
                sb.Append("     WHERE ESTADOS.COD_PAIS = @CodPais ) ")
            End If
            oCmd.Parameters.AddWithValue("@CodPais", Filtro.CodPais.Value)
        End If


        ' True keeps rows that have at least one matching REGIOES_LOCAIS row and False keeps rows
        ' that have none, through a subquery correlated on P.COD_BAIRRO. CodPessoa only counts
        ' links to regions listed for that person in PESSOAS_REGIOES, and it has no effect outside
        ' this block. Example: False with CodPessoa 5 keeps rows linked to none of person 5's
        ' regions.
        If Filtro.EmRegiaoExistente.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append("	P.COD_BAIRRO ")
            If Filtro.EmRegiaoExistente.Value Then
                sb.Append("IN ")
            Else
                sb.Append("NOT IN ")
            End If
            sb.Append(" (SELECT COD_BAIRRO FROM REGIOES_LOCAIS WHERE COD_BAIRRO=P.COD_BAIRRO ")
            If Filtro.CodPessoa.HasValue Then
                sb.Append(" AND COD_REGIAO IN (SELECT COD_REGIAO FROM PESSOAS_REGIOES WHERE COD_PESSOA = @CodPessoa ) ")
                oCmd.Parameters.AddWithValue("@CodPessoa", Filtro.CodPessoa.Value)
            End If
            sb.Append(" )")
        End If


        ' The UF is compared through a scalar subquery, so it must match at most one ESTADOS row.
        ' If it matches several, SQL Server raises an error.
        If Filtro.UF <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            If sb.ToString().Contains("CIDADES AS C") Or sb.ToString().Contains("CIDADES C") Then
                sb.Append("	C.COD_ESTADO = (SELECT COD_ESTADO FROM ESTADOS WHERE UF = @UF) ")
            Else
                sb.Append("	P.COD_CIDADE IN ( ")
                sb.Append("     SELECT COD_CIDADE ")
                sb.Append("     FROM CIDADES ")
                sb.Append("     WHERE COD_ESTADO = (SELECT COD_ESTADO FROM ESTADOS WHERE UF = @UF) ) ")
            End If
            oCmd.Parameters.AddWithValue("@UF", Filtro.UF)
        End If

        ' Like Nome, NomeCidade is passed to LIKE as given, either against the joined city or
        ' through a CIDADES subquery.
        If Filtro.NomeCidade <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            If sb.ToString().Contains("CIDADES AS C") Or sb.ToString().Contains("CIDADES C") Then
                sb.Append("	C.NOME LIKE @NomeCidade ")
            Else
                sb.Append("	P.COD_CIDADE IN ( ")
                sb.Append("     SELECT COD_CIDADE ")
                sb.Append("     FROM CIDADES ")
                sb.Append("     WHERE NOME LIKE @NomeCidade) ")
            End If
            oCmd.Parameters.AddWithValue("@NomeCidade", Filtro.NomeCidade)
        End If

        If Filtro.Timestamp.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' This compares against TSTAMP in the same INT form that SqlSelect returns, so a value
            ' taken from _Tstamp can be passed back here. Example: 1500 keeps rows whose stamp
            ' converts to 1501 or more.
            sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
        End If

    End Sub


    ''' <summary>
    ''' Builds the shared single-table column list. CarregaDR reads these columns by name, and the
    ''' alias P is what MontaFiltros conditions refer to. Callers append their own WHERE clause, and
    ''' CarregaArray rewrites the leading SELECT.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim strSql As New StringBuilder

        strSql.Append("SELECT	ATIVO ")
        strSql.Append("	,COD_BAIRRO ")
        strSql.Append("	,COD_CIDADE ")
        strSql.Append("	,NOME ")
        ' TSTAMP comes back as INT so CarregaDR can read it as Integer?. Salva compares it as
        ' INT for the concurrency check.
        strSql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        strSql.Append("FROM	BAIRROS P ")

        Return strSql.ToString()
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's private fields, turning DBNull into Nothing for the
    ''' nullable fields. DirectCast unboxes only the exact type, so ATIVO must come back as bit and
    ''' the COD_ columns as int; any other SQL type throws InvalidCastException.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOBairro)

        If oDR("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = DirectCast(oDR("ATIVO"), Boolean?)
        Else
            obj._Ativo = Nothing
        End If

        If oDR("COD_BAIRRO") IsNot DBNull.Value Then
            obj._CodBairro = DirectCast(oDR("COD_BAIRRO"), Integer?)
        Else
            obj._CodBairro = Nothing
        End If

        If oDR("COD_CIDADE") IsNot DBNull.Value Then
            obj._CodCidade = DirectCast(oDR("COD_CIDADE"), Integer?)
        Else
            obj._CodCidade = Nothing
        End If

        If oDR("NOME") IsNot DBNull.Value Then
            obj._Nome = CStr(oDR("NOME"))
        Else
            ' A NULL NOME becomes String.Empty. ParametrosSqlCommand writes String.Empty back as
            ' NULL, so a load followed by a save keeps the NULL.
            obj._Nome = String.Empty
        End If

        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If


    End Sub

    ''' <summary>
    ''' Inserts obj when _CodBairro has no value and updates it otherwise, then repeats the change
    ''' on the history table and reloads _Tstamp. When CodRegiao is set, it also replaces the row's
    ''' REGIOES_LOCAIS links. Without Trans it uses its own transaction and commits it at the end. A
    ''' passed Trans is never committed or rolled back here, which is left to its owner.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOBairro, Optional Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim strSql As StringBuilder
        Dim exResult As ApplicationException = Nothing
        '
        Dim bNovo As Boolean
        Dim bUsaTrans As Boolean

        If Trans Is Nothing Then
            bUsaTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBAIRROSSingular")), ex)
            End Try
        Else
            bUsaTrans = True
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            If Not bUsaTrans Then Trans = oConn.BeginTransaction()

            Using oCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                ' SQL Server requires XACT_ABORT ON for data changes made inside a transaction
                ' through a linked server, which the history statements below use in that mode.
                If DBControl.UtilizarLinkServer Then
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If

                strSql = New StringBuilder
                With oCmd
                    ' The presence of a code alone decides between insert and update. Nothing
                    ' checks whether the row exists.
                    If Not obj._CodBairro.HasValue Then
                        bNovo = True
                        strSql.Append("INSERT INTO BAIRROS( ")
                        strSql.Append("	ATIVO ")
                        strSql.Append("	,COD_CIDADE ")
                        strSql.Append("	,NOME ")
                        strSql.Append(") VALUES ( ")
                        strSql.Append("	@ATIVO ")
                        strSql.Append("	,@COD_CIDADE ")
                        strSql.Append("	,@NOME ")
                        strSql.Append(") ")
                    Else
                        strSql.Append("UPDATE BAIRROS SET ")
                        strSql.Append("	ATIVO = @ATIVO ")
                        strSql.Append("	,COD_CIDADE = @COD_CIDADE ")
                        strSql.Append("	,NOME = @NOME ")
                        strSql.Append("WHERE	COD_BAIRRO = @COD_BAIRRO ")
                        strSql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' ParametrosSqlCommand binds @COD_BAIRRO only when the code has a value, which
                    ' is the update case; the INSERT text does not use it.
                    ParametrosSqlCommand(oCmd, obj)
                    .CommandText = strSql.ToString
                    If .ExecuteNonQuery = 0 Then
                        exResult = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabBAIRROSSingular")))
                        If Not bUsaTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                ' Query de inserção.
                Dim strHistorico As String

                ' The history table name is four-part through SAPH_Historico when a linked server
                ' is used and three-part otherwise. The database part comes from DBControl.UserDW
                ' in both cases.
                If DBControl.UtilizarLinkServer Then
                    strHistorico = String.Format("SAPH_Historico.{0}.dbo.BAIRROS", DBControl.UserDW)
                Else
                    strHistorico = String.Format("{0}.dbo.BAIRROS", DBControl.UserDW)
                End If

                strSql = New StringBuilder

                If bNovo Then
                    oCmd.Parameters.Clear() 'Limpa a coleção de parâmetros do comando para permitir o uso do mesmo SqlCommand.            
                    ' @@IDENTITY is read on the same command, connection and transaction right
                    ' after the insert, with no other statement in between, and becomes the code
                    ' used for the history row.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodBairro = CInt(oCmd.ExecuteScalar)
                    ' The history insert writes COD_BAIRRO explicitly, so the history row carries
                    ' the same code as the main row.
                    strSql.Append(String.Format("INSERT INTO {0}(ATIVO, COD_BAIRRO, COD_CIDADE, NOME ", strHistorico))
                    strSql.Append(") VALUES ( ")
                    strSql.Append("	@ATIVO ")
                    strSql.Append("	,@COD_BAIRRO ")
                    strSql.Append("	,@COD_CIDADE ")
                    strSql.Append("	,@NOME ")
                    strSql.Append(") ")
                Else
                    ' The command still holds @TSTAMP and the parameters from the first statement.
                    ' Clearing them lets ParametrosSqlCommand add the same names again without a
                    ' duplicate-name error.
                    oCmd.Parameters.Clear() 'Limpa a coleção de parâmetros do comando para permitir o uso do mesmo SqlCommand.            
                    strSql.Append(String.Format("UPDATE {0} SET ", strHistorico))
                    strSql.Append("	ATIVO = @ATIVO ")
                    strSql.Append("	,COD_CIDADE = @COD_CIDADE ")
                    strSql.Append("	,NOME = @NOME ")
                    strSql.Append("WHERE	COD_BAIRRO = @COD_BAIRRO ")
                End If

                ' _CodBairro now has a value in both paths, so @COD_BAIRRO is always bound for the
                ' history statement.
                ParametrosSqlCommand(oCmd, obj)
                oCmd.CommandText = strSql.ToString()
                ' If the history row is missing, the update affects no rows. The whole save then
                ' fails, and its own transaction also undoes the main change.
                If oCmd.ExecuteNonQuery = 0 Then
                    exResult = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabBAIRROSSingular")))
                    If Not bUsaTrans Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If
                ' The stored TSTAMP is read back in its INT form, so the next update of this
                ' object compares against the current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM BAIRROS WHERE COD_BAIRRO = @COD_BAIRRO"
                oCmd.Parameters.AddWithValue("@COD_BAIRRO", obj._CodBairro.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using 'oCmd

            ' The existing links are loaded without passing Trans, and each one is removed inside
            ' Trans before a single new link for CodRegiao is saved.
            If obj.CodRegiao.HasValue Then
                If obj.CodBairro.HasValue Then
                    Dim ListaRegioesLocais As Generic.List(Of BORegiaoLocal) = BORegiaoLocal.CarregaLista(New FiltroRegiaoLocal With {.CodBairro = obj.CodBairro.Value}, 0, Nothing)
                    If Not ListaRegioesLocais Is Nothing AndAlso ListaRegioesLocais.Count > 0 Then
                        For Each oRegiaoLocal As BORegiaoLocal In ListaRegioesLocais
                            oRegiaoLocal.Remove(Trans)
                        Next
                    End If
                    Dim RegiaoLocal As New BORegiaoLocal With {.CodRegiao = obj.CodRegiao.Value, .CodBairro = obj.CodBairro.Value}
                    RegiaoLocal.Salva(Trans)
                End If
            End If


            If Not bUsaTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' Duplicate-key errors produce a message filled with obj.Nome and obj.Cidade.Nome,
            ' without the SQL exception as inner exception. Any other SqlException keeps it as
            ' inner exception.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                exResult = New ApplicationException(String.Format(ML.Valor("wRegistroJaCadastradoBairro"), obj.Nome, obj.Cidade.Nome))
            Else
                exResult = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabBAIRROSSingular")), ex)
            End If
            If Not bUsaTrans AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection is Nothing once the transaction has ended, and calling
                ' Rollback on an ended transaction would throw.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from a Catch still runs Finally first, so the new code is cleared and the
            ' connection released before the exception leaves.
            Throw exResult
        Catch ex As Exception
            exResult = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabBAIRROSSingular")), ex)
            If Not bUsaTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw exResult
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If bNovo AndAlso exResult IsNot Nothing Then obj._CodBairro = Nothing : obj._Tstamp = Nothing
            ' A connection that came from the caller's transaction stays open for the caller.
            If Not bUsaTrans Then DBControl.ReleaseDBConnection(oConn)
        End Try

        ' This is reached only through the Exit Try paths for zero affected rows, since both Catch
        ' blocks throw themselves.
        If exResult IsNot Nothing Then Throw exResult
        '
    End Sub


    ''' <summary>
    ''' Deletes the bairro's REGIOES_LOCAIS rows, then its BAIRROS row, then the same two sets from
    ''' the history tables, all in one transaction. _CodBairro must have a value; otherwise .Value
    ''' throws inside the Try and surfaces as a removal error. Affected row counts are not checked,
    ''' so an unknown code is removed without error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOBairro, Optional Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim strSql As StringBuilder
        Dim exResult As ApplicationException = Nothing
        '
        Dim bUsaTrans As Boolean

        If Trans Is Nothing Then
            bUsaTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBAIRROSSingular")), ex)
            End Try
        Else
            bUsaTrans = True
            oConn = CType(Trans.Connection, SqlConnection)
        End If
        Try
            If Not bUsaTrans Then Trans = oConn.BeginTransaction()

            Using oCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
                With oCmd
                    .Connection = oConn
                    .Transaction = Trans
                    If DBControl.UtilizarLinkServer Then
                        oCmd.CommandText = "SET XACT_ABORT ON"
                        oCmd.ExecuteNonQuery()
                    End If

                    strSql = New StringBuilder
                    ' REGIOES_LOCAIS rows go first, so they cannot be the dependency that blocks
                    ' the BAIRROS delete. Other dependent rows still raise the error handled
                    ' below.
                    strSql.Append("DELETE FROM REGIOES_LOCAIS ")
                    strSql.Append("WHERE	COD_BAIRRO = @COD_BAIRRO ")
                    .Parameters.AddWithValue("@COD_BAIRRO", obj._CodBairro.Value)
                    .CommandText = strSql.ToString
                    .ExecuteNonQuery()

                    strSql = New StringBuilder
                    strSql.Append("DELETE FROM BAIRROS ")
                    strSql.Append("WHERE	COD_BAIRRO = @COD_BAIRRO2 ")
                    ' @COD_BAIRRO is still in the collection, because nothing clears the
                    ' parameters between statements, so the second statement binds the same code
                    ' under a new name.
                    .Parameters.AddWithValue("@COD_BAIRRO2", obj._CodBairro.Value)
                    .CommandText = strSql.ToString
                    .ExecuteNonQuery()

                    ' Delete na tabela histórico.
                    If DBControl.UtilizarLinkServer Then

                        strSql = New StringBuilder
                        ' Here {0} is the code and {1} the table name. A code of 42 gives "DELETE
                        ' FROM <history table> WHERE COD_BAIRRO = 42". These history statements
                        ' use no parameters.
                        strSql.Append(String.Format("DELETE FROM {1} WHERE COD_BAIRRO = {0} ", obj._CodBairro.Value, String.Format("SAPH_Historico.{0}.dbo.REGIOES_LOCAIS", DBControl.UserDW)))
                        .CommandText = strSql.ToString()
                        .ExecuteNonQuery()

                        strSql = New StringBuilder
                        strSql.Append(String.Format("DELETE FROM {1} WHERE COD_BAIRRO = {0} ", obj._CodBairro.Value, String.Format("SAPH_Historico.{0}.dbo.BAIRROS", DBControl.UserDW)))
                        .CommandText = strSql.ToString()
                        .ExecuteNonQuery()

                    Else

                        strSql = New StringBuilder
                        strSql.Append(String.Format("DELETE FROM {1} WHERE COD_BAIRRO = {0} ", obj._CodBairro.Value, String.Format("{0}.dbo.REGIOES_LOCAIS", DBControl.UserDW)))
                        .CommandText = strSql.ToString()
                        .ExecuteNonQuery()

                        strSql = New StringBuilder
                        strSql.Append(String.Format("DELETE FROM {1} WHERE COD_BAIRRO = {0} ", obj._CodBairro.Value, String.Format("{0}.dbo.BAIRROS", DBControl.UserDW)))
                        .CommandText = strSql.ToString()
                        .ExecuteNonQuery()

                    End If

                End With
            End Using 'oCmd

            If Not bUsaTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As System.Data.SqlClient.SqlException
            '
            ' A constraint da chave estrangeira é verificada ao final da execução do comando, permitindo que
            ' problemas de dependência sejam detectados. Nestes casos, o erro é codigo = 547.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                ' Number SQL_POSSUI_DEPENDENCIAS becomes the dependency message. Every other SQL
                ' error becomes the generic removal message.
                exResult = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabBAIRROSSingular")), ex)
            Else
                exResult = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabBAIRROSSingular")), ex)
            End If
            If Not bUsaTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            exResult = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabBAIRROSSingular")), ex)
            If Not bUsaTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        If Not bUsaTrans Then DBControl.ReleaseDBConnection(oConn)
        If exResult IsNot Nothing Then Throw exResult
        '
    End Sub

    ''' <summary>
    ''' Binds obj's fields by name for the INSERT and UPDATE statements in Salva. A missing value is
    ''' sent as DBNull with an explicit Bit, Int or VarChar type, so the NULL is sent with that type
    ''' instead of a type inferred from DBNull. An empty NOME is stored as NULL. The command must
    ''' not already hold these names, which is why Salva clears the parameters before the second
    ''' call.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOBairro)
        With oCmd

            If obj._CodBairro.HasValue Then
                .Parameters.AddWithValue("@COD_BAIRRO", obj._CodBairro.Value)
            End If

            ' ATIVO   
            If obj._Ativo.HasValue Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If

            ' COD_CIDADE   
            If obj._CodCidade.HasValue Then
                .Parameters.AddWithValue("@COD_CIDADE", obj._CodCidade.Value)
            Else
                .Parameters.Add("@COD_CIDADE", SqlDbType.Int)
                .Parameters("@COD_CIDADE").Value = DBNull.Value
            End If

            ' NOME   
            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If
        End With
    End Sub

End Class
