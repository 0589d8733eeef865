' Reads and writes rows of the MATERIAIS_ESTOQUES table for BOMaterialEstoque objects through
' shared methods. Each method runs its work through a BOOpcoes context, and creates one with
' InicializaMAT when the caller passes none. Queries start from SqlSelect or an inline column
' list. MontaFiltros adds their WHERE clause from a FiltroMaterialEstoque, and CarregaDR maps the
' rows back onto objects. Salva and Remove write inside a transaction, which they commit or roll
' back only when the caller has not already opened one. Every public method converts database
' errors through the BOOpcoes exception helpers, finalizes the connection, and only then rethrows.
Imports System.Text
Imports TeldeRex
Imports SyleNia
Imports System.Data.SqlClient

''' <summary>
''' All members are Shared and take the object or filter as arguments. The connection and
''' transaction context travels in the optional BOOpcoes argument, not in class state.
''' </summary>
Public Class DBMaterialEstoque

    Friend BOMaterialEstoque As Object

    ''' <summary>
    ''' Loads the single row whose COD_MATERIAL_ESTOQUE equals the given code into obj and returns
    ''' True. When no row matches, it returns False and leaves obj as it was. obj must already be an
    ''' instance, because CarregaDR assigns its fields rather than creating it. Passing a BOOpcoes
    ''' lets the read use the caller's connection and transaction.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOMaterialEstoque, ByVal CodMaterialEstoque As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Dim oExcept As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bLoad As Boolean = False
        Dim sql As StringBuilder

        ' A missing Opcoes is created before InicializaConnection, because every later step goes
        ' through it: running the reader, converting exceptions and finalizing.
        If (Opcoes Is Nothing) Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisEstoquesSingular"), eGenero.Masculino)
        Try
            sql = New StringBuilder()
            sql.Append(SqlSelect())
            ' SqlSelect ends at its FROM clause with no WHERE, so the key condition can be
            ' appended directly and MontaFiltros is not needed here.
            sql.Append("WHERE  COD_MATERIAL_ESTOQUE = @COD_MATERIAL_ESTOQUE ")
            Using cmd As New System.Data.SqlClient.SqlCommand()
                cmd.Parameters.AddWithValue("@COD_MATERIAL_ESTOQUE", CodMaterialEstoque)
                oDR = Opcoes.ExecutaDataReader(cmd, sql.ToString)
                ' Only the first row is read. COD_MATERIAL_ESTOQUE is the single key used by Salva
                ' and Remove to address a row.
                If oDR.Read Then
                    bLoad = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' The reader may be open or still Nothing at this point, and both reach
            ' FechaDataReader. The exception is stored rather than rethrown so that
            ' FinalizaConnection below runs first.
            DBControl.FechaDataReader(oDR)
            oExcept = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        ' Runs on both the success and the failure path of the Try, before any stored exception is
        ' rethrown.
        Opcoes.FinalizaConnection(False)

        If (Not oExcept Is Nothing) Then
            Throw oExcept
        End If
        Return bLoad
    End Function

    ''' <summary>
    ''' Loads the row identified by the pair of COD_MT and COD_ESTOQUE. Both arguments are Integer?
    ''' but both are required. If either is Nothing, .Value throws inside the Try, and the caller
    ''' receives the exception converted by ExceptionInConsulta. As in Carrega, only the first
    ''' matching row is mapped, and False means no match.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOMaterialEstoque, ByVal CodMt As Integer?, ByVal CodEstoque As Integer?, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Dim oExcept As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bLoad As Boolean = False
        Dim sql As StringBuilder

        If (Opcoes Is Nothing) Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisEstoquesSingular"), eGenero.Masculino)
        Try
            Using cmd As New System.Data.SqlClient.SqlCommand()
                sql = New StringBuilder()
                sql.Append(SqlSelect())
                ' Unlike MontaFiltros, both conditions are always written, so the query matches
                ' exactly one COD_MT and COD_ESTOQUE combination.
                sql.Append("WHERE  COD_MT = @COD_MT ")
                cmd.Parameters.AddWithValue("@COD_MT", CodMt.Value)
                sql.Append("AND  COD_ESTOQUE = @COD_ESTOQUE ")
                cmd.Parameters.AddWithValue("@COD_ESTOQUE", CodEstoque.Value)
                oDR = Opcoes.ExecutaDataReader(cmd, sql.ToString)
                If oDR.Read Then
                    bLoad = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcept = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)

        If (Not oExcept Is Nothing) Then
            Throw oExcept
        End If
        Return bLoad
    End Function

    ''' <summary>
    ''' Fills a list control's Items with description and code entries for the rows matching Filtro,
    ''' leaving out every code listed in oExceptionList. oList and oExceptionList are typed Object,
    ''' so Items, Clear and Add are resolved late-bound at run time. MaxReg above zero caps the
    ''' number of rows with TOP, and zero or less returns all rows. Filtro must not be Nothing,
    ''' because CodEstoque is read from it directly below.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroMaterialEstoque, ByVal oExceptionList As Object, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
        Dim oExcept As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim sql As StringBuilder

        If (Opcoes Is Nothing) Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisEstoquesSingular"), eGenero.Masculino)
        Try
            Using cmd As New System.Data.SqlClient.SqlCommand()
                sql = New StringBuilder()
                sql.Append("SELECT	")
                ' TOP is written right after SELECT. For example, MaxReg = 50 produces "SELECT TOP
                ' 50 COD_MATERIAL_ESTOQUE, ...".
                If MaxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", MaxReg.ToString)
                End If
                sql.Append("COD_MATERIAL_ESTOQUE, ")
                ' The second column is the description text. With no stock filter it joins the
                ' stock name and the material type name with ' \ '. With a stock filter, every row
                ' belongs to that one stock, so only the type name is shown.
                If Filtro.CodEstoque Is Nothing Then
                    sql.Append(" (SELECT E.NOME FROM ESTOQUES E WHERE E.COD_ESTOQUE = P.COD_ESTOQUE) + ' \ ' + (SELECT MT.NOME FROM MATERIAIS_TIPOS MT WHERE MT.COD_MT = P.COD_MT) ")
                Else
                    sql.Append(" (SELECT MT.NOME FROM MATERIAIS_TIPOS MT WHERE MT.COD_MT = P.COD_MT) ")
                End If
                ' The alias P is required, because MontaFiltros and the exclusion clause below
                ' qualify their columns with P.
                sql.Append("FROM	MATERIAIS_ESTOQUES AS P ")

                ' bWhere is the flag that records whether WHERE has already been
                ' written. Nothing in this method loads an object through it.
                MontaFiltros(Filtro, sql, cmd, bWhere)
                ' The exclusion clause continues the same WHERE/AND chain that MontaFiltros
                ' started, by reusing bWhere. A Nothing or empty exception list adds no clause.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If bWhere = False Then
                        sql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sql.Append(" AND ")
                    End If
                    sql.Append(" P.COD_MATERIAL_ESTOQUE NOT IN ( ")
                    Dim sbExcecao As New StringBuilder
                    Dim nExcecao As Integer = 0
                    ' Each excluded code gets its own numbered parameter. For example, three items
                    ' with values 4, 9 and 12 produce "P.COD_MATERIAL_ESTOQUE NOT IN (
                    ' @Excecao0,@Excecao1,@Excecao2 )", with those values bound in the same order.
                    For Each i As ListItem In oExceptionList.Items
                        If sbExcecao.Length > 0 Then
                            sbExcecao.Append(",")
                        End If
                        sbExcecao.Append("@Excecao" & nExcecao.ToString)
                        cmd.Parameters.AddWithValue("@Excecao" & nExcecao.ToString, i.Value)
                        nExcecao += 1
                    Next
                    sql.Append(sbExcecao.ToString())
                    sql.Append(" ) ")
                End If

                ' Sorts by the second selected column, which is the description in whichever of
                ' the two forms was chosen above.
                sql.Append("ORDER BY 2 ")
                oDR = Opcoes.ExecutaDataReader(cmd, sql.ToString)
                ' The list is cleared only after the query has run, so a failing query leaves the
                ' previous items in place. Each entry is built from the description (column 1) and
                ' the code (column 0). The exclusion above reads codes back from the Value of
                ' existing items.
                oList.Items.Clear()
                Do While oDR.Read
                    oList.Items.Add(New ListItem(oDR(1), oDR(0)))
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcept = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)

        If (Not oExcept Is Nothing) Then
            Throw oExcept
        End If

    End Sub


    ''' <summary>
    ''' Returns every row matching Filtro, each as a new BOMaterialEstoque, in the order the
    ''' database returns them, since no ORDER BY is added. A Nothing Filtro adds no condition, so
    ''' all rows are returned, or the first MaxReg. No match yields an empty array, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialEstoque, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOMaterialEstoque()
        Dim oExcept As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        ' Starts False because SqlSelect contains no WHERE. MontaFiltros reads it to choose
        ' between WHERE and AND.
        Dim bFirst As Boolean = False
        Dim alMatEst As New ArrayList

        If (Opcoes Is Nothing) Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisEstoquesSingular"), eGenero.Masculino)
        Try
            Dim matestObj As BOMaterialEstoque
            Using cmd As New System.Data.SqlClient.SqlCommand()
                Dim sql As New StringBuilder
                sql.Append(SqlSelect())
                If MaxReg > 0 Then
                    ' TOP is inserted by replacing the word SELECT in the base query. For example,
                    ' MaxReg = 10 turns "SELECT ATIVO" into "SELECT TOP 10 ATIVO". The order
                    ' matters: the MaterialTipoAtivo filter appends a subquery that also contains
                    ' SELECT, and replacing after MontaFiltros would put TOP into that subquery
                    ' too.
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If
                MontaFiltros(Filtro, sql, cmd, bFirst)
                oDR = Opcoes.ExecutaDataReader(cmd, sql.ToString)
                Do While oDR.Read
                    ' A fresh object is created for each row. CarregaDR only overwrites fields, so
                    ' reusing one instance would fill the list with the same reference.
                    matestObj = New BOMaterialEstoque
                    CarregaDR(oDR, matestObj)
                    alMatEst.Add(matestObj)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcept = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)

        If (Not oExcept Is Nothing) Then
            Throw oExcept
        End If

        ' ToArray with the element type builds an array whose elements are BOMaterialEstoque,
        ' which matches the declared return type.
        Return alMatEst.ToArray(GetType(BOMaterialEstoque))
    End Function

    ''' <summary>
    ''' Runs the same query and filtering as CarregaArray, but returns the rows as a DataTable
    ''' filled by ExecutaDataAdapter. The column names are those of SqlSelect, including TSTAMP
    ''' already cast to an integer. The table is returned only on success; any failure is rethrown.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialEstoque, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As System.Data.DataTable
        Dim oExcept As ApplicationException = Nothing
        Dim bFirst As Boolean = False
        Dim dt As New System.Data.DataTable

        If (Opcoes Is Nothing) Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisEstoquesSingular"), eGenero.Masculino)
        Try
            Using cmd As New System.Data.SqlClient.SqlCommand()
                Dim sql As New StringBuilder
                sql.Append(SqlSelect())
                If MaxReg > 0 Then
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If
                MontaFiltros(Filtro, sql, cmd, bFirst)
                dt = Opcoes.ExecutaDataAdapter(cmd, sql.ToString)
            End Using
        Catch ex As Exception
            ' No reader is held in this method, so there is nothing to close before converting the
            ' exception.
            oExcept = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)

        If (Not oExcept Is Nothing) Then
            Throw oExcept
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Returns a DataTable for display. Besides the stored columns, it carries the material type
    ''' name and a unit text built from UNIDADES_METRICAS. The INNER JOINs leave out any row whose
    ''' COD_UM or COD_MT has no match in those tables. Filtering and MaxReg work as in CarregaDT.
    ''' </summary>
    Public Shared Function CarregaDTExcecao(ByVal Filtro As FiltroMaterialEstoque, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As System.Data.DataTable
        Dim oExcept As ApplicationException = Nothing
        Dim bFirst As Boolean = False
        Dim dt As New System.Data.DataTable

        If (Opcoes Is Nothing) Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisEstoquesSingular"), eGenero.Masculino)
        Try
            Using cmd As New System.Data.SqlClient.SqlCommand()
                Dim sql As New StringBuilder
                sql.Append("SELECT ")
                sql.Append("	P.COD_MATERIAL_ESTOQUE ")
                sql.Append("	,MT.NOME ")
                ' The unit text joins name and symbol. For example, a unit named Litro with symbol
                ' L gives "Litro (L)". Under SQL Server's default null concatenation, a NULL name
                ' or symbol makes the whole UNIDADE value NULL.
                sql.Append("	,UM.NOME + ' (' + UM.SIMBOLO + ')' as UNIDADE ")
                sql.Append("	,P.ESTOQUE_MINIMO ")
                sql.Append("	,P.ESTOQUE_MAXIMO ")
                sql.Append("	,P.TIPO_CHECKLIST ")
                sql.Append("	,P.COD_ESTOQUE ")
                sql.Append("	,P.COD_MT ")
                sql.Append("	,P.COD_UM ")
                ' Cast to INT under the same alias that SqlSelect uses, so this table carries the
                ' stamp in the same form as the other loaders.
                sql.Append("	,CAST(P.TSTAMP AS INT) AS TSTAMP ")
                sql.Append(" ,P.ATIVO ")
                sql.Append("	,P.PONTO_REPOSICAO ")
                sql.Append("FROM	MATERIAIS_ESTOQUES P ")
                sql.Append("INNER JOIN UNIDADES_METRICAS UM ON UM.COD_UM = P.COD_UM ")
                sql.Append("INNER JOIN MATERIAIS_TIPOS MT ON MT.COD_MT = P.COD_MT ")
                ' As in CarregaArray, TOP is added before MontaFiltros can append a subquery. At
                ' this point the text contains only one SELECT.
                If MaxReg > 0 Then
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If

                MontaFiltros(Filtro, sql, cmd, bFirst)

                ' The table's columns are those selected above, including the computed UNIDADE and
                ' the type's NOME.
                dt = Opcoes.ExecutaDataAdapter(cmd, sql.ToString)
            End Using
        Catch ex As Exception
            oExcept = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)

        If (Not oExcept Is Nothing) Then
            Throw oExcept
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Appends one condition for each filter property that has a value, writing WHERE before the
    ''' first and AND before each later one. It binds a separately named parameter for each, so any
    ''' combination can coexist in one command. bWhere says whether sb already has a WHERE. It is
    ''' passed by reference so the caller can keep appending, as CarregaListaAK1Excecao does.
    ''' Conditions use the alias P, so sb must select from MATERIAIS_ESTOQUES aliased as P.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroMaterialEstoque, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        With Filtro
            ' With on a Nothing reference does not fail by itself. This check keeps the members
            ' below from being read, so a Nothing filter adds no condition.
            If Not Filtro Is Nothing Then
                If Filtro.Ativo IsNot Nothing Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ATIVO = @Ativo ")
                    oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
                End If
                If .CodEstoque.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_ESTOQUE = @CodEstoque ")
                    oCmd.Parameters.AddWithValue("@CodEstoque", .CodEstoque.Value)
                End If

                If .CodEstoqueI.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_ESTOQUE >= @CodEstoqueI ")
                    oCmd.Parameters.AddWithValue("@CodEstoqueI", .CodEstoqueI.Value)
                End If

                If .CodEstoqueF.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_ESTOQUE <= @CodEstoqueF ")
                    oCmd.Parameters.AddWithValue("@CodEstoqueF", .CodEstoqueF.Value)
                End If

                If .CodMaterialEstoque.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_MATERIAL_ESTOQUE = @CodMaterialEstoque ")
                    oCmd.Parameters.AddWithValue("@CodMaterialEstoque", .CodMaterialEstoque.Value)
                End If

                If .CodMaterialEstoqueI.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_MATERIAL_ESTOQUE >= @CodMaterialEstoqueI ")
                    oCmd.Parameters.AddWithValue("@CodMaterialEstoqueI", .CodMaterialEstoqueI.Value)
                End If

                If .CodMaterialEstoqueF.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_MATERIAL_ESTOQUE <= @CodMaterialEstoqueF ")
                    oCmd.Parameters.AddWithValue("@CodMaterialEstoqueF", .CodMaterialEstoqueF.Value)
                End If

                If .CodMt.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_MT = @CodMt ")
                    oCmd.Parameters.AddWithValue("@CodMt", .CodMt.Value)
                End If

                If .CodMtI.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_MT >= @CodMtI ")
                    oCmd.Parameters.AddWithValue("@CodMtI", .CodMtI.Value)
                End If

                If .CodMtF.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_MT <= @CodMtF ")
                    oCmd.Parameters.AddWithValue("@CodMtF", .CodMtF.Value)
                End If

                If .CodUm.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_UM = @CodUm ")
                    oCmd.Parameters.AddWithValue("@CodUm", .CodUm.Value)
                End If

                If .CodUmI.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_UM >= @CodUmI ")
                    oCmd.Parameters.AddWithValue("@CodUmI", .CodUmI.Value)
                End If

                If .CodUmF.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_UM <= @CodUmF ")
                    oCmd.Parameters.AddWithValue("@CodUmF", .CodUmF.Value)
                End If

                ' The decimal columns ESTOQUE_MAXIMO, ESTOQUE_MINIMO and PONTO_REPOSICAO follow
                ' the same pattern of equality, lower bound and upper bound as the code columns
                ' above.
                If .EstoqueMaximo.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ESTOQUE_MAXIMO = @EstoqueMaximo ")
                    oCmd.Parameters.AddWithValue("@EstoqueMaximo", .EstoqueMaximo.Value)
                End If

                If .EstoqueMaximoI.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ESTOQUE_MAXIMO >= @EstoqueMaximoI ")
                    oCmd.Parameters.AddWithValue("@EstoqueMaximoI", .EstoqueMaximoI.Value)
                End If

                If .EstoqueMaximoF.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ESTOQUE_MAXIMO <= @EstoqueMaximoF ")
                    oCmd.Parameters.AddWithValue("@EstoqueMaximoF", .EstoqueMaximoF.Value)
                End If

                If .EstoqueMinimo.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ESTOQUE_MINIMO = @EstoqueMinimo ")
                    oCmd.Parameters.AddWithValue("@EstoqueMinimo", .EstoqueMinimo.Value)
                End If

                If .EstoqueMinimoI.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ESTOQUE_MINIMO >= @EstoqueMinimoI ")
                    oCmd.Parameters.AddWithValue("@EstoqueMinimoI", .EstoqueMinimoI.Value)
                End If

                If .EstoqueMinimoF.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ESTOQUE_MINIMO <= @EstoqueMinimoF ")
                    oCmd.Parameters.AddWithValue("@EstoqueMinimoF", .EstoqueMinimoF.Value)
                End If

                If .PontoReposicao.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.PONTO_REPOSICAO = @PontoReposicao ")
                    oCmd.Parameters.AddWithValue("@PontoReposicao", .PontoReposicao.Value)
                End If

                If .PontoReposicaoI.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.PONTO_REPOSICAO >= @PontoReposicaoI ")
                    oCmd.Parameters.AddWithValue("@PontoReposicaoI", .PontoReposicaoI.Value)
                End If

                If .PontoReposicaoF.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.PONTO_REPOSICAO <= @PontoReposicaoF ")
                    oCmd.Parameters.AddWithValue("@PontoReposicaoF", .PontoReposicaoF.Value)
                End If

                If .TipoChecklist.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.TIPO_CHECKLIST = @TipoChecklist ")
                    oCmd.Parameters.AddWithValue("@TipoChecklist", .TipoChecklist.Value)
                End If


                If .TipoChecklistI.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.TIPO_CHECKLIST >= @TipoChecklistI ")
                    oCmd.Parameters.AddWithValue("@TipoChecklistI", .TipoChecklistI.Value)
                End If

                ' Applied only when the flag is True; False and Nothing add no condition. The
                ' excluded value is eTipoChecklist.SemChecklist, bound as a parameter.
                If .TipoChecklistIsNotSemCheckList.HasValue AndAlso .TipoChecklistIsNotSemCheckList.Value Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.TIPO_CHECKLIST <> @SemChecklist ")
                    oCmd.Parameters.AddWithValue("@SemChecklist", eTipoChecklist.SemChecklist)
                End If

                ' Keeps a row only when both its own ATIVO and the ATIVO of its material type
                ' equal the flag. The correlated subquery returns the row's own code in that case
                ' and no row otherwise, so the equality fails. For example, MaterialTipoAtivo =
                ' True drops a row that is active but whose type is inactive. One parameter serves
                ' both comparisons.
                If .MaterialTipoAtivo.HasValue Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_MATERIAL_ESTOQUE = (SELECT COD_MATERIAL_ESTOQUE FROM MATERIAIS_ESTOQUES ME ")
                    sb.Append("   INNER JOIN MATERIAIS_TIPOS MT ON ME.COD_MT = MT.COD_MT  ")
                    sb.Append("   WHERE MT.ATIVO = @MaterialTipoAtivo  ")
                    sb.Append("   AND ME.ATIVO =  @MaterialTipoAtivo  ")
                    sb.Append("   AND ME.COD_MATERIAL_ESTOQUE = P.COD_MATERIAL_ESTOQUE ) ")
                    oCmd.Parameters.AddWithValue("@MaterialTipoAtivo", .MaterialTipoAtivo)

                End If

            End If
        End With
    End Sub
    ''' <summary>
    ''' Builds the base query shared by Carrega, CarregaAK1, CarregaArray and CarregaDT. It selects
    ''' the ten columns CarregaDR reads, from MATERIAIS_ESTOQUES aliased P, with no WHERE. Any
    ''' column CarregaDR reads must be selected here, since it reads by name. The text begins with
    ''' the word SELECT, which is what CarregaArray and CarregaDT replace to insert TOP.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sql As New StringBuilder
        sql.Append("SELECT	ATIVO ")
        sql.Append("	,COD_ESTOQUE ")
        sql.Append("	,COD_MATERIAL_ESTOQUE ")
        sql.Append("	,COD_MT ")
        sql.Append("	,COD_UM ")
        sql.Append("	,ESTOQUE_MAXIMO ")
        sql.Append("	,ESTOQUE_MINIMO ")
        sql.Append("	,PONTO_REPOSICAO ")
        sql.Append("	,TIPO_CHECKLIST ")
        ' The row stamp is carried as an integer. Salva compares it with the stored value cast
        ' to INT the same way.
        sql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sql.Append("FROM	MATERIAIS_ESTOQUES P ")
        Return sql.ToString
    End Function
    ''' <summary>
    ''' Copies the reader's current row into obj's fields, turning each DBNull into Nothing. The
    ''' reader must already be on a row, meaning Read returned True, and must expose every column of
    ''' SqlSelect by name, because a missing name makes the indexer throw. Decimal columns map to
    ''' Decimal?; the codes, TIPO_CHECKLIST and TSTAMP map to Integer?.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOMaterialEstoque)
        If oDR("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = CType(oDR("ATIVO"), Boolean?)
        Else
            obj._Ativo = Nothing
        End If
        If oDR("COD_ESTOQUE") IsNot DBNull.Value Then
            obj._CodEstoque = CType(oDR("COD_ESTOQUE"), Integer?)
        Else
            obj._CodEstoque = Nothing
        End If
        If oDR("COD_MATERIAL_ESTOQUE") IsNot DBNull.Value Then
            obj._CodMaterialEstoque = CType(oDR("COD_MATERIAL_ESTOQUE"), Integer?)
        Else
            obj._CodMaterialEstoque = Nothing
        End If
        If oDR("COD_MT") IsNot DBNull.Value Then
            obj._CodMt = CType(oDR("COD_MT"), Integer?)
        Else
            obj._CodMt = Nothing
        End If
        If oDR("COD_UM") IsNot DBNull.Value Then
            obj._CodUm = CType(oDR("COD_UM"), Integer?)
        Else
            obj._CodUm = Nothing
        End If
        If oDR("ESTOQUE_MAXIMO") IsNot DBNull.Value Then
            obj._EstoqueMaximo = CType(oDR("ESTOQUE_MAXIMO"), Decimal?)
        Else
            obj._EstoqueMaximo = Nothing
        End If
        If oDR("ESTOQUE_MINIMO") IsNot DBNull.Value Then
            obj._EstoqueMinimo = CType(oDR("ESTOQUE_MINIMO"), Decimal?)
        Else
            obj._EstoqueMinimo = Nothing
        End If
        If oDR("PONTO_REPOSICAO") IsNot DBNull.Value Then
            obj._PontoReposicao = CType(oDR("PONTO_REPOSICAO"), Decimal?)
        Else
            obj._PontoReposicao = Nothing
        End If
        If oDR("TIPO_CHECKLIST") IsNot DBNull.Value Then
            obj._TipoChecklist = CType(oDR("TIPO_CHECKLIST"), Integer?)
        Else
            obj._TipoChecklist = Nothing
        End If
        ' TSTAMP arrives already cast to INT by SqlSelect, which is why an Integer? conversion
        ' works here.
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Inserts obj when it has no COD_MATERIAL_ESTOQUE and updates it otherwise. It then reads back
    ''' the generated code after an insert, and in both cases the stored TSTAMP, into obj. When
    ''' Opcoes already carries an outer transaction, commit and rollback are left to that
    ''' transaction's owner. Zero affected rows is treated as a failure.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOMaterialEstoque, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim SQL As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim insert As Boolean
        If (Opcoes Is Nothing) Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisEstoquesSingular"), eGenero.Masculino)
        ' Captured before IniciaTransacao is called, so it records whether the caller handed in a
        ' transaction of its own.
        Dim transExterna As Boolean = Opcoes.bTExterna
        Try
            Opcoes.IniciaTransacao()
            Using comm As New SqlCommand
                SQL = New StringBuilder
                With comm
                    ' The only test for a new row is that the code is unset. An object whose code
                    ' was set by hand is therefore updated, not inserted.
                    If Not obj._CodMaterialEstoque.HasValue Then
                        insert = True 'INSERT
                        SQL.Append("INSERT INTO MATERIAIS_ESTOQUES( ")
                        SQL.Append("	ATIVO ")
                        SQL.Append("	,COD_ESTOQUE ")
                        SQL.Append("	,COD_MT ")
                        SQL.Append("	,COD_UM ")
                        SQL.Append("	,ESTOQUE_MAXIMO ")
                        SQL.Append("	,ESTOQUE_MINIMO ")
                        SQL.Append("	,PONTO_REPOSICAO ")
                        SQL.Append("	,TIPO_CHECKLIST ")
                        SQL.Append(") VALUES ( ")
                        SQL.Append("	@ATIVO ")
                        SQL.Append("	,@COD_ESTOQUE ")
                        SQL.Append("	,@COD_MT ")
                        SQL.Append("	,@COD_UM ")
                        SQL.Append("	,@ESTOQUE_MAXIMO ")
                        SQL.Append("	,@ESTOQUE_MINIMO ")
                        SQL.Append("	,@PONTO_REPOSICAO ")
                        SQL.Append("	,@TIPO_CHECKLIST ")
                        SQL.Append(") ")
                    Else
                        SQL.Append("UPDATE MATERIAIS_ESTOQUES SET ")
                        SQL.Append("	ATIVO = @ATIVO ")
                        SQL.Append("	,COD_ESTOQUE = @COD_ESTOQUE ")
                        SQL.Append("	,COD_MT = @COD_MT ")
                        SQL.Append("	,COD_UM = @COD_UM ")
                        SQL.Append("	,ESTOQUE_MAXIMO = @ESTOQUE_MAXIMO ")
                        SQL.Append("	,ESTOQUE_MINIMO = @ESTOQUE_MINIMO ")
                        SQL.Append("	,PONTO_REPOSICAO = @PONTO_REPOSICAO ")
                        SQL.Append("	,TIPO_CHECKLIST = @TIPO_CHECKLIST ")
                        SQL.Append("WHERE	COD_MATERIAL_ESTOQUE = @COD_MATERIAL_ESTOQUE ")
                        .Parameters.AddWithValue("@COD_MATERIAL_ESTOQUE", obj._CodMaterialEstoque.Value)
                        ' The update matches only when the stored stamp still equals the one
                        ' loaded into obj. If the row changed or was removed since the load, zero
                        ' rows are affected. The new stamp is read back into obj._Tstamp below.
                        SQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' Each value is bound with AddWithValue when set. When unset, the parameter is
                    ' created with an explicit SqlDbType and given DBNull, so the column is
                    ' written as NULL. Insert and update use the same parameter names, so this one
                    ' block serves both statements.
                    If obj._Ativo.HasValue Then
                        .Parameters.AddWithValue("@ATIVO", CType(obj._Ativo, Boolean))
                    Else
                        .Parameters.Add("@ATIVO", SqlDbType.Bit)
                        .Parameters("@ATIVO").Value = DBNull.Value
                    End If
                    If obj._CodEstoque.HasValue Then
                        .Parameters.AddWithValue("@COD_ESTOQUE", CType(obj._CodEstoque, Integer))
                    Else
                        .Parameters.Add("@COD_ESTOQUE", SqlDbType.Int)
                        .Parameters("@COD_ESTOQUE").Value = DBNull.Value
                    End If
                    If obj._CodMt.HasValue Then
                        .Parameters.AddWithValue("@COD_MT", CType(obj._CodMt, Integer))
                    Else
                        .Parameters.Add("@COD_MT", SqlDbType.Int)
                        .Parameters("@COD_MT").Value = DBNull.Value
                    End If
                    If obj._CodUm.HasValue Then
                        .Parameters.AddWithValue("@COD_UM", CType(obj._CodUm, Integer))
                    Else
                        .Parameters.Add("@COD_UM", SqlDbType.Int)
                        .Parameters("@COD_UM").Value = DBNull.Value
                    End If
                    If obj._EstoqueMaximo.HasValue Then
                        .Parameters.AddWithValue("@ESTOQUE_MAXIMO", CType(obj._EstoqueMaximo, Decimal))
                    Else
                        .Parameters.Add("@ESTOQUE_MAXIMO", SqlDbType.Decimal)
                        .Parameters("@ESTOQUE_MAXIMO").Value = DBNull.Value
                    End If
                    If obj._EstoqueMinimo.HasValue Then
                        .Parameters.AddWithValue("@ESTOQUE_MINIMO", CType(obj._EstoqueMinimo, Decimal))
                    Else
                        .Parameters.Add("@ESTOQUE_MINIMO", SqlDbType.Decimal)
                        .Parameters("@ESTOQUE_MINIMO").Value = DBNull.Value
                    End If
                    If obj._PontoReposicao.HasValue Then
                        .Parameters.AddWithValue("@PONTO_REPOSICAO", CType(obj._PontoReposicao, Decimal))
                    Else
                        .Parameters.Add("@PONTO_REPOSICAO", SqlDbType.Decimal)
                        .Parameters("@PONTO_REPOSICAO").Value = DBNull.Value
                    End If
                    If obj._TipoChecklist.HasValue Then
                        .Parameters.AddWithValue("@TIPO_CHECKLIST", CType(obj._TipoChecklist, Integer))
                    Else
                        .Parameters.Add("@TIPO_CHECKLIST", SqlDbType.Int)
                        .Parameters("@TIPO_CHECKLIST").Value = DBNull.Value
                    End If

                    ' The zero count becomes an exception through ExceptionInExecuteNonQuery, and
                    ' only a transaction this method opened is rolled back. Exit Try skips the
                    ' read-back steps and the Catch, runs Finally, and the exception is thrown at
                    ' the end of the method.
                    If Opcoes.ExecutaNonQuery(comm, SQL.ToString) = 0 Then
                        oExcept = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                        If Not transExterna Then Opcoes.RollbackTransacao(True)
                        Exit Try
                    End If
                End With
                ' SELECT @@IDENTITY runs on the same command right after the insert and returns
                ' the last identity value generated in that session. That value becomes obj's
                ' code, which the stamp query below then uses.
                If insert Then
                    comm.Parameters.Clear()
                    comm.CommandText = "SELECT @@IDENTITY"
                    obj._CodMaterialEstoque = CInt(comm.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                comm.Parameters.Clear()
                comm.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM MATERIAIS_ESTOQUES WHERE COD_MATERIAL_ESTOQUE = @COD_MATERIAL_ESTOQUE"
                comm.Parameters.AddWithValue("@COD_MATERIAL_ESTOQUE", obj._CodMaterialEstoque.Value)
                obj._Tstamp = CInt(comm.ExecuteScalar())
            End Using
            ' Commits only a transaction this method opened. Under an outer transaction, the write
            ' stays pending until its owner commits.
            If Not transExterna Then
                Opcoes.CommitTransacao(True)
            End If
        Catch ex As Exception
            ' The exception is converted with a fixed key string and rolled back when the
            ' transaction is this method's own, then thrown from the Catch. Finally still runs
            ' before the exception leaves the method.
            oExcept = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmMateriaisEstoquesColCOD_ESTOQUE")
            If Not transExterna Then
                Opcoes.RollbackTransacao(True)
            End If
            Throw oExcept
        Finally
            ' After a failed insert, any code assigned during the attempt is cleared. obj then
            ' counts as new again, so a retry inserts instead of updating a row that was rolled
            ' back.
            If insert AndAlso oExcept IsNot Nothing Then obj._CodMaterialEstoque = Nothing
            Opcoes.FinalizaConnection(True)
        End Try
        If (Not oExcept Is Nothing) Then
            Throw oExcept
        End If
    End Sub
    ''' <summary>
    ''' Deletes the row with obj's code inside a transaction. First it saves a
    ''' BOMaterialEstoqueRemocao record with that code, passing the same Opcoes. obj must have a
    ''' code: .Value on Nothing throws inside the Try and reaches the caller as the exception from
    ''' ExceptionInExclusao. The fields of obj are not changed.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOMaterialEstoque, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim SQL As StringBuilder
        Dim oExcept As ApplicationException = Nothing

        If (Opcoes Is Nothing) Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisEstoquesSingular"), eGenero.Masculino)
        Dim transExterna As Boolean = Opcoes.bTExterna
        Try
            Opcoes.IniciaTransacao()
            ' salva para tabela de excluidos
            Dim matestExcObj As New BOMaterialEstoqueRemocao
            matestExcObj.CodMaterialEstoque = obj._CodMaterialEstoque.Value
            matestExcObj.Salva(Opcoes)
            Using comm As New SqlCommand
                SQL = New StringBuilder
                With comm
                    SQL.Append("DELETE FROM MATERIAIS_ESTOQUES ")
                    SQL.Append("WHERE	COD_MATERIAL_ESTOQUE = @COD_MATERIAL_ESTOQUE ")
                    .Parameters.AddWithValue("@COD_MATERIAL_ESTOQUE", obj._CodMaterialEstoque.Value)
                    Opcoes.ExecutaNonQuery(comm, SQL.ToString)
                End With
            End Using
            If Not transExterna Then
                Opcoes.CommitTransacao(True)
            End If
        Catch ex As Exception
            ' Unlike Salva, the converted exception is not thrown from the Catch. It is thrown
            ' after Finally has finalized the connection.
            oExcept = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If Not transExterna Then
                Opcoes.RollbackTransacao(True)
            End If
        Finally
            Opcoes.FinalizaConnection(True)
        End Try
        If (Not oExcept Is Nothing) Then
            Throw oExcept
        End If
    End Sub
End Class
