' Reads, filters, inserts, updates and deletes rows of the QUESTOES_RECEPCAO_SERVICOS_APOIO table
' and copies each row into a BOQuestoesRecepcaoServicosApoio. Every public method takes its
' connection from the caller's transaction when one is passed, otherwise opens one and releases it
' at the end. Queries are assembled in a StringBuilder from the SqlSelect column list plus the
' WHERE conditions that MontaFiltros appends, and CarregaDR maps each result row by column name.
' Failures are wrapped in ApplicationException, and in most methods they are held in oErr until
' the connection is released, then thrown. Salva and Remove open and commit their own transaction
' when none is passed, and Salva uses the TSTAMP column so that an update fails if the row changed
' after it was loaded.
Imports TeldeRex
Imports System.Text
Public Class DBQuestoesRecepcaoServicosApoio
    Friend BOQuestoesRecepcaoServicosApoio As Object

    ''' <summary>
    ''' Returns every row matching Filtro as a typed array, with no ORDER BY, so the row order is
    ''' whatever the server returns. No match gives an empty array, not Nothing. A Nothing Filtro
    ''' adds no WHERE, so every row is read unless nMaxReg is above zero.
    ''' </summary>
    Public Shared Function CarregaArray(Filtro As FiltroQuestoesRecepcaoServicosApoio, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOQuestoesRecepcaoServicosApoio()
        Dim oCn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErr As ApplicationException = Nothing

        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oAL As New ArrayList
        Dim obj As BOQuestoesRecepcaoServicosApoio

        ' Trans is late bound. Its Connection is read at run time, and it is later assigned to
        ' SqlCommand.Transaction, so it must be a SqlTransaction whose connection is still open.
        If Trans Is Nothing Then
            Try
                ' Always opens the eDatabases.Producao database. Carrega and Salva instead use
                ' obj.CurrentDB.
                oCn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("TurnoHorario: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oCn = Trans.Connection
        End If

        Try
            Dim oCmd As New SqlClient.SqlCommand
            Using oCmd
                sb = New StringBuilder
                sb.Append(SqlSelect())
                ' Replace touches every "SELECT" in the builder. It runs before MontaFiltros
                ' appends anything, and SqlSelect contains the word once, at its start, so nMaxReg
                ' = 50 gives "SELECT TOP 50\tP.COD_QUESTAO_RECEPCAO_SERVICOS_APOIO ...".
                If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))

                ' bWhere starts False, so the first condition MontaFiltros writes opens with
                ' WHERE. Its parameters are added to this same oCmd, so they must not be cleared
                ' before execution.
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oCn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader
                While oDR.Read()
                    obj = New BOQuestoesRecepcaoServicosApoio
                    CarregaDR(oDR, obj)
                    oAL.Add(obj)
                End While
                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            ' A failure while reading leaves the reader open, so it is closed here before the
            ' error is stored. The throw waits until the connection is released below.
            DBControl.FechaDataReader(oDR)
            oErr = New ApplicationException("Erro durante a carga do array de TurnoHorario. ", ex)
        End Try

        ' The connection is released only when this method opened it. A caller's transaction keeps
        ' its connection open for the caller's later commands.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCn)
        If oErr IsNot Nothing Then Throw oErr

        ' ArrayList.ToArray(Type) builds an Array whose element type is
        ' BOQuestoesRecepcaoServicosApoio, so DirectCast to the typed array succeeds.
        Return DirectCast(oAL.ToArray(GetType(BOQuestoesRecepcaoServicosApoio)), BOQuestoesRecepcaoServicosApoio())
    End Function

    ''' <summary>
    ''' Fills obj from the row whose key equals CodQuestaoRecepcaoServicosApoio and returns True. If
    ''' there is no such row it returns False and leaves obj's fields as they were. obj must already
    ''' exist, because its CurrentDB picks the database and CarregaDR writes into it.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOQuestoesRecepcaoServicosApoio, ByVal CodQuestaoRecepcaoServicosApoio As Integer, Optional ByVal Trans As Object = Nothing) _
        As Boolean
        Dim oCn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing

        Dim bOK As Boolean = False

        If Trans Is Nothing Then
            Try
                oCn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_RECEPCAO_SERVICOS_APOIOSingular")), ex)
            End Try
        Else
            oCn = Trans.Connection
        End If

        Try

            sb = New StringBuilder
            sb.Append(SqlSelect())
            ' SqlSelect ends with "P ", so the WHERE follows directly. Only the first row read is
            ' used.
            sb.Append("WHERE  COD_QUESTAO_RECEPCAO_SERVICOS_APOIO = @COD_QUESTAO_RECEPCAO_SERVICOS_APOIO ")

            Using oCmd As New SqlClient.SqlCommand(sb.ToString, oCn)
                oCmd.Parameters.AddWithValue("@COD_QUESTAO_RECEPCAO_SERVICOS_APOIO", CodQuestaoRecepcaoServicosApoio)

                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader
                ' bOK is set before CarregaDR runs. If the mapping throws, the catch below
                ' replaces the result with an exception.
                If oDR.Read Then
                    bOK = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabQUESTOES_RECEPCAO_SERVICOS_APOIOSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCn)
        If oErr IsNot Nothing Then Throw oErr

        Return bOK
    End Function

    ''' <summary>
    ''' Looks a row up by the pair COD_QUESTAO_RECEPCAO and COD_SERVICO instead of by key. It reads
    ''' only the first matching row and returns the Boolean bOK boxed in an Object, so callers must
    ''' convert the result back.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOQuestoesRecepcaoServicosApoio, _
                                      ByVal CodQuestaoRecepcao As Integer, _
                                      ByVal CodServico As Integer, _
                                      Optional ByVal Trans As Object = Nothing) _
        As Object

        Dim oCn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bOK As Boolean = False

        If Trans Is Nothing Then
            Try
                oCn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_RECEPCAO_SERVICOS_APOIOSingular")), ex)
            End Try
        Else
            oCn = Trans.Connection
        End If

        Try
            Dim oCmd As New SqlClient.SqlCommand
            Using oCmd
                sb = New StringBuilder
                sb.Append(SqlSelect())
                ' Both values are sent as parameters. For example, 7 and 12 match only the row
                ' with COD_QUESTAO_RECEPCAO 7 and COD_SERVICO 12.
                sb.Append("WHERE  COD_QUESTAO_RECEPCAO = @COD_QUESTAO_RECEPCAO and COD_SERVICO = @COD_SERVICO")

                oCmd.Parameters.AddWithValue("@COD_QUESTAO_RECEPCAO", CodQuestaoRecepcao)
                oCmd.Parameters.AddWithValue("@COD_SERVICO", CodServico)

                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oCn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bOK = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabQUESTOES_RECEPCAO_SERVICOS_APOIOSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCn)
        If oErr IsNot Nothing Then Throw oErr

        Return bOK
    End Function

    ''' <summary>
    ''' oList and oExceptionList are late bound and must expose Items. Each excluded entry must be a
    ''' SyleNia.ListItem whose Value is a COD_QUESTAO_RECEPCAO_SERVICOS_APOIO.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroQuestoesRecepcaoServicosApoio, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        ' Fills the late-bound oList with one item per matching row. Rows whose key appears in
        ' oExceptionList are left out, so a list can offer only the entries not already chosen.
        Dim oCn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oCn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_RECEPCAO_SERVICOS_APOIOSingular")), ex)
            End Try
        Else
            oCn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder
                ' Builds its own narrower column list (key, COD_QUESTAO_RECEPCAO, COD_SERVICO)
                ' instead of SqlSelect. Here TOP is inserted by AppendFormat rather than by
                ' Replace.
                sb.Append("SELECT	")
                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString())
                End If
                sb.Append(" COD_QUESTAO_RECEPCAO_SERVICOS_APOIO, COD_QUESTAO_RECEPCAO, COD_SERVICO ")
                ' The alias P is required because every condition from MontaFiltros is written
                ' against P.
                sb.Append("FROM	QUESTOES_RECEPCAO_SERVICOS_APOIO AS P ")

                MontaFiltros(Filtro, sb, oCmd, bWhere)
                ' With Nothing or an empty exception list the clause is skipped entirely, since
                ' "NOT IN ( )" with no values is not valid SQL. The bWhere value returned by
                ' MontaFiltros decides between WHERE and AND.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(" COD_QUESTAO_RECEPCAO_SERVICOS_APOIO NOT IN ( ")
                    Dim sbEx As New StringBuilder
                    Dim nEx As Integer = 0
                    ' Each item is cast to SyleNia.ListItem, and an item of any other type fails
                    ' the cast and lands in the catch. Three items give "NOT IN (
                    ' @Excecao0,@Excecao1,@Excecao2 )", with each Value bound to its own
                    ' parameter.
                    For Each ListItem As SyleNia.ListItem In oExceptionList.Items
                        If sbEx.Length > 0 Then sbEx.Append(",")
                        sbEx.Append("@Excecao" & nEx.ToString())
                        oCmd.Parameters.AddWithValue("@Excecao" & nEx.ToString(), ListItem.Value)
                        nEx += 1
                    Next
                    sb.Append(sbEx.ToString())
                    sb.Append(" ) ")
                End If

                ' ORDER BY 2 sorts by the second column of the select list, COD_QUESTAO_RECEPCAO.
                ' Changing the column order would change the sort.
                sb.Append("ORDER BY 2 ")

                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oCn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader
                ' The list is cleared only after ExecuteReader succeeds, so a query failure leaves
                ' the previous items in place. A failure while reading leaves the list partly
                ' filled.
                oList.Items.Clear()
                While oDR.Read()
                    ' The first constructor argument is column 1, COD_QUESTAO_RECEPCAO, and the
                    ' second is column 0, the key. The ordinals depend on the select list built
                    ' above.
                    oList.Items.Add(New SyleNia.ListItem(oDR(1), oDR(0)))
                End While
                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabQUESTOES_RECEPCAO_SERVICOS_APOIOPlural")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCn)
        If oErr IsNot Nothing Then Throw oErr

    End Sub

