' Reads and writes HOSPITAIS rows for BOHospital objects, DataTables and list controls, and
' mirrors each save into a history table of the same name, which Remove also deletes from. Most
' readers build SQL in a StringBuilder from SqlSelect or their own column list, let MontaFiltros
' append one WHERE or AND condition per filled FiltroHospital field, and copy rows into a
' BOHospital through CarregaDR. Every public method but Valor2Texto takes an optional transaction.
' When one is given, the method works on its connection and leaves commit, rollback and release to
' the caller. When none is given, it opens a connection, and the writers also open their own
' transaction.
#Region " Imports "
Imports System.Data
Imports System.Data.SqlClient
Imports SyleNia.DBControl
Imports SyleNia.SQLUtils
Imports SyleNia
Imports TeldeRex
#End Region

Public Class DBHospital

    Friend BOHospital
    ''' <summary>
    ''' Maps COD_HOSPITAL to the BOHospital read by CarregaArray, and Nothing means not loaded.
    ''' IncrementaUso and UpdateGPS leave it as it is.
    ''' </summary>
    Public Shared Cache As Dictionary(Of Integer, BOHospital) = Nothing

    ''' <summary>
    ''' Turns a hospital code into its name. The first call loads every hospital into Cache; later
    ''' calls read only from Cache. Salva and Remove reset it, so the next call reloads it.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Cod_Hospital As Integer) As String
        ' Nothing is the only state that triggers a load. An empty dictionary, from a table with
        ' no rows, counts as loaded.
        If Cache Is Nothing Then
            Dim BOs As Array = DBHospital.CarregaArray(New FiltroHospital)

            Dim oCache As New Dictionary(Of Integer, BOHospital)

            ' For an empty result UBound is -1, so the loop body never runs and Cache becomes an
            ' empty dictionary.
            For I As Integer = LBound(BOs) To UBound(BOs)
                Dim oBO As BOHospital = BOs(I)
                ' Dictionary.Add throws ArgumentException if two rows carry the same code. That
                ' exception escapes and Cache stays Nothing, because the assignment below is never
                ' reached.
                oCache.Add(oBO.CodHospital, oBO)
            Next
            ' Cache is published only after the whole dictionary is built, so a failed load leaves
            ' no partial map behind.
            DBHospital.Cache = oCache

            ' The second call finds Cache set and goes straight to the lookup, so the recursion is
            ' one level deep.
            Return DBHospital.Valor2Texto(Cod_Hospital)
        Else
            ' A code absent from Cache raises KeyNotFoundException from the dictionary indexer. It
            ' is not wrapped in an ApplicationException.
            Return Cache(Cod_Hospital).Nome
        End If
    End Function

    ''' <summary>
    ''' Runs SqlSelect plus the conditions from MontaFiltros and returns one BOHospital per row, in
    ''' the order the server returns them, since no ORDER BY is added. With nMaxReg above 0 only the
    ''' first n rows are read. A query with no matches returns an empty array, not Nothing. Without
    ''' Trans it always connects to eDatabases.Producao, whatever database any BOHospital would
    ''' name.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroHospital, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOHospital()
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As Text.StringBuilder
        Dim ErrApp As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        ' The row count is unknown until the reader ends, so rows are gathered in an ArrayList and
        ' typed only at the end.
        Dim Lista As New ArrayList

        ' A connection error is rethrown at once, because nothing has been opened yet that would
        ' need releasing.
        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Hospitais: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            ' Trans is late-bound as Object. It must expose Connection and is also assigned to
            ' SqlCommand.Transaction below, so at run time it has to be a SqlTransaction on that
            ' connection.
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As SqlCommand = New SqlCommand()
                Dim obj As BOHospital

                sSQL = New Text.StringBuilder
                sSQL.Append(SqlSelect())
                ' TOP is placed before MontaFiltros runs. Replace changes every "SELECT" in the
                ' builder, and at this point only the one from SqlSelect exists, so subqueries
                ' that MontaFiltros appends later are not limited. Example: nMaxReg = 50 turns the
                ' start into "SELECT TOP 50   P.ATIVO".
                If nMaxReg > 0 Then
                    sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                ' bWhere starts False, so the first condition MontaFiltros writes opens the WHERE
                ' clause.
                MontaFiltros(Filtro, sSQL, oCmd, bWhere)

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                ' SqlCommand refuses to run on a connection with a pending local transaction
                ' unless that transaction is assigned to it, so this assignment is required
                ' whenever Trans is given.
                If Not Trans Is Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader()

                Do While oDR.Read()
                    obj = New BOHospital
                    CarregaDR(oDR, obj)
                    Lista.Add(obj)
                Loop
                ' The reader is closed and oDR cleared inside the Try. The catch below therefore
                ' receives a reader only when the failure happened before this point.
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            ' The error is stored, not thrown, so the connection release below still runs before
            ' it propagates.
            FechaDataReader(oDR)
            ErrApp = New ApplicationException("Erro durante a carga do array de Hospitais. ", ex)
        End Try

        ' Only a connection this method opened is released. The connection of a caller's
        ' transaction stays open.
        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If Not ErrApp Is Nothing Then Throw ErrApp

        ' ToArray with the element type builds a real BOHospital array that CType can cast. A
        ' plain ToArray would give Object() and the cast would fail.
        Return CType(Lista.ToArray(GetType(BOHospital)), BOHospital())
    End Function

    ''' <summary>
    ''' Loads the row whose COD_HOSPITAL equals CodHospital into the existing obj and returns True.
    ''' When no row exists it returns False and leaves obj unchanged. obj must be an instance even
    ''' with Trans given, because CarregaDR writes into it; without Trans its CurrentDB chooses the
    ''' database. On a hit the hospital's phone list is loaded into lTelefones as well.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOHospital, ByVal CodHospital As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As Text.StringBuilder
        Dim ErrApp As ApplicationException = Nothing
        Dim oDR As SqlDataReader = nothing
        Dim bFound As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(string.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAISSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            sSQL = New Text.StringBuilder
            sSQL.Append(SqlSelect())
            ' SqlSelect ends with "FROM HOSPITAIS P " and no WHERE, so the key condition is
            ' appended directly and MontaFiltros is not used here.
            sSQL.Append("WHERE  P.COD_HOSPITAL = @COD_HOSPITAL ")

            Using oCmd As SqlCommand = New SqlCommand(sSQL.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_HOSPITAL", CodHospital)
                If Not Trans Is Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader()

                ' COD_HOSPITAL is matched by equality, so only the first row read is copied into
                ' obj.
                If oDR.Read() Then
                    bFound = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using

            ' The phone list is requested only for a found row, after the reader has been closed
            ' and the command disposed. On a miss, lTelefones keeps whatever it already held.
            If bFound Then
                obj.lTelefones = BOTelefone.CarregaLista(New FiltroTelefone With {.CodHospital = CodHospital}, 0, Nothing)
            End If
        Catch ex As Exception
            FechaDataReader(oDR)
            ErrApp = New ApplicationException(string.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabHOSPITAISSingular")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If Not ErrApp Is Nothing Then Throw ErrApp

        Return bFound
    End Function

    ''' <summary>
    ''' Same contract as Carrega, keyed on NOME with an exact = comparison instead of LIKE, so
    ''' wildcard characters in Nome are not expanded. If several rows share the name, only the first
    ''' row the server returns is loaded, since there is no ORDER BY. Phones are not loaded here.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOHospital, Nome As String, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As Text.StringBuilder
        Dim ErrApp As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bFound As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(string.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAISSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As SqlCommand = New SqlCommand()
                sSQL = New Text.StringBuilder
                sSQL.Append(SqlSelect())
                sSQL.Append("WHERE  P.NOME = @NOME ")
                ' The parameter is added before CommandText is set. SqlCommand binds parameters by
                ' name when it executes, so this order has no effect.
                oCmd.Parameters.AddWithValue("@NOME", Nome)

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader()

                If oDR.Read() Then
                    bFound = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            ErrApp = New ApplicationException(string.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabHOSPITAISSingular")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If Not ErrApp Is Nothing Then Throw ErrApp

        Return bFound
    End Function

    ''' <summary>
    ''' Fills a list control with one SyleNia.ListItem per hospital, each built from display text
    ''' and COD_HOSPITAL, leaving out the codes whose values appear in oExceptionList.Items. The
    ''' control is reached late-bound through Object and only needs Items.Clear and Items.Add. The
    ''' method writes its own two- or three-column SELECT instead of SqlSelect, and
    ''' ExibirPreferencia on the filter switches both the columns and the ordering. UseDB picks the
    ''' database when no Trans is given.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroHospital, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As Text.StringBuilder
        Dim ErrApp As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(string.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAISSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As SqlCommand = New SqlCommand()
                sSQL = New Text.StringBuilder
                ' The select list starts here so that an optional TOP n can sit right after
                ' SELECT, before the columns.
                sSQL.Append("SELECT	")
                If nMaxReg > 0 Then
                    sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' With ExibirPreferencia True the usage count comes back as text, and a NULL count
                ' becomes two spaces, so rows have code, count text and name in columns 0, 1 and
                ' 2. Otherwise the columns are code and name in 0 and 1, and the reads below index
                ' by these positions.
                If Not Filtro Is Nothing AndAlso Filtro.ExibirPreferencia.HasValue AndAlso Filtro.ExibirPreferencia Then
                    sSQL.Append("COD_HOSPITAL, ISNULL(CAST(CONTADOR_USO as varchar), '  '), NOME ")
                Else
                    sSQL.Append("COD_HOSPITAL, NOME ")
                End If
                ' The alias P matches the P. prefix that every condition from MontaFiltros uses.
                sSQL.Append("FROM	HOSPITAIS AS P ")
                MontaFiltros(Filtro, sSQL, oCmd, bWhere)

                ' An exception list with no items adds nothing, so a NOT IN with an empty list is
                ' never written.
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sSQL.Append(" WHERE ")
                        bWhere = True
                    Else
                        sSQL.Append(" AND ")
                    End If
                    sSQL.Append(" COD_HOSPITAL NOT IN ( ")
                    Dim sbExcecoes As New Text.StringBuilder
                    Dim oItem As SyleNia.ListItem
                    For Each oItem In oExceptionList.Items
                        If sbExcecoes.Length > 0 Then sbExcecoes.Append(",")
                        ' Each item's Value is converted with CInt before it enters the SQL text,
                        ' and a non-numeric value raises here and is reported as a list-loading
                        ' error. Example: items with values 4 and 9 give "COD_HOSPITAL NOT IN (
                        ' 4,9 )".
                        sbExcecoes.Append(CInt(oItem.Value))
                    Next
                    sSQL.Append(sbExcecoes.ToString)
                    sSQL.Append(" ) ")
                End If

                If Not Filtro Is Nothing AndAlso Filtro.ExibirPreferencia.HasValue AndAlso Filtro.ExibirPreferencia Then
                    ' ISNULL maps a missing count to 9999999, so never-used hospitals sort after
                    ' all counted ones. Example: counts 3, NULL and 1 come out as 1, 3, NULL.
                    sSQL.Append("ORDER BY ISNULL(CONTADOR_USO, 9999999) ASC ")
                Else
                    ' ORDER BY 2 refers to the second select column, which in this branch is NOME.
                    sSQL.Append("ORDER BY 2 ")
                End If

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader()

                ' Items are cleared only after ExecuteReader succeeds, so a failed query leaves
                ' the control's previous contents. A failure while rows are being read leaves the
                ' items added so far.
                oList.Items.Clear()

                Do While oDR.Read()

                    ' The display text depends on the control type. TListBox gets count, tab and
                    ' name; TComboBox gets "count - name"; any other control gets only the name.
                    ' Example: count 12 shows as "12", a tab and the name, or as "12 - " and the
                    ' name. A NULL count shows as two spaces.
                    If Not Filtro Is Nothing AndAlso Filtro.ExibirPreferencia.HasValue AndAlso Filtro.ExibirPreferencia Then
                        If TypeOf oList Is SyleNia.TListBox Then
                            oList.Items.Add(New SyleNia.ListItem(String.Format("{0}{1}{2}", oDR(1), vbTab, oDR(2)), oDR(0)))
                        ElseIf TypeOf oList Is SyleNia.TComboBox Then
                            oList.Items.Add(New SyleNia.ListItem(String.Format("{0} - {1}", oDR(1), oDR(2)), oDR(0)))
                        Else
                            oList.Items.Add(New SyleNia.ListItem(oDR(2), oDR(0)))
                        End If
                    Else
                        ' Without ExibirPreferencia, column 1 is NOME and column 0 the code.
                        oList.Items.Add(New SyleNia.ListItem(oDR(1), oDR(0)))
                    End If
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            ErrApp = New ApplicationException(string.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabHOSPITAISPlural")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If Not ErrApp Is Nothing Then Throw ErrApp
    End Sub

    ''' <summary>
    ''' Fills a list control with all matching hospitals, ordered by usage count (NULL counted as 0)
    ''' from highest to lowest, then by name. The first nQuantidadeDestaque of them are added a
    ''' second time as numbered entries. For a TComboBox it also stores in Separador how many
    ''' numbered entries were added. Rows come from its own three-column SELECT, filtered by
    ''' MontaFiltros.
    ''' </summary>
    Public Shared Sub CarregaListaRankingAK1(ByVal oList As Object, ByVal Filtro As FiltroHospital, ByVal nQuantidadeDestaque As Integer, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As Text.StringBuilder
        Dim ErrApp As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False, nCount As Integer = 0

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(string.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAISSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As SqlCommand = New SqlCommand()
                sSQL = New Text.StringBuilder
                sSQL.Append("SELECT	")
                If nMaxReg > 0 Then
                    sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sSQL.Append("COD_HOSPITAL, NOME, ISNULL( CONTADOR_USO, 0) ")
                sSQL.Append("FROM	HOSPITAIS AS P ")
                MontaFiltros(Filtro, sSQL, oCmd, bWhere)
                ' ORDER BY 3 DESC, 2 ASC sorts by the ISNULL count, highest first, and breaks ties
                ' by name, and the numbering below follows this order. Example: (Beta, 10), (Alfa,
                ' 7) and (Gama, 7) are read as Beta, Alfa, Gama.
                sSQL.Append("ORDER BY 3 DESC, 2 ASC ")

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader()

                oList.Items.Clear()

                Do While oDR.Read()
                    ' Only the first nQuantidadeDestaque rows get a numbered entry, and a value of
                    ' 0 or less adds none and keeps nCount at 0. A numbered entry carries the
                    ' row's code as its value, so choosing it selects the same hospital as its
                    ' plain entry.
                    If nCount < nQuantidadeDestaque Then
                        nCount += 1
                        ' The text is a space, the rank padded to two digits by ToString("00") (3
                        ' becomes 03), a space and the name. Continuing the example with
                        ' nQuantidadeDestaque = 2, " 01 Beta" and " 02 Alfa" are added besides the
                        ' plain names. Ranks above 99 take three digits.
                        oList.Items.Add(New SyleNia.ListItem(String.Format(" {0} {1}", nCount.ToString("00"), oDR(1)), oDR(0)))
                    End If
                    ' Every row, numbered or not, also gets a plain entry. TrimStart strips
                    ' leading spaces from the name, so no plain entry starts with the space that
                    ' opens the numbered ones. A NULL NOME makes CStr throw, which is reported as
                    ' a list-loading error.
                    oList.Items.Add(New SyleNia.ListItem(CStr(oDR(1)).TrimStart(), oDR(0)))
                Loop
                oDR.Close()
                oDR = Nothing

                ' Sorting is switched on only after all items are in. Under a text sort that puts
                ' a space before letters and digits, the example ends as " 01 Beta", " 02 Alfa",
                ' "Alfa", "Beta", "Gama": numbered entries first in rank order, then the plain
                ' names.
                oList.Sorted = True

                ' The type-name test matches TComboBox and any class whose name ends with it.
                ' Separador then gets the count of numbered entries, or Nothing when there are
                ' none. Other TComboBox subclasses fall to the ElseIf and always get Nothing, and
                ' non-combo controls get no separator setting.
                If oList.GetType().ToString.EndsWith("TComboBox") Then
                    If nCount > 0 Then
                        DirectCast(oList, SyleNia.TComboBox).Separador = nCount
                    Else
                        DirectCast(oList, SyleNia.TComboBox).Separador = Nothing
                    End If
                ElseIf TypeOf oList Is SyleNia.TComboBox Then
                    DirectCast(oList, SyleNia.TComboBox).Separador = Nothing
                End If
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            ErrApp = New ApplicationException(string.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabHOSPITAISPlural")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If Not ErrApp Is Nothing Then Throw ErrApp
    End Sub

    ''' <summary>
    ''' Returns a DataTable of hospitals with P.ATIVO = 1, together with C.NOME AS CIDADE and B.NOME
    ''' AS BAIRRO, in one of two modes chosen by Nome. With Nome empty it ranks hospitals by how
    ''' many of their specialties appear in ESPECIALIDADES_SOCORROS for CodTS, or for CodCid10 when
    ''' CodTS is absent, applies Filtro and the optional region, and orders by that count. With Nome
    ''' filled it searches by name with LIKE only, and Filtro, CodTS, CodCid10 and CodRegiao are not
    ''' used.
    ''' </summary>
    Public Shared Function CarregaDTRankingTipoSocorro(ByVal CodTS As Integer?, CodCid10 As Integer?, CodRegiao As Integer?, ByVal Filtro As FiltroHospital, Optional ByVal Nome As String = "", Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As Text.StringBuilder
        Dim ErrApp As ApplicationException = Nothing
        Dim oDT As New DataTable
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(string.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAISSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As SqlCommand = New SqlCommand()
                sSQL = New Text.StringBuilder
                sSQL.Append("SELECT	")
                sSQL.Append(" P.COD_HOSPITAL ")
                sSQL.Append(" ,P.NOME ")
                ' The RANKING column exists only in ranking mode. The name search returns
                ' COD_HOSPITAL, NOME, CIDADE and BAIRRO, which is why the ORDER BY below differs
                ' between the modes.
                If Nome = String.Empty Then
                    ' COUNT(E.COD_ESPECIALIDADE) ignores the NULLs produced by the LEFT JOIN, so a
                    ' hospital with no matching specialty still appears, with RANKING 0. With
                    ' neither code given, RANKING is the constant 0 and the order falls back to
                    ' the name.
                    If CodTS.HasValue Or CodCid10.HasValue Then
                        sSQL.Append(" ,COUNT(E.COD_ESPECIALIDADE) AS RANKING ")
                    Else
                        sSQL.Append(" ,0 AS RANKING ")
                    End If
                End If

                sSQL.Append(" ,C.NOME AS CIDADE ")
                sSQL.Append(" ,B.NOME AS BAIRRO ")
                sSQL.Append("FROM	HOSPITAIS AS P ")
                ' The INNER JOINs drop any hospital whose COD_BAIRRO has no BAIRROS row, or whose
                ' bairro has no CIDADES row. They also put "BAIRROS B" and "CIDADES C" into the
                ' builder, which MontaFiltros looks for: with them present, a CodCidade or
                ' CodEstado filter is written against B or C directly instead of through a
                ' subquery.
                sSQL.Append(" INNER JOIN BAIRROS B    ON P.COD_BAIRRO = B.COD_BAIRRO ")
                sSQL.Append(" INNER JOIN CIDADES C    ON B.COD_CIDADE = C.COD_CIDADE ")
                If Nome = String.Empty Then
                    ' The specialty conditions sit in the ON clause, not in WHERE, so they limit
                    ' which specialties are counted without removing hospitals that have none.
                    sSQL.Append(" LEFT OUTER JOIN HOSPITAIS_ESPECIALIDADES E    ON  P.COD_HOSPITAL = E.COD_HOSPITAL AND ")
                    sSQL.Append("     E.COD_ESPECIALIDADE IN ( ")
                    sSQL.Append("     SELECT  COD_ESPECIALIDADE ")
                    sSQL.Append("     FROM    ESPECIALIDADES_SOCORROS S ")
                    ' CodTS wins when both codes are given, and CodCid10 is used only when CodTS
                    ' is absent. With neither code, the subquery has no WHERE and every specialty
                    ' listed in ESPECIALIDADES_SOCORROS can join.
                    If CodTS.HasValue Then
                        sSQL.Append(" WHERE COD_TS = @CodTS ")
                        oCmd.Parameters.AddWithValue("@CodTS", CodTS.Value)
                    ElseIf CodCid10.HasValue Then
                        sSQL.Append(" WHERE COD_CID10 = @CodCid10 ")
                        oCmd.Parameters.AddWithValue("@CodCid10", CodCid10.Value)
                    End If
                    sSQL.Append(" ) ")
                    ' MontaFiltros runs after the joins, with bWhere still False, so its first
                    ' condition opens the WHERE clause that follows the ON clause.
                    MontaFiltros(Filtro, sSQL, oCmd, bWhere)
                    ' CodRegiao keeps only hospitals that HOSPITAIS_REGIOES lists for that region,
                    ' and is appended after the filter's own conditions.
                    If CodRegiao.HasValue Then
                        If Not bWhere Then
                            sSQL.Append(" WHERE ")
                            bWhere = True
                        Else
                            sSQL.Append(" AND ")
                        End If
                        sSQL.Append("  P.COD_HOSPITAL IN ( SELECT R.COD_HOSPITAL FROM HOSPITAIS_REGIOES AS R WHERE R.COD_REGIAO = @CodRegiao ) ")
                        oCmd.Parameters.AddWithValue("@CodRegiao", CodRegiao.Value)
                    End If
                ElseIf Nome <> String.Empty Then        'Overload com parâmetro Nome serve somente para carregar o TComboBox, pesquisando o Hospital
                    If Not bWhere Then
                        sSQL.Append(" WHERE ")
                        bWhere = True
                    Else
                        sSQL.Append(" AND ")
                    End If
                    ' Nome is passed to LIKE exactly as given, so partial matches need wildcard
                    ' characters inside Nome itself.
                    sSQL.Append("	P.NOME LIKE @Nome ")
                    oCmd.Parameters.AddWithValue("@Nome", Nome)
                End If
                ' Both modes end up here. ATIVO = 1 is joined with AND to the conditions already
                ' written, or opens the WHERE clause when there are none.
                If Not bWhere Then
                    sSQL.Append(" WHERE ")
                    bWhere = True
                Else
                    sSQL.Append(" AND ")
                End If
                sSQL.Append(" P.ATIVO = 1 ")
                ' GROUP BY lists every non-aggregated column so that COUNT works per hospital. In
                ' name mode there is no aggregate, and the grouping only merges identical rows.
                sSQL.Append(" GROUP BY P.COD_HOSPITAL, P.NOME, C.NOME, B.NOME ")
                If Nome <> String.Empty Then
                    sSQL.Append("ORDER BY  2 ASC ")
                Else
                    ' In ranking mode column 3 is RANKING. In name mode column 3 would be CIDADE,
                    ' so that mode orders by name alone.
                    sSQL.Append("ORDER BY 3 DESC, 2 ASC ")
                End If
                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then oCmd.Transaction = Trans

                ' The adapter fills oDT with one column per select item, using the command and
                ' transaction set above, and is disposed right after.
                Dim oDA As New SqlClient.SqlDataAdapter(oCmd)

                oDA.Fill(oDT)
                oDA.Dispose()
            End Using
        Catch ex As Exception
            ' There is no reader to close here. The error is kept until the connection has been
            ' released.
            ErrApp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabHOSPITAISPlural")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(oConn)

        If Not ErrApp Is Nothing Then Throw ErrApp
        Return oDT
    End Function

    ''' <summary>
    ''' Appends to sb one condition for each FiltroHospital field that has a value or a non-empty
    ''' string, and adds the matching named parameter to oCmd. bWhere carries the clause state in
    ''' and out: the first condition written gets WHERE, later ones get AND, and the caller reads
    ''' the flag back to keep appending the same way. A Nothing filter writes nothing and leaves
    ''' bWhere unchanged. Every column is addressed through the alias P, so the caller's FROM must
    ''' name HOSPITAIS as P.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroHospital, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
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
            If Filtro.CodHospital.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_HOSPITAL = @CodHospital ")
                oCmd.Parameters.AddWithValue("@CodHospital", Filtro.CodHospital.Value)
            End If
            If Filtro.CodHospitalI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_HOSPITAL >= @CodHospitalI ")
                oCmd.Parameters.AddWithValue("@CodHospitalI", Filtro.CodHospitalI.Value)
            End If
            If Filtro.CodHospitalF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_HOSPITAL <= @CodHospitalF ")
                oCmd.Parameters.AddWithValue("@CodHospitalF", Filtro.CodHospitalF.Value)
            End If
            If Filtro.CodInfoHospital.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_INFO_HOSPITAL = @CodInfoHospital ")
                oCmd.Parameters.AddWithValue("@CodInfoHospital", Filtro.CodInfoHospital.Value)
            End If
            If Filtro.CodInfoHospitalI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_INFO_HOSPITAL >= @CodInfoHospitalI ")
                oCmd.Parameters.AddWithValue("@CodInfoHospitalI", Filtro.CodInfoHospitalI.Value)
            End If
            If Filtro.CodInfoHospitalF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_INFO_HOSPITAL <= @CodInfoHospitalF ")
                oCmd.Parameters.AddWithValue("@CodInfoHospitalF", Filtro.CodInfoHospitalF.Value)
            End If
            If Filtro.CodUsuario.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO = @CodUsuario ")
                oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
            End If
            If Filtro.CodUsuarioI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
                oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
            End If
            If Filtro.CodUsuarioF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
                oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
            End If
            If Filtro.Contador.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CONTADOR_USO = @Contador ")
                oCmd.Parameters.AddWithValue("@Contador", Filtro.Contador.Value)
            End If
            If Filtro.ContadorI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CONTADOR_USO >= @ContadorI ")
                oCmd.Parameters.AddWithValue("@ContadorI", Filtro.ContadorI.Value)
            End If
            If Filtro.ContadorF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CONTADOR_USO <= @ContadorF ")
                oCmd.Parameters.AddWithValue("@ContadorF", Filtro.ContadorF.Value)
            End If
            ' String fields are tested with <> String.Empty, which in Visual Basic is False for
            ' both Nothing and "", so either value skips the condition. They are matched with LIKE
            ' using the value as given, and the caller supplies any wildcards.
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
            If Filtro.Leitos.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.LEITOS = @Leitos ")
                oCmd.Parameters.AddWithValue("@Leitos", Filtro.Leitos.Value)
            End If
            If Filtro.LeitosI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.LEITOS >= @LeitosI ")
                oCmd.Parameters.AddWithValue("@LeitosI", Filtro.LeitosI.Value)
            End If
            If Filtro.LeitosF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.LEITOS <= @LeitosF ")
                oCmd.Parameters.AddWithValue("@LeitosF", Filtro.LeitosF.Value)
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
            If Filtro.Referencia <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.REFERENCIA LIKE @Referencia ")
                oCmd.Parameters.AddWithValue("@Referencia", Filtro.Referencia)
            End If
            If Filtro.Sigla <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SIGLA LIKE @Sigla ")
                oCmd.Parameters.AddWithValue("@Sigla", Filtro.Sigla)
            End If
            If Filtro.TipoHospital.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_HOSPITAL = @TipoHospital ")
                oCmd.Parameters.AddWithValue("@TipoHospital", Filtro.TipoHospital.Value)
            End If
            If Filtro.TipoHospitalI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_HOSPITAL >= @TipoHospitalI ")
                oCmd.Parameters.AddWithValue("@TipoHospitalI", Filtro.TipoHospitalI.Value)
            End If
            If Filtro.TipoHospitalF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_HOSPITAL <= @TipoHospitalF ")
                oCmd.Parameters.AddWithValue("@TipoHospitalF", Filtro.TipoHospitalF.Value)
            End If
            If Filtro.VagasEmergencia.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.VAGAS_EMERGENCIA = @VagasEmergencia ")
                oCmd.Parameters.AddWithValue("@VagasEmergencia", Filtro.VagasEmergencia.Value)
            End If
            If Filtro.VagasEmergenciaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.VAGAS_EMERGENCIA >= @VagasEmergenciaI ")
                oCmd.Parameters.AddWithValue("@VagasEmergenciaI", Filtro.VagasEmergenciaI.Value)
            End If
            If Filtro.VagasEmergenciaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.VAGAS_EMERGENCIA <= @VagasEmergenciaF ")
                oCmd.Parameters.AddWithValue("@VagasEmergenciaF", Filtro.VagasEmergenciaF.Value)
            End If
            If Filtro.InfoGPS.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' True writes "IS NOT NULL" and False writes "IS  NULL", splitting hospitals by
                ' whether INFO_GPS holds a value.
                sb.AppendFormat(" P.INFO_GPS IS {0} NULL  ", IIf(Filtro.InfoGPS.Value, "NOT", ""))
            End If
            ' The place filters are used only when CodBairro is absent, and they exclude each
            ' other: CodCidade if set, otherwise CodEstado, otherwise CodPais, so at most one of
            ' them is written.
            If Not Filtro.CodBairro.HasValue Then
                If Filtro.CodCidade.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' The builder text is searched for a BAIRROS join with alias B, such as the
                    ' one CarregaDTRankingTipoSocorro writes. When found, the city test uses that
                    ' alias; otherwise it goes through a subquery on BAIRROS B1.
                    If (sb.ToString.Contains("BAIRROS AS B") Or sb.ToString.Contains("BAIRROS B")) = True Then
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
                    ' For a state, the search starts at the closest join. A CIDADES C join is
                    ' tested directly, a BAIRROS B join goes through a CIDADES subquery, and with
                    ' neither the bairro code is matched through CIDADES and BAIRROS.
                    If (sb.ToString.Contains("CIDADES AS C") Or sb.ToString.Contains("CIDADES C")) = True Then
                        sb.Append("	C.COD_ESTADO = @CodEstado ")
                    ElseIf (sb.ToString.Contains("BAIRROS AS B") Or sb.ToString.Contains("BAIRROS B")) = True Then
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
                    ' For a country, the same search starts at ESTADOS E, then CIDADES C, then
                    ' BAIRROS B. It falls back to a subquery that joins BAIRROS, CIDADES and
                    ' ESTADOS.
                    If (sb.ToString.Contains("ESTADOS AS E") Or sb.ToString.Contains("ESTADOS E")) = True Then
                        sb.Append("	E.COD_PAIS = @CodPais ")
                    ElseIf (sb.ToString.Contains("CIDADES AS C") Or sb.ToString.Contains("CIDADES C")) = True Then
                        sb.Append("	C.COD_ESTADO IN ( SELECT COD_ESTADO FROM ESTADOS WHERE COD_PAIS = @CodPais ) ")
                    ElseIf (sb.ToString.Contains("BAIRROS AS B") Or sb.ToString.Contains("BAIRROS B")) = True Then
                        sb.Append("	B.COD_CIDADE IN ( ")
                        sb.Append("     SELECT CIDADE.COD_CIDADE ")
                        sb.Append("     FROM CIDADES ")
                        sb.Append("         INNER JOIN ESTADOS ON CIDADE.COD_ESTADO = CIDADE.COD_ESTADO ")
                        sb.Append("     WHERE ESTADO.COD_PAIS = @CodPais ) ")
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
            If Filtro.CodChamado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Keeps hospitals referenced by at least one LOCAIS row with that COD_CHAMADO.
                sb.Append("	P.COD_HOSPITAL IN (SELECT COD_HOSPITAL FROM LOCAIS WHERE COD_CHAMADO = @CodChamado) ")
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            End If
            ' Cnes is checked with IsNullOrEmpty, which gives the same result for Nothing and ""
            ' as the <> String.Empty tests above.
            If Not String.IsNullOrEmpty(Filtro.Cnes) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CNES LIKE @CNES ")
                oCmd.Parameters.AddWithValue("@CNES", Filtro.Cnes)
            End If
            If Filtro.CodEspecialidade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' Keeps hospitals that have that specialty in HOSPITAIS_ESPECIALIDADES. The
                ' parameter here is named @COD_ESPECIALIDADE.
                sb.Append("	P.COD_HOSPITAL IN (SELECT COD_HOSPITAL FROM HOSPITAIS_ESPECIALIDADES WHERE COD_ESPECIALIDADE = @COD_ESPECIALIDADE) ")
                oCmd.Parameters.AddWithValue("@COD_ESPECIALIDADE", Filtro.CodEspecialidade.Value)
            End If
            If Filtro.CodSituacao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The parentheses keep the OR inside this condition. AND binds tighter than OR, so
                ' without them the OR branch would stand apart from every earlier condition and
                ' let back rows the other filters removed.
                sb.Append(" (")
                sb.Append("	P.COD_INFO_HOSPITAL IN (SELECT H.COD_INFO_HOSPITAL FROM INFO_HOSPITAIS H WHERE H.COD_INFO_HOSPITAL = P.COD_INFO_HOSPITAL AND H.SITUACAO = @COD_SITUACAO) ")
                ' For NaoAvaliado, hospitals with no COD_INFO_HOSPITAL also pass, besides those
                ' whose INFO_HOSPITAIS row has that situation.
                If Filtro.CodSituacao.Value = eSituacaoHospitais.NaoAvaliado Then
                    sb.Append(" or P.COD_INFO_HOSPITAL IS NULL ")
                End If
                sb.Append(" ) ")
                oCmd.Parameters.AddWithValue("@COD_SITUACAO", Filtro.CodSituacao.Value)
            End If
            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Keeps rows whose TSTAMP, cast to INT as in SqlSelect, is greater than the given
                ' value.
                sb.AppendFormat(" CAST(P.[TSTAMP] AS INT) > {0} ", Filtro.Timestamp.Value)
            End If
            If Filtro.CodRegiao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("  P.COD_HOSPITAL IN ( SELECT R.COD_HOSPITAL FROM HOSPITAIS_REGIOES AS R WHERE R.COD_REGIAO = @CodRegiao ) ")
                oCmd.Parameters.AddWithValue("@CodRegiao", Filtro.CodRegiao.Value)
            End If
            If Filtro.AssociadoTorvilia.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' AssociadoTorvilia False turns the test into NOT IN, keeping hospitals absent from
                ' TORVILIA_ES.
                If Not Filtro.AssociadoTorvilia Then sb.Append(" NOT ")
                sb.Append(" P.COD_HOSPITAL IN (SELECT DISTINCT COD_HOSPITAL FROM TORVILIA_ES) ")
            End If
            ' The Any check skips an empty list, so "IN (  )" is never written. Codes are joined
            ' with ", ", so a list of 3 and 8 gives "P.COD_HOSPITAL IN ( 3, 8 )".
            If Not Filtro.ListaCodHospital Is Nothing AndAlso Filtro.ListaCodHospital.Any Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(String.Format(" P.COD_HOSPITAL IN ( {0} ) ", String.Join(", ", Filtro.ListaCodHospital)))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the column list that CarregaDR reads by name, from HOSPITAIS with alias P and with
    ''' no WHERE or ORDER BY, so callers can append either a fixed key condition or MontaFiltros
    ''' output. A column added here must also be handled in CarregaDR, and the reverse holds too,
    ''' because the reader throws when asked for a column name the query does not return.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New Text.StringBuilder

        ' This single SELECT keyword is what CarregaArray's Replace turns into SELECT TOP n.
        sb.Append("SELECT ")
        sb.Append("  P.ATIVO ")
        sb.Append(", P.COD_BAIRRO ")
        sb.Append("	,P.COD_HOSPITAL ")
        sb.Append("	,P.COD_INFO_HOSPITAL ")
        sb.Append("	,P.COD_USUARIO ")
        sb.Append("	,P.CONTADOR_USO ")
        sb.Append("	,P.EMAILS ")
        sb.Append("	,P.ENDERECO ")
        sb.Append("	,P.HORA_FIM ")
        sb.Append("	,P.HORA_INICIO ")
        sb.Append("	,P.LEITOS ")
        sb.Append("	,P.NOME ")
        sb.Append("	,P.NUMERAL ")
        sb.Append("	,P.REFERENCIA ")
        sb.Append("	,P.SIGLA ")
        sb.Append("	,P.TIPO_HOSPITAL ")
        ' TSTAMP comes back as INT. The same INT is compared by the Timestamp filter and by the
        ' concurrency check in Salva.
        sb.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("	,P.VAGAS_EMERGENCIA ")
        sb.Append("	,P.CNES ")
        sb.Append("	,P.INFO_GPS ")
        sb.Append("FROM	HOSPITAIS P ")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's backing fields, one column at a time by name. A
    ''' NULL numeric, boolean or time column becomes Nothing, and a NULL text column becomes
    ''' String.Empty. ParametrosSqlCommand does the reverse, sending String.Empty and Nothing as
    ''' NULL, so a row that is loaded and saved again keeps its NULLs.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOHospital)
        If oDR("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = oDR("ATIVO")
        Else
            obj._Ativo = Nothing
        End If
        If oDR("COD_BAIRRO") IsNot DBNull.Value Then
            obj._CodBairro = oDR("COD_BAIRRO")
        Else
            obj._CodBairro = Nothing
        End If
        If oDR("COD_HOSPITAL") IsNot DBNull.Value Then
            obj._CodHospital = oDR("COD_HOSPITAL")
        Else
            obj._CodHospital = Nothing
        End If
        If oDR("COD_INFO_HOSPITAL") IsNot DBNull.Value Then
            obj._CodInfoHospital = oDR("COD_INFO_HOSPITAL")
        Else
            obj._CodInfoHospital = Nothing
        End If
        If oDR("COD_USUARIO") IsNot DBNull.Value Then
            obj._CodUsuario = oDR("COD_USUARIO")
        Else
            obj._CodUsuario = Nothing
        End If
        If oDR("CONTADOR_USO") IsNot DBNull.Value Then
            obj._Contador = oDR("CONTADOR_USO")
        Else
            obj._Contador = Nothing
        End If
        If oDR("EMAILS") IsNot DBNull.Value Then
            obj._Emails = oDR("EMAILS")
        Else
            obj._Emails = String.Empty
        End If
        If oDR("ENDERECO") IsNot DBNull.Value Then
            obj._Endereco = oDR("ENDERECO")
        Else
            obj._Endereco = String.Empty
        End If
        If oDR("HORA_FIM") IsNot DBNull.Value Then
            obj._HoraFim = oDR("HORA_FIM")
        Else
            obj._HoraFim = Nothing
        End If
        If oDR("HORA_INICIO") IsNot DBNull.Value Then
            obj._HoraInicio = oDR("HORA_INICIO")
        Else
            obj._HoraInicio = Nothing
        End If
        If oDR("LEITOS") IsNot DBNull.Value Then
            obj._Leitos = oDR("LEITOS")
        Else
            obj._Leitos = Nothing
        End If
        If oDR("NOME") IsNot DBNull.Value Then
            obj._Nome = oDR("NOME")
        Else
            obj._Nome = String.Empty
        End If
        If oDR("NUMERAL") IsNot DBNull.Value Then
            obj._Numeral = oDR("NUMERAL")
        Else
            obj._Numeral = String.Empty
        End If
        If oDR("REFERENCIA") IsNot DBNull.Value Then
            obj._Referencia = oDR("REFERENCIA")
        Else
            obj._Referencia = String.Empty
        End If
        If oDR("SIGLA") IsNot DBNull.Value Then
            obj._Sigla = oDR("SIGLA")
        Else
            obj._Sigla = String.Empty
        End If
        If oDR("TIPO_HOSPITAL") IsNot DBNull.Value Then
            obj._TipoHospital = oDR("TIPO_HOSPITAL")
        Else
            obj._TipoHospital = Nothing
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If
        If oDR("VAGAS_EMERGENCIA") IsNot DBNull.Value Then
            obj._VagasEmergencia = oDR("VAGAS_EMERGENCIA")
        Else
            obj._VagasEmergencia = Nothing
        End If
        If oDR("CNES") IsNot DBNull.Value Then
            obj._Cnes = oDR("CNES")
        Else
            obj._Cnes = String.Empty
        End If
        If oDR("INFO_GPS") IsNot DBNull.Value Then
            ' INFO_GPS is turned into a BOInfoGPS by Deserialize. ParametrosSqlCommand and
            ' UpdateGPS write it with Serialize, so the two must stay in step.
            obj._InfoGPS = BOInfoGPS.Deserialize(oDR("INFO_GPS"))
        Else
            obj._InfoGPS = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns a DataTable of distinct HOSPITAIS rows matching the filter, ordered by COD_HOSPITAL,
    ''' which is column 2 of its list. Its columns differ from SqlSelect: there is no COD_USUARIO,
    ''' CNES or INFO_GPS, so these rows cannot be fed to CarregaDR. With nMaxReg above 0, TOP n
    ''' follows DISTINCT and limits the distinct rows.
    ''' </summary>
    Public Overloads Shared Function CarregaDT(ByVal Filtro As FiltroHospital, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As DataTable
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As Text.StringBuilder
        Dim ErrApp As ApplicationException = Nothing
        Dim oDT = New DataTable
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(string.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAISSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As SqlCommand = New SqlCommand()
                sSQL = New Text.StringBuilder
                sSQL.Append("SELECT DISTINCT ")
                If nMaxReg > 0 Then
                    sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' Columns are written without the P. prefix, but the FROM still names the alias P,
                ' which the filter conditions need.
                sSQL.Append("  COD_BAIRRO ")
                sSQL.Append("	,COD_HOSPITAL ")
                sSQL.Append("	,COD_INFO_HOSPITAL ")
                sSQL.Append("	,CONTADOR_USO ")
                sSQL.Append("	,EMAILS ")
                sSQL.Append("	,ENDERECO ")
                sSQL.Append("	,HORA_FIM ")
                sSQL.Append("	,HORA_INICIO ")
                sSQL.Append("	,LEITOS ")
                sSQL.Append("	,NOME ")
                sSQL.Append("	,NUMERAL ")
                sSQL.Append("	,REFERENCIA ")
                sSQL.Append("	,SIGLA ")
                sSQL.Append("	,TIPO_HOSPITAL ")
                sSQL.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
                sSQL.Append("	,VAGAS_EMERGENCIA ")
                sSQL.Append("	,ATIVO ")
                sSQL.Append(" FROM HOSPITAIS P ")
                MontaFiltros(Filtro, sSQL, oCmd, bWhere)
                sSQL.Append("ORDER BY 2 ")

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then oCmd.Transaction = Trans

                ' oDT is created again here, so the returned table holds only what this fill
                ' produced.
                oDT = New DataTable
                Dim oDA As New SqlClient.SqlDataAdapter(oCmd)
                oDA.Fill(oDT)
                oDA.Dispose()
            End Using
        Catch ex As Exception
            ErrApp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabHOSPITAISPlural")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If Not ErrApp Is Nothing Then Throw ErrApp

        Return oDT
    End Function

    ''' <summary>
    ''' Writes obj to HOSPITAIS and mirrors the same values into the history table named from
    ''' DBControl.UserDW, inside one transaction, either its own or the caller's. It inserts when
    ''' obj has no code or when SaveAs is set; otherwise it updates under the TSTAMP check. After a
    ''' plain insert obj receives the new identity, and after any save without SaveAs it receives
    ''' the stored TSTAMP. A rejected or failed save throws an ApplicationException.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOHospital, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As Text.StringBuilder
        Dim ErrApp As ApplicationException = Nothing
        Dim bExternalTransaction, bInsert As Boolean

        If Trans Is Nothing Then
            bExternalTransaction = False
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAISSingular")), ex)
            End Try
        Else
            ' bExternalTransaction is True when the transaction came from the caller. In that case
            ' this method never commits, rolls back or releases the connection.
            bExternalTransaction = True
            oConn = Trans.Connection
        End If

        Try
            ' The transaction starts inside the Try, so a failure to begin is wrapped like any
            ' other error and Finally still releases the connection.
            If Not bExternalTransaction Then Trans = oConn.BeginTransaction

            '----------------------------------------------------------------------------
            '                      INICIO DO BLOCO DA TRANSACAO
            '----------------------------------------------------------------------------
            Using oCmd As SqlCommand = New SqlCommand

                oCmd.Connection = oConn
                ' Every statement below runs through this one command, so the main write, the
                ' identity read, the history write and the stamp read share the transaction.
                oCmd.Transaction = Trans

                ' Esse comando evita o erro, ao usar DTC + LinkedServer: New transaction is not allowed because there are other threads running in the session.
                If DBControl.UtilizarLinkServer Then
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If

                sSQL = New Text.StringBuilder
                ' TABELA_DW is the table name used inside the history database, and it equals the
                ' main table's name.
                Const TABELA_DW = "HOSPITAIS"
                Dim TABELA_DW_FULL As String

                With oCmd
                    ' And binds tighter than Or, so this reads as (no code) Or (SaveAs And has
                    ' code). Example: code 15 with SaveAs False updates row 15; code 15 with
                    ' SaveAs True inserts a row given code 15; no code inserts and receives a new
                    ' identity.
                    If obj._CodHospital Is Nothing Or obj.SaveAs And obj._CodHospital IsNot Nothing Then
                        bInsert = True
                        sSQL.Append("INSERT INTO HOSPITAIS( ")
                        sSQL.Append("	COD_BAIRRO ")
                        sSQL.Append("	,COD_INFO_HOSPITAL ")
                        sSQL.Append("	,COD_USUARIO ")
                        sSQL.Append("	,CONTADOR_USO ")
                        sSQL.Append("	,EMAILS ")
                        sSQL.Append("	,ENDERECO ")
                        sSQL.Append("	,HORA_FIM ")
                        sSQL.Append("	,HORA_INICIO ")
                        sSQL.Append("	,LEITOS ")
                        sSQL.Append("	,NOME ")
                        sSQL.Append("	,NUMERAL ")
                        sSQL.Append("	,REFERENCIA ")
                        sSQL.Append("	,SIGLA ")
                        sSQL.Append("	,TIPO_HOSPITAL ")
                        sSQL.Append("	,VAGAS_EMERGENCIA ")
                        sSQL.Append("	,ATIVO ")
                        sSQL.Append("	,CNES ")
                        sSQL.Append("	,INFO_GPS ")
                        sSQL.Append(") VALUES ( ")
                        sSQL.Append("	@COD_BAIRRO ")
                        sSQL.Append("	,@COD_INFO_HOSPITAL ")
                        sSQL.Append("	,@COD_USUARIO ")
                        sSQL.Append("	,@CONTADOR_USO ")
                        sSQL.Append("	,@EMAILS ")
                        sSQL.Append("	,@ENDERECO ")
                        sSQL.Append("	,@HORA_FIM ")
                        sSQL.Append("	,@HORA_INICIO ")
                        sSQL.Append("	,@LEITOS ")
                        sSQL.Append("	,@NOME ")
                        sSQL.Append("	,@NUMERAL ")
                        sSQL.Append("	,@REFERENCIA ")
                        sSQL.Append("	,@SIGLA ")
                        sSQL.Append("	,@TIPO_HOSPITAL ")
                        sSQL.Append("	,@VAGAS_EMERGENCIA ")
                        sSQL.Append("	,@ATIVO ")
                        sSQL.Append("	,@CNES ")
                        sSQL.Append("	,@INFO_GPS ")
                        sSQL.Append(") ")
                        ' With SaveAs and a code, bInsert is set back to False so the code
                        ' already in obj is kept and @@IDENTITY is not read. The history step
                        ' below then takes its UPDATE branch. With no code SaveAs stays a plain
                        ' insert.
                        If obj.SaveAs AndAlso obj._CodHospital.HasValue Then
                            bInsert = False
                            ' Only the column list contains ",COD_INFO_HOSPITAL", while the VALUES
                            ' part reads ",@COD_INFO_HOSPITAL". Each Replace therefore hits one
                            ' place, and COD_HOSPITAL lands in matching positions of both lists.
                            sSQL.Replace(",COD_INFO_HOSPITAL", ",COD_INFO_HOSPITAL ,COD_HOSPITAL ")
                            sSQL.Replace(",@COD_INFO_HOSPITAL", ",@COD_INFO_HOSPITAL ,@COD_HOSPITAL ")
                        End If
                    Else
                        'UPDATE, sem SaveAs:
                        sSQL.Append("UPDATE HOSPITAIS SET ")
                        sSQL.Append("	COD_BAIRRO = @COD_BAIRRO ")
                        sSQL.Append("	,COD_INFO_HOSPITAL = @COD_INFO_HOSPITAL ")
                        sSQL.Append("	,COD_USUARIO = @COD_USUARIO ")
                        sSQL.Append("	,CONTADOR_USO = @CONTADOR_USO ")
                        sSQL.Append("	,EMAILS = @EMAILS ")
                        sSQL.Append("	,ENDERECO = @ENDERECO ")
                        sSQL.Append("	,HORA_FIM = @HORA_FIM ")
                        sSQL.Append("	,HORA_INICIO = @HORA_INICIO ")
                        sSQL.Append("	,LEITOS = @LEITOS ")
                        sSQL.Append("	,NOME = @NOME ")
                        sSQL.Append("	,NUMERAL = @NUMERAL ")
                        sSQL.Append("	,REFERENCIA = @REFERENCIA ")
                        sSQL.Append("	,SIGLA = @SIGLA ")
                        sSQL.Append("	,TIPO_HOSPITAL = @TIPO_HOSPITAL ")
                        sSQL.Append("	,VAGAS_EMERGENCIA = @VAGAS_EMERGENCIA ")
                        sSQL.Append("	,ATIVO = @ATIVO ")
                        sSQL.Append("	,CNES = @CNES ")
                        sSQL.Append("	,INFO_GPS = @INFO_GPS ")
                        sSQL.Append("WHERE	COD_HOSPITAL = @COD_HOSPITAL ")
                        ' This is the optimistic concurrency check. The row is updated only if its
                        ' TSTAMP still equals the value read when obj was loaded, which arrives
                        ' here as INT and is compared with the row's stamp cast to INT. A change by anyone else in between leaves
                        ' 0 rows affected, which is reported below as WDadoAlteradoM.
                        sSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        ' This branch needs obj._Tstamp from an earlier load or save. A Nothing
                        ' value leaves @TSTAMP without a value, and the statement fails.
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' ParametrosSqlCommand adds @COD_HOSPITAL only when obj has a code, which
                    ' covers the UPDATE and the SaveAs INSERT. A plain INSERT never refers to it.
                    ParametrosSqlCommand(oCmd, obj)
                    .CommandText = sSQL.ToString
                    If .ExecuteNonQuery = 0 Then
                        ErrApp = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabHOSPITAISSingular")))
                        ' With the caller's transaction nothing is rolled back here, and the
                        ' caller decides after receiving the exception.
                        If Not bExternalTransaction Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try leaves through Finally without throwing. The error kept in
                        ' ErrApp is thrown at the end of the method, after the connection is
                        ' released, and Cache is not cleared on this path.
                        Exit Try
                    End If
                End With

                ' Obtém o nome da tabela de historico
                If DBControl.UtilizarLinkServer Then
                    ' With a linked server the history table is reached by a four-part name:
                    ' SAPH_Historico as the server, then the value of DBControl.UserDW, dbo and
                    ' HOSPITAIS. Without one, a three-part name with UserDW in the database
                    ' position is used on the same server.
                    TABELA_DW_FULL = String.Format("SAPH_Historico.{0}.dbo." & TABELA_DW, DBControl.UserDW)
                Else
                    TABELA_DW_FULL = String.Format("{0}.dbo." & TABELA_DW, DBControl.UserDW)
                End If
                sSQL = New Text.StringBuilder
                If bInsert Then
                    ' Parameters are cleared because SELECT @@IDENTITY takes none. They are
                    ' rebuilt below by ParametrosSqlCommand, this time with @COD_HOSPITAL, since
                    ' obj will then hold its new code.
                    oCmd.Parameters.Clear()
                    ' @@IDENTITY returns the last identity value created in this session, here by
                    ' the INSERT just run on the same command and transaction.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    ' The new code is stored in obj before the history step, because
                    ' ParametrosSqlCommand reads it from there.
                    obj._CodHospital = CInt(oCmd.ExecuteScalar)
                    ' Prepara Insert na tabela de DWhere
                    sSQL.Append(String.Format("INSERT INTO {0}(COD_BAIRRO, COD_HOSPITAL, COD_USUARIO, CONTADOR_USO, EMAILS, ENDERECO, HORA_FIM, HORA_INICIO, LEITOS, NOME, NUMERAL, REFERENCIA, SIGLA, TIPO_HOSPITAL, VAGAS_EMERGENCIA, ATIVO, CNES, INFO_GPS ", _
                      TABELA_DW_FULL))
                    ' The history INSERT lists COD_HOSPITAL explicitly, so the history row gets
                    ' the same code as the main row. COD_INFO_HOSPITAL is not stored there.
                    sSQL.Append(") VALUES ( ")
                    sSQL.Append("	@COD_BAIRRO ")
                    sSQL.Append("	,@COD_HOSPITAL ")
                    sSQL.Append("	,@COD_USUARIO ")
                    sSQL.Append("	,@CONTADOR_USO ")
                    sSQL.Append("	,@EMAILS ")
                    sSQL.Append("	,@ENDERECO ")
                    sSQL.Append("	,@HORA_FIM ")
                    sSQL.Append("	,@HORA_INICIO ")
                    sSQL.Append("	,@LEITOS ")
                    sSQL.Append("	,@NOME ")
                    sSQL.Append("	,@NUMERAL ")
                    sSQL.Append("	,@REFERENCIA ")
                    sSQL.Append("	,@SIGLA ")
                    sSQL.Append("	,@TIPO_HOSPITAL ")
                    sSQL.Append("	,@VAGAS_EMERGENCIA ")
                    sSQL.Append("	,@ATIVO ")
                    sSQL.Append("	,@CNES ")
                    sSQL.Append("	,@INFO_GPS ")
                    sSQL.Append(") ")
                Else
                    ' The history UPDATE has no TSTAMP test and no COD_INFO_HOSPITAL column, and
                    ' it matches on the code alone.
                    oCmd.Parameters.Clear()
                    sSQL.Append(String.Format("UPDATE {0} SET ", TABELA_DW_FULL))
                    sSQL.Append("	COD_BAIRRO = @COD_BAIRRO ")
                    sSQL.Append("	,COD_USUARIO = @COD_USUARIO ")
                    sSQL.Append("	,CONTADOR_USO = @CONTADOR_USO ")
                    sSQL.Append("	,EMAILS = @EMAILS ")
                    sSQL.Append("	,ENDERECO = @ENDERECO ")
                    sSQL.Append("	,HORA_FIM = @HORA_FIM ")
                    sSQL.Append("	,HORA_INICIO = @HORA_INICIO ")
                    sSQL.Append("	,LEITOS = @LEITOS ")
                    sSQL.Append("	,NOME = @NOME ")
                    sSQL.Append("	,NUMERAL = @NUMERAL ")
                    sSQL.Append("	,REFERENCIA = @REFERENCIA ")
                    sSQL.Append("	,SIGLA = @SIGLA ")
                    sSQL.Append("	,TIPO_HOSPITAL = @TIPO_HOSPITAL ")
                    sSQL.Append("	,VAGAS_EMERGENCIA = @VAGAS_EMERGENCIA ")
                    sSQL.Append("	,ATIVO = @ATIVO ")
                    sSQL.Append("	,CNES = @CNES ")
                    sSQL.Append("	,INFO_GPS = @INFO_GPS ")
                    sSQL.Append("WHERE	COD_HOSPITAL = @COD_HOSPITAL ")
                End If
                ' Parameters are rebuilt from obj as it is now, so after an insert @COD_HOSPITAL
                ' carries the newly read code.
                ParametrosSqlCommand(oCmd, obj)
                oCmd.CommandText = sSQL.ToString
                ' Zero rows here means the history table has no row with this code. An update or a
                ' SaveAs copy therefore needs a history row to exist already. Otherwise, when this
                ' method owns the transaction, the whole save is rolled back, main table included.
                If oCmd.ExecuteNonQuery = 0 Then
                    ErrApp = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabHOSPITAISSingular")))
                    If Not bExternalTransaction Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value. A SaveAs copy keeps its source's stamp.
                If Not obj.SaveAs Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM HOSPITAIS WHERE COD_HOSPITAL = @COD_HOSPITAL"
                    oCmd.Parameters.AddWithValue("@COD_HOSPITAL", obj._CodHospital.Value)
                    ' The stamp is read within the same transaction, so it reflects this save even
                    ' before the commit.
                    obj._Tstamp = CInt(oCmd.ExecuteScalar())
                End If
            End Using
            '----------------------------------------------------------------------------
            '                       FIM DO BLOCO DA TRANSACAO
            '----------------------------------------------------------------------------

            If Not bExternalTransaction Then
                ' The commit happens only after the main write, the history write and the stamp
                ' read have all succeeded.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Cache is reset only here, after full success. The Exit Try paths and both catch
            ' blocks skip this step.
            Cache = Nothing
        Catch ex As SqlException
            ' Duplicate-key errors get their own messages. A violation whose text names
            ' USUARIOS_HOSPITAIS_AK1 says the user is already registered in another hospital, and
            ' any other duplicate gets the WErroJaCadastradoM message built with the
            ' frmHospitaisColNOME label. Other SQL errors get the generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                If ex.Message.Contains("USUARIOS_HOSPITAIS_AK1") Then
                    ErrApp = New ApplicationException("Este usuário já está cadastrado em outro hospital!", ex)
                Else
                    ErrApp = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabHOSPITAISSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmHospitaisColNOME"))), ex)
                End If
            Else
                ErrApp = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabHOSPITAISSingular")), ex)
            End If
            If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
                ' Rollback is attempted only while the transaction still has a connection. Once
                ' the server has ended the transaction, for example under XACT_ABORT, Connection
                ' is Nothing, and Rollback would throw and hide the original error.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing here still runs Finally first, so the connection is released before the
            ' exception reaches the caller, and a failed plain insert has its code cleared.
            Throw ErrApp
        Catch ex As Exception
            ErrApp = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabHOSPITAISSingular")), ex)
            If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ErrApp
        Finally
            ' A failed plain insert leaves obj with no code and no stamp again, so a retry inserts
            ' instead of updating a row that was rolled back. A SaveAs copy keeps its code.
            If bInsert AndAlso Not obj.SaveAs AndAlso ErrApp IsNot Nothing Then obj._CodHospital = Nothing : obj._Tstamp = Nothing
            If Not bExternalTransaction Then DBControl.ReleaseDBConnection(oConn)
        End Try

        ' Reached only through Exit Try, when a write affected no rows. The exception is thrown
        ' after Finally has released the connection.
        If Not ErrApp Is Nothing Then Throw ErrApp
    End Sub

    ''' <summary>
    ''' Deletes the hospital row with obj's code and then its history row, in one transaction. The
    ''' number of deleted rows is not checked, so a code with no row completes without error. obj
    ''' must have a code: reading .Value of an empty code throws inside the Try and is reported as a
    ''' removal error. A SQL_POSSUI_DEPENDENCIAS error from the server gets the dependency message.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOHospital, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As Text.StringBuilder
        Dim ErrApp As ApplicationException = Nothing
        Dim bExternalTransaction As Boolean

        If Trans Is Nothing Then
            bExternalTransaction = False
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAISSingular")), ex)
            End Try
        Else
            bExternalTransaction = True
            oConn = Trans.Connection
        End If

        Try
            If Not bExternalTransaction Then Trans = oConn.BeginTransaction

            '----------------------------------------------------------------------------
            '                      INICIO DO BLOCO DA TRANSACAO
            '----------------------------------------------------------------------------
            Using oCmd As SqlCommand = New SqlCommand

                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                With oCmd
                    ' Esse comando evita o erro, ao usar DTC + LinkedServer: New transaction is not allowed because there are other threads running in the session.
                    If DBControl.UtilizarLinkServer Then
                        .CommandText = "SET XACT_ABORT ON"
                        .ExecuteNonQuery()
                    End If

                    sSQL = New Text.StringBuilder
                    sSQL.Append("DELETE FROM HOSPITAIS ")
                    sSQL.Append("WHERE	COD_HOSPITAL = @COD_HOSPITAL ")
                    .Parameters.AddWithValue("@COD_HOSPITAL", obj._CodHospital.Value)
                    .CommandText = sSQL.ToString
                    ' The main row is deleted first, so if that fails the history delete never
                    ' runs. With this method's own transaction, nothing from either delete is
                    ' kept.
                    .ExecuteNonQuery()

                    ' Remove da tabela de DWhere
                    sSQL = New Text.StringBuilder
                    If DBControl.UtilizarLinkServer Then
                        ' The code is an Integer formatted into the text. The history table name
                        ' is built the same way as in Salva: four-part through SAPH_Historico with
                        ' a linked server, three-part otherwise.
                        sSQL.Append(String.Format("DELETE FROM {1} WHERE COD_HOSPITAL = {0} ", obj._CodHospital.Value, String.Format("SAPH_Historico.{0}.dbo.{1}", DBControl.UserDW, "HOSPITAIS")))
                    Else
                        sSQL.Append(String.Format("DELETE FROM {1} WHERE COD_HOSPITAL = {0} ", obj._CodHospital.Value, String.Format("{0}.dbo.{1}", DBControl.UserDW, "HOSPITAIS")))
                    End If
                    .CommandText = sSQL.ToString
                    .ExecuteNonQuery()
                End With
            End Using
            '----------------------------------------------------------------------------
            '                       FIM DO BLOCO DA TRANSACAO
            '----------------------------------------------------------------------------

            If Not bExternalTransaction Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
            Cache = Nothing
        Catch ex As SqlException
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                ErrApp = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabHOSPITAISSingular")), ex)
            Else
                ErrApp = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabHOSPITAISSingular")), ex)
            End If
            If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            ErrApp = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabHOSPITAISSingular")), ex)
            If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' The connection is released after both success and failure, and only then is any stored
        ' error thrown.
        If Not bExternalTransaction Then DBControl.ReleaseDBConnection(oConn)
        If Not ErrApp Is Nothing Then Throw ErrApp
    End Sub

    ''' <summary>
    ''' Adds one to CONTADOR_USO of the given hospital, the count that the list and ranking loaders
    ''' sort by. An unknown code affects no row and raises the WNaoEncontrado message. Without Trans
    ''' it always uses eDatabases.Producao, and it touches neither the history table nor Cache.
    ''' </summary>
    Public Shared Sub IncrementaUso(ByVal CodHospital As Integer, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As Text.StringBuilder
        Dim ErrApp As ApplicationException = Nothing
        Dim bExternalTransaction As Boolean

        If Trans Is Nothing Then
            bExternalTransaction = False
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAISSingular")), ex)
            End Try
        Else
            bExternalTransaction = True
            oConn = Trans.Connection
        End If

        Try
            If Not bExternalTransaction Then Trans = oConn.BeginTransaction

            Using oCmd As SqlCommand = New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                With oCmd

                    sSQL = New Text.StringBuilder
                    sSQL.Append("UPDATE HOSPITAIS SET ")
                    ' NULL + 1 is NULL in SQL, so ISNULL turns a missing count into 1, while a
                    ' count of 5 becomes 6.
                    sSQL.Append("	CONTADOR_USO = ISNULL( CONTADOR_USO + 1, 1) ")
                    sSQL.Append("WHERE	COD_HOSPITAL = @COD_HOSPITAL ")
                    .Parameters.AddWithValue("@COD_HOSPITAL", CodHospital)

                    .CommandText = sSQL.ToString
                    ' With the caller's transaction nothing is rolled back here, but the error
                    ' still reaches the caller after Finally.
                    If .ExecuteNonQuery = 0 Then
                        ErrApp = New ApplicationException(String.Format(ML.Valor("WNaoEncontrado"), ML.Valor("TabHOSPITAISSingular")), Nothing)
                        If Not bExternalTransaction Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try runs Finally, which releases a connection this method opened,
                        ' and the stored error is thrown at the end of the method.
                        Exit Try
                    End If
                End With
            End Using
            '----------------------------------------------------------------------------
            '                       FIM DO BLOCO DA TRANSACAO
            '----------------------------------------------------------------------------

            If Not bExternalTransaction Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' Both catch blocks wrap the error, roll back a transaction this method owns and
            ' rethrow, and Finally then releases the connection.
            ErrApp = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabHOSPITAISSingular")), ex)
            If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ErrApp
        Catch ex As Exception
            ErrApp = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabHOSPITAISSingular")), ex)
            If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ErrApp
        Finally
            If Not bExternalTransaction Then DBControl.ReleaseDBConnection(oConn)
        End Try

        If Not ErrApp Is Nothing Then Throw ErrApp
    End Sub

    ''' <summary>
    ''' Serializes info with BOInfoGPS.Serialize and writes it to INFO_GPS of the LOCAIS row whose
    ''' COD_LOCAL equals Cod, in its own transaction or the caller's. The number of changed rows is
    ''' not checked, so an unknown Cod completes silently. Its error messages name the LOCAIS table,
    ''' and Cache is left as it is.
    ''' </summary>
    Public Shared Sub UpdateGPS(Cod As Integer, info As BOInfoGPS, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As Text.StringBuilder
        Dim ErrApp As ApplicationException = Nothing

        Dim bExternalTransaction As Boolean
        If Trans Is Nothing Then
            bExternalTransaction = False
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOCAISSingular")), ex)
            End Try
        Else
            bExternalTransaction = True
            oConn = Trans.Connection
        End If

        Try
            If Not bExternalTransaction Then Trans = oConn.BeginTransaction

            '----------------------------------------------------------------------------
            '                      INICIO DO BLOCO DA TRANSACAO
            '----------------------------------------------------------------------------
            Using oCmd As SqlCommand = New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                sSQL = New Text.StringBuilder
                sSQL.Append("UPDATE LOCAIS ")
                sSQL.Append(" SET INFO_GPS=@INFO_GPS ")
                sSQL.Append(" WHERE COD_LOCAL = @COD_LOCAL ")

                oCmd.Parameters.AddWithValue("@INFO_GPS", BOInfoGPS.Serialize(info))
                oCmd.Parameters.AddWithValue("@COD_LOCAL", Cod)
                oCmd.CommandText = sSQL.ToString
                oCmd.ExecuteNonQuery()
            End Using
            '----------------------------------------------------------------------------
            '                       FIM DO BLOCO DA TRANSACAO
            '----------------------------------------------------------------------------

            If Not bExternalTransaction Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' A SQL_POSSUI_DEPENDENCIAS error gets the dependency message, and any other failure
            ' gets the WErroDuranteRemocaoDo message. In both cases a transaction this method owns
            ' is rolled back first.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                ErrApp = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabLOCAISSingular")), ex)
            Else
                ErrApp = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabLOCAISSingular")), ex)
            End If
            If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            ErrApp = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabLOCAISSingular")), ex)
            If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' The connection is released after success or failure, and the stored error is thrown
        ' afterwards.
        If Not bExternalTransaction Then DBControl.ReleaseDBConnection(oConn)
        If Not ErrApp Is Nothing Then Throw ErrApp
    End Sub

#Region " Funções Auxliares "

    ''' <summary>
    ''' Adds one named parameter for each HOSPITAIS column that Salva writes, taking the values from
    ''' obj's backing fields. An empty value is sent as DBNull with an explicit SqlDbType (Bit, Int,
    ''' DateTime or VarChar), so the column is set to NULL. Because this only adds, the command's
    ''' Parameters must be cleared before reuse, as Salva does between its statements.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, obj As BOHospital)
        With oCmd
            ' Without a code there is no @COD_HOSPITAL, which the plain INSERT does not use.
            If obj._CodHospital.HasValue Then .Parameters.AddWithValue("@COD_HOSPITAL", obj._CodHospital.Value)
            If obj._Ativo.HasValue Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                ' The NULL is sent with the column's SqlDbType instead of a type inferred from the
                ' value.
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If
            If obj._CodBairro.HasValue Then
                .Parameters.AddWithValue("@COD_BAIRRO", obj._CodBairro.Value)
            Else
                .Parameters.Add("@COD_BAIRRO", SqlDbType.Int)
                .Parameters("@COD_BAIRRO").Value = DBNull.Value
            End If
            If obj._CodInfoHospital.HasValue Then
                .Parameters.AddWithValue("@COD_INFO_HOSPITAL", obj._CodInfoHospital.Value)
            Else
                .Parameters.Add("@COD_INFO_HOSPITAL", SqlDbType.Int)
                .Parameters("@COD_INFO_HOSPITAL").Value = DBNull.Value
            End If
            If obj._CodUsuario.HasValue Then
                .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
            Else
                .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
                .Parameters("@COD_USUARIO").Value = DBNull.Value
            End If
            If obj._Contador.HasValue Then
                .Parameters.AddWithValue("@CONTADOR_USO", obj._Contador.Value)
            Else
                .Parameters.Add("@CONTADOR_USO", SqlDbType.Int)
                .Parameters("@CONTADOR_USO").Value = DBNull.Value
            End If
            ' An empty string and Nothing both fail this test, so they are stored as NULL, and
            ' CarregaDR turns that NULL back into String.Empty.
            If obj._Emails <> String.Empty Then
                .Parameters.AddWithValue("@EMAILS", obj._Emails)
            Else
                .Parameters.Add("@EMAILS", SqlDbType.VarChar)
                .Parameters("@EMAILS").Value = DBNull.Value
            End If
            If obj._Endereco <> String.Empty Then
                .Parameters.AddWithValue("@ENDERECO", obj._Endereco)
            Else
                .Parameters.Add("@ENDERECO", SqlDbType.VarChar)
                .Parameters("@ENDERECO").Value = DBNull.Value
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
            If obj._Leitos.HasValue Then
                .Parameters.AddWithValue("@LEITOS", obj._Leitos.Value)
            Else
                .Parameters.Add("@LEITOS", SqlDbType.Int)
                .Parameters("@LEITOS").Value = DBNull.Value
            End If
            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If
            If obj._Numeral <> String.Empty Then
                .Parameters.AddWithValue("@NUMERAL", obj._Numeral)
            Else
                .Parameters.Add("@NUMERAL", SqlDbType.VarChar)
                .Parameters("@NUMERAL").Value = DBNull.Value
            End If
            If obj._Referencia <> String.Empty Then
                .Parameters.AddWithValue("@REFERENCIA", obj._Referencia)
            Else
                .Parameters.Add("@REFERENCIA", SqlDbType.VarChar)
                .Parameters("@REFERENCIA").Value = DBNull.Value
            End If
            If obj._Sigla <> String.Empty Then
                .Parameters.AddWithValue("@SIGLA", obj._Sigla)
            Else
                .Parameters.Add("@SIGLA", SqlDbType.VarChar)
                .Parameters("@SIGLA").Value = DBNull.Value
            End If
            If obj._TipoHospital.HasValue Then
                .Parameters.AddWithValue("@TIPO_HOSPITAL", obj._TipoHospital.Value)
            Else
                .Parameters.Add("@TIPO_HOSPITAL", SqlDbType.Int)
                .Parameters("@TIPO_HOSPITAL").Value = DBNull.Value
            End If
            If obj._VagasEmergencia.HasValue Then
                .Parameters.AddWithValue("@VAGAS_EMERGENCIA", obj._VagasEmergencia.Value)
            Else
                .Parameters.Add("@VAGAS_EMERGENCIA", SqlDbType.Int)
                .Parameters("@VAGAS_EMERGENCIA").Value = DBNull.Value
            End If
            ' IsNullOrEmpty gives the same result here as the <> String.Empty tests above.
            If Not String.IsNullOrEmpty(obj._Cnes) Then
                .Parameters.AddWithValue("@CNES", obj._Cnes)
            Else
                .Parameters.Add("@CNES", SqlDbType.VarChar)
                .Parameters("@CNES").Value = DBNull.Value
            End If
            If obj._InfoGPS IsNot Nothing Then
                ' A Nothing value is stored as NULL, which CarregaDR reads back as Nothing.
                .Parameters.AddWithValue("@INFO_GPS", BOInfoGPS.Serialize(obj._InfoGPS))
            Else
                .Parameters.Add("@INFO_GPS", SqlDbType.VarChar)
                .Parameters("@INFO_GPS").Value = DBNull.Value
            End If
        End With
    End Sub

#End Region


End Class
