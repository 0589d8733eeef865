' Reads and writes rows of the QUERY table, each holding a SQL text and a NUMERO under a
' COD_CONSULTA_CUSTOMIZADA_BD code, and moves them between the database and BOQuery objects, list
' items, DataTables and DataSets. Salva and Remove write. The Carrega methods read, and Carrega,
' CarregaFK and CarregaAK1 share SqlSelect for the column list and CarregaDR for copying a row
' into a BOQuery. Most methods either borrow the connection of a transaction passed as Trans,
' leaving commit and rollback to the caller, or get their own connection from DBControl and
' release it before returning. Errors raised after a connection is obtained are wrapped in an
' ApplicationException and reach the caller only after that connection has been released.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

''' <summary>
''' Every method is Shared and works on the QUERY table alone. Where an optional Trans is accepted,
''' it is typed as Object and read late bound, so it must expose Connection and be castable to
''' SqlTransaction.
''' </summary>
Public Class DBQuery

    Friend BOCc

    ''' <summary>
    ''' Returns the column list used by the single-row loads. It ends with "FROM QUERY " and its
    ''' trailing space, so callers can append a WHERE clause directly. It selects exactly the four
    ''' columns that CarregaDR reads by name.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim oSQL As New StringBuilder

        oSQL.Append("SELECT ")
        oSQL.Append(" COD_QUERY ")
        oSQL.Append(" ,COD_CONSULTA_CUSTOMIZADA_BD ")
        oSQL.Append(" ,NUMERO ")
        oSQL.Append("	,SQL ")
        oSQL.Append("FROM	QUERY ")

        Return oSQL.ToString

    End Function

    ''' <summary>
    ''' Inserts obj when _Cod_Query has no value, and otherwise updates SQL and NUMERO of the row
    ''' with that key. obj is ByRef because a successful insert writes the new key into CodQuery.
    ''' With no Trans the method runs in its own transaction and commits it. With a caller's
    ''' transaction it never commits or rolls back, so the caller must.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOQuery, Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlConnection = Nothing
        Dim oSQL As StringBuilder

        Dim oErro As ApplicationException = Nothing
        Dim bExistTrans As Boolean
        Dim bInsert As Boolean = False

        'Abre o banco de dados
        If (Trans Is Nothing) Then
            bExistTrans = False
            ' A failure to get the connection is rethrown at once; nothing has been written yet,
            ' so there is nothing to roll back or release.
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("ConsultaCustomizada: Erro durante a conexão com o banco de dados. ", ex)
            End Try

            ' A transaction já existe. Utiliza a connection da transaction.
        Else
            bExistTrans = True
            ' Borrowing the caller's connection keeps this write inside the caller's unit of work.
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try

            'Inicia transação
            If (Not bExistTrans) Then
                ' Only a transaction begun here is ever committed or rolled back by this method,
                ' and bExistTrans carries that ownership into every later branch.
                Trans = oConn.BeginTransaction
            End If

            ' Cria o command para as operações
            ' Inclui o command na transaction (caso ela exista)
            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                ' The command must be enlisted in the pending transaction, owned or borrowed,
                ' because SqlClient refuses to run a command on a connection with an open
                ' transaction otherwise.
                oCmd.Transaction = CType(Trans, SqlTransaction)

                'Define se é inclusão ou alteração
                oSQL = New StringBuilder
                With oCmd

                    ' The key decides the statement: a missing _Cod_Query means a new row, and
                    ' bInsert later triggers reading back the generated key and, on failure,
                    ' clearing it again.
                    If (Not obj._Cod_Query.HasValue) Then
                        bInsert = True
                        oSQL.Append("INSERT INTO QUERY( ")
                        oSQL.Append("  COD_CONSULTA_CUSTOMIZADA_BD ")
                        oSQL.Append("	,NUMERO ")
                        oSQL.Append(" ,SQL ")
                        oSQL.Append(") VALUES ( ")
                        oSQL.Append("  @COD_CONSULTA_CUSTOMIZADA_BD ")
                        oSQL.Append("	,@NUMERO ")
                        oSQL.Append(" ,@SQL ")
                        oSQL.Append(") ")
                    Else
                        ' The update changes only SQL and NUMERO, so an existing row keeps its
                        ' COD_CONSULTA_CUSTOMIZADA_BD.
                        oSQL.Append("UPDATE QUERY SET")
                        oSQL.Append("  SQL = @SQL ")
                        oSQL.Append(" ,NUMERO = @NUMERO ")
                        oSQL.Append(" WHERE QUERY.COD_QUERY = @COD_QUERY ")
                        .Parameters.AddWithValue("@COD_QUERY", obj.CodQuery)
                    End If
                    ' A missing nullable value is sent as DBNull so the column is stored as NULL;
                    ' whatever AddWithValue was first given is replaced by DBNull on the following
                    ' line.
                    If (obj.Cod_Consulta_Customizada_BD.HasValue) Then
                        .Parameters.AddWithValue("@COD_CONSULTA_CUSTOMIZADA_BD", obj.Cod_Consulta_Customizada_BD)
                    Else
                        .Parameters.AddWithValue("@COD_CONSULTA_CUSTOMIZADA_BD", SqlDbType.Int)
                        .Parameters("@COD_CONSULTA_CUSTOMIZADA_BD").Value = DBNull.Value
                    End If
                    If obj.numero.HasValue Then
                        .Parameters.AddWithValue("@NUMERO", obj.numero)
                    Else
                        .Parameters.AddWithValue("@NUMERO", SqlDbType.VarChar)
                        .Parameters("@NUMERO").Value = DBNull.Value
                    End If
                    ' In Visual Basic a Nothing string compares equal to String.Empty, so both a
                    ' null and an empty sql are written as NULL.
                    If (obj.sql <> String.Empty) Then
                        .Parameters.AddWithValue("@SQL", obj.sql)
                    Else
                        .Parameters.Add("@SQL", SqlDbType.VarChar)
                        .Parameters("@SQL").Value = DBNull.Value
                    End If

                    .CommandText = oSQL.ToString

                    'Verifica erro
                    If (.ExecuteNonQuery = 0) Then
                        ' Zero affected rows means no row matched. The error is only recorded in
                        ' oErro, an owned transaction is rolled back, and Exit Try skips the
                        ' identity read and the commit, leaving Finally and the last throw to
                        ' report it.
                        oErro = New ApplicationException("Esta Query foi alterada recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
                        If (Not bExistTrans) Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If

                End With

                ' After an insert, the parameters are cleared and the same command, still in the
                ' transaction, reads @@IDENTITY. That is the last identity value generated on this
                ' connection, returned as a numeric that CType narrows to Integer before it is
                ' stored in CodQuery.
                If (bInsert) Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj.CodQuery = CType(oCmd.ExecuteScalar, Integer)
                End If
            End Using

            ' The commit happens only after both the write and the key read have succeeded, so a
            ' failing identity read sends the insert through the rollback in the catch blocks
            ' below.
            If (Not bExistTrans) Then

                'realiza COMMIT
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing

            End If

        Catch ex As SqlException

            ' Duplicate-key error numbers get the already-registered message, and any other SQL
            ' error gets the generic save message; both keep the original exception as
            ' InnerException.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then

                ' Violação do indice UK_ACESSOS (Item duplicado).
                oErro = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabACESSOSSingular"), String.Empty), ex)

            Else

                oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabACESSOSSingular")), ex)

            End If

            ' Rollback is attempted only while Trans.Connection is set, because an SqlTransaction
            ' that has already completed returns Nothing there and rolling it back would fail
            ' again.
            If (Not bExistTrans) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            ' Throwing here still runs Finally first, so the key reset and the connection release
            ' happen before the caller sees the error.
            Throw oErro

        Catch ex As Exception

            ' Any non-SQL failure, such as a failed conversion of the identity value, gets the
            ' generic save message and follows the same rollback rules.
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabACESSOSSingular")), ex)
            If Not bExistTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw oErro

        Finally
            ' A failed insert leaves CodQuery empty again, so a retry with the same obj takes the
            ' insert branch instead of updating a key that was never committed.
            If bInsert AndAlso oErro IsNot Nothing Then obj.CodQuery = Nothing

            ' Only a connection obtained in this method is released; a borrowed one stays with the
            ' caller's transaction.
            If (Not bExistTrans) Then
                DBControl.ReleaseDBConnection(oConn)
            End If

        End Try

        'Lança uma eventual exceção
        If Not (oErro Is Nothing) Then
            ' This is reached only on the zero-rows path, where oErro was set without throwing.
            Throw oErro
        End If

    End Sub

    ''' <summary>
    ''' Deletes the row whose COD_QUERY equals obj.CodQuery, in its own transaction unless Trans is
    ''' given. The affected-row count is not checked, so deleting a key that does not exist
    ''' completes without error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOQuery, Optional ByVal Trans As Object = Nothing)

        Dim oSQL As System.Text.StringBuilder

        Dim oConn As SqlConnection = Nothing

        Dim oErro As ApplicationException = Nothing
        Dim bExistTrans As Boolean

        'Abre banco de dados
        If (Trans Is Nothing) Then
            bExistTrans = False
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabACESSOSSingular")), ex)
            End Try

            ' A transaction já existe. Utiliza a connection da transaction.
        Else
            bExistTrans = True
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try

            'Inicia transação
            If (Not bExistTrans) Then
                Trans = oConn.BeginTransaction
            End If

            'Cria o command para a transaction
            'Inclui o command na transaction (caso ela exista)
            Using oCmd As New SqlCommand

                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlTransaction)

                With oCmd

                    oSQL = New StringBuilder
                    oSQL.Append("DELETE FROM QUERY ")
                    oSQL.Append("WHERE	COD_QUERY = @COD_QUERY ")
                    ' obj.CodQuery is sent as a parameter, so the delete can reach at most the row
                    ' carrying that key.
                    .Parameters.AddWithValue("@COD_QUERY", obj.CodQuery)

                    .CommandText = oSQL.ToString
                    .ExecuteNonQuery()

                End With

            End Using

            If Not bExistTrans Then

                'Realiza commit
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing

            End If

        Catch ex As SqlException
            ' SQL_POSSUI_DEPENDENCIAS selects the message saying the row is still referenced. Both
            ' catch branches only record oErro and roll back an owned transaction; the throw waits
            ' until the connection has been released below.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oErro = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabACESSOSSingular")), ex)
            Else
                oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabACESSOSSingular")), ex)
            End If
            If (Not bExistTrans) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabACESSOSSingular")), ex)
            If (Not bExistTrans) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' This release runs on every path that got past opening the connection, whether the delete
        ' succeeded or failed.
        If Not bExistTrans Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        'Lança uma eventual Excessão
        If Not (oErro Is Nothing) Then
            Throw oErro
        End If

    End Sub

    ''' <summary>
    ''' Copies the four SqlSelect columns of the reader's current row into obj's underscore fields,
    ''' turning DBNull into Nothing, so no property setter runs. The reader must already be
    ''' positioned by Read and must contain those column names.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As Data.SqlClient.SqlDataReader, ByRef obj As BOQuery)

        If (oDR("COD_QUERY") IsNot System.DBNull.Value) Then _
               obj._Cod_Query = oDR("COD_QUERY") _
        Else obj._Cod_Query = Nothing

        If (oDR("COD_CONSULTA_CUSTOMIZADA_BD") IsNot System.DBNull.Value) Then _
               obj._Cod_Consulta_Customizada_BD = oDR("COD_CONSULTA_CUSTOMIZADA_BD") _
        Else obj._Cod_Consulta_Customizada_BD = Nothing

        If (oDR("NUMERO") IsNot System.DBNull.Value) Then _
               obj._numero = oDR("NUMERO") _
        Else obj._numero = Nothing

        If (oDR("SQL") IsNot System.DBNull.Value) Then _
               obj._sql = CType(oDR("SQL"), String) _
        Else obj._sql = Nothing

    End Sub

    ''' <summary>
    ''' Returns the highest NUMERO stored under one COD_CONSULTA_CUSTOMIZADA_BD. For numbers 1, 2
    ''' and 5 it returns 5. With no As clause, the function returns Object holding a boxed Integer.
    ''' </summary>
    Public Shared Function SelectMax(ByVal Cod_Consulta_Customizada_BD As Integer, Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlConnection = Nothing
        Dim oSQL As StringBuilder

        Dim oErro As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim MaxId As Integer = 0
        'Abre banco de dados
        If (Trans Is Nothing) Then

            'Conexão normal
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabACESSOSSingular")), ex)
            End Try
        Else

            'A transaction já existe
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try

            'Executa a carga
            oSQL = New StringBuilder
            ' MAX over no rows, or over only NULL numbers, yields NULL, which COALESCE turns into
            ' 0; a code without rows therefore returns 0, not DBNull.
            oSQL.Append("SELECT COALESCE(MAX(NUMERO),0)")
            oSQL.Append(" FROM QUERY ")
            oSQL.Append("WHERE COD_CONSULTA_CUSTOMIZADA_BD = @COD_CONSULTA_CUSTOMIZADA_BD ")
            Using oCmd = New SqlCommand(oSQL.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_CONSULTA_CUSTOMIZADA_BD", Cod_Consulta_Customizada_BD)
                ' Joining the caller's transaction lets the count see rows that transaction has
                ' written but not yet committed.
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)
                MaxId = Convert.ToInt32(oCmd.ExecuteScalar())
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabACESSOSSingular")), ex)
        End Try

        ' The connection is released before any error is thrown, and only when it was opened here.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        'Lança uma eventual exceção
        If Not (oErro Is Nothing) Then
            Throw oErro
        End If

        Return MaxId

    End Function

    ''' <summary>
    ''' Loads the first row whose COD_CONSULTA_CUSTOMIZADA_BD matches into obj and returns True, or
    ''' returns False and leaves obj unchanged when none does. The query has no ORDER BY, so when
    ''' several rows share the code, the database decides which one is loaded.
    ''' </summary>
    Public Shared Function CarregaFK(ByRef obj As BOQuery, ByVal Cod_Consulta_Customizada_BD As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing) As Boolean

        Dim oConn As SqlConnection = Nothing
        Dim oSQL As StringBuilder

        Dim oErro As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRegEncontrado As Boolean = False

        'Abre banco de dados
        If (Trans Is Nothing) Then

            'Conexão normal
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabACESSOSSingular")), ex)
            End Try
        Else

            'A transaction já existe
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try

            'Executa a carga
            oSQL = New StringBuilder
            oSQL.Append(SqlSelect)
            oSQL.Append("WHERE Cod_Consulta_Customizada_BD = @Cod_Consulta_Customizada_BD ")

            Using oCmd = New SqlCommand(oSQL.ToString, oConn)
                oCmd.Parameters.AddWithValue("@Cod_Consulta_Customizada_BD", Cod_Consulta_Customizada_BD)
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                oDR = oCmd.ExecuteReader

                ' Only one Read is made; further matching rows are never visited.
                If oDR.Read Then

                    bRegEncontrado = True
                    DBQuery.CarregaDR(oDR, obj)

                End If

                ' The reader is closed inside the Using so the connection has no open reader left
                ' when it is released, or when the caller reuses it for its transaction.
                oDR.Close()
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabACESSOSSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        'Lança uma eventual exceção
        If Not (oErro Is Nothing) Then
            Throw oErro
        End If

        Return bRegEncontrado

    End Function

    ''' <summary>
    ''' Loads the single row with the given COD_QUERY into obj through CarregaDR and returns whether
    ''' it existed; obj is left unchanged when it did not.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOQuery, _
                                             ByVal Cod_Query As Integer, _
                                             Optional ByVal Trans As Object = Nothing) As Boolean

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim oSQL As System.Text.StringBuilder

        Dim oErro As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRegEncontrado As Boolean = False


        'Abre banco de dados
        If (Trans Is Nothing) Then

            'Conexão normal
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabACESSOSSingular")), ex)
            End Try
        Else

            'A transaction já existe
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        'Executa a carga
        Try

            oSQL = New StringBuilder
            oSQL.Append(SqlSelect)
            oSQL.Append("WHERE COD_QUERY = @COD_QUERY ")

            Using oCmd = New SqlClient.SqlCommand(oSQL.ToString, oConn)

                oCmd.Parameters.AddWithValue("@COD_QUERY", Cod_Query)
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                oDR = oCmd.ExecuteReader

                If oDR.Read Then

                    bRegEncontrado = True
                    CarregaDR(oDR, obj)

                End If

                oDR.Close()

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabACESSOSSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        'Lança uma eventual exceção
        If Not (oErro Is Nothing) Then
            Throw oErro
        End If

        Return bRegEncontrado
    End Function

    ''' <summary>
    ''' Loads the query of a report and number pair into obj. Returns False and leaves obj untouched
    ''' when nothing matches.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOQuery, ByVal Cod_Consulta_Customizada_BD As Integer, ByVal Numero As Integer, Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim oSQL As System.Text.StringBuilder

        Dim oErro As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRegEncotrado As Boolean = False

        'Abre o Banco de Dados
        If (Trans Is Nothing) Then

            ' Conexão normal
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCENTRAISSingular")), ex)
            End Try
            ' A transaction já existe
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        ' Executa a carga
        Try
            Using oCmd As New SqlClient.SqlCommand

                oSQL = New System.Text.StringBuilder
                oSQL.Append(SqlSelect)
                ' Both conditions are sent as parameters, so a match needs the exact pair of code
                ' and number.
                oSQL.Append("WHERE  COD_CONSULTA_CUSTOMIZADA_BD = @COD_CONSULTA_CUSTOMIZADA_BD ")
                oSQL.Append(" AND   Numero = @Numero ")
                oCmd.Parameters.AddWithValue("@COD_CONSULTA_CUSTOMIZADA_BD", Cod_Consulta_Customizada_BD)
                oCmd.Parameters.AddWithValue("@Numero", Numero)
                oCmd.CommandText = oSQL.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bRegEncotrado = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' oDR is cleared after closing, so the catch below receives Nothing rather than
                ' the already closed reader.
                oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCENTRAISSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        ' Lança uma eventual exceção
        If Not (oErro Is Nothing) Then
            Throw oErro
        End If

        Return bRegEncotrado
    End Function

    ''' <summary>
    ''' Fills oList with one item per QUERY row, across every COD_CONSULTA_CUSTOMIZADA_BD, ordered
    ''' by NUMERO. It can cap the result at nMaxReg rows and skips every COD_QUERY found among
    ''' oExceptionList's item values. Both lists are late bound, so each must expose an Items
    ''' collection, and oExceptionList may be Nothing.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal oExceptionList As Object, _
                                             Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing, _
                                             Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim oSQL As System.Text.StringBuilder

        Dim oErro As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If (Trans Is Nothing) Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_CLIENTESSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand

                oSQL = New System.Text.StringBuilder
                oSQL.Append("SELECT	")
                ' nMaxReg defaults to Nothing, which is 0 for an Integer, so TOP is added only for
                ' a positive count; the number is formatted into the text rather than sent as a
                ' parameter.
                If nMaxReg > 0 Then oSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
                oSQL.Append("COD_QUERY, NUMERO ")
                oSQL.Append("FROM	QUERY AS Q ")

                'EXCEÇÃO
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then

                    ' bWhere records whether WHERE has been written, so this condition opens the
                    ' clause and any condition added after it would join with AND.
                    If Not bWhere Then oSQL.Append(" WHERE ") : bWhere = True Else oSQL.Append(" AND ")
                    oSQL.Append(" COD_QUERY NOT IN ( ")

                    Dim s As New System.Text.StringBuilder
                    Dim nParam As Integer = 0
                    ' Each excluded value gets its own numbered parameter instead of being written
                    ' into the text. With three items the clause becomes COD_QUERY NOT IN (
                    ' @EXC0,@EXC1,@EXC2 ).
                    For Each oItem As SyleNia.ListItem In oExceptionList.Items
                        If s.Length > 0 Then s.Append(",")
                        s.Append("@EXC" & nParam.ToString)
                        oCmd.Parameters.AddWithValue("@EXC" & nParam.ToString, oItem.Value)
                        nParam += 1
                    Next
                    oSQL.Append(s.ToString)

                    oSQL.Append(" ) ")
                End If
                ' ORDER BY 2 sorts on the second selected column, NUMERO.
                oSQL.Append("ORDER BY 2 ")

                oCmd.CommandText = oSQL.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                oDR = oCmd.ExecuteReader()

                ' The list is cleared only after the query has run, so a failing query keeps the
                ' previous items. Each item takes NUMERO (column 1) as text and COD_QUERY (column
                ' 0) as value.
                oList.Items.Clear()
                Do While oDR.Read()
                    oList.Items.Add(New SyleNia.ListItem(oDR(1).ToString, oDR(0)))
                Loop

                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTIPOS_CLIENTESPlural")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        ' Lança uma eventual exceção
        If Not (oErro Is Nothing) Then
            Throw oErro
        End If

    End Sub

    ''' <summary>
    ''' Replaces oList's items with the rows of one COD_CONSULTA_CUSTOMIZADA_BD, shown as NUMERO and
    ''' valued by COD_QUERY. With no ORDER BY, the item order is not guaranteed.
    ''' </summary>
    Public Shared Sub CarregaLista(ByVal oList As Object, _
                                   ByVal Cod_Consulta_Customizada_BD As Integer, _
                                   Optional ByVal Trans As Object = Nothing, _
                                   Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        Dim oConn As SqlConnection = Nothing
        Dim oSQL As System.Text.StringBuilder

        Dim oErro As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing

        'Abre o banco de dados
        If (Trans Is Nothing) Then

            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)

            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_CLIENTESSingular")), ex)
            End Try

            ' A transaction já existe. Utiliza a connection da transaction.
        Else
            oConn = CType(Trans.Connection, SqlConnection)

        End If

        Try

            Using oCmd As New SqlCommand

                oSQL = New StringBuilder
                oSQL.Append("SELECT	")
                oSQL.Append(" COD_QUERY ")
                oSQL.Append(", NUMERO ")
                oSQL.Append("FROM	QUERY AS P ")
                oSQL.Append("WHERE P.Cod_Consulta_Customizada_BD = @Cod_Consulta_Customizada_BD")

                oCmd.CommandText = oSQL.ToString
                oCmd.Connection = oConn
                oCmd.Parameters.AddWithValue("@Cod_Consulta_Customizada_BD", Cod_Consulta_Customizada_BD)
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)
                oDR = oCmd.ExecuteReader

                ' Recupera os valores
                oList.Items.Clear()
                ' As in CarregaListaAK1Excecao, the old items are removed only once the reader
                ' exists, so an error before that keeps them.
                Do While oDR.Read
                    oList.Items.Add(New SyleNia.ListItem(oDR(1).ToString, oDR(0)))
                Loop

                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTIPOS_CLIENTESPlural")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        'Lança uma eventual exceção
        If Not (oErro Is Nothing) Then
            Throw oErro
        End If

    End Sub

    ''' <summary>
    ''' Builds a List(Of BOQuery) from all rows of one COD_CONSULTA_CUSTOMIZADA_BD, always on its
    ''' own connection because no transaction can be passed. COD_QUERY is not selected, so the
    ''' returned objects carry no key, and values go through the public properties instead of
    ''' CarregaDR. With no As clause, the result is returned as Object holding that list.
    ''' </summary>
    Public Shared Function CarregaGrid(Cod_Consulta_Cultomizada_BD As Integer)

        Dim oConn As SqlConnection = Nothing
        Dim oSQL As System.Text.StringBuilder

        Dim oErro As ApplicationException = Nothing
        Dim Lista As List(Of BOQuery) = New List(Of BOQuery)

        'Abre o banco de dados
        Try
            oConn = DBControl.GetDBConnection(eDatabases.Producao)

        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBAIRROSSingular")), ex)
        End Try


        Try

            Using oCmd As New SqlCommand

                oSQL = New StringBuilder
                oSQL.Append("  select ")
                oSQL.Append(" Cod_Consulta_Customizada_BD ")
                oSQL.Append(" ,numero ")
                oSQL.Append(" ,sql ")
                oSQL.Append(" from Query ")
                oSQL.Append("Where query.COD_CONSULTA_CUSTOMIZADA_BD = @COD_CONSULTA_CUSTOMIZADA_BD ")

                oCmd.CommandText = oSQL.ToString
                oCmd.Connection = oConn
                oCmd.Parameters.AddWithValue("@COD_CONSULTA_CUSTOMIZADA_BD", Cod_Consulta_Cultomizada_BD)

                'Executa a carga

                Dim oDR As SqlDataReader = oCmd.ExecuteReader


                Do While oDR.Read

                    Dim obj As BOQuery = New BOQuery

                    ' mark starts False for every loaded row. A NULL numero or sql leaves that
                    ' property as a new BOQuery has it.
                    obj.mark = False
                    obj.Cod_Consulta_Customizada_BD = oDR("Cod_Consulta_Customizada_BD")
                    If (oDR("numero") IsNot System.DBNull.Value) Then obj.numero = oDR("numero")
                    If (oDR("sql") IsNot System.DBNull.Value) Then obj.sql = oDR("sql")
                    Lista.Add(obj)

                Loop

            End Using

        Catch ex As Exception

            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPARAMETROSSingular")), ex)

        End Try

        ' The connection is released on success and failure alike. Any error is thrown afterwards,
        ' so the caller never receives a partly filled list.
        DBControl.ReleaseDBConnection(oConn)

        'Lança uma eventual exceção
        If Not (oErro Is Nothing) Then
            Throw oErro
        End If

        Return Lista

    End Function

    ''' <summary>
    ''' Returns a DataTable with columns Cod_Query, numero and sql for every row of one
    ''' COD_CONSULTA_CUSTOMIZADA_BD, always on its own connection. A call with a single Integer
    ''' argument resolves to this overload, because Visual Basic prefers the candidate that needs no
    ''' omitted optional parameters. Reaching the lookup by COD_QUERY below therefore requires
    ''' passing nMaxReg or Trans as well.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Cod_Consulta_Cultomizada_BD As Integer) As DataTable

        Dim oConn As SqlConnection = Nothing
        Dim oSQL As System.Text.StringBuilder

        Dim oErro As ApplicationException = Nothing
        Dim DtPercentual As DataTable = New DataTable

        'Abre o banco de dados
        Try
            oConn = DBControl.GetDBConnection(eDatabases.Producao)

        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBAIRROSSingular")), ex)
        End Try

        Try

            Using oCmd As New SqlCommand

                oSQL = New StringBuilder
                oSQL.Append("  select ")
                oSQL.Append(" Cod_Query ")
                oSQL.Append(" ,numero ")
                oSQL.Append(" ,sql ")
                oSQL.Append(" from Query ")
                oSQL.Append("Where query.Cod_Consulta_Customizada_BD = @Cod_Consulta_Customizada_BD ")

                oCmd.CommandText = oSQL.ToString
                oCmd.Connection = oConn
                oCmd.Parameters.AddWithValue("@Cod_Consulta_Customizada_BD", Cod_Consulta_Cultomizada_BD)


                'Executa a carga
                Dim oDA As New SqlDataAdapter(oCmd)
                ' The table's columns follow the select list and keep the names written there, so
                ' callers read them as Cod_Query, numero and sql.
                oDA.Fill(DtPercentual)
                oDA.Dispose()

            End Using

        Catch ex As Exception
            oErro = New ApplicationException("Erro ao carregar a Query", ex)

        End Try

        DBControl.ReleaseDBConnection(oConn)

        'Lança uma eventual exceção
        If Not (oErro Is Nothing) Then
            Throw oErro
        End If

        Return DtPercentual

    End Function

    ''' <summary>
    ''' Returns a DataTable holding the SqlSelect columns of the row with the given COD_QUERY,
    ''' joining Trans when one is given. The table has no rows when the key does not exist.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Cod_Query As Integer, _
                                     Optional ByVal nMaxReg As Integer = Nothing, _
                                     Optional ByVal Trans As Object = Nothing) As DataTable

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim oSQL As System.Text.StringBuilder

        Dim oErro As ApplicationException = Nothing
        Dim DtPercentual As New DataTable
        'Abre o banco de dados
        If (Trans Is Nothing) Then

            ' Conexão normal
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)

            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBAIRROSSingular")), ex)
            End Try

            ' A transaction já existe. Utiliza a connection da transaction.
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try

            Using oCmd As New SqlClient.SqlCommand

                oSQL = New StringBuilder
                oSQL.Append(SqlSelect)
                oSQL.Append("Where query.COD_QUERY = @COD_QUERY ")

                oCmd.CommandText = oSQL.ToString
                oCmd.Connection = oConn
                oCmd.Parameters.AddWithValue("@COD_QUERY", Cod_Query)

                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                ' The table is created anew right before Fill, so the returned table holds only
                ' this lookup's result.
                DtPercentual = New DataTable

                'Executa a carga
                Dim oDA As New SqlClient.SqlDataAdapter(oCmd)
                oDA.Fill(DtPercentual)
                oDA.Dispose()
            End Using

        Catch ex As Exception
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPARAMETROSSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        ' Lança uma eventual exceção
        If Not (oErro Is Nothing) Then
            Throw oErro
        End If

        Return DtPercentual

    End Function

    ''' <summary>
    ''' Returns a DataSet whose single table, named Table by SqlDataAdapter's default, holds
    ''' COD_QUERY, NUMERO and sql for the row with key QueryId. That table has no rows when the key
    ''' is unknown.
    ''' </summary>
    Public Shared Function CarregaDS(ByVal QueryId As Integer, _
                                     Optional ByVal nMaxReg As Integer = Nothing, _
                                 Optional ByVal Trans As Object = Nothing) As DataSet

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim oSQL As System.Text.StringBuilder

        Dim oErro As ApplicationException = Nothing
        Dim DtPercentual As New DataTable
        Dim ds As New DataSet
        'Abre o banco de dados
        If (Trans Is Nothing) Then

            ' Conexão normal
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)

            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBAIRROSSingular")), ex)
            End Try

            ' A transaction já existe. Utiliza a connection da transaction.
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try

            Using oCmd As New SqlClient.SqlCommand

                oSQL = New StringBuilder
                oSQL.Append("select	")
                oSQL.Append(" q.COD_QUERY ")
                oSQL.Append(" ,q.NUMERO ")
                oSQL.Append(" ,q.sql ")
                oSQL.Append(" From Query q ")
                oSQL.Append("Where  q.COD_QUERY = @query_id ")

                oCmd.CommandText = oSQL.ToString
                oCmd.Connection = oConn
                oCmd.Parameters.AddWithValue("@query_id", QueryId)

                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                DtPercentual = New DataTable

                'Executa a carga
                Using oDA As New SqlClient.SqlDataAdapter(oCmd)
                    ' Filling a DataSet rather than a DataTable lets the adapter create and name
                    ' the table itself.
                    oDA.Fill(ds)
                    oDA.Dispose()
                End Using
            End Using

        Catch ex As Exception
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPARAMETROSSingular")), ex)
        End Try

        ' Only a connection opened here is released; with Trans, the caller keeps its connection
        ' and transaction.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        ' Lança uma eventual exceção
        If Not (oErro Is Nothing) Then
            Throw oErro
        End If

        Return ds

    End Function

End Class
