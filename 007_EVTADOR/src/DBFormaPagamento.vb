' Reads and writes the FORMAS_PAGAMENTO table. It loads one row into a BOFormaPagamento by code or
' by name, fills list objects with code/name pairs, and saves or deletes a row while mirroring the
' change into a FORMAS_PAGAMENTO table under the UserDW database. Every public method takes an
' optional transaction. With none, it opens its own connection through GetDBConnection and
' releases it with ReleaseDBConnection, and Salva and Remove also begin and end their own
' transaction. With one, it uses that transaction's connection and leaves commit, rollback and
' release to the caller. Single-row loads share SqlSelect and CarregaDR, and writes bind values
' through ParametrosSqlCommand.
Imports TeldeRex.ML
Imports SyleNia

Public Class DBFormaPagamento

    Friend BOFormaPagamento As Object

#Region "Carrega"

    ''' <summary>
    ''' Loads the row whose COD_FP equals CodFP into obj and returns True, or returns False and
    ''' leaves obj untouched when nothing matches. Query errors are held in ex and thrown only after
    ''' an owned connection is released, so a failed load does not keep the connection.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOFormaPagamento, ByVal CodFP As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oCon As SqlClient.SqlConnection = Nothing
        Dim sbSql As System.Text.StringBuilder = Nothing
        Dim ex As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        If Trans Is Nothing Then
            Try
                ' With no transaction, obj must not be Nothing, because its CurrentDB picks the
                ' database.
                oCon = GetDBConnection(obj.CurrentDB)
            Catch exc As Exception
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabFormaPagamentoSingular")), exc)
            End Try
        Else
            ' Trans is typed Object, so Connection and the later Transaction assignment are
            ' resolved at run time and the caller must pass an object exposing them, such as a
            ' SqlTransaction.
            oCon = Trans.Connection
        End If

        Try
            sbSql = New System.Text.StringBuilder
            sbSql.Append(SqlSelect())
            ' SqlSelect ends with the FROM clause, the alias P and a trailing space, so the WHERE
            ' can be appended directly.
            sbSql.Append("WHERE  COD_FP = @COD_FP ")

            Using oCmd As New SqlClient.SqlCommand(sbSql.ToString(), oCon)
                oCmd.Parameters.AddWithValue("@COD_FP", CodFP)

                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader
                ' Only the first matching row is read; any further rows are ignored.
                If oDR.Read Then
                    bAchou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using

        Catch exc As Exception
            ' oDR can still be Nothing here when the failure happened before ExecuteReader ran.
            FechaDataReader(oDR)
            ex = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"), Valor("TabFormaPagamentoSingular")), exc)
        End Try

        ' A caller's connection is left open because the caller's transaction still needs it.
        If Trans Is Nothing Then
            ReleaseDBConnection(oCon)
        End If

        If Not ex Is Nothing Then Throw ex

        Return bAchou
    End Function

    ''' <summary>
    ''' Same flow as Carrega but matches NOME exactly, with no LIKE pattern. With no As clause, the
    ''' function's declared return type is Object, holding the Boolean found flag.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOFormaPagamento, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)
        Dim oCon As SqlClient.SqlConnection = Nothing
        Dim sbSql As System.Text.StringBuilder = Nothing
        Dim ex As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        If Trans Is Nothing Then
            Try
                ' This reads from obj.CurrentDB, as Carrega does.
                oCon = GetDBConnection(obj.CurrentDB)
            Catch exc As Exception
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabFormaPagamentoSingular")), exc)
            End Try
        Else
            oCon = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                With oCmd
                    sbSql = New System.Text.StringBuilder
                    sbSql.Append(SqlSelect())
                    ' If several rows share the name, only the first row returned is loaded.
                    sbSql.Append("WHERE  NOME = @NOME ")

                    .Parameters.AddWithValue("@NOME", Nome)

                    .CommandText = sbSql.ToString
                    .Connection = oCon
                    If Not Trans Is Nothing Then
                        .Transaction = Trans
                    End If
                    oDR = .ExecuteReader
                    If oDR.Read Then
                        bAchou = True
                        CarregaDR(oDR, obj)
                    End If
                    oDR.Close()
                    oDR = Nothing
                End With
            End Using

        Catch exc As Exception
            FechaDataReader(oDR)
            ex = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"), Valor("TabFormaPagamentoSingular")), exc)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oCon)
        End If

        If Not ex Is Nothing Then Throw ex

        Return bAchou
    End Function

#End Region

#Region "Carrega Lista por Filtro (ComboBox ou Chklist)"

    ''' <summary>
    ''' Fills oList.Items with one ListItem per row that passes Filtro, omitting the codes in
    ''' oExceptionList, sorted by name and optionally capped at nMaxReg rows. Unlike the other
    ''' methods, it connects to eDatabases.Producao rather than to an object's CurrentDB. Both list
    ''' arguments are late-bound and need an Items collection.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroFormaPagamento, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim oCon As SqlClient.SqlConnection = Nothing
        Dim sbSql As System.Text.StringBuilder = Nothing
        Dim ex As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oCon = GetDBConnection(eDatabases.Producao)
            Catch exc As Exception
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabFormaPagamentoSingular")), exc)
            End Try
        Else
            oCon = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                With oCmd
                    sbSql = New System.Text.StringBuilder
                    sbSql.Append("SELECT" & vbTab)
                    ' A value of zero or less means no limit; nMaxReg = 20 gives "SELECT<tab>TOP
                    ' 20 COD_FP, NOME".
                    If nMaxReg > 0 Then
                        sbSql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                    End If
                    sbSql.Append("COD_FP, NOME ")
                    sbSql.Append("FROM" & vbTab & "FORMAS_PAGAMENTO AS P ")

                    ' MontaFiltros reports through bWhere whether it already wrote WHERE, so the
                    ' exclusion clause below knows to start with WHERE or AND.
                    MontaFiltros(Filtro, sbSql, oCmd, bWhere)

                    ' A Nothing or empty exception list adds no clause, which keeps the SQL from
                    ' containing an empty NOT IN ().
                    If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                        If Not bWhere Then
                            sbSql.Append(" WHERE ")
                            bWhere = True
                        Else
                            sbSql.Append(" AND ")
                        End If

                        sbSql.Append(" COD_FP NOT IN ( ")

                        Dim sbItens As New System.Text.StringBuilder
                        Dim oItem As ListItem
                        Dim nItem As Integer = 0

                        ' Each excluded item gets its own numbered parameter; three items yield
                        ' "COD_FP NOT IN ( @EXC0,@EXC1,@EXC2 )" bound to each item's Value. Every
                        ' item must be a ListItem because the loop variable is typed so.
                        For Each oItem In oExceptionList.Items
                            If sbItens.Length > 0 Then
                                sbItens.Append(",")
                            End If

                            sbItens.Append("@EXC" & nItem)
                            .Parameters.AddWithValue("@EXC" & nItem, oItem.Value)
                            nItem += 1
                        Next

                        sbSql.Append(sbItens.ToString)
                        sbSql.Append(" ) ")
                    End If

                    ' Sorts by the second selected column, NOME.
                    sbSql.Append("ORDER BY 2 ")

                    .CommandText = sbSql.ToString
                    .Connection = oCon

                    If Not Trans Is Nothing Then
                        .Transaction = Trans
                    End If

                    oDR = .ExecuteReader

                    ' The list is cleared only after the query has run, so a failed command leaves
                    ' its previous items in place.
                    oList.Items.Clear()

                    Do While oDR.Read
                        ' Columns are read by position, NOME at 1 and COD_FP at 0, so this line
                        ' must change if the select list order changes.
                        oList.Items.Add(New ListItem(oDR(1), oDR(0)))
                    Loop

                    oDR.Close()
                    oDR = Nothing
                End With
            End Using

        Catch exc As Exception
            FechaDataReader(oDR)
            ex = New ApplicationException(String.Format(Valor("WErroDuranteCargaListaM"), Valor("TabFormaPagamentoPlural")), exc)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oCon)
        End If

        If Not ex Is Nothing Then Throw ex
    End Sub

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroFormaPagamento, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then

            With Filtro

                If .Ativo.HasValue Then

                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append(vbTab & "P.ATIVO = @Ativo ")
                    oCmd.Parameters.AddWithValue("@Ativo", .Ativo.Value)

                End If

                If .CodFP.HasValue Then

                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append(vbTab & "P.COD_FP = @CodFP ")
                    oCmd.Parameters.AddWithValue("@CodFP", .CodFP.Value)

                End If

                If .CodFPI.HasValue Then

                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    ' CodFPI and CodFPF form an inclusive range, and either may be set alone.
                    sb.Append(vbTab & "P.COD_FP >= @CodFPI ")
                    oCmd.Parameters.AddWithValue("@CodFPI", .CodFPI.Value)

                End If

                If .CodFPF.HasValue Then

                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append(vbTab & "P.COD_FP <= @CodFPF ")
                    oCmd.Parameters.AddWithValue("@CodFPF", .CodFPF.Value)

                End If

                ' In VB string comparison Nothing equals String.Empty, so both skip this filter.
                ' The value is used as the LIKE pattern as given, with no wildcards added.
                If .Nome <> String.Empty Then

                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append(vbTab & "P.NOME LIKE @Nome ")
                    oCmd.Parameters.AddWithValue("@Nome", .Nome)
                End If

            End With
        End If
    End Sub

