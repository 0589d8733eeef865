' Reads and writes rows of the SOLICITANTES table for BOSolicitante objects. It loads one row by
' key or by NOME, fills a list of code and name pairs that a FiltroSolicitante narrows, and saves
' or deletes a row. Each save or delete is repeated on a second SOLICITANTES table in the
' DBControl.UserDW database. Every public method takes an optional transaction: when one is given,
' its connection is used and nothing is opened, committed or released here; when none is given,
' the method gets its own connection and, for writes, its own transaction. SqlSelect produces the
' columns that CarregaDR reads by name, and Salva relies on the INT form of TSTAMP that both use.
' Failures surface as ApplicationException, mostly wrapping the original exception.
Imports TeldeRex

Public Class DBSolicitante

#Region "Code Generator"

    Friend BOSolicitante As Object
    ''' <summary>
    ''' Loads the row whose COD_SOLICITANTE equals CodSolicitante into obj and returns True, or
    ''' returns False and leaves obj untouched when no row matches. Without Trans it connects to
    ''' obj.CurrentDB. A connection failure is thrown at once, but a query failure is held in Err so
    ''' the connection is released before the throw.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOSolicitante, ByVal CodSolicitante As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim Err As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOLICITANTESSingular")), ex)
            End Try
        Else
            ' Trans is declared As Object, so Connection here and the Transaction assignment below
            ' are bound at run time. The object passed must therefore expose them as a
            ' SqlTransaction on an open connection does.
            oConn = Trans.Connection
        End If

        Try
            sb = New Text.StringBuilder
            sb.Append(SqlSelect)
            ' SqlSelect ends with the FROM clause and a trailing space, so the WHERE condition can
            ' be appended directly.
            sb.Append("WHERE  COD_SOLICITANTE = @COD_SOLICITANTE ")
            Using oCmd As New SqlClient.SqlCommand(sb.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_SOLICITANTE", CodSolicitante)
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader()
                ' Only the first row is read; COD_SOLICITANTE is expected to identify one row.
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' If the exception came before Close, the reader would still be open on the
            ' connection, so it is closed here before the connection is released.
            DBControl.FechaDataReader(oDR)
            Err = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabSOLICITANTESSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        ' The error is thrown only after the release above, so a failed query still gives back the
        ' connection this method opened.
        If Err IsNot Nothing Then Throw Err
        Return bRet

    End Function

    ''' <summary>
    ''' Looks a requester up by NOME and returns True when a row is found. Without Trans, it
    ''' opens obj.CurrentDB, as Carrega does.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOSolicitante, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim Err As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOLICITANTESSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        ' The same flow as Carrega, except that the condition is on NOME. When several rows share
        ' a name, only the first row the server returns is loaded.
        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New Text.StringBuilder
                sb.Append(SqlSelect)
                sb.Append("WHERE  NOME = @NOME ")
                oCmd.Parameters.AddWithValue("@NOME", Nome)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader()
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing oDR after Close means that an exception raised later in the block hands
                ' Nothing, not a closed reader, to FechaDataReader in the Catch.
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            Err = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabSOLICITANTESSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Err IsNot Nothing Then Throw Err
        Return bRet

    End Function

    ''' <summary>
    ''' Replaces oList.Items with one item per matching requester, ordered by NOME, with NOME as the
    ''' text and COD_SOLICITANTE as the value. MontaFiltros adds the conditions from Filtro, and
    ''' every value in oExceptionList is then excluded. Without Trans it connects to UseDB rather
    ''' than to an object's CurrentDB. When nMaxReg is 0 or negative, no row limit is applied. Items
    ''' are cleared only after the query has run, so on failure oList keeps its previous contents.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                                             ByVal Filtro As FiltroSolicitante, _
                                             ByVal oExceptionList As Object, _
                                             Optional ByVal nMaxReg As Integer = 0, _
                                             Optional ByVal Trans As Object = Nothing, _
                                             Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOLICITANTESSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New Text.StringBuilder
                sb.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then
                    ' For example, nMaxReg 50 produces "SELECT<tab>TOP 50 COD_SOLICITANTE, NOME
                    ' ...".
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sb.Append("COD_SOLICITANTE, NOME ")
                ' MontaFiltros writes its conditions against the alias P, so this FROM clause must
                ' keep that alias.
                sb.Append("FROM" & vbTab & "SOLICITANTES AS P ")
                ' bWhere comes back True if MontaFiltros wrote WHERE. The exclusion clause below
                ' uses it to choose between starting with WHERE and joining with AND.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                ' The clause is skipped for a Nothing or empty list, so the statement never
                ' contains an empty NOT IN ( ).
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(" COD_SOLICITANTE NOT IN ( ")
                    Dim sb0 As New Text.StringBuilder
                    Dim nExcecao As Integer = 0
                    ' Each exclusion gets its own numbered parameter. For example, three items
                    ' give "COD_SOLICITANTE NOT IN ( @Excecao0,@Excecao1,@Excecao2 )", with each
                    ' item's Value bound to its parameter.
                    For Each oItem As SyleNia.ListItem In oExceptionList.Items
                        If sb0.Length > 0 Then
                            sb0.Append(",")
                        End If
                        sb0.Append("@Excecao" & nExcecao.ToString)
                        oCmd.Parameters.AddWithValue("@Excecao" & nExcecao.ToString, oItem.Value)
                        nExcecao += 1
                    Next
                    sb.Append(sb0.ToString)
                    sb.Append(" ) ")
                End If
                ' The number refers to the second selected column, NOME, so the list is
                ' alphabetical by name.
                sb.Append("ORDER BY 2 ")
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader()
                oList.Items.Clear()
                Do While oDR.Read()
                    ' Item(1) is NOME, used as the display text, and Item(0) is the code, stored
                    ' as a string in the item's value.
                    oList.Items.Add(New SyleNia.ListItem(CStr(oDR.Item(1)), CStr(oDR.Item(0))))
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabSOLICITANTESPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oErr IsNot Nothing Then Throw oErr

    End Sub

    ''' <summary>
    ''' Appends one condition for each set field of Filtro, joined with AND, and binds the matching
    ''' parameter on oCmd. Nullable fields count only when HasValue is True. String fields count
    ''' only when they differ from String.Empty, and in VB a Nothing string compares equal to
    ''' String.Empty, so Nothing adds no condition either. bWhere is both input and output: the
    ''' first condition writes WHERE and sets it, and later ones write AND. A Nothing Filtro leaves
    ''' sb, oCmd and bWhere unchanged.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroSolicitante, _
                                      ByRef sb As Text.StringBuilder, _
                                      ByRef oCmd As SqlClient.SqlCommand, _
                                      ByRef bWhere As Boolean)
        If Filtro Is Nothing Then Exit Sub
        ' The exact, lower-bound (I) and upper-bound (F) fields on the same column combine. For
        ' example, CodBairroI 10 and CodBairroF 20 yield "P.COD_BAIRRO >= @CodBairroI AND
        ' P.COD_BAIRRO <= @CodBairroF".
        If Filtro.CodBairro.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("" & vbTab & "P.COD_BAIRRO = @CodBairro ")
            oCmd.Parameters.AddWithValue("@CodBairro", Filtro.CodBairro.Value)
        End If

        If Filtro.CodBairroI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("" & vbTab & "P.COD_BAIRRO >= @CodBairroI ")
            oCmd.Parameters.AddWithValue("@CodBairroI", Filtro.CodBairroI.Value)
        End If

        If Filtro.CodBairroF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("" & vbTab & "P.COD_BAIRRO <= @CodBairroF ")
            oCmd.Parameters.AddWithValue("@CodBairroF", Filtro.CodBairroF.Value)
        End If

        ' The same three-way pattern applies to the requester code. Setting CodSolicitante
        ' together with a range simply ANDs all of the conditions.
        If Filtro.CodSolicitante.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("" & vbTab & "P.COD_SOLICITANTE = @CodSolicitante ")
            oCmd.Parameters.AddWithValue("@CodSolicitante", Filtro.CodSolicitante.Value)
        End If

        If Filtro.CodSolicitanteI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("" & vbTab & "P.COD_SOLICITANTE >= @CodSolicitanteI ")
            oCmd.Parameters.AddWithValue("@CodSolicitanteI", Filtro.CodSolicitanteI.Value)
        End If

        If Filtro.CodSolicitanteF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("" & vbTab & "P.COD_SOLICITANTE <= @CodSolicitanteF ")
            oCmd.Parameters.AddWithValue("@CodSolicitanteF", Filtro.CodSolicitanteF.Value)
        End If

        ' LIKE receives the value exactly as given and no wildcard is added. Without % or _ in it,
        ' the condition matches like an equality test under the column's collation.
        If Filtro.Endereco <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("" & vbTab & "P.ENDERECO LIKE @Endereco ")
            oCmd.Parameters.AddWithValue("@Endereco", Filtro.Endereco)
        End If

        If Filtro.Nome <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("" & vbTab & "P.NOME LIKE @Nome ")
            oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
        End If

        If Filtro.Numeral <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("" & vbTab & "P.NUMERAL LIKE @Numeral ")
            oCmd.Parameters.AddWithValue("@Numeral", Filtro.Numeral)
        End If

        If Filtro.Referencia <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("" & vbTab & "P.REFERENCIA LIKE @Referencia ")
            oCmd.Parameters.AddWithValue("@Referencia", Filtro.Referencia)
        End If

        If Filtro.Transporte.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("" & vbTab & "P.TRANSPORTE = @Transporte ")
            oCmd.Parameters.AddWithValue("@Transporte", Filtro.Transporte.Value)
        End If

        If Filtro.Ativo.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("" & vbTab & "P.ATIVO = @Ativo ")
            oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
        End If

        If Filtro.SemRestricaoDeTipoDeCliente.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("" & vbTab & "P.SEM_RESTRICAO_DE_TIPO_DE_CLIENTE = @SemRestricaoDeTipoDeCliente ")
            oCmd.Parameters.AddWithValue("@SemRestricaoDeTipoDeCliente", Filtro.SemRestricaoDeTipoDeCliente.Value)
        End If

        ' A service filter keeps requesters linked to CodServico in SERVICOS_SOLICITANTES. Using a
        ' subquery rather than a join means each requester still appears at most once in the
        ' result.
        If Filtro.CodServico.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("" & vbTab & "P.COD_SOLICITANTE IN ( SELECT COD_SOLICITANTE FROM SERVICOS_SOLICITANTES WHERE COD_SERVICO = @CodServico ) ")
            oCmd.Parameters.AddWithValue("@CodServico", Filtro.CodServico.Value)
        End If

    End Sub

    ''' <summary>
    ''' Builds the SELECT and FROM used by Carrega and CarregaAK1. Each column named here must also
    ''' be read by name in CarregaDR, although the column order is not relied upon.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New Text.StringBuilder
        sb.Append("SELECT" & vbTab & "COD_BAIRRO ")
        sb.Append("" & vbTab & ",COD_SOLICITANTE ")
        sb.Append("" & vbTab & ",ENDERECO ")
        sb.Append("" & vbTab & ",NOME ")
        sb.Append("" & vbTab & ",NUMERAL ")
        sb.Append("" & vbTab & ",REFERENCIA ")
        sb.Append("" & vbTab & ",TRANSPORTE ")
        ' TSTAMP is read as INT so CarregaDR can store it in an Integer?. Salva compares it as INT for
        ' its concurrency check.
        sb.Append("" & vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("" & vbTab & ",ATIVO ")
        sb.Append("" & vbTab & ",SEM_RESTRICAO_DE_TIPO_DE_CLIENTE ")
        sb.Append("FROM" & vbTab & "SOLICITANTES ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the reader's current row into obj's fields by column name. NULL numbers and flags
    ''' become Nothing, and NULL strings become String.Empty. ParametrosSqlCommand turns empty
    ''' strings back into NULL, so a NULL text column survives a load and save round trip.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOSolicitante)
        If oDR("COD_BAIRRO") IsNot DBNull.Value Then obj._CodBairro = CType(oDR("COD_BAIRRO"), Integer?) Else obj._CodBairro = Nothing
        If oDR("COD_SOLICITANTE") IsNot DBNull.Value Then obj._CodSolicitante = CType(oDR("COD_SOLICITANTE"), Integer?) Else obj._CodSolicitante = Nothing
        If oDR("ENDERECO") IsNot DBNull.Value Then obj._Endereco = CStr(oDR("ENDERECO")) Else obj._Endereco = String.Empty
        If oDR("NOME") IsNot DBNull.Value Then obj._Nome = CStr(oDR("NOME")) Else obj._Nome = String.Empty
        If oDR("NUMERAL") IsNot DBNull.Value Then obj._Numeral = CStr(oDR("NUMERAL")) Else obj._Numeral = String.Empty
        If oDR("REFERENCIA") IsNot DBNull.Value Then obj._Referencia = CStr(oDR("REFERENCIA")) Else obj._Referencia = String.Empty
        If oDR("TRANSPORTE") IsNot DBNull.Value Then obj._Transporte = CType(oDR("TRANSPORTE"), Boolean?) Else obj._Transporte = Nothing
        If oDR("TSTAMP") IsNot DBNull.Value Then obj._Tstamp = CType(oDR("TSTAMP"), Integer?) Else obj._Tstamp = Nothing
        If oDR("ATIVO") IsNot DBNull.Value Then obj._Ativo = CType(oDR("ATIVO"), Boolean?) Else obj._Ativo = Nothing
        If oDR("SEM_RESTRICAO_DE_TIPO_DE_CLIENTE") IsNot DBNull.Value Then obj._SemRestricaoDeTipoDeCliente = CType(oDR("SEM_RESTRICAO_DE_TIPO_DE_CLIENTE"), Boolean?) Else obj._SemRestricaoDeTipoDeCliente = Nothing
    End Sub

    ''' <summary>
    ''' Inserts when obj._CodSolicitante has no value, and otherwise updates under a TSTAMP
    ''' concurrency check. It then rereads TSTAMP into obj and repeats the write on the mirror
    ''' table, all within one transaction. With its own transaction, the commit happens only after
    ''' both writes succeed, and any failure rolls back. With a caller's Trans, nothing is committed
    ''' or rolled back here. After a failed insert, the Finally block clears the key so obj is still
    ''' treated as new.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOSolicitante, Optional ByVal Trans As Object = Nothing)
        Dim bInTrans, bInsert As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim Err As ApplicationException = Nothing

        If Trans Is Nothing Then
            bInTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOLICITANTESSingular")), ex)
            End Try
        Else
            bInTrans = True
            oConn = Trans.Connection
        End If

        Try
            ' The transaction is started inside the Try, so a failure from here onward reaches the
            ' rollback in the Catch blocks.
            If Not bInTrans Then Trans = oConn.BeginTransaction

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                ' When UtilizarLinkServer is set, the mirror table is reached through a linked
                ' server. XACT_ABORT ON makes SQL Server abort the whole transaction on a run-time
                ' error, which distributed writes through a linked server generally require.
                If DBControl.UtilizarLinkServer Then
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If

                sb = New Text.StringBuilder
                With oCmd
                    If Not obj._CodSolicitante.HasValue Then
                        bInsert = True
                        sb.Append("INSERT INTO SOLICITANTES( ")
                        sb.Append("" & vbTab & "COD_BAIRRO ")
                        sb.Append("" & vbTab & ",ENDERECO ")
                        sb.Append("" & vbTab & ",NOME ")
                        sb.Append("" & vbTab & ",NUMERAL ")
                        sb.Append("" & vbTab & ",REFERENCIA ")
                        sb.Append("" & vbTab & ",TRANSPORTE ")
                        sb.Append("" & vbTab & ",ATIVO ")
                        sb.Append("" & vbTab & ",SEM_RESTRICAO_DE_TIPO_DE_CLIENTE ")
                        sb.Append(") VALUES ( ")
                        sb.Append("" & vbTab & "@COD_BAIRRO ")
                        sb.Append("" & vbTab & ",@ENDERECO ")
                        sb.Append("" & vbTab & ",@NOME ")
                        sb.Append("" & vbTab & ",@NUMERAL ")
                        sb.Append("" & vbTab & ",@REFERENCIA ")
                        sb.Append("" & vbTab & ",@TRANSPORTE ")
                        sb.Append("" & vbTab & ",@ATIVO ")
                        sb.Append("" & vbTab & ",@SEM_RESTRICAO_DE_TIPO_DE_CLIENTE ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE SOLICITANTES SET ")
                        sb.Append("" & vbTab & "COD_BAIRRO = @COD_BAIRRO ")
                        sb.Append("" & vbTab & ",ENDERECO = @ENDERECO ")
                        sb.Append("" & vbTab & ",NOME = @NOME ")
                        sb.Append("" & vbTab & ",NUMERAL = @NUMERAL ")
                        sb.Append("" & vbTab & ",REFERENCIA = @REFERENCIA ")
                        sb.Append("" & vbTab & ",TRANSPORTE = @TRANSPORTE ")
                        sb.Append("" & vbTab & ",ATIVO = @ATIVO ")
                        sb.Append("" & vbTab & ",SEM_RESTRICAO_DE_TIPO_DE_CLIENTE = @SEM_RESTRICAO_DE_TIPO_DE_CLIENTE ")
                        sb.Append("WHERE" & vbTab & "COD_SOLICITANTE = @COD_SOLICITANTE ")
                        ' The TSTAMP read as INT by SqlSelect is compared in that form
                        ' with the row's current value. If the row was changed or deleted
                        ' after it was loaded, no row matches and the check below reports it as
                        ' altered data.
                        sb.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        ' @TSTAMP is added only for the update, because ParametrosSqlCommand adds
                        ' no TSTAMP parameter.
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' On an insert the key has no value, so no @COD_SOLICITANTE is added, and the
                    ' INSERT above does not reference one.
                    ParametrosSqlCommand(oCmd, obj)
                    .CommandText = sb.ToString
                    ' For an update, zero affected rows means the key no longer exists or TSTAMP
                    ' has changed since the load. In this case only a transaction this method
                    ' opened is rolled back. With a caller's Trans, the caller receives the thrown
                    ' error and decides what to do.
                    If .ExecuteNonQuery = 0 Then
                        Err = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabSOLICITANTESSingular")))
                        If Not bInTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try skips the mirror write and the commit, runs the Finally block
                        ' (releasing the connection and clearing a new key), and then reaches the
                        ' throw at the end.
                        Exit Try
                    End If
                    ' The write changed the server's TSTAMP, so it is reread. An inserted row has
                    ' no key in obj yet, so @@IDENTITY, the last identity value generated on this
                    ' connection, is used to find it.
                    .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM SOLICITANTES WHERE COD_SOLICITANTE = " & If(bInsert, "@@IDENTITY", "@COD_SOLICITANTE")
                    ' Keeping obj._Tstamp current lets a later Salva on the same object pass the
                    ' concurrency check without a reload.
                    obj._Tstamp = CInt(.ExecuteScalar)
                End With

                ' oTb names the mirror table. For example, with UserDW "DW" it is
                ' "DW.dbo.SOLICITANTES" locally, or "SAPH_Historico.DW.dbo.SOLICITANTES" through
                ' the linked server.
                Dim oTb As String
                If DBControl.UtilizarLinkServer Then
                    oTb = String.Format("SAPH_Historico.{0}.dbo.SOLICITANTES", DBControl.UserDW)
                Else
                    oTb = String.Format("{0}.dbo.SOLICITANTES", DBControl.UserDW)
                End If
                sb = New Text.StringBuilder

                If bInsert Then
                    ' Clearing the parameters stops the second ParametrosSqlCommand call from
                    ' adding duplicates. The identity is read first and stored in obj, so that
                    ' call now binds @COD_SOLICITANTE, and the mirror row receives the same key
                    ' explicitly.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodSolicitante = CInt(oCmd.ExecuteScalar)
                    sb.Append(String.Format("INSERT INTO {0}(COD_BAIRRO, COD_SOLICITANTE, ENDERECO, NOME, NUMERAL, REFERENCIA, TRANSPORTE, ATIVO, SEM_RESTRICAO_DE_TIPO_DE_CLIENTE ", oTb))
                    sb.Append(") VALUES ( ")
                    sb.Append("" & vbTab & "@COD_BAIRRO ")
                    sb.Append("" & vbTab & ",@COD_SOLICITANTE ")
                    sb.Append("" & vbTab & ",@ENDERECO ")
                    sb.Append("" & vbTab & ",@NOME ")
                    sb.Append("" & vbTab & ",@NUMERAL ")
                    sb.Append("" & vbTab & ",@REFERENCIA ")
                    sb.Append("" & vbTab & ",@TRANSPORTE ")
                    sb.Append("" & vbTab & ",@ATIVO ")
                    sb.Append("" & vbTab & ",@SEM_RESTRICAO_DE_TIPO_DE_CLIENTE ")
                    sb.Append(") ")
                Else
                    ' Clearing also drops @TSTAMP, so the mirror update has no concurrency
                    ' condition and only needs the key to match.
                    oCmd.Parameters.Clear()

                    sb.Append(String.Format("UPDATE {0} SET ", oTb))

                    sb.Append("" & vbTab & "COD_BAIRRO = @COD_BAIRRO ")
                    sb.Append("" & vbTab & ",ENDERECO = @ENDERECO ")
                    sb.Append("" & vbTab & ",NOME = @NOME ")
                    sb.Append("" & vbTab & ",NUMERAL = @NUMERAL ")
                    sb.Append("" & vbTab & ",REFERENCIA = @REFERENCIA ")
                    sb.Append("" & vbTab & ",TRANSPORTE = @TRANSPORTE ")
                    sb.Append("" & vbTab & ",ATIVO = @ATIVO ")
                    sb.Append("" & vbTab & ",SEM_RESTRICAO_DE_TIPO_DE_CLIENTE = @SEM_RESTRICAO_DE_TIPO_DE_CLIENTE ")

                    sb.Append("WHERE" & vbTab & "COD_SOLICITANTE = @COD_SOLICITANTE ")
                End If
                ParametrosSqlCommand(oCmd, obj)
                oCmd.CommandText = sb.ToString
                ' A mirror row that is missing, so that zero rows are affected, is reported and
                ' undone the same way as a concurrency failure on the main table.
                If oCmd.ExecuteNonQuery = 0 Then
                    Err = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabSOLICITANTESSingular")))
                    If Not bInTrans Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If
            End Using

            If Not bInTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' Either duplicate-key error number is reported as an "already registered" message
            ' that names the NOME column as the one whose values may not repeat.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                Err = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabSOLICITANTESSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmSolicitantesColNOME"))), ex)
            Else
                Err = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabSOLICITANTESSingular")), ex)
            End If
            If Not bInTrans AndAlso Trans IsNot Nothing Then
                ' A SqlTransaction's Connection is Nothing once the transaction is no longer
                ' usable, for example after the server aborted it. Rollback is therefore attempted
                ' only while the transaction is still live, but it is disposed in both cases.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from a Catch still runs the Finally block first, so the connection is
            ' released and a new key is cleared before the error leaves.
            Throw Err
        Catch ex As Exception
            Err = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabSOLICITANTESSingular")), ex)
            If Not bInTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw Err
        Finally
            ' bInsert is set before the INSERT runs, so a failure at any later step, including the
            ' mirror insert, undoes the key that was assigned at the identity read.
            If bInsert AndAlso Err IsNot Nothing Then obj._CodSolicitante = Nothing
            If Not bInTrans Then DBControl.ReleaseDBConnection(oConn)
        End Try

        ' This throw is reached only by the Exit Try paths, because both Catch blocks throw by
        ' themselves.
        If Err IsNot Nothing Then Throw Err

    End Sub

    ''' <summary>
    ''' Deletes the row with obj._CodSolicitante from SOLICITANTES and then from the mirror table,
    ''' with the same transaction handling as Salva. If obj._CodSolicitante has no value, reading
    ''' .Value throws inside the Try, and the error is reported as a removal failure. Neither delete
    ''' checks its row count, so a key without a row deletes nothing and reports no error. obj
    ''' itself is not modified.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOSolicitante, Optional ByVal Trans As Object = Nothing)
        Dim bInTrans As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim Err As ApplicationException = Nothing

        If Trans Is Nothing Then
            bInTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOLICITANTESSingular")), ex)
            End Try
        Else
            bInTrans = True
            oConn = Trans.Connection
        End If

        Try
            If Not bInTrans Then Trans = oConn.BeginTransaction

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                With oCmd
                    If DBControl.UtilizarLinkServer Then
                        oCmd.CommandText = "SET XACT_ABORT ON"
                        oCmd.ExecuteNonQuery()
                    End If

                    sb = New Text.StringBuilder
                    sb.Append("DELETE FROM SOLICITANTES ")
                    sb.Append("WHERE" & vbTab & "COD_SOLICITANTE = @COD_SOLICITANTE ")
                    .Parameters.AddWithValue("@COD_SOLICITANTE", obj._CodSolicitante.Value)
                    .CommandText = sb.ToString
                    ' The main table is deleted first, so a reference-constraint failure stops the
                    ' method before the mirror table is touched.
                    .ExecuteNonQuery()

                    sb = New Text.StringBuilder
                    If DBControl.UtilizarLinkServer Then
                        ' The key is an Integer written into the text as digits. For example, key
                        ' 42 gives "DELETE FROM DW.dbo.SOLICITANTES WHERE COD_SOLICITANTE = 42"
                        ' when UserDW is "DW".
                        sb.Append(String.Format("DELETE FROM {1} WHERE COD_SOLICITANTE = {0} ", obj._CodSolicitante.Value, String.Format("SAPH_Historico.{0}.dbo.SOLICITANTES", DBControl.UserDW)))
                    Else
                        sb.Append(String.Format("DELETE FROM {1} WHERE COD_SOLICITANTE = {0} ", obj._CodSolicitante.Value, String.Format("{0}.dbo.SOLICITANTES", DBControl.UserDW)))
                    End If
                    oCmd.CommandText = sb.ToString
                    oCmd.ExecuteNonQuery()

                End With
            End Using

            If Not bInTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then ' The DELETE statement conflicted with the REFERENCE constraint
                Err = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabSOLICITANTESSingular")), ex)
            Else
                Err = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabSOLICITANTESSingular")), ex)
            End If
            ' Both Catch blocks only record the error and roll back a transaction they own, so the
            ' code below releases the connection before the error is thrown.
            If Not bInTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            Err = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabSOLICITANTESSingular")), ex)
            If Not bInTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        If Not bInTrans Then DBControl.ReleaseDBConnection(oConn)

        If Err IsNot Nothing Then Throw Err

    End Sub

    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOSolicitante)
        With oCmd
            If obj._CodSolicitante.HasValue Then .Parameters.AddWithValue("@COD_SOLICITANTE", obj._CodSolicitante.Value)
            If obj._CodBairro.HasValue Then .Parameters.AddWithValue("@COD_BAIRRO", obj._CodBairro.Value) Else .Parameters.Add("@COD_BAIRRO", Data.SqlDbType.Int).Value = DBNull.Value
            If obj._Endereco <> String.Empty Then .Parameters.AddWithValue("@ENDERECO", obj._Endereco) Else .Parameters.Add("@ENDERECO", Data.SqlDbType.VarChar).Value = DBNull.Value
            If obj._Nome <> String.Empty Then .Parameters.AddWithValue("@NOME", obj._Nome) Else .Parameters.Add("@NOME", Data.SqlDbType.VarChar).Value = DBNull.Value
            If obj._Numeral <> String.Empty Then .Parameters.AddWithValue("@NUMERAL", obj._Numeral) Else .Parameters.Add("@NUMERAL", Data.SqlDbType.VarChar).Value = DBNull.Value
            If obj._Referencia <> String.Empty Then .Parameters.AddWithValue("@REFERENCIA", obj._Referencia) Else .Parameters.Add("@REFERENCIA", Data.SqlDbType.VarChar).Value = DBNull.Value
            If obj._Transporte.HasValue Then .Parameters.AddWithValue("@TRANSPORTE", obj._Transporte.Value) Else .Parameters.Add("@TRANSPORTE", Data.SqlDbType.Bit).Value = DBNull.Value
            If obj._Ativo.HasValue Then .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value) Else .Parameters.Add("@ATIVO", Data.SqlDbType.Bit).Value = DBNull.Value
            If obj._SemRestricaoDeTipoDeCliente.HasValue Then .Parameters.AddWithValue("@SEM_RESTRICAO_DE_TIPO_DE_CLIENTE", obj._SemRestricaoDeTipoDeCliente.Value) Else .Parameters.Add("@SEM_RESTRICAO_DE_TIPO_DE_CLIENTE", Data.SqlDbType.Bit).Value = DBNull.Value
        End With
    End Sub

#End Region

End Class
