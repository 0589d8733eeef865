' Reads and writes rows of GESTAO_USUARIOS_REGIOES, the table that links user codes to region
' codes, and copies them into BOSAPHGestaoUsuarioRegiao objects. Each public method except the two
' list-saving ones takes an optional late-bound transaction. When one is given, the method reuses
' its connection. Otherwise it fetches a production connection from DBControl and releases it at
' the end. Errors are wrapped in an ApplicationException with a localised message from ML.Valor.
' SqlSelect and CarregaDR share the column list, and MontaFiltros appends conditions on alias P
' for the list, array and bulk-delete queries. The SalvaLista methods load the current links,
' merge them against a requested list, and insert or remove rows inside one transaction they own.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Text
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports SyleNia
Imports TeldeRex
Imports HBO


Namespace SAPHGestao
    ''' <summary>
    ''' Holds only Shared members and writes straight into the business object's underscore fields
    ''' (_CodUsuario, _CodRegiao, _CodUsuarioRegiao, _Tstamp), so those fields must stay reachable
    ''' from this class.
    ''' </summary>
    Public Class DBSAPHGestaoUsuarioRegiao

        ''' <summary>
        ''' Loads the row whose primary key is CodUsuarioRegiao into obj and returns True. When no
        ''' row matches, it returns False and leaves obj untouched. Trans is late-bound: if given,
        ''' it must expose Connection and be usable as the command's transaction, and the connection
        ''' is then left open for the caller.
        ''' </summary>
        Public Shared Function Carrega(ByRef obj As BOSAPHGestaoUsuarioRegiao, CodUsuarioRegiao As Integer, Optional Trans As Object = Nothing) As Boolean

            Dim oConnection As SqlClient.SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim oException As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bIsOk As Boolean = False

            ' With no transaction a new production connection is fetched. A failure here is thrown
            ' at once, because nothing has been acquired yet that would need releasing.
            If (Trans Is Nothing) Then
                Try
                    oConnection = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    ' The table's singular display name is formatted into the localised
                    ' connection-error text, and the original exception is kept as InnerException.
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), ex)
                End Try
            Else
                ' A command enlisted in a transaction must run on that transaction's own
                ' connection, so the caller's connection is reused rather than opening another.
                oConnection = Trans.Connection
            End If
            Try
                sb = New StringBuilder()
                ' SqlSelect ends with its FROM clause and alias P, so the WHERE can be appended
                ' directly.
                sb.Append(SqlSelect)
                sb.Append("WHERE  COD_USUARIO_REGIAO = @COD_USUARIO_REGIAO ")

                Using oCmd As New SqlCommand(sb.ToString, oConnection)
                    ' The key travels as a command parameter, so its value never becomes part of
                    ' the SQL text.
                    oCmd.Parameters.AddWithValue("@COD_USUARIO_REGIAO", CodUsuarioRegiao)
                    If (Not Trans Is Nothing) Then
                        oCmd.Transaction = Trans
                    End If
                    oDR = oCmd.ExecuteReader
                    ' Only the first row is read. bIsOk stays False when the reader is empty,
                    ' which is how callers tell "not found" apart from an error.
                    If oDR.Read Then
                        bIsOk = True
                        CarregaDR(oDR, obj)
                    End If
                    ' The reader is closed before the command is disposed. An open reader blocks
                    ' further commands on the same connection, which matters when the caller keeps
                    ' using Trans.
                    oDR.Close()
                End Using
            Catch ex As Exception
                ' oDR is still Nothing here when the failure happened before ExecuteReader
                ' returned.
                DBControl.FechaDataReader(oDR)
                ' The error is stored rather than thrown, so the connection release below still
                ' runs. It is rethrown afterwards.
                oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), ex)
            End Try
            'release connection if not within a transaction
            If (Trans Is Nothing) Then DBControl.ReleaseDBConnection(oConnection)
            If Not oException Is Nothing Then Throw oException
            Return bIsOk

        End Function

        ''' <summary>
        ''' Works like Carrega but finds the row by the pair of user and region codes. No return
        ''' type is declared, so the Boolean is returned boxed as Object. Both keys are read with
        ''' .Value inside the Try, so a Nothing key fails there and reaches the caller as the
        ''' wrapped load error.
        ''' </summary>
        Public Shared Function CarregaAK1(ByRef obj As BOSAPHGestaoUsuarioRegiao, CodUsuario As Integer?, CodRegiao As Integer?, Optional Trans As Object = Nothing)
            Dim oConnection As SqlClient.SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim oException As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bIsOk As Boolean = False

            If (Trans Is Nothing) Then
                Try
                    oConnection = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), ex)
                End Try
            Else
                oConnection = Trans.Connection
            End If
            Try
                ' Unlike Carrega, the command is created empty. The parameters are added while the
                ' clauses are appended, and the text and connection are assigned once the
                ' StringBuilder is complete.
                Using oCmd As New SqlClient.SqlCommand
                    sb = New StringBuilder()
                    sb.Append(SqlSelect)
                    sb.Append("WHERE  COD_USUARIO = @COD_USUARIO ")
                    oCmd.Parameters.AddWithValue("@COD_USUARIO", CodUsuario.Value)
                    sb.Append("AND  COD_REGIAO = @COD_REGIAO ")
                    oCmd.Parameters.AddWithValue("@COD_REGIAO", CodRegiao.Value)
                    oCmd.CommandText = sb.ToString
                    oCmd.Connection = oConnection
                    If (Not Trans Is Nothing) Then
                        oCmd.Transaction = Trans
                    End If
                    oDR = oCmd.ExecuteReader
                    If oDR.Read Then
                        bIsOk = True
                        CarregaDR(oDR, obj)
                    End If
                    oDR.Close()
                    ' Clearing oDR after the close leaves nothing stale for FechaDataReader if
                    ' disposing the command then fails.
                    oDR = Nothing
                End Using
            Catch ex As Exception
                DBControl.FechaDataReader(oDR)
                oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), ex)
            End Try
            'release connection if not within a transaction
            If (Trans Is Nothing) Then DBControl.ReleaseDBConnection(oConnection)
            If Not oException Is Nothing Then Throw oException
            Return bIsOk

        End Function


        ''' <summary>
        ''' Fills oList with one item per link row, labelled "user - region" and valued by
        ''' COD_USUARIO_REGIAO. It applies Filtro and leaves out every code listed in
        ''' oExceptionList. Both lists are late-bound and need an Items collection. An nMaxReg of 0
        ''' or less adds no TOP limit.
        ''' </summary>
        Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroSAPHGestaoUsuarioRegiao, oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional Trans As Object = Nothing)

            Dim oConnection As SqlClient.SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim oException As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bWhere As Boolean = False

            If (Trans Is Nothing) Then
                Try
                    oConnection = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), ex)
                End Try
            Else
                oConnection = Trans.Connection
            End If
            Try
                Using oCmd As New SqlClient.SqlCommand
                    sb = New StringBuilder()
                    sb.Append("SELECT	")
                    ' Example: nMaxReg = 20 turns the start of the query into "SELECT TOP 20
                    ' COD_USUARIO_REGIAO, ...".
                    If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                    ' VARCHAR(11) is wide enough for any Int including its sign, such as
                    ' -2147483648. User 12 and region 3 give the label "12 - 3".
                    sb.Append("COD_USUARIO_REGIAO, CAST(COD_USUARIO AS VARCHAR(11)) + ' - ' + CAST(COD_REGIAO AS VARCHAR(11)) ")
                    sb.Append("FROM	GESTAO_USUARIOS_REGIOES AS P ")
                    ' bWhere comes back True when MontaFiltros wrote a WHERE, so the exclusion
                    ' clause knows whether to open with WHERE or AND.
                    MontaFiltros(Filtro, sb, oCmd, bWhere)
                    'se existir ExceptionList, montar um NOT IN com os valores selecionados
                    If Not (oExceptionList Is Nothing) Then
                        ' An empty exception list adds no clause at all, because T-SQL does not
                        ' accept an empty NOT IN ().
                        If oExceptionList.Items.Count > 0 Then
                            If Not bWhere Then
                                sb.Append(" WHERE ")
                                bWhere = True
                            Else
                                sb.Append(" AND ")
                            End If
                            sb.Append(" COD_USUARIO_REGIAO NOT IN ( ")
                            Dim sbExceptionValues As New StringBuilder
                            Dim nExcecao As Integer = 0
                            ' Each excluded value gets its own numbered parameter, so three items
                            ' give "NOT IN ( @EXCECAO0,@EXCECAO1,@EXCECAO2 )". Every entry in
                            ' Items is expected to be a SyleNia.ListItem.
                            For Each oExceptionItem As SyleNia.ListItem In oExceptionList.Items
                                If Not sbExceptionValues.Length = 0 Then sbExceptionValues.Append(",")
                                sbExceptionValues.Append("@EXCECAO" & nExcecao.ToString)
                                oCmd.Parameters.AddWithValue("@EXCECAO" & nExcecao.ToString, oExceptionItem.Value)
                                nExcecao += 1
                            Next
                            sb.Append(sbExceptionValues.ToString)
                            sb.Append(" ) ")
                        End If
                    End If
                    ' ORDER BY 2 sorts by the text label, so codes sort as strings: "10 - 1" comes
                    ' before "2 - 1".
                    sb.Append("ORDER BY 2 ")

                    oCmd.CommandText = sb.ToString
                    oCmd.Connection = oConnection
                    If (Not Trans Is Nothing) Then
                        oCmd.Transaction = Trans
                    End If
                    ' oList is cleared only after ExecuteReader succeeds, so a failing query
                    ' leaves its previous items in place. A failure while rows are being read
                    ' leaves it partly filled.
                    oDR = oCmd.ExecuteReader

                    'fill the list object
                    oList.Items.Clear()
                    While (oDR.Read())
                        ' Column 1 (the label) is passed first and column 0 (the code) second. The
                        ' list-saving methods read items built this way back through Value as
                        ' integer codes.
                        oList.Items.Add(New SyleNia.ListItem(oDR(1), oDR(0)))
                    End While
                    oDR.Close()
                    oDR = Nothing
                End Using
            Catch ex As Exception
                DBControl.FechaDataReader(oDR)
                oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabGESTAO_USUARIOS_REGIOESPlural")), ex)
            End Try
            ' The connection is released only if this method fetched it. A caller's transaction
            ' keeps its connection.
            If (Trans Is Nothing) Then DBControl.ReleaseDBConnection(oConnection)
            If Not oException Is Nothing Then Throw oException

        End Sub

        ''' <summary>
        ''' Returns every row matching Filtro as a new business object, in whatever order the server
        ''' returns them, since no ORDER BY is added. No match yields an empty array, not Nothing.
        ''' </summary>
        Public Shared Function CarregaArray(Filtro As FiltroSAPHGestaoUsuarioRegiao, Optional ByVal nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOSAPHGestaoUsuarioRegiao()

            Dim oConnection As SqlClient.SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim oException As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bWhere As Boolean = False
            Dim ArrayList As New List(Of BOSAPHGestaoUsuarioRegiao)

            If (Trans Is Nothing) Then
                Try
                    oConnection = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), ex)
                End Try
            Else
                oConnection = Trans.Connection
            End If
            Try
                Using oCmd As New SqlClient.SqlCommand
                    sb = New StringBuilder()
                    sb.Append(SqlSelect)
                    If nMaxReg > 0 Then
                        ' Index 7 is just past the "SELECT" and tab that SqlSelect begins with, so
                        ' nMaxReg = 50 gives "SELECT TOP 50 COD_USUARIO ...". Changing how
                        ' SqlSelect starts moves this offset.
                        sb.Insert(7, String.Format("TOP {0} ", nMaxReg.ToString))
                    End If
                    ' bWhere starts False because SqlSelect writes no WHERE, so the first filter
                    ' condition opens with WHERE.
                    MontaFiltros(Filtro, sb, oCmd, bWhere)

                    oCmd.CommandText = sb.ToString
                    oCmd.Connection = oConnection
                    If (Not Trans Is Nothing) Then
                        oCmd.Transaction = Trans
                    End If
                    oDR = oCmd.ExecuteReader

                    While (oDR.Read())
                        ' A fresh object per row is required. Reusing one instance would make
                        ' every array element the same reference, holding the last row.
                        Dim obj As BOSAPHGestaoUsuarioRegiao = New BOSAPHGestaoUsuarioRegiao
                        CarregaDR(oDR, obj)
                        ArrayList.Add(obj)
                    End While
                    oDR.Close()
                    oDR = Nothing
                End Using
            Catch ex As Exception
                DBControl.FechaDataReader(oDR)
                oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabGESTAO_USUARIOS_REGIOESPlural")), ex)
            End Try
            If (Trans Is Nothing) Then DBControl.ReleaseDBConnection(oConnection)
            If Not oException Is Nothing Then Throw oException
            ' The list is turned into an array only after the error check, so a failed load throws
            ' instead of returning partial results.
            Return ArrayList.ToArray
        End Function

        Protected Shared Sub MontaFiltros(Filtro As FiltroSAPHGestaoUsuarioRegiao, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
            If Not (Filtro Is Nothing) Then
                If Filtro.CodUsuario.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_USUARIO = @CodUsuario ")
                    oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
                End If
                If Filtro.CodUsuarioRegiao.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_USUARIO_REGIAO = @CodUsuarioRegiao ")
                    oCmd.Parameters.AddWithValue("@CodUsuarioRegiao", Filtro.CodUsuarioRegiao.Value)
                End If
                If Filtro.CodRegiao.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_REGIAO = @CodRegiao ")
                    oCmd.Parameters.AddWithValue("@CodRegiao", Filtro.CodRegiao.Value)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Builds the column list shared by the single-row and array loads. CarregaDR reads these
        ''' columns back by their aliases, so renaming one breaks that mapping.
        ''' </summary>
        Protected Shared Function SqlSelect() As String
            Dim sb As New Text.StringBuilder
            sb.Append("SELECT	COD_USUARIO ")
            sb.Append("	,COD_USUARIO_REGIAO ")
            sb.Append("	,COD_REGIAO ")
            ' The rowversion is carried as an INT in the business object and compared with
            ' CAST([TSTAMP] AS INT) in Salva's UPDATE check.
            sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
            sb.Append("FROM	GESTAO_USUARIOS_REGIOES P ")

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Copies the four columns by name, so their order in SqlSelect may change but the aliases
        ''' may not. A database NULL becomes Nothing in the matching field. The reader must already
        ''' sit on a row, after a successful Read.
        ''' </summary>
        Protected Shared Sub CarregaDR(oDR As SqlDataReader, ByRef obj As BOSAPHGestaoUsuarioRegiao)
            If Not (oDR.Item("COD_USUARIO") Is DBNull.Value) Then
                obj._CodUsuario = oDR.Item("COD_USUARIO")
            Else
                obj._CodUsuario = Nothing
            End If
            If Not (oDR.Item("COD_USUARIO_REGIAO") Is DBNull.Value) Then
                obj._CodUsuarioRegiao = oDR.Item("COD_USUARIO_REGIAO")
            Else
                obj._CodUsuarioRegiao = Nothing
            End If
            If Not (oDR.Item("COD_REGIAO") Is DBNull.Value) Then
                obj._CodRegiao = oDR.Item("COD_REGIAO")
            Else
                obj._CodRegiao = Nothing
            End If
            If Not (oDR.Item("TSTAMP") Is DBNull.Value) Then
                obj._Tstamp = oDR.Item("TSTAMP")
            Else
                obj._Tstamp = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Inserts obj when _CodUsuarioRegiao has no value and updates it otherwise, then refreshes
        ''' _Tstamp and, for an insert, the new key. Without Trans it runs inside a transaction it
        ''' opens and commits or rolls back itself. With Trans, commit and rollback stay with the
        ''' caller. An update only applies while the stored TSTAMP still equals obj._Tstamp.
        ''' </summary>
        Public Shared Sub Salva(ByRef obj As BOSAPHGestaoUsuarioRegiao, Optional Trans As Object = Nothing)
            Dim bWasNull As Boolean
            Dim oConnection As SqlClient.SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim oException As ApplicationException = Nothing
            Dim bIsInTransaction As Boolean

            If (Trans Is Nothing) Then
                bIsInTransaction = False
                Try
                    oConnection = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), ex)
                End Try
            Else
                bIsInTransaction = True
                oConnection = Trans.Connection
            End If
            Try
                ' The private transaction makes the write and the follow-up TSTAMP and identity
                ' reads commit or roll back together.
                If (Not bIsInTransaction) Then Trans = oConnection.BeginTransaction
                Using oCmd As New SqlClient.SqlCommand
                    oCmd.Connection = oConnection
                    oCmd.Transaction = Trans
                    sb = New StringBuilder
                    With oCmd
                        ' A missing key marks a new row. bWasNull lets the Finally block clear the
                        ' key again if anything after this point fails.
                        If Not obj._CodUsuarioRegiao.HasValue Then
                            'INSERT
                            bWasNull = True
                            sb.Append("INSERT INTO GESTAO_USUARIOS_REGIOES( ")
                            sb.Append("	COD_USUARIO ")
                            sb.Append("	,COD_REGIAO ")
                            sb.Append(") VALUES ( ")
                            sb.Append("	@COD_USUARIO ")
                            sb.Append("	,@COD_REGIAO ")
                            sb.Append(") ")
                        Else
                            'UPDATE
                            sb.Append("UPDATE GESTAO_USUARIOS_REGIOES SET ")
                            sb.Append("	COD_USUARIO = @COD_USUARIO ")
                            sb.Append("	,COD_REGIAO = @COD_REGIAO ")
                            sb.Append("WHERE	COD_USUARIO_REGIAO = @COD_USUARIO_REGIAO ")
                            .Parameters.AddWithValue("@COD_USUARIO_REGIAO", obj._CodUsuarioRegiao.Value)
                            ' Example: an object loaded with _Tstamp 1077 updates only while
                            ' CAST([TSTAMP] AS INT) is still 1077. If the row changed in between,
                            ' the update affects zero rows.
                            sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                            .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                        End If
                        ' For a missing code an Int parameter is created explicitly and then set
                        ' to DBNull.Value, so the column receives NULL.
                        If obj._CodUsuario.HasValue Then
                            .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
                        Else
                            .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
                            .Parameters.Item("@COD_USUARIO").Value = DBNull.Value
                        End If
                        If obj._CodRegiao.HasValue Then
                            .Parameters.AddWithValue("@COD_REGIAO", obj._CodRegiao.Value)
                        Else
                            .Parameters.Add("@COD_REGIAO", SqlDbType.Int)
                            .Parameters.Item("@COD_REGIAO").Value = DBNull.Value
                        End If


                        .CommandText = sb.ToString
                        ' Zero affected rows on the update path means no row had both this key and
                        ' this TSTAMP. It is reported with the localised changed-data message.
                        If .ExecuteNonQuery() = 0 Then
                            oException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")))
                            If (Not bIsInTransaction) Then
                                Trans.Rollback()
                                Trans.Dispose()
                                Trans = Nothing
                            End If
                            ' Exit Try skips the remaining steps but still runs Finally, which
                            ' clears an insert's key and releases the connection. The stored
                            ' exception is thrown after the Try block.
                            Exit Try
                        End If
                        ' An update finds its row by key. An insert has no key yet, so the row
                        ' just inserted is found through @@IDENTITY. Storing the new timestamp
                        ' keeps the next update's concurrency check valid.
                        .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM GESTAO_USUARIOS_REGIOES WHERE COD_USUARIO_REGIAO = " & If(obj._CodUsuarioRegiao.HasValue, "@COD_USUARIO_REGIAO", "@@IDENTITY")
                        obj._Tstamp = CInt(.ExecuteScalar)

                    End With
                    ' Only an insert reads back the generated key. The old parameters are cleared
                    ' because the new text uses none.
                    If bWasNull Then
                        'carrega _ID
                        oCmd.Parameters.Clear()
                        oCmd.CommandText = "SELECT @@IDENTITY"
                        obj._CodUsuarioRegiao = CInt(oCmd.ExecuteScalar)
                    End If
                End Using
                ' Only a transaction opened here is committed and disposed. A caller's Trans is
                ' left open for it to finish.
                If (Not bIsInTransaction) Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch exSQL As SqlException
                ' Either duplicate-key error number becomes the "already registered" message,
                ' which names the user and region columns as values that may not repeat. Every
                ' other SQL error gets the generic save message.
                If exSQL.Number = SQL_CHAVE_DUPLICADA Or exSQL.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                    'unique constraint error
                    oException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular"), String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmHospitaisRegioesColCOD_USUARIO"), ML.Valor("frmHospitaisRegioesColCOD_REGIAO"))), exSQL)
                Else
                    oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), exSQL)
                End If
                If (Not bIsInTransaction) AndAlso Trans IsNot Nothing Then
                    ' A SqlTransaction whose Connection is Nothing has already been committed or
                    ' rolled back, so Rollback is skipped to avoid a second error.
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                ' Throwing here still runs Finally first, so the key reset and connection release
                ' happen before the caller sees the error.
                Throw oException
            Catch ex As Exception
                oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), ex)
                If (Not bIsInTransaction) AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                Throw oException
            Finally
                ' A failed insert must not leave obj holding a key. Otherwise the next Salva would
                ' take the UPDATE path for a row that was never committed.
                If bWasNull AndAlso oException IsNot Nothing Then obj._CodUsuarioRegiao = Nothing
                'release connection if not within a transaction
                If (Not bIsInTransaction) Then DBControl.ReleaseDBConnection(oConnection)
            End Try
            If Not oException Is Nothing Then Throw oException
        End Sub

        ''' <summary>
        ''' Deletes the row with obj's primary key. A missing key fails on .Value inside the Try and
        ''' is wrapped as a removal error. The affected-row count is not checked, so deleting a row
        ''' that is already gone completes without error. Transaction handling matches Salva.
        ''' </summary>
        Public Shared Sub Remove(ByRef obj As BOSAPHGestaoUsuarioRegiao, Optional Trans As Object = Nothing)
            Dim oConnection As SqlClient.SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim oException As ApplicationException = Nothing
            Dim bIsInTransaction As Boolean

            If (Trans Is Nothing) Then
                bIsInTransaction = False
                Try
                    oConnection = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), ex)
                End Try
            Else
                bIsInTransaction = True
                oConnection = Trans.Connection
            End If
            Try
                If Not bIsInTransaction Then Trans = oConnection.BeginTransaction
                Using oCmd As New SqlClient.SqlCommand
                    oCmd.Connection = oConnection
                    oCmd.Transaction = Trans
                    With oCmd
                        sb = New StringBuilder
                        sb.Append("DELETE FROM GESTAO_USUARIOS_REGIOES ")
                        sb.Append("WHERE	COD_USUARIO_REGIAO = @COD_USUARIO_REGIAO ")
                        .Parameters.AddWithValue("@COD_USUARIO_REGIAO", obj._CodUsuarioRegiao.Value)
                        .CommandText = sb.ToString
                        .ExecuteNonQuery()
                    End With
                End Using
                If Not bIsInTransaction Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch exSQL As SqlException
                ' Only the dependency error number gets its own message. Other SQL errors and
                ' non-SQL errors both get the generic removal message.
                If exSQL.Number = SQL_POSSUI_DEPENDENCIAS Then
                    'foreign key constraint error
                    oException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), exSQL)
                Else
                    oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), exSQL)
                End If
                If Not bIsInTransaction AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex As Exception
                oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), ex)
                If Not bIsInTransaction AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            End Try
            ' With no Finally block here, the connection is released before the stored error is
            ' thrown, just as in the load methods.
            If Not bIsInTransaction Then DBControl.ReleaseDBConnection(oConnection)
            If Not oException Is Nothing Then Throw oException
        End Sub

        ''' <summary>
        ''' Deletes every row matched by MontaFiltros in a single statement. If filtro is Nothing or
        ''' has no value set, no WHERE is written and every row in the table is deleted.
        ''' </summary>
        Public Shared Sub Remove(filtro As FiltroSAPHGestaoUsuarioRegiao, Optional Trans As Object = Nothing)
            Dim oConnection As SqlClient.SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim oException As ApplicationException = Nothing
            Dim bIsInTransaction As Boolean

            If (Trans Is Nothing) Then
                bIsInTransaction = False
                Try
                    oConnection = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), ex)
                End Try
            Else
                bIsInTransaction = True
                oConnection = Trans.Connection
            End If
            Try
                If Not bIsInTransaction Then Trans = oConnection.BeginTransaction
                Using oCmd As New SqlClient.SqlCommand
                    Dim bWhere As Boolean = False

                    oCmd.Connection = oConnection
                    oCmd.Transaction = Trans
                    With oCmd
                        sb = New StringBuilder
                        ' The "DELETE P FROM ... AS P" form gives the table the alias that
                        ' MontaFiltros' P-qualified conditions refer to.
                        sb.Append("DELETE P FROM GESTAO_USUARIOS_REGIOES AS P ")
                        MontaFiltros(filtro, sb, oCmd, bWhere)
                        .CommandText = sb.ToString
                        .ExecuteNonQuery()
                    End With
                End Using
                If Not bIsInTransaction Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch exSQL As SqlException
                ' The dependency check and rollback follow the single-row Remove, so a caller sees
                ' the same messages from either overload.
                If exSQL.Number = SQL_POSSUI_DEPENDENCIAS Then
                    'foreign key constraint error
                    oException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), exSQL)
                Else
                    oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), exSQL)
                End If
                If Not bIsInTransaction AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex As Exception
                oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), ex)
                If Not bIsInTransaction AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            End Try
            If Not bIsInTransaction Then DBControl.ReleaseDBConnection(oConnection)
            If Not oException Is Nothing Then Throw oException
        End Sub

        ''' <summary>
        ''' Fills oList with regions from REGIOES, labelled by NOME and valued by COD_REGIAO. With
        ''' Dentro True it lists the regions linked to CodUsuario; with Dentro False, those not
        ''' linked to it. Filtro's conditions are added against alias P, which here means REGIOES.
        ''' </summary>
        Public Shared Sub CarregaListaFKCodUsuario(oList As Object, CodUsuario As Integer?, Dentro As Boolean, Filtro As FiltroSAPHGestaoUsuarioRegiao, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing)

            Dim oConnection As SqlClient.SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim oException As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bWhere As Boolean = False

            If (Trans Is Nothing) Then
                Try
                    oConnection = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), ex)
                End Try
            Else
                oConnection = Trans.Connection
            End If
            Try
                Using oCmd As New SqlClient.SqlCommand
                    'compor SQL
                    sb = New StringBuilder()
                    sb.Append("SELECT	")
                    If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                    sb.Append("P.COD_REGIAO, P.NOME ")
                    sb.Append("FROM	REGIOES P ")
                    ' The linked case joins now and adds its user condition after the filters. The
                    ' unlinked case writes its WHERE up front and sets bWhere, so MontaFiltros
                    ' continues with AND.
                    If Dentro Then
                        'busca somente itens dentro do N:N (itens associados)
                        sb.Append(" INNER JOIN GESTAO_USUARIOS_REGIOES F ")
                        sb.Append("   ON P.COD_REGIAO = F.COD_REGIAO ")
                    Else
                        'busca somente itens fora do N:N (itens não associados)
                        sb.Append(" WHERE ")
                        ' Example: if user 7 is linked to regions 1 and 4, every other region is
                        ' listed. A user with no links gets every region, because the subquery is
                        ' empty.
                        sb.Append("  P.COD_REGIAO NOT IN ( ")
                        sb.Append("     SELECT  COD_REGIAO ")
                        sb.Append("     FROM    GESTAO_USUARIOS_REGIOES ")
                        sb.Append("     WHERE   COD_USUARIO = @CodUsuario ")
                        sb.Append(" ) ")
                        oCmd.Parameters.AddWithValue("@CodUsuario", CodUsuario)
                        ' Setting bWhere here makes MontaFiltros continue with AND after the NOT
                        ' IN clause.
                        bWhere = True
                    End If
                    'filter
                    MontaFiltros(Filtro, sb, oCmd, bWhere)
                    If Dentro Then
                        'busca somente itens dentro do N:N (itens associados)
                        If Not bWhere Then
                            sb.Append(" WHERE ")
                            bWhere = True
                        Else
                            sb.Append(" AND ")
                        End If
                        ' In the linked case the join plus this condition keeps exactly the user's
                        ' regions. For user 7 above, that is regions 1 and 4.
                        sb.Append("	F.COD_USUARIO = @CodUsuario ")
                        oCmd.Parameters.AddWithValue("@CodUsuario", CodUsuario)
                    End If
                    ' ORDER BY 2 sorts the regions by NOME.
                    sb.Append("ORDER BY 2 ")
                    oCmd.CommandText = sb.ToString
                    oCmd.Connection = oConnection
                    If (Not Trans Is Nothing) Then
                        oCmd.Transaction = Trans
                    End If
                    oDR = oCmd.ExecuteReader
                    'fill the list object
                    oList.Items.Clear()
                    While (oDR.Read())
                        oList.Items.Add(New SyleNia.ListItem(oDR(1), oDR(0)))
                    End While
                    oDR.Close()
                    oDR = Nothing
                End Using
            Catch ex As Exception
                DBControl.FechaDataReader(oDR)
                oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabGESTAO_USUARIOS_REGIOESPlural")), ex)
            End Try
            If (Trans Is Nothing) Then DBControl.ReleaseDBConnection(oConnection)
            If Not oException Is Nothing Then Throw oException

        End Sub

        ''' <summary>
        ''' Mirror of CarregaListaFKCodUsuario for one region. It lists users from USUARIOS,
        ''' labelled by NOME and valued by COD_USUARIO, either linked to CodRegiao (Dentro True) or
        ''' not linked to it.
        ''' </summary>
        Public Shared Sub CarregaListaFKCodRegiao(oList As Object, CodRegiao As Integer?, Dentro As Boolean, Filtro As FiltroSAPHGestaoUsuarioRegiao, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing)

            Dim oConnection As SqlClient.SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim oException As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bWhere As Boolean = False

            If (Trans Is Nothing) Then
                Try
                    oConnection = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), ex)
                End Try
            Else
                oConnection = Trans.Connection
            End If
            Try
                Using oCmd As New SqlClient.SqlCommand
                    'compor SQL
                    sb = New StringBuilder()
                    sb.Append("SELECT	")
                    If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                    sb.Append("P.COD_USUARIO, P.NOME ")
                    sb.Append("FROM	USUARIOS P ")
                    If Dentro Then
                        'busca somente itens dentro do N:N (itens associados)
                        sb.Append(" INNER JOIN GESTAO_USUARIOS_REGIOES F ")
                        sb.Append("   ON P.COD_USUARIO = F.COD_USUARIO ")
                    Else
                        'busca somente itens fora do N:N (itens não associados)
                        sb.Append(" WHERE ")
                        sb.Append("  P.COD_USUARIO NOT IN ( ")
                        sb.Append("     SELECT  COD_USUARIO ")
                        sb.Append("     FROM    GESTAO_USUARIOS_REGIOES ")
                        sb.Append("     WHERE   COD_REGIAO = @CodRegiao ")
                        sb.Append(" ) ")
                        ' In the unlinked case the parameter is added together with the subquery
                        ' that uses it, and bWhere is set so later conditions join with AND.
                        oCmd.Parameters.AddWithValue("@CodRegiao", CodRegiao)
                        bWhere = True
                    End If
                    'filter
                    MontaFiltros(Filtro, sb, oCmd, bWhere)
                    If Dentro Then
                        'busca somente itens dentro do N:N (itens associados)
                        If Not bWhere Then
                            sb.Append(" WHERE ")
                            bWhere = True
                        Else
                            sb.Append(" AND ")
                        End If
                        ' In the linked case the region condition comes after any filters, opening
                        ' with WHERE only if MontaFiltros wrote none.
                        sb.Append("	F.COD_REGIAO = @CodRegiao ")
                        oCmd.Parameters.AddWithValue("@CodRegiao", CodRegiao)
                    End If
                    sb.Append("ORDER BY 2 ")
                    oCmd.CommandText = sb.ToString
                    oCmd.Connection = oConnection
                    If (Not Trans Is Nothing) Then
                        oCmd.Transaction = Trans
                    End If
                    oDR = oCmd.ExecuteReader
                    'fill the list object
                    oList.Items.Clear()
                    While (oDR.Read())
                        oList.Items.Add(New SyleNia.ListItem(oDR(1), oDR(0)))
                    End While
                    oDR.Close()
                    oDR = Nothing
                End Using
            Catch ex As Exception
                DBControl.FechaDataReader(oDR)
                oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabGESTAO_USUARIOS_REGIOESPlural")), ex)
            End Try
            If (Trans Is Nothing) Then DBControl.ReleaseDBConnection(oConnection)
            If Not oException Is Nothing Then Throw oException

        End Sub

        ''' <summary>
        ''' Makes the user's region links equal the codes in oList. Inside one transaction it owns,
        ''' it loads the current links, sorts both code sets and walks them like a merge: it creates
        ''' links for new codes, removes links for dropped codes and leaves shared ones alone.
        ''' Everything commits or rolls back together. If any link was removed,
        ''' DeslogaTodosDispositivosUsuario is called for the user in the same transaction.
        ''' </summary>
        Public Shared Sub SalvaListaCodUsuario(oList As Object, CodUsuario As Integer?)

            Dim oConnection As SqlClient.SqlConnection = Nothing
            Dim oException As ApplicationException = Nothing
            Dim olist_son As New SyleNia.TListBox
            Dim oTransaction As SqlClient.SqlTransaction = Nothing
            Dim AL As Collections.ArrayList
            Dim oItem As SyleNia.ListItem
            Dim aValuesA(), aValuesB() As Integer
            Dim nIndexA As Integer = 0
            Dim nIndexB As Integer = 0
            Dim bFound As Boolean = False
            Dim obj As BOSAPHGestaoUsuarioRegiao
            Dim bRemovouRegiao As Boolean = False

            Try
                oConnection = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), ex)
            End Try
            Try
                'inicia e salva
                oTransaction = oConnection.BeginTransaction

                'carrega a lista original
                CarregaListaFKCodUsuario(olist_son, CodUsuario, True, Nothing, 0, oTransaction)

                'lista atual
                AL = New Collections.ArrayList

                ' aValuesA gets the currently linked region codes, read inside the same
                ' transaction through CarregaListaFKCodUsuario with Dentro True and no filter.
                For Each oItem In olist_son.Items
                    AL.Add(CInt(oItem.Value))
                Next
                AL.Sort()
                aValuesA = AL.ToArray(GetType(Integer))

                'lista nova
                AL = New Collections.ArrayList
                ' aValuesB gets the requested codes from oList. The merge below depends on both
                ' arrays being sorted ascending.
                For Each oItem In oList.Items
                    AL.Add(CInt(oItem.Value))
                Next
                AL.Sort()
                aValuesB = AL.ToArray(GetType(Integer))

                'remove os que não existem lista A
                While nIndexA < aValuesB.Length
                    ' Worked example: current A = {2,5,7}, new B = {3,5,9}. For 3, A's 2 is
                    ' smaller, so 2 is removed; then 3 < 5 stops the inner loop and 3 is created.
                    ' For 5 the codes match and nothing changes. For 9, 7 is smaller and removed,
                    ' A runs out, and 9 is created.
                    bFound = False
                    While Not bFound And nIndexB < aValuesA.Length
                        ' Exit While leaves nIndexB where it is, so the same current code is
                        ' compared again with the next new code.
                        If aValuesB(nIndexA) < aValuesA(nIndexB) Then
                            'aValue < nValue, o item não existe e deve ser criado na próxima iteração
                            Exit While
                        ElseIf aValuesB(nIndexA) = aValuesA(nIndexB) Then
                            'item existe, não precisa remover
                            bFound = True
                        Else
                            'item existe assim mesmo?
                            obj = New BOSAPHGestaoUsuarioRegiao
                            ' A current code smaller than the new one is absent from the new list.
                            ' Its row is looked up by user and region to obtain the key, then
                            ' removed, and the flag records that a region was taken away.
                            If obj.CarregaAK1(CodUsuario, aValuesA(nIndexB), oTransaction) Then
                                bRemovouRegiao = True
                                'retira 
                                obj.Remove(oTransaction)
                            End If
                        End If
                        ' nIndexB also advances after a match, so a matched current code is never
                        ' compared again.
                        nIndexB += 1
                    End While

                    If Not bFound Then
                        'cria
                        obj = New BOSAPHGestaoUsuarioRegiao
                        obj.CodUsuario = CodUsuario
                        obj.CodRegiao = aValuesB(nIndexA)
                        ' The new link has no key, so Salva takes its insert path within
                        ' oTransaction.
                        obj.Salva(oTransaction)
                    End If
                    nIndexA += 1
                End While

                'remove o resto
                While nIndexB < aValuesA.Length
                    ' Current codes larger than every new code are left over after the merge, and
                    ' each one still found is removed.
                    obj = New BOSAPHGestaoUsuarioRegiao
                    If obj.CarregaAK1(CodUsuario, aValuesA(nIndexB), oTransaction) Then
                        bRemovouRegiao = True
                        obj.Remove(oTransaction)
                    End If
                    nIndexB += 1
                End While

                'Desloga o usuário se removeu alguma região
                If (bRemovouRegiao) Then
                    ' Only removals trigger this call. A save that only adds regions leaves it
                    ' out.
                    DBSAPHGestaoAcesso.DeslogaTodosDispositivosUsuario(CodUsuario.Value, Nothing, oTransaction)
                End If

                ' Nothing is committed until every insert, removal and the call above have
                ' succeeded.
                oTransaction.Commit()
            Catch ex As Exception
                oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaM"), ML.Valor("TabGESTAO_USUARIOS_REGIOESPlural")), ex)
                If Not (oTransaction Is Nothing) Then
                    If oTransaction.Connection IsNot Nothing Then oTransaction.Rollback()
                    oTransaction.Dispose()
                    oTransaction = Nothing
                End If
            Finally
                ' The connection is released here on both success and failure, because this method
                ' always fetched it itself.
                DBControl.ReleaseDBConnection(oConnection)
            End Try
            If Not oException Is Nothing Then Throw oException
        End Sub

        ''' <summary>
        ''' Mirror of SalvaListaCodUsuario for one region and a list of user codes, using the same
        ''' sorted merge. It creates and removes links but makes no extra call when users are
        ''' removed.
        ''' </summary>
        Public Shared Sub SalvaListaCodRegiao(oList As Object, CodRegiao As Integer?)

            Dim oConnection As SqlClient.SqlConnection = Nothing
            Dim oException As ApplicationException = Nothing
            Dim olist_son As New Windows.Forms.ListBox
            Dim oTransaction As SqlClient.SqlTransaction = Nothing
            Dim AL As Collections.ArrayList
            Dim oItem As SyleNia.ListItem
            Dim aValuesA(), aValuesB() As Integer
            Dim nIndexA As Integer = 0
            Dim nIndexB As Integer = 0
            Dim bFound As Boolean = False
            Dim obj As BOSAPHGestaoUsuarioRegiao

            Try
                oConnection = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_REGIOESSingular")), ex)
            End Try
            Try
                'inicia e salva
                oTransaction = oConnection.BeginTransaction

                'carrega a lista original
                CarregaListaFKCodRegiao(olist_son, CodRegiao, True, Nothing, 0, oTransaction)

                'lista atual
                AL = New Collections.ArrayList

                For Each oItem In olist_son.Items
                    AL.Add(CInt(oItem.Value))
                Next
                AL.Sort()
                aValuesA = AL.ToArray(GetType(Integer))

                'lista nova
                AL = New Collections.ArrayList
                For Each oItem In oList.Items
                    AL.Add(CInt(oItem.Value))
                Next
                AL.Sort()
                aValuesB = AL.ToArray(GetType(Integer))

                'remove os que não existem lista A
                While nIndexA < aValuesB.Length
                    bFound = False
                    While Not bFound And nIndexB < aValuesA.Length
                        If aValuesB(nIndexA) < aValuesA(nIndexB) Then
                            'aValue < nValue, o item não existe e deve ser criado na próxima iteração
                            Exit While
                        ElseIf aValuesB(nIndexA) = aValuesA(nIndexB) Then
                            'item existe, não precisa remover
                            bFound = True
                        Else
                            'item existe assim mesmo?
                            obj = New BOSAPHGestaoUsuarioRegiao
                            ' Here the user code comes from the current list and the region is
                            ' fixed, the reverse argument order of the user-based version.
                            If obj.CarregaAK1(aValuesA(nIndexB), CodRegiao, oTransaction) Then
                                'retira 
                                obj.Remove(oTransaction)
                            End If
                        End If
                        nIndexB += 1
                    End While

                    If Not bFound Then
                        'cria
                        obj = New BOSAPHGestaoUsuarioRegiao
                        obj.CodRegiao = CodRegiao
                        obj.CodUsuario = aValuesB(nIndexA)
                        ' As in the user-based version, a link without a key is inserted through
                        ' Salva on the shared transaction.
                        obj.Salva(oTransaction)
                    End If
                    nIndexA += 1
                End While

                'remove o resto
                While nIndexB < aValuesA.Length
                    obj = New BOSAPHGestaoUsuarioRegiao
                    ' Leftover current users, all greater than the largest requested code, are
                    ' removed one by one after their keys are looked up.
                    If obj.CarregaAK1(aValuesA(nIndexB), CodRegiao, oTransaction) Then
                        obj.Remove(oTransaction)
                    End If
                    nIndexB += 1
                End While

                ' A single commit covers every change, so a failure anywhere above rolls all of
                ' them back.
                oTransaction.Commit()
            Catch ex As Exception
                oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaM"), ML.Valor("TabGESTAO_USUARIOS_REGIOESPlural")), ex)
                If Not (oTransaction Is Nothing) Then
                    If oTransaction.Connection IsNot Nothing Then oTransaction.Rollback()
                    oTransaction.Dispose()
                    oTransaction = Nothing
                End If
            Finally
                DBControl.ReleaseDBConnection(oConnection)
            End Try
            If Not oException Is Nothing Then Throw oException
        End Sub

    End Class

End Namespace
