' Reads and writes rows of the CID10 table as BOCid10 objects, and fills tree views and list
' controls from the same table. Every reader follows one pattern: borrow the connection of the
' caller's transaction or get one from GetDBConnection, build a parameterised SELECT from
' SqlSelect or an inline column list, narrow it with MontaFiltros, run it, and map rows either
' through CarregaDR or straight into UI items. An error during the query is wrapped in an
' ApplicationException and held until a connection opened here has been passed to
' ReleaseDBConnection, and only then thrown. Salva and Remove begin their own transaction when the
' caller passes none, then commit on success or roll back on failure. A connection borrowed from
' the caller's transaction is never released, committed or rolled back here.
Imports System.Data.SqlClient
Imports SAPHPBO.SharedHPBO
Imports TeldeRex
Imports SyleNia
Imports SyleNia.Estilo

''' <summary>
''' All methods are Shared. State lives only in the BOCid10 the caller passes, whose underscored
''' fields are read and written directly, and in the connection or transaction passed into each
''' call.
''' </summary>
Public Class DBCid10
    Friend BOCid10 As Object

    ' Recupera a referência na base de dados com base no código de CID10
    '
    ' Entrada:
    '       ByRef obj As BOCid10        Value Object de BOCid10 que será preenchido pelo sistema
    '       CodCid10 As Integer         Chave primária do registro
    '       Trans As Object             SqlTransaction caso a função deva execultar dentro de um Transaction 
    '
    ' Saída:
    '       Boolean         - Resultado da pesquisa - Falso não achou - Verdadeiro achou
    '       ApplicationException caso SqlException
    '
    Public Shared Function Carrega(ByRef obj As BOCid10, ByVal CodCid10 As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        ' Loads at most one row, found by primary key, into obj. With no Trans the database comes
        ' from obj.CurrentDB, so obj must already be an instance. With a Trans, that transaction's
        ' connection is borrowed and left open for the caller. Returns True only when a row was
        ' read; on False, CarregaDR is not called and obj keeps whatever values it already had.
        Dim oCnnX As SqlConnection = Nothing
        Dim owhatHappened As ApplicationException = Nothing
        Dim sbQuery As System.Text.StringBuilder
        Dim dtr As SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        If Trans Is Nothing Then
            Try
                oCnnX = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                ' A connection failure is thrown at once, because nothing has been opened yet and
                ' there is nothing to release.
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCID10Singular")), ex)
            End Try
        Else
            ' Trans is late-bound. Its Connection becomes the command's connection, and the same
            ' Trans is attached to the command below, because SqlClient rejects a command on a
            ' connection with a pending local transaction unless the command carries that
            ' transaction.
            oCnnX = Trans.Connection
        End If

        Try
            sbQuery = New System.Text.StringBuilder
            sbQuery.Append(SqlSelect())
            ' The WHERE goes straight after the "FROM CID10 P " that ends SqlSelect's text. The
            ' trailing and leading spaces in each fragment keep the keywords apart.
            sbQuery.Append("WHERE  COD_CID10 = @COD_CID10 ")

            ' The command gets its finished text and connection together. Using disposes it even
            ' when ExecuteReader throws.
            Using oCmdX As New SqlCommand(sbQuery.ToString(), oCnnX)
                oCmdX.Parameters.AddWithValue("@COD_CID10", CodCid10)
                If Trans IsNot Nothing Then
                    oCmdX.Transaction = Trans
                End If

                ' Only the first row is read, even if the query returns more.
                dtr = oCmdX.ExecuteReader
                ' Carregando

                If dtr.Read Then
                    bAchou = True
                    ' CarregaDR writes into the caller's own obj. No new object is created.
                    CarregaDR(dtr, obj)
                End If
                ' Fechando Reader
                dtr.Close()
            End Using
        Catch ex As Exception
            ' On failure the reader, which may still be open, goes to FechaDataReader before the
            ' connection is released. The error is stored rather than thrown so that the release
            ' below still runs.
            FechaDataReader(dtr)
            owhatHappened = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabCID10Singular")), ex)
        End Try
        ' Only a connection obtained here is released. A borrowed transaction connection stays
        ' open for the caller's further work.
        If Trans Is Nothing Then
            ReleaseDBConnection(oCnnX)
        End If
        If owhatHappened IsNot Nothing Then
            Throw owhatHappened
        End If
        Return bAchou
    End Function

    ' Recupera a referência na base de dados com base no campo CODIGO
    '
    ' Entrada:
    '       ByRef obj As BOCid10        Value Object de BOCid10 que será preenchido pelo sistema
    '       Codigo As String            Código do CID10
    '       Trans As Object             SqlTransaction caso a função deva execultar dentro de um Transaction 
    '
    ' Saída:
    '       Boolean         - Resultado da pesquisa - Falso não achou - Verdadeiro achou
    '       ApplicationException caso SqlException
    '
    Public Shared Function CarregaAK1(ByRef obj As BOCid10, ByVal Codigo As String, Optional ByVal Trans As Object = Nothing) As Object
        ' Same flow as Carrega, but the row is found by an equality match on CODIGO. If several
        ' rows share a CODIGO, only the first one the server returns fills obj. The value returned
        ' is the Boolean found flag, boxed as Object.
        Dim oCnnX As SqlConnection = Nothing
        Dim owhatHappened As ApplicationException = Nothing

        Dim sbQuery As System.Text.StringBuilder
        Dim dtr As SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        If Trans Is Nothing Then
            Try
                ' Reads obj.CurrentDB, as Carrega does.
                oCnnX = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCID10Singular")), ex)
            End Try
        Else
            oCnnX = Trans.Connection
        End If
        Try
            Using oCmdX As New SqlCommand
                sbQuery = New System.Text.StringBuilder
                sbQuery.Append(SqlSelect())
                sbQuery.Append("WHERE  CODIGO = @CODIGO ")

                ' Codigo is compared with =, not LIKE, so % and _ inside it are matched as literal
                ' characters.
                oCmdX.Parameters.AddWithValue("@CODIGO", Codigo)
                oCmdX.CommandText = sbQuery.ToString()
                oCmdX.Connection = oCnnX
                If Trans IsNot Nothing Then
                    oCmdX.Transaction = Trans
                End If

                dtr = oCmdX.ExecuteReader
                ' Carregando

                If dtr.Read Then
                    bAchou = True
                    CarregaDR(dtr, obj)
                End If
                ' Fechando Reader
                dtr.Close()
                ' Clearing the reference after Close means the Catch below gets Nothing instead of
                ' a closed reader if disposing the command fails.
                dtr = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(dtr)
            owhatHappened = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabCID10Singular")), ex)
        End Try
        If Trans Is Nothing Then
            ReleaseDBConnection(oCnnX)
        End If
        If owhatHappened IsNot Nothing Then
            Throw owhatHappened
        End If
        Return bAchou
    End Function

    ''' <summary>
    ''' Appends one node to the late-bound tree collection oList for each CID10 row that passes
    ''' Filtro and is not in oExceptionList. Existing nodes in oList are not cleared first. With no
    ''' Trans it always reads the production database. A row that has children gets a "..."
    ''' placeholder child. CarregaNodoAK1 clears a node's children before loading them, which
    ''' removes that placeholder.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroCid10, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim oCnnX As SqlConnection = Nothing
        Dim owhatHappened As ApplicationException = Nothing
        Dim sbQuery As System.Text.StringBuilder
        Dim dtr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oCnnX = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCID10Singular")), ex)
            End Try
        Else
            oCnnX = Trans.Connection
        End If
        Try
            Using oCmdX As New SqlCommand
                sbQuery = New System.Text.StringBuilder
                sbQuery.Append("SELECT	")
                ' TOP is written only for a positive nMaxReg; zero or a negative value returns
                ' every matching row. Example: nMaxReg = 20 gives "SELECT TOP 20  COD_CID10, ...".
                If nMaxReg > 0 Then
                    sbQuery.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sbQuery.Append(" COD_CID10, ")
                sbQuery.Append(" CODIGO, ")
                sbQuery.Append(" DESCRICAO, ")
                ' ISNULL turns a NULL SISTEMA_CRUZ into an empty string, so the node text and
                ' colour test below never receive DBNull.
                sbQuery.Append(" ISNULL(SISTEMA_CRUZ,'') AS SISTEMA_CRUZ, ")
                sbQuery.Append(" COD_PAI, ")
                ' A correlated count of the rows whose COD_PAI is this row's COD_CID10; the P
                ' alias is what ties the subquery to the outer row. Example: a row with three
                ' direct children gets FILHOS = 3, and its grandchildren are not counted.
                sbQuery.Append(" (SELECT COUNT(*) FROM CID10 WHERE COD_PAI = P.COD_CID10) AS FILHOS ")
                sbQuery.Append("FROM	CID10 AS P ")
                ' MontaFiltros appends its predicates and parameters to this same builder and
                ' command. It sets bWhere when it writes the WHERE, and the exception block below
                ' relies on that flag.
                MontaFiltros(Filtro, sbQuery, oCmdX, bWhere)

                ' Verifica se uma coleção de exceção foi passada.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    ' Computa a coleção de filtros
                    If Not bWhere Then
                        ' bWhere is True here only if MontaFiltros already wrote WHERE, so it
                        ' decides between WHERE and AND.
                        sbQuery.Append(" WHERE ") : bWhere = True
                    Else
                        sbQuery.Append(" AND ")
                    End If

                    ' Adiciona o not in com os values do ListItemCollection
                    sbQuery.Append(" COD_CID10 NOT IN ( ")
                    ' Constroi a string delimitada por virgula
                    Dim sbExcept As New System.Text.StringBuilder
                    ' Parameters are numbered by position, one for each exception item. Three
                    ' items give "COD_CID10 NOT IN ( @Excecao0,@Excecao1,@Excecao2 )", with each
                    ' item's Value bound to its own parameter. None of MontaFiltros' parameter
                    ' names start with @Excecao, so the names cannot clash.
                    Dim nExcecao As Integer = 0
                    ' Each entry of Items is converted to ListItem. An entry of another type fails
                    ' the loop, and that failure is reported as the list-load error.
                    For Each oItem As ListItem In oExceptionList.Items
                        If sbExcept.Length > 0 Then
                            sbExcept.Append(",")
                        End If
                        sbExcept.AppendFormat("@Excecao{0}", nExcecao)
                        ' Each item's Value is bound as it is, and the server converts it for the
                        ' comparison with COD_CID10.
                        oCmdX.Parameters.AddWithValue(String.Format("@Excecao{0}", nExcecao), oItem.Value)
                        nExcecao += 1
                    Next
                    sbQuery.Append(sbExcept.ToString)
                    sbQuery.Append(" ) ")

                End If

                ' Ordenação
                sbQuery.Append("ORDER BY 2 ")

                ' The ORDER BY 2 just appended sorts by the second selected column, which is
                ' CODIGO here. It has to come after every WHERE fragment, which is why it is
                ' appended last.
                oCmdX.CommandText = sbQuery.ToString
                oCmdX.Connection = oCnnX
                If Trans IsNot Nothing Then
                    oCmdX.Transaction = Trans
                End If

                ' With a caller's transaction attached, rows that transaction has written but not
                ' yet committed are visible to this read.
                dtr = oCmdX.ExecuteReader
                ' Carregando
                Dim oTNode As System.Windows.Forms.TreeNode
                While dtr.Read
                    ' The node key is the COD_CID10 value. The text is "CODIGO - DESCRICAO" with
                    ' column 3, SISTEMA_CRUZ, appended straight after it. For example, CODIGO
                    ' "X1", DESCRICAO "Abc" and SISTEMA_CRUZ "*" give "X1 - Abc*", and an empty
                    ' SISTEMA_CRUZ leaves "X1 - Abc".
                    oTNode = oList.nodes.add(dtr("COD_CID10"), String.Format("{0} - {1}{2}", dtr("CODIGO"), dtr("DESCRICAO"), dtr(3)))
                    If dtr("SISTEMA_CRUZ") <> " " Then
                        oTNode.ForeColor = cNodoCIDSistemaCruz
                    Else
                        oTNode.ForeColor = cNodoCIDNormal
                    End If
                    ' Tag keeps the COD_CID10 value, so code that handles a node can get the row
                    ' key back without parsing the node's text.
                    oTNode.Tag = dtr("COD_CID10")
                    ' O nodo tem filhos?
                    If dtr("FILHOS") <> 0 Then
                        ' The "..." child is only a placeholder that gives the node an expand
                        ' marker before its real children are loaded.
                        oTNode.Nodes.Add("...")
                    End If
                End While
                ' Fechando Reader
                dtr.Close()
                dtr = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(dtr)
            owhatHappened = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabCID10Plural")), ex)
        End Try
        If Trans Is Nothing Then
            ReleaseDBConnection(oCnnX)
        End If
        If owhatHappened IsNot Nothing Then
            Throw owhatHappened
        End If
    End Sub

    ''' <summary>
    ''' Refills a late-bound list control with one ListItem per row: DESCRICAO as text and COD_CID10
    ''' as value. Filtering, the row limit and the exception list work as in CarregaListaAK1Excecao.
    ''' Only two columns are selected here, so ORDER BY 2 sorts by DESCRICAO.
    ''' </summary>
    Public Shared Sub CarregaListaAK1ExcecaoListBox(ByVal oList As Object, ByVal Filtro As FiltroCid10, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim oCnnX As SqlConnection = Nothing
        Dim owhatHappened As ApplicationException = Nothing
        Dim sbQuery As System.Text.StringBuilder
        Dim dtr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oCnnX = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCID10Singular")), ex)
            End Try
        Else
            oCnnX = Trans.Connection
        End If
        Try
            Using oCmdX As New SqlCommand
                sbQuery = New System.Text.StringBuilder
                sbQuery.Append("SELECT	")
                If nMaxReg > 0 Then
                    sbQuery.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sbQuery.Append(" COD_CID10, ")
                sbQuery.Append(" DESCRICAO ")
                sbQuery.Append("FROM	CID10 AS P ")
                MontaFiltros(Filtro, sbQuery, oCmdX, bWhere)
                ' Verifica se uma coleção de exceção foi passada.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    ' Computa a coleção de filtros
                    If Not bWhere Then
                        sbQuery.Append(" WHERE ") : bWhere = True
                    Else
                        sbQuery.Append(" AND ")
                    End If

                    ' Adiciona o not in com os values do ListItemCollection
                    sbQuery.Append(" COD_CID10 NOT IN ( ")
                    ' Constroi a string delimitada por virgula
                    Dim sbExcept As New System.Text.StringBuilder
                    Dim nExcecao As Integer = 0
                    For Each oItem As ListItem In oExceptionList.Items
                        If sbExcept.Length > 0 Then
                            sbExcept.Append(",")
                        End If
                        sbExcept.AppendFormat("@Excecao{0}", nExcecao)
                        oCmdX.Parameters.AddWithValue(String.Format("@Excecao{0}", nExcecao), oItem.Value)
                        nExcecao += 1
                    Next
                    sbQuery.Append(sbExcept.ToString)
                    sbQuery.Append(" ) ")

                End If

                ' Ordenação
                sbQuery.Append("ORDER BY 2 ")

                oCmdX.CommandText = sbQuery.ToString
                oCmdX.Connection = oCnnX
                If Trans IsNot Nothing Then
                    oCmdX.Transaction = Trans
                End If

                ' Items.Clear runs only after the reader is open, so a query that fails leaves the
                ' control's old entries in place.
                dtr = oCmdX.ExecuteReader
                ' Carregando
                oList.Items.Clear()
                ' The blank entry with value 0 is added only when there is at least one row and
                ' Filtro.bInserirVazioNoCombo is True, so an empty result gives an empty list.
                ' A Nothing Filtro adds no blank entry.
                If dtr.HasRows AndAlso Filtro IsNot Nothing AndAlso Filtro.bInserirVazioNoCombo.HasValue AndAlso Filtro.bInserirVazioNoCombo.Value Then
                    oList.Items.Add(New ListItem("", 0))
                End If
                While dtr.Read
                    ' dtr(1) is DESCRICAO and dtr(0) is COD_CID10 because of their positions in
                    ' the column list above; reordering that SELECT would swap text and value.
                    ' Convert.ToString turns a NULL description into an empty string.
                    oList.Items.Add(New ListItem(Convert.ToString(dtr(1)), dtr(0)))
                End While
                ' Fechando Reader
                dtr.Close()
                dtr = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(dtr)
            owhatHappened = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabCID10Plural")), ex)
        End Try
        If Trans Is Nothing Then
            ReleaseDBConnection(oCnnX)
        End If
        If owhatHappened IsNot Nothing Then
            Throw owhatHappened
        End If
    End Sub

    ''' <summary>
    ''' Returns every matching row as a fully loaded BOCid10 built by CarregaDR. No ORDER BY is
    ''' added, so the order is whatever the server returns. An empty result gives a zero-length
    ''' array, not Nothing. With no Trans the database is always production, unlike Carrega, which
    ''' uses obj.CurrentDB.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroCid10, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOCid10()

        Dim oCnnX As SqlConnection = Nothing
        Dim owhatHappened As ApplicationException = Nothing
        Dim sbQuery As System.Text.StringBuilder
        Dim dtr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        ' An ArrayList collects objects while the row count is unknown. ToArray with
        ' GetType(BOCid10) turns it into the typed array that is returned.
        Dim ListBD As New ArrayList
        Dim oBD As BOCid10

        If Trans Is Nothing Then
            Try
                oCnnX = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCID10Singular")), ex)
            End Try
        Else
            oCnnX = Trans.Connection
        End If
        Try
            Using oCmdX As New SqlCommand
                sbQuery = New System.Text.StringBuilder
                sbQuery.Append(SqlSelect())
                If nMaxReg > 0 Then
                    ' Replace runs before MontaFiltros, so it only scans SqlSelect's text, where
                    ' "SELECT" appears once (the SELECIONAR_ column names do not contain it).
                    ' Example: nMaxReg = 50 turns "SELECT COD_CID10 ..." into "SELECT TOP 50
                    ' COD_CID10 ...".
                    sbQuery.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                MontaFiltros(Filtro, sbQuery, oCmdX, bWhere)

                oCmdX.CommandText = sbQuery.ToString
                oCmdX.Connection = oCnnX
                If Trans IsNot Nothing Then
                    oCmdX.Transaction = Trans
                End If

                dtr = oCmdX.ExecuteReader
                ' Carregando

                While dtr.Read
                    ' A new BOCid10 is created for each row. Reusing one instance would make every
                    ' entry in the array the same object, holding the last row.
                    oBD = New BOCid10
                    CarregaDR(dtr, oBD)
                    ListBD.Add(oBD)
                End While
                ' Fechando Reader
                dtr.Close()
                dtr = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(dtr)
            owhatHappened = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabCID10Plural")), ex)
        End Try
        If Trans Is Nothing Then
            ReleaseDBConnection(oCnnX)
        End If
        If owhatHappened IsNot Nothing Then
            Throw owhatHappened
        End If
        Return ListBD.ToArray(GetType(BOCid10))
    End Function

    ''' <summary>
    ''' Loads the children of one tree node. A CodPai value selects rows whose COD_PAI equals it,
    ''' and Nothing selects the root rows whose COD_PAI is NULL. Local narrows the rows by the
    ''' matching VISUALIZAR_ flag. The method always opens its own production connection and takes
    ''' no transaction, so the release at the end runs on every path.
    ''' </summary>
    Public Shared Sub CarregaNodoAK1(ByVal oNodoPai As Object, ByVal CodPai As Integer?, ByVal Local As eLocalCID)
        Dim oCnnX As SqlConnection = Nothing
        Dim owhatHappened As ApplicationException = Nothing

        Dim sbQuery As System.Text.StringBuilder
        Dim dtr As SqlDataReader = Nothing

        Try
            oCnnX = GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCID10Singular")), ex)
        End Try
        Try
            Using oCmdX As New SqlCommand
                sbQuery = New System.Text.StringBuilder
                ' SELECIONAR CODIGO / DESCRICAO
                sbQuery.Append("SELECT	")
                sbQuery.Append(" COD_CID10, ")
                sbQuery.Append(" CODIGO, ")
                sbQuery.Append(" DESCRICAO, ")
                sbQuery.Append(" ISNULL(SISTEMA_CRUZ,'') AS SISTEMA_CRUZ, ")
                ' Verificar se existe filhos do nodo
                sbQuery.Append(" (SELECT COUNT(*) FROM CID10 WHERE COD_PAI = P.COD_CID10) AS FILHOS ")
                sbQuery.Append("FROM	CID10 P ")
                ' A missing parent needs IS NULL, because an = comparison with NULL matches no row
                ' under SQL null rules. CodPai.Value is read only in the branch where CodPai has a
                ' value.
                If CodPai IsNot Nothing Then
                    sbQuery.Append(" WHERE COD_PAI = @CodPai ")
                    oCmdX.Parameters.AddWithValue("@CodPai", CodPai.Value)
                Else
                    sbQuery.Append(" WHERE COD_PAI IS NULL ")
                End If

                ' Only the three listed Local values add a visibility predicate; any other value
                ' loads all children whatever their VISUALIZAR_ flags. A WHERE has always been
                ' written by this point, so these fragments can start with AND.
                Select Case Local
                    Case eLocalCID.RegLocal
                        sbQuery.Append(" AND VISUALIZAR_REG_LOCAL = 1 ")
                    Case eLocalCID.RegTelefone
                        sbQuery.Append(" AND VISUALIZAR_REG_TELEFONE = 1 ")
                    Case eLocalCID.Transporte
                        sbQuery.Append(" AND VISUALIZAR_TRANSPORTE = 1 ")
                End Select
                ' Ordenação
                sbQuery.Append("ORDER BY 2 ")

                oCmdX.CommandText = sbQuery.ToString
                oCmdX.Connection = oCnnX

                dtr = oCmdX.ExecuteReader

                ' Carregando
                oNodoPai.Nodes.Clear()
                ' The parent's children were cleared just before this, which drops the "..."
                ' placeholder and any earlier children, so expanding the node again does not
                ' duplicate them. The clearing happens after ExecuteReader, so a failing query
                ' leaves the existing children in place.
                Dim oTNode As System.Windows.Forms.TreeNode
                While dtr.Read
                    oTNode = oNodoPai.Nodes.Add(dtr("COD_CID10"), String.Format("{0} - {1}{2}", dtr("CODIGO"), dtr("DESCRICAO"), dtr(3)))
                    If dtr("SISTEMA_CRUZ") <> " " Then
                        oTNode.ForeColor = cNodoCIDSistemaCruz
                    Else
                        oTNode.ForeColor = cNodoCIDNormal
                    End If
                    oTNode.Tag = dtr("COD_CID10")
                    ' O nodo tem filhos?
                    If dtr("FILHOS") <> 0 Then
                        oTNode.Nodes.Add("...")
                    End If
                End While
                ' Fechando Reader
                dtr.Close()
                dtr = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(dtr)
            owhatHappened = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabCID10Plural")), ex)
        End Try
        ' There is no borrowed connection in this method, so the release does not depend on Trans.
        ReleaseDBConnection(oCnnX)
        If owhatHappened IsNot Nothing Then
            Throw owhatHappened
        End If
    End Sub

    ''' <summary>
    ''' Returns the matching rows in a DataTable with SqlSelect's columns, ordered by CODIGO and
    ''' then COD_PAI, which are columns 3 and 2 of that list. UseDB chooses the database only when
    ''' no Trans is given. With a Trans, that transaction's connection is used whatever UseDB says.
    ''' An empty result returns a table with no rows.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroCid10, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As DataTable

        Dim oCnnX As SqlConnection = Nothing
        Dim owhatHappened As ApplicationException = Nothing
        Dim sbQuery As System.Text.StringBuilder
        Dim bWhere As Boolean = False
        Dim OutDT As DataTable = New DataTable

        If Trans Is Nothing Then
            Try
                oCnnX = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCID10Singular")), ex)
            End Try
        Else
            oCnnX = Trans.Connection
        End If
        Try
            Using oCmdX As New SqlCommand
                sbQuery = New System.Text.StringBuilder
                sbQuery.Append(SqlSelect())
                If nMaxReg > 0 Then
                    ' Same TOP rewrite as CarregaArray, done before any filter text is added.
                    sbQuery.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                MontaFiltros(Filtro, sbQuery, oCmdX, bWhere)
                sbQuery.Append("ORDER BY 3,2 ")

                oCmdX.CommandText = sbQuery.ToString
                oCmdX.Connection = oCnnX
                If Trans IsNot Nothing Then
                    oCmdX.Transaction = Trans
                End If

                OutDT = New DataTable
                ' The adapter runs oCmdX, including its Transaction, and Fill loads both columns
                ' and rows into OutDT. No reader is kept open, so the Catch below has nothing to
                ' close.
                Dim dat As New SqlDataAdapter(oCmdX)
                dat.Fill(OutDT)
                dat.Dispose()
            End Using
        Catch ex As Exception
            owhatHappened = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCID10Singular")), ex)
        End Try
        If Trans Is Nothing Then
            ReleaseDBConnection(oCnnX)
        End If
        If owhatHappened IsNot Nothing Then
            Throw owhatHappened
        End If
        Return OutDT
    End Function

    ''' <summary>
    ''' Appends one predicate for each filter field that is set, in a fixed order, and binds the
    ''' matching parameter on oCmd. The ByRef flag bWhere passes state both ways: the first
    ''' predicate written here gets WHERE and sets the flag, later ones get AND, and callers read
    ''' the flag afterwards to join their own predicates. A Nothing Filtro, or one with no fields
    ''' set, leaves sb and oCmd unchanged. Every predicate uses the P alias, so the caller's FROM
    ''' must name CID10 as P.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroCid10, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        ' Trata Filtros não nulos
        If Filtro IsNot Nothing Then

            ' Trata CodCid10
            If Filtro.CodCid10 IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CID10 = @CodCid10 ")
                oCmd.Parameters.AddWithValue("@CodCid10", Filtro.CodCid10.Value)
            End If

            ' Trata CodCid10I
            If Filtro.CodCid10I IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CID10 >= @CodCid10I ")
                oCmd.Parameters.AddWithValue("@CodCid10I", Filtro.CodCid10I.Value)
            End If

            ' Trata CodCid10F
            If Filtro.CodCid10F IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CID10 <= @CodCid10F ")
                oCmd.Parameters.AddWithValue("@CodCid10F", Filtro.CodCid10F.Value)
            End If

            ' Trata CodPai
            If Filtro.CodPai IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PAI = @CodPai ")
                ' An = or range comparison on COD_PAI never matches a row whose COD_PAI is NULL.
                ' Root rows therefore appear only through CodPaiIsNull or when no parent filter is
                ' set.
                oCmd.Parameters.AddWithValue("@CodPai", Filtro.CodPai.Value)
            End If

            ' Trata CodPaiI
            If Filtro.CodPaiI IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PAI >= @CodPaiI ")
                oCmd.Parameters.AddWithValue("@CodPaiI", Filtro.CodPaiI.Value)
            End If

            ' Trata CodPaiF
            If Filtro.CodPaiF IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PAI <= @CodPaiF ")
                oCmd.Parameters.AddWithValue("@CodPaiF", Filtro.CodPaiF.Value)
            End If

            ' Trata Codigo
            If Filtro.Codigo <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' LIKE uses Filtro.Codigo exactly as given, and no wildcards are added, so a value
                ' without % or _ matches only that exact code. In VB a Nothing string equals
                ' String.Empty, so Nothing and "" both skip this filter, here and for the other
                ' string fields below.
                sb.Append("	P.CODIGO LIKE @Codigo ")
                oCmd.Parameters.AddWithValue("@Codigo", Filtro.Codigo)
            End If

            ' Trata Descricao
            If Filtro.Descricao <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DESCRICAO LIKE @Descricao ")
                oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
            End If

            ' Trata SelecionarRegLocal
            If Filtro.SelecionarRegLocal IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SELECIONAR_REG_LOCAL = @SelecionarRegLocal ")
                ' For the flag filters, Nothing means any value. A set False matches only rows
                ' where the column is 0, not rows where it is NULL.
                oCmd.Parameters.AddWithValue("@SelecionarRegLocal", Filtro.SelecionarRegLocal.Value)
            End If

            ' Trata SelecionarRegTelefone
            If Filtro.SelecionarRegTelefone IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SELECIONAR_REG_TELEFONE = @SelecionarRegTelefone ")
                oCmd.Parameters.AddWithValue("@SelecionarRegTelefone", Filtro.SelecionarRegTelefone.Value)
            End If

            ' Trata SelecionarTransporte
            If Filtro.SelecionarTransporte IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SELECIONAR_TRANSPORTE = @SelecionarTransporte ")
                oCmd.Parameters.AddWithValue("@SelecionarTransporte", Filtro.SelecionarTransporte.Value)
            End If

            ' Trata SistemaCruz
            If Filtro.SistemaCruz IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SISTEMA_CRUZ = @SistemaCruz ")
                oCmd.Parameters.AddWithValue("@SistemaCruz", Filtro.SistemaCruz.Value)
            End If

            ' Trata VisualizarRegLocal
            If Filtro.VisualizarRegLocal IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.VISUALIZAR_REG_LOCAL = @VisualizarRegLocal ")
                oCmd.Parameters.AddWithValue("@VisualizarRegLocal", Filtro.VisualizarRegLocal.Value)
            End If

            ' Trata VisualizarRegTelefone
            If Filtro.VisualizarRegTelefone IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.VISUALIZAR_REG_TELEFONE = @VisualizarRegTelefone ")
                oCmd.Parameters.AddWithValue("@VisualizarRegTelefone", Filtro.VisualizarRegTelefone.Value)
            End If

            ' Trata VisualizarTransporte
            If Filtro.VisualizarTransporte IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.VISUALIZAR_TRANSPORTE = @VisualizarTransporte ")
                oCmd.Parameters.AddWithValue("@VisualizarTransporte", Filtro.VisualizarTransporte.Value)
            End If

            ' Trata DescricaoOuCodigo
            If Filtro.DescricaoOuCodigo <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' One parameter is used on both sides of the OR. The parentheses keep the OR from
                ' mixing with the AND-joined predicates around it. Example: "%ab%" matches a row
                ' whose description or code contains "ab".
                sb.Append("	( P.DESCRICAO LIKE @DescricaoOuCodigo OR P.CODIGO LIKE @DescricaoOuCodigo ) ")
                oCmd.Parameters.AddWithValue("@DescricaoOuCodigo", Filtro.DescricaoOuCodigo)
            End If

            ' Verifica CodPaiIsNull
            If Filtro.CodPaiIsNull IsNot Nothing AndAlso Filtro.CodPaiIsNull.Value Then
                ' Only a True CodPaiIsNull adds IS NULL; False and Nothing add nothing, and there
                ' is no IS NOT NULL form. If CodPai is also set, both predicates apply and no row
                ' can match.
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PAI IS NULL ")
            End If

            ' Trata Códigos NA Lista.
            If Filtro.ListaCodCid10 IsNot Nothing AndAlso Filtro.ListaCodCid10.Count > 0 Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The list values are written into the SQL text with ToString and joined with
                ' commas. For example, {4, 7, 9} gives "P.COD_CID10 IN (4,7,9)". A Nothing or
                ' empty list adds no predicate at all, so it does not mean "no rows".
                sb.AppendFormat(" P.COD_CID10 IN ({0}) ", String.Join(",", Filtro.ListaCodCid10.Select(Function(x) x.ToString).ToArray))
            End If

        End If
    End Sub

    ''' <summary>
    ''' Column list shared by Carrega, CarregaAK1, CarregaArray and CarregaDT. It must hold every
    ''' column name that CarregaDR reads. The text ends with "FROM CID10 P ", so callers append
    ''' WHERE or filters directly after it. CarregaDT's ORDER BY 3,2 depends on the column order
    ''' here, and the TOP rewrite depends on "SELECT" appearing only at the start.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New System.Text.StringBuilder
        sb.Append("SELECT	COD_CID10 ")
        sb.Append("	,COD_PAI ")
        sb.Append("	,CODIGO ")
        sb.Append("	,DESCRICAO ")
        sb.Append("	,SELECIONAR_REG_LOCAL ")
        sb.Append("	,SELECIONAR_REG_TELEFONE ")
        sb.Append("	,SELECIONAR_TRANSPORTE ")
        sb.Append("	,SISTEMA_CRUZ ")
        sb.Append("	,VISUALIZAR_REG_LOCAL ")
        sb.Append("	,VISUALIZAR_REG_TELEFONE ")
        sb.Append("	,VISUALIZAR_TRANSPORTE ")
        sb.Append("FROM	CID10 P ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies one reader row into obj's fields by column name, so the reader must carry every
    ''' column that SqlSelect lists. The tree and list queries select fewer columns and do not use
    ''' it. DBNull becomes Nothing for the nullable fields and String.Empty for CODIGO, DESCRICAO
    ''' and SISTEMA_CRUZ. Every field is overwritten, so no value from an earlier load survives.
    ''' Salva writes an empty string back as NULL, so these three fields keep the same value after a
    ''' save and reload.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOCid10)
        'Carrega o DataRecord
        If oDR("COD_CID10") IsNot DBNull.Value Then
            obj._CodCid10 = oDR("COD_CID10")
        Else
            obj._CodCid10 = Nothing
        End If

        If oDR("COD_PAI") IsNot DBNull.Value Then
            obj._CodPai = oDR("COD_PAI")
        Else
            obj._CodPai = Nothing
        End If

        If oDR("CODIGO") IsNot DBNull.Value Then
            obj._Codigo = oDR("CODIGO")
        Else
            obj._Codigo = String.Empty
        End If

        If oDR("DESCRICAO") IsNot DBNull.Value Then
            obj._Descricao = oDR("DESCRICAO")
        Else
            obj._Descricao = String.Empty
        End If

        If oDR("SELECIONAR_REG_LOCAL") IsNot DBNull.Value Then
            obj._SelecionarRegLocal = oDR("SELECIONAR_REG_LOCAL")
        Else
            obj._SelecionarRegLocal = Nothing
        End If

        If oDR("SELECIONAR_REG_TELEFONE") IsNot DBNull.Value Then
            obj._SelecionarRegTelefone = oDR("SELECIONAR_REG_TELEFONE")
        Else
            obj._SelecionarRegTelefone = Nothing
        End If

        If oDR("SELECIONAR_TRANSPORTE") IsNot DBNull.Value Then
            obj._SelecionarTransporte = oDR("SELECIONAR_TRANSPORTE")
        Else
            obj._SelecionarTransporte = Nothing
        End If

        If oDR("SISTEMA_CRUZ") IsNot DBNull.Value Then
            obj._SistemaCruz = oDR("SISTEMA_CRUZ")
        Else
            obj._SistemaCruz = String.Empty
        End If

        If oDR("VISUALIZAR_REG_LOCAL") IsNot DBNull.Value Then
            obj._VisualizarRegLocal = oDR("VISUALIZAR_REG_LOCAL")
        Else
            obj._VisualizarRegLocal = Nothing
        End If

        If oDR("VISUALIZAR_REG_TELEFONE") IsNot DBNull.Value Then
            obj._VisualizarRegTelefone = oDR("VISUALIZAR_REG_TELEFONE")
        Else
            obj._VisualizarRegTelefone = Nothing
        End If

        If oDR("VISUALIZAR_TRANSPORTE") IsNot DBNull.Value Then
            obj._VisualizarTransporte = oDR("VISUALIZAR_TRANSPORTE")
        Else
            obj._VisualizarTransporte = Nothing
        End If
    End Sub

    ' Salva um Value Object do tipo BOCid10 em um registro da tabela CID10
    ' Se os itens da chave primaria estiverem preenchidas, então fará um update
    ' Se não, um insert.
    ' 
    ' Entrada:
    '   ByRef obj As BOCid10          Value Object de BOCid10
    '   Trans As Trans                Opcional SqlTransaction caso o registro de CID10 esteja 
    '                                   sendo salvo dentro de uma transação
    ' Saída:
    '       ApplicationException caso SqlException
    '
    Public Shared Sub Salva(ByRef obj As BOCid10, Optional ByVal Trans As Object = Nothing)
        ' Inserts when obj._CodCid10 is Nothing, and otherwise updates the row with that key;
        ' after an insert, obj._CodCid10 holds the new identity. With no Trans it takes a
        ' connection for obj.CurrentDB, begins a transaction, and itself commits or rolls back and
        ' releases the connection. With a Trans it only runs its commands inside it and leaves
        ' commit, rollback and the connection to the caller. Every failure, including an update
        ' that changed no row, ends in an ApplicationException.
        Dim oCnnX As SqlConnection = Nothing
        Dim owhatHappened As ApplicationException = Nothing
        ' bNaoGerenciaTrans is True when the caller supplied the transaction. In that case every
        ' commit, rollback and release below is skipped.
        Dim bNaoGerenciaTrans As Boolean
        Dim bInclusao As Boolean
        Dim sbQuery As System.Text.StringBuilder

        ' Inicializando gerenciamento de transação, Conexão, etc....
        If Trans Is Nothing Then
            bNaoGerenciaTrans = False
            Try
                oCnnX = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCID10Singular")), ex)
            End Try
        Else
            bNaoGerenciaTrans = True
            oCnnX = Trans.Connection()
        End If

        Try
            If Not bNaoGerenciaTrans Then
                ' The Trans parameter is reused to hold the transaction begun here, so the code
                ' below handles both cases through the same variable.
                Trans = oCnnX.BeginTransaction()
            End If

            Using oCmdX As New SqlClient.SqlCommand
                oCmdX.Connection = oCnnX
                ' The command gets Trans in both cases. A caller's Trans must therefore be an
                ' SqlTransaction on the connection taken from it above.
                oCmdX.Transaction = Trans
                sbQuery = New Text.StringBuilder
                With oCmdX
                    ' The key field alone decides between insert and update. An object that
                    ' CarregaDR filled from a row with a COD_CID10 has the key set, so saving it
                    ' runs an update.
                    If obj._CodCid10 Is Nothing Then
                        bInclusao = True
                        sbQuery.Append("INSERT INTO CID10( ")
                        sbQuery.Append("	COD_PAI ")
                        sbQuery.Append("	,CODIGO ")
                        sbQuery.Append("	,DESCRICAO ")
                        sbQuery.Append("	,SELECIONAR_REG_LOCAL ")
                        sbQuery.Append("	,SELECIONAR_REG_TELEFONE ")
                        sbQuery.Append("	,SELECIONAR_TRANSPORTE ")
                        sbQuery.Append("	,SISTEMA_CRUZ ")
                        sbQuery.Append("	,VISUALIZAR_REG_LOCAL ")
                        sbQuery.Append("	,VISUALIZAR_REG_TELEFONE ")
                        sbQuery.Append("	,VISUALIZAR_TRANSPORTE ")
                        sbQuery.Append(") VALUES ( ")
                        sbQuery.Append("	@COD_PAI ")
                        sbQuery.Append("	,@CODIGO ")
                        sbQuery.Append("	,@DESCRICAO ")
                        sbQuery.Append("	,@SELECIONAR_REG_LOCAL ")
                        sbQuery.Append("	,@SELECIONAR_REG_TELEFONE ")
                        sbQuery.Append("	,@SELECIONAR_TRANSPORTE ")
                        sbQuery.Append("	,@SISTEMA_CRUZ ")
                        sbQuery.Append("	,@VISUALIZAR_REG_LOCAL ")
                        sbQuery.Append("	,@VISUALIZAR_REG_TELEFONE ")
                        sbQuery.Append("	,@VISUALIZAR_TRANSPORTE ")
                        sbQuery.Append(") ")
                    Else
                        sbQuery.Append("UPDATE CID10 SET ")
                        sbQuery.Append("	COD_PAI = @COD_PAI ")
                        sbQuery.Append("	,CODIGO = @CODIGO ")
                        sbQuery.Append("	,DESCRICAO = @DESCRICAO ")
                        sbQuery.Append("	,SELECIONAR_REG_LOCAL = @SELECIONAR_REG_LOCAL ")
                        sbQuery.Append("	,SELECIONAR_REG_TELEFONE = @SELECIONAR_REG_TELEFONE ")
                        sbQuery.Append("	,SELECIONAR_TRANSPORTE = @SELECIONAR_TRANSPORTE ")
                        sbQuery.Append("	,SISTEMA_CRUZ = @SISTEMA_CRUZ ")
                        sbQuery.Append("	,VISUALIZAR_REG_LOCAL = @VISUALIZAR_REG_LOCAL ")
                        sbQuery.Append("	,VISUALIZAR_REG_TELEFONE = @VISUALIZAR_REG_TELEFONE ")
                        sbQuery.Append("	,VISUALIZAR_TRANSPORTE = @VISUALIZAR_TRANSPORTE ")
                        sbQuery.Append("WHERE	COD_CID10 = @COD_CID10 ")
                        .Parameters.AddWithValue("@COD_CID10", obj._CodCid10.Value)
                    End If

                    ' Processa o parametro na condição de valor nulo
                    If obj._CodPai IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_PAI", obj._CodPai.Value)
                    Else
                        .Parameters.Add("@COD_PAI", SqlDbType.Int)
                        .Parameters("@COD_PAI").Value = DBNull.Value
                    End If

                    ' Processa o parametro na condição de valor nulo
                    If obj._Codigo <> String.Empty Then
                        .Parameters.AddWithValue("@CODIGO", obj._Codigo)
                    Else
                        .Parameters.Add("@CODIGO", SqlDbType.VarChar)
                        .Parameters("@CODIGO").Value = DBNull.Value
                    End If

                    ' Processa o parametro na condição de valor nulo
                    If obj._Descricao <> String.Empty Then
                        .Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
                    Else
                        .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                        .Parameters("@DESCRICAO").Value = DBNull.Value
                    End If

                    ' Processa o parametro na condição de valor nulo
                    If obj._SelecionarRegLocal IsNot Nothing Then
                        .Parameters.AddWithValue("@SELECIONAR_REG_LOCAL", obj._SelecionarRegLocal.Value)
                    Else
                        .Parameters.Add("@SELECIONAR_REG_LOCAL", SqlDbType.Bit)
                        .Parameters("@SELECIONAR_REG_LOCAL").Value = DBNull.Value
                    End If

                    ' Processa o parametro na condição de valor nulo
                    If obj._SelecionarRegTelefone IsNot Nothing Then
                        .Parameters.AddWithValue("@SELECIONAR_REG_TELEFONE", obj._SelecionarRegTelefone.Value)
                    Else
                        .Parameters.Add("@SELECIONAR_REG_TELEFONE", SqlDbType.Bit)
                        .Parameters("@SELECIONAR_REG_TELEFONE").Value = DBNull.Value
                    End If

                    ' Processa o parametro na condição de valor nulo
                    If obj._SelecionarTransporte IsNot Nothing Then
                        .Parameters.AddWithValue("@SELECIONAR_TRANSPORTE", obj._SelecionarTransporte.Value)
                    Else
                        .Parameters.Add("@SELECIONAR_TRANSPORTE", SqlDbType.Bit)
                        .Parameters("@SELECIONAR_TRANSPORTE").Value = DBNull.Value
                    End If

                    ' Processa o parametro na condição de valor nulo
                    If obj._SistemaCruz <> String.Empty Then
                        .Parameters.AddWithValue("@SISTEMA_CRUZ", obj._SistemaCruz)
                    Else
                        .Parameters.Add("@SISTEMA_CRUZ", SqlDbType.Char)
                        .Parameters("@SISTEMA_CRUZ").Value = DBNull.Value
                    End If

                    ' Processa o parametro na condição de valor nulo
                    If obj._VisualizarRegLocal IsNot Nothing Then
                        .Parameters.AddWithValue("@VISUALIZAR_REG_LOCAL", obj._VisualizarRegLocal.Value)
                    Else
                        .Parameters.Add("@VISUALIZAR_REG_LOCAL", SqlDbType.Bit)
                        .Parameters("@VISUALIZAR_REG_LOCAL").Value = DBNull.Value
                    End If

                    ' Processa o parametro na condição de valor nulo
                    If obj._VisualizarRegTelefone IsNot Nothing Then
                        .Parameters.AddWithValue("@VISUALIZAR_REG_TELEFONE", obj._VisualizarRegTelefone.Value)
                    Else
                        .Parameters.Add("@VISUALIZAR_REG_TELEFONE", SqlDbType.Bit)
                        .Parameters("@VISUALIZAR_REG_TELEFONE").Value = DBNull.Value
                    End If

                    ' Processa o parametro na condição de valor nulo
                    If obj._VisualizarTransporte IsNot Nothing Then
                        .Parameters.AddWithValue("@VISUALIZAR_TRANSPORTE", obj._VisualizarTransporte.Value)
                    Else
                        .Parameters.Add("@VISUALIZAR_TRANSPORTE", SqlDbType.Bit)
                        .Parameters("@VISUALIZAR_TRANSPORTE").Value = DBNull.Value
                    End If

                    .CommandText = sbQuery.ToString()
                    ' Zero affected rows counts as a failure; for an update it means no row with
                    ' that COD_CID10 exists any more. The error is stored and the transaction
                    ' begun here is rolled back. GoTo then leaves the Try, so Finally releases the
                    ' connection before EndMethod throws.
                    If .ExecuteNonQuery() = 0 Then
                        owhatHappened = New System.ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabCID10Singular")))
                        If Not bNaoGerenciaTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        GoTo EndMethod
                    End If
                End With

                ' After an insert, the parameters are cleared and SELECT @@IDENTITY runs on the
                ' same command, connection and transaction. It returns the last identity value
                ' created on that connection, and CInt stores it in obj._CodCid10. Run later, or
                ' on another connection, it would not return this row's key.
                If bInclusao Then
                    ' Limpando Parameter Collection
                    oCmdX.Parameters.Clear()
                    ' Criando comando que recupera o ID gerado no banco de dados
                    oCmdX.CommandText = "SELECT @@IDENTITY"
                    ' Executando comando e Pegando o ID gerado
                    obj._CodCid10 = CInt(oCmdX.ExecuteScalar())

                End If
            End Using

            ' The commit comes only after both the write and the identity read have succeeded.
            ' When this method owns the transaction, a failure in either step leaves nothing
            ' written.
            If Not bNaoGerenciaTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' An ex.Number equal to either duplicate-key constant gets a message naming CODIGO as
            ' the column that must not repeat. Any other SQL error gets the generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                owhatHappened = New System.ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabCID10Singular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmCid10ColCODIGO"))), ex)
            Else
                owhatHappened = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabCID10Singular")), ex)
            End If
            If Not bNaoGerenciaTrans AndAlso Trans IsNot Nothing Then
                ' Rollback is attempted only while the transaction still has a connection, because
                ' SqlTransaction reports Nothing there once the transaction is no longer usable.
                ' Dispose and clearing the reference run either way.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from inside Catch still runs Finally, so the connection is released and a
            ' failed insert's key is reset before the exception leaves the method.
            Throw owhatHappened
        Catch ex As Exception
            ' Any non-SQL failure, such as CInt failing on the identity value, gets the generic
            ' save message and the same rollback.
            owhatHappened = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabCID10Singular")), ex)
            If Not bNaoGerenciaTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw owhatHappened
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code.
            If bInclusao AndAlso owhatHappened IsNot Nothing Then obj._CodCid10 = Nothing
            ' Regras para gerenciamento de transação,
            ' Liberando conexão, etc...
            If Not bNaoGerenciaTrans Then
                ReleaseDBConnection(oCnnX)
            End If
        End Try

' Reached after a normal finish with no stored error, and from the GoTo on zero affected rows,
' which is the only path that throws here.
EndMethod:
        If owhatHappened IsNot Nothing Then
            Throw owhatHappened
        End If
    End Sub

    ''' <summary>
    ''' Deletes the row whose key is obj._CodCid10, with the same rules as Salva for its own or the
    ''' caller's transaction. obj._CodCid10 must be set: reading .Value of an unset key fails inside
    ''' the Try and is reported as a removal error after the rollback. A delete that matches no row
    ''' is not treated as an error. obj is not changed, so it still holds the removed row's key.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOCid10, Optional ByVal Trans As Object = Nothing)
        Dim oCnnX As SqlConnection = Nothing
        Dim owhatHappened As ApplicationException = Nothing
        Dim bNaoGerenciaTrans As Boolean
        Dim sbQuery As System.Text.StringBuilder

        ' Inicializando gerenciamento de transação, Conexão, etc....
        If Trans Is Nothing Then
            bNaoGerenciaTrans = False
            Try
                oCnnX = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCID10Singular")), ex)
            End Try
        Else
            bNaoGerenciaTrans = True
            oCnnX = Trans.Connection()
        End If

        Try
            If Not bNaoGerenciaTrans Then
                Trans = oCnnX.BeginTransaction()
            End If

            Using oCmdX As New SqlClient.SqlCommand
                oCmdX.Connection = oCnnX
                oCmdX.Transaction = Trans

                With oCmdX
                    sbQuery = New Text.StringBuilder
                    sbQuery.Append("DELETE FROM CID10 ")
                    sbQuery.Append("WHERE	COD_CID10 = @COD_CID10 ")
                    .Parameters.AddWithValue("@COD_CID10", obj._CodCid10.Value)
                    .CommandText = sbQuery.ToString()
                    ' The affected-row count is not checked.
                    .ExecuteNonQuery()
                End With
            End Using
            If Not bNaoGerenciaTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' An ex.Number equal to SQL_POSSUI_DEPENDENCIAS gets the dependency message; any other
            ' SQL error gets the generic removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                owhatHappened = New System.ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabCID10Singular")), ex)
            Else
                owhatHappened = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCID10Singular")), ex)
            End If
            ' Both Catch blocks only store the error, and it is thrown after the connection
            ' release below, so the release runs on every path.
            If Not bNaoGerenciaTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            owhatHappened = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCID10Singular")), ex)
            If Not bNaoGerenciaTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Regras para gerenciamento de transação,
        ' Liberando conexão, etc...
        If Not bNaoGerenciaTrans Then
            ' The connection is released only when it was obtained here. With a caller's
            ' transaction, the delete stays pending until the caller commits.
            ReleaseDBConnection(oCnnX)
        End If
        If owhatHappened IsNot Nothing Then
            Throw owhatHappened
        End If
    End Sub

End Class