#End Region

#Region "CarregaDR"

    ''' <summary>
    ''' Builds the column list shared by Carrega and CarregaAK1, whose names CarregaDR reads.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sb As New System.Text.StringBuilder

        sb.Append("SELECT" & vbTab & "P.ATIVO ")
        sb.Append(vbTab & ",P.COD_FP ")
        sb.Append(vbTab & ",P.NOME ")
        ' TSTAMP is read as INT so the object can hold it in an Int32?. Salva compares it in
        ' the concurrency check.
        sb.Append(vbTab & ",CAST(P.TSTAMP AS INT) AS [TSTAMP] ")
        sb.Append("FROM" & vbTab & "FORMAS_PAGAMENTO P ")

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Copies the reader's current row into obj's fields by column name, so the reader must carry
    ''' ATIVO, COD_FP, NOME and TSTAMP. DBNull becomes Nothing for the nullable fields.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOFormaPagamento)

        If oDR.Item("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = CType(oDR.Item("ATIVO"), Boolean?)
        Else
            obj._Ativo = Nothing
        End If

        If oDR.Item("COD_FP") IsNot DBNull.Value Then
            obj._CodFP = CType(oDR.Item("COD_FP"), Int32?)
        Else
            obj._CodFP = Nothing
        End If

        If oDR.Item("NOME") IsNot DBNull.Value Then
            obj._Nome = CType(oDR.Item("NOME"), String)
        Else
            ' A NULL name becomes String.Empty, and ParametrosSqlCommand turns String.Empty back
            ' into NULL on save, so a NULL name round-trips.
            obj._Nome = String.Empty
        End If

        If oDR.Item("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR.Item("TSTAMP"), Int32?)
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

#End Region

#Region "Salva"

    ''' <summary>
    ''' Inserts when obj._CodFP has no value, otherwise updates with the stamp check, then repeats
    ''' the write on the UserDW copy inside the same transaction. On an insert, obj._CodFP receives
    ''' the new identity, and Finally clears it again if any later step fails.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOFormaPagamento, Optional ByVal Trans As Object = Nothing)
        Dim oCon As SqlClient.SqlConnection = Nothing
        Dim sbSql As System.Text.StringBuilder = Nothing
        Dim oException As ApplicationException = Nothing
        Dim bInsert As Boolean = False
        Dim bTransacaoExterna As Boolean = False

        If Trans Is Nothing Then
            bTransacaoExterna = False
            Try
                oCon = GetDBConnection(obj.CurrentDB)
            Catch exc As Exception
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabFormaPagamentoSingular")), exc)
            End Try
        Else
            bTransacaoExterna = True
            oCon = Trans.Connection
        End If

        Try

            If Not bTransacaoExterna Then
                ' Trans is reused to hold the transaction this method owns, and the
                ' bTransacaoExterna flag decides who ends it.
                Trans = oCon.BeginTransaction
            End If

            Using oCmd As New SqlClient.SqlCommand
                With oCmd
                    .Connection = oCon
                    .Transaction = Trans

                    ' XACT_ABORT ON makes SQL Server roll back the whole transaction on a run-time
                    ' error and is needed for data changes through a linked server inside a
                    ' transaction.
                    If UtilizarLinkServer Then
                        .CommandText = "SET XACT_ABORT ON"
                        .ExecuteNonQuery()
                    End If

                    sbSql = New System.Text.StringBuilder

                    If Not obj._CodFP.HasValue Then
                        bInsert = True
                        'Insert
                        sbSql.Append("INSERT INTO FORMAS_PAGAMENTO( ")
                        sbSql.Append(vbTab & "ATIVO ")
                        sbSql.Append(vbTab & ",NOME ")
                        sbSql.Append(") VALUES ( ")
                        sbSql.Append(vbTab & "@ATIVO ")
                        sbSql.Append(vbTab & ",@NOME ")
                        sbSql.Append(") ")
                    Else
                        sbSql.Append("UPDATE FORMAS_PAGAMENTO SET ")
                        sbSql.Append(vbTab & "ATIVO = @ATIVO ")
                        sbSql.Append(vbTab & ",NOME = @NOME ")
                        'Update
                        sbSql.Append("WHERE" & vbTab & "COD_FP = @COD_FP ")
                        ' Optimistic concurrency: TSTAMP was read cast to INT, so the row's stamp
                        ' is cast to INT here. If another save changed the row since it was loaded,
                        ' no row matches, and the zero count below reports the data as changed.
                        sbSql.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' On an insert _CodFP has no value, so no @COD_FP is bound, and the INSERT
                    ' text does not use it.
                    ParametrosSqlCommand(oCmd, obj)

                    .CommandText = sbSql.ToString
                    ' Zero rows on an update means the code no longer exists or the stamp no
                    ' longer matches. Exit Try skips the Catch blocks but runs Finally, and the
                    ' check after End Try throws the stored exception.
                    If .ExecuteNonQuery = 0 Then
                        oException = New ApplicationException(String.Format(Valor("WDadoAlteradoM"), Valor("TabFormaPagamentoSingular")))
                        If Not bTransacaoExterna Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If

                    Dim sFormaPagamento As String
                    If UtilizarLinkServer Then
                        ' With the linked server, the copy is addressed by a four-part name
                        ' through that server; otherwise it is a three-part name on the same
                        ' server.
                        sFormaPagamento = String.Format("SAPH_Historico.{0}.dbo.FORMAS_PAGAMENTO", UserDW)
                    Else
                        sFormaPagamento = String.Format("{0}.dbo.FORMAS_PAGAMENTO", UserDW)
                    End If

                    sbSql = New System.Text.StringBuilder
                    If bInsert Then
                        ' @@IDENTITY returns the last identity created on this connection, so it
                        ' must run here, right after the INSERT and on the same command. The
                        ' cleared parameters are rebuilt below, now including @COD_FP.
                        .Parameters.Clear()
                        .CommandText = "SELECT @@IDENTITY"
                        obj._CodFP = CInt(.ExecuteScalar)
                        'Cria comando para Insert no DW
                        sbSql.Append(String.Format("INSERT INTO {0}(ATIVO, COD_FP, NOME ", sFormaPagamento))
                        sbSql.Append(") VALUES ( ")
                        sbSql.Append(vbTab & "@ATIVO ")
                        sbSql.Append(vbTab & ",@COD_FP ")
                        sbSql.Append(vbTab & ",@NOME ")
                        sbSql.Append(") ")
                    Else
                        ' Parameters are cleared so ParametrosSqlCommand can add the same names
                        ' again. The copy's UPDATE has no stamp check.
                        .Parameters.Clear()
                        'Cria comando para Update no DW
                        sbSql.Append(String.Format("UPDATE {0} SET ", sFormaPagamento))
                        sbSql.Append(vbTab & "ATIVO = @ATIVO ")
                        sbSql.Append(vbTab & ",NOME = @NOME ")
                        'Update
                        sbSql.Append("WHERE" & vbTab & "COD_FP = @COD_FP ")
                    End If

                    ParametrosSqlCommand(oCmd, obj)

                    .CommandText = sbSql.ToString
                    ' A copy with no row for this COD_FP also counts as zero rows. When the
                    ' transaction is owned, this rolls back the main write too, with the same
                    ' message.
                    If .ExecuteNonQuery = 0 Then
                        oException = New ApplicationException(String.Format(Valor("WDadoAlteradoM"), Valor("TabFormaPagamentoSingular")))
                        If Not bTransacaoExterna Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If

                End With
            End Using

            If Not bTransacaoExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

            ' Leaving here still runs Finally, which releases an owned connection.
            Exit Sub
        Catch exSql As SqlClient.SqlException
            ' Either duplicate-key error number becomes a message naming NOME as the column that
            ' cannot repeat. Any other SQL error gets the generic save message.
            If exSql.Number = SQL_CHAVE_DUPLICADA Or exSql.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oException = New ApplicationException(String.Format(Valor("WErroJaCadastradoM"), Valor("TabFormaPagamentoSingular"), String.Format("{0} {1}.", Valor("WNaoPodeHaverRepeticaoEntre"), Valor("frmFormaPagamentoColNOME"))), exSql)
            Else
                oException = New ApplicationException(String.Format(Valor("WErroDuranteGravacaoDo"), Valor("TabFormaPagamentoSingular")), exSql)
            End If
            If Not bTransacaoExterna AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection is Nothing once the transaction is no longer valid,
                ' such as after the server rolled it back, so Rollback is tried only while it is
                ' still live.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oException

        Catch exc As Exception
            oException = New ApplicationException(String.Format(Valor("WErroDuranteGravacaoDo"), Valor("TabFormaPagamentoSingular")), exc)
            If Not bTransacaoExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oException
        Finally
            ' oException is also set on the zero-row paths, so every failed insert leaves obj
            ' without a code and a later Salva inserts again.
            If bInsert AndAlso oException IsNot Nothing Then obj._CodFP = Nothing
            If Not bTransacaoExterna Then
                ReleaseDBConnection(oCon)
            End If
        End Try

        ' Reached only through Exit Try, because the Catch blocks throw directly.
        If Not oException Is Nothing Then
            Throw oException
        End If
    End Sub

#End Region

#Region "Remove"

    ''' <summary>
    ''' Deletes the row and then its UserDW copy in one transaction. Row counts are not checked, so
    ''' removing a missing code succeeds silently. obj._CodFP must have a value, or .Value throws
    ''' and the generic catch reports a removal error. obj's fields are not changed.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOFormaPagamento, Optional ByVal Trans As Object = Nothing)
        Dim oCon As SqlClient.SqlConnection = Nothing
        Dim sbSql As System.Text.StringBuilder = Nothing
        Dim oException As ApplicationException = Nothing
        Dim bTransacaoExterna As Boolean = False

        If Trans Is Nothing Then
            bTransacaoExterna = False
            Try
                oCon = GetDBConnection(obj.CurrentDB)
            Catch exc As Exception
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabFormaPagamentoSingular")), exc)
            End Try
        Else
            bTransacaoExterna = True
            oCon = Trans.Connection
        End If

        Try

            If Not bTransacaoExterna Then
                Trans = oCon.BeginTransaction
            End If

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oCon
                oCmd.Transaction = Trans

                With oCmd

                    If UtilizarLinkServer Then
                        .CommandText = "SET XACT_ABORT ON"
                        .ExecuteNonQuery()
                    End If

                    sbSql = New System.Text.StringBuilder

                    'DELETE
                    sbSql.Append("DELETE FROM FORMAS_PAGAMENTO ")
                    sbSql.Append("WHERE" & vbTab & "COD_FP = @COD_FP ")

                    'Passa valores nos parametros
                    .Parameters.AddWithValue("@COD_FP", obj._CodFP.Value)

                    .CommandText = sbSql.ToString
                    .ExecuteNonQuery()

                    sbSql = New System.Text.StringBuilder

                    'DELETE NO DW
                    If UtilizarLinkServer Then
                        sbSql.Append(String.Format("DELETE FROM {0} WHERE COD_FP = @COD_FP ", String.Format("SAPH_Historico.{0}.dbo.FORMAS_PAGAMENTO", UserDW)))
                    Else
                        sbSql.Append(String.Format("DELETE FROM {0} WHERE COD_FP = @COD_FP ", String.Format("{0}.dbo.FORMAS_PAGAMENTO", UserDW)))
                    End If


                    .CommandText = sbSql.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bTransacaoExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch exSql As SqlClient.SqlException

            ' The SQL_POSSUI_DEPENDENCIAS error number gets its own dependency message; other SQL
            ' errors get the generic removal message.
            If exSql.Number = SQL_POSSUI_DEPENDENCIAS Then
                oException = New ApplicationException(String.Format(Valor("WErroDependenciaM"), Valor("TabFormaPagamentoSingular")), exSql)
            Else
                oException = New ApplicationException(String.Format(Valor("WErroDuranteRemocaoDo"), Valor("TabFormaPagamentoSingular")), exSql)
            End If

            If Not bTransacaoExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch exc As Exception
            oException = New ApplicationException(String.Format(Valor("WErroDuranteRemocaoDo"), Valor("TabFormaPagamentoSingular")), exc)

            If Not bTransacaoExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' With no Finally block, release happens here, after both Catch blocks have only stored
        ' their exception, so an owned connection is released before anything is thrown.
        If Not bTransacaoExterna Then
            ReleaseDBConnection(oCon)
        End If

        If Not oException Is Nothing Then
            Throw oException
        End If
    End Sub

#End Region

#Region "Parametros SqlCommand"

    Private Overloads Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOFormaPagamento)

        With oCmd

            If obj._CodFP.HasValue Then
                .Parameters.AddWithValue("@COD_FP", obj._CodFP.Value)
            End If

            If obj._Ativo.HasValue Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If

            ' An empty name is stored as NULL, never as ''.
            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If

        End With
    End Sub

#End Region

End Class