#Region "Métodos Protegidos"

    ''' <summary>
    ''' Appends one condition per filter field that has a value, in a fixed order. The first
    ''' appended condition gets WHERE and every later one gets AND. bWhere is ByRef, so callers can
    ''' append further conditions or check whether any were written, as Remove by filter does. A
    ''' Nothing Filtro appends nothing and leaves bWhere unchanged. Every condition uses the alias
    ''' P, so the query must alias the table as P.
    ''' </summary>
    Protected Shared Sub MontaFiltros(Filtro As FiltroQuestoesRecepcaoServicosApoio, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        'Monta os filtros
        If Filtro IsNot Nothing Then
            If Filtro.CodQuestaoRecepcaoServicosApoio.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_QUESTAO_RECEPCAO_SERVICOS_APOIO = @CodQuestaoRecepcaoServicosApoio ")
                oCmd.Parameters.AddWithValue("@CodQuestaoRecepcaoServicosApoio", Filtro.CodQuestaoRecepcaoServicosApoio.Value)
            End If

            If Filtro.CodQuestaoRecepcao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_QUESTAO_RECEPCAO = @CodQuestaoRecepcao ")
                oCmd.Parameters.AddWithValue("@CodQuestaoRecepcao", Filtro.CodQuestaoRecepcao.Value)
            End If

            If Filtro.CodServico.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SERVICO = @CodServico ")
                oCmd.Parameters.AddWithValue("@CodServico", Filtro.CodServico.Value)

            End If

            If Filtro.Exibir.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' Integer.MaxValue is treated as a marker meaning any positive EXIBIR, so values
                ' such as 1 or 3 both match. Any other value, for example 0, matches only rows
                ' with that exact EXIBIR.
                If Filtro.Exibir.Value = Integer.MaxValue Then
                    sb.Append("	P.EXIBIR > 0 ")
                Else
                    sb.Append("	P.EXIBIR = @Exibir ")
                End If

                oCmd.Parameters.AddWithValue("@Exibir", Filtro.Exibir)
            End If

            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The timestamp goes into the SQL text as a number, not as a parameter. Timestamp
                ' 1500 gives " CAST(P.TSTAMP AS INT) > 1500 ", which keeps only rows whose cast
                ' stamp is strictly greater.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

        End If

    End Sub

    ''' <summary>
    ''' This column list is what CarregaDR reads by name, so adding a column here also needs a
    ''' mapping there. TSTAMP is cast to INT and aliased back to TSTAMP so CarregaDR finds it under
    ''' the same name as an Integer. The text starts with the only "SELECT", which the TOP
    ''' replacement in CarregaArray and CarregaDT relies on.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder
        sb.Append("SELECT	P.COD_QUESTAO_RECEPCAO_SERVICOS_APOIO ")
        sb.Append("	,P.COD_QUESTAO_RECEPCAO ")
        sb.Append("	,P.COD_SERVICO ")
        sb.Append("	,P.EXIBIR ")
        sb.Append("	,CAST(P.TSTAMP AS INT) AS [TSTAMP] ")
        sb.Append("FROM	QUESTOES_RECEPCAO_SERVICOS_APOIO P ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the five columns into obj's underscore fields, turning each DBNull into Nothing.
    ''' Every column is read by name, so the reader must come from a query using SqlSelect; a
    ''' narrower select list would fail on the first missing column.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOQuestoesRecepcaoServicosApoio)

        If oDR("COD_QUESTAO_RECEPCAO_SERVICOS_APOIO") IsNot DBNull.Value Then
            obj._CodQuestaoRecepcaoServicosApoio = CType(oDR("COD_QUESTAO_RECEPCAO_SERVICOS_APOIO"), Integer)
        Else
            obj._CodQuestaoRecepcaoServicosApoio = Nothing
        End If

        If oDR("COD_QUESTAO_RECEPCAO") IsNot DBNull.Value Then
            obj._CodQuestaoRecepcao = CType(oDR("COD_QUESTAO_RECEPCAO"), Integer)
        Else
            obj._CodQuestaoRecepcao = Nothing
        End If

        If oDR("COD_SERVICO") IsNot DBNull.Value Then
            obj._CodServico = CType(oDR("COD_SERVICO"), Integer)
        Else
            obj._CodServico = Nothing
        End If

        If oDR("EXIBIR") IsNot DBNull.Value Then
            obj._Exibir = CType(oDR("EXIBIR"), Integer)
        Else
            obj._Exibir = Nothing
        End If

        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR("TSTAMP"), Integer)
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Runs the same filtered query as CarregaArray but returns a DataTable ordered by
    ''' COD_QUESTAO_RECEPCAO and then COD_SERVICO. The column names are the ones SqlSelect gives,
    ''' including the INT-cast TSTAMP.
    ''' </summary>
    Public Shared Function CarregaDT(Filtro As FiltroQuestoesRecepcaoServicosApoio, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Dim oCn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErr As ApplicationException = Nothing

        Dim bWhere As Boolean = False
        Dim oDT As New DataTable

        If Trans Is Nothing Then
            Try
                oCn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_RECEPCAO_SERVICOS_APOIOSingular")), ex)
            End Try
        Else
            oCn = Trans.Connection
        End If

        Try
            Dim oCmd As New SqlClient.SqlCommand
            Using oCmd
                sb = New StringBuilder
                sb.Append(SqlSelect())
                If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))

                MontaFiltros(Filtro, sb, oCmd, bWhere)

                ' ORDER BY must come after every condition from MontaFiltros, so it is appended
                ' last.
                sb.Append(" ORDER BY P.COD_QUESTAO_RECEPCAO, P.COD_SERVICO ")
                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oCn

                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDT = New DataTable
                Dim oDA As New SqlClient.SqlDataAdapter(oCmd)
                ' Fill loads every row into oDT. On failure the table is not returned, because the
                ' stored exception is thrown first.
                oDA.Fill(oDT)
                oDA.Dispose()
            End Using
        Catch ex As Exception
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabACESSOSSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCn)
        If oErr IsNot Nothing Then Throw oErr

        Return oDT
    End Function
#End Region

    ''' <summary>
    ''' Inserts or updates one row from obj and then refreshes obj's key and stamp from the
    ''' database. When Trans is Nothing, the write and the read-backs run in a transaction opened
    ''' and committed here; a caller's transaction is neither committed nor rolled back on success.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOQuestoesRecepcaoServicosApoio, Optional ByVal Trans As Object = Nothing)
        Dim bInsert As Boolean
        Dim oCn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oCn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_RECEPCAO_SERVICOS_APOIOSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            oCn = Trans.Connection
        End If

        Try
            ' The write and both read-back queries run in this one transaction, so the identity
            ' and stamp read below belong to the same change.
            If Not bExternalTrans Then Trans = oCn.BeginTransaction()

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oCn
                oCmd.Transaction = Trans

                sb = New StringBuilder

                With oCmd
                    ' There are three cases. No key gives an insert with a generated key. A key
                    ' with SaveAs gives an insert that writes that key. A key without SaveAs gives
                    ' an update of that row.
                    If (Not obj._CodQuestaoRecepcaoServicosApoio.HasValue) Or (obj.SaveAs And obj._CodQuestaoRecepcaoServicosApoio.HasValue) Then
                        bInsert = True
                        sb.Append("INSERT INTO QUESTOES_RECEPCAO_SERVICOS_APOIO( ")
                        sb.Append("	COD_QUESTAO_RECEPCAO ")
                        sb.Append("	,COD_SERVICO ")
                        sb.Append("	,EXIBIR ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_QUESTAO_RECEPCAO ")
                        sb.Append("	,@COD_SERVICO ")
                        sb.Append("	,@EXIBIR ")
                        sb.Append(") ")
                        ' With SaveAs and a key the key is written explicitly, so bInsert is cleared
                        ' to skip reading back a generated identity. With no key SaveAs stays a plain
                        ' insert.
                        If obj.SaveAs AndAlso obj._CodQuestaoRecepcaoServicosApoio.HasValue Then
                            bInsert = False
                            sb.Replace(vbTab & "COD_QUESTAO_RECEPCAO ", vbTab & "COD_QUESTAO_RECEPCAO_SERVICOS_APOIO , COD_QUESTAO_RECEPCAO ")
                            sb.Replace(vbTab & "@COD_QUESTAO_RECEPCAO ", vbTab & "@COD_QUESTAO_RECEPCAO_SERVICOS_APOIO , @COD_QUESTAO_RECEPCAO ")
                        End If
                    Else
                        sb.Append("UPDATE QUESTOES_RECEPCAO_SERVICOS_APOIO SET ")
                        sb.Append("	COD_QUESTAO_RECEPCAO = @COD_QUESTAO_RECEPCAO ")
                        sb.Append("	,COD_SERVICO = @COD_SERVICO ")
                        sb.Append("	,EXIBIR = @EXIBIR ")
                        sb.Append("WHERE	COD_QUESTAO_RECEPCAO_SERVICOS_APOIO = @COD_QUESTAO_RECEPCAO_SERVICOS_APOIO ")
                        ' The update matches only while the stored stamp still equals the one
                        ' loaded into obj. If obj was loaded with 1500 and another save moved it
                        ' to 1600, no row is updated.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' The key parameter is added only when obj has a key. A plain insert does not
                    ' reference it, while the update and the SaveAs insert both need it.
                    ParametrosSqlCommand(oCmd, obj)

                    .CommandText = sb.ToString()
                    ' Zero rows means the update found no row with that key and stamp. The error
                    ' is stored and an own transaction is rolled back, and Exit Try skips the
                    ' read-backs and the commit. Finally still clears an insert's key and releases
                    ' the connection, and the error is thrown at the end.
                    If .ExecuteNonQuery() = 0 Then
                        oErr = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabQUESTOES_RECEPCAO_SERVICOS_APOIOSingular")))
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                If bInsert Then
                    oCmd.Parameters.Clear()
                    ' @@IDENTITY is read on the same connection and transaction straight after the
                    ' insert, so it returns the key this insert generated.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj.CodQuestaoRecepcaoServicosApoio = CInt(oCmd.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value. A SaveAs copy keeps its source's stamp.
                If Not obj.SaveAs Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM QUESTOES_RECEPCAO_SERVICOS_APOIO WHERE COD_QUESTAO_RECEPCAO_SERVICOS_APOIO = @COD_QUESTAO_RECEPCAO_SERVICOS_APOIO"
                    oCmd.Parameters.AddWithValue("@COD_QUESTAO_RECEPCAO_SERVICOS_APOIO", obj._CodQuestaoRecepcaoServicosApoio.Value)
                    obj._Tstamp = CInt(oCmd.ExecuteScalar)
                End If
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' Both duplicate-key error numbers map to the "already registered" message, and any
            ' other SQL error maps to the generic save message. The exception is thrown from this
            ' catch, so Finally runs before it reaches the caller.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oErr = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabQUESTOES_RECEPCAO_SERVICOS_APOIOSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmRespostasRecepcaoColNOME"))), ex)
            Else
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabQUESTOES_RECEPCAO_SERVICOS_APOIOSingular")), ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' Connection is Nothing once the transaction has already ended, for example after
                ' the server rolled it back. Rollback is called only while the transaction is
                ' still usable.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oErr
        Catch ex As Exception
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabQUESTOES_RECEPCAO_SERVICOS_APOIOSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oErr
        Finally
            ' A failed identity insert resets the key to Nothing so the object still counts as new
            ' and the next Salva inserts again. A SaveAs insert has bInsert False, so it keeps its
            ' key.
            If bInsert AndAlso oErr IsNot Nothing Then obj.CodQuestaoRecepcaoServicosApoio = Nothing
            ' Runs on success and on failure, and releases only a connection this method opened.
            If Not bExternalTrans Then DBControl.ReleaseDBConnection(oCn)
        End Try

        If oErr IsNot Nothing Then Throw oErr
    End Sub

    ''' <summary>
    ''' Deletes the row whose key is in obj, with no stamp check. obj must have a key: .Value on an
    ''' empty key throws, and that error is caught and wrapped as a removal error. A key with no
    ''' matching row deletes nothing and raises no error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOQuestoesRecepcaoServicosApoio, Optional ByVal Trans As Object = Nothing)
        Dim oCn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oCn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_RECEPCAO_SERVICOS_APOIOSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            oCn = Trans.Connection
        End If

        Try
            If Not bExternalTrans Then Trans = oCn.BeginTransaction()

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oCn
                oCmd.Transaction = Trans

                With oCmd
                    sb = New StringBuilder
                    sb.Append("DELETE FROM QUESTOES_RECEPCAO_SERVICOS_APOIO ")
                    sb.Append("WHERE	COD_QUESTAO_RECEPCAO_SERVICOS_APOIO = @COD_QUESTAO_RECEPCAO_SERVICOS_APOIO ")

                    .Parameters.AddWithValue("@COD_QUESTAO_RECEPCAO_SERVICOS_APOIO", obj._CodQuestaoRecepcaoServicosApoio.Value)

                    .CommandText = sb.ToString()
                    .ExecuteNonQuery()
                    .CommandText = sb.ToString()
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' The dependency error number maps to the dependency message, and other SQL errors map
            ' to the generic removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabQUESTOES_RECEPCAO_SERVICOS_APOIOSingular")), ex)
            Else
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabQUESTOES_RECEPCAO_SERVICOS_APOIOSingular")), ex)
            End If

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabQUESTOES_RECEPCAO_SERVICOS_APOIOSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Unlike Salva, the error is stored and thrown only after the connection is released.
        If Not bExternalTrans Then DBControl.ReleaseDBConnection(oCn)
        If oErr IsNot Nothing Then Throw oErr
    End Sub

    ''' <summary>
    ''' Deletes every row matching Filtro inside one transaction. A Nothing filter, or a filter with
    ''' no field set, is refused, so this method cannot empty the whole table.
    ''' </summary>
    Public Shared Sub Remove(ByVal Filtro As FiltroQuestoesRecepcaoServicosApoio, Optional ByVal Trans As Object = Nothing)
        Dim oCn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Filtro Is Nothing Then Throw New ApplicationException("Remoção sem filtro não permitida.")

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oCn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            oCn = Trans.Connection
        End If

        Try
            If Not bExternalTrans Then Trans = oCn.BeginTransaction()

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oCn
                oCmd.Transaction = Trans

                With oCmd
                    Dim bWhere As Boolean = False
                    sb = New StringBuilder
                    sb.Append("DELETE FROM QUESTOES_RECEPCAO_SERVICOS_APOIO ")
                    ' This is the T-SQL DELETE ... FROM form. The second FROM gives the table the
                    ' alias P that MontaFiltros' conditions refer to.
                    sb.Append(" FROM QUESTOES_RECEPCAO_SERVICOS_APOIO P ")

                    MontaFiltros(Filtro, sb, oCmd, bWhere)
                    ' This throw happens inside the Try, so the general catch below wraps it as a
                    ' removal error and rolls back an own transaction before it reaches the
                    ' caller.
                    If Not bWhere Then Throw New ApplicationException("Remoção sem filtro não permitida.")

                    .CommandText = sb.ToString()
                    .ExecuteNonQuery()

                    .CommandText = sb.ToString()
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), ex)
            Else
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        If Not bExternalTrans Then DBControl.ReleaseDBConnection(oCn)
        If oErr IsNot Nothing Then Throw oErr
    End Sub

    ''' <summary>
    ''' Adds the parameters shared by the insert and update statements. A missing value becomes
    ''' DBNull.Value through a parameter created with an explicit type, so the column is written as
    ''' NULL. The key is added only when present, which matches the statements that reference it.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, obj As BOQuestoesRecepcaoServicosApoio)
        With oCmd

            If obj._CodQuestaoRecepcaoServicosApoio.HasValue Then
                .Parameters.AddWithValue("@COD_QUESTAO_RECEPCAO_SERVICOS_APOIO", obj._CodQuestaoRecepcaoServicosApoio.Value)
            End If

            If obj._CodQuestaoRecepcao.HasValue Then
                .Parameters.AddWithValue("@COD_QUESTAO_RECEPCAO", obj._CodQuestaoRecepcao)
            Else
                .Parameters.Add("@COD_QUESTAO_RECEPCAO", SqlDbType.VarChar)
                .Parameters("@COD_QUESTAO_RECEPCAO").Value = DBNull.Value
            End If

            If obj._CodServico.HasValue Then
                .Parameters.AddWithValue("@COD_SERVICO", obj._CodServico)
            Else
                .Parameters.Add("@COD_SERVICO", SqlDbType.VarChar)
                .Parameters("@COD_SERVICO").Value = DBNull.Value
            End If

            If obj._Exibir.HasValue Then
                .Parameters.AddWithValue("@EXIBIR", obj._Exibir.Value)
            Else
                .Parameters.Add("@EXIBIR", SqlDbType.Int)
                .Parameters("@EXIBIR").Value = DBNull.Value
            End If

        End With
    End Sub


End Class
