' Reads and writes rows of the USUARIOS_PERFIS table, where each row links a COD_USUARIO to a
' COD_PERFIL under its own COD_USUARIO_PERFIL code. It fills BOUsuarioPerfil objects or list
' controls from those rows. Every public method uses the same connection rule: with no Trans it
' opens its own connection and releases it at the end, and otherwise it borrows Trans.Connection
' and leaves that connection's lifetime to the caller. The readers share SqlSelect for the column
' list, CarregaDR to copy a row into an object and MontaFiltros to append WHERE/AND conditions.
' SalvaListaCodUsuario and SalvaListaCodPerfil open one transaction and pass it to
' BOUsuarioPerfil's CarregaAK1, Salva and Remove, so a whole list sync commits or rolls back
' together.
Imports EVTADOR.SAPHGestao
Imports System.Windows.Forms
Imports SyleNia
Imports TeldeRex

''' <summary>
''' All members are Shared and the class keeps no state of its own, so each call carries its own
''' connection or transaction.
''' </summary>
Public Class DBUsuarioPerfil

    ''' <summary>
    ''' Loads the row whose COD_USUARIO_PERFIL equals CodUsuarioPerfil into obj and returns True.
    ''' When no row matches it returns False and leaves obj untouched. A query error is held in oAE
    ''' and thrown only after an owned connection has been released.
    ''' </summary>
    Public Shared Function Carrega( _
            ByRef obj As BOUsuarioPerfil, _
            ByVal CodUsuarioPerfil As Integer, _
            Optional ByVal Trans As Object = Nothing _
            ) As Boolean

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSql As Text.StringBuilder
        Dim oAE As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim ret As Boolean = False

        ' Trans is typed Object and used late-bound. When it is supplied, its connection is reused
        ' instead of opening a new one.
        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                ' A failure to connect is thrown at once, because nothing has been opened yet that
                ' would need releasing.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOS_PERFISSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            sSql = New Text.StringBuilder
            ' SqlSelect ends with "FROM USUARIOS_PERFIS P " and a trailing space, so the WHERE
            ' appended next follows it directly.
            sSql.Append(SqlSelect())
            sSql.Append("WHERE  COD_USUARIO_PERFIL = @COD_USUARIO_PERFIL ")

            Using oCmd As New SqlClient.SqlCommand(sSql.ToString, oConn)

                oCmd.Parameters.AddWithValue("@COD_USUARIO_PERFIL", CodUsuarioPerfil)

                ' SqlClient refuses to run a command on a connection with a pending local
                ' transaction unless the command's Transaction is set to it.
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader()

                ' Only the first row is read, since COD_USUARIO_PERFIL is treated as a single-row
                ' key.
                If oDR.Read Then
                    ret = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using

        Catch ex As Exception
            ' FechaDataReader is given the reader, which is still Nothing when the failure
            ' happened before ExecuteReader.
            FechaDataReader(oDR)
            oAE = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabUSUARIOS_PERFISSingular")), ex)
        End Try

        ' Only a connection this method opened is released; a borrowed one stays open for the
        ' caller's transaction.
        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If

        If Not oAE Is Nothing Then
            Throw oAE
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Loads the row for the pair (CodUsuario, CodPerfil) into obj. The function is declared As
    ''' Object but returns the Boolean ret, True when the row is found. Both nullable arguments must
    ''' have values, because .Value on an empty Integer? throws and the Catch wraps that as a load
    ''' error.
    ''' </summary>
    Public Shared Function CarregaAK1( _
            ByRef obj As BOUsuarioPerfil, _
            ByVal CodUsuario As Integer?, _
            ByVal CodPerfil As Integer?, _
            Optional ByVal Trans As Object = Nothing) As Object

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSql As Text.StringBuilder
        Dim oAE As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim ret As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOS_PERFISSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlClient.SqlCommand
                sSql = New Text.StringBuilder
                sSql.Append(SqlSelect())

                sSql.Append("WHERE  COD_USUARIO = @COD_USUARIO ")
                ' Parameters can be added before the text exists, because CommandText is only
                ' assigned once the whole statement is built.
                oCmd.Parameters.AddWithValue("@COD_USUARIO", CodUsuario.Value)
                sSql.Append("AND  COD_PERFIL = @COD_PERFIL ")
                oCmd.Parameters.AddWithValue("@COD_PERFIL", CodPerfil.Value)

                oCmd.CommandText = sSql.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader()

                If oDR.Read Then
                    ret = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing oDR after Close means the Catch finds Nothing if anything fails from
                ' here on.
                oDR = Nothing
            End Using

        Catch ex As Exception
            FechaDataReader(oDR)
            oAE = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabUSUARIOS_PERFISSingular")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If

        If Not oAE Is Nothing Then
            Throw oAE
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Fills oList.Items with one ListItem per row, taking the text "COD_USUARIO,COD_PERFIL" and
    ''' COD_USUARIO_PERFIL as the other argument. Rows are filtered by Filtro, and any code listed
    ''' in oExceptionList is skipped. Both lists are late-bound: any object with an Items collection
    ''' works, and oExceptionList's items are read as ListItem. An nMaxReg of zero or less means no
    ''' row limit.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
            Filtro As FiltroUsuarioPerfil, _
            oExceptionList As Object, _
            Optional ByVal nMaxReg As Integer = 0, _
            Optional ByVal Trans As Object = Nothing _
            )

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSql As Text.StringBuilder
        Dim oAE As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOS_PERFISSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand

                sSql = New Text.StringBuilder
                sSql.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then
                    ' TOP has to come straight after SELECT and before the column list, so it is
                    ' written before the columns are appended.
                    sSql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' Both integer codes are cast to VARCHAR(11), which is wide enough for any INT
                ' including its sign, and joined with a comma. User 12 with profile 3 gives
                ' "12,3".
                sSql.Append("COD_USUARIO_PERFIL, CAST(COD_USUARIO AS VARCHAR(11)) + ',' + CAST(COD_PERFIL AS VARCHAR(11)) ")
                ' The alias P matches the P. prefix that MontaFiltros writes on every condition.
                sSql.Append("FROM" & vbTab & "USUARIOS_PERFIS AS P ")
                ' bWhere is passed ByRef so MontaFiltros can report whether it already wrote
                ' WHERE; the exclusion clause then starts with AND.
                MontaFiltros(Filtro, sSql, oCmd, bWhere)
                ' A missing or empty exception list adds no clause, so an empty "NOT IN ( )" is
                ' never produced.
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then

                    If Not bWhere Then
                        sSql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sSql.Append(" AND ")
                    End If

                    sSql.Append(" COD_USUARIO_PERFIL NOT IN ( ")
                    Dim sExc As New System.Text.StringBuilder
                    Dim nExc As Integer = 0
                    ' Each excluded value gets its own parameter, so values are never spliced into
                    ' the SQL text. Three items give "NOT IN ( @EXC0,@EXC1,@EXC2 )".
                    For Each i As ListItem In oExceptionList.Items
                        If sExc.Length > 0 Then sExc.Append(",")
                        sExc.Append("@EXC" & nExc.ToString)
                        oCmd.Parameters.AddWithValue("@EXC" & nExc.ToString, i.Value)
                        nExc += 1
                    Next
                    sSql.Append(sExc.ToString())
                    sSql.Append(" ) ")

                End If
                ' ORDER BY 2 sorts by the "user,profile" text, which is a string sort, so "10,1"
                ' comes before "2,1".
                sSql.Append("ORDER BY 2 ")

                oCmd.CommandText = sSql.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader()

                ' The list is cleared only after ExecuteReader succeeds, so a failure while
                ' building or running the query leaves the old items in place.
                oList.Items.Clear()

                Do While oDR.Read()
                    ' The ListItem takes column 1 (the text) first and the code in column 0
                    ' second. The SalvaLista methods later read Value back as that integer code.
                    oList.Items.Add(New ListItem(oDR(1), oDR(0)))
                Loop
                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            FechaDataReader(oDR)
            oAE = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabUSUARIOS_PERFISPlural")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If

        If Not oAE Is Nothing Then
            Throw oAE
        End If

    End Sub

    ''' <summary>
    ''' Returns one BOUsuarioPerfil per row that matches Filtro, up to nMaxReg rows when nMaxReg is
    ''' positive. A Nothing Filtro selects every row, and no match gives an empty array rather than
    ''' Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroUsuarioPerfil, _
            Optional ByVal nMaxReg As Integer = 0, _
            Optional ByVal Trans As Object = Nothing _
            ) As BOUsuarioPerfil()

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSql As Text.StringBuilder
        Dim oAE As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim itens As New List(Of BOUsuarioPerfil)

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOS_PERFISSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand

                sSql = New Text.StringBuilder
                sSql.Append(SqlSelect())
                If nMaxReg > 0 Then
                    ' Index 7 is just past the "SELECT" and tab that SqlSelect starts with. For
                    ' nMaxReg = 5, "SELECT\tCOD_USUARIO" becomes "SELECT\tTOP 5 COD_USUARIO", so
                    ' this depends on that prefix staying exactly as it is.
                    sSql.Insert(7, String.Format("TOP {0} ", nMaxReg.ToString))
                End If
                ' There is no ORDER BY here, so the server decides both the row order and which
                ' rows TOP keeps.
                MontaFiltros(Filtro, sSql, oCmd, bWhere)

                oCmd.CommandText = sSql.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader()

                Do While oDR.Read()
                    Dim o As New BOUsuarioPerfil
                    CarregaDR(oDR, o)
                    itens.Add(o)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            FechaDataReader(oDR)
            oAE = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabUSUARIOS_PERFISPlural")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If

        If Not oAE Is Nothing Then
            Throw oAE
        End If

        Return itens.ToArray

    End Function

    ''' <summary>
    ''' Appends one condition for each filled field of Filtro, in the fixed order CodUsuario,
    ''' CodUsuarioPerfil, CodPerfil, TipoDireito, and adds the matching parameter to oCmd. The first
    ''' condition starts with WHERE unless bWhere is already True; the rest start with AND. A
    ''' Nothing Filtro or an unset field adds nothing and leaves bWhere unchanged. Every condition
    ''' uses alias P, so callers must name their main table P.
    ''' </summary>
    Protected Shared Sub MontaFiltros(Filtro As FiltroUsuarioPerfil, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

        If Not Filtro Is Nothing Then
            If Filtro.CodUsuario.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_USUARIO = @CodUsuario ")
                oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
            End If
            If Filtro.CodUsuarioPerfil.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_USUARIO_PERFIL = @CodUsuarioPerfil ")
                oCmd.Parameters.AddWithValue("@CodUsuarioPerfil", Filtro.CodUsuarioPerfil.Value)
            End If
            If Filtro.CodPerfil.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_PERFIL = @CodPerfil ")
                oCmd.Parameters.AddWithValue("@CodPerfil", Filtro.CodPerfil.Value)
            End If
            If Filtro.TipoDireito.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' TipoDireito is checked through PERFIS, so only rows whose COD_PERFIL belongs to
                ' a profile of that TIPO_DIREITO pass.
                sb.Append(vbTab & "P.COD_PERFIL IN (SELECT COD_PERFIL FROM PERFIS X WHERE X.TIPO_DIREITO = @TipoDireito) ")
                oCmd.Parameters.AddWithValue("@TipoDireito", Filtro.TipoDireito.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the shared column list and FROM clause, with the table aliased as P for MontaFiltros.
    ''' It ends in a space so callers can append WHERE straight after it. CarregaDR reads these
    ''' columns by name.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim ret As New System.Text.StringBuilder

        ' CarregaArray inserts TOP at index 7, right after this "SELECT" and tab, so changing this
        ' prefix breaks the row limit.
        ret.Append("SELECT" & vbTab & "COD_USUARIO ")
        ret.Append(vbTab & ",COD_USUARIO_PERFIL ")
        ret.Append(vbTab & ",COD_PERFIL ")
        ' TSTAMP is read as INT so it fits obj._Tstamp. Salva compares it in that form for
        ' its concurrency check.
        ret.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        ret.Append("FROM" & vbTab & "USUARIOS_PERFIS P ")

        Return ret.ToString

    End Function

    ''' <summary>
    ''' Copies the current row into obj's fields by column name. DBNull becomes Nothing, so each
    ''' nullable field then reports HasValue False. The reader must carry the columns that SqlSelect
    ''' lists.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOUsuarioPerfil)

        If Not oDR("COD_USUARIO") Is System.DBNull.Value Then
            obj._CodUsuario = oDR("COD_USUARIO")
        Else
            obj._CodUsuario = Nothing
        End If
        If Not oDR("COD_USUARIO_PERFIL") Is System.DBNull.Value Then
            obj._CodUsuarioPerfil = oDR("COD_USUARIO_PERFIL")
        Else
            obj._CodUsuarioPerfil = Nothing
        End If
        If Not oDR("COD_PERFIL") Is System.DBNull.Value Then
            obj._CodPerfil = oDR("COD_PERFIL")
        Else
            obj._CodPerfil = Nothing
        End If

        If Not oDR("TSTAMP") Is System.DBNull.Value Then
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Inserts obj when _CodUsuarioPerfil has no value and updates it otherwise, then refreshes
    ''' obj's code and _Tstamp from the database. Without Trans it opens a connection and its own
    ''' transaction, then commits or rolls back itself. With Trans, commit and rollback are left to
    ''' the caller. When the statement touches zero rows, the "data changed" message is raised.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOUsuarioPerfil, _
            Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSql As Text.StringBuilder
        Dim oAE As ApplicationException = Nothing
        ' bTransPronta records whether the caller supplied the transaction, and that decides who
        ' commits, rolls back and releases the connection.
        Dim bTransPronta As Boolean
        Dim bInsere As Boolean

        If Trans Is Nothing Then
            bTransPronta = False
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOS_PERFISSingular")), ex)
            End Try
        Else
            bTransPronta = True
            oConn = Trans.Connection
        End If

        Try
            If Not bTransPronta Then
                Trans = oConn.BeginTransaction()
            End If
            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                sSql = New Text.StringBuilder
                With oCmd
                    ' A missing code is what selects INSERT. COD_USUARIO_PERFIL is not in the
                    ' column list, so the database assigns it.
                    If Not obj._CodUsuarioPerfil.HasValue Then
                        bInsere = True
                        sSql.Append("INSERT INTO USUARIOS_PERFIS( ")
                        sSql.Append(vbTab & "COD_USUARIO ")
                        sSql.Append(vbTab & ",COD_PERFIL ")
                        sSql.Append(") VALUES ( ")
                        sSql.Append(vbTab & "@COD_USUARIO ")
                        sSql.Append(vbTab & ",@COD_PERFIL ")
                        sSql.Append(") ")
                    Else
                        sSql.Append("UPDATE USUARIOS_PERFIS SET ")
                        sSql.Append(vbTab & "COD_USUARIO = @COD_USUARIO ")
                        sSql.Append(vbTab & ",COD_PERFIL = @COD_PERFIL ")
                        sSql.Append("WHERE" & vbTab & "COD_USUARIO_PERFIL = @COD_USUARIO_PERFIL ")
                        .Parameters.AddWithValue("@COD_USUARIO_PERFIL", obj._CodUsuarioPerfil.Value)
                        ' Optimistic concurrency: the timestamp was read as INT in SqlSelect
                        ' and is compared in that form. If the row changed or was deleted since
                        ' loading, no row matches and the update reports zero rows.
                        sSql.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    If obj._CodUsuario.HasValue Then
                        .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
                    Else
                        ' A missing code is sent as DBNull on a parameter created with an explicit
                        ' Int type.
                        .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
                        .Parameters("@COD_USUARIO").Value = DBNull.Value
                    End If
                    If obj._CodPerfil.HasValue Then
                        .Parameters.AddWithValue("@COD_PERFIL", obj._CodPerfil.Value)
                    Else
                        .Parameters.Add("@COD_PERFIL", SqlDbType.Int)
                        .Parameters("@COD_PERFIL").Value = DBNull.Value
                    End If


                End With
                oCmd.CommandText = sSql.ToString

                ' For an UPDATE, zero rows means the row is gone or its TSTAMP no longer equals
                ' obj._Tstamp. An owned transaction is rolled back here. Exit Try skips the
                ' identity and timestamp reads, and Finally then resets an inserted object.
                If oCmd.ExecuteNonQuery = 0 Then
                    oAE = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabUSUARIOS_PERFISSingular")))
                    If Not bTransPronta Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If
                If bInsere Then
                    oCmd.Parameters.Clear()
                    ' @@IDENTITY is read on the same connection and transaction immediately after
                    ' the INSERT, giving the code the new row received.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodUsuarioPerfil = CInt(oCmd.ExecuteScalar())
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM USUARIOS_PERFIS WHERE COD_USUARIO_PERFIL = @COD_USUARIO_PERFIL"
                oCmd.Parameters.AddWithValue("@COD_USUARIO_PERFIL", obj._CodUsuarioPerfil.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar)
            End Using
            If Not bTransPronta Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' Either duplicate-key number gets the message saying the pair COD_USUARIO, COD_PERFIL
            ' cannot repeat. Any other SQL error gets the generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oAE = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), _
                  ML.Valor("TabUSUARIOS_PERFISSingular"), _
                  String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), _
                  ML.Valor("frmHospitaisRegioesColCOD_USUARIO"), _
                  ML.Valor("frmHospitaisRegioesColCOD_PERFIL"))), ex)
            Else
                oAE = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabUSUARIOS_PERFISSingular")), ex)
            End If
            ' After the server has already ended a transaction, its Connection is Nothing and
            ' Rollback would throw, so Rollback is only called while a connection is attached.
            If Not bTransPronta AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing here still runs Finally, which resets a failed insert and releases an owned
            ' connection.
            Throw (oAE)
        Catch ex As Exception
            oAE = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabUSUARIOS_PERFISSingular")), ex)
            If Not bTransPronta AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw (oAE)
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code.
            If bInsere AndAlso oAE IsNot Nothing Then obj._CodUsuarioPerfil = Nothing : obj._Tstamp = Nothing
            ' Finally runs on every path, including the throws in both Catch blocks, so an owned
            ' connection is always released.
            If Not bTransPronta Then
                ReleaseDBConnection(oConn)
            End If
        End Try

        ' Both Catch blocks throw on their own, so only the zero-rows case reaches this point with
        ' oAE set.
        If Not oAE Is Nothing Then
            Throw oAE
        End If

    End Sub

    ''' <summary>
    ''' Deletes the row with obj's COD_USUARIO_PERFIL; obj's fields are left as they were. obj must
    ''' have a code, because .Value on an empty one throws and that is reported as a removal error.
    ''' A delete that matches no row is not treated as an error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOUsuarioPerfil, _
            Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSql As Text.StringBuilder
        Dim oAE As ApplicationException = Nothing
        Dim bTransPronta As Boolean

        If Trans Is Nothing Then
            bTransPronta = False
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOS_PERFISSingular")), ex)
            End Try
        Else
            bTransPronta = True
            oConn = Trans.Connection
        End If

        Try
            If Not bTransPronta Then
                Trans = oConn.BeginTransaction()
            End If

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                With oCmd
                    sSql = New Text.StringBuilder
                    sSql.Append("DELETE FROM USUARIOS_PERFIS ")
                    sSql.Append("WHERE" & vbTab & "COD_USUARIO_PERFIL = @COD_USUARIO_PERFIL ")
                    .Parameters.AddWithValue("@COD_USUARIO_PERFIL", obj._CodUsuarioPerfil.Value)
                    .CommandText = sSql.ToString

                    .ExecuteNonQuery()
                End With
            End Using
            If Not bTransPronta Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' A server error whose number equals SQL_POSSUI_DEPENDENCIAS gets the dependency
            ' message; any other SQL error gets the generic removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oAE = New ApplicationException( _
                    String.Format(ML.Valor("WErroDependenciaM"), _
                    ML.Valor("TabUSUARIOS_PERFISSingular")), ex)
            Else
                oAE = New ApplicationException( _
                    String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                    ML.Valor("TabUSUARIOS_PERFISSingular")), ex)
            End If
            If Not bTransPronta AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oAE = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabUSUARIOS_PERFISSingular")), ex)
            If Not bTransPronta AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try


        ' Unlike Salva, both Catch blocks here only store the exception, so the connection is
        ' released first and the stored error is thrown afterwards.
        If Not bTransPronta Then
            ReleaseDBConnection(oConn)
        End If

        If Not oAE Is Nothing Then
            Throw oAE
        End If

    End Sub

    ''' <summary>
    ''' Fills oList with profiles from PERFIS, using COD_PERFIL and NOME, sorted by name. With
    ''' Dentro True it lists the profiles linked to CodUsuario through USUARIOS_PERFIS; with Dentro
    ''' False it lists the profiles that user is not linked to. Filtro conditions are added on top
    ''' and use alias P, which here means PERFIS.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodUsuario(ByVal oList As Object, ByVal CodUsuario As Integer?, ByVal Dentro As Boolean, Filtro As FiltroUsuarioPerfil, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim oAE As ApplicationException = Nothing
        Dim sSql As Text.StringBuilder

        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOS_PERFISSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If
        Try
            Using oCmd As New SqlClient.SqlCommand
                sSql = New Text.StringBuilder

                sSql.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then
                    sSql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sSql.Append("P.COD_PERFIL, P.NOME ")
                sSql.Append("FROM" & vbTab & "PERFIS P ")
                ' In the NOT IN branch the WHERE is written before MontaFiltros runs and bWhere is
                ' set, so filters join with AND. In the join branch the user condition is added
                ' after the filters instead.
                If Dentro Then
                    sSql.Append(" INNER JOIN " & _
                      "USUARIOS_PERFIS F " & _
                      "   ON P.COD_PERFIL = F.COD_PERFIL ")
                Else
                    sSql.Append(" WHERE " & _
                      "  P.COD_PERFIL NOT IN ( ")
                    sSql.Append("     SELECT " & _
                      " COD_PERFIL ")
                    sSql.Append("     FROM " & _
                      "   USUARIOS_PERFIS ")
                    sSql.Append("     WHERE" & _
                      "   COD_USUARIO = @CodUsuario ")
                    sSql.Append(" ) ")
                    oCmd.Parameters.AddWithValue("@CodUsuario", CodUsuario)
                    bWhere = True
                End If
                MontaFiltros(Filtro, sSql, oCmd, bWhere)

                If Dentro Then
                    If Not bWhere Then
                        sSql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sSql.Append(" AND ")
                    End If
                    sSql.Append(vbTab & "F.COD_USUARIO = @CodUsuario ")
                    oCmd.Parameters.AddWithValue("@CodUsuario", CodUsuario)
                End If

                ' Column 2 is P.NOME, so the list comes out sorted by name.
                sSql.Append("ORDER BY 2 ")

                oCmd.CommandText = sSql.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader()

                oList.Items.Clear()

                Do While oDR.Read()
                    oList.Items.Add(New ListItem(oDR(1), oDR(0)))
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            oAE = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabUSUARIOS_PERFISPlural")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If

        If Not oAE Is Nothing Then
            Throw oAE
        End If
    End Sub

    ''' <summary>
    ''' Mirrors CarregaListaFKCodUsuario from the profile's side, listing users from USUARIOS by
    ''' COD_USUARIO and NOME that are linked to CodPerfil, or not linked when Dentro is False. Alias
    ''' P means USUARIOS here, so Filtro conditions are applied to that table.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodPerfil(ByVal oList As Object, ByVal CodPerfil As Integer?, ByVal Dentro As Boolean, Filtro As FiltroUsuarioPerfil, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim oAE As ApplicationException = Nothing
        Dim sSql As Text.StringBuilder

        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOS_PERFISSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If
        Try
            Using oCmd As New SqlClient.SqlCommand
                sSql = New Text.StringBuilder

                sSql.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then
                    sSql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sSql.Append("P.COD_USUARIO, P.NOME ")
                sSql.Append("FROM" & vbTab & "USUARIOS P ")
                ' As in the user variant, the NOT IN branch writes WHERE first and sets bWhere,
                ' while the join branch adds its profile condition after the filters.
                If Dentro Then
                    sSql.Append(" INNER JOIN " & _
                      "USUARIOS_PERFIS F " & _
                      "   ON P.COD_USUARIO = F.COD_USUARIO ")
                Else
                    sSql.Append(" WHERE " & _
                      "  P.COD_USUARIO NOT IN ( ")
                    sSql.Append("     SELECT " & _
                      " COD_USUARIO ")
                    sSql.Append("     FROM " & _
                      "   USUARIOS_PERFIS ")
                    sSql.Append("     WHERE" & _
                      "   COD_PERFIL = @CodPerfil ")
                    sSql.Append(" ) ")
                    oCmd.Parameters.AddWithValue("@CodPerfil", CodPerfil)
                    bWhere = True
                End If
                MontaFiltros(Filtro, sSql, oCmd, bWhere)
                If Dentro Then
                    If Not bWhere Then
                        sSql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sSql.Append(" AND ")
                    End If
                    sSql.Append(vbTab & "F.COD_PERFIL = @CodPerfil ")
                    oCmd.Parameters.AddWithValue("@CodPerfil", CodPerfil)
                End If

                sSql.Append("ORDER BY 2 ")

                oCmd.CommandText = sSql.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader()

                oList.Items.Clear()

                Do While oDR.Read()
                    oList.Items.Add(New ListItem(oDR(1), oDR(0)))
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            oAE = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabUSUARIOS_PERFISPlural")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If

        If Not oAE Is Nothing Then
            Throw oAE
        End If
    End Sub

    ''' <summary>
    ''' Makes the user's links to profiles of type TipoDireito match the codes in oList. Links
    ''' missing from the database are inserted and links no longer in the list are removed, all in
    ''' one transaction on one connection. Only profiles of the given TipoDireito are loaded as
    ''' current, so links of other types are never touched. If any link was removed and TipoDireito
    ''' is Gestao, all the user's devices are logged out inside the same transaction.
    ''' </summary>
    Public Shared Sub SalvaListaCodUsuario(ByVal oList As Object, ByVal CodUsuario As Integer?, ByVal TipoDireito As eTipoDireito)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim oAE As ApplicationException = Nothing
        Dim oL As New TListBox
        Dim trans As SqlClient.SqlTransaction = Nothing
        Dim idsInternos As ArrayList
        Dim oLI As ListItem
        Dim vnNovos(), vnInternos() As Integer
        Dim idxN As Integer = 0
        Dim idxI As Integer = 0
        Dim achou As Boolean = False
        Dim o As BOUsuarioPerfil
        Dim bExcluiu As Boolean = False

        Try
            oConn = GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOS_PERFISSingular")), ex)
        End Try
        Try
            trans = oConn.BeginTransaction()
            ' Current links are read through the same transaction, and the TipoDireito filter
            ' limits them to that type of profile.
            CarregaListaFKCodUsuario(oL, CodUsuario, True, New FiltroUsuarioPerfil With {.TipoDireito = TipoDireito}, 0, trans)

            idsInternos = New ArrayList
            For Each oLI In oL.Items
                idsInternos.Add(CInt(oLI.Value))
            Next
            ' Both id lists are sorted so the loop below can walk them side by side like a merge,
            ' passing over each list once.
            idsInternos.Sort()
            vnInternos = idsInternos.ToArray(GetType(Integer))

            idsInternos = New ArrayList
            For Each oLI In oList.Items
                idsInternos.Add(CInt(oLI.Value))
            Next
            idsInternos.Sort()
            vnNovos = idsInternos.ToArray(GetType(Integer))

            ' For example, with current {2,5,7} and new {5,9}: at 5, link 2 is smaller and is
            ' removed, then 5 matches. At 9, link 7 is removed, the current list runs out and 9 is
            ' inserted. The links end as {5,9}.
            While idxN < vnNovos.Length
                achou = False
                While Not achou And idxI < vnInternos.Length
                    If vnNovos(idxN) < vnInternos(idxI) Then
                        Exit While
                    ElseIf vnNovos(idxN) = vnInternos(idxI) Then
                        achou = True
                    Else
                        o = New BOUsuarioPerfil
                        ' The link is reloaded by its user and profile pair before Remove. If it
                        ' no longer exists, nothing is removed and bExcluiu stays as it was.
                        If o.CarregaAK1(CodUsuario, vnInternos(idxI), trans) Then
                            bExcluiu = True
                            o.Remove(trans)
                        End If
                    End If
                    idxI += 1
                End While
                ' A repeated id in oList is not matched a second time, so it leads to a second
                ' Salva of the same pair.
                If Not achou Then
                    o = New BOUsuarioPerfil
                    o.CodUsuario = CodUsuario
                    o.CodPerfil = vnNovos(idxN)
                    o.Salva(trans)
                End If
                idxN += 1
            End While

            ' Current links above the largest new id are removed here; when oList is empty, that
            ' means every current link of this type.
            While idxI < vnInternos.Length
                o = New BOUsuarioPerfil
                If o.CarregaAK1(CodUsuario, vnInternos(idxI), trans) Then
                    bExcluiu = True
                    o.Remove(trans)
                End If
                idxI += 1
            End While

            If bExcluiu And TipoDireito = eTipoDireito.Gestao Then
                ' CodUsuario.Value is needed here, so this step requires the user code to have a
                ' value.
                SAPHGestao.DBSAPHGestaoAcesso.DeslogaTodosDispositivosUsuario(CodUsuario.Value, Nothing, trans)
            End If

            trans.Commit()

        Catch ex As Exception
            oAE = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaM"), ML.Valor("TabUSUARIOS_PERFISPlural")), ex)
            ' Any failure, including one raised inside Salva or Remove, rolls back every insert
            ' and delete made so far in this call.
            If Not trans Is Nothing Then
                If trans.Connection IsNot Nothing Then trans.Rollback()
                trans.Dispose()
                trans = Nothing
            End If
        Finally
            ReleaseDBConnection(oConn)
        End Try

        If Not oAE Is Nothing Then
            Throw oAE
        End If
    End Sub

    ''' <summary>
    ''' Applies the same sorted merge from the profile's side, making the users linked to CodPerfil
    ''' match the ids in oList. There is no TipoDireito restriction and no logout step.
    ''' </summary>
    Public Shared Sub SalvaListaCodPerfil(ByVal oList As Object, ByVal CodPerfil As Integer?)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim oAE As ApplicationException = Nothing
        ' Current users are loaded into a plain Windows Forms ListBox, and only its Items
        ' collection is used.
        Dim oL As New System.Windows.Forms.ListBox
        Dim trans As SqlClient.SqlTransaction = Nothing
        Dim idsInternos As ArrayList
        Dim oLI As ListItem
        Dim vnNovos(), vnInternos() As Integer
        Dim idxN As Integer = 0
        Dim idxI As Integer = 0
        Dim achou As Boolean = False
        Dim o As BOUsuarioPerfil

        Try
            oConn = GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOS_PERFISSingular")), ex)
        End Try
        Try
            trans = oConn.BeginTransaction()
            ' The Nothing filter means every user linked to CodPerfil counts as a current link.
            CarregaListaFKCodPerfil(oL, CodPerfil, True, Nothing, 0, trans)

            idsInternos = New ArrayList
            For Each oLI In oL.Items
                idsInternos.Add(CInt(oLI.Value))
            Next
            idsInternos.Sort()
            vnInternos = idsInternos.ToArray(GetType(Integer))

            idsInternos = New ArrayList
            For Each oLI In oList.Items
                idsInternos.Add(CInt(oLI.Value))
            Next
            idsInternos.Sort()
            vnNovos = idsInternos.ToArray(GetType(Integer))

            While idxN < vnNovos.Length
                achou = False
                While Not achou And idxI < vnInternos.Length
                    If vnNovos(idxN) < vnInternos(idxI) Then
                        Exit While
                    ElseIf vnNovos(idxN) = vnInternos(idxI) Then
                        achou = True
                    Else
                        o = New BOUsuarioPerfil
                        ' The user id comes first and CodPerfil second, matching CarregaAK1's
                        ' order of user then profile.
                        If o.CarregaAK1(vnInternos(idxI), CodPerfil, trans) Then
                            o.Remove(trans)
                        End If
                    End If
                    idxI += 1
                End While
                If Not achou Then
                    o = New BOUsuarioPerfil
                    o.CodPerfil = CodPerfil
                    o.CodUsuario = vnNovos(idxN)
                    o.Salva(trans)
                End If
                idxN += 1
            End While

            While idxI < vnInternos.Length
                o = New BOUsuarioPerfil
                If o.CarregaAK1(vnInternos(idxI), CodPerfil, trans) Then
                    o.Remove(trans)
                End If
                idxI += 1
            End While

            trans.Commit()

        Catch ex As Exception
            oAE = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaM"), ML.Valor("TabUSUARIOS_PERFISPlural")), ex)
            If Not trans Is Nothing Then
                If trans.Connection IsNot Nothing Then trans.Rollback()
                trans.Dispose()
                trans = Nothing
            End If
        Finally
            ReleaseDBConnection(oConn)
        End Try

        If Not oAE Is Nothing Then
            Throw oAE
        End If
    End Sub

End Class
