' Reads and writes rows of the LOGRADOUROS table for BOLogradouro objects through ADO.NET commands
' built with StringBuilder and named parameters. Every public method follows one pattern: it uses
' the connection of the caller's transaction when Trans is given, and otherwise gets one from
' GetDBConnection and hands it back with ReleaseDBConnection. Errors are wrapped in
' ApplicationException and thrown only after that release. Single-row reads share the column list
' from SqlSelect and copy a row into the object with CarregaDR, while list reads share
' MontaFiltros for optional conditions. Empty text in the object and NULL in the table stand for
' each other across CarregaDR, Salva and CarregaAK1.
Imports System.Data.SqlClient
Imports SAPHPBO.BOLogradouro
Imports SyleNia.Regras.Base
Imports TeldeRex
Public Class DBLogradouro

    Friend BOLogradouro As Object

    ''' <summary>
    ''' Fills obj from the row whose COD_LOGRA equals CodLogra and returns True if a row was found;
    ''' when none matches, obj is left unchanged and False is returned. Trans is typed Object, so
    ''' Trans.Connection and the assignment to Cmd.Transaction are resolved at run time.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOLogradouro, ByVal CodLogra As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim Cnt As SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oAppException As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        ' A connection failure is thrown at once because there is nothing yet to release; with a
        ' caller's transaction the connection belongs to the caller and is never released here.
        If Trans Is Nothing Then
            Try
                'Abre a conexão
                Cnt = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOGRADOUROSSingular")), ex)
            End Try
        Else
            Cnt = Trans.Connection
        End If

        Try
            sb = New Text.StringBuilder
            sb.Append(SqlSelect())
            sb.Append("WHERE  COD_LOGRA = @COD_LOGRA ")
            Using Cmd As New SqlCommand(sb.ToString, Cnt)
                Cmd.Parameters.AddWithValue("@COD_LOGRA", CodLogra)
                If Trans IsNot Nothing Then Cmd.Transaction = Trans
                DR = Cmd.ExecuteReader
                ' Only the first row returned is copied into obj.
                If DR.Read Then
                    bRet = True
                    CarregaDR(DR, obj)

                End If
                DR.Close()

            End Using
        Catch ex As Exception
            FechaDataReader(DR)
            ' The error is kept instead of thrown so that the connection release below still runs;
            ' it is thrown afterwards with the original exception as inner exception.
            oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLOGRADOUROSSingular")), ex)
        End Try

        'Devolve a conexão
        If Trans Is Nothing Then ReleaseDBConnection(Cnt)

        If oAppException IsNot Nothing Then
            Throw oAppException
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Looks up by the full Nome, Tipo and Titulos combination, the same trio whose repetition
    ''' Salva reports as a duplicate. Reads obj.CurrentDB.
    ''' Returns True when a row is found.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOLogradouro, ByVal Nome As String, ByVal Tipo As String, ByVal Titulos As String, Optional ByVal Trans As Object = Nothing)
        ' Uses the same connection, error and release pattern as Carrega; only the WHERE clause
        ' differs.
        Dim Cnt As SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oAppException As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                'Abre a conexão
                Cnt = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOGRADOUROSSingular")), ex)
            End Try
        Else
            Cnt = Trans.Connection
        End If

        Try
            Using Cmd As New SqlCommand
                sb = New Text.StringBuilder
                sb.Append(SqlSelect())
                sb.Append("WHERE  Nome = @Nome ")
                Cmd.Parameters.AddWithValue("@Nome", Nome)
                ' An empty Tipo also matches a NULL column, mirroring Salva, which stores empty
                ' text as NULL; for example Nome 'Flores', Tipo 'Rua', Titulos '' matches a row
                ' saved with Titulos NULL. Without the IS NULL branch such rows could never be
                ' found again by this key.
                sb.Append("AND  (Tipo = @Tipo OR (Tipo IS NULL AND @Tipo = '')) ")
                Cmd.Parameters.AddWithValue("@Tipo", Tipo)
                sb.Append("AND  (Titulos = @Titulos OR (Titulos IS NULL AND @Titulos = '')) ")
                Cmd.Parameters.AddWithValue("@Titulos", Titulos)
                Cmd.CommandText = sb.ToString
                Cmd.Connection = Cnt
                If Trans IsNot Nothing Then Cmd.Transaction = Trans
                DR = Cmd.ExecuteReader
                ' There is no ORDER BY, so if several rows match, whichever the server returns
                ' first is loaded.
                If DR.Read Then
                    bRet = True
                    CarregaDR(DR, obj)
                End If
                DR.Close()
                ' Clearing DR makes the catch block pass Nothing to FechaDataReader rather than
                ' the reader already closed.
                DR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(DR)
            oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLOGRADOUROSSingular")), ex)
        End Try

        'Devolve a conexão
        If Trans Is Nothing Then ReleaseDBConnection(Cnt)

        If oAppException IsNot Nothing Then
            Throw oAppException
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Fills oList with code and display text of rows matching Filtro, leaving out codes listed in
    ''' oExceptionList, sorted by the display text. Without a transaction it always reads from
    ''' eDatabases.Producao. nMaxReg above zero limits the count with TOP, while zero or a negative
    ''' value returns every row.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByRef oList As Object, ByVal Filtro As FiltroLogradouro, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim Cnt As SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oAppException As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                Cnt = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOGRADOUROSSingular")), ex)
            End Try
        Else
            Cnt = Trans.Connection
        End If

        Try
            Using Cmd As New SqlCommand
                sb = New Text.StringBuilder
                sb.Append("SELECT	")
                If nMaxReg > 0 Then
                    ' nMaxReg is an Integer, so only its digits go into the SQL text; for example
                    ' 50 gives 'SELECT TOP 50 COD_LOGRA, ...'.
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' The display text joins Tipo, Titulos and Nome with spaces and treats a NULL Tipo
                ' or Titulos as empty; with Tipo 'Rua', Titulos NULL and Nome 'Flores' it is 'Rua
                ' Flores', with two spaces.
                sb.Append("COD_LOGRA, ISNULL(Tipo, '') +' '+ ISNULL(Titulos, '') +' '+ Nome ")
                ' The alias P is needed because MontaFiltros qualifies its columns with P.
                sb.Append("FROM	LOGRADOUROS AS P ")
                ' bWhere records whether WHERE was already written; MontaFiltros sets it
                ' when it adds a condition.
                MontaFiltros(Filtro, sb, Cmd, bWhere)

                ' The exclusion is appended after MontaFiltros, so it joins with AND when the
                ' filters already opened the WHERE clause.
                If oExceptionList IsNot Nothing Then
                    ' An empty list adds no condition at all, since an empty NOT IN () would not
                    ' be valid SQL.
                    If oExceptionList.Items.Count > 0 Then
                        If Not bWhere Then
                            sb.Append(" WHERE ")
                            bWhere = True
                        Else
                            sb.Append(" AND ")
                        End If
                        Dim oExceptionString As New Text.StringBuilder
                        Dim Item As SyleNia.ListItem
                        Dim nExc As Integer = 0
                        sb.Append(" COD_LOGRA NOT IN ( ")

                        ' Each exception value gets its own numbered parameter; with two items of
                        ' values 5 and 9 the text becomes 'COD_LOGRA NOT IN ( @Exc0,@Exc1 )'.
                        For Each Item In oExceptionList.Items
                            If oExceptionString.Length > 0 Then
                                oExceptionString.Append(",")
                            End If
                            oExceptionString.Append("@Exc" & nExc.ToString)
                            Cmd.Parameters.AddWithValue("@Exc" & nExc.ToString, Item.Value)
                            nExc += 1
                        Next
                        sb.Append(oExceptionString.ToString)
                        sb.Append(" ) ")
                    End If
                End If

                ' Position 2 is the computed display text, which has no column name in this query.
                sb.Append("ORDER BY 2 ")
                Cmd.CommandText = sb.ToString
                Cmd.Connection = Cnt
                If Trans IsNot Nothing Then Cmd.Transaction = Trans
                DR = Cmd.ExecuteReader

                ' An AutoCompleteStringCollection receives only the display text and is appended
                ' to without clearing. Any other target must expose Items, which is cleared and
                ' filled with ListItem entries whose text is column 1 and whose value is column 0.
                If oList.GetType.Name = "AutoCompleteStringCollection" Then
                    While DR.Read
                        oList.Add(DR.Item(1).ToString)
                    End While
                Else
                    oList.Items.Clear()
                    While DR.Read
                        oList.Items.Add(New SyleNia.ListItem(DR.Item(1), DR.Item(0)))
                    End While
                End If

                DR.Close()
                DR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(DR)
            oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabLOGRADOUROSPlural")), ex)
        End Try

        'Devolve a conexão
        If Trans Is Nothing Then ReleaseDBConnection(Cnt)

        If oAppException IsNot Nothing Then
            Throw oAppException
        End If

    End Sub

    ''' <summary>
    ''' Appends one condition for each filled field of Filtro, writing WHERE before the first and
    ''' AND before the rest, and adds the matching parameter to oCmd. bWhere works both ways: a
    ''' caller that already wrote WHERE passes True, and on return the flag tells the caller whether
    ''' further conditions must start with AND. A Nothing Filtro adds nothing.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroLogradouro, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Filtro Is Nothing Then Exit Sub

        If Filtro.CodLogra IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_LOGRA = @CodLogra ")
            oCmd.Parameters.AddWithValue("@CodLogra", Filtro.CodLogra)
        End If

        ' CodLograI and CodLograF form an inclusive range, and each may be used alone; with 10 and
        ' 20 the text becomes 'WHERE P.COD_LOGRA >= @CodLograI AND P.COD_LOGRA <= @CodLograF'.
        If Filtro.CodLograI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_LOGRA >= @CodLograI ")
            oCmd.Parameters.AddWithValue("@CodLograI", Filtro.CodLograI)
        End If

        If Filtro.CodLograF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_LOGRA <= @CodLograF ")
            oCmd.Parameters.AddWithValue("@CodLograF", Filtro.CodLograF)
        End If

        ' VB string comparison treats Nothing as equal to String.Empty, so an unset Nome is
        ' skipped in the same way as an empty one.
        If Filtro.Nome <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' The value goes to LIKE unchanged, so wildcards such as % must already be in
            ' Filtro.Nome; without them the test behaves like equality.
            sb.Append("	P.Nome LIKE @Nome ")
            oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
        End If

        If Filtro.Tipo <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.Tipo LIKE @Tipo ")
            oCmd.Parameters.AddWithValue("@Tipo", Filtro.Tipo)
        End If

        If Filtro.Titulos <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.Titulos LIKE @Titulos ")
            oCmd.Parameters.AddWithValue("@Titulos", Filtro.Titulos)
        End If

    End Sub

    ''' <summary>
    ''' Returns the shared column list for single-row reads, ending in a space so a WHERE clause can
    ''' be appended directly. It has no alias P, so it cannot be combined with MontaFiltros.
    ''' CarregaDR reads these four columns by name.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New Text.StringBuilder
        sb.Append("SELECT	COD_LOGRA ")
        sb.Append("	,Nome ")
        sb.Append("	,Tipo ")
        sb.Append("	,Titulos ")
        sb.Append("FROM	LOGRADOUROS ")
        Return sb.ToString()
    End Function
    ''' <summary>Preenche o objeto de negócio usando um SqlDataReader</summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOLogradouro)
        ' A NULL key becomes Nothing, while NULL text columns become String.Empty; Salva turns
        ' empty text back into NULL, so a load and save cycle keeps NULL in the table.
        If oDR!COD_LOGRA IsNot DBNull.Value Then
            obj._CodLogra = oDR!COD_LOGRA
        Else
            obj._CodLogra = Nothing
        End If
        If oDR!Nome IsNot DBNull.Value Then
            obj._Nome = oDR!Nome
        Else
            obj._Nome = String.Empty
        End If
        If oDR!Tipo IsNot DBNull.Value Then
            obj._Tipo = oDR!Tipo
        Else
            obj._Tipo = String.Empty
        End If
        If oDR!Titulos IsNot DBNull.Value Then
            obj._Titulos = oDR!Titulos
        Else
            obj._Titulos = String.Empty
        End If
    End Sub
    ''' <summary>Verifica a necessidade de inclusão ou atualização do objeto no BD</summary>
    Public Shared Sub Salva(ByRef obj As BOLogradouro, Optional ByVal Trans As Object = Nothing)
        Dim Cnt As SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oAppException As ApplicationException = Nothing
        Dim bIncluir As Boolean
        Dim bMasterTrans As Boolean

        If Trans Is Nothing Then
            bMasterTrans = False
            Try
                'Abre a conexão
                Cnt = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOGRADOUROSSingular")), ex)
            End Try
        Else
            'Se uma transação foi enviada, usa ela
            'e não se preocupa em fazer Commit ou Rollback
            bMasterTrans = True
            Cnt = Trans.Connection
        End If

        Try

            ' Without a caller's transaction, the write and the identity read below run in one
            ' local transaction, which is committed only after both succeed.
            If bMasterTrans = False Then
                Trans = Cnt.BeginTransaction()
            End If

            Using Cmd As New SqlCommand
                Cmd.Connection = Cnt
                Cmd.Transaction = Trans
                sb = New Text.StringBuilder
                With Cmd
                    ' A Nothing _CodLogra marks a new object and selects INSERT; otherwise the row
                    ' with that key is updated.
                    If obj._CodLogra Is Nothing Then
                        bIncluir = True
                        sb.Append("INSERT INTO LOGRADOUROS( ")
                        sb.Append("	Nome ")
                        sb.Append("	,Tipo ")
                        sb.Append("	,Titulos ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@Nome ")
                        sb.Append("	,@Tipo ")
                        sb.Append("	,@Titulos ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE LOGRADOUROS SET ")
                        sb.Append("	Nome = @Nome ")
                        sb.Append("	,Tipo = @Tipo ")
                        sb.Append("	,Titulos = @Titulos ")
                        sb.Append("WHERE	COD_LOGRA = @COD_LOGRA ")
                        .Parameters.AddWithValue("@COD_LOGRA", obj._CodLogra)
                    End If

                    ' Empty text is sent as a VarChar parameter holding DBNull, so the column is
                    ' stored as NULL; CarregaDR reads it back as empty.
                    If obj._Nome <> String.Empty Then
                        .Parameters.AddWithValue("@Nome", obj._Nome)
                    Else
                        .Parameters.Add("@Nome", SqlDbType.VarChar)
                        .Parameters.Item("@Nome").Value = DBNull.Value
                    End If

                    If obj._Tipo <> String.Empty Then
                        .Parameters.AddWithValue("@Tipo", obj._Tipo)
                    Else
                        .Parameters.Add("@Tipo", SqlDbType.VarChar)
                        .Parameters.Item("@Tipo").Value = DBNull.Value
                    End If

                    If obj._Titulos <> String.Empty Then
                        .Parameters.AddWithValue("@Titulos", obj._Titulos)
                    Else
                        .Parameters.Add("@Titulos", SqlDbType.VarChar)
                        .Parameters.Item("@Titulos").Value = DBNull.Value
                    End If

                    .CommandText = sb.ToString
                    ' For an UPDATE, zero affected rows means no row has that COD_LOGRA. The error
                    ' is kept and a local transaction is rolled back. Exit Try then skips the
                    ' identity read and the commit, so the error is thrown at the end, after
                    ' Finally has run.
                    If .ExecuteNonQuery = 0 Then
                        oAppException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabLOGRADOUROSSingular")))
                        If Not bMasterTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            ' Trans is passed ByVal, so clearing it only affects the local copy.
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                If bIncluir Then
                    Cmd.Parameters.Clear()
                    ' Parameters are cleared because the same command is reused. @@IDENTITY is
                    ' read on the same connection and transaction and gives the key generated by
                    ' the INSERT, which is then stored in obj.
                    Cmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodLogra = CInt(Cmd.ExecuteScalar)
                End If

            End Using

            If Not bMasterTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' A duplicate-key error gets a message naming Nome, Tipo and Titulos as the columns
            ' whose combination may not repeat; any other SQL error gets the general save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oAppException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabLOGRADOUROSSingular"), String.Format("{0} {1},{2},{3}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmLogradourosColNome"), ML.Valor("frmLogradourosColTipo"), ML.Valor("frmLogradourosColTitulos"))), ex)
            Else
                oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabLOGRADOUROSSingular")), ex)
            End If
            If Not bMasterTrans AndAlso Trans IsNot Nothing Then
                ' A transaction whose Connection is Nothing has already ended, so Rollback is
                ' attempted only while the transaction is still live.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing here still runs Finally, so the key reset and the connection release happen
            ' before the caller sees the error.
            Throw oAppException
        Catch ex As Exception
            oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabLOGRADOUROSSingular")), ex)
            If Not bMasterTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oAppException
        Finally
            ' After a failed insert the key is set back to Nothing, so obj still counts as new and
            ' a retry inserts again instead of updating a row that was never committed. With a
            ' caller's transaction, the connection is left to the caller.
            If bIncluir AndAlso oAppException IsNot Nothing Then obj._CodLogra = Nothing
            If bMasterTrans = False Then
                'Devolve a conexão
                ReleaseDBConnection(Cnt)
            End If
        End Try

        ' Only the zero-rows path reaches this point, because both catch blocks throw on their
        ' own.
        If oAppException IsNot Nothing Then
            Throw oAppException
        End If

    End Sub
    ''' <summary>Remove o cadastro do objeto do BD</summary>
    Public Shared Sub Remove(ByRef obj As BOLogradouro, Optional ByVal Trans As Object = Nothing)
        ' Deletes the row with obj's COD_LOGRA and follows the same local-or-caller transaction
        ' rule as Salva. Unlike Salva, the catch blocks only record the error, which is thrown
        ' after the connection is released. A code with no matching row affects nothing and
        ' returns without error.
        Dim Cnt As SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oAppException As ApplicationException = Nothing
        Dim bMasterTrans As Boolean

        If Trans Is Nothing Then
            bMasterTrans = False
            Try
                'Abre a conexão
                Cnt = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOGRADOUROSSingular")), ex)
            End Try
        Else
            'Se uma transação foi enviada, usa ela
            'e não se preocupa em fazer Commit ou Rollback
            bMasterTrans = True
            Cnt = Trans.Connection
        End If

        Try
            If Not bMasterTrans Then
                Trans = Cnt.BeginTransaction()
            End If

            Using Cmd As New SqlCommand
                Cmd.Connection = Cnt
                Cmd.Transaction = Trans

                With Cmd
                    sb = New Text.StringBuilder
                    sb.Append("DELETE FROM LOGRADOUROS ")
                    sb.Append("WHERE	COD_LOGRA = @COD_LOGRA ")
                    ' _CodLogra must be set; if it is Nothing, reading .Value fails before the
                    ' delete, and the failure surfaces as the general removal error.
                    .Parameters.AddWithValue("@COD_LOGRA", obj._CodLogra.Value)
                    .CommandText = sb.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            'Commita a transação
            If Not bMasterTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' This case gets the dependency message, so the caller can tell that other records
            ' still point to this row instead of seeing the general removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then 'Violação de Integridade Referencial
                oAppException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabLOGRADOUROSSingular")), ex)
            Else
                oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabLOGRADOUROSSingular")), ex)
            End If
            If Not bMasterTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabLOGRADOUROSSingular")), ex)
            If Not bMasterTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        If bMasterTrans = False Then
            'Devolve a conexão
            ReleaseDBConnection(Cnt)
        End If

        If oAppException IsNot Nothing Then
            Throw oAppException
        End If

    End Sub

    ''' <summary>
    ''' Returns code and display text of the rows matching Filtro as a DataTable, with the text
    ''' column named LOGRADOURO and the rows sorted by that text in descending order. Unlike the
    ''' other loaders, the database comes from UseDB rather than from an object; nMaxReg works as in
    ''' CarregaListaAK1Excecao.
    ''' </summary>
    Public Shared Function CarregaDT(Filtro As FiltroLogradouro, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Dim Cnt As SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oAppException As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim oDT As New DataTable

        If Trans Is Nothing Then
            Try
                'Abre a conexão
                Cnt = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSSingular")), ex)
            End Try
        Else
            Cnt = Trans.Connection
        End If

        Try
            Using Cmd As New SqlCommand
                sb = New Text.StringBuilder
                sb.Append("SELECT	")
                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sb.Append("COD_LOGRA, ISNULL(Tipo, '') +' '+ ISNULL(Titulos, '') +' '+ Nome AS LOGRADOURO ")
                sb.Append("FROM	LOGRADOUROS AS P ")
                MontaFiltros(Filtro, sb, Cmd, bWhere)
                sb.Append("ORDER BY 2 DESC ")
                Cmd.CommandText = sb.ToString
                Cmd.Connection = Cnt
                If Trans IsNot Nothing Then Cmd.Transaction = Trans
                oDT = New DataTable
                ' SqlDataAdapter executes Cmd and loads every returned row into oDT, creating the
                ' two columns from the result.
                Dim DA As New SqlDataAdapter(Cmd)
                DA.Fill(oDT)
                DA.Dispose()
            End Using
        Catch ex As Exception
            oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHAMADOSSingular")), ex)
        End Try

        'Devolve a conexão
        If Trans Is Nothing Then ReleaseDBConnection(Cnt)

        ' On error no table is returned; the wrapped exception is thrown only after the connection
        ' release above.
        If oAppException IsNot Nothing Then
            Throw oAppException
        End If
        Return oDT

    End Function

End Class
