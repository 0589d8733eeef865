' Reads and writes rows of the ESPECIALIDADES_SOCORROS table for BOEspecialidadeSocorro objects
' through SqlClient. Single-row loads find one row by key, by COD_TS, by COD_CID10 or by the
' three-code combination, and copy it into the object through CarregaDR; list and array loads
' build their WHERE clause through MontaFiltros. A method given a transaction uses that
' transaction's connection and leaves it open; otherwise it takes a connection from DBControl and
' releases it before returning. Errors are wrapped in ApplicationException with messages from
' ML.Valor. Salva inserts or updates, guarding updates with a TSTAMP check, and Remove deletes by
' key; both open and finish their own transaction when none is passed.
Imports SyleNia
Imports TeldeRex

Public Class DBEspecialidadeSocorro
	Friend BOEspecialidadeSocorro As Object
    ''' <summary>
    ''' Loads the row whose COD_ESP_SOCORRO equals CodEspSocorro into obj and returns True, or
    ''' returns False and leaves obj untouched when no row matches. Without a transaction the
    ''' connection comes from obj.CurrentDB and is released here. With one, the caller's connection
    ''' and transaction are used and stay open. Query errors are held in oExcept and thrown only
    ''' after the connection is released, so a failed read does not keep a pooled connection.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOEspecialidadeSocorro, ByVal CodEspSocorro As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oDB As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False

        ' A connection failure is thrown at once, because there is nothing to release yet.
        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular")), ex)
            End Try
        Else
            ' Trans is typed Object, so Connection here and the later assignment to
            ' oCmd.Transaction are resolved at run time. That assignment only works if Trans is a
            ' SqlTransaction.
            oDB = Trans.Connection
        End If

        Try
            sb = New System.Text.StringBuilder
            ' SqlSelect ends with the FROM clause and a trailing space, so the WHERE clause can be
            ' appended directly.
            sb.Append(SqlSelect)
            sb.Append("WHERE  COD_ESP_SOCORRO = @COD_ESP_SOCORRO ")

            Using oCmd As New SqlClient.SqlCommand(sb.ToString, oDB)
                oCmd.Parameters.AddWithValue("@COD_ESP_SOCORRO", CodEspSocorro)
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader
                ' Only the first row is read. Any further rows are ignored.
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                ' The reader is closed before End Using disposes the command. If the read throws,
                ' the Catch closes the reader through DBControl.FechaDataReader instead.
                oDR.Close()
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular")), ex)
        End Try

        ' Only a connection this method obtained is released. A caller's connection must stay open
        ' for the rest of its transaction.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oDB)
        End If

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Works like Carrega but matches COD_TS. It takes TOP 1 with no ORDER BY, so when several rows
    ''' share the code the server decides which one fills obj. Returns False when no row has that
    ''' code.
    ''' </summary>
    Public Shared Function CarregaTop1TS(ByRef obj As BOEspecialidadeSocorro, ByVal CodTS As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oDB As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try
            sb = New System.Text.StringBuilder
            ' The column list repeats SqlSelect's, including the int cast of TSTAMP, because
            ' CarregaDR reads these columns by name.
            sb.Append("SELECT	TOP 1 " & "COD_CID10 ")
            sb.Append("	,COD_ESP_SOCORRO ")
            sb.Append("	,COD_ESPECIALIDADE ")
            sb.Append("	,COD_TS ")
            sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
            sb.Append("FROM	ESPECIALIDADES_SOCORROS ")
            sb.Append("WHERE  COD_TS = @COD_TS ")

            Using oCmd As New SqlClient.SqlCommand(sb.ToString, oDB)
                oCmd.Parameters.AddWithValue("@COD_TS", CodTS)
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oDB)
        End If

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

        Return bRet
    End Function

    Public Shared Function CarregaTop1CID(ByRef obj As BOEspecialidadeSocorro, ByVal CodCID As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oDB As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try
            sb = New System.Text.StringBuilder
            sb.Append("SELECT	TOP 1 " & "COD_CID10 ")
            sb.Append("	,COD_ESP_SOCORRO ")
            sb.Append("	,COD_ESPECIALIDADE ")
            sb.Append("	,COD_TS ")
            sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
            sb.Append("FROM	ESPECIALIDADES_SOCORROS ")
            sb.Append("WHERE  COD_CID10 = @COD_CID ")

            Using oCmd As New SqlClient.SqlCommand(sb.ToString, oDB)
                oCmd.Parameters.AddWithValue("@COD_CID", CodCID)
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oDB)
        End If

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

        Return bRet
    End Function

    Public Shared Function CarregaAK1(ByRef obj As BOEspecialidadeSocorro, ByVal CodCid10 As System.Nullable(Of Int32), ByVal CodEspecialidade As System.Nullable(Of Int32), ByVal CodTs As System.Nullable(Of Int32), Optional ByVal Trans As Object = Nothing)
        Dim oDB As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oCmd As SqlClient.SqlCommand
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                ' This uses obj.CurrentDB, as Carrega does.
                oDB = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try
            ' The command is created before the text because parameters are added while the WHERE
            ' clause is assembled. The Finally below disposes it on every path.
            oCmd = New SqlClient.SqlCommand
            Try
                sb = New System.Text.StringBuilder
                sb.Append(SqlSelect)
                If CodCid10.HasValue Then
                    sb.Append("WHERE  COD_CID10 = @COD_CID10 ")
                    oCmd.Parameters.AddWithValue("@COD_CID10", CodCid10.Value)
                Else
                    sb.Append("WHERE  COD_CID10 IS NULL ")
                End If
                sb.Append("AND  COD_ESPECIALIDADE = @COD_ESPECIALIDADE ")
                ' COD_ESPECIALIDADE has no IS NULL branch, so CodEspecialidade must have a value.
                ' Calling .Value on an empty Nullable throws InvalidOperationException, which the
                ' outer Catch wraps as a load error.
                oCmd.Parameters.AddWithValue("@COD_ESPECIALIDADE", CodEspecialidade.Value)
                If CodTs.HasValue Then
                    sb.Append("AND  COD_TS = @COD_TS ")
                    oCmd.Parameters.AddWithValue("@COD_TS", CodTs.Value)
                Else
                    sb.Append("AND  COD_TS IS NULL ")
                End If
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oDB
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' The reference is cleared after the close, so if disposal in the Finally throws,
                ' the Catch does not touch an already closed reader.
                oDR = Nothing
            Finally
                If Not oCmd Is Nothing Then
                    DirectCast(oCmd, System.IDisposable).Dispose()
                End If
            End Try
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oDB)
        End If

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Fills oList.Items with one ListItem per matching row, leaving out every key found in
    ''' oExceptionList. Each item's text is the three codes joined, and its value is
    ''' COD_ESP_SOCORRO. Both lists are late-bound Objects and must expose an Items collection;
    ''' exception items are read as ListItem, and each Value is a key to exclude. Without a
    ''' transaction, this method always reads eDatabases.Producao. A zero or negative nMaxReg means
    ''' no row limit.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroEspecialidadeSocorro, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        Dim oDB As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oCmd As SqlClient.SqlCommand
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try
            oCmd = New SqlClient.SqlCommand
            Try
                sb = New System.Text.StringBuilder
                sb.Append("SELECT	")
                If nMaxReg > 0 Then
                    ' nMaxReg = 50, for example, makes the start "SELECT TOP 50 ".
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' The second column joins the three codes as text, an empty code as blank, and ORDER
                ' BY 2 sorts on it; for example, 120, 4 and 7 give "120 - 4 - 7".
                sb.Append("COD_ESP_SOCORRO, ISNULL(CAST(COD_CID10 AS VARCHAR(11)), '') + ' - ' + CAST(COD_ESPECIALIDADE AS VARCHAR(11)) + ' - ' + ISNULL(CAST(COD_TS AS VARCHAR(11)), '') ")
                sb.Append("FROM	ESPECIALIDADES_SOCORROS AS P ")
                ' MontaFiltros may append a WHERE clause with conditions. It sets bWhere, so the
                ' exclusion clause below knows whether to open with WHERE or AND.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                ' A Nothing or empty exception list adds no clause, since "NOT IN ( )" with no
                ' values would not parse.
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(" COD_ESP_SOCORRO NOT IN ( ")

                    Dim sbExcept As New System.Text.StringBuilder
                    Dim oItem As ListItem
                    Dim nExcept As Int32 = 0
                    ' Each excluded key gets its own numbered parameter, so three items give
                    ' "COD_ESP_SOCORRO NOT IN ( @Except0,@Except1,@Except2 )". The @Except prefix
                    ' keeps these names apart from the parameters MontaFiltros adds.
                    For Each oItem In oExceptionList.Items
                        If sbExcept.Length > 0 Then sbExcept.Append(",")
                        sbExcept.Append("@Except" & nExcept.ToString)
                        oCmd.Parameters.AddWithValue("@Except" & nExcept.ToString, oItem.Value)
                        nExcept += 1
                    Next
                    sb.Append(sbExcept.ToString)
                    sb.Append(" ) ")
                End If
                ' ORDER BY 2 sorts on the joined text column, so the order is by text, not by
                ' number. For example, "120 - 4 - 7" comes before "13 - 4 - 7".
                sb.Append("ORDER BY 2 ")

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oDB
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader
                ' The list is cleared only after ExecuteReader succeeds, so a failed query leaves
                ' the old items in place.
                oList.Items.Clear()
                Do While oDR.Read
                    ' The text column is passed first and COD_ESP_SOCORRO second, the same key the
                    ' exception list is compared against.
                    oList.Items.Add(New ListItem(CStr(oDR.Item(1)), CStr(oDR.Item(0))))
                Loop
                oDR.Close()
                oDR = Nothing
            Finally
                If Not oCmd Is Nothing Then
                    DirectCast(oCmd, System.IDisposable).Dispose()
                End If
            End Try
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabESPECIALIDADES_SOCORROSPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oDB)
        End If

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If
    End Sub

    ''' <summary>
    ''' Returns the non-empty COD_CID10 values of rows that match Filtro and have no COD_TS. This
    ''' method takes no transaction; it always opens its own connection to eDatabases.Producao and
    ''' releases it. Duplicates are kept, and with no ORDER BY the order is the server's.
    ''' </summary>
    Public Shared Function CarregaArrayCidFKEspecialidade(ByVal Filtro As FiltroEspecialidadeSocorro) As Int32()
        Dim oDB As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oCmd As SqlClient.SqlCommand
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim alItens As New System.Collections.ArrayList

        Try
            oDB = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular")), ex)
        End Try

        Try
            oCmd = New SqlClient.SqlCommand
            Try
                sb = New System.Text.StringBuilder
                sb.Append("SELECT	")
                sb.Append(" COD_CID10 ")
                sb.Append("FROM	ESPECIALIDADES_SOCORROS AS P ")
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                ' The COD_TS IS NULL condition is always added, and bWhere tells whether
                ' MontaFiltros already opened the WHERE clause.
                If Not bWhere Then
                    sb.Append(" WHERE COD_TS IS NULL ")
                Else
                    sb.Append(" AND COD_TS IS NULL ")
                End If

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oDB
                oDR = oCmd.ExecuteReader
                Do While oDR.Read
                    ' Rows with an empty COD_CID10 are skipped, so the array never carries DBNull.
                    If Not oDR.IsDBNull(0) Then alItens.Add(oDR.Item(0))
                Loop
                oDR.Close()
                oDR = Nothing
            Finally
                If Not oCmd Is Nothing Then
                    DirectCast(oCmd, System.IDisposable).Dispose()
                End If
            End Try
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabESPECIALIDADES_SOCORROSPlural")), ex)
        End Try

        DBControl.ReleaseDBConnection(oDB)

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

        ' ToArray(GetType(Int32)) copies the boxed values into a typed array, which works because
        ' the reader returns Int32 for an int column. When no row matches, the result is an empty
        ' array, not Nothing.
        Return DirectCast(alItens.ToArray(GetType(Int32)), Int32())
    End Function

    ''' <summary>
    ''' Mirror of CarregaArrayCidFKEspecialidade with the roles swapped. It returns the non-empty
    ''' COD_TS values of rows that match Filtro and have no COD_CID10, always from its own
    ''' eDatabases.Producao connection.
    ''' </summary>
    Public Shared Function CarregaArrayTSFKEspecialidade(ByVal Filtro As FiltroEspecialidadeSocorro) As Int32()
        Dim oDB As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oCmd As SqlClient.SqlCommand
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim alItens As New System.Collections.ArrayList

        Try
            oDB = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular")), ex)
        End Try

        Try
            oCmd = New SqlClient.SqlCommand
            Try
                sb = New System.Text.StringBuilder
                sb.Append("SELECT	")
                sb.Append(" COD_TS ")
                sb.Append("FROM	ESPECIALIDADES_SOCORROS AS P ")
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                ' The COD_CID10 IS NULL condition is always added, opened with WHERE or AND
                ' depending on bWhere.
                If Not bWhere Then
                    sb.Append(" WHERE COD_CID10 IS NULL ")
                Else
                    sb.Append(" AND COD_CID10 IS NULL ")
                End If

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oDB
                oDR = oCmd.ExecuteReader
                Do While oDR.Read
                    ' DBNull values are skipped so that the typed array copy below succeeds.
                    If Not oDR.IsDBNull(0) Then alItens.Add(oDR.Item(0))
                Loop
                oDR.Close()
                oDR = Nothing
            Finally
                If Not oCmd Is Nothing Then
                    DirectCast(oCmd, System.IDisposable).Dispose()
                End If
            End Try
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabESPECIALIDADES_SOCORROSPlural")), ex)
        End Try

        DBControl.ReleaseDBConnection(oDB)

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

        ' Returns an empty array when nothing matches.
        Return DirectCast(alItens.ToArray(GetType(Int32)), Int32())
    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEspecialidadeSocorro, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            If Filtro.CodCid10.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CID10 = @CodCid10 ")
                oCmd.Parameters.AddWithValue("@CodCid10", Filtro.CodCid10.Value)
            End If
            If Filtro.CodCid10I.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CID10 >= @CodCid10I ")
                oCmd.Parameters.AddWithValue("@CodCid10I", Filtro.CodCid10I.Value)
            End If
            If Filtro.CodCid10F.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CID10 <= @CodCid10F ")
                oCmd.Parameters.AddWithValue("@CodCid10F", Filtro.CodCid10F.Value)
            End If
            If Filtro.CodEspSocorro.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ESP_SOCORRO = @CodEspSocorro ")
                oCmd.Parameters.AddWithValue("@CodEspSocorro", Filtro.CodEspSocorro.Value)
            End If
            If Filtro.CodEspSocorroI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ESP_SOCORRO >= @CodEspSocorroI ")
                oCmd.Parameters.AddWithValue("@CodEspSocorroI", Filtro.CodEspSocorroI.Value)
            End If
            If Filtro.CodEspSocorroF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ESP_SOCORRO <= @CodEspSocorroF ")
                oCmd.Parameters.AddWithValue("@CodEspSocorroF", Filtro.CodEspSocorroF.Value)
            End If
            If Filtro.CodEspecialidade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ESPECIALIDADE = @CodEspecialidade ")
                oCmd.Parameters.AddWithValue("@CodEspecialidade", Filtro.CodEspecialidade.Value)
            End If
            If Filtro.CodEspecialidadeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ESPECIALIDADE >= @CodEspecialidadeI ")
                oCmd.Parameters.AddWithValue("@CodEspecialidadeI", Filtro.CodEspecialidadeI.Value)
            End If
            If Filtro.CodEspecialidadeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ESPECIALIDADE <= @CodEspecialidadeF ")
                oCmd.Parameters.AddWithValue("@CodEspecialidadeF", Filtro.CodEspecialidadeF.Value)
            End If
            If Filtro.CodTs.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TS = @CodTs ")
                oCmd.Parameters.AddWithValue("@CodTs", Filtro.CodTs.Value)
            End If
            If Filtro.CodTsI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TS >= @CodTsI ")
                oCmd.Parameters.AddWithValue("@CodTsI", Filtro.CodTsI.Value)
            End If
            If Filtro.CodTsF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TS <= @CodTsF ")
                oCmd.Parameters.AddWithValue("@CodTsF", Filtro.CodTsF.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the column list that Carrega and CarregaAK1 share. Its column names must match those
    ''' CarregaDR reads.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New System.Text.StringBuilder
        sb.Append("SELECT	COD_CID10 ")
        sb.Append("	,COD_ESP_SOCORRO ")
        sb.Append("	,COD_ESPECIALIDADE ")
        sb.Append("	,COD_TS ")
        ' TSTAMP comes back as an int to fit the Nullable(Of Int32) field; Salva casts the column
        ' to int the same way to compare.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	ESPECIALIDADES_SOCORROS ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the reader's current row into obj's underscore fields, turning DBNull into an empty
    ''' Nullable. Columns are read by name, so every select feeding this method must return
    ''' COD_CID10, COD_ESP_SOCORRO, COD_ESPECIALIDADE, COD_TS and TSTAMP. The Object values are
    ''' converted to Int32 at run time.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOEspecialidadeSocorro)
        If Not (oDR.Item("COD_CID10") Is System.DBNull.Value) Then
            obj._CodCid10 = oDR.Item("COD_CID10")
        Else
            obj._CodCid10 = New Nullable(Of Int32)
        End If
        If Not (oDR.Item("COD_ESP_SOCORRO") Is System.DBNull.Value) Then
            obj._CodEspSocorro = oDR.Item("COD_ESP_SOCORRO")
        Else
            obj._CodEspSocorro = New Nullable(Of Int32)
        End If
        If Not (oDR.Item("COD_ESPECIALIDADE") Is System.DBNull.Value) Then
            obj._CodEspecialidade = oDR.Item("COD_ESPECIALIDADE")
        Else
            obj._CodEspecialidade = New Nullable(Of Int32)
        End If
        If Not (oDR.Item("COD_TS") Is System.DBNull.Value) Then
            obj._CodTs = oDR.Item("COD_TS")
        Else
            obj._CodTs = New Nullable(Of Int32)
        End If
        If Not (oDR.Item("TSTAMP") Is System.DBNull.Value) Then
            obj._Tstamp = oDR.Item("TSTAMP")
        Else
            obj._Tstamp = New Nullable(Of Int32)
        End If
    End Sub

    ''' <summary>
    ''' Inserts when obj._CodEspSocorro is empty and updates otherwise. After either write it stores
    ''' the new key (on insert) and the current TSTAMP back in obj. When no transaction is passed,
    ''' this method begins, commits or rolls back its own; a caller's transaction is never committed
    ''' or rolled back here. Three outcomes count as failures: no row affected gives the
    ''' WDadoAlteradoM error, a duplicate-key SQL error gives a message naming the three code
    ''' columns, and anything else gives a generic write error.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOEspecialidadeSocorro, Optional ByVal Trans As Object = Nothing)
        Dim bInsert As Boolean
        Dim oDB As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim bCallerTrans As Boolean

        If Trans Is Nothing Then
            bCallerTrans = False
            Try
                oDB = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular")), ex)
            End Try
        Else
            bCallerTrans = True
            oDB = Trans.Connection
        End If

        Try
            If Not bCallerTrans Then
                ' The transaction is begun on oDB, so the command is enlisted in it below.
                ' SqlClient refuses to run a command on a connection with a pending local
                ' transaction unless the command carries that transaction.
                Trans = oDB.BeginTransaction
            End If
            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oDB
                oCmd.Transaction = Trans
                sb = New System.Text.StringBuilder
                With oCmd
                    ' An empty key selects INSERT. COD_ESP_SOCORRO is left out of the column list
                    ' because the database assigns it.
                    If Not obj._CodEspSocorro.HasValue Then
                        bInsert = True
                        sb.Append("INSERT INTO ESPECIALIDADES_SOCORROS( ")
                        sb.Append("	COD_CID10 ")
                        sb.Append("	,COD_ESPECIALIDADE ")
                        sb.Append("	,COD_TS ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_CID10 ")
                        sb.Append("	,@COD_ESPECIALIDADE ")
                        sb.Append("	,@COD_TS ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE ESPECIALIDADES_SOCORROS SET ")
                        sb.Append("	COD_CID10 = @COD_CID10 ")
                        sb.Append("	,COD_ESPECIALIDADE = @COD_ESPECIALIDADE ")
                        sb.Append("	,COD_TS = @COD_TS ")
                        sb.Append("WHERE	COD_ESP_SOCORRO = @COD_ESP_SOCORRO ")
                        .Parameters.AddWithValue("@COD_ESP_SOCORRO", obj._CodEspSocorro.Value)
                        ' On update the row matches only if its TSTAMP still equals the value read
                        ' at load time. That value is the int SqlSelect returns, and the column is
                        ' cast to int the same way here. Any write to the row since the load makes
                        ' this WHERE match nothing.
                        sb.Append("AND	CAST([TSTAMP] AS INT) = @TSTAMP ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' The same three value parameters serve both INSERT and UPDATE. Empty values
                    ' are sent as DBNull with an explicit Int type.
                    If obj._CodCid10.HasValue Then
                        .Parameters.AddWithValue("@COD_CID10", obj._CodCid10.Value)
                    Else
                        .Parameters.Add("@COD_CID10", SqlDbType.Int)
                        .Parameters("@COD_CID10").Value = System.DBNull.Value
                    End If
                    If obj._CodEspecialidade.HasValue Then
                        .Parameters.AddWithValue("@COD_ESPECIALIDADE", obj._CodEspecialidade.Value)
                    Else
                        .Parameters.Add("@COD_ESPECIALIDADE", SqlDbType.Int)
                        .Parameters("@COD_ESPECIALIDADE").Value = System.DBNull.Value
                    End If
                    If obj._CodTs.HasValue Then
                        .Parameters.AddWithValue("@COD_TS", obj._CodTs.Value)
                    Else
                        .Parameters.Add("@COD_TS", SqlDbType.Int)
                        .Parameters("@COD_TS").Value = System.DBNull.Value
                    End If
                    .CommandText = sb.ToString
                    ' Zero rows on an update means no row had both that key and that TSTAMP. This
                    ' method's own transaction is rolled back here. Exit Try skips the commit and
                    ' goes through the Finally, and oExcept is thrown after the Try block.
                    If .ExecuteNonQuery = 0 Then
                        oExcept = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular")))
                        If Not bCallerTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With
                If bInsert Then
                    oCmd.Parameters.Clear()
                    ' The parameters are cleared first so that the scalar query carries none.
                    ' @@IDENTITY, run on the same connection and transaction, returns the last
                    ' identity value generated in the session.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodEspSocorro = CInt(oCmd.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                ' This re-read runs after inserts as well as updates, so a newly inserted row also
                ' gets its TSTAMP into obj.
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM ESPECIALIDADES_SOCORROS WHERE COD_ESP_SOCORRO = @COD_ESP_SOCORRO"
                oCmd.Parameters.AddWithValue("@COD_ESP_SOCORRO", obj._CodEspSocorro.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using
            If Not bCallerTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch oSqlExcept As SqlClient.SqlException
            ' A duplicate key or duplicate index error gets a message listing COD_CID10,
            ' COD_ESPECIALIDADE and COD_TS, the columns that may not repeat together.
            If oSqlExcept.Number = SQL_CHAVE_DUPLICADA Or oSqlExcept.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oExcept = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular"), String.Format("{0} {1},{2},{3}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmEspecialidadesSocorrosColCOD_CID10"), ML.Valor("frmEspecialidadesSocorrosColCOD_ESPECIALIDADE"), ML.Valor("frmEspecialidadesSocorrosColCOD_TS"))), oSqlExcept)
            Else
                oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular")), oSqlExcept)
            End If
            ' A SqlTransaction that is no longer usable reports a Nothing Connection. In that case
            ' Rollback is skipped, because it would throw and hide the original error.
            If Not bCallerTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' The Finally still runs before this exception leaves the method.
            Throw oExcept
        Catch ex As Exception
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular")), ex)
            If Not bCallerTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oExcept
        Finally
            ' After a failed insert, the key and TSTAMP are cleared so obj still reads as unsaved
            ' and the next Salva inserts again. This covers both the zero-row path and the
            ' exception paths, because each sets oExcept before the Finally runs.
            If bInsert AndAlso oExcept IsNot Nothing Then obj._CodEspSocorro = Nothing : obj._Tstamp = Nothing
            ' A connection from a caller's transaction is left open. Only one obtained here is
            ' released.
            If Not bCallerTrans Then
                DBControl.ReleaseDBConnection(oDB)
            End If
        End Try
        ' Only the zero-rows path reaches this point with oExcept set; the Catch blocks have
        ' already thrown.
        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

    End Sub

    ''' <summary>
    ''' Deletes the row whose COD_ESP_SOCORRO equals obj._CodEspSocorro, inside the caller's
    ''' transaction or one begun and committed here. There is no TSTAMP check, and the affected-row
    ''' count is not read, so a key with no row simply returns. An empty key makes .Value throw
    ''' InvalidOperationException, which is wrapped as a removal error. obj's fields are not
    ''' changed.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOEspecialidadeSocorro, Optional ByVal Trans As Object = Nothing)
        Dim oDB As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim bCallerTrans As Boolean

        If Trans Is Nothing Then
            bCallerTrans = False
            Try
                oDB = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular")), ex)
            End Try
        Else
            bCallerTrans = True
            oDB = Trans.Connection
        End If

        Try
            If Not bCallerTrans Then
                ' The command is enlisted in this transaction below, for the same reason as in
                ' Salva.
                Trans = oDB.BeginTransaction
            End If
            Dim oCmd As New SqlClient.SqlCommand
            Try
                oCmd.Connection = oDB
                oCmd.Transaction = Trans
                With oCmd
                    sb = New System.Text.StringBuilder
                    sb.Append("DELETE FROM ESPECIALIDADES_SOCORROS ")
                    sb.Append("WHERE	COD_ESP_SOCORRO = @COD_ESP_SOCORRO ")
                    .Parameters.AddWithValue("@COD_ESP_SOCORRO", obj._CodEspSocorro.Value)
                    .CommandText = sb.ToString
                    .ExecuteNonQuery()
                End With
            Finally
                If Not oCmd Is Nothing Then
                    DirectCast(oCmd, System.IDisposable).Dispose()
                End If
            End Try
            If Not bCallerTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch oSqlExcept As SqlClient.SqlException
            ' The SQL_POSSUI_DEPENDENCIAS error number gets the WErroDependenciaM message. Every
            ' other SQL error gets the generic removal message.
            If oSqlExcept.Number = SQL_POSSUI_DEPENDENCIAS Then
                oExcept = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular")), oSqlExcept)
            Else
                oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular")), oSqlExcept)
            End If
            ' As in Salva, Rollback runs only on a transaction this method began that still
            ' reports a Connection.
            If Not bCallerTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular")), ex)
            If Not bCallerTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Errors are thrown only after this release, so a failed delete does not keep a pooled
        ' connection.
        If Not bCallerTrans Then
            DBControl.ReleaseDBConnection(oDB)
        End If
        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

    End Sub

End Class
