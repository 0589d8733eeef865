' Reads, lists, saves and deletes rows of the CONTAS_ITENS table for BOContaItem objects through
' parameterized SQL commands. Every public method either opens its own connection through
' DBControl or reuses the connection of the transaction passed in Trans, and releases only a
' connection it opened itself. The loads share SqlSelect for the column list, MontaFiltros for the
' optional WHERE conditions taken from a FiltroContaItem, and CarregaDR to copy one reader row
' into the object's fields. Salva and Remove run inside a transaction and write a log entry
' through the object in that same transaction. They commit only a transaction they began, and
' Salva uses TSTAMP to detect rows changed by someone else.
Imports System.Text
Imports System.Data.SqlClient

Public Class DBContaItem

    Friend BOContaItem As Object

    ''' <summary>
    ''' Loads the row whose COD_CONTA_ITEM equals CodContaItem into obj and returns True. When no
    ''' row matches it returns False and leaves obj's fields as they were. The database comes from
    ''' obj.CurrentDB unless Trans is given. Any failure after the connection is obtained is held in
    ''' eDB and thrown only after a locally opened connection has been released.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOContaItem, ByVal CodContaItem As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim Connection As SqlConnection = Nothing
        Dim eDB As ApplicationException = Nothing
        Dim sb As StringBuilder
        Dim oDR As SqlDataReader = Nothing
        Dim bResult As Boolean = False

        '/// grava usando transação própria ou da camada de negócios
        If Trans Is Nothing Then
            ' A failure here is thrown at once, because no connection exists yet that would need
            ' releasing.
            Try
                Connection = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("ContaItem: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            ' Trans is declared as Object, so Connection here and the assignment to
            ' oCmd.Transaction are resolved at run time and need Trans to be a SqlTransaction.
            Connection = Trans.Connection
        End If

        Try
            sb = New StringBuilder
            sb.Append(SqlSelect)
            sb.Append("WHERE  COD_CONTA_ITEM = @COD_CONTA_ITEM ")

            Using oCmd As New SqlCommand(sb.ToString, Connection)
                oCmd.Parameters.AddWithValue("@COD_CONTA_ITEM", CodContaItem)
                ' A command run on a connection that has a pending transaction must be enlisted in
                ' it, or ADO.NET refuses to execute it.
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader

                ' Only the first row is read, so if the key matched more than one row the extra
                ' rows would be ignored.
                If oDR.Read() Then
                    bResult = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using 'oCmd
        Catch ex As Exception
            ' The reader is closed here as well, because an open reader would block further
            ' commands on a connection shared through Trans.
            Call DBControl.FechaDataReader(oDR)
            eDB = New ApplicationException("Erro durante a carga da ContaItem. ", ex)
        End Try

        '/// libera conexao apenas se obtida localmente
        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(Connection)
        End If
        ' Throwing only after the release means a failed load still returns its own connection.
        If Not eDB Is Nothing Then Throw eDB
        Return bResult
    End Function

    ''' <summary>
    ''' Works like Carrega but matches on both COD_CONTA and COD_CONTA_ITEM. Both arguments are read
    ''' through .Value inside the Try. If either is Nothing, the resulting exception surfaces as the
    ''' wrapped load error, not as a connection error.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOContaItem, _
        ByVal CodConta As Nullable(Of Integer), ByVal CodContaItem As Nullable(Of Integer), _
        Optional ByVal Trans As Object = Nothing)
        Dim Connection As SqlConnection = Nothing
        Dim eDB As ApplicationException = Nothing
        Dim sb As StringBuilder
        Dim oDR As SqlDataReader = Nothing
        Dim bResult As Boolean = False

        '/// grava usando transação própria ou da camada de negócios
        If Trans Is Nothing Then
            Try
                Connection = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("ContaItem: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            Connection = Trans.Connection
        End If

        Try

            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect)
                sb.Append("WHERE  COD_CONTA = @COD_CONTA ")
                oCmd.Parameters.AddWithValue("@COD_CONTA", CodConta.Value)
                sb.Append("AND  COD_CONTA_ITEM = @COD_CONTA_ITEM ")
                oCmd.Parameters.AddWithValue("@COD_CONTA_ITEM", CodContaItem.Value)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = Connection
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader

                If oDR.Read() Then
                    bResult = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing the reference after Close means the catch block is not handed a reader
                ' that is already closed.
                oDR = Nothing
            End Using 'oCmd
        Catch ex As Exception
            Call DBControl.FechaDataReader(oDR)
            eDB = New ApplicationException("Erro durante a carga da ContaItem. ", ex)
        End Try

        '/// libera conexao apenas se obtida localmente
        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(Connection)
        End If
        If Not eDB Is Nothing Then Throw eDB
        Return bResult

    End Function

    ''' <summary>
    ''' Replaces the entries of oList.Items with one entry per matching CONTAS_ITENS row, leaving
    ''' out any item code listed in oExceptionList. Each entry shows "COD_CONTA_ITEM - COD_CONTA"
    ''' and carries COD_CONTA_ITEM as its value. Both lists are late-bound and need an Items
    ''' collection. When Trans is absent, the DataWarehouse database is always used. An nMaxReg of
    ''' zero or less means no row limit.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
        ByVal Filtro As FiltroContaItem, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, _
        Optional ByVal Trans As Object = Nothing _
        )
        Dim Connection As SqlConnection = Nothing
        Dim eDB As ApplicationException = Nothing
        Dim sb As StringBuilder
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        '/// grava usando transação própria ou da camada de negócios
        If Trans Is Nothing Then
            Try
                Connection = DBControl.GetDBConnection(eDatabases.DataWarehouse)
            Catch ex As Exception
                Throw New ApplicationException("ContaItem: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            Connection = Trans.Connection
        End If

        Try

            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT" & vbTab)

                ' With nMaxReg = 50 the text so far becomes "SELECT<tab>TOP 50 ", which limits the
                ' query to the first 50 rows in the ORDER BY order.
                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString())
                End If

                ' VARCHAR(11) holds any INT value, since -2147483648 is 11 characters long. For
                ' example, item 12 in COD_CONTA 3 yields the text "12 - 3".
                sb.Append("COD_CONTA_ITEM, CAST(COD_CONTA_ITEM AS VARCHAR(11)) + ' - ' + CAST(COD_CONTA AS VARCHAR(11)) ")
                ' The alias P is required because every condition MontaFiltros writes is prefixed
                ' with "P.".
                sb.Append("FROM" & vbTab & "CONTAS_ITENS AS P ")
                ' bWhere comes back True if a WHERE was written, so the exception clause below
                ' knows whether to start with WHERE or AND.
                Call MontaFiltros(Filtro, sb, oCmd, bWhere)

                ' The exclusion is skipped for a missing or empty list, because an empty NOT IN (
                ' ) is not valid SQL.
                If Not (oExceptionList Is Nothing) AndAlso oExceptionList.Items.Count > 0 Then

                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append(" COD_CONTA_ITEM NOT IN ( ")
                    Dim oSBExcept As StringBuilder = New StringBuilder
                    Dim nExcept As Integer = 0

                    ' Each excluded value gets its own numbered parameter. With three items, the
                    ' clause reads "COD_CONTA_ITEM NOT IN ( @EXCECAO0,@EXCECAO1,@EXCECAO2 )".
                    For Each oItem As SyleNia.ListItem In oExceptionList.Items
                        If oSBExcept.Length > 0 Then oSBExcept.Append(",")
                        oSBExcept.Append("@EXCECAO" & nExcept.ToString())
                        oCmd.Parameters.AddWithValue("@EXCECAO" & nExcept.ToString(), oItem.Value)
                        nExcept += 1
                    Next
                    sb.Append(oSBExcept.ToString())
                    sb.Append(" ) ")
                End If

                ' Rows are sorted by the second column, the text "COD_CONTA_ITEM - COD_CONTA".
                sb.Append("ORDER BY 2 ")
                oCmd.CommandText = sb.ToString
                oCmd.Connection = Connection
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader
                ' The list is cleared only after ExecuteReader succeeds, so if the query fails the
                ' previous entries stay in oList.
                oList.Items.Clear()

                While oDR.Read
                    ' Each entry is built from the text column first and the item code second.
                    oList.Items.Add(New SyleNia.ListItem(CStr(oDR(1)), CStr(oDR(0))))
                End While

                oDR.Close()
                oDR = Nothing

            End Using 'oCmd
        Catch ex As Exception
            Call DBControl.FechaDataReader(oDR)
            eDB = New ApplicationException("Erro durante a carga da ContaItem. ", ex)
        End Try

        '/// libera conexao apenas se obtida localmente
        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(Connection)
        End If
        If Not eDB Is Nothing Then Throw eDB
    End Sub

    ''' <summary>
    ''' Returns one new BOContaItem for each row that matches Filtro. No ORDER BY is added, so the
    ''' order is whatever the database returns. When nothing matches, the result is a zero-length
    ''' array rather than Nothing. TOP is inserted by text replacement on SqlSelect's output before
    ''' the filters are appended.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroContaItem, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOContaItem()
        Dim Connection As SqlConnection = Nothing
        Dim eDB As ApplicationException = Nothing
        Dim sb As StringBuilder
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oColl As New ArrayList
        Dim obj As BOContaItem

        '/// grava usando transação própria ou da camada de negócios
        If Trans Is Nothing Then
            Try
                Connection = DBControl.GetDBConnection(eDatabases.DataWarehouse)
            Catch ex As Exception
                Throw New ApplicationException("ContaItem: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            Connection = Trans.Connection
        End If

        Try

            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect)
                If nMaxReg > 0 Then
                    ' SqlSelect contains "SELECT" only once, so with nMaxReg = 10 the text starts
                    ' "SELECT TOP 10<tab>APROPRIADO". The filters are appended after this step, so
                    ' the replacement never touches them.
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If
                Call MontaFiltros(Filtro, sb, oCmd, bWhere)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = Connection

                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader
                '/// Cria uma nova instancia da coleção de objetos
                While oDR.Read
                    obj = New BOContaItem
                    CarregaDR(oDR, obj)
                    oColl.Add(obj)
                End While

                oDR.Close()
                oDR = Nothing
            End Using 'oCmd
        Catch ex As Exception
            Call DBControl.FechaDataReader(oDR)
            eDB = New ApplicationException("Erro durante a carga do array de ContaItem. ", ex)
        End Try

        '/// libera conexao apenas se obtida localmente
        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(Connection)
        End If
        If Not eDB Is Nothing Then Throw eDB
        ' ToArray with the element type produces a typed BOContaItem array, which an empty
        ' ArrayList turns into a zero-length array.
        Return CType(oColl.ToArray(GetType(BOContaItem)), BOContaItem())
    End Function


    ''' <summary>
    ''' Returns the same rows as CarregaArray, but as a DataTable whose columns are those of
    ''' SqlSelect, with TSTAMP already cast to INT. There is no reader to close here, so the catch
    ''' block only wraps the error.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroContaItem, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Dim Connection As SqlConnection = Nothing
        Dim eDB As ApplicationException = Nothing
        Dim sb As StringBuilder
        Dim dt As New DataTable
        Dim bWhere As Boolean = False

        '/// grava usando transação própria ou da camada de negócios
        If Trans Is Nothing Then
            Try
                Connection = DBControl.GetDBConnection(eDatabases.DataWarehouse)
            Catch ex As Exception
                Throw New ApplicationException("ContaItem: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            Connection = Trans.Connection
        End If

        Try

            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect)

                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                Call MontaFiltros(Filtro, sb, oCmd, bWhere)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = Connection

                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                Dim oDA As New SqlDataAdapter(oCmd)
                oDA.Fill(dt)
                oDA.Dispose()

            End Using 'oCmd
        Catch ex As Exception
            eDB = New ApplicationException("Erro durante a carga do data table de ContaItem. ", ex)
        End Try

        '/// libera conexao apenas se obtida localmente
        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(Connection)
        End If
        If Not eDB Is Nothing Then Throw eDB
        Return dt
    End Function
    '/// Internal Use
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroContaItem, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        ' Appends one condition for each filter value that is set, joined with AND. The first
        ' condition starts with WHERE unless bWhere says the caller already wrote one, and bWhere
        ' comes back True whenever any condition was written. A Nothing Filtro adds nothing. The
        ' paired I/F values are inclusive bounds. For example, CodContaI = 10 and CodContaF = 20
        ' alone give " WHERE <tab>P.COD_CONTA >= @CodContaI  AND <tab>P.COD_CONTA <= @CodContaF ".
        If Not Filtro Is Nothing Then

            ' Conditions are always emitted in this fixed order. Each uses a distinct parameter
            ' name, so any combination can be set without name clashes.
            If Filtro.Apropriado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.APROPRIADO = @Apropriado ")
                oCmd.Parameters.AddWithValue("@Apropriado", Filtro.Apropriado.Value)
            End If

            If Filtro.CodConta.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_CONTA = @CodConta ")
                oCmd.Parameters.AddWithValue("@CodConta", Filtro.CodConta.Value)
            End If
            If Filtro.CodContaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_CONTA >= @CodContaI ")
                oCmd.Parameters.AddWithValue("@CodContaI", Filtro.CodContaI.Value)
            End If

            If Filtro.CodContaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_CONTA <= @CodContaF ")
                oCmd.Parameters.AddWithValue("@CodContaF", Filtro.CodContaF.Value)
            End If
            If Filtro.CodContaItem.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_CONTA_ITEM = @CodContaItem ")
                oCmd.Parameters.AddWithValue("@CodContaItem", Filtro.CodContaItem.Value)
            End If

            If Filtro.CodContaItemI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_CONTA_ITEM >= @CodContaItemI ")
                oCmd.Parameters.AddWithValue("@CodContaItemI", Filtro.CodContaItemI.Value)
            End If

            If Filtro.CodContaItemF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_CONTA_ITEM <= @CodContaItemF ")
                oCmd.Parameters.AddWithValue("@CodContaItemF", Filtro.CodContaItemF.Value)
            End If

            If Filtro.CodValor.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_VALOR = @CodValor ")
                oCmd.Parameters.AddWithValue("@CodValor", Filtro.CodValor.Value)
            End If
            If Filtro.CodValorI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_VALOR >= @CodValorI ")
                oCmd.Parameters.AddWithValue("@CodValorI", Filtro.CodValorI.Value)
            End If

            If Filtro.CodValorF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_VALOR <= @CodValorF ")
                oCmd.Parameters.AddWithValue("@CodValorF", Filtro.CodValorF.Value)
            End If
            If Filtro.Valor.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.VALOR = @Valor ")
                oCmd.Parameters.AddWithValue("@Valor", Filtro.Valor.Value)
            End If
            If Filtro.ValorI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.VALOR >= @ValorI ")
                oCmd.Parameters.AddWithValue("@ValorI", Filtro.ValorI.Value)
            End If
            If Filtro.ValorF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.VALOR <= @ValorF ")
                oCmd.Parameters.AddWithValue("@ValorF", Filtro.ValorF.Value)
            End If
            If Filtro.ValorOriginal.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.VALOR_ORIGINAL = @ValorOriginal ")
                oCmd.Parameters.AddWithValue("@ValorOriginal", Filtro.ValorOriginal.Value)
            End If
            If Filtro.ValorOriginalI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.VALOR_ORIGINAL >= @ValorOriginalI ")
                oCmd.Parameters.AddWithValue("@ValorOriginalI", Filtro.ValorOriginalI.Value)
            End If
            If Filtro.ValorOriginalF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.VALOR_ORIGINAL <= @ValorOriginalF ")
                oCmd.Parameters.AddWithValue("@ValorOriginalF", Filtro.ValorOriginalF.Value)
            End If

            ' CNES is compared with LIKE, so the caller's value may carry SQL wildcards; without
            ' wildcards the condition acts as equality. An empty string adds no condition.
            If Not String.IsNullOrEmpty(Filtro.Cnes) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.CNES LIKE @CNES ")
                oCmd.Parameters.AddWithValue("@CNES", Filtro.Cnes)
            End If


        End If
    End Sub

    ''' <summary>
    ''' Builds the column list and FROM clause shared by all the loads. The text ends with a space,
    ''' so a WHERE can be appended directly. Its column names must match the names CarregaDR reads,
    ''' and its single "SELECT" is the target of the TOP replacement in CarregaArray and CarregaDT.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder

        sb.Append("SELECT" & vbTab & "APROPRIADO ")
        sb.Append(vbTab & ",COD_CONTA_ITEM ")
        sb.Append(vbTab & ",COD_CONTA ")
        sb.Append(vbTab & ",COD_VALOR ")
        ' TSTAMP is cast to INT and keeps its name. CarregaDR can then read it as an Integer, and
        ' Salva's UPDATE compares against the same cast.
        sb.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append(vbTab & ",VALOR ")
        sb.Append(vbTab & ",VALOR_ORIGINAL ")
        sb.Append(vbTab & ",CNES ")
        sb.Append("FROM" & vbTab & "CONTAS_ITENS P ")

        Return sb.ToString
    End Function

    '/// Internal Use
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOContaItem)

        ' Copies each column into obj by name, turning DBNull into Nothing. CNES is the exception:
        ' a NULL becomes String.Empty, and Salva writes an empty CNES back as NULL, so the value
        ' round-trips. The reader must contain every column listed here, which holds for SqlSelect
        ' but not for the two-column query in CarregaListaAK1Excecao.
        If oDR("APROPRIADO") IsNot DBNull.Value Then
            obj._Apropriado = CType(oDR("APROPRIADO"), Nullable(Of Boolean))
        Else
            obj._Apropriado = Nothing
        End If

        If oDR("COD_CONTA") IsNot DBNull.Value Then
            obj._CodConta = CType(oDR("COD_CONTA"), Nullable(Of Integer))
        Else
            obj._CodConta = Nothing
        End If

        If oDR("COD_CONTA_ITEM") IsNot DBNull.Value Then
            obj._CodContaItem = CType(oDR("COD_CONTA_ITEM"), Nullable(Of Integer))
        Else
            obj._CodContaItem = Nothing
        End If

        If oDR("COD_VALOR") IsNot DBNull.Value Then
            obj._CodValor = CType(oDR("COD_VALOR"), Nullable(Of Integer))
        Else
            obj._CodValor = Nothing
        End If

        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR("TSTAMP"), Nullable(Of Integer))
        Else
            obj._Tstamp = Nothing
        End If

        If oDR("VALOR") IsNot DBNull.Value Then
            obj._Valor = CType(oDR("VALOR"), Nullable(Of Decimal))
        Else
            obj._Valor = Nothing
        End If

        If oDR("VALOR_ORIGINAL") IsNot DBNull.Value Then
            obj._ValorOriginal = CType(oDR("VALOR_ORIGINAL"), Nullable(Of Decimal))
        Else
            obj._ValorOriginal = Nothing
        End If

        If oDR("CNES") IsNot DBNull.Value Then
            obj._Cnes = CStr(oDR("CNES"))
        Else
            obj._Cnes = String.Empty
        End If

    End Sub

    ''' <summary>
    ''' Inserts obj when _CodContaItem is Nothing and otherwise updates the row with that code. It
    ''' then reads back the stored TSTAMP and writes the log, all in one transaction. Without Trans
    ''' it begins its own transaction, commits on success and rolls back on any failure. With Trans,
    ''' commit and rollback are left to the caller. Every failure reaches the caller as an
    ''' ApplicationException.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOContaItem, ByVal oLog As BOLogInfo, Optional ByVal Trans As Object = Nothing)
        Dim Connection As SqlConnection = Nothing
        Dim eDB As ApplicationException = Nothing
        Dim sb As StringBuilder
        Dim bInsert As Boolean
        Dim bExternalTrans As Boolean

        '/// grava usando transação própria ou da camada de negócios
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                Connection = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("ContaItem: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            bExternalTrans = True
            Connection = Trans.Connection
        End If


        Try
            If Not bExternalTrans Then
                ' The transaction starts before any command, so the write, the identity read, the
                ' TSTAMP read and the log either all commit or all roll back.
                Trans = Connection.BeginTransaction
            End If


            Using oCmd As New SqlCommand

                '/// Monta instrução de update ou insert dependendo do caso
                oCmd.Connection = Connection
                oCmd.Transaction = Trans
                sb = New StringBuilder
                With oCmd
                    ' The choice between insert and update rests only on whether the code is set.
                    ' COD_CONTA is written by the INSERT alone; the UPDATE's SET list never
                    ' changes it.
                    If obj._CodContaItem Is Nothing Then
                        bInsert = True
                        sb.Append("INSERT INTO CONTAS_ITENS( ")
                        sb.Append(vbTab & "APROPRIADO ")
                        sb.Append(vbTab & ",COD_CONTA ")
                        sb.Append(vbTab & ",COD_VALOR ")
                        sb.Append(vbTab & ",VALOR ")
                        sb.Append(vbTab & ",VALOR_ORIGINAL ")
                        sb.Append(vbTab & ",CNES ")
                        sb.Append(") VALUES ( ")
                        sb.Append(vbTab & "@APROPRIADO ")
                        sb.Append(vbTab & ",@COD_CONTA ")
                        sb.Append(vbTab & ",@COD_VALOR ")
                        sb.Append(vbTab & ",@VALOR ")
                        sb.Append(vbTab & ",@VALOR_ORIGINAL ")
                        sb.Append(vbTab & ",@CNES ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE CONTAS_ITENS SET ")
                        sb.Append(vbTab & "APROPRIADO = @APROPRIADO ")
                        sb.Append(vbTab & ",COD_VALOR = @COD_VALOR ")
                        sb.Append(vbTab & ",VALOR = @VALOR ")
                        sb.Append(vbTab & ",VALOR_ORIGINAL = @VALOR_ORIGINAL ")
                        sb.Append(vbTab & ",CNES = @CNES ")
                        sb.Append("WHERE" & vbTab & "COD_CONTA_ITEM = @COD_CONTA_ITEM ")
                        .Parameters.AddWithValue("@COD_CONTA_ITEM", obj._CodContaItem.Value)
                        ' The row is updated only if its TSTAMP still equals the value read at
                        ' load time. SqlSelect reads it cast to INT and this casts the column the same way, so
                        ' the two casts must stay paired.
                        sb.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        ' If another save has changed the row since it was loaded, its TSTAMP no
                        ' longer equals this value, no row matches, and ExecuteNonQuery returns 0
                        ' below.
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    '/// parâmetros
                    If obj._Apropriado IsNot Nothing Then
                        ' When a field is Nothing, the parameter is declared with an explicit
                        ' SqlDbType and given DBNull.Value, so the column receives NULL.
                        .Parameters.AddWithValue("@APROPRIADO", obj._Apropriado.Value)
                    Else
                        .Parameters.Add("@APROPRIADO", SqlDbType.Bit)
                        .Parameters("@APROPRIADO").Value = DBNull.Value
                    End If
                    If obj._CodConta IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_CONTA", obj._CodConta.Value)
                    Else
                        .Parameters.Add("@COD_CONTA", SqlDbType.Int)
                        .Parameters("@COD_CONTA").Value = DBNull.Value
                    End If
                    If obj._CodValor IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_VALOR", obj._CodValor.Value)
                    Else
                        .Parameters.Add("@COD_VALOR", SqlDbType.Int)
                        .Parameters("@COD_VALOR").Value = DBNull.Value
                    End If
                    If obj._Valor IsNot Nothing Then
                        .Parameters.AddWithValue("@VALOR", obj._Valor.Value)
                    Else
                        .Parameters.Add("@VALOR", SqlDbType.Decimal)
                        .Parameters("@VALOR").Value = DBNull.Value
                    End If
                    If obj._ValorOriginal IsNot Nothing Then
                        .Parameters.AddWithValue("@VALOR_ORIGINAL", obj._ValorOriginal.Value)
                    Else
                        .Parameters.Add("@VALOR_ORIGINAL", SqlDbType.Decimal)
                        .Parameters("@VALOR_ORIGINAL").Value = DBNull.Value
                    End If
                    ' Both an empty and a Nothing CNES are saved as NULL.
                    If Not String.IsNullOrEmpty(obj._Cnes) Then
                        .Parameters.AddWithValue("@CNES", obj._Cnes)
                    Else
                        .Parameters.Add("@CNES", SqlDbType.VarChar)
                        .Parameters("@CNES").Value = DBNull.Value
                    End If

                    .CommandText = sb.ToString

                    '/// Caso exista campo timestamp verifique o número de registros alterados para
                    '/// detectar erro de auditoria de concorrência
                    If .ExecuteNonQuery() = 0 Then
                        ' Zero rows affected means the update's code and TSTAMP matched nothing. A
                        ' transaction owned here is rolled back at once. Exit Try skips the
                        ' identity read, the TSTAMP read and the log, then runs Finally, and eDB
                        ' is thrown at the end of the method.
                        eDB = New ApplicationException("Esta ContaItem foi alterada recentemente por outro usuário." + _
                        " Por favor atualize esta informação e tente novamente.")
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If

                End With 'oCmd

                If bInsert Then
                    With oCmd
                        '/// recupera identity gerado
                        .Parameters.Clear()
                        ' @@IDENTITY returns the last identity value generated on this connection
                        ' in any scope. The new code is read inside the same transaction and
                        ' connection that performed the INSERT.
                        .CommandText = "SELECT @@IDENTITY"
                        obj._CodContaItem = CType(.ExecuteScalar(), Integer)
                    End With 'oCmd
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                With oCmd
                    ' Reading TSTAMP back after both inserts and updates lets a later Salva on
                    ' this same instance pass the concurrency check.
                    .Parameters.Clear()
                    .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CONTAS_ITENS WHERE COD_CONTA_ITEM = @COD_CONTA_ITEM"
                    .Parameters.AddWithValue("@COD_CONTA_ITEM", obj._CodContaItem.Value)
                    obj._Tstamp = CType(.ExecuteScalar(), Integer)
                End With 'oCmd

            End Using 'oCmd

            ' The log is written inside the same transaction with False, while Remove passes True.
            ' A failure while logging therefore rolls back the save whenever Salva owns the
            ' transaction.
            Call obj.SalvaLog(oLog, False, Trans)
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch eSql As SqlException
            ' Either duplicate-key error number is reported as a repeated (COD_CONTA,
            ' COD_CONTA_ITEM) pair; any other SQL error gets the generic save message.
            If eSql.Number = SQL_CHAVE_DUPLICADA Or eSql.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                eDB = New ApplicationException("Esta contaitem já está cadastrada no sistema." + _
                " Não pode haver repetição entre (COD_CONTA,COD_CONTA_ITEM)  ", eSql)
            Else
                eDB = New ApplicationException("Erro durante a gravação da contaitem. ", eSql)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' Rollback is attempted only while the transaction still has a connection. A
                ' transaction that is already completed or ended by the server reports Nothing
                ' here, and rolling it back would throw.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Finally still runs before this exception leaves the method, so the code reset and
            ' the connection release happen on this path too.
            Throw eDB
        Catch ex As Exception
            eDB = New ApplicationException("Erro durante a gravação da contaitem. ", ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw eDB
        Finally
            ' On a failed insert the generated code is cleared, so a retry inserts again instead
            ' of updating a row that was rolled back.
            If bInsert AndAlso eDB IsNot Nothing Then obj._CodContaItem = Nothing
            If Not bExternalTrans Then
                Call DBControl.ReleaseDBConnection(Connection)
            End If
        End Try
        ' Only the zero-rows path reaches this line with eDB set, because both catch blocks throw
        ' on their own.
        If Not eDB Is Nothing Then Throw eDB
    End Sub

    ''' <summary>
    ''' Deletes the row with obj's code and logs with SalvaLog(oLog, True, Trans) in the same
    ''' transaction, owning the transaction exactly as Salva does. There is no TSTAMP check, and
    ''' deleting a row that no longer exists raises no error. A Nothing code fails at .Value inside
    ''' the Try and is reported as a removal error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOContaItem, ByVal oLog As BOLogInfo, Optional ByVal Trans As Object = Nothing)

        Dim Connection As SqlConnection = Nothing
        Dim eDB As ApplicationException = Nothing
        Dim sb As StringBuilder
        Dim bExternalTrans As Boolean

        '/// grava usando transação própria ou da camada de negócios
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                Connection = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("ContaItem: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            bExternalTrans = True
            Connection = Trans.Connection
        End If

        Try
            If Not bExternalTrans Then
                Trans = Connection.BeginTransaction
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = Connection
                oCmd.Transaction = Trans
                With oCmd
                    sb = New StringBuilder
                    sb.Append("DELETE FROM CONTAS_ITENS ")
                    sb.Append("WHERE" & vbTab & "COD_CONTA_ITEM = @COD_CONTA_ITEM ")
                    .Parameters.AddWithValue("@COD_CONTA_ITEM", obj._CodContaItem.Value)
                    .CommandText = sb.ToString
                    .ExecuteNonQuery()
                End With 'oCmd

            End Using 'oCmd
            Call obj.SalvaLog(oLog, True, Trans)
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch eSql As SqlException
            ' A foreign-key dependency error gets its own message; any other SQL error gets the
            ' generic removal message.
            If eSql.Number = SQL_POSSUI_DEPENDENCIAS Then
                eDB = New ApplicationException("Esta contaitem não pode ser removida porque outros objetos dependem dela. ", eSql)
            Else
                eDB = New ApplicationException("Erro durante a remoção da contaitem. ", eSql)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            eDB = New ApplicationException("Erro durante a remoção da contaitem. ", ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Unlike Salva, the catch blocks here do not throw. The connection is therefore released
        ' on success and on failure alike before the held error is thrown.
        If Not bExternalTrans Then
            Call DBControl.ReleaseDBConnection(Connection)
        End If
        If Not eDB Is Nothing Then Throw eDB
    End Sub
End Class
