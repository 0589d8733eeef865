' Counts, deletes and inserts rows of the SQL Server table LOG_CSTA, and reads its lowest and
' highest COD_LCSTA. Counting and deleting share one filter builder, which adds WHERE/AND
' conditions and their parameters to a command, so the same filter selects the same rows in both.
' Each database method gets its own connection from DBControl. It stores any error in oErro, gives
' the connection back, and only then rethrows. The insert can join a caller's transaction, or
' open, commit and release its own.
Imports System.Text
Imports System.data.SqlClient
Imports TeldeRex
Public Class DBLogCSTA

    Friend BOLogCSTA As Object


    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroLogCSTA, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
            If Filtro.CodLCSTA.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Every condition uses the alias P, so any statement passed in must name LOG_CSTA
                ' as P.
                sb.Append(vbTab & "P.COD_LCSTA = @CodLCSTA ")
                oCmd.Parameters.AddWithValue("@CodLCSTA", Filtro.CodLCSTA.Value)
            End If
            If Filtro.CodLCSTAI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_LCSTA >= @CodLCSTAI ")
                oCmd.Parameters.AddWithValue("@CodLCSTAI", Filtro.CodLCSTAI.Value)
            End If
            If Filtro.CodLCSTAF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Lower bounds include their value and upper bounds exclude it, so ranges placed
                ' end to end never share a row.
                sb.Append(vbTab & "P.COD_LCSTA < @CodLCSTAF ")
                oCmd.Parameters.AddWithValue("@CodLCSTAF", Filtro.CodLCSTAF.Value)
            End If
            If Filtro.DHServidorI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The server-time range follows the same rule: the start is included and the end
                ' is excluded.
                sb.Append(vbTab & "P.DHSERVIDOR >= @DHServidorI ")
                oCmd.Parameters.AddWithValue("@DHServidorI", Filtro.DHServidorI.Value)
            End If
            If Filtro.DHServidorF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.DHSERVIDOR < @DHServidorF ")
                oCmd.Parameters.AddWithValue("@DHServidorF", Filtro.DHServidorF.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gives back the lowest and highest COD_LCSTA through the ByRef arguments. On an empty table
    ''' MIN and MAX return NULL, so both stay Nothing.
    ''' </summary>
    Public Shared Sub MenorMaior(ByRef MenorCod As Integer?, ByRef MaiorCod As Integer?)
        Dim oConn As SqlConnection = Nothing
        Dim oErro As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Try
            oConn = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            ' There is no connection to release yet, so the error is thrown at once.
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOGS_CSTA")), ex)
        End Try
        Try
            ' Cleared before the query, so a failed query never leaves the caller's earlier values
            ' in place.
            MenorCod = Nothing
            MaiorCod = Nothing
            Using oCmd As New SqlCommand("SELECT min(COD_LCSTA), max(cod_lCSTA) from LOG_CSTA", oConn)
                dr = oCmd.ExecuteReader
                If dr.Read Then
                    If dr(0) IsNot DBNull.Value Then
                        MenorCod = dr(0)
                    End If
                    If dr(1) IsNot DBNull.Value Then
                        MaiorCod = dr(1)
                    End If
                End If
                dr.Close()
            End Using
        Catch ex As Exception
            ' The reader is closed here, and the error is kept rather than thrown, so that the
            ' release below still runs.
            DBControl.FechaDataReader(dr)
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLOGS_CSTA")), ex)
        End Try
        ' Runs after both success and failure; the kept error is thrown only once the connection
        ' is back.
        DBControl.ReleaseDBConnection(oConn)
        If oErro IsNot Nothing Then Throw oErro
    End Sub

    ''' <summary>
    ''' Counts the rows that match the filter. bWhere starts False, so the first condition
    ''' MontaFiltros adds opens with WHERE.
    ''' </summary>
    Public Shared Function Conta(ByVal Filtro As FiltroLogCSTA) As Integer
        Dim oConn As SqlConnection = Nothing
        Dim oErro As ApplicationException = Nothing
        Dim sb As StringBuilder
        Dim bWhere = False
        Dim n As Integer
        Try
            oConn = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOG_CSTASingular")), ex)
        End Try
        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT COUNT(*) FROM LOG_CSTA P ")
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn
                ' ExecuteScalar returns an Object, which is converted to Integer on assignment.
                n = oCmd.ExecuteScalar
            End Using
        Catch ex As Exception
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabCIDADESPlural")), ex)
        End Try
        DBControl.ReleaseDBConnection(oConn)
        If oErro IsNot Nothing Then Throw oErro
        Return n
    End Function

    ''' <summary>
    ''' Deletes the rows that match the same conditions Conta uses and returns how many were
    ''' removed. A Nothing filter, or one with no values set, adds no WHERE, so every row in
    ''' LOG_CSTA is deleted.
    ''' </summary>
    Public Shared Function RemoveComFiltro(ByVal Filtro As FiltroLogCSTA) As Integer
        Dim oConn As SqlConnection = Nothing
        Dim oErro As ApplicationException = Nothing
        Dim sb As StringBuilder
        Dim bWhere = False
        Dim n As Integer
        Try
            oConn = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOG_CSTASingular")), ex)
        End Try
        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                ' The second FROM brings in the alias P that the filter conditions refer to.
                sb.Append("DELETE FROM LOG_CSTA FROM LOG_CSTA AS P ")
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn
                n = oCmd.ExecuteNonQuery
            End Using
        Catch ex As Exception
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabLOG_CSTASingular")), ex)
        End Try
        DBControl.ReleaseDBConnection(oConn)
        If oErro IsNot Nothing Then Throw oErro
        Return n
    End Function

    ''' <summary>
    ''' Inserts one LOG_CSTA row. If Trans is Nothing, it connects to obj.CurrentDB, runs its own
    ''' transaction and releases the connection afterwards. Otherwise it uses the caller's
    ''' transaction and connection and leaves the commit, rollback and release to the caller. Trans
    ''' is typed Object, so Connection, Commit and Rollback are resolved at run time.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOLogCSTA, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim oErro As ApplicationException = Nothing
        Dim sb As StringBuilder
        Dim bTransAberta As Boolean
        If Trans Is Nothing Then
            bTransAberta = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOGPERFORMANCESingular")), ex)
            End Try
        Else
            bTransAberta = True
            oConn = Trans.Connection
        End If
        Try
            If Not bTransAberta Then
                ' A transaction is opened only when this call owns the connection, and
                ' bTransAberta records which case applies.
                Trans = oConn.BeginTransaction
            End If
            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                sb = New StringBuilder
                With oCmd
                    .Parameters.Clear()
                    sb.Append("INSERT INTO LOG_CSTA( ")
                    sb.Append(vbTab & "ESTACAO ")
                    sb.Append(vbTab & ",IP ")
                    sb.Append(vbTab & ",RAMAL ")
                    sb.Append(vbTab & ",EXTESION ")
                    sb.Append(vbTab & ",COD_USUARIO ")
                    sb.Append(vbTab & ",DHCLIENTE ")
                    sb.Append(vbTab & ",DHSERVIDOR ")
                    sb.Append(vbTab & ",MENSAGEM ")
                    sb.Append(") VALUES ( ")
                    sb.Append(vbTab & "@Estacao ")
                    sb.Append(vbTab & ",@IP ")
                    sb.Append(vbTab & ",@RAMAL ")
                    sb.Append(vbTab & ",@EXTESION ")
                    sb.Append(vbTab & ",@COD_USUARIO ")
                    sb.Append(vbTab & ",@DHCLIENTE ")
                    ' DHSERVIDOR takes the database server's clock rather than a value from obj;
                    ' the DHServidor filters compare against this column.
                    sb.Append(vbTab & ",GETDATE() ")
                    sb.Append(vbTab & ",@MENSAGEM ")
                    sb.Append(") ")
                    .Parameters.AddWithValue("@Estacao", obj.Estacao)
                    ' An IP that is Nothing or empty is stored as SQL NULL through a VarChar
                    ' parameter, not as an empty string.
                    If Not String.IsNullOrEmpty(obj.IP) Then
                        .Parameters.AddWithValue("@IP", obj.IP)
                    Else
                        .Parameters.Add("@IP", SqlDbType.VarChar)
                        .Parameters("@IP").Value = DBNull.Value
                    End If
                    ' Ramal and Extension follow the same NULL rule, but the test is made on their
                    ' Value.
                    If Not String.IsNullOrEmpty(obj.Ramal.Value) Then
                        .Parameters.AddWithValue("@RAMAL", obj.Ramal)
                    Else
                        .Parameters.Add("@RAMAL", SqlDbType.VarChar)
                        .Parameters("@RAMAL").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj.Extension.Value) Then
                        .Parameters.AddWithValue("@EXTESION", obj.Extension)
                    Else
                        .Parameters.Add("@EXTESION", SqlDbType.VarChar)
                        .Parameters("@EXTESION").Value = DBNull.Value
                    End If
                    .Parameters.AddWithValue("@COD_USUARIO", obj.CodUsuario)
                    .Parameters.AddWithValue("@DHCLIENTE", obj.DHCliente)
                    .Parameters.AddWithValue("@MENSAGEM", obj.Mensagem)
                    .CommandText = sb.ToString
                    ' If no row is affected, the call fails: its own transaction is rolled back
                    ' and the error is kept. GoTo leaves the Try, Finally releases the connection,
                    ' and the error is thrown at Sair.
                    If (.ExecuteNonQuery = 0) Then
                        oErro = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabLOGPERFORMANCESingular")))
                        If Not bTransAberta Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        GoTo Sair
                    End If
                End With
            End Using
            If Not bTransAberta Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' The two duplicate-key error numbers get their own message; every other SQL error
            ' gets the general write-failure message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oErro = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabLOGPERFORMANCESingular"), String.Empty), ex)
            Else
                oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabLOGPERFORMANCESingular")), ex)
            End If
            ' Rolls back only a transaction this call opened. Connection is Nothing once a
            ' transaction has ended, and in that case Rollback is skipped.
            If Not bTransAberta AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oErro
        Catch ex As Exception
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabLOGPERFORMANCESingular")), ex)
            If Not bTransAberta AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oErro
        Finally
            ' Releases only a connection this call opened; a caller's connection stays open inside
            ' its transaction.
            If Not bTransAberta Then
                DBControl.ReleaseDBConnection(oconn)
            End If
        End Try
' Reached only after the success path or the zero-rows case, because the Catch blocks have already
' thrown.
Sair:
        If oErro IsNot Nothing Then Throw oErro
    End Sub

End Class
