' Reads and writes rows of the TIPOS_SOCORRO table through SqlClient. It loads one row into a
' BOTipoSocorro, fills lists, tree nodes, a DataTable or an array, probes the row count and the
' highest timestamp, and inserts, updates and deletes. Every public method follows the same path:
' use the caller's transaction connection or open one, build the SQL in a StringBuilder, run it,
' release only a connection it opened, then rethrow any failure wrapped in an
' ApplicationException. Filtered queries share MontaFiltros; object loads share SqlSelect for the
' columns and CarregaDR for the mapping. Salva and Remove repeat each change on the copy of the
' table in the DBControl.UserDW database inside the same transaction.
Imports Microsoft.VisualBasic
Imports SyleNia
Imports TeldeRex
Imports System.Data.SqlClient

''' <summary>
''' Every member is Shared and no state is kept between calls, so each result depends only on the
''' arguments and on DBControl settings such as UtilizarLinkServer and UserDW.
''' </summary>
Public Class DBTipoSocorro
Friend BOTipoSocorro
    
    ' - abstração -
    Public Shared Function Carrega(ByRef obj As BOTipoSocorro, ByVal CodTs As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        
        ' Conn either comes from DBControl for obj.CurrentDB or is borrowed from Trans. ex
        ' collects a failure so the connection can be released before the exception is thrown.
        Dim Conn As SqlConnection = Nothing
        Dim SQL As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        ' Obtem conexão ao BD
        If Trans Is Nothing Then
            Try
                ' A connection failure is thrown at once, because nothing has been opened yet that
                ' would need releasing.
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                                                             ML.Valor("TabTIPOS_SOCORROSingular")), _
                                               exp)
            End Try
        Else
            ' Trans is declared As Object, so Connection and the assignment to
            ' cmdSelect.Transaction are late-bound. A borrowed connection belongs to the caller
            ' and is not released at the end.
            Conn = Trans.Connection
        End If

        Try

            ' monta a instrução SELECT
            SQL = New Text.StringBuilder()
            ' SqlSelect ends with "FROM TIPOS_SOCORRO P " and a trailing space, so the WHERE
            ' clause can be appended directly, giving "... FROM\tTIPOS_SOCORRO P WHERE  COD_TS =
            ' @COD_TS ".
            SQL.Append(SqlSelect())
            SQL.Append("WHERE  COD_TS = @COD_TS ")
            Using cmdSelect As New SqlCommand(SQL.ToString(), Conn)
                cmdSelect.Parameters.AddWithValue("@COD_TS", CodTs)

                ' Associa command à transação
                If Not Trans Is Nothing Then
                    ' SqlClient refuses to run a command on a connection with a pending local
                    ' transaction unless the command is enlisted in it, so the borrowed
                    ' transaction must be set here.
                    cmdSelect.Transaction = Trans
                End If

                DR = cmdSelect.ExecuteReader()

                ' Se encontrado, atribue dados do DR às propriedades do objeto
                If DR.Read() Then
                    bRet = True
                    CarregaDR(DR, obj)
                End If
                ' The reader is closed before the connection is released or reused, because an
                ' open reader keeps the connection busy for any other command.
                DR.Close()

            End Using

        Catch exp As Exception
            ' A failure in ExecuteReader or in CarregaDR lands here; the reader is closed and the
            ' wrapped exception is kept until the connection has been released.
            DBControl.FechaDataReader(DR)
            ' Cria nova exceção que será propagada
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                                                        ML.Valor("TabTIPOS_SOCORROSingular")), _
                                          exp)
        End Try

        ' The connection is released only when this call opened it; with a caller's transaction
        ' the caller still needs it.
        If Trans Is Nothing Then
            ' Libera conexão com o BD.
            DBControl.ReleaseDBConnection(Conn)
        End If

        ' Propaga a exceção se ocorreu. 
        If Not (ex Is Nothing) Then
            ' The original error stays as InnerException, so the SqlException detail is not lost.
            Throw ex
        End If

        ' True means a row with that COD_TS was found and copied into obj.
        Return bRet

    End Function
        
    ''' <summary>
    ''' Loads by exact DESCRICAO; if several rows match, only the first one read is used. Without
    ''' Trans it opens obj.CurrentDB. It has no As clause, so the Boolean
    ''' comes back as Object.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOTipoSocorro, ByVal Descricao As String, Optional ByVal Trans As Object = Nothing)
        
        ' Same connection, reader and error-deferral pattern as Carrega; only the WHERE column
        ' differs.
        Dim Conn As SqlConnection = Nothing
        Dim SQL As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        ' Obtem conexão ao BD
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                                                             ML.Valor("TabTIPOS_SOCORROSingular")), _
                                               exp)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try

            ' monta a instrução SELECT
            Using cmdSelect As New SqlCommand()
                SQL = New Text.StringBuilder()
                SQL.Append(SqlSelect())
                ' The match uses "=", so the description must be equal, unlike the LIKE used by
                ' the Descricao filter in MontaFiltros.
                SQL.Append("WHERE  DESCRICAO = @Descricao ")
                cmdSelect.Parameters.AddWithValue("@Descricao", Descricao)
                cmdSelect.CommandText = SQL.ToString()
                cmdSelect.Connection = Conn
                ' Associa command à transação
                If Not Trans Is Nothing Then
                    cmdSelect.Transaction = Trans
                End If

                DR = cmdSelect.ExecuteReader()

                ' Se encontrado, atribue dados do DR às propriedades do objeto
                If DR.Read() Then
                    bRet = True
                    CarregaDR(DR, obj)
                End If
                DR.Close()
                ' Clearing DR means a later FechaDataReader call receives Nothing instead of a
                ' reader that is already closed.
                DR = Nothing
            End Using

        Catch exp As Exception
            DBControl.FechaDataReader(DR)
            ' Cria nova exceção que será propagada
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                                                        ML.Valor("TabTIPOS_SOCORROSingular")), _
                                          exp)
        End Try

        If Trans Is Nothing Then
            ' Libera conexão com o BD.
            DBControl.ReleaseDBConnection(Conn)
        End If

        ' Propaga a exceção se ocorreu.
        If Not (ex Is Nothing) Then
            Throw ex
        End If

        Return bRet

    End Function
    
    ''' <summary>
    ''' Fills oList, a late-bound object with an Items collection, with one ListItem per row, text
    ''' DESCRICAO and value COD_TS, sorted by description. Codes whose values appear in
    ''' oExceptionList are left out. UseDB selects the database only when no transaction is passed.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTipoSocorro, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
            
        Dim Conn As SqlConnection = Nothing
        Dim SQL As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        ' Obtem conexão ao BD
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                                                             ML.Valor("TabTIPOS_SOCORROSingular")), _
                                               exp)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try

            ' monta a instrução SELECT
            Using oCmd As New SqlCommand()
                 
                SQL = New Text.StringBuilder()
                SQL.Append("SELECT" & vbTab)
                ' If not nMaxReg = 0 Then select Top
                If nMaxReg > 0 Then
                    ' nMaxReg limits the row count only when positive. For example 5 gives
                    ' "SELECT\tTOP 5 p.COD_TS, DESCRICAO"; 0 or a negative number returns every
                    ' row.
                    SQL.AppendFormat("TOP {0} ", nMaxReg.ToString())
                End If
                ' The column order matters: ORDER BY 2 sorts by DESCRICAO, and the loop below
                ' reads DR(0) and DR(1) by position.
                SQL.Append("p.COD_TS, DESCRICAO ")
                ' The alias P is required, because every condition MontaFiltros appends is written
                ' against P.
                SQL.Append("FROM" & vbTab & "TIPOS_SOCORRO AS P ")
                ' bWhere is passed ByRef, so after this call it tells the exclusion block whether
                ' a WHERE is already present and it must continue with AND.
                MontaFiltros(Filtro, SQL, oCmd, bWhere)

                
                ' Verifica se e necessario filtrar os itens da listbox de exceção
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        SQL.Append(" WHERE ")
                        bWhere = True
                    Else
                        SQL.Append(" AND ")
                    End If
                    SQL.Append(" COD_TS NOT IN ( ")
                    Dim sAux As New Text.StringBuilder()
                    Dim nParam As Integer = 0
                    ' Each excluded value gets its own parameter. Three items give "COD_TS NOT IN
                    ' ( @CodTsExc0,@CodTsExc1,@CodTsExc2 )". Every element must be a ListItem, or
                    ' the For Each cast fails.
                    For Each LstItem As ListItem In oExceptionList.Items
                       If sAux.Length > 0 Then sAux.Append(",")
                        sAux.Append("@CodTsExc" & nParam.ToString())
                        ' AddWithValue infers the SQL type from the .NET type of LstItem.Value,
                        ' and the server converts it when comparing with COD_TS.
                        oCmd.Parameters.AddWithValue("@CodTsExc" & nParam.ToString(), LstItem.Value)
                        nParam += 1
                    Next
                    SQL.Append(sAux.ToString())
                    SQL.Append(" ) ")
                End If

                SQL.Append("ORDER BY 2 ")

                oCmd.CommandText = SQL.ToString()
                oCmd.Connection = Conn

                ' Associa command à transação
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                DR = oCmd.ExecuteReader()

                ' The list is cleared only after ExecuteReader succeeded, so a failing query
                ' leaves the old items in place; a failure during reading can leave a partly
                ' filled list.
                oList.Items.Clear()
                While DR.Read()
                    oList.Items.Add(New ListItem(DR(1).ToString(), DR(0)))
                End While

                DR.Close()
                DR = Nothing

            End Using

        Catch exp As Exception
            ' Any failure, including one from the late-bound oList calls, is wrapped as a
            ' list-load error and rethrown after the connection is released.
            DBControl.FechaDataReader(DR)
            ' Cria nova exceção que será propagada
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), _
                                                        ML.Valor("TabTIPOS_SOCORROPlural")), _
                                          exp)
        End Try

        If Trans Is Nothing Then
            ' Libera conexão com o BD.
            DBControl.ReleaseDBConnection(Conn)
        End If

        ' Propaga a exceção se ocorreu.
        If Not (ex Is Nothing) Then
            Throw ex
        End If

    End Sub
    
    ''' <summary>
    ''' Same query as CarregaListaAK1Excecao; the only difference is the optional blank first entry
    ''' added after the list is cleared.
    ''' </summary>
    Public Shared Sub CarregaListaAK1ExcecaoListBox(ByVal oList As Object, ByVal Filtro As FiltroTipoSocorro, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
            
        Dim Conn As SqlConnection = Nothing
        Dim SQL As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        ' Obtem conexão ao BD
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                                                             ML.Valor("TabTIPOS_SOCORROSingular")), _
                                               exp)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try

            ' monta a instrução SELECT
            Using oCmd As New SqlCommand()
                 
                SQL = New Text.StringBuilder()
                SQL.Append("SELECT" & vbTab)
                ' If not nMaxReg = 0 Then select Top
                If nMaxReg > 0 Then
                    SQL.AppendFormat("TOP {0} ", nMaxReg.ToString())
                End If
                SQL.Append("p.COD_TS, DESCRICAO ")
                SQL.Append("FROM" & vbTab & "TIPOS_SOCORRO AS P ")
                MontaFiltros(Filtro, SQL, oCmd, bWhere)

                
                ' Verifica se e necessario filtrar os itens da listbox de exceção
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        SQL.Append(" WHERE ")
                        bWhere = True
                    Else
                        SQL.Append(" AND ")
                    End If
                    SQL.Append(" COD_TS NOT IN ( ")
                    Dim sAux As New Text.StringBuilder()
                    Dim nParam As Integer = 0
                    For Each LstItem As ListItem In oExceptionList.Items
                       If sAux.Length > 0 Then sAux.Append(",")
                        sAux.Append("@CodTsExc" & nParam.ToString())
                        oCmd.Parameters.AddWithValue("@CodTsExc" & nParam.ToString(), LstItem.Value)
                        nParam += 1
                    Next
                    SQL.Append(sAux.ToString())
                    SQL.Append(" ) ")
                End If

                SQL.Append("ORDER BY 2 ")

                oCmd.CommandText = SQL.ToString()
                oCmd.Connection = Conn

                ' Associa command à transação
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                ' HasRows reports whether the result has rows without consuming one, so the blank
                ' entry can be added before the first row is read.
                DR = oCmd.ExecuteReader()

                oList.Items.Clear()
                ' The blank item is added only when the query returned rows and
                ' bInserirVazioNoCombo is True or unset, so an empty result leaves the list empty.
                ' A Nothing Filtro counts as unset.
                If DR.HasRows AndAlso (Filtro Is Nothing OrElse (Filtro.bInserirVazioNoCombo.HasValue AndAlso Filtro.bInserirVazioNoCombo.Value) OrElse Not Filtro.bInserirVazioNoCombo.HasValue) Then
                    oList.Items.Add(New ListItem("", 0))
                End If
                
                ' Rows are appended after the blank entry, so when it is present it stays at index
                ' 0.
                While (DR.Read())
                    oList.Items.Add(New ListItem(DR(1).ToString(), DR(0)))
                End While

                DR.Close()
                DR = Nothing

            End Using

        Catch exp As Exception
            DBControl.FechaDataReader(DR)
            ' Cria nova exceção que será propagada
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), _
                                                        ML.Valor("TabTIPOS_SOCORROPlural")), _
                                          exp)
        End Try

        If Trans Is Nothing Then
            ' Libera conexão com o BD.
            DBControl.ReleaseDBConnection(Conn)
        End If

        ' Propaga a exceção se ocorreu.
        If Not (ex Is Nothing) Then
            Throw ex
        End If

    End Sub
  
    ''' <summary>
    ''' Appends one tree node per matching row to oList.Nodes, keyed by COD_TS and sorted by
    ''' description. A row with children gets a "..." placeholder child for CarregaNodoAK1 to
    ''' replace later. Without a transaction the Producao database is always used. Existing nodes in
    ''' oList are kept, and the new ones are added after them.
    ''' </summary>
    Public Shared Sub CarregaNodoExcecao(ByVal oList As Object, ByVal Filtro As FiltroTipoSocorro, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
            
        Dim Conn As SqlConnection = Nothing
        Dim SQL As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        ' Obtem conexão ao BD
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_SOCORROSingular")), exp)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            ' monta a instrução SELECT
            Using oCmd As New SqlCommand()
                SQL = New Text.StringBuilder()
                SQL.Append("SELECT" & vbTab)
                SQL.Append(" COD_TS, ")
                SQL.Append(" DESCRICAO, ")
                ' The correlated subquery counts the rows whose COD_PAI points at this row. A type
                ' with two children gets FILHOS = 2, and a leaf gets 0.
                SQL.Append(" (SELECT COUNT(*) FROM TIPOS_SOCORRO WHERE COD_PAI = P.COD_TS) AS FILHOS ")
                ' The alias P serves both the subquery and the conditions from MontaFiltros.
                SQL.Append("FROM" & vbTab & "TIPOS_SOCORRO P ")
                MontaFiltros(Filtro, SQL, oCmd, bWhere)

                
                ' Verifica se e necessario filtrar os itens da listbox de exceção
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        SQL.Append(" WHERE ")
                        bWhere = True
                    Else
                        SQL.Append(" AND ")
                    End If
                    SQL.Append(" COD_TS NOT IN ( ")
                    Dim sAux As New Text.StringBuilder()
                    Dim nParam As Integer = 0
                    For Each LstItem As ListItem In oExceptionList.Items
                       If sAux.Length > 0 Then sAux.Append(",")
                        sAux.Append("@CodTsExc" & nParam.ToString())
                        oCmd.Parameters.AddWithValue("@CodTsExc" & nParam.ToString(), LstItem.Value)
                        nParam += 1
                    Next
                    SQL.Append(sAux.ToString())
                    SQL.Append(" ) ")
                End If

                SQL.Append("ORDER BY 2 ")

                oCmd.CommandText = SQL.ToString()
                oCmd.Connection = Conn

                ' Associa command à transação
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                DR = oCmd.ExecuteReader()

                Dim oNodo As Windows.Forms.TreeNode
                While DR.Read()
                    ' Nodes.Add(key, text) uses COD_TS as the node key and DESCRICAO as its text.
                    ' Tag keeps the raw COD_TS value so a later handler can read the code from the
                    ' node.
                    oNodo = oList.Nodes.Add(DR("COD_TS"), DR("DESCRICAO"))
                    oNodo.Tag = DR("COD_TS")
                    oNodo.Name = DR("COD_TS")
                    ' The "..." child exists only so the tree shows an expand mark; CarregaNodoAK1
                    ' clears it when the real children are loaded.
                    If DR("FILHOS") <> 0 Then
                        oNodo.Nodes.Add("...")
                    End If
                End While

                DR.Close()
                DR = Nothing

            End Using

        Catch exp As Exception
            ' The same cleanup and deferred rethrow as the list loaders, with the error key used
            ' for tree loads.
            DBControl.FechaDataReader(DR)
            ' Cria nova exceção que será propagada
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabTIPOS_SOCORROPlural")), exp)
        End Try

        ' Libera conexão com o BD.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        ' Propaga a exceção se ocorreu.
        If Not (ex Is Nothing) Then
            Throw ex
        End If

    End Sub
    
    ''' <summary>
    ''' Loads the direct children of CodPai, or the root types when CodPai is Nothing, into
    ''' oNodoPai.Nodes, replacing what was there. It always opens its own Producao connection and
    ''' takes no transaction or filter object. Local adds one visibility condition.
    ''' </summary>
    Public Shared Sub CarregaNodoAK1(ByVal oNodoPai As Object, ByVal CodPai As Integer?, ByVal Local As eLocalTipoSocorro)
        
        Dim Conn As SqlConnection = Nothing
        Dim SQL As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing

        ' Obtem conexão ao BD
        Try
            Conn = DBControl.GetDBConnection(eDatabases.Producao)
        Catch exp As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                                                         ML.Valor("TabTIPOS_SOCORROSingular")), _
                                           exp)
        End Try

        Try

            ' monta a instrução SELECT
            Using oCmd As New SqlCommand()

                SQL = New Text.StringBuilder()
                SQL.Append("SELECT" & vbTab)
                SQL.Append(" COD_TS, ")
                SQL.Append(" DESCRICAO, ")
                SQL.Append(" (SELECT COUNT(*) FROM TIPOS_SOCORRO WHERE COD_PAI = P.COD_TS) AS FILHOS ")
                SQL.Append("FROM" & vbTab & "TIPOS_SOCORRO P ")
                ' SQL "= NULL" never matches, so the root case needs IS NULL. For example CodPai =
                ' 7 gives "WHERE COD_PAI = @CodPai" with 7 bound, and Nothing gives "WHERE COD_PAI
                ' IS NULL".
                If CodPai.HasValue Then
                    SQL.Append(" WHERE COD_PAI = @CodPai ")
                    oCmd.Parameters.AddWithValue("@CodPai", CodPai.Value)
                Else
                    SQL.Append(" WHERE COD_PAI IS NULL ")
                End If
                
                ' Filtro de local
                Select Case Local
                    Case eLocalTipoSocorro.RegLocal
                    SQL.Append(" AND VISUALIZAR_REG_LOCAL = 1 ")
                    Case eLocalTipoSocorro.RegTelefone
                    SQL.Append(" AND VISUALIZAR_REG_TELEFONE = 1 ")
                
                End Select

                SQL.Append("ORDER BY 2 ")

                oCmd.CommandText = SQL.ToString()
                oCmd.Connection = Conn

                DR = oCmd.ExecuteReader()

                Dim oNodo As Windows.Forms.TreeNode
                ' Clearing first removes the "..." placeholder added by the earlier load, so the
                ' node ends with only its real children, each with its own placeholder if it has
                ' children.
                oNodoPai.Nodes.Clear()
                While DR.Read()
                    oNodo = oNodoPai.Nodes.Add(DR("COD_TS"), DR("DESCRICAO"))
                    oNodo.Tag = DR("COD_TS")
                    oNodo.Name = DR("COD_TS")
                    If DR("FILHOS") <> 0 Then 
                        oNodo.Nodes.Add("...")
                    End If
                End While

                DR.Close()
                DR = Nothing

            End Using

        Catch exp As Exception
            DBControl.FechaDataReader(DR)
            ' Cria nova exceção que será propagada
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), _
                                                        ML.Valor("TabTIPOS_SOCORROPlural")), _
                                          exp)
        End Try

        ' Libera conexão com o BD.
        DBControl.ReleaseDBConnection(Conn)

        ' Propaga a exceção se ocorreu.
        If Not (ex Is Nothing) Then
            Throw ex
        End If

    End Sub
    
    ''' <summary>
    ''' Returns every SqlSelect column for the filtered rows in a DataTable. The adapter creates the
    ''' table's columns from the result, so they are named like the selected columns.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroTipoSocorro, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
            
        Dim Conn As SqlConnection = Nothing
        Dim SQL As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim oDT As DataTable = New DataTable

        ' Obtem conexão ao BD
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_SOCORROSingular")), exp)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try

            ' monta a instrução SELECT
            Using oCmd As New SqlCommand()

                SQL = New Text.StringBuilder()
                SQL.Append(SqlSelect())
                ' If not nMaxReg = 0 Then select Top
                If nMaxReg > 0 Then
                    ' Replace changes every "SELECT" already in the builder. At this point only
                    ' the one from SqlSelect is there, so nMaxReg = 10 gives "SELECT TOP
                    ' 10\tCOD_PAI ...". Doing it before MontaFiltros keeps the SELECT in the
                    ' CodEspecialidade subquery untouched.
                    SQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If
                MontaFiltros(Filtro, SQL, oCmd, bWhere)
                ' In SqlSelect the second column is COD_TS, not DESCRICAO, so this table is
                ' ordered by code.
                SQL.Append("ORDER BY 2 ")
                
                oCmd.CommandText = SQL.ToString()
                oCmd.Connection = Conn

                ' Associa command à transação
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDT = New DataTable()
                Dim da As New SqlDataAdapter(oCmd)
                ' Fill reads every row into oDT; no reader is kept afterwards, which is why the
                ' catch below has nothing to close.
                da.Fill(oDT)
                da.Dispose()
            End Using

        Catch exp As Exception
            ' Cria nova exceção que será propagada
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTIPOS_SOCORROSingular")), exp)
        End Try

        If Trans Is Nothing Then
            ' Libera conexão com o BD.
            DBControl.ReleaseDBConnection(Conn)
        End If

        ' Propaga a exceção se ocorreu.
        If Not (ex Is Nothing) Then
            Throw ex
        End If

        ' On failure the exception is thrown, so a returned table always holds the full result.
        Return oDT

    End Function
    
    ''' <summary>
    ''' Builds one new BOTipoSocorro per filtered row through CarregaDR and returns them as an
    ''' array. No ORDER BY is appended, so the array follows the order in which the server returns
    ''' the rows.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroTipoSocorro, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOTipoSocorro()
            
        Dim Conn As SqlConnection = Nothing
        Dim SQL As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim al As New ArrayList

        ' Obtem conexão ao BD
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_SOCORROSingular")), exp)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try

            ' monta a instrução SELECT
            Using oCmd As New SqlCommand()

                SQL = New Text.StringBuilder()
                SQL.Append(SqlSelect())
                ' If not nMaxReg = 0 Then select Top
                If nMaxReg > 0 Then
                    SQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If
                MontaFiltros(Filtro, SQL, oCmd, bWhere)

                oCmd.CommandText = SQL.ToString()
                oCmd.Connection = Conn

                ' Associa command à transação
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                DR = oCmd.ExecuteReader()

                Dim obj As BOTipoSocorro
                While DR.Read()
                    obj = New BOTipoSocorro
                    ' Each row gets its own object, so no two array elements share field values by
                    ' reference.
                    CarregaDR(DR, obj)
                    al.Add(obj)
                End While

                DR.Close()
                DR = Nothing

            End Using

        Catch exp As Exception
            DBControl.FechaDataReader(DR)
            ' Cria nova exceção que será propagada
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTIPOS_SOCORROSingular")), exp)
        End Try

        If Trans Is Nothing Then
            ' Libera conexão com o BD.
            DBControl.ReleaseDBConnection(Conn)
        End If

        ' Propaga a exceção se ocorreu.
        If Not (ex Is Nothing) Then
            Throw ex
        End If

        ' ToArray(Type) creates an array of BOTipoSocorro that CType only retypes. No rows give a
        ' zero-length array, not Nothing.
        Return CType(al.ToArray(GetType(BOTipoSocorro)), BOTipoSocorro())

    End Function
    
    ''' <summary>
    ''' Writes into oDados the number of filtered rows and their highest TSTAMP as an integer.
    ''' Comparing these with values obtained earlier shows whether rows were added, removed or
    ''' stamped again. If the query fails, oDados is left as it was and the wrapped error is thrown.
    ''' </summary>
    Public Shared Sub InfoDados(ByRef oDados As CacheInfoDados, ByVal oFiltro As FiltroTipoSocorro, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
            
        Dim Conn As SqlConnection = Nothing
        Dim SQL As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        ' Obtem conexão ao BD
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_SOCORROSingular")), exp)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            ' monta a instrução SELECT
            Using oCmd As New SqlCommand()

                SQL = New Text.StringBuilder()
                SQL.Append("SELECT" & vbTab)
                SQL.Append("COUNT(*) CONTA,   ")
                ' TSTAMP is cast to INT as in SqlSelect and the Timestamp filter, so the maximum
                ' can be compared directly with Filtro.Timestamp and the objects' _Tstamp.
                SQL.Append("CAST(MAX( P.[TSTAMP]) AS INT ) MAX_TS ")
                SQL.Append("FROM" & vbTab & "TIPOS_SOCORRO AS P ")
                MontaFiltros(oFiltro, SQL, oCmd, bWhere)

                oCmd.CommandText = SQL.ToString()
                oCmd.Connection = Conn

                ' Associa command à transação
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                ' An aggregate without GROUP BY always yields exactly one row, so DR.Read() is
                ' True even when no row matches the filter.
                DR = oCmd.ExecuteReader()

                If DR.Read() Then
                    ' COUNT(*) returns 0, never NULL, for an empty set, so nConta is always set
                    ' here.
                    If Not DR("CONTA") Is DBNull.Value Then
                        oDados.nConta = CInt(DR("CONTA"))
                    End If
                    If Not DR("MAX_TS") Is DBNull.Value Then
                        oDados.nMaxTS = DR("MAX_TS")
                    Else
                        ' MAX over zero rows is NULL, so an empty filter result clears nMaxTS
                        ' instead of keeping an older maximum.
                        oDados.nMaxTS = Nothing
                    End If

                End If

                DR.Close()
                DR = Nothing

            End Using

        Catch exp As Exception
            DBControl.FechaDataReader(DR)
            ' Cria nova exceção que será propagada
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTIPOS_SOCORROPlural")), exp)
        End Try

        If Trans Is Nothing Then
            ' Libera conexão com o BD.
            DBControl.ReleaseDBConnection(Conn)
        End If

        ' Propaga a exceção se ocorreu.
        If Not (ex Is Nothing) Then
            Throw ex
        End If

    End Sub
      
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTipoSocorro, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

        If Not Filtro Is Nothing Then

            ' Filtro por FiltroTipoSocorro.CodEspecialidade
            If Filtro.CodEspecialidade.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' A row is kept only if ESPECIALIDADES_SOCORROS links its COD_TS to the given
            ' specialty code.
            sb.Append(vbTab & "P.COD_TS IN (SELECT ES.COD_TS FROM ESPECIALIDADES_SOCORROS ES WHERE ES.COD_TS = P.COD_TS AND ES.COD_ESPECIALIDADE = @CodEspecialidade) ")
            ' Each filter uses its own parameter name, so the caller must not have added the same
            ' names to oCmd beforehand.
            oCmd.Parameters.AddWithValue("@CodEspecialidade", Filtro.CodEspecialidade.Value)
            End If

            ' Filtro por FiltroTipoSocorro.CodPai
            If Filtro.CodPai.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_PAI = @CodPai ")
            oCmd.Parameters.AddWithValue("@CodPai", Filtro.CodPai.Value)
            End If

            ' Filtro por FiltroTipoSocorro.CodPaiI
            If Filtro.CodPaiI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_PAI >= @CodPaiI ")
            oCmd.Parameters.AddWithValue("@CodPaiI", Filtro.CodPaiI.Value)
            End If

            ' Filtro por FiltroTipoSocorro.CodPaiF
            If Filtro.CodPaiF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_PAI <= @CodPaiF ")
            oCmd.Parameters.AddWithValue("@CodPaiF", Filtro.CodPaiF.Value)
            End If

            ' Filtro por FiltroTipoSocorro.CodTs
            If Filtro.CodTs.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_TS = @CodTs ")
            oCmd.Parameters.AddWithValue("@CodTs", Filtro.CodTs.Value)
            End If

            ' Filtro por FiltroTipoSocorro.CodTsI
            If Filtro.CodTsI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_TS >= @CodTsI ")
            oCmd.Parameters.AddWithValue("@CodTsI", Filtro.CodTsI.Value)
            End If

            ' Filtro por FiltroTipoSocorro.CodTsF
            If Filtro.CodTsF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_TS <= @CodTsF ")
            oCmd.Parameters.AddWithValue("@CodTsF", Filtro.CodTsF.Value)
            End If

            ' Filtro por FiltroTipoSocorro.Descricao
            If Not Filtro.Descricao = String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.DESCRICAO LIKE @Descricao ")
            oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
            End If

            ' Filtro por FiltroTipoSocorro.SelecionarRegLocal
            If Filtro.SelecionarRegLocal.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.SELECIONAR_REG_LOCAL = @SelecionarRegLocal ")
            oCmd.Parameters.AddWithValue("@SelecionarRegLocal", Filtro.SelecionarRegLocal.Value)
            End If

            ' Filtro por FiltroTipoSocorro.SelecionarRegTelefone
            If Filtro.SelecionarRegTelefone.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.SELECIONAR_REG_TELEFONE = @SelecionarRegTelefone ")
            oCmd.Parameters.AddWithValue("@SelecionarRegTelefone", Filtro.SelecionarRegTelefone.Value)
            End If

            ' Filtro por FiltroTipoSocorro.VisualizarRegLocal
            If Filtro.VisualizarRegLocal.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.VISUALIZAR_REG_LOCAL = @VisualizarRegLocal ")
            oCmd.Parameters.AddWithValue("@VisualizarRegLocal", Filtro.VisualizarRegLocal.Value)
            End If

            ' Filtro por FiltroTipoSocorro.VisualizarRegTelefone
            If Filtro.VisualizarRegTelefone.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.VISUALIZAR_REG_TELEFONE = @VisualizarRegTelefone ")
            oCmd.Parameters.AddWithValue("@VisualizarRegTelefone", Filtro.VisualizarRegTelefone.Value)
            End If

            ' Filtro por FiltroTipoSocorro.CodPaiNull
            If Filtro.CodPaiNull.HasValue AndAlso Filtro.CodPaiNull.Value Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_PAI IS NULL ")
            End If

            ' Filtro por FiltroTipoSocorro.Timestamp
            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The value is written into the SQL text, not bound as a parameter, and keeps rows
                ' whose cast TSTAMP is strictly greater. For example 1500 gives " CAST(P.TSTAMP AS
                ' INT) > 1500 ".
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

            ' The integer codes are joined into the text: a list {4, 9} gives " P.COD_TS IN (4,9)
            ' ". An empty list adds nothing, so no empty IN () is produced.
            If Not Filtro.ListaCodTs Is Nothing AndAlso Filtro.ListaCodTs.Count > 0 Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.AppendFormat(" P.COD_TS IN ({0}) ", String.Join(",", Filtro.ListaCodTs.
                                                                       Select(Function(x As Integer) x.ToString).
                                                                       ToArray))
            End If

        End If

    End Sub
    
    ''' <summary>
    ''' Returns the shared column list for object loads, ending after "FROM TIPOS_SOCORRO P " with
    ''' no WHERE, so callers can append MontaFiltros output or their own WHERE and ORDER BY.
    ''' CarregaDR reads these columns by name, so any change here must keep all nine columns and
    ''' their names.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        ' Recordatório para consistencia e facilidade de uso
        ' Esta deve ser a ordem de definição desta função:
        ' * InfoDados
        ' * MontaFiltros
        ' * SqlSelect
        ' * CarregaDR
        ' * Salva
        ' * Remove

        Dim sb As New Text.StringBuilder()
        ' COD_PAI comes first, so ORDER BY 2 on this list sorts by COD_TS.
        sb.Append("SELECT" & vbTab & "COD_PAI ")
        sb.Append(vbTab & ", COD_TS ")
        sb.Append(vbTab & ", DESCRICAO ")
        sb.Append(vbTab & ", SELECIONAR_REG_LOCAL ")
        sb.Append(vbTab & ", SELECIONAR_REG_TELEFONE ")
        ' TSTAMP is returned as INT so it fits the object's field. Salva compares it as
        ' INT for its concurrency check, and InfoDados and the Timestamp filter use the same
        ' cast.
        sb.Append(vbTab & ", CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append(vbTab & ", VISUALIZAR_REG_LOCAL ")
        sb.Append(vbTab & ", VISUALIZAR_REG_TELEFONE ")
        ' PCNES, like DESCRICAO, turns NULL into String.Empty when read and back into NULL when
        ' saved.
        sb.Append(" , PCNES ")
        sb.Append("FROM" & vbTab & "TIPOS_SOCORRO P ")
        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Copies one reader row into obj by column name. A NULL value sets the field to Nothing, or to
    ''' String.Empty for the two text columns, so a reused object carries no value over from an
    ''' earlier row. A reader without any of these columns makes the indexer throw.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOTipoSocorro)

        If Not oDR("COD_PAI") Is DBNull.Value Then
            obj._CodPai = oDR("COD_PAI")
        Else
            obj._CodPai = Nothing
        End If

        If Not oDR("COD_TS") Is DBNull.Value Then
            obj._CodTs = oDR("COD_TS")
        Else
            obj._CodTs = Nothing
        End If

        If Not oDR("DESCRICAO") Is DBNull.Value Then
            obj._Descricao = oDR("DESCRICAO")
        Else
            ' A NULL text becomes String.Empty, and ParametrosSqlCommand saves String.Empty as
            ' NULL, so a NULL description survives a load-and-save round trip.
            obj._Descricao = String.Empty
        End If
        If Not oDR("SELECIONAR_REG_LOCAL") Is DBNull.Value Then
            obj._SelecionarRegLocal = oDR("SELECIONAR_REG_LOCAL")
        Else
            obj._SelecionarRegLocal = Nothing
        End If
        If Not oDR("SELECIONAR_REG_TELEFONE") Is DBNull.Value Then
            obj._SelecionarRegTelefone = oDR("SELECIONAR_REG_TELEFONE")
        Else
            obj._SelecionarRegTelefone = Nothing
        End If
        If Not oDR("TSTAMP") Is DBNull.Value Then
            ' The value is already an integer because SqlSelect casts TSTAMP; Salva compares
            ' against exactly this value.
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If
        If Not oDR("VISUALIZAR_REG_LOCAL") Is DBNull.Value Then
            obj._VisualizarRegLocal = oDR("VISUALIZAR_REG_LOCAL")
        Else
            obj._VisualizarRegLocal = Nothing
        End If
        If Not oDR("VISUALIZAR_REG_TELEFONE") Is DBNull.Value Then
            obj._VisualizarRegTelefone = oDR("VISUALIZAR_REG_TELEFONE")
        Else
            obj._VisualizarRegTelefone = Nothing
        End If
        If Not oDR("PCNES") Is DBNull.Value Then
            obj._PCNES = oDR("PCNES")
        Else
            obj._PCNES = String.Empty
        End If

    End Sub
    
    ''' <summary>
    ''' Inserts when obj._CodTs is Nothing, otherwise updates under an optimistic TSTAMP check, then
    ''' reads the new TSTAMP back into obj and makes the same change in the UserDW copy of the
    ''' table. Without Trans it opens obj.CurrentDB, runs in its own transaction and commits only if
    ''' every step wrote a row. With Trans, committing or rolling back is left to the caller.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOTipoSocorro, Optional ByVal Trans As Object = Nothing)

        Dim Conn As SqlConnection = Nothing
        Dim SQL As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bInclusao As Boolean
        Dim bExistTrans As Boolean
        Dim sTable As String

        If Trans Is Nothing Then
            bExistTrans = False
            Try
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                                                             ML.Valor("TabTIPOS_SOCORROSingular")), _
                                               exp)
            End Try
        Else
            bExistTrans = True
            Conn = Trans.Connection
        End If

        Try
            If Not bExistTrans Then
                ' Its own transaction makes the main write and the UserDW write commit or roll
                ' back together.
                Trans = Conn.BeginTransaction()
            End If
            Using cmdUpdIns As New SqlCommand()
                cmdUpdIns.Connection = Conn
                cmdUpdIns.Transaction = Trans

                If DBControl.UtilizarLinkServer Then
                    ' SQL Server requires XACT_ABORT ON to modify data through a linked server
                    ' inside a transaction, and with it a runtime error rolls back the whole
                    ' transaction.
                    cmdUpdIns.CommandText = "SET XACT_ABORT ON"
                    cmdUpdIns.ExecuteNonQuery()
                End If

                ' Monta a instrução SQL para inclusão ou atualização
                ' Rotina que deve atribuir valores aos parametros
                SQL = New Text.StringBuilder()
                ' No code yet means a new row; the server generates COD_TS, which is why the
                ' INSERT has no COD_TS column.
                If obj._CodTs Is Nothing Then
                    bInclusao = True
                    SQL.Append("INSERT INTO TIPOS_SOCORRO( ")
                    SQL.Append(vbTab & "COD_PAI ")
                    SQL.Append(vbTab & ",DESCRICAO ")
                    SQL.Append(vbTab & ",SELECIONAR_REG_LOCAL ")
                    SQL.Append(vbTab & ",SELECIONAR_REG_TELEFONE ")
                    SQL.Append(vbTab & ",VISUALIZAR_REG_LOCAL ")
                    SQL.Append(vbTab & ",VISUALIZAR_REG_TELEFONE ")
                    SQL.Append(" , PCNES ")
                    SQL.Append(") VALUES ( ")
                    SQL.Append(vbTab & "@COD_PAI ")
                    SQL.Append(vbTab & ",@DESCRICAO ")
                    SQL.Append(vbTab & ",@SELECIONAR_REG_LOCAL ")
                    SQL.Append(vbTab & ",@SELECIONAR_REG_TELEFONE ")
                    SQL.Append(vbTab & ",@VISUALIZAR_REG_LOCAL ")
                    SQL.Append(vbTab & ",@VISUALIZAR_REG_TELEFONE ")
                    SQL.Append(" ,@PCNES ")
                    SQL.Append(") ")
                Else
                    SQL.Append("UPDATE TIPOS_SOCORRO SET ")
                    SQL.Append(vbTab & "COD_PAI = @COD_PAI ")
                    SQL.Append(vbTab & ",DESCRICAO = @DESCRICAO ")
                    SQL.Append(vbTab & ",SELECIONAR_REG_LOCAL = @SELECIONAR_REG_LOCAL ")
                    SQL.Append(vbTab & ",SELECIONAR_REG_TELEFONE = @SELECIONAR_REG_TELEFONE ")
                    SQL.Append(vbTab & ",VISUALIZAR_REG_LOCAL = @VISUALIZAR_REG_LOCAL ")
                    SQL.Append(vbTab & ",VISUALIZAR_REG_TELEFONE = @VISUALIZAR_REG_TELEFONE ")
                    SQL.Append(" , PCNES = @PCNES ")
                    SQL.Append("WHERE" & vbTab & "COD_TS = @COD_TS ")
                    ' Optimistic concurrency check. The UPDATE matches only if TSTAMP still equals
                    ' the value CarregaDR read. SqlSelect returned that value cast to INT, so the
                    ' column is cast to INT here too. If another session changed the row since it
                    ' was loaded, no row matches and the zero-count branch below reports
                    ' WDadoAlteradoM.
                    SQL.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                    ' Added before ParametrosSqlCommand so the UPDATE has every parameter when it
                    ' runs; @COD_TS is added there because _CodTs is set.
                    cmdUpdIns.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                End If

                ' On insert _CodTs is Nothing, so no @COD_TS parameter is added, and the INSERT
                ' text does not use one.
                ParametrosSqlCommand(cmdUpdIns, obj)

                cmdUpdIns.CommandText = SQL.ToString()

                ' Zero rows on an update means COD_TS no longer exists or TSTAMP changed since the
                ' load. Exit Try skips to Finally, and the error is thrown after the If below. An
                ' own transaction is rolled back first.
                If cmdUpdIns.ExecuteNonQuery() = 0 Then
                    ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), _
                                                                ML.Valor("TabTIPOS_SOCORROSingular")))
                    If Not bExistTrans Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If
                ' After an insert, @@IDENTITY is the last identity value generated in this
                ' session, in any scope. The refreshed TSTAMP lets the next Salva on the same obj
                ' pass the concurrency check; keeping the old value would make that update match
                ' no row.
                cmdUpdIns.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM TIPOS_SOCORRO WHERE COD_TS = " & If(bInclusao, "@@IDENTITY", "@COD_TS")
                obj._Tstamp = CInt(cmdUpdIns.ExecuteScalar)

                If DBControl.UtilizarLinkServer Then
                    ' The copy lives in the database named by DBControl.UserDW, reached through
                    ' the linked-server prefix when UtilizarLinkServer is set and directly
                    ' otherwise.
                    sTable = String.Format("SAPH_Historico.{0}.dbo.TIPOS_SOCORRO", DBControl.UserDW)
                Else
                    sTable = String.Format("{0}.dbo.TIPOS_SOCORRO", DBControl.UserDW)
                End If

                SQL = New Text.StringBuilder()
                If bInclusao Then
                    ' The old parameters are dropped before SELECT @@IDENTITY. Setting _CodTs next
                    ' lets ParametrosSqlCommand add @COD_TS, so the copy gets the same code as the
                    ' main row; this must happen before the call below.
                    cmdUpdIns.Parameters.Clear()
                    cmdUpdIns.CommandText = "SELECT @@IDENTITY"
                    obj._CodTs = CInt(cmdUpdIns.ExecuteScalar())
                    ' Inclusão do registro no DataWarehouse
                    SQL.Append(String.Format("INSERT INTO {0}(" & _
                                 "COD_PAI, " & _
                                 "COD_TS, " & _
                                 "DESCRICAO, " & _
                                 "SELECIONAR_REG_LOCAL, " & _
                                 "SELECIONAR_REG_TELEFONE, " & _
                                 "VISUALIZAR_REG_LOCAL, " & _
                                 "VISUALIZAR_REG_TELEFONE, " & _
                                 "PCNES ", sTable))
                    SQL.Append(") VALUES ( ")
                    SQL.Append(vbTab & "@COD_PAI ")
                    SQL.Append(vbTab & ",@COD_TS ")
                    SQL.Append(vbTab & ",@DESCRICAO ")
                    SQL.Append(vbTab & ",@SELECIONAR_REG_LOCAL ")
                    SQL.Append(vbTab & ",@SELECIONAR_REG_TELEFONE ")
                    SQL.Append(vbTab & ",@VISUALIZAR_REG_LOCAL ")
                    SQL.Append(vbTab & ",@VISUALIZAR_REG_TELEFONE ")
                    SQL.Append(" ,@PCNES ")
                    SQL.Append(") ")
                Else
                    ' ParametrosSqlCommand adds every parameter again, so the collection is
                    ' cleared to avoid duplicate names. The copy's UPDATE has no TSTAMP condition.
                    cmdUpdIns.Parameters.Clear()
                    SQL.Append(String.Format("UPDATE {0} SET ", sTable))
                    SQL.Append(vbTab & "COD_PAI = @COD_PAI ")
                    SQL.Append(vbTab & ",DESCRICAO = @DESCRICAO ")
                    SQL.Append(vbTab & ",SELECIONAR_REG_LOCAL = @SELECIONAR_REG_LOCAL ")
                    SQL.Append(vbTab & ",SELECIONAR_REG_TELEFONE = @SELECIONAR_REG_TELEFONE ")
                    SQL.Append(vbTab & ",VISUALIZAR_REG_LOCAL = @VISUALIZAR_REG_LOCAL ")
                    SQL.Append(vbTab & ",VISUALIZAR_REG_TELEFONE = @VISUALIZAR_REG_TELEFONE ")
                    SQL.Append(" , PCNES = @PCNES ")
                    SQL.Append("WHERE" & vbTab & "COD_TS = @COD_TS ")
                End If
                ' The same field values as the main write are bound, so both tables receive
                ' identical data.
                ParametrosSqlCommand(cmdUpdIns, obj)
                cmdUpdIns.CommandText = SQL.ToString()

                ' Zero rows here means the copy had no row with this COD_TS; it is reported the
                ' same way as a concurrency conflict and the whole save is undone.
                If cmdUpdIns.ExecuteNonQuery() = 0 Then
                    ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), _
                                                                ML.Valor("TabTIPOS_SOCORROSingular")))
                    If Not bExistTrans Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If
            End Using
            If Not bExistTrans Then
                ' Reached only when both writes changed a row; with a caller's transaction nothing
                ' is committed here.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch exp As SqlException
            ' Duplicate-key errors are reported as an already-registered error that names the
            ' description column, which tells the user that another type has the same description.
            If exp.Number = SQL_CHAVE_DUPLICADA Or exp.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), _
                                                            ML.Valor("TabTIPOS_SOCORROSingular"), _
                                                            String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTiposSocorrosColDESCRICAO"))), _
                                              exp)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                                                            ML.Valor("TabTIPOS_SOCORROSingular")), _
                                              exp)
            End If
            If Not bExistTrans AndAlso Trans IsNot Nothing Then
                ' After some server errors the transaction is already ended and its Connection is
                ' Nothing; calling Rollback then would throw and hide the original error.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing inside the Catch still runs Finally, so the connection is released and
            ' _CodTs is reset before the caller sees the error.
            Throw ex
        Catch exp As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                                                        ML.Valor("TabTIPOS_SOCORROSingular")), _
                                          exp)
            If Not bExistTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ex
        Finally
            ' A failed insert was rolled back or is owned by the caller, so _CodTs goes back to
            ' Nothing and a retry inserts again instead of updating a code that does not exist.
            If bInclusao AndAlso ex IsNot Nothing Then obj._CodTs = Nothing
            If Not bExistTrans Then
                DBControl.ReleaseDBConnection(Conn)
            End If
        End Try

        ' Reached on the Exit Try paths, where ex was set without being thrown.
        If Not (ex Is Nothing) Then
            Throw ex
        End If

    End Sub
      
    ''' <summary>
    ''' Deletes the row with obj._CodTs from the main table and then from the UserDW copy, in one
    ''' transaction when none is passed. _CodTs must have a value, or .Value throws before anything
    ''' is deleted. Failures are wrapped and thrown only after the owned connection is released.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOTipoSocorro, Optional ByVal Trans As Object = Nothing)

        Dim Conn As SqlConnection = Nothing
        Dim SQL As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bExistTrans As Boolean

        If Trans Is Nothing Then
            bExistTrans = False
            Try
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_SOCORROSingular")), exp)
            End Try
        Else
            bExistTrans = True
            Conn = Trans.Connection
        End If

        Try
            If Not bExistTrans Then
                Trans = Conn.BeginTransaction()
            End If

            Using cmdDel As New SqlCommand()
                cmdDel.Connection = Conn
                cmdDel.Transaction = Trans

                With cmdDel
                    If DBControl.UtilizarLinkServer Then
                        cmdDel.CommandText = "SET XACT_ABORT ON"
                        cmdDel.ExecuteNonQuery()
                    End If
                    SQL = New Text.StringBuilder()
                    SQL.Append("DELETE FROM TIPOS_SOCORRO ")
                    SQL.Append("WHERE" & vbTab & "COD_TS = @COD_TS ")
                    ' Affected row counts are not checked, so deleting a code that no longer
                    ' exists completes without an error.
                    .Parameters.AddWithValue("@COD_TS", obj._CodTs.Value)
                    .CommandText = SQL.ToString()
                    .ExecuteNonQuery()

                    ' Exclui o registro inserido no DW
                    SQL = New Text.StringBuilder()
                    If DBControl.UtilizarLinkServer Then
                        ' {1} is the copy's table name and {0} the code written into the text.
                        ' Code 42 with a direct connection gives "DELETE FROM
                        ' <UserDW>.dbo.TIPOS_SOCORRO WHERE COD_TS = 42 ". The @COD_TS parameter is
                        ' still on the command but this text does not use it.
                        SQL.Append(String.Format("DELETE FROM {1} WHERE COD_TS = {0} ", _
                                                 obj._CodTs.Value, String.Format("SAPH_Historico.{0}.dbo.TIPOS_SOCORRO", DBControl.UserDW)))
                    Else
                        SQL.Append(String.Format("DELETE FROM {1} WHERE COD_TS = {0} ", _
                                                 obj._CodTs.Value, String.Format("{0}.dbo.TIPOS_SOCORRO", DBControl.UserDW)))
                    End If
                    .CommandText = SQL.ToString()
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bExistTrans Then
                ' Commit covers both deletes, so a failure in the copy's delete also undoes the
                ' main delete.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch exp As SqlException
            ' Trata a violação de constraint de chave-estrangeira 
            If exp.Number = SQL_POSSUI_DEPENDENCIAS Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTIPOS_SOCORROSingular")), exp)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTIPOS_SOCORROSingular")), exp)
            End If
            If Not bExistTrans AndAlso Trans IsNot Nothing Then
                ' The same guard as in Salva: after some server errors the transaction already has
                ' no connection and cannot be rolled back again.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch exp As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTIPOS_SOCORROSingular")), exp)
            If Not bExistTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        If Not bExistTrans Then
            DBControl.ReleaseDBConnection(Conn)
        End If
        If Not (ex Is Nothing) Then
            Throw ex
        End If

    End Sub
    
    ''' <summary>
    ''' Carrega uma lista com os tipos de socorro que sao "Pai" na hierarquia
    ''' </summary>
    ''' <param name="oList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CarregaListaPais(ByRef oList As List(Of ListItem)) As Integer

        ' Reads from the DataWarehouse database, not Producao, and takes no transaction.
        Dim Conn As SqlConnection = Nothing         ' Conn com o BD
        Dim SQL As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim [li] As ListItem
        Dim nCount As Integer

        ' Obtem conexão ao BD
        Try
            Conn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
        Catch exp As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_SOCORROSingular")), exp)
        End Try

        Try
            nCount = 0
            Using oCmd As New SqlCommand()
                SQL = New Text.StringBuilder()
                SQL.Append("SELECT" & vbTab)
                SQL.Append(" COD_TS, ")
                SQL.Append(" DESCRICAO ")
                SQL.Append(" FROM TIPOS_SOCORRO ")
                ' Only root types are returned, and with no ORDER BY they come in the order the
                ' server returns them.
                SQL.Append(" WHERE COD_PAI IS NULL ")

                oCmd.CommandText = SQL.ToString()
                oCmd.Connection = Conn

                DR = oCmd.ExecuteReader()
                ' oList is ByRef, so a list created here for a Nothing argument reaches the
                ' caller. An existing list is not cleared and the roots are appended after its
                ' items.
                If oList Is Nothing Then oList = New List(Of ListItem)
                Do While DR.Read()
                    [li] = New ListItem(DR("DESCRICAO").ToString(), DR("COD_TS"))
                    oList.Add([li])
                    ' nCount counts only the items added by this call, not the list's total
                    ' length.
                    nCount += 1
                Loop
                DR.Close()
                DR = Nothing

            End Using

        Catch exp As Exception
            DBControl.FechaDataReader(DR)
            ' Cria nova exceção que será propagada
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabTIPOS_SOCORROPlural")), exp)
            ' -1 marks the failure, but the exception is thrown below, so a caller never receives
            ' it as a return value.
            nCount = (-1)
        End Try
        DBControl.ReleaseDBConnection(Conn)         ' Libera conexão com o BD.

        ' Propaga a exceção se ocorreu.
        If Not (ex Is Nothing) Then
            Throw ex
        End If

        Return nCount

    End Function

    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, obj As BOTipoSocorro)
        With oCmd
            If Not obj._CodTs Is Nothing Then
                .Parameters.AddWithValue("@COD_TS", obj._CodTs.Value)
            End If
            If Not obj._CodPai Is Nothing Then
                .Parameters.AddWithValue("@COD_PAI", obj._CodPai.Value)
            Else
                .Parameters.Add("@COD_PAI", SqlDbType.Int)
                .Parameters("@COD_PAI").Value = DBNull.Value
            End If
            ' An empty description is written as NULL, matching CarregaDR, which reads NULL back
            ' as String.Empty.
            If Not obj._Descricao = String.Empty Then
                .Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
            Else
                .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                .Parameters("@DESCRICAO").Value = DBNull.Value
            End If
            If Not obj._SelecionarRegLocal Is Nothing Then
                .Parameters.AddWithValue("@SELECIONAR_REG_LOCAL", obj._SelecionarRegLocal.Value)
            Else
                .Parameters.Add("@SELECIONAR_REG_LOCAL", SqlDbType.Bit)
                .Parameters("@SELECIONAR_REG_LOCAL").Value = DBNull.Value
            End If
            If Not obj._SelecionarRegTelefone Is Nothing Then
                .Parameters.AddWithValue("@SELECIONAR_REG_TELEFONE", obj._SelecionarRegTelefone.Value)
            Else
                .Parameters.Add("@SELECIONAR_REG_TELEFONE", SqlDbType.Bit)
                .Parameters("@SELECIONAR_REG_TELEFONE").Value = DBNull.Value
            End If
            If Not obj._VisualizarRegLocal Is Nothing Then
                .Parameters.AddWithValue("@VISUALIZAR_REG_LOCAL", obj._VisualizarRegLocal.Value)
            Else
                .Parameters.Add("@VISUALIZAR_REG_LOCAL", SqlDbType.Bit)
                .Parameters("@VISUALIZAR_REG_LOCAL").Value = DBNull.Value
            End If
            If Not obj._VisualizarRegTelefone Is Nothing Then
                .Parameters.AddWithValue("@VISUALIZAR_REG_TELEFONE", obj._VisualizarRegTelefone.Value)
            Else
                .Parameters.Add("@VISUALIZAR_REG_TELEFONE", SqlDbType.Bit)
                .Parameters("@VISUALIZAR_REG_TELEFONE").Value = DBNull.Value
            End If
            If Not obj._PCNES = String.Empty Then
                .Parameters.AddWithValue("@PCNES", obj._PCNES)
            Else
                .Parameters.Add("@PCNES", SqlDbType.VarChar)
                .Parameters("@PCNES").Value = DBNull.Value
            End If
        End With
    End Sub

    ''' <summary>
    ''' Fills oList with child types only, each shown as "Parent/Child" with COD_TS as the value,
    ''' excluding codes in oExceptionList and sorted by the composed text so children of the same
    ''' parent appear together.
    ''' </summary>
    Public Shared Sub CarregaListaAK1ComPai(ByVal oList As Object, ByVal Filtro As FiltroTipoSocorro, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        Dim Conn As SqlConnection = Nothing
        Dim SQL As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        ' Obtem conexão ao BD
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_SOCORROSingular")), exp)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try

            ' monta a instrução SELECT
            Using oCmd As New SqlCommand()

                SQL = New Text.StringBuilder()
                ' The scalar subquery fetches the parent's description: parent "A" and child "B"
                ' give "A/B". With the default NULL concatenation rule a NULL parent description
                ' makes the whole text NULL, and DR(1).ToString() then gives an empty string.
                SQL.Append("SELECT DISTINCT P.COD_TS, (SELECT TP.DESCRICAO FROM TIPOS_SOCORRO TP WHERE TP.COD_TS = P.COD_PAI)+'/'+P.DESCRICAO ")
                SQL.Append("FROM   TIPOS_SOCORRO AS P ")
                ' adicionando filtro para exigir que seja obrigatoriamente um tipo filho
                SQL.Append(" WHERE P.COD_PAI IS NOT NULL ")
                ' bWhere is set because a WHERE is already written, so MontaFiltros and the
                ' exclusion block continue with AND.
                bWhere = True
                MontaFiltros(Filtro, SQL, oCmd, bWhere)

                
                ' Verifica se e necessario filtrar os itens da listbox de exceção
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        SQL.Append(" WHERE ")
                        bWhere = True
                    Else
                        SQL.Append(" AND ")
                    End If
                    ' The code is qualified with P so it refers to the outer row and not to the
                    ' subquery's TP.
                    SQL.Append(" P.COD_TS NOT IN ( ")
                    Dim sAux As New Text.StringBuilder()
                    Dim nParam As Integer = 0
                    For Each LstItem As ListItem In oExceptionList.Items
                        If sAux.Length > 0 Then sAux.Append(",")
                        sAux.Append("@CodTsExc" & nParam.ToString())
                        oCmd.Parameters.AddWithValue("@CodTsExc" & nParam.ToString(), LstItem.Value)
                        nParam += 1
                    Next
                    SQL.Append(sAux.ToString())
                    SQL.Append(" ) ")
                End If

                ' ORDER BY 2 sorts by the composed "Parent/Child" text, grouping each parent's
                ' children.
                SQL.Append("ORDER BY 2 ")

                oCmd.CommandText = SQL.ToString()
                oCmd.Connection = Conn

                ' Associa command à transação
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                DR = oCmd.ExecuteReader()

                ' As in the other list loaders, the list is cleared only after the query ran, so a
                ' failed query leaves the earlier items.
                oList.Items.Clear()
                While DR.Read()
                    oList.Items.Add(New ListItem(DR(1).ToString(), DR(0)))
                End While

                DR.Close()
                DR = Nothing

            End Using

        Catch exp As Exception
            DBControl.FechaDataReader(DR)
            ' Cria nova exceção que será propagada
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTIPOS_SOCORROPlural")), exp)
        End Try

        If Trans Is Nothing Then
            ' Libera conexão com o BD.
            DBControl.ReleaseDBConnection(Conn)
        End If

        ' Propaga a exceção se ocorreu.
        If Not (ex Is Nothing) Then
            Throw ex
        End If

    End Sub

End Class
