' Reads and writes rows of the MOTIVOS_TRANSPORTE table for BOMotivoTransporte objects through
' SqlClient. Each public method either opens its own connection through DBControl and releases it
' at the end, or borrows the connection of the transaction passed in Trans and leaves commit and
' release to the caller. The loaders share SqlSelect for the column list, MontaFiltros for the
' WHERE clause and CarregaDR to copy a reader row into an object. Salva and Remove change the main
' table and then repeat the change on a history table named from DBControl.UserDW, inside one
' transaction. Failures are wrapped in ApplicationException with text formatted from ML.Valor
' keys.
Option Strict Off
Option Explicit On

Imports TeldeRex

Public Class DBMotivoTransporte

    Friend BOMotivoTransporte As Object

#Region "Carrega"
    '------------------------------------------------------------------------------------
    Public Shared Function Carrega(ByRef obj As BOMotivoTransporte, ByVal CodMotran As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        '------------------------------------------------------------------------------------

        Dim conn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        ' Loads the row whose COD_MOTRAN equals CodMotran into obj and returns True. It returns
        ' False and leaves obj untouched when no row matches. Without Trans it opens a connection
        ' on obj.CurrentDB; with Trans it borrows Trans.Connection, and the command joins that
        ' transaction.
        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch tex As Exception
                ' A connection failure is thrown at once, because nothing has been opened yet that
                ' would need releasing.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_TRANSPORTESingular")), tex)
            End Try
        Else
            ' Trans is late bound under Option Strict Off, so the object passed must expose
            ' Connection and must be usable as the command's SqlTransaction.
            conn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try

            sql = New System.Text.StringBuilder

            sql.Append(SqlSelect())

            ' SqlSelect ends with the alias P and a trailing space, so the condition can be
            ' appended directly.
            sql.Append("WHERE  COD_MOTRAN = @COD_MOTRAN ")

            Using comm As New SqlClient.SqlCommand(sql.ToString, conn)
                comm.Parameters.AddWithValue("@COD_MOTRAN", CodMotran)
                If Not Trans Is Nothing Then
                    comm.Transaction = Trans
                End If

                dr = comm.ExecuteReader

                ' Only the first row is read; any further rows the query returns are ignored.
                If dr.Read Then
                    bAchou = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()
            End Using

        Catch dbex As Exception
            ' The error is kept in ex rather than thrown, so the connection release below still
            ' runs before it is rethrown.
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabMOTIVOS_TRANSPORTESingular")), dbex)
        End Try

        ' Only a connection this method opened is released; a borrowed one stays open for the
        ' caller's transaction.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(conn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If

        Carrega = bAchou
    End Function
    '------------------------------------------------------------------------------------
    Public Shared Function CarregaAK1(ByRef obj As BOMotivoTransporte, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)
        '------------------------------------------------------------------------------------

        Dim conn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        ' Follows the same flow as Carrega, but looks the row up by NOME and returns the found
        ' flag.
        If Trans Is Nothing Then
            Try
                ' The lookup by name reads the database given by obj.CurrentDB, as Carrega
                ' does.
                conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch tex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_TRANSPORTESingular")), tex)
            End Try
        Else
            conn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using comm As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder

                sql.Append(SqlSelect())

                ' This is an equality test, not the LIKE used by MontaFiltros, so a % or _ in Nome
                ' is matched literally.
                sql.Append("WHERE  NOME = @NOME ")
                comm.Parameters.AddWithValue("@NOME", Nome)
                comm.CommandText = sql.ToString
                comm.Connection = conn

                If Not Trans Is Nothing Then
                    comm.Transaction = Trans
                End If

                dr = comm.ExecuteReader

                If dr.Read Then
                    bAchou = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()
                ' Clearing dr after Close means the Catch handler receives Nothing instead of an
                ' already closed reader if a later step fails.
                dr = Nothing
            End Using
        Catch dbex As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabMOTIVOS_TRANSPORTESingular")), dbex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(conn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If

        CarregaAK1 = bAchou
    End Function

    '------------------------------------------------------------------------------------
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroMotivoTransporte, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        '------------------------------------------------------------------------------------

        Dim conn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        ' Fills oList with code and name pairs that match Filtro, optionally capped at nMaxReg
        ' rows, and skips each code already present in oExceptionList. The database comes from
        ' UseDB, defaulting to eDatabases.Producao, instead of from an object's CurrentDB.
        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(UseDB)
            Catch tex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_TRANSPORTESingular")), tex)
            End Try
        Else
            conn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using comm As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder

                sql.Append("SELECT	")
                ' Zero or a negative nMaxReg means no limit. For nMaxReg = 20 the text starts
                ' "SELECT TOP 20 COD_MOTRAN, NOME ".
                If nMaxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sql.Append("COD_MOTRAN, NOME ")
                sql.Append("FROM	MOTIVOS_TRANSPORTE AS P ")

                ' The filters must come first, because bWhere tells the exclusion clause
                ' below whether to start with WHERE or AND.
                MontaFiltros(Filtro, sql, comm, bWhere)

                ' Monta clausula where para excluir itens existentes
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sql.Append(" AND ")
                    End If

                    Dim Item As SyleNia.ListItem
                    Dim sbWhere As System.Text.StringBuilder
                    Dim nExc As Integer = 0

                    ' Each excluded code gets its own numbered parameter. For an exception list
                    ' holding codes 3 and 7, the clause reads " COD_MOTRAN NOT IN ( @EXC0,@EXC1 )
                    ' ", with @EXC0 = 3 and @EXC1 = 7.
                    sql.Append(" COD_MOTRAN NOT IN ( ")
                    sbWhere = New System.Text.StringBuilder
                    ' Every entry of oExceptionList.Items must convert to SyleNia.ListItem,
                    ' because the loop variable has that type.
                    For Each Item In oExceptionList.Items
                        If sbWhere.Length > 0 Then
                            sbWhere.Append(",")
                        End If
                        sbWhere.Append("@EXC" & nExc.ToString)
                        comm.Parameters.AddWithValue("@EXC" & nExc.ToString, Item.Value)
                        nExc += 1
                    Next
                    sql.Append(sbWhere.ToString())
                    sql.Append(" ) ")
                End If

                ' Sorts on the second selected column, so entries come out in NOME order.
                sql.Append("ORDER BY 2 ")

                comm.CommandText = sql.ToString
                comm.Connection = conn

                If Not Trans Is Nothing Then
                    comm.Transaction = Trans
                End If

                dr = comm.ExecuteReader
                ' oList is late bound and chosen by its type name. An AutoCompleteStringCollection
                ' receives only the names, appended after the entries it already holds. Any other
                ' object must expose Items with Clear and Add; it is emptied first and then gets
                ' one ListItem per row.
                If oList.GetType().Name = "AutoCompleteStringCollection" Then
                    While dr.Read()
                        oList.Add(dr.Item(1).ToString())
                    End While
                Else
                    oList.Items().Clear()
                    While dr.Read
                        ' The code is stored as a string in the ListItem value, and these values
                        ' are what the @EXC parameters carry when such a list is later passed as
                        ' oExceptionList.
                        oList.Items.Add(New SyleNia.ListItem(dr.Item(1).ToString(), CStr(dr.Item(0))))
                    End While
                End If
                dr.Close()
                dr = Nothing
            End Using
        Catch dbex As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabMOTIVOS_TRANSPORTEPlural")), dbex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(conn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If
    End Sub

    '------------------------------------------------------------------------------------
    Public Shared Sub CarregaListaAK1Recepcao(ByVal oList As Object, ByVal Filtro As FiltroMotivoTransporte, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        '------------------------------------------------------------------------------------

        Dim conn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        ' Works like CarregaListaAK1Excecao, except that the displayed text of each entry carries
        ' a fixed prefix before the name.
        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(UseDB)
            Catch tex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_TRANSPORTESingular")), tex)
            End Try
        Else
            conn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using comm As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder

                sql.Append("SELECT	")
                If nMaxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' The prefix is concatenated in SQL, so ORDER BY 2 sorts on the prefixed text.
                ' Because every entry has the same prefix, this gives the same order as sorting by
                ' NOME alone.
                sql.Append("COD_MOTRAN, 'Transporte motivo: ' + NOME ")
                sql.Append("FROM	MOTIVOS_TRANSPORTE AS P ")

                ' Filters are appended before the exclusion clause so that bWhere decides between
                ' WHERE and AND there.
                MontaFiltros(Filtro, sql, comm, bWhere)

                ' Monta clausula where para excluir itens existentes
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sql.Append(" AND ")
                    End If

                    Dim Item As SyleNia.ListItem
                    Dim sbWhere As System.Text.StringBuilder
                    Dim nExc As Integer = 0

                    sql.Append(" COD_MOTRAN NOT IN ( ")
                    sbWhere = New System.Text.StringBuilder
                    ' As in CarregaListaAK1Excecao, the codes are numbered @EXC0, @EXC1 and onward
                    ' in list order.
                    For Each Item In oExceptionList.Items
                        If sbWhere.Length > 0 Then
                            sbWhere.Append(",")
                        End If
                        sbWhere.Append("@EXC" & nExc.ToString)
                        comm.Parameters.AddWithValue("@EXC" & nExc.ToString, Item.Value)
                        nExc += 1
                    Next
                    sql.Append(sbWhere.ToString())
                    sql.Append(" ) ")
                End If

                sql.Append("ORDER BY 2 ")

                comm.CommandText = sql.ToString
                comm.Connection = conn

                If Not Trans Is Nothing Then
                    comm.Transaction = Trans
                End If

                dr = comm.ExecuteReader
                ' An AutoCompleteStringCollection gets the prefixed text only. Other lists are
                ' cleared and refilled with text and code pairs.
                If oList.GetType().Name = "AutoCompleteStringCollection" Then
                    While dr.Read()
                        oList.Add(dr.Item(1).ToString())
                    End While
                Else
                    oList.Items().Clear()
                    While dr.Read
                        oList.Items.Add(New SyleNia.ListItem(dr.Item(1).ToString(), CStr(dr.Item(0))))
                    End While
                End If
                dr.Close()
                dr = Nothing
            End Using
        Catch dbex As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabMOTIVOS_TRANSPORTEPlural")), dbex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(conn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If
    End Sub
    '------------------------------------------------------------------------------------
    Public Shared Function CarregaArray(ByVal Filtro As FiltroMotivoTransporte, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOMotivoTransporte()
        '------------------------------------------------------------------------------------   

        Dim conn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim listLoaded As New ArrayList
        Dim newObj As BOMotivoTransporte

        ' Returns one new BOMotivoTransporte for each row matching Filtro, in whatever order the
        ' server returns them, because no ORDER BY is added. It returns an empty array when
        ' nothing matches.
        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(UseDB)
            Catch tex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_TRANSPORTESingular")), tex)
            End Try
        Else
            conn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using comm As New SqlClient.SqlCommand
                sql = New System.Text.StringBuilder

                sql.Append(SqlSelect())

                If nMaxReg > 0 Then
                    ' Replace runs before MontaFiltros, while the builder holds only the SqlSelect
                    ' text, which contains SELECT once. For nMaxReg = 5 the query starts "SELECT
                    ' TOP 5" followed by the column list.
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                MontaFiltros(Filtro, sql, comm, bWhere)

                comm.CommandText = sql.ToString
                comm.Connection = conn

                If Not Trans Is Nothing Then
                    comm.Transaction = Trans
                End If

                dr = comm.ExecuteReader
                While dr.Read
                    ' A fresh object is made for each row, so every array element is a separate
                    ' instance.
                    newObj = New BOMotivoTransporte
                    CarregaDR(dr, newObj)
                    listLoaded.Add(newObj)
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch dbex As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabMOTIVOS_TRANSPORTEPlural")), dbex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(conn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If

        ' This line is reached only when no error was stored, because an error is thrown just
        ' above.
        CarregaArray = CType(listLoaded.ToArray(GetType(BOMotivoTransporte)), BOMotivoTransporte())
    End Function


    '------------------------------------------------------------------------------------
    Public Shared Sub InfoDados(ByRef oDados As CacheInfoDados, ByVal oFiltro As FiltroMotivoTransporte, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        '------------------------------------------------------------------------------------   

        Dim conn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        ' Puts into oDados the number of rows matching oFiltro and their highest TSTAMP cast to
        ' int.
        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(UseDB)
            Catch tex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_TRANSPORTESingular")), tex)
            End Try
        Else
            conn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using comm As New SqlClient.SqlCommand
                sql = New System.Text.StringBuilder

                sql.Append("SELECT	")
                sql.Append("COUNT(*) CONTA,   ")
                ' An aggregate query without GROUP BY returns exactly one row. When no rows match,
                ' COUNT gives 0 and MAX gives NULL, so nConta becomes 0 and nMaxTS becomes
                ' Nothing.
                sql.Append("CAST(MAX( P.[TSTAMP]) AS INT ) MAX_TS ")
                sql.Append("FROM	MOTIVOS_TRANSPORTE AS P ")

                MontaFiltros(oFiltro, sql, comm, bWhere)

                comm.CommandText = sql.ToString
                comm.Connection = conn

                If Not Trans Is Nothing Then
                    comm.Transaction = Trans
                End If

                dr = comm.ExecuteReader
                If dr.Read Then
                    ' nConta is left with its earlier value only if CONTA comes back NULL.
                    If Not dr.Item("CONTA") Is DBNull.Value Then
                        oDados.nConta = CType(dr.Item("CONTA"), Integer)
                    End If
                    If Not dr.Item("MAX_TS") Is DBNull.Value Then
                        ' The cast to int matches the one in SqlSelect, so this value is
                        ' comparable with the TSTAMP loaded into objects.
                        oDados.nMaxTS = CType(dr.Item("MAX_TS"), Integer?)
                    Else
                        oDados.nMaxTS = Nothing
                    End If
                End If
                dr.Close()
                dr = Nothing
            End Using
        Catch dbex As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabMOTIVOS_TRANSPORTEPlural")), dbex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(conn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If
    End Sub
#End Region

#Region "Funcões auxiliares"

    '------------------------------------------------------------------------------------
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroMotivoTransporte, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        '------------------------------------------------------------------------------------    
        If Not Filtro Is Nothing Then
            ' Create the WHERE condition according to the given Filtro object    
            If Filtro.Ativo.HasValue Then
                ' bWhere is ByRef and is shared with the caller. The first condition written
                ' starts with WHERE, each later one starts with AND, and the caller reads bWhere
                ' afterwards to attach its own conditions. When Filtro is Nothing, nothing is
                ' appended and bWhere stays as passed. For Ativo = True, CodMotranI = 10 and
                ' CodMotranF = 20, the result is " WHERE P.ATIVO = @Ativo AND P.COD_MOTRAN >=
                ' @CodMotranI AND P.COD_MOTRAN <= @CodMotranF ".
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ATIVO = @Ativo ")
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If

            ' An exact code and a range can both be set; they are joined with AND, so all of them
            ' must hold.
            If Not Filtro.CodMotran Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_MOTRAN = @CodMotran ")
                oCmd.Parameters.AddWithValue("@CodMotran", Filtro.CodMotran.Value)
            End If
            If Not Filtro.CodMotranI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' Both range bounds are inclusive: with CodMotranI = 10 and CodMotranF = 20, codes
                ' 10 and 20 are returned.
                sb.Append("	P.COD_MOTRAN >= @CodMotranI ")
                oCmd.Parameters.AddWithValue("@CodMotranI", Filtro.CodMotranI.Value)
            End If
            If Not Filtro.CodMotranF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_MOTRAN <= @CodMotranF ")
                oCmd.Parameters.AddWithValue("@CodMotranF", Filtro.CodMotranF.Value)
            End If
            ' VB string comparison treats Nothing as equal to String.Empty, so a Nothing name also
            ' adds no condition.
            If Filtro.Nome <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' The pattern is passed unchanged. Without a % or _ supplied by the caller, it
                ' matches only names equal to Nome.
                sb.Append("	P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If
        End If
    End Sub

    '------------------------------------------------------------------------------------
    Protected Shared Function SqlSelect() As String
        '------------------------------------------------------------------------------------
        Dim sql As New System.Text.StringBuilder

        ' This column list is shared by Carrega, CarregaAK1 and CarregaArray. CarregaDR reads
        ' these columns by name, so any column it reads must stay in this list.
        sql.Append("SELECT	ATIVO ")
        sql.Append("	,COD_MOTRAN ")
        sql.Append("	,NOME ")
        ' The same int cast appears in Salva's UPDATE condition and in its read-back, so the value
        ' loaded here is the one those statements compare.
        sql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        ' MontaFiltros refers to columns through the alias P, and callers append their WHERE text
        ' right after the trailing space.
        sql.Append("FROM	MOTIVOS_TRANSPORTE AS P ")

        SqlSelect = sql.ToString

    End Function

    '------------------------------------------------------------------------------------ 
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOMotivoTransporte)
        '------------------------------------------------------------------------------------   
        If Not oDR("ATIVO") Is DBNull.Value Then
            ' Copies the reader's current row into obj's fields. Each DBNull becomes Nothing,
            ' except for NOME.
            obj._Ativo = CType(oDR("ATIVO"), Boolean?)
        Else
            obj._Ativo = Nothing
        End If
        If Not oDR("COD_MOTRAN") Is DBNull.Value Then
            obj._CodMotran = CType(oDR("COD_MOTRAN"), Integer?)
        Else
            obj._CodMotran = Nothing
        End If
        If Not oDR("NOME") Is DBNull.Value Then
            obj._Nome = CStr(oDR("NOME"))
        Else
            ' A NULL NOME loads as String.Empty, and ParametrosSqlCommand writes an empty _Nome
            ' back as NULL, so the two forms stay equivalent.
            obj._Nome = String.Empty
        End If
        If Not oDR("TSTAMP") Is DBNull.Value Then
            obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
    End Sub

#End Region

#Region "Salva"
    '------------------------------------------------------------------------------------  
    Public Shared Sub Salva(ByRef obj As BOMotivoTransporte, Optional ByVal Trans As Object = Nothing)
    '------------------------------------------------------------------------------------ 

        Dim conn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bInner As Boolean
        Dim bInsert As Boolean

        ' Inserts obj when _CodMotran is Nothing and updates it otherwise, then writes the same
        ' values to the history table and reloads _Tstamp. bInner is True when the transaction
        ' belongs to the caller. Without Trans, all of these steps run in a transaction owned here
        ' that is committed only after every step succeeds.
        If Trans Is Nothing Then
            bInner = False
            Try
                conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch tex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_TRANSPORTESingular")), tex)
            End Try
        Else
            bInner = True
            conn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            ' The transaction owned here is begun on the connection opened above.
            If Not bInner Then Trans = conn.BeginTransaction
            Using comm As New SqlClient.SqlCommand

                comm.Connection = conn
                ' A caller's Trans must convert to SqlTransaction here.
                comm.Transaction = CType(Trans, SqlClient.SqlTransaction)

                If DBControl.UtilizarLinkServer Then
                    ' With XACT_ABORT ON, SQL Server rolls back the whole transaction on a
                    ' run-time error in any statement, including those against the linked-server
                    ' history table.
                    comm.CommandText = "SET XACT_ABORT ON"
                    comm.ExecuteNonQuery()
                End If

                sql = New System.Text.StringBuilder
                With comm
                    ' The insert leaves out COD_MOTRAN, so the server generates it, and it is read
                    ' back below.
                    If obj._CodMotran Is Nothing Then
                        bInsert = True
                        sql.Append("INSERT INTO MOTIVOS_TRANSPORTE( ")
                        sql.Append("	ATIVO ")
                        sql.Append("	,NOME ")
                        sql.Append(") VALUES ( ")
                        sql.Append("	@ATIVO ")
                        sql.Append("	,@NOME ")
                        sql.Append(") ")
                    Else
                        sql.Append("UPDATE MOTIVOS_TRANSPORTE SET ")
                        sql.Append("	ATIVO = @ATIVO ")
                        sql.Append("	,NOME = @NOME ")
                        sql.Append("WHERE	COD_MOTRAN = @COD_MOTRAN ")
                        ' This is an optimistic concurrency check: the row is updated only if its
                        ' stored TSTAMP still equals the one loaded. For example, if obj loaded
                        ' 1200 and another save has since changed the row, the condition fails, no
                        ' row is affected, and the WDadoAlteradoM error follows.
                        sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' Adds @ATIVO and @NOME. @COD_MOTRAN is added only for an update, because only
                    ' then does obj already have a code.
                    ParametrosSqlCommand(comm, obj)

                    .CommandText = sql.ToString()

                    ' Zero rows means the row was changed or deleted since it was loaded. Exit Try
                    ' skips every later step; Finally still runs, and ex is thrown at the end of
                    ' the method.
                    If .ExecuteNonQuery = 0 Then
                        ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabMOTIVOS_TRANSPORTESingular")))
                        If Not bInner Then
                            ' Only a transaction owned here is rolled back; a caller's transaction
                            ' is left for the caller to end.
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If

                    Dim sHist As String
                    If DBControl.UtilizarLinkServer Then
                        ' With a linked server the history table gets a four-part name under
                        ' SAPH_Historico; otherwise it is in the database named by
                        ' DBControl.UserDW on the same server.
                        sHist = String.Format("SAPH_Historico.{0}.dbo.MOTIVOS_TRANSPORTE", DBControl.UserDW)
                    Else
                        sHist = String.Format("{0}.dbo.MOTIVOS_TRANSPORTE", DBControl.UserDW)
                    End If
                    sql = New System.Text.StringBuilder

                    If bInsert Then
                        ' Parameters are cleared so SELECT @@IDENTITY runs without parameters and
                        ' ParametrosSqlCommand can add the same names again.
                        .Parameters.Clear()
                        .CommandText = "SELECT @@IDENTITY"
                        ' @@IDENTITY returns the last identity value generated in this
                        ' connection's session. The code is stored in obj at once, because the
                        ' history insert and the TSTAMP read-back both use it.
                        obj._CodMotran = CType(.ExecuteScalar, Integer)

                        ' The history row is given the same COD_MOTRAN as the new main row.
                        sql.Append(String.Format("INSERT INTO {0}(ATIVO, COD_MOTRAN, NOME ", sHist))
                        sql.Append(") VALUES ( ")
                        sql.Append("	@ATIVO ")
                        sql.Append("	,@COD_MOTRAN ")
                        sql.Append("	,@NOME ")
                        sql.Append(") ")
                    Else
                        .Parameters.Clear()
                        ' The history update matches on COD_MOTRAN alone, with no TSTAMP
                        ' condition.
                        sql.Append(String.Format("UPDATE {0} SET ", sHist))
                        sql.Append("	ATIVO = @ATIVO ")
                        sql.Append("	,NOME = @NOME ")
                        sql.Append("WHERE	COD_MOTRAN = @COD_MOTRAN ")
                    End If

                    ParametrosSqlCommand(comm, obj)

                    .CommandText = sql.ToString()

                    ' If the history row is missing, the same error is raised. When the
                    ' transaction is owned here, the rollback also undoes the main-table change
                    ' made above.
                    If .ExecuteNonQuery = 0 Then
                        ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabMOTIVOS_TRANSPORTESingular")))
                        If Not bInner Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                comm.Parameters.Clear()
                ' The read-back runs in the same transaction, so it sees the TSTAMP written by
                ' this save before the commit.
                comm.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM MOTIVOS_TRANSPORTE WHERE COD_MOTRAN = @COD_MOTRAN"
                comm.Parameters.AddWithValue("@COD_MOTRAN", obj._CodMotran.Value)
                obj._Tstamp = CInt(comm.ExecuteScalar())
            End Using

            If Not bInner Then
                ' The commit comes only after both tables are written and TSTAMP is reloaded.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch dbex As SqlClient.SqlException
            ' A duplicate-key error from the server is reported as a repeated value of the NOME
            ' column.
            If dbex.Number = SQL_CHAVE_DUPLICADA Or dbex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabMOTIVOS_TRANSPORTESingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmMotivosTransportesColNOME"))), dbex)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabMOTIVOS_TRANSPORTESingular")), dbex)
            End If
            ' Trans can still be Nothing if BeginTransaction failed. Connection is checked because
            ' a SqlTransaction that the server has already ended reports Connection as Nothing,
            ' and Rollback would then fail.
            If Not bInner AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing here still runs Finally first, so the key reset and the connection release
            ' happen before the exception leaves.
            Throw ex
        Catch e As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabMOTIVOS_TRANSPORTESingular")), e)
            If Not bInner AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ex
        Finally
            ' When an insert fails, the generated code is cleared so obj again counts as new and a
            ' retry inserts instead of updating.
            If bInsert AndAlso ex IsNot Nothing Then obj._CodMotran = Nothing
            ' Releasing the connection in Finally covers success, Exit Try and both Catch paths.
            If Not bInner Then DBControl.ReleaseDBConnection(conn)
        End Try

        ' This is reached after an Exit Try, which sets ex without throwing.
        If Not ex Is Nothing Then
            Throw ex
        End If
    End Sub
#End Region

#Region "Remove"
    '------------------------------------------------------------------------------------
    Public Shared Sub Remove(ByRef obj As BOMotivoTransporte, Optional ByVal Trans As Object = Nothing)
        '------------------------------------------------------------------------------------ 

        Dim conn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim trPrincipal As Boolean

        ' Deletes obj's row from the main table and then from the history table. There is no
        ' TSTAMP check, and the affected row counts are not inspected, so a code that matches no
        ' row still ends without error. trPrincipal is True when the transaction is owned here.
        If Trans Is Nothing Then
            trPrincipal = True
            Try
                conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch tex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_TRANSPORTESingular")), tex)
            End Try
        Else
            trPrincipal = False
            conn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            If trPrincipal Then Trans = conn.BeginTransaction
            Using comm As New SqlClient.SqlCommand

                comm.Connection = conn
                comm.Transaction = CType(Trans, SqlClient.SqlTransaction)

                If DBControl.UtilizarLinkServer Then
                    comm.CommandText = "SET XACT_ABORT ON"
                    comm.ExecuteNonQuery()
                End If

                sql = New System.Text.StringBuilder

                With comm

                    sql.Append("DELETE FROM MOTIVOS_TRANSPORTE ")
                    sql.Append("WHERE	COD_MOTRAN = @COD_MOTRAN ")
                    ' obj._CodMotran must have a value. Otherwise .Value throws inside the Try,
                    ' and the error is reported as a removal failure.
                    .Parameters.AddWithValue("@COD_MOTRAN", obj._CodMotran.Value)
                    .CommandText = sql.ToString
                    .ExecuteNonQuery()

                    sql = New System.Text.StringBuilder
                    If DBControl.UtilizarLinkServer Then
                        ' The history table is named by the same linked-server rule as in Salva.
                        sql.Append(String.Format("DELETE FROM {1} WHERE COD_MOTRAN = {0} ", obj._CodMotran.Value, String.Format("SAPH_Historico.{0}.dbo.MOTIVOS_TRANSPORTE", DBControl.UserDW)))
                    Else
                        sql.Append(String.Format("DELETE FROM {1} WHERE COD_MOTRAN = {0} ", obj._CodMotran.Value, String.Format("{0}.dbo.MOTIVOS_TRANSPORTE", DBControl.UserDW)))
                    End If
                    .CommandText = sql.ToString
                    .ExecuteNonQuery()

                End With
            End Using

            If trPrincipal Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch dbex As SqlClient.SqlException
            ' The server error number held in SQL_POSSUI_DEPENDENCIAS gets the dependency message;
            ' any other server error gets the general removal message.
            If dbex.Number = SQL_POSSUI_DEPENDENCIAS Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabMOTIVOS_TRANSPORTESingular")), dbex)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabMOTIVOS_TRANSPORTESingular")), dbex)
            End If
            If trPrincipal AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch e As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabMOTIVOS_TRANSPORTESingular")), e)
            If trPrincipal AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        End Try

        ' Unlike Salva, errors are kept in ex and thrown only after the connection owned here is
        ' released.
        If trPrincipal Then DBControl.ReleaseDBConnection(conn)
        If Not ex Is Nothing Then Throw ex

    End Sub

#End Region

#Region "Auxil (Salva, remove)"

    '--------------------------------------------------------------------
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOMotivoTransporte)
        '--------------------------------------------------------------------
        With oCmd
            ' Adds the value parameters used by both INSERT and UPDATE texts in Salva. It is
            ' called twice there, with Parameters cleared before the second call, because adding a
            ' name that is already present would duplicate it. A Nothing value is sent as an
            ' explicitly typed DBNull, because no type can be inferred from a null value.
            If obj._Ativo Is Nothing Then
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = System.DBNull.Value
            Else
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            End If
            ' @COD_MOTRAN is added only when the code is known. For the first insert it is Nothing
            ' and the INSERT text does not use it; for the history insert it has already been set
            ' from @@IDENTITY.
            If Not obj._CodMotran Is Nothing Then
                .Parameters.AddWithValue("@COD_MOTRAN", obj._CodMotran.Value)
            End If

            ' Both Nothing and an empty name are sent as a NULL VarChar, which mirrors how
            ' CarregaDR loads a NULL NOME as String.Empty.
            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = System.DBNull.Value
            End If
        End With
    End Sub

#End Region

End Class
