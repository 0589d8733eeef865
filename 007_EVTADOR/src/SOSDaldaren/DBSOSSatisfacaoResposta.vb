' Reads, inserts, updates and deletes rows of the SOS_SATISFACAO_RESPOSTAS table for
' satisfaction-response objects, always through parameterized SQL. The load methods take the
' column list from SqlSelect, add a WHERE or the conditions from MontaFiltros, and copy each row
' into an object through CarregaDR. Each method either opens its own pooled connection and
' releases it at the end, or runs on the connection of a transaction the caller passes in, leaving
' commit or rollback to the caller. Salva and Remove open a local transaction when none is given.
' Salva uses TSTAMP, read as INT, for optimistic concurrency, and SalvaComItens saves a response
' and its items in one transaction.
Imports TeldeRex

Namespace SOSDaldaren
Public Class DBSOSSatisfacaoResposta

    Friend BOSOSSatisfacaoResposta As Object

#Region "Carrega"
    ''' <summary>
    ''' Loads the row whose key equals CodSatisfacaoResposta into obj and returns True. When no row
    ''' matches it returns False and leaves obj untouched. obj must not be Nothing, because its
    ''' CurrentDB chooses the database when no transaction is given.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOSOSSatisfacaoResposta, ByVal CodSatisfacaoResposta As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False

        ' Without a transaction the method owns the connection and releases it after the query.
        ' With one, it borrows Trans.Connection and must not release it.
        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOS_SATISFACAO_RESPOSTASSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            sb = New System.Text.StringBuilder()

            sb.Append(SqlSelect())
            sb.Append("WHERE  COD_SATISFACAO_RESPOSTA = @COD_SATISFACAO_RESPOSTA ")

            Using cmd As New SqlClient.SqlCommand(sb.ToString, cn)
                cmd.Parameters.AddWithValue("@COD_SATISFACAO_RESPOSTA", CodSatisfacaoResposta)

                ' A command on a connection that has an open local transaction must be enlisted in
                ' that transaction, or SqlClient refuses to run it.
                If Not Trans Is Nothing Then cmd.Transaction = Trans

                dr = cmd.ExecuteReader
                ' Only the first matching row is copied into obj.
                If dr.Read Then
                    bRet = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using

        Catch ex As Exception
            ' The error is stored rather than thrown here, so the connection release below still
            ' runs before the wrapped exception is raised.
            DBControl.FechaDataReader(dr)
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabSOS_SATISFACAO_RESPOSTASSingular")), ex)

        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If Not objException Is Nothing Then Throw objException

        Return bRet

    End Function

    ''' <summary>
    ''' Follows the same flow as Carrega but looks the row up by COD_CHAMADO and copies the first
    ''' row the server returns. The result is True when a row was found.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOSOSSatisfacaoResposta, ByVal CodChamado As Integer?, Optional ByVal Trans As Object = Nothing)

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOS_SATISFACAO_RESPOSTASSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using cmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder()
                sb.Append(SqlSelect())
                sb.Append("WHERE  COD_CHAMADO = @COD_CHAMADO ")

                ' If CodChamado has no value, .Value throws; the Catch below turns that into a
                ' load error.
                cmd.Parameters.AddWithValue("@COD_CHAMADO", CodChamado.Value)

                cmd.CommandText = sb.ToString
                cmd.Connection = cn

                If Not Trans Is Nothing Then cmd.Transaction = Trans

                dr = cmd.ExecuteReader
                If dr.Read Then
                    bRet = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                dr = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabSOS_SATISFACAO_RESPOSTASSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If Not objException Is Nothing Then Throw objException

        Return bRet

    End Function

    ''' <summary>
    ''' Fills oList from the table, optionally narrowed by Filtro, capped by nMaxReg and with the
    ''' keys in oExceptionList left out. oList and oExceptionList are late bound and must expose an
    ''' Items collection.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object,
                                             ByVal Filtro As FiltroSOSSatisfacaoResposta,
                                             ByVal oExceptionList As Object,
                                             Optional ByVal nMaxReg As Int32 = 0,
                                             Optional ByVal Trans As Object = Nothing,
                                             Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOS_SATISFACAO_RESPOSTASSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using cmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder()

                sb.Append("SELECT" & vbTab)
                ' An nMaxReg of zero or less means no limit. For example, 50 produces "SELECT\tTOP
                ' 50 COD_SATISFACAO_RESPOSTA, COD_CHAMADO".
                If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                sb.Append("COD_SATISFACAO_RESPOSTA, COD_CHAMADO ")
                ' The alias P must match the P. prefix that MontaFiltros puts on every column.
                sb.Append("FROM" & vbTab & "SOS_SATISFACAO_RESPOSTAS AS P ")

                ' bWhere comes back True if any filter wrote WHERE, so the exclusion clause below
                ' knows to start with AND instead.
                MontaFiltros(Filtro, sb, cmd, bWhere)

                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then

                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(" COD_SATISFACAO_RESPOSTA NOT IN ( ")

                    Dim sbValores As New System.Text.StringBuilder()
                    Dim nExc As Integer = 0
                    ' Each excluded key becomes its own parameter. Keys 5 and 9 produce "NOT IN (
                    ' @Exc0,@Exc1 )" with @Exc0 = 5 and @Exc1 = 9.
                    For Each o As SyleNia.ListItem In oExceptionList.Items
                        If sbValores.Length > 0 Then sbValores.Append(",")
                        sbValores.Append("@Exc" & nExc.ToString)
                        cmd.Parameters.AddWithValue("@Exc" & nExc.ToString, o.Value)
                        nExc += 1
                    Next
                    sb.Append(sbValores.ToString)
                    sb.Append(" ) ")

                End If

                ' Sorts by the second selected column, COD_CHAMADO.
                sb.Append("ORDER BY 2 ")

                cmd.CommandText = sb.ToString
                cmd.Connection = cn

                If Not Trans Is Nothing Then cmd.Transaction = Trans

                dr = cmd.ExecuteReader()

                ' The list is cleared only after the query has run, so a query that fails leaves
                ' the previous items in place.
                oList.Items.Clear()

                While dr.Read
                    ' dr(1) is COD_CHAMADO and becomes the item text; dr(0) is
                    ' COD_SATISFACAO_RESPOSTA and becomes the item value, following the column
                    ' order of the SELECT above.
                    oList.Items.Add(New SyleNia.ListItem(dr(1).ToString, dr(0)))
                End While
                dr.Close()

                dr = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabSOS_SATISFACAO_RESPOSTASPlural")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If Not objException Is Nothing Then Throw objException

    End Sub

    ''' <summary>
    ''' Returns a new business object for every row that matches Filtro, in the order the server
    ''' returns them. A Nothing filter returns all rows, subject to nMaxReg.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroSOSSatisfacaoResposta, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal UseDB As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing) As BOSOSSatisfacaoResposta()

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim listOfObj As New ArrayList
        Dim objSOSSatisfacaoResposta As BOSOSSatisfacaoResposta

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException("SOSSatisfaçãoResposta: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using cmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder()
                sb.Append(SqlSelect())

                If nMaxReg > 0 Then
                    ' Puts the row limit into the shared SELECT text. For example, nMaxReg = 10
                    ' turns "SELECT\tCOD_CHAMADO" into "SELECT TOP 10\tCOD_CHAMADO".
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                MontaFiltros(Filtro, sb, cmd, bWhere)

                cmd.CommandText = sb.ToString
                cmd.Connection = cn

                If Not Trans Is Nothing Then cmd.Transaction = Trans

                dr = cmd.ExecuteReader
                While dr.Read
                    objSOSSatisfacaoResposta = New BOSOSSatisfacaoResposta
                    CarregaDR(dr, objSOSSatisfacaoResposta)
                    listOfObj.Add(objSOSSatisfacaoResposta)
                End While
                dr.Close()
                dr = Nothing
            End Using

        Catch ex As Exception
            ' The reader is closed if possible, but any failure while closing it is swallowed so
            ' that the original error is the one reported.
            Try
                If Not dr Is Nothing Then
                    dr.Close()
                    dr = Nothing
                End If
            Catch
            End Try
            objException = New ApplicationException("Erro durante a carga do array de SOSSatisfaçãoResposta. ", ex)

        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If Not objException Is Nothing Then Throw objException

        ' ToArray with the element type builds a typed array; when there are no rows the array is
        ' empty rather than Nothing.
        Return DirectCast(listOfObj.ToArray(GetType(BOSOSSatisfacaoResposta)), BOSOSSatisfacaoResposta())

    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroSOSSatisfacaoResposta, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

        If Filtro Is Nothing Then
            Exit Sub
        End If

        If Not Filtro.CodChamado Is Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_CHAMADO = @CodChamado ")
            oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
        End If

        If Not Filtro.CodChamadoI Is Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_CHAMADO >= @CodChamadoI ")
            oCmd.Parameters.AddWithValue("@CodChamadoI", Filtro.CodChamadoI.Value)
        End If

        If Not Filtro.CodChamadoF Is Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_CHAMADO <= @CodChamadoF ")
            oCmd.Parameters.AddWithValue("@CodChamadoF", Filtro.CodChamadoF.Value)
        End If

        If Not Filtro.CodSatisfacaoResposta Is Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_SATISFACAO_RESPOSTA = @CodSatisfacaoResposta ")
            oCmd.Parameters.AddWithValue("@CodSatisfacaoResposta", Filtro.CodSatisfacaoResposta.Value)
        End If

        If Not Filtro.CodSatisfacaoRespostaI Is Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_SATISFACAO_RESPOSTA >= @CodSatisfacaoRespostaI ")
            oCmd.Parameters.AddWithValue("@CodSatisfacaoRespostaI", Filtro.CodSatisfacaoRespostaI.Value)
        End If

        If Not Filtro.CodSatisfacaoRespostaF Is Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_SATISFACAO_RESPOSTA <= @CodSatisfacaoRespostaF ")
            oCmd.Parameters.AddWithValue("@CodSatisfacaoRespostaF", Filtro.CodSatisfacaoRespostaF.Value)
        End If

        ' In VB, comparing a Nothing string with String.Empty gives True for equality, so an unset
        ' comment adds no condition. The value goes into LIKE unchanged, so any wildcards must
        ' already be part of it.
        If Filtro.Comentario <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COMENTARIO LIKE @Comentario ")
            oCmd.Parameters.AddWithValue("@Comentario", Filtro.Comentario)
        End If

        If Not Filtro.Datahora Is Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.DATAHORA = @Datahora ")
            oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
        End If

        If Not Filtro.DatahoraI Is Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.DATAHORA >= @DatahoraI ")
            oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
        End If

        If Not Filtro.DatahoraF Is Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.DATAHORA <= @DatahoraF ")
            oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
        End If

    End Sub

    ''' <summary>
    ''' Holds the column list shared by Carrega, CarregaAK1 and CarregaArray. It ends after the FROM
    ''' clause with alias P, so callers append WHERE or filters directly.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sb As New System.Text.StringBuilder
        sb.Append("SELECT" + vbTab + "COD_CHAMADO ")
        sb.Append(vbTab + ",COD_SATISFACAO_RESPOSTA ")
        sb.Append(vbTab + ",COMENTARIO ")
        sb.Append(vbTab + ",DATAHORA ")
        ' TSTAMP is read as INT so it fits in _Tstamp. Salva compares that value as INT
        ' in the UPDATE.
        sb.Append(vbTab + ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM" + vbTab + "SOS_SATISFACAO_RESPOSTAS P ")
        Return sb.ToString

    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's fields by column name. DBNull becomes Nothing, or
    ''' String.Empty for COMENTARIO, so the object never holds DBNull.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOSOSSatisfacaoResposta)

        If oDR("COD_CHAMADO") IsNot DBNull.Value Then
            obj._CodChamado = oDR("COD_CHAMADO")
        Else
            obj._CodChamado = Nothing
        End If

        If oDR("COD_SATISFACAO_RESPOSTA") IsNot DBNull.Value Then
            obj._CodSatisfacaoResposta = oDR("COD_SATISFACAO_RESPOSTA")
        Else
            obj._CodSatisfacaoResposta = Nothing
        End If

        If oDR("COMENTARIO") IsNot DBNull.Value Then
            obj._Comentario = oDR("COMENTARIO")
        Else
            obj._Comentario = String.Empty
        End If

        If oDR("DATAHORA") IsNot DBNull.Value Then
            obj._Datahora = oDR("DATAHORA")
        Else
            obj._Datahora = Nothing
        End If

        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

