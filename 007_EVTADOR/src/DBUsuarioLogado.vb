' Provides shared data access for the USUARIOS_LOGADOS table over SqlClient: single-row loads by
' COD_USUARIO_LOGADO or COD_USUARIO, filtered loads into a list control, a typed array or a
' DataTable, plus insert/update and delete. The reads build their SQL from SqlSelect or a narrower
' column list, add conditions through MontaFiltros, and copy rows into BOUsuarioLogado through
' CarregaDR. Every method takes an optional transaction. When one is passed, its connection is
' used and the caller keeps ownership. When none is passed, a connection is taken from DBControl
' and released before the method returns. Failures are wrapped in ApplicationException with text
' from ML.Valor.
Imports TeldeRex

''' <summary>
''' All members are Shared and the class keeps no state, so each call gets everything it needs from
''' its parameters and from the Trans object the caller passes.
''' </summary>
Public Class DBUsuarioLogado


    ''' <summary>
    ''' Carrega informações na instância de BOUsuarioLogado.
    ''' </summary>
    ''' <param name="obj">Instancia de USUARIOS_LOGADOS que terá os campos preenchidos.</param>
    ''' <param name="Trans">Transação que será usada se fornecida.</param>
    ''' <returns>True, se encontrou o registro informado. False, caso contrário.</returns>
    Public Shared Function Carrega( _
        ByRef obj As BOUsuarioLogado, _
        ByVal CodUsuarioLogado As Integer, _
        Optional ByVal Trans As Object = Nothing _
    ) As Boolean

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim oDr As SqlClient.SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        ' Without Trans, the database is taken from obj.CurrentDB, so obj must be non-null and
        ' already have CurrentDB set. A connection failure is wrapped and thrown at once, before
        ' any query runs.
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch exConn As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOS_LOGADOSSingular")), exConn)
            End Try
        Else
            ' Trans is typed Object, so Connection is resolved late-bound. The value must be a
            ' SqlTransaction, because it is cast to one before the command runs.
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            sb = New System.Text.StringBuilder
            sb.Append(SqlSelect)
            ' SqlSelect ends with the alias P and a trailing space, so the WHERE clause can be
            ' appended directly.
            sb.Append("WHERE  COD_USUARIO_LOGADO = @COD_USUARIO_LOGADO ")
            Using oCmd As New SqlClient.SqlCommand(sb.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_USUARIO_LOGADO", CodUsuarioLogado)
                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                oDr = oCmd.ExecuteReader
                ' Only the first row is read. When no row matches, obj keeps its previous values
                ' and the result is False.
                If oDr.Read Then
                    bAchou = True
                    CarregaDR(oDr, obj)
                End If
                oDr.Close()
            End Using
        Catch exDB As Exception
            ' On any failure the reader is closed through DBControl and the error is stored in ex
            ' instead of thrown, so the connection release below still happens before the error
            ' leaves the method.
            DBControl.FechaDataReader(oDr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), _
                                ML.Valor("TabUSUARIOS_LOGADOSSingular")), exDB)
        End Try

        ' A connection is released only when this method obtained it; the connection behind a
        ' caller's transaction stays open.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If ex IsNot Nothing Then
            Throw ex
        Else
            Return bAchou
        End If
    End Function

    ''' <summary>
    ''' Carrega informações na instância de BOUsuarioLogado.
    ''' </summary>
    ''' <param name="obj">Instancia de USUARIOS_LOGADOS que terá os campos preenchidos.</param>
    ''' <param name="Trans">Transação que será usada se fornecida.</param>
    ''' <returns>True, se encontrou o registro informado. False, caso contrário.</returns>    
    Public Shared Function CarregaAK1( _
        ByRef obj As BOUsuarioLogado, _
        ByVal CodUsuario? As Integer, _
        Optional ByVal Trans As Object = Nothing _
    )

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim oDr As SqlClient.SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        ' The connection rules are the same as in Carrega, with obj.CurrentDB choosing the
        ' database when no transaction is passed.
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch exConn As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOS_LOGADOSSingular")), exConn)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append(SqlSelect)
                ' The lookup is by COD_USUARIO. Because CodUsuario.Value is read directly, passing
                ' Nothing raises InvalidOperationException, and the Catch below reports it as a
                ' load error.
                sb.Append("WHERE  COD_USUARIO = @COD_USUARIO ")
                oCmd.Parameters.AddWithValue("@COD_USUARIO", CodUsuario.Value)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                oDr = oCmd.ExecuteReader
                ' If several rows share the same COD_USUARIO, only the first row the reader
                ' returns is copied into obj.
                If oDr.Read Then
                    bAchou = True
                    CarregaDR(oDr, obj)
                End If
                oDr.Close()
                ' oDr is cleared after closing, so the FechaDataReader call in the Catch receives
                ' Nothing once the reader has already been closed.
                oDr = Nothing
            End Using
        Catch exDB As Exception
            DBControl.FechaDataReader(oDr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), _
                                ML.Valor("TabUSUARIOS_LOGADOSSingular")), exDB)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If ex IsNot Nothing Then
            Throw ex
        Else
            Return bAchou
        End If
    End Function

    ''' <summary>
    ''' Carrega uma coleção de BOUsuarioLogado.
    ''' </summary>
    ''' <param name="Filtro">Informações usadas para compor os filtros da pesquisa.</param>
    ''' <param name="oList">Uma instância de ListBox, DropDownList ou ListView.</param>
    ''' <param name="nMaxReg">Máximo de registros que podem ser carregados.</param>
    ''' <param name="Trans">Transação que será usada se fornecida.</param>
    ''' <remarks>
    ''' Se nMaxReg não for informado, não haverá limite pré-definido.
    ''' </remarks>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroUsuarioLogado, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        ' UseDB chooses the database when no transaction is passed, and it defaults to Producao.
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim oDr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch exConn As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOS_LOGADOSSingular")), exConn)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append("SELECT	")
                ' When nMaxReg is zero or less, no TOP clause is added and every matching row is
                ' returned. For example, nMaxReg = 50 produces SELECT TOP 50 COD_USUARIO_LOGADO,
                ' COD_USUARIO.
                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sb.Append("COD_USUARIO_LOGADO, COD_USUARIO ")
                ' Only the two columns the list needs are selected. The alias P matches the P.
                ' prefixes that MontaFiltros writes.
                sb.Append("FROM	USUARIOS_LOGADOS AS P ")
                ' MontaFiltros sets bWhere when it writes a WHERE, so the exclusion clause below
                ' knows whether to start with WHERE or with AND.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                ' oList and oExceptionList are Object, so Items is bound late. An exception list
                ' that is Nothing or empty adds no clause.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' Each excluded item gets its own parameter named @EXC0, @EXC1 and so on. For
                    ' example, items with values 7 and 9 produce COD_USUARIO_LOGADO NOT IN (
                    ' @EXC0,@EXC1 ).
                    sb.Append(" COD_USUARIO_LOGADO NOT IN ( ")
                    Dim oExList As New System.Text.StringBuilder
                    Dim nEx As Integer = 0
                    For Each it As SyleNia.ListItem In oExceptionList.Items
                        If oExList.Length > 0 Then
                            oExList.Append(",")
                        End If
                        oExList.Append("@EXC" & nEx.ToString)
                        oCmd.Parameters.AddWithValue("@EXC" & nEx.ToString, it.Value)
                        nEx += 1
                    Next
                    sb.Append(oExList.ToString)
                    sb.Append(" ) ")
                End If
                ' ORDER BY 2 sorts by COD_USUARIO, the second selected column.
                sb.Append("ORDER BY 2 ")
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                oDr = oCmd.ExecuteReader
                ' The list is cleared only after the query has run, so a query that fails leaves
                ' the previous items in place.
                oList.Items.Clear()
                Do While oDr.Read
                    ' Each item shows COD_USUARIO (column 1) as its text and carries
                    ' COD_USUARIO_LOGADO (column 0) as its value. A NULL COD_USUARIO makes CStr
                    ' throw, which ends the loop with a load error and keeps the items already
                    ' added.
                    oList.Items.Add(New SyleNia.ListItem(CStr(oDr.Item(1)), CStr(oDr.Item(0))))
                Loop
                oDr.Close()
                oDr = Nothing
            End Using
        Catch exDB As Exception
            DBControl.FechaDataReader(oDr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), _
                                ML.Valor("TabUSUARIOS_LOGADOSSingular")), exDB)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub


    ''' <summary>
    ''' Carrega uma coleção de BOUsuarioLogado.
    ''' </summary>
    ''' <param name="Filtro">Informações usadas para compor os filtros da pesquisa.</param>
    ''' <returns>Um array contendo referências a objetos BOUsuarioLogado.</returns>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroUsuarioLogado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOUsuarioLogado()

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim oDr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        ' Rows are collected in an ArrayList and converted to a typed array at the end. When
        ' nothing matches, the result is an empty array, not Nothing.
        Dim ar As New System.Collections.ArrayList
        Dim obj As BOUsuarioLogado

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch exConn As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOS_LOGADOSSingular")), exConn)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append(SqlSelect)
                If nMaxReg > 0 Then
                    ' TOP is inserted by replacing the SELECT keyword in SqlSelect's text, which
                    ' contains it once. For example, nMaxReg = 10 turns SELECT COD_USUARIO_LOGADO
                    ' into SELECT TOP 10 COD_USUARIO_LOGADO.
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                ' No ORDER BY is added, so the array is in whatever order the server returns the
                ' rows.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                oDr = oCmd.ExecuteReader
                Do While oDr.Read
                    obj = New BOUsuarioLogado
                    ' Each object records the database it was read from, which Carrega and
                    ' CarregaAK1 use for their connection when they are later called with that
                    ' object.
                    obj.CurrentDB = UseDB
                    CarregaDR(oDr, obj)
                    ar.Add(obj)
                Loop
                oDr.Close()
                oDr = Nothing
            End Using
        Catch exDB As Exception
            DBControl.FechaDataReader(oDr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), _
                                ML.Valor("TabUSUARIOS_LOGADOSSingular")), exDB)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If ex IsNot Nothing Then
            Throw ex
        Else
            Return DirectCast(ar.ToArray(GetType(BOUsuarioLogado)), BOUsuarioLogado())
        End If
    End Function

    ''' <summary>
    ''' Carrega uma coleção de BOUsuarioLogado.
    ''' </summary>
    ''' <param name="Filtro">Informações usadas para compor os filtros da pesquisa.</param>
    ''' <returns>Uma instância de DataTable.</returns>    
    Public Shared Function CarregaDT(ByVal Filtro As FiltroUsuarioLogado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        ' The table's columns are the ones SqlSelect returns: COD_USUARIO_LOGADO, COD_USUARIO,
        ' DATAHORA, and TSTAMP as INT.
        Dim dt As New DataTable
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch exConn As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOS_LOGADOSSingular")), exConn)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand

                sb = New System.Text.StringBuilder
                sb.Append(SqlSelect)
                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                Dim da As New SqlClient.SqlDataAdapter(oCmd)
                da.Fill(dt)
                da.Dispose()
            End Using
        Catch exDB As Exception
            ' This method holds no reader, so the Catch only wraps the error and has nothing to
            ' close.
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), _
                                ML.Valor("TabUSUARIOS_LOGADOSSingular")), exDB)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If ex IsNot Nothing Then
            Throw ex
        Else
            Return dt
        End If
    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroUsuarioLogado, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro Is Nothing Then
            Return
        End If
        If Filtro.CodUsuarioLogado.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_USUARIO_LOGADO = @CodUsuarioLogado ")
            oCmd.Parameters.AddWithValue("@CodUsuarioLogado", Filtro.CodUsuarioLogado.Value)
        End If

        If Filtro.CodUsuarioLogadoI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_USUARIO_LOGADO >= @CodUsuarioLogadoI ")
            oCmd.Parameters.AddWithValue("@CodUsuarioLogadoI", Filtro.CodUsuarioLogadoI.Value)
        End If

        If Filtro.CodUsuarioLogadoF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_USUARIO_LOGADO <= @CodUsuarioLogadoF ")
            oCmd.Parameters.AddWithValue("@CodUsuarioLogadoF", Filtro.CodUsuarioLogadoF.Value)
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

        If Filtro.Datahora.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA = @Datahora ")
            oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
        End If
        If Filtro.DatahoraI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA >= @DatahoraI ")
            oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
        End If
        If Filtro.DatahoraF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA <= @DatahoraF ")
            oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
        End If

        If Filtro.Timestamp.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' Keeps rows whose TSTAMP, cast to INT, is strictly greater than the given value. That
            ' value is written into the SQL text with AppendFormat, and no parameter is added for
            ' it.
            sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
        End If
    End Sub

    ''' <summary>
    ''' The alias P is required by the P. prefixes in MontaFiltros. TSTAMP is cast to INT so that
    ''' CarregaDR reads an Integer and Salva can compare it as INT.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New System.Text.StringBuilder
        sb.Append("SELECT	COD_USUARIO_LOGADO ")
        sb.Append("	,COD_USUARIO ")
        sb.Append("	,DATAHORA ")
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	USUARIOS_LOGADOS P ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the four columns by name into the object's backing fields and turns DBNull into
    ''' Nothing. The reader must be positioned on a row and must expose TSTAMP as an INT, which
    ''' SqlSelect provides.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOUsuarioLogado)
        If oDR.Item("COD_USUARIO_LOGADO") IsNot DBNull.Value Then
            obj._CodUsuarioLogado = CType(oDR.Item("COD_USUARIO_LOGADO"), Integer?)
        Else
            obj._CodUsuarioLogado = Nothing
        End If
        If oDR.Item("COD_USUARIO") IsNot DBNull.Value Then
            obj._CodUsuario = CType(oDR.Item("COD_USUARIO"), Integer?)
        Else
            obj._CodUsuario = Nothing
        End If
        If oDR.Item("DATAHORA") IsNot DBNull.Value Then
            obj._Datahora = CType(oDR.Item("DATAHORA"), DateTime?)
        Else
            obj._Datahora = Nothing
        End If
        If oDR.Item("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Grava uma instância de USUARIOS_LOGADOS no banco de dados.
    ''' </summary>
    ''' <param name="obj">Instancia de BOUsuarioLogado que será gravada no DB.</param>
    ''' <param name="Trans">Transação que será usada se fornecida.</param>   
    ''' <remarks>
    ''' Caso CODUSUARIOLOGADO seja nulo o registro será incluído no BD, caso contrário
    ''' o registro será atualizado.  
    ''' ATENÇÃO: é alterado o valor da propriedade CODUSUARIOLOGADO do objeto obj.
    ''' </remarks>
    Public Shared Sub Salva(ByRef obj As BOUsuarioLogado, Optional ByVal Trans As Object = Nothing)
        Dim bTransExterna As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bInsert As Boolean

        ' Without Trans, the write always goes to Producao, whatever obj.CurrentDB holds.
        If Trans Is Nothing Then
            bTransExterna = False
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch exConn As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOS_LOGADOSSingular")), exConn)
            End Try
        Else
            ' bTransExterna is True when the caller supplied Trans. In that case this method never
            ' commits, rolls back or releases the connection; the caller owns all three.
            bTransExterna = True
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            If Not bTransExterna Then
                ' When this method opens its own transaction, the write and the later reads of the
                ' stamp and identity are committed together.
                Trans = oConn.BeginTransaction
            End If
            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                sql = New System.Text.StringBuilder
                With oCmd
                    ' A null COD_USUARIO_LOGADO selects the INSERT. The key column is left out of
                    ' the column list, so the table supplies the key.
                    If obj._CodUsuarioLogado Is Nothing Then
                        bInsert = True
                        sql.Append("INSERT INTO USUARIOS_LOGADOS( ")
                        sql.Append("	COD_USUARIO ")
                        sql.Append("	,DATAHORA ")
                        sql.Append(") VALUES ( ")
                        sql.Append("	@COD_USUARIO ")
                        sql.Append("	,@DATAHORA ")
                        sql.Append(") ")
                    Else
                        sql.Append("UPDATE USUARIOS_LOGADOS SET ")
                        sql.Append("	COD_USUARIO = @COD_USUARIO ")
                        sql.Append("	,DATAHORA = @DATAHORA ")
                        sql.Append("WHERE	COD_USUARIO_LOGADO = @COD_USUARIO_LOGADO ")
                        .Parameters.AddWithValue("@COD_USUARIO_LOGADO", obj._CodUsuarioLogado.Value)
                        ' Optimistic concurrency check. TSTAMP was read as INT by SqlSelect, so the
                        ' column is cast to INT here. If the row changed after it was loaded, the stamp no
                        ' longer matches and the UPDATE affects zero rows.
                        sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' A missing COD_USUARIO is sent as NULL through a parameter typed explicitly
                    ' as Int. DATAHORA below follows the same pattern with DateTime.
                    If obj._CodUsuario IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
                    Else
                        .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
                        .Parameters("@COD_USUARIO").Value = DBNull.Value
                    End If
                    If obj._Datahora IsNot Nothing Then
                        .Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
                    Else
                        .Parameters.Add("@DATAHORA", SqlDbType.DateTime)
                        .Parameters("@DATAHORA").Value = DBNull.Value
                    End If
                    .CommandText = sql.ToString
                    ' Zero affected rows means the UPDATE found no row with that key and stamp.
                    ' The error is stored, a transaction begun here is rolled back, and Exit Try
                    ' skips the rest. The Finally then runs, and the Throw after the block raises
                    ' the error.
                    If .ExecuteNonQuery = 0 Then
                        ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), _
                                ML.Valor("TabUSUARIOS_LOGADOSSingular")))
                        If Not bTransExterna Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                    ' The new stamp is read back so that obj can be saved again and still pass the
                    ' concurrency check. After an INSERT, obj._CodUsuarioLogado is still Nothing,
                    ' so the row is located through @@IDENTITY, the last identity value generated
                    ' in this connection's session.
                    .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM USUARIOS_LOGADOS WHERE COD_USUARIO_LOGADO = " & If(obj._CodUsuarioLogado.HasValue, "@COD_USUARIO_LOGADO", "@@IDENTITY")
                    obj._Tstamp = CInt(.ExecuteScalar)
                End With
                If bInsert Then
                    ' The parameters are cleared, the new key is read with SELECT @@IDENTITY and
                    ' stored on obj, which is how the caller receives the generated key.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodUsuarioLogado = CInt(oCmd.ExecuteScalar)
                End If
            End Using
            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch exSQL As SqlClient.SqlException
            ' An error number equal to SQL_CHAVE_DUPLICADA or SQL_CHAVE_INDICE_DUPLICADA gets the
            ' duplicate-record message. Any other SqlException gets the generic save message.
            If exSQL.Number = SQL_CHAVE_DUPLICADA Or exSQL.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), _
                            ML.Valor("TabUSUARIOS_LOGADOSSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("COD_PACIENTE"))), _
                            exSQL)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), _
                            ML.Valor("TabUSUARIOS_LOGADOSSingular")), exSQL)
            End If
            ' Only a transaction begun here is rolled back, and only while it still has a
            ' connection, because SqlTransaction.Connection is Nothing once the transaction has
            ' already ended.
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' The error leaves the method here, but the Finally below runs first and releases the
            ' connection.
            Throw ex
        Catch exDB As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), _
                        ML.Valor("TabUSUARIOS_LOGADOSSingular")), exDB)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ex
        Finally
            ' After a failed INSERT, any key set on obj is cleared, so obj still counts as new and
            ' a later Salva inserts again instead of updating.
            If bInsert AndAlso ex IsNot Nothing Then obj._CodUsuarioLogado = Nothing
            If Not bTransExterna Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try

        ' ex can only be set at this point by the zero-rows path, because both Catch blocks throw
        ' directly.
        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Remove uma instância de USUARIOS_LOGADOS do banco de dados.
    ''' </summary>
    ''' <param name="obj">Instância de BOUsuarioLogado que será removida.</param>
    ''' <param name="Trans">Transação que será usada se fornecida.</param>
    Public Shared Sub Remove(ByRef obj As BOUsuarioLogado, Optional ByVal Trans As Object = Nothing)
        Dim bTransExterna As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing

        If Trans Is Nothing Then
            bTransExterna = False
            Try
                ' As in Salva, without Trans the delete always runs against Producao.
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch exConn As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOS_LOGADOSSingular")), exConn)
            End Try
        Else
            bTransExterna = True
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            If Not bTransExterna Then
                Trans = oConn.BeginTransaction
            End If
            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                With oCmd
                    sql = New System.Text.StringBuilder
                    sql.Append("DELETE FROM USUARIOS_LOGADOS ")
                    sql.Append("WHERE	COD_USUARIO_LOGADO = @COD_USUARIO_LOGADO ")
                    ' obj must hold a key. If COD_USUARIO_LOGADO is Nothing, .Value throws, and
                    ' the general Catch reports that as a removal error.
                    .Parameters.AddWithValue("@COD_USUARIO_LOGADO", obj._CodUsuarioLogado.Value)
                    .CommandText = sql.ToString
                    ' The affected row count is not checked, so deleting a row that no longer
                    ' exists completes without an error.
                    .ExecuteNonQuery()
                End With
            End Using
            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch exSQL As SqlClient.SqlException
            ' An error number equal to SQL_POSSUI_DEPENDENCIAS gets the dependency message
            ' WErroDependenciaF. Any other SqlException gets the generic removal message.
            If exSQL.Number = SQL_POSSUI_DEPENDENCIAS Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), _
                            ML.Valor("TabUSUARIOS_LOGADOSSingular")), exSQL)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), _
                            ML.Valor("TabUSUARIOS_LOGADOSSingular")), exSQL)
            End If
            ' As in Salva, only a transaction begun here is rolled back and disposed, and only
            ' while it still has a connection.
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch exDB As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), _
                        ML.Valor("TabUSUARIOS_LOGADOSSingular")), exDB)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Errors are stored in ex and thrown only after the connection is released here, so no
        ' Finally block is needed.
        If Not bTransExterna Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub

End Class
