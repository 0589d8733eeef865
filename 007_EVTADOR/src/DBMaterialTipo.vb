' Reads and writes rows of the MATERIAIS_TIPOS table for BOMaterialTipo objects through a BOOpcoes
' instance, which handles the connection, the transaction and the translation of errors. Every
' public method follows the same cycle. It defaults Opcoes through InicializaMAT, calls
' InicializaConnection, builds SQL in a StringBuilder and executes it through Opcoes. It then
' converts any exception with an Opcoes ExceptionIn method and calls FinalizaConnection before the
' exception reaches the caller. Reads share SqlSelect for the column list, MontaFiltros for the
' WHERE clause built from a FiltroMaterialTipo, and CarregaDR for copying a reader row onto the
' object's fields. Salva inserts or updates with an optimistic check on TSTAMP, and Remove deletes
' dependents before the row; both commit or roll back here only when the caller has not supplied
' its own transaction.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex.ML
Imports SyleNia.ext.SystemDataSqlClientExt
Imports EVTADOR.BOOpcoes

''' <summary>
''' Data-access class whose methods are all Shared. It reads and assigns the underscore-prefixed
''' fields of BOMaterialTipo directly instead of going through properties.
''' </summary>
Public Class DBMaterialTipo
    Friend BOMaterialTipo As Object

    ''' <summary>
    ''' Loads the row whose COD_MT equals CodMt into obj. obj must already be an instance, because
    ''' CarregaDR only assigns its fields. Returns True when a row was read; on False, obj keeps
    ''' whatever values it had. A database error reaches the caller as the ApplicationException
    ''' built by ExceptionInConsulta, thrown only after FinalizaConnection.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOMaterialTipo, ByVal CodMt As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean

        Dim oEX As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bFound As Boolean = False

        If (Opcoes Is Nothing) Then
            ' A missing Opcoes is replaced by a new one from InicializaMAT, so a call without
            ' options gets its own connection handling.
            Opcoes = InicializaMAT()
        End If
        ' Runs outside the Try, so an exception raised here propagates unconverted and the
        ' FinalizaConnection call below is not reached.
        Call Opcoes.InicializaConnection(Valor("TabMateriaisTiposSingular"), eGenero.Masculino)

        Try
            Dim sb As New StringBuilder
            sb.Append(SqlSelect())
            ' SqlSelect ends with its FROM clause and a trailing space, so the WHERE clause is
            ' appended directly. Only the first row returned is read.
            sb.Append("WHERE  COD_MT = @COD_MT ")

            Using oCmd As New SqlCommand
                oCmd.Parameters.AddWithValue("@COD_MT", CodMt)
                ' The parameter must already be on oCmd here, because ExecutaDataReader receives
                ' the command and the SQL text separately.
                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                If (oDR.Read) Then
                    bFound = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using

        Catch ex As Exception
            ' fecha o DataReader, se ainda estiver aberto
            DBControl.FechaDataReader(oDR)

            ' The exception is converted and stored rather than thrown here, so FinalizaConnection
            ' below runs on both the success path and the failure path before the error is raised.
            oEX = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If (Not oEX Is Nothing) Then
            Throw oEX
        End If

        Return bFound

    End Function

    ''' <summary>
    ''' Looks up a row by the combination of NOME, COD_APRESENTACAO, COD_UM and QTD, each compared
    ''' with equality. The three Nullable arguments must have values: .Value on an empty one throws
    ''' InvalidOperationException inside the Try, which ExceptionInConsulta then converts like a
    ''' database error. Only the first matching row is copied into obj, and obj is left untouched
    ''' when nothing matches.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOMaterialTipo, ByVal Nome As String, ByVal CodApresentacao As Nullable(Of Integer), ByVal CodUm As Nullable(Of Integer), ByVal Qtd As Nullable(Of Decimal), Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean

        Dim oEX As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bFound As Boolean = False

        If (Opcoes Is Nothing) Then
            Opcoes = InicializaMAT()
        End If
        Call Opcoes.InicializaConnection(Valor("TabMateriaisTiposSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlCommand
                Dim sb As New StringBuilder
                sb.Append(SqlSelect())
                sb.Append("WHERE  NOME = @NOME ")
                ' NOME is compared with = here, unlike the LIKE used for the Nome criterion in
                ' MontaFiltros, so % or _ in Nome are matched as literal characters.
                oCmd.Parameters.AddWithValue("@NOME", Nome)
                sb.Append("AND  COD_APRESENTACAO = @COD_APRESENTACAO ")
                oCmd.Parameters.AddWithValue("@COD_APRESENTACAO", CodApresentacao.Value)
                sb.Append("AND  COD_UM = @COD_UM ")
                oCmd.Parameters.AddWithValue("@COD_UM", CodUm.Value)
                sb.Append("AND  QTD = @QTD ")
                oCmd.Parameters.AddWithValue("@QTD", Qtd.Value)

                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                If (oDR.Read) Then
                    bFound = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Setting oDR to Nothing after Close means the Catch does not pass an already
                ' closed reader to FechaDataReader if the Using block fails afterwards.
                oDR = Nothing
            End Using

        Catch ex As Exception
            ' fecha o DataReader, se ainda estiver aberto
            DBControl.FechaDataReader(oDR)

            oEX = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If (Not oEX Is Nothing) Then
            Throw oEX
        End If

        Return bFound

    End Function

    ''' <summary>
    ''' Fills oList with the NOME and COD_MT of the rows that match Filtro, sorted by NOME, leaving
    ''' out every COD_MT held in oExceptionList. Both lists are late-bound Object values and must
    ''' expose an Items collection. The items of oExceptionList are read as SyleNia.ListItem, and
    ''' their Value goes into the NOT IN clause. A MaxReg above 0 caps the rows with TOP; 0 or a
    ''' negative value returns every match.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroMaterialTipo, ByVal oExceptionList As Object, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)

        Dim oEX As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If (Opcoes Is Nothing) Then
            Opcoes = InicializaMAT()
        End If
        Call Opcoes.InicializaConnection(Valor("TabMateriaisTiposSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlCommand
                Dim sb As New StringBuilder
                sb.Append("SELECT" & vbTab)
                ' With MaxReg 50, the text so far is "SELECT\tTOP 50 " and the column list
                ' follows.
                If (MaxReg > 0) Then
                    sb.AppendFormat("TOP {0} ", MaxReg.ToString)
                End If
                sb.Append("COD_MT, NOME ")

                ' The alias P is required because MontaFiltros qualifies every column it filters
                ' on with "P.".
                sb.Append("FROM" & vbTab & "MATERIAIS_TIPOS AS P ")

                ' bWhere comes back ByRef, so the exclusion clause below knows whether WHERE has
                ' already been written or whether it must open with AND.
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                ' A Nothing or empty exception list adds no clause, so no empty "NOT IN ( )" is
                ' ever produced.
                If (Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0) Then
                    If (bWhere = False) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(" COD_MT NOT IN ( ")
                    Dim lst As New Text.StringBuilder
                    Dim nExc As Integer = 0
                    For Each Item As SyleNia.ListItem In oExceptionList.Items
                        If lst.Length > 0 Then
                            lst.Append(",")
                        End If
                        ' Each item gets its own numbered parameter. With three items the clause
                        ' becomes " COD_MT NOT IN ( @EXC0,@EXC1,@EXC2 ) ". No name that
                        ' MontaFiltros adds starts with @EXC, so the two sets of parameters never
                        ' collide.
                        lst.Append("@EXC" & nExc.ToString)
                        oCmd.Parameters.AddWithValue("@EXC" & nExc.ToString, Item.Value)
                        nExc += 1
                    Next

                    sb.Append(lst.ToString)
                    sb.Append(" ) ")
                End If

                ' Sorts by the second selected column, NOME. Changing the column order at the
                ' SELECT above changes what this sorts by.
                sb.Append("ORDER BY 2 ")

                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)

                ' The list is cleared only after the query has executed, so if the query itself
                ' fails, oList keeps its previous items.
                oList.Items.Clear()
                Do While (oDR.Read)
                    ' NOME is passed as the first ListItem argument and COD_MT as the second. A
                    ' NULL NOME makes CStr throw, which is converted like any query error and
                    ' leaves oList partly filled.
                    oList.Items.Add(New SyleNia.ListItem(CStr(oDR.Item(1)), CStr(oDR.Item(0))))
                Loop
                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            ' fecha o DataReader, se ainda estiver aberto
            DBControl.FechaDataReader(oDR)

            oEX = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If (Not oEX Is Nothing) Then
            Throw oEX
        End If

    End Sub

    ''' <summary>
    ''' Returns one new BOMaterialTipo for each row that matches Filtro, in whatever order the
    ''' server returns them, because no ORDER BY is added. A Nothing Filtro selects every row. When
    ''' nothing matches, the result is a zero-length array, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialTipo, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOMaterialTipo()

        Dim oEX As ApplicationException = Nothing
        Dim obj As BOMaterialTipo
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        ' An ArrayList collects the rows because their count is known only once the reader is
        ' exhausted.
        Dim oArrayList As New ArrayList

        If (Opcoes Is Nothing) Then
            Opcoes = InicializaMAT()
        End If
        Call Opcoes.InicializaConnection(Valor("TabMateriaisTiposSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlCommand
                Dim sb As New StringBuilder

                sb.Append(SqlSelect())
                If (MaxReg > 0) Then
                    ' Replace affects every occurrence of "SELECT", and SqlSelect contains it only
                    ' once, at the start. With MaxReg 20 the query begins "SELECT TOP 20\tATIVO".
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                Do While (oDR.Read)
                    ' A new instance is created for each row. CarregaDR overwrites fields in
                    ' place, so reusing one object would fill the array with the same reference
                    ' repeated.
                    obj = New BOMaterialTipo
                    CarregaDR(oDR, obj)
                    oArrayList.Add(obj)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            ' fecha o DataReader, se ainda estiver aberto
            DBControl.FechaDataReader(oDR)

            oEX = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If (Not oEX Is Nothing) Then
            Throw oEX
        End If

        ' Passing the element type to ToArray produces a typed BOMaterialTipo() rather than an
        ' Object() that would fail the CType.
        Return CType(oArrayList.ToArray(GetType(BOMaterialTipo)), BOMaterialTipo())

    End Function

    ''' <summary>
    ''' Runs the same query as CarregaArray but returns the result as a DataTable from
    ''' ExecutaDataAdapter, with column names taken from SqlSelect. No reader is opened, so the
    ''' Catch has nothing to close. On an error the converted exception is thrown, so the empty
    ''' DataTable created at the start is never returned in that case.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialTipo, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable

        Dim oEX As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim oDT As New DataTable

        If (Opcoes Is Nothing) Then
            Opcoes = InicializaMAT()
        End If
        Call Opcoes.InicializaConnection(Valor("TabMateriaisTiposSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlCommand
                Dim sb As New StringBuilder

                sb.Append(SqlSelect())
                If (MaxReg > 0) Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                ' oDT is replaced by the table ExecutaDataAdapter returns; the New DataTable above
                ' is only the value held before the query runs.
                oDT = Opcoes.ExecutaDataAdapter(oCmd, sb.ToString)

            End Using

        Catch ex As Exception
            oEX = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If (Not oEX Is Nothing) Then
            Throw oEX
        End If

        Return oDT

    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroMaterialTipo, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

        If Not (Filtro Is Nothing) Then
            If (Filtro.Ativo.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.ATIVO = @Ativo ")
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If
            ' The exact criterion, the lower bound (suffix I) and the upper bound (suffix F) are
            ' independent and combine with AND. CodApresentacaoI = 2 with CodApresentacaoF = 5
            ' selects values 2 through 5 inclusive, and adding CodApresentacao = 3 narrows that
            ' range to 3.
            If (Filtro.CodApresentacao.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_APRESENTACAO = @CodApresentacao ")
                oCmd.Parameters.AddWithValue("@CodApresentacao", Filtro.CodApresentacao.Value)
            End If
            If (Filtro.CodApresentacaoI.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_APRESENTACAO >= @CodApresentacaoI ")
                oCmd.Parameters.AddWithValue("@CodApresentacaoI", Filtro.CodApresentacaoI.Value)
            End If
            If (Filtro.CodApresentacaoF.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_APRESENTACAO <= @CodApresentacaoF ")
                oCmd.Parameters.AddWithValue("@CodApresentacaoF", Filtro.CodApresentacaoF.Value)
            End If
            If (Filtro.CodMt.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_MT = @CodMt ")
                oCmd.Parameters.AddWithValue("@CodMt", Filtro.CodMt.Value)
            End If
            If (Filtro.CodMtI.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_MT >= @CodMtI ")
                oCmd.Parameters.AddWithValue("@CodMtI", Filtro.CodMtI.Value)
            End If
            If (Filtro.CodMtF.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_MT <= @CodMtF ")
                oCmd.Parameters.AddWithValue("@CodMtF", Filtro.CodMtF.Value)
            End If
            If (Filtro.CodUm.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_UM = @CodUm ")
                oCmd.Parameters.AddWithValue("@CodUm", Filtro.CodUm.Value)
            End If
            If (Filtro.CodUmI.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_UM >= @CodUmI ")
                oCmd.Parameters.AddWithValue("@CodUmI", Filtro.CodUmI.Value)
            End If
            If (Filtro.CodUmF.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_UM <= @CodUmF ")
                oCmd.Parameters.AddWithValue("@CodUmF", Filtro.CodUmF.Value)
            End If
            If (Filtro.CodUmPrescricao.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_UM_PRESCRICAO = @CodUmPrescricao ")
                oCmd.Parameters.AddWithValue("@CodUmPrescricao", Filtro.CodUmPrescricao.Value)
            End If
            If (Filtro.CodUmPrescricaoI.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_UM_PRESCRICAO >= @CodUmPrescricaoI ")
                oCmd.Parameters.AddWithValue("@CodUmPrescricaoI", Filtro.CodUmPrescricaoI.Value)
            End If
            If (Filtro.CodUmPrescricaoF.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_UM_PRESCRICAO <= @CodUmPrescricaoF ")
                oCmd.Parameters.AddWithValue("@CodUmPrescricaoF", Filtro.CodUmPrescricaoF.Value)
            End If
            ' String criteria are skipped when empty, and VB's <> treats Nothing as equal to
            ' String.Empty, so a Nothing Codigo is skipped too. The value is used with LIKE
            ' exactly as given, so the caller must add any % or _ wildcards; without them only the
            ' whole value matches.
            If (Filtro.Codigo <> String.Empty) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.CODIGO LIKE @Codigo ")
                oCmd.Parameters.AddWithValue("@Codigo", Filtro.Codigo)
            End If
            If (Filtro.Descricao <> String.Empty) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.DESCRICAO LIKE @Descricao ")
                oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
            End If
            If (Filtro.ExigeLote.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.EXIGE_LOTE = @ExigeLote ")
                oCmd.Parameters.AddWithValue("@ExigeLote", Filtro.ExigeLote.Value)
            End If
            If (Filtro.ExigeValidade.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.EXIGE_VALIDADE = @ExigeValidade ")
                oCmd.Parameters.AddWithValue("@ExigeValidade", Filtro.ExigeValidade.Value)
            End If
            If (Filtro.Nome <> String.Empty) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Unlike CarregaAK1, which compares NOME with =, this criterion applies LIKE, so a
                ' Nome of "ab%" matches every NOME starting with "ab".
                sb.Append("" & vbTab & "P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If
            If (Filtro.Qtd.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.QTD = @Qtd ")
                oCmd.Parameters.AddWithValue("@Qtd", Filtro.Qtd.Value)
            End If
            If (Filtro.QtdI.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.QTD >= @QtdI ")
                oCmd.Parameters.AddWithValue("@QtdI", Filtro.QtdI.Value)
            End If
            If (Filtro.QtdF.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.QTD <= @QtdF ")
                oCmd.Parameters.AddWithValue("@QtdF", Filtro.QtdF.Value)
            End If
            If (Filtro.Tipo.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.TIPO = @Tipo ")
                oCmd.Parameters.AddWithValue("@Tipo", Filtro.Tipo.Value)
            End If
            If (Filtro.TipoI.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.TIPO >= @TipoI ")
                oCmd.Parameters.AddWithValue("@TipoI", Filtro.TipoI.Value)
            End If
            If (Filtro.TipoF.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.TIPO <= @TipoF ")
                oCmd.Parameters.AddWithValue("@TipoF", Filtro.TipoF.Value)
            End If
            If (Filtro.TipoConsumo.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.TIPO_CONSUMO = @TipoConsumo ")
                oCmd.Parameters.AddWithValue("@TipoConsumo", Filtro.TipoConsumo.Value)
            End If
            If (Filtro.TipoConsumoI.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.TIPO_CONSUMO >= @TipoConsumoI ")
                oCmd.Parameters.AddWithValue("@TipoConsumoI", Filtro.TipoConsumoI.Value)
            End If
            If (Filtro.TipoConsumoF.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.TIPO_CONSUMO <= @TipoConsumoF ")
                oCmd.Parameters.AddWithValue("@TipoConsumoF", Filtro.TipoConsumoF.Value)
            End If
            If (Filtro.UsoAtendimento.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.USO_ATENDIMENTO = @UsoAtendimento ")
                oCmd.Parameters.AddWithValue("@UsoAtendimento", Filtro.UsoAtendimento.Value)
            End If
            If (Filtro.UsoPrescrito.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.USO_PRESCRITO = @UsoPrescrito ")
                oCmd.Parameters.AddWithValue("@UsoPrescrito", Filtro.UsoPrescrito.Value)
            End If
            If (Filtro.Timestamp.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Timestamp is the only criterion formatted into the SQL text instead of passed as
                ' a parameter. It keeps rows whose TSTAMP, cast to INT as in SqlSelect, is greater
                ' than the given value; with 1500, a row at 1501 is kept and a row at 1500 is not.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds the column list and FROM clause shared by Carrega, CarregaAK1, CarregaArray and
    ''' CarregaDT. CarregaDR reads every listed column by name, so removing a column here makes its
    ''' reader lookup throw, and a new column is ignored until it is mapped there. The word SELECT
    ''' appears exactly once, at the start, which the TOP replacement in CarregaArray and CarregaDT
    ''' relies on. The text ends with the alias P and a space, so WHERE conditions can follow
    ''' directly.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sb As New StringBuilder
        sb.Append("SELECT" & vbTab & "ATIVO ")
        sb.Append(vbTab & ",COD_APRESENTACAO ")
        sb.Append(vbTab & ",COD_MT ")
        sb.Append(vbTab & ",COD_UM ")
        sb.Append(vbTab & ",COD_UM_PRESCRICAO ")
        sb.Append(vbTab & ",CODIGO ")
        sb.Append(vbTab & ",DESCRICAO ")
        sb.Append(vbTab & ",EXIGE_LOTE ")
        sb.Append(vbTab & ",EXIGE_VALIDADE ")
        sb.Append(vbTab & ",NOME ")
        sb.Append(vbTab & ",QTD ")
        sb.Append(vbTab & ",TIPO ")
        sb.Append(vbTab & ",TIPO_CONSUMO ")
        ' TSTAMP is returned as INT under its own column name, so CarregaDR can read it into a
        ' Nullable(Of Integer). Salva compares it with the column cast to INT the same
        ' way.
        sb.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append(vbTab & ",USO_ATENDIMENTO ")
        sb.Append(vbTab & ",USO_PRESCRITO ")
        sb.Append(vbTab & ",FATOR_PRESCRICAO_APRESENTACAO ")
        sb.Append(vbTab & ",SEM_ETIQUETA ")

        sb.Append("FROM" & vbTab & "MATERIAIS_TIPOS P ")

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Copies the reader's current row into obj's fields. DBNull becomes an empty Nullable or, for
    ''' the three string columns CODIGO, DESCRICAO and NOME, String.Empty. Salva writes String.Empty
    ''' back as NULL, so a NULL string survives a load-and-save round trip unchanged. The reader
    ''' must already be positioned on a row by a successful Read.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOMaterialTipo)

        If Not (oDR("ATIVO") Is System.DBNull.Value) Then
            obj._Ativo = CType(oDR("ATIVO"), Nullable(Of Boolean))
        Else
            obj._Ativo = New Nullable(Of Boolean)
        End If
        If Not (oDR("COD_APRESENTACAO") Is System.DBNull.Value) Then
            obj._CodApresentacao = CType(oDR("COD_APRESENTACAO"), Nullable(Of Integer))
        Else
            obj._CodApresentacao = New Nullable(Of Integer)
        End If
        If Not (oDR("COD_MT") Is System.DBNull.Value) Then
            obj._CodMt = CType(oDR("COD_MT"), Nullable(Of Integer))
        Else
            obj._CodMt = New Nullable(Of Integer)
        End If
        If Not (oDR("COD_UM") Is System.DBNull.Value) Then
            obj._CodUm = CType(oDR("COD_UM"), Nullable(Of Integer))
        Else
            obj._CodUm = New Nullable(Of Integer)
        End If
        If Not (oDR("COD_UM_PRESCRICAO") Is System.DBNull.Value) Then
            obj._CodUmPrescricao = CType(oDR("COD_UM_PRESCRICAO"), Nullable(Of Integer))
        Else
            obj._CodUmPrescricao = New Nullable(Of Integer)
        End If
        If Not (oDR("CODIGO") Is System.DBNull.Value) Then
            obj._Codigo = CType(oDR("CODIGO"), String)
        Else
            obj._Codigo = String.Empty
        End If
        If Not (oDR("DESCRICAO") Is System.DBNull.Value) Then
            obj._Descricao = CType(oDR("DESCRICAO"), String)
        Else
            obj._Descricao = String.Empty
        End If
        If Not (oDR("EXIGE_LOTE") Is System.DBNull.Value) Then
            obj._ExigeLote = CType(oDR("EXIGE_LOTE"), Nullable(Of Boolean))
        Else
            obj._ExigeLote = New Nullable(Of Boolean)
        End If
        If Not (oDR("EXIGE_VALIDADE") Is System.DBNull.Value) Then
            obj._ExigeValidade = CType(oDR("EXIGE_VALIDADE"), Nullable(Of Boolean))
        Else
            obj._ExigeValidade = New Nullable(Of Boolean)
        End If
        If Not (oDR("NOME") Is System.DBNull.Value) Then
            obj._Nome = CType(oDR("NOME"), String)
        Else
            obj._Nome = String.Empty
        End If
        If Not (oDR("QTD") Is System.DBNull.Value) Then
            obj._Qtd = CType(oDR("QTD"), Nullable(Of Decimal))
        Else
            obj._Qtd = New Nullable(Of Decimal)
        End If
        If Not (oDR("TIPO") Is System.DBNull.Value) Then
            obj._Tipo = CType(oDR("TIPO"), Nullable(Of Integer))
        Else
            obj._Tipo = New Nullable(Of Integer)
        End If
        If Not (oDR("TIPO_CONSUMO") Is System.DBNull.Value) Then
            obj._TipoConsumo = CType(oDR("TIPO_CONSUMO"), Nullable(Of Integer))
        Else
            obj._TipoConsumo = New Nullable(Of Integer)
        End If
        ' _Tstamp is the value that Salva's UPDATE compares with the stored TSTAMP, so an object
        ' loaded here can be updated only while that row's TSTAMP is unchanged.
        If Not (oDR("TSTAMP") Is System.DBNull.Value) Then
            obj._Tstamp = CType(oDR("TSTAMP"), Nullable(Of Integer))
        Else
            obj._Tstamp = New Nullable(Of Integer)
        End If
        If Not (oDR("USO_ATENDIMENTO") Is System.DBNull.Value) Then
            obj._UsoAtendimento = CType(oDR("USO_ATENDIMENTO"), Nullable(Of Boolean))
        Else
            obj._UsoAtendimento = New Nullable(Of Boolean)
        End If
        If Not (oDR("USO_PRESCRITO") Is System.DBNull.Value) Then
            obj._UsoPrescrito = CType(oDR("USO_PRESCRITO"), Nullable(Of Boolean))
        Else
            obj._UsoPrescrito = New Nullable(Of Boolean)
        End If
        If Not (oDR("FATOR_PRESCRICAO_APRESENTACAO") Is System.DBNull.Value) Then
            obj._FatorPrescricaoApresentacao = CType(oDR("FATOR_PRESCRICAO_APRESENTACAO"), Nullable(Of Decimal))
        Else
            obj._FatorPrescricaoApresentacao = New Nullable(Of Decimal)
        End If
        If Not (oDR("SEM_ETIQUETA") Is System.DBNull.Value) Then
            obj._SemEtiqueta = CType(oDR("SEM_ETIQUETA"), Nullable(Of Boolean))
        Else
            obj._SemEtiqueta = New Nullable(Of Boolean)
        End If

    End Sub

    ''' <summary>
    ''' Inserts obj when _CodMt has no value and updates it otherwise. It then reads back the
    ''' generated key (on insert) and the stored TSTAMP. When MaterialEmUso reports the material in
    ''' use, the update leaves COD_APRESENTACAO, COD_UM, COD_UM_PRESCRICAO, QTD, TIPO, TIPO_CONSUMO
    ''' and FATOR_PRESCRICAO_APRESENTACAO unchanged. The UPDATE matches only while _Tstamp equals
    ''' the stored TSTAMP. A row changed in the meantime affects zero rows, which is reported as an
    ''' error through ExceptionInExecuteNonQuery.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOMaterialTipo, Optional ByVal Opcoes As BOOpcoes = Nothing)

        Dim oEX As ApplicationException = Nothing
        Dim bInseriu As Boolean
        ' MaterialEmUso is called before the Opcoes default below is applied, so it receives the
        ' caller's Opcoes, which may be Nothing.
        Dim bEmUso As Boolean = obj.MaterialEmUso(Opcoes)
        Dim bTransExt As Boolean

        If (Opcoes Is Nothing) Then
            Opcoes = InicializaMAT()
        End If
        Call Opcoes.InicializaConnection(Valor("TabMateriaisTiposSingular"), eGenero.Masculino)
        ' bTExterna is read before IniciaTransacao. When it is True the caller owns the
        ' transaction, so this method neither commits nor rolls back and leaves both to the
        ' caller.
        bTransExt = Opcoes.bTExterna
        Try
            Call Opcoes.IniciaTransacao()

            ' faz o insert\update em MATERIAIS_TIPOS
            Using oCmd As New SqlCommand
                Dim sb As New StringBuilder
                With oCmd
                    ' A missing key selects INSERT. COD_MT is left out of the column list because
                    ' the database generates it, and it is read back afterwards with @@IDENTITY.
                    If Not (obj._CodMt.HasValue) Then
                        bInseriu = True
                        sb.Append("INSERT INTO MATERIAIS_TIPOS( ")
                        sb.Append(vbTab & "ATIVO ")
                        sb.Append(vbTab & ",COD_APRESENTACAO ")
                        sb.Append(vbTab & ",COD_UM ")
                        sb.Append(vbTab & ",COD_UM_PRESCRICAO ")
                        sb.Append(vbTab & ",CODIGO ")
                        sb.Append(vbTab & ",DESCRICAO ")
                        sb.Append(vbTab & ",EXIGE_LOTE ")
                        sb.Append(vbTab & ",EXIGE_VALIDADE ")
                        sb.Append(vbTab & ",NOME ")
                        sb.Append(vbTab & ",QTD ")
                        sb.Append(vbTab & ",TIPO ")
                        sb.Append(vbTab & ",TIPO_CONSUMO ")
                        sb.Append(vbTab & ",USO_ATENDIMENTO ")
                        sb.Append(vbTab & ",USO_PRESCRITO ")
                        sb.Append(vbTab & ",FATOR_PRESCRICAO_APRESENTACAO ")
                        sb.Append(vbTab & ",SEM_ETIQUETA ")
                        sb.Append(") VALUES ( ")
                        sb.Append(vbTab & "@ATIVO ")
                        sb.Append(vbTab & ",@COD_APRESENTACAO ")
                        sb.Append(vbTab & ",@COD_UM ")
                        sb.Append(vbTab & ",@COD_UM_PRESCRICAO ")
                        sb.Append(vbTab & ",@CODIGO ")
                        sb.Append(vbTab & ",@DESCRICAO ")
                        sb.Append(vbTab & ",@EXIGE_LOTE ")
                        sb.Append(vbTab & ",@EXIGE_VALIDADE ")
                        sb.Append(vbTab & ",@NOME ")
                        sb.Append(vbTab & ",@QTD ")
                        sb.Append(vbTab & ",@TIPO ")
                        sb.Append(vbTab & ",@TIPO_CONSUMO ")
                        sb.Append(vbTab & ",@USO_ATENDIMENTO ")
                        sb.Append(vbTab & ",@USO_PRESCRITO ")
                        sb.Append(vbTab & ",@FATOR_PRESCRICAO_APRESENTACAO ")
                        sb.Append(vbTab & ",@SEM_ETIQUETA ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE MATERIAIS_TIPOS SET ")
                        sb.Append(vbTab & "ATIVO = @ATIVO ")
                        ' For a material in use, these columns are left out of the SET list. The
                        ' parameter block below skips their parameters under the same bEmUso test,
                        ' so the UPDATE text and its parameters match.
                        If Not bEmUso Then
                            sb.Append(vbTab & ",COD_APRESENTACAO = @COD_APRESENTACAO ")
                            sb.Append(vbTab & ",COD_UM = @COD_UM ")
                            sb.Append(vbTab & ",COD_UM_PRESCRICAO = @COD_UM_PRESCRICAO ")
                            sb.Append(vbTab & ",QTD = @QTD ")
                            sb.Append(vbTab & ",TIPO = @TIPO ")
                            sb.Append(vbTab & ",TIPO_CONSUMO = @TIPO_CONSUMO ")
                            sb.Append(vbTab & ",FATOR_PRESCRICAO_APRESENTACAO = @FATOR_PRESCRICAO_APRESENTACAO ")
                        End If
                        sb.Append(vbTab & ",CODIGO = @CODIGO ")
                        sb.Append(vbTab & ",DESCRICAO = @DESCRICAO ")
                        sb.Append(vbTab & ",EXIGE_LOTE = @EXIGE_LOTE ")
                        sb.Append(vbTab & ",EXIGE_VALIDADE = @EXIGE_VALIDADE ")
                        sb.Append(vbTab & ",NOME = @NOME ")
                        sb.Append(vbTab & ",USO_ATENDIMENTO = @USO_ATENDIMENTO ")
                        sb.Append(vbTab & ",USO_PRESCRITO = @USO_PRESCRITO ")
                        sb.Append(vbTab & ",SEM_ETIQUETA = @SEM_ETIQUETA ")
                        sb.Append("WHERE" & vbTab & "COD_MT = @COD_MT ")
                        .Parameters.AddWithValue("@COD_MT", obj._CodMt.Value)

                        ' altera um registro, portanto, inclui o TIMESTAMP no WHERE
                        sb.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        ' Because the loaded _Tstamp is compared with the stored value, the UPDATE
                        ' affects zero rows if another save has changed the row since it was
                        ' loaded. The row-count check after ExecutaNonQuery turns that into an
                        ' error.
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' trata os parâmetros que podem ser NULL
                    If obj._Ativo.HasValue Then
                        .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
                    Else
                        ' Adding the parameter with an explicit SqlDbType and then setting DBNull
                        ' gives the NULL value the column's SQL type.
                        .Parameters.Add("@ATIVO", SqlDbType.Bit)
                        .Parameters.Item("@ATIVO").Value = System.DBNull.Value
                    End If
                    ' Uses the same bEmUso test as the SET list, so these parameters exist exactly
                    ' when the UPDATE references them.
                    If Not bEmUso Then
                        If obj._CodApresentacao.HasValue Then
                            .Parameters.AddWithValue("@COD_APRESENTACAO", obj._CodApresentacao.Value)
                        Else
                            .Parameters.Add("@COD_APRESENTACAO", SqlDbType.Int)
                            .Parameters.Item("@COD_APRESENTACAO").Value = System.DBNull.Value
                        End If
                        If obj._CodUm.HasValue Then
                            .Parameters.AddWithValue("@COD_UM", obj._CodUm.Value)
                        Else
                            .Parameters.Add("@COD_UM", SqlDbType.Int)
                            .Parameters.Item("@COD_UM").Value = System.DBNull.Value
                        End If
                        If obj._CodUmPrescricao.HasValue Then
                            .Parameters.AddWithValue("@COD_UM_PRESCRICAO", obj._CodUmPrescricao.Value)
                        Else
                            .Parameters.Add("@COD_UM_PRESCRICAO", SqlDbType.Int)
                            .Parameters.Item("@COD_UM_PRESCRICAO").Value = System.DBNull.Value
                        End If
                        If obj._Tipo.HasValue Then
                            .Parameters.AddWithValue("@TIPO", obj._Tipo.Value)
                        Else
                            .Parameters.Add("@TIPO", SqlDbType.Int)
                            .Parameters.Item("@TIPO").Value = System.DBNull.Value
                        End If
                        If obj._TipoConsumo.HasValue Then
                            .Parameters.AddWithValue("@TIPO_CONSUMO", obj._TipoConsumo.Value)
                        Else
                            .Parameters.Add("@TIPO_CONSUMO", SqlDbType.Int)
                            .Parameters.Item("@TIPO_CONSUMO").Value = System.DBNull.Value
                        End If
                        If obj._FatorPrescricaoApresentacao.HasValue Then
                            .Parameters.AddWithValue("@FATOR_PRESCRICAO_APRESENTACAO", obj._FatorPrescricaoApresentacao.Value)
                        Else
                            .Parameters.Add("@FATOR_PRESCRICAO_APRESENTACAO", SqlDbType.Decimal)
                            .Parameters.Item("@FATOR_PRESCRICAO_APRESENTACAO").Value = System.DBNull.Value
                        End If
                    End If
                    ' An empty or Nothing string is stored as NULL, matching CarregaDR, which
                    ' reads NULL back as String.Empty.
                    If (obj._Codigo <> String.Empty) Then
                        .Parameters.AddWithValue("@CODIGO", obj._Codigo)
                    Else
                        .Parameters.Add("@CODIGO", SqlDbType.VarChar)
                        .Parameters.Item("@CODIGO").Value = System.DBNull.Value
                    End If
                    If (obj._Descricao <> String.Empty) Then
                        .Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
                    Else
                        .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                        .Parameters.Item("@DESCRICAO").Value = System.DBNull.Value
                    End If
                    If obj._ExigeLote.HasValue Then
                        .Parameters.AddWithValue("@EXIGE_LOTE", obj._ExigeLote.Value)
                    Else
                        .Parameters.Add("@EXIGE_LOTE", SqlDbType.Bit)
                        .Parameters.Item("@EXIGE_LOTE").Value = System.DBNull.Value
                    End If
                    If obj._ExigeValidade.HasValue Then
                        .Parameters.AddWithValue("@EXIGE_VALIDADE", obj._ExigeValidade.Value)
                    Else
                        .Parameters.Add("@EXIGE_VALIDADE", SqlDbType.Bit)
                        .Parameters.Item("@EXIGE_VALIDADE").Value = System.DBNull.Value
                    End If
                    If (obj._Nome <> String.Empty) Then
                        .Parameters.AddWithValue("@NOME", obj._Nome)
                    Else
                        .Parameters.Add("@NOME", SqlDbType.VarChar)
                        .Parameters.Item("@NOME").Value = System.DBNull.Value
                    End If
                    If obj._Qtd.HasValue Then
                        .Parameters.AddWithValue("@QTD", obj._Qtd.Value)
                    Else
                        .Parameters.Add("@QTD", SqlDbType.Decimal)
                        .Parameters.Item("@QTD").Value = System.DBNull.Value
                    End If
                    If obj._UsoAtendimento.HasValue Then
                        .Parameters.AddWithValue("@USO_ATENDIMENTO", obj._UsoAtendimento.Value)
                    Else
                        .Parameters.Add("@USO_ATENDIMENTO", SqlDbType.Bit)
                        .Parameters.Item("@USO_ATENDIMENTO").Value = System.DBNull.Value
                    End If
                    If obj._UsoPrescrito.HasValue Then
                        .Parameters.AddWithValue("@USO_PRESCRITO", obj._UsoPrescrito.Value)
                    Else
                        .Parameters.Add("@USO_PRESCRITO", SqlDbType.Bit)
                        .Parameters.Item("@USO_PRESCRITO").Value = System.DBNull.Value
                    End If
                    If obj._SemEtiqueta.HasValue Then
                        .Parameters.AddWithValue("@SEM_ETIQUETA", obj._SemEtiqueta.Value)
                    Else
                        .Parameters.Add("@SEM_ETIQUETA", SqlDbType.Bit)
                        .Parameters.Item("@SEM_ETIQUETA").Value = System.DBNull.Value
                    End If

                    ' Zero affected rows means, for an update, that the COD_MT and TSTAMP pair
                    ' matched nothing. The error is built without being thrown and a transaction
                    ' opened here is rolled back. Exit Try then skips the read-backs and the
                    ' commit; the Finally still runs, and the check after End Try raises the
                    ' error.
                    If (Opcoes.ExecutaNonQuery(oCmd, sb.ToString) = 0) Then
                        oEX = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                        If (bTransExt = False) Then Opcoes.RollbackTransacao(True)
                        Exit Try
                    End If
                End With
                ' verifica se inseriu o registro
                If (bInseriu) Then
                    ' conforme http://support.microsoft.com/kb/311274/pt-br
                    ' não é a melhor forma de descobrir a IDENTITY recém inserida
                    ' porém, é a solução prática para o caso
                    oCmd.Parameters.Clear()
                    ' These read-backs call oCmd directly instead of an Opcoes method. They depend
                    ' on the connection and transaction that ExecutaNonQuery left on the command,
                    ' which is reused after its parameters are cleared.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodMt = CInt(oCmd.ExecuteScalar())
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                ' Runs for both insert and update, before the commit and through the same command,
                ' so the value read is the TSTAMP this save produced.
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM MATERIAIS_TIPOS WHERE COD_MT = @COD_MT"
                oCmd.Parameters.AddWithValue("@COD_MT", obj._CodMt.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            If (bTransExt = False) Then
                Call Opcoes.CommitTransacao(True)
            End If
        Catch ex As Exception
            ' ocorreu uma excecao
            oEX = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmMateriaisTiposColNome")
            If (bTransExt = False) Then
                Call Opcoes.RollbackTransacao(True)
            End If
            ' The exception is thrown from inside the Catch. The Finally still runs first,
            ' clearing a failed insert's key and finalizing the connection, so the check after End
            ' Try is reached with an error only through the Exit Try path.
            Throw oEX
        Finally
            ' After a failed insert, _CodMt is cleared even if @@IDENTITY had already set it. A
            ' later Salva on the same object then inserts again instead of updating a row that may
            ' not exist.
            If bInseriu AndAlso oEX IsNot Nothing Then obj._CodMt = Nothing
            ' fecha a conexao
            Call Opcoes.FinalizaConnection(True)
        End Try

        ' Raises the error stored on the zero-rows path, after the Finally has already finalized
        ' the connection.
        If (Not oEX Is Nothing) Then
            Throw oEX
        End If

    End Sub

    ''' <summary>
    ''' Deletes obj's row after calling BOMaterialTipoRemocao.Salva for the dependents, passing it
    ''' the same Opcoes once IniciaTransacao has run. obj must have a _CodMt; an empty one makes
    ''' .Value throw inside the Try, so the error surfaces converted by ExceptionInExclusao. The
    ''' DELETE's affected-row count is not checked, so removing a row that is already gone raises no
    ''' error here. obj's fields are not changed.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOMaterialTipo, Optional ByVal Opcoes As BOOpcoes = Nothing)

        Dim oEX As ApplicationException = Nothing
        Dim bTransExt As Boolean

        If (Opcoes Is Nothing) Then
            Opcoes = InicializaMAT()
        End If
        Call Opcoes.InicializaConnection(Valor("TabMateriaisTiposSingular"), eGenero.Masculino)
        ' As in Salva, an external transaction means the commit or rollback is left to the caller.
        bTransExt = Opcoes.bTExterna
        Try
            Call Opcoes.IniciaTransacao()

            ' remove dependentes que não são excluídos via CASCADE
            Dim remocao As New BOMaterialTipoRemocao
            remocao.CodMt = obj._CodMt.Value
            remocao.Salva(Opcoes)

            ' delete em MATERIAIS_TIPOS
            Using oCmd As New SqlCommand
                Dim sb As New StringBuilder
                sb.Append("DELETE FROM MATERIAIS_TIPOS ")
                sb.Append("WHERE" & vbTab & "COD_MT = @COD_MT ")
                oCmd.Parameters.AddWithValue("@COD_MT", obj._CodMt.Value)

                ' The return value of ExecutaNonQuery is discarded, unlike in Salva, so deleting
                ' zero rows is not treated as a failure.
                Call Opcoes.ExecutaNonQuery(oCmd, sb.ToString)
            End Using

            If (bTransExt = False) Then
                Call Opcoes.CommitTransacao(True)
            End If
        Catch ex As Exception
            ' Unlike Salva, the converted exception is kept rather than thrown in the Catch, and
            ' is raised after the Finally has finalized the connection.
            oEX = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If (bTransExt = False) Then
                ' volta o processamento ao estado anterior
                Call Opcoes.RollbackTransacao(True)
            End If
        Finally
            Call Opcoes.FinalizaConnection(True)
        End Try

        If (Not oEX Is Nothing) Then
            Throw oEX
        End If

    End Sub

End Class