#End Region

#Region "Salva"

    ''' <summary>
    ''' Inserts obj when it has no key yet and updates it otherwise. Afterwards it refreshes
    ''' obj._Tstamp and, on insert, stores the new key. An update matches only while the stored
    ''' TSTAMP still equals obj._Tstamp, so a row changed or deleted since it was loaded affects
    ''' zero rows and raises the data-changed error.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOSOSSatisfacaoResposta, Optional ByVal Trans As Object = Nothing)
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOS_SATISFACAO_RESPOSTASSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            cn = Trans.Connection
        End If

        Dim bInsert As Boolean
        Try
            ' A local transaction groups the write with the follow-up SELECTs. With an external
            ' transaction, the caller commits or rolls back.
            If Not bExternalTrans Then Trans = cn.BeginTransaction


            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = cn
                cmd.Transaction = Trans

                sb = New System.Text.StringBuilder()

                With cmd
                    ' A missing key selects INSERT. COD_SATISFACAO_RESPOSTA is not in the insert's
                    ' column list, so the database generates it.
                    If Not obj._CodSatisfacaoResposta.HasValue Then
                        ' é insert
                        bInsert = True
                        sb.Append("INSERT INTO SOS_SATISFACAO_RESPOSTAS( ")
                        sb.Append(vbTab & "COD_CHAMADO ")
                        sb.Append(vbTab & ",COMENTARIO ")
                        sb.Append(vbTab & ",DATAHORA ")
                        sb.Append(") VALUES ( ")
                        sb.Append(vbTab & "@COD_CHAMADO ")
                        sb.Append(vbTab & ",@COMENTARIO ")
                        sb.Append(vbTab & ",@DATAHORA ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE SOS_SATISFACAO_RESPOSTAS SET ")
                        sb.Append(vbTab & "COD_CHAMADO = @COD_CHAMADO ")
                        sb.Append(vbTab & ",COMENTARIO = @COMENTARIO ")
                        sb.Append(vbTab & ",DATAHORA = @DATAHORA ")
                        sb.Append("WHERE" & vbTab & "COD_SATISFACAO_RESPOSTA = @COD_SATISFACAO_RESPOSTA ")
                        .Parameters.AddWithValue("@COD_SATISFACAO_RESPOSTA", obj._CodSatisfacaoResposta.Value)
                        ' This is the concurrency check: an obj loaded with TSTAMP 1234 updates
                        ' the row only if the row's TSTAMP still casts to 1234.
                        sb.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' Missing values are written as DBNull, with the parameter type set
                    ' explicitly.
                    If Not obj._CodChamado Is Nothing Then
                        .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
                    Else
                        .Parameters.Add("@COD_CHAMADO", SqlDbType.Int)
                        .Parameters("@COD_CHAMADO").Value = DBNull.Value
                    End If

                    ' An empty comment is stored as NULL. CarregaDR maps NULL back to
                    ' String.Empty, so the value reads back the same.
                    If obj._Comentario <> String.Empty Then
                        .Parameters.AddWithValue("@COMENTARIO", obj._Comentario)
                    Else
                        .Parameters.Add("@COMENTARIO", SqlDbType.VarChar)
                        .Parameters("@COMENTARIO").Value = DBNull.Value
                    End If

                    If Not obj._Datahora Is Nothing Then
                        .Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
                    Else
                        .Parameters.Add("@DATAHORA", SqlDbType.DateTime)
                        .Parameters("@DATAHORA").Value = DBNull.Value
                    End If

                    .CommandText = sb.ToString

                    ' Zero rows affected normally means the update's key or TSTAMP no longer
                    ' matched. A local transaction is rolled back, and the GoTo leaves the Try, so
                    ' Finally releases the connection before SaiRotina throws.
                    If .ExecuteNonQuery = 0 Then
                        ' não alterou nenhum registro
                        objException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabSOS_SATISFACAO_RESPOSTASSingular")))
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        GoTo SaiRotina
                    End If
                    ' Reads the new TSTAMP so that the next Salva passes the concurrency check. On
                    ' insert the key is not yet in obj, so @@IDENTITY on the same connection
                    ' supplies it.
                    .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM SOS_SATISFACAO_RESPOSTAS WHERE COD_SATISFACAO_RESPOSTA = " & If(obj._CodSatisfacaoResposta.HasValue, "@COD_SATISFACAO_RESPOSTA", "@@IDENTITY")
                    obj._Tstamp = CInt(.ExecuteScalar)
                End With

                If bInsert Then
                    ' The parameters are cleared so the bare SELECT @@IDENTITY runs without the
                    ' insert's leftover parameters. CInt converts the numeric value that
                    ' @@IDENTITY returns.
                    cmd.Parameters.Clear()
                    cmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodSatisfacaoResposta = CInt(cmd.ExecuteScalar)
                End If
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' Duplicate-key errors get a message saying the COD_CHAMADO column cannot repeat. Any
            ' other SQL error gets the generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                objException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabSOS_SATISFACAO_RESPOSTASSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmSosSatisfacoesRespostasColCOD_CHAMADO"))), ex)
            Else
                objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabSOS_SATISFACAO_RESPOSTASSingular")), ex)
            End If

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection is Nothing once the transaction can no longer be used,
                ' for example after the server has already rolled it back, and Rollback is skipped
                ' in that case.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            ' Throwing here still runs Finally, which releases a locally opened connection.
            Throw objException

        Catch ex As Exception
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabSOS_SATISFACAO_RESPOSTASSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw objException

        Finally
            ' A failed insert clears any key obj may already have received, so a retry is still
            ' treated as an insert.
            If bInsert AndAlso objException IsNot Nothing Then obj._CodSatisfacaoResposta = Nothing
            If Not bExternalTrans Then DBControl.ReleaseDBConnection(cn)

        End Try

' Reached only through the GoTo in the zero-rows case, after Finally has run.
SaiRotina:
        If Not objException Is Nothing Then
            Throw objException
        End If


    End Sub

    ''' <summary>
    ''' Deletes the row with obj's key, inside a local transaction when none is given. The affected
    ''' row count is not checked, so deleting a key that no longer exists raises no error.
    ''' obj._CodSatisfacaoResposta must have a value, or .Value throws and the failure is reported
    ''' as a removal error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOSOSSatisfacaoResposta, Optional ByVal Trans As Object = Nothing)
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim objException As ApplicationException = Nothing

        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOS_SATISFACAO_RESPOSTASSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            cn = Trans.Connection
        End If

        Try
            If Not bExternalTrans Then Trans = cn.BeginTransaction
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = cn
                cmd.Transaction = Trans

                With cmd
                    sb = New System.Text.StringBuilder
                    sb.Append("DELETE FROM SOS_SATISFACAO_RESPOSTAS ")
                    sb.Append("WHERE" + vbTab + "COD_SATISFACAO_RESPOSTA = @COD_SATISFACAO_RESPOSTA ")
                    .Parameters.AddWithValue("@COD_SATISFACAO_RESPOSTA", obj._CodSatisfacaoResposta.Value)

                    .CommandText = sb.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' A dependency error from the database gets its own message instead of the generic
            ' removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                objException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabSOS_SATISFACAO_RESPOSTASSingular")), ex)
            Else
                objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabSOS_SATISFACAO_RESPOSTASSingular")), ex)
            End If

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As Exception
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabSOS_SATISFACAO_RESPOSTASSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        End Try

        ' The connection is released after both Catch blocks, so it is freed before the stored
        ' error is thrown.
        If Not bExternalTrans Then DBControl.ReleaseDBConnection(cn)

        If Not objException Is Nothing Then
            Throw objException
        End If

    End Sub

#End Region

#Region "Salvas"

    ''' <summary>
    ''' Saves the response and then each of its items in one transaction created by DBControl, so
    ''' they are committed or rolled back together. The response goes first because its key, which
    ''' is new after an insert, is copied into every item before that item is saved.
    ''' </summary>
    Public Shared Sub SalvaComItens(ByVal resposta As BOSOSSatisfacaoResposta, ByVal itens As List(Of BOSOSSatisfacaoRespostaItem))
        Dim trans As SqlClient.SqlTransaction = Nothing

        Try
            trans = DBControl.CriaTransacao(resposta.CurrentDB)
            resposta.Salva(trans)

            For Each row In itens
                row.CodSatisfacaoResposta = resposta.CodSatisfacaoResposta
                row.Salva(trans)
            Next

            DBControl.FinalizaTransacao(trans, True)

        Catch ex As Exception

            Try
                ' If the rollback itself fails, the original error is written to the event log,
                ' and the exception thrown below still wraps it.
                DBControl.FinalizaTransacao(trans, False)
            Catch ex2 As Exception
                BOUtil.EventMsg(ex.ToString(), EventLogEntryType.Error, BOUtil.eEventID.Indefinido)
            End Try
            Throw New ApplicationException("Não foi possível salvar a pesquisa de satisfação!", ex)

        End Try
    End Sub

#End Region

End Class
End Namespace
