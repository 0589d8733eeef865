' Reads and writes rows of the PAISES table for BOPais objects through SqlClient. Every public
' method follows one pattern. It either gets its own connection from DBControl or borrows the
' connection of a transaction the caller passes in. It then runs parameterized commands and wraps
' any failure in an ApplicationException, and releases the connection only if it got it itself.
' Carrega and CarregaAK1 share SqlSelect and CarregaDR to fill one object, while
' CarregaListaAK1Excecao fills a list through MontaFiltros. Salva and Remove change PAISES and
' then a second PAISES table named through DBControl.UserDW, both inside one transaction.
Imports System.Text
Imports System.Data.SqlClient
Imports SyleNia
Imports TeldeRex

''' <summary>
''' Every method shown is Shared and takes all its state through parameters, so calls do not depend
''' on one another's order.
''' </summary>
Public Class DBPais

    Friend BOPais As Object

#Region "Carrega"
    ''' <summary>
    ''' Loads the row whose COD_PAIS equals CodPais into obj and returns True; when no row matches
    ''' it returns False and leaves obj untouched. A given Trans must be a SqlTransaction whose
    ''' connection is open.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOPais, ByVal CodPais As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oExc As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                ' obj.CurrentDB picks the database, so obj must be non-null even before the query.
                ' A connection failure is rethrown at once, because nothing has been acquired yet
                ' that needs releasing.
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Dim msg As String = String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPAISESSingular"))
                Throw New ApplicationException(msg, ex)
            End Try
        Else
            ' Trans is typed Object, so .Connection is resolved at run time; this method neither
            ' opens nor releases that borrowed connection.
            oConn = Trans.Connection
        End If

#Region "SQL Montagem"
        Try
            'Script SQL
            sb = New StringBuilder

            'inicializacao
            sb.Append(SqlSelect)
            'clausulas WHERE
            sb.Append("WHERE  COD_PAIS = @COD_PAIS ")

            ' The text is SqlSelect's output, which ends in a space, followed by the WHERE clause,
            ' giving "... FROM\tPAISES WHERE  COD_PAIS = @COD_PAIS ".
            Using oCmd As New SqlCommand(sb.ToString(), oConn)
                oCmd.Parameters.AddWithValue("@COD_PAIS", CodPais)
                If Trans IsNot Nothing Then
                    ' When a connection has a pending transaction, SqlClient refuses to run a
                    ' command that is not enlisted in it, so the command must be enlisted.
                    oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If
                dr = oCmd.ExecuteReader
                ' Only the first row is read, and any further matches are ignored.
                If dr.Read Then
                    bRet = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using

        Catch ex As Exception
            ' dr is still Nothing here when ExecuteReader itself failed. The error is kept in oExc
            ' rather than thrown, so that the connection is released first.
            DBControl.FechaDataReader(dr)
            oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPAISESSingular")), ex)
        End Try
#End Region

        ' Only a connection this method obtained is released; a borrowed one stays with the
        ' transaction's owner.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oExc IsNot Nothing Then
            Throw oExc
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Looks up by NOME and reads from obj.CurrentDB, as Carrega does.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOPais, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)
        ' The function has no As clause, so it returns an Object holding the Boolean; otherwise it
        ' behaves as Carrega does.
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oExc As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bRet As Boolean = False
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Dim msg As String = String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPAISESSingular"))
                Throw New ApplicationException(msg, ex)
            End Try
        Else
            oConn = Trans.Connection
        End If
#Region "SQL Montagem"
        Try
            Using oCmd As New SqlCommand()
                'Script SQL
                sb = New StringBuilder
                'inicializacao
                sb.Append(SqlSelect)
                'clausulas WHERE
                sb.Append("WHERE  NOME = @NOME ")
                ' NOME is matched with =, not LIKE, so the name must match in full under the
                ' column's collation.
                oCmd.Parameters.AddWithValue("@NOME", Nome)
                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If
                dr = oCmd.ExecuteReader
                If dr.Read Then
                    bRet = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                ' Clearing dr means a failure after this point hands Nothing to FechaDataReader
                ' rather than the closed reader.
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPAISESSingular")), ex)
        End Try
#End Region
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If oExc IsNot Nothing Then
            Throw oExc
        End If
        Return bRet
    End Function

#End Region

#Region "CarregaLista"

    ''' <summary>
    ''' Fills oList.Items with one ListItem per PAISES row, using NOME as the text and COD_PAIS as
    ''' the value, sorted by name. Codes found in oExceptionList's items are skipped. Without Trans
    ''' it always reads eDatabases.Producao, not an object's CurrentDB. An nMaxReg of zero or less
    ''' means no row limit.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroPais, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oExc As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        ' Both Catch clauses below reuse this one variable instead of declaring their own.
        Dim ex As Exception
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex
                Dim msg As String = String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPAISESSingular"))
                Throw New ApplicationException(msg, ex)
            End Try
        Else
            oConn = Trans.Connection
        End If
#Region "SQL Montagem"
        Try
            Using oCmd As New SqlCommand
                'Script SQL
                sb = New StringBuilder

                'inicializacao
                sb.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then
                    ' For example, nMaxReg = 50 gives "SELECT\tTOP 50 COD_PAIS, NOME FROM\tPAISES
                    ' AS P ". The alias P is needed because MontaFiltros writes P-qualified
                    ' columns.
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sb.Append("COD_PAIS, NOME ")
                sb.Append("FROM" & vbTab & "PAISES AS P ")

                ' MontaFiltros sets bWhere when it writes a WHERE, so the exclusion clause below
                ' knows whether to open with WHERE or with AND.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                ' An empty exception list adds no clause, which avoids an empty "NOT IN ( )" that
                ' SQL Server would reject.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' Each excluded value gets its own parameter. Two items with values "3" and
                    ' "7" give "COD_PAIS NOT IN ( @Exc0,@Exc1 ) " with the item values passed as
                    ' strings.
                    sb.Append(" COD_PAIS NOT IN ( ")
                    Dim oSBExc As New StringBuilder
                    Dim nExc As Integer = 0
                    For Each itm As ListItem In oExceptionList.Items
                        If oSBExc.Length > 0 Then
                            oSBExc.Append(",")
                        End If
                        oSBExc.Append("@Exc" & nExc.ToString)
                        oCmd.Parameters.AddWithValue("@Exc" & nExc.ToString, itm.Value)
                        nExc += 1
                    Next
                    sb.Append(oSBExc.ToString)
                    sb.Append(" ) ")
                End If
                ' ORDER BY 2 sorts on the second selected column, NOME.
                sb.Append("ORDER BY 2 ")
                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If
                dr = oCmd.ExecuteReader
                ' The list is cleared only after the query has run. A failing query therefore
                ' leaves the old items in place, but a failure while reading leaves a partly
                ' filled list.
                oList.Items.Clear()
                While dr.Read

                    ' Column 1 (NOME) becomes the display text and column 0 (COD_PAIS) becomes the
                    ' item value.
                    oList.Items.Add(New ListItem(dr(1).ToString(), CStr(dr(0))))

                End While
                dr.Close()
                dr = Nothing
            End Using

        Catch ex
            DBControl.FechaDataReader(dr)
            oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabPAISESPlural")), ex)
        End Try
#End Region

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oExc IsNot Nothing Then
            Throw oExc
        End If
    End Sub


    ''' <summary>
    ''' Appends one condition per set field of Filtro. The first condition opens with WHERE and
    ''' later ones with AND, tracked through the ByRef bWhere so the caller can keep appending. A
    ''' Filtro of Nothing adds nothing.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroPais, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
            ' Ativo filters only when it is True; False or unset adds no condition, so this filter
            ' cannot select only inactive rows.
            If Filtro.Ativo.HasValue AndAlso Filtro.Ativo.Value Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.ATIVO = @Ativo ")
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If

            If Filtro.CodPais.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_PAIS = @CodPais ")
                oCmd.Parameters.AddWithValue("@CodPais", Filtro.CodPais.Value)
            End If

            ' CodPaisI and CodPaisF form an inclusive range: 10 and 20 give COD_PAIS >= 10 AND
            ' COD_PAIS <= 20, and either one alone leaves that end open.
            If Filtro.CodPaisI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_PAIS >= @CodPaisI ")
                oCmd.Parameters.AddWithValue("@CodPaisI", Filtro.CodPaisI.Value)
            End If

            If Filtro.CodPaisF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_PAIS <= @CodPaisF ")
                oCmd.Parameters.AddWithValue("@CodPaisF", Filtro.CodPaisF.Value)
            End If

            ' In Visual Basic, Nothing compares equal to String.Empty, so an unset name adds no
            ' filter either. No wildcards are added, so a partial match needs the caller to pass
            ' them, for example "Bra%".
            If Filtro.Nome <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If

        End If
    End Sub

#End Region

#Region "Sql/CarregaDr"

    ''' <summary>
    ''' The column names here are read by name in CarregaDR, so a column added here needs matching
    ''' code there. The trailing space lets callers append WHERE directly.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder
        sb.Append("SELECT" & vbTab & "ATIVO ")
        sb.Append(vbTab & ",COD_PAIS ")
        sb.Append(vbTab & ",NOME ")
        sb.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM" & vbTab & "PAISES ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's fields. DBNull becomes Nothing for the nullable
    ''' fields and String.Empty for NOME, so a NULL name and an empty name look the same afterwards.
    ''' DirectCast needs the boxed values to be exactly Boolean and Integer; a column of any other
    ''' type throws InvalidCastException.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOPais)

        If oDR("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = DirectCast(oDR("ATIVO"), Boolean?)
        Else
            obj._Ativo = Nothing
        End If

        If oDR("COD_PAIS") IsNot DBNull.Value Then
            obj._CodPais = DirectCast(oDR("COD_PAIS"), Integer?)
        Else
            obj._CodPais = Nothing
        End If

        If oDR("NOME") IsNot DBNull.Value Then
            obj._Nome = CStr(oDR("NOME"))
        Else
            obj._Nome = String.Empty
        End If

        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

#End Region

#Region "Salva"

    ''' <summary>
    ''' Salva o estado atual de uma instancia de BOPais no banco de dados
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOPais, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oExc As ApplicationException = Nothing
        Dim bInsert As Boolean

        Dim bExtTrans As Boolean

        ' bExtTrans records who owns the transaction. Only a transaction started here is
        ' committed, rolled back or disposed here, and only a connection obtained here is
        ' released.
        If Trans Is Nothing Then
            bExtTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Dim msg As String = String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPAISESSingular"))
                Throw New ApplicationException(msg, ex)
            End Try
        Else
            bExtTrans = True
            oConn = Trans.Connection
        End If

#Region "SQL Montagem"

        Try
            If Not bExtTrans Then
                ' The PAISES write, the write to the second table and the TSTAMP read-back all run
                ' in this one transaction, so a failure in any of them can undo the others.
                Trans = oConn.BeginTransaction()
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                ' With the linked server, XACT_ABORT ON makes any run-time error abort the whole
                ' transaction, which SQL Server requires for most data changes sent to a linked
                ' server inside a transaction.
                If DBControl.UtilizarLinkServer Then
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If


                sb = New StringBuilder

                'Tabela principal
                Dim TabelaDW As String
                With oCmd
                    ' A _CodPais of Nothing marks a new row. INSERT then omits COD_PAIS, so PAISES
                    ' must generate it; otherwise an UPDATE keyed on COD_PAIS and the stamp is
                    ' built.
                    If obj._CodPais Is Nothing Then
                        bInsert = True

                        sb.Append("INSERT INTO PAISES( ")

                        sb.Append(vbTab & "ATIVO ")
                        sb.Append(vbTab & ",NOME ")
                        sb.Append(") VALUES ( ")
                        sb.Append(vbTab & "@ATIVO ")
                        sb.Append(vbTab & ",@NOME ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE PAISES SET ")
                        sb.Append(vbTab & "ATIVO = @ATIVO ")
                        sb.Append(vbTab & ",NOME = @NOME ")
                        sb.Append("WHERE" & vbTab & "COD_PAIS = @COD_PAIS ")
                        ' The stamp was read as INT by SqlSelect and is compared in that form
                        ' here, so _Tstamp must come from a prior Carrega of this row; if the row
                        ' changed since then, no row matches and the update affects 0 rows.
                        sb.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' For an insert, _CodPais is Nothing, so no @COD_PAIS is added and the INSERT
                    ' text does not use one. For an update, @TSTAMP is already in the collection.
                    ParametrosSqlCommand(oCmd, obj)

                    .CommandText = sb.ToString()
                    ' Zero affected rows means a stale stamp or a row that no longer exists. GoTo
                    ' Fim leaves the Try, so Finally still runs: it releases the connection and
                    ' resets _CodPais on insert, and then Fim throws oExc. With an external
                    ' transaction nothing is rolled back here; the caller decides.
                    If .ExecuteNonQuery = 0 Then
                        oExc = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabPAISESSingular")))
                        If Not bExtTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        GoTo Fim
                    End If

                    If DBControl.UtilizarLinkServer Then
                        ' With UserDW = Hist, the name is "SAPH_Historico.Hist.dbo.PAISES" over
                        ' the linked server and "Hist.dbo.PAISES" otherwise.
                        TabelaDW = String.Format("SAPH_Historico.{0}.dbo.PAISES", DBControl.UserDW)
                    Else
                        TabelaDW = String.Format("{0}.dbo.PAISES", DBControl.UserDW)
                    End If

                End With

                sb = New StringBuilder

                If bInsert Then
                    oCmd.Parameters.Clear()
                    ' @@IDENTITY gives the last identity value generated on this connection. It is
                    ' read straight after the PAISES insert and before any other insert, so the
                    ' second table's row can carry the same new key.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodPais = CInt(oCmd.ExecuteScalar)

                    ' The second table receives COD_PAIS explicitly, together with ATIVO and NOME,
                    ' because its key is copied rather than generated.
                    sb.Append(String.Format("INSERT INTO {0}(ATIVO, COD_PAIS, NOME ", TabelaDW))
                    sb.Append(") VALUES ( ")
                    sb.Append(vbTab & "@ATIVO ")
                    sb.Append(vbTab & ",@COD_PAIS ")
                    sb.Append(vbTab & ",@NOME ")
                    sb.Append(") ")
                Else
                    ' The second table is updated by COD_PAIS alone, with no stamp check, so the
                    ' parameters are cleared and rebuilt without @TSTAMP.
                    oCmd.Parameters.Clear()


                    sb.Append(String.Format("UPDATE {0} SET ", TabelaDW))
                    sb.Append(vbTab & "ATIVO = @ATIVO ")
                    sb.Append(vbTab & ",NOME = @NOME ")
                    sb.Append("WHERE" & vbTab & "COD_PAIS = @COD_PAIS ")
                End If

                'passagem de parametros
                ParametrosSqlCommand(oCmd, obj)

                'executa o insert/update
                oCmd.CommandText = sb.ToString()
                ' If the second table has no row for this COD_PAIS, the whole save fails, and
                ' rolling back an owned transaction also undoes the PAISES change.
                If oCmd.ExecuteNonQuery = 0 Then
                    oExc = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabPAISESSingular")))
                    If Not bExtTrans Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    GoTo Fim
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM PAISES WHERE COD_PAIS = @COD_PAIS"
                oCmd.Parameters.AddWithValue("@COD_PAIS", obj._CodPais.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            ' Commit happens only for a transaction this method started; with an external
            ' transaction, committing is the caller's job.
            If Not bExtTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch exSql As SqlException

            ' Both duplicate-key error numbers produce an "already registered" message that names
            ' the NOME column as the one that cannot repeat. Any other SqlException produces the
            ' general save error.
            If exSql.Number = SQL_CHAVE_DUPLICADA Or exSql.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oExc = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabPAISESSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmPaisesColNOME"))), exSql)
            Else
                oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPAISESSingular")), exSql)
            End If
            If Not bExtTrans AndAlso Trans IsNot Nothing Then
                ' A SqlTransaction's Connection becomes Nothing once the transaction has ended,
                ' for example after the server has rolled it back, and calling Rollback then would
                ' throw. That is why Connection is checked first.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' The exception is thrown from inside the Catch, and Finally still runs before it
            ' leaves the method.
            Throw oExc
        Catch ex As Exception
            oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPAISESSingular")), ex)
            If Not bExtTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oExc
        Finally
            ' After any failed insert, _CodPais goes back to Nothing, so the object is still
            ' treated as new and a retry inserts again rather than updating a key that was rolled
            ' back.
            If bInsert AndAlso oExc IsNot Nothing Then
                obj._CodPais = Nothing
            End If
            If Not bExtTrans Then
                ' This runs on every exit path, including the GoTo and both throws, so a
                ' connection obtained here is always released.
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try

#End Region
' Reached after a zero-row outcome with oExc set, or after a successful save with oExc still
' Nothing.
Fim:
        If oExc IsNot Nothing Then
            Throw oExc
        End If
    End Sub

#End Region

#Region "Remove"

    ''' <summary>
    ''' Deletes the row with obj._CodPais from PAISES and then from the second table. The
    ''' affected-row counts are not checked, so removing a row that is already gone raises no error,
    ''' and there is no stamp check. A _CodPais of Nothing makes .Value throw, and that error is
    ''' reported as a removal failure.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOPais, Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oExc As ApplicationException = Nothing

        Dim bExtTrans As Boolean

        If Trans Is Nothing Then
            bExtTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Dim msg As String = String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPAISESSingular"))
                Throw New ApplicationException(msg, ex)
            End Try
        Else
            bExtTrans = True
            oConn = Trans.Connection
        End If

        Try
            If Not bExtTrans Then
                Trans = oConn.BeginTransaction()
            End If

            Using oCmd As New SqlCommand
                With oCmd
                    .Connection = oConn
                    .Transaction = DirectCast(Trans, SqlClient.SqlTransaction)

                    If DBControl.UtilizarLinkServer Then
                        .CommandText = "SET XACT_ABORT ON"
                        .ExecuteNonQuery()
                    End If

                    sb = New StringBuilder
                    sb.Append("DELETE FROM PAISES ")
                    sb.Append("WHERE" & vbTab & "COD_PAIS = @COD_PAIS ")
                    ' The key is read before any delete runs, so a missing key fails before
                    ' anything has been changed.
                    .Parameters.AddWithValue("@COD_PAIS", obj._CodPais.Value)

                    .CommandText = sb.ToString()
                    .ExecuteNonQuery()

                    sb = New StringBuilder

                    If DBControl.UtilizarLinkServer Then
                        ' The key is formatted into the text rather than passed as a parameter.
                        ' Since it is an Integer, 42 gives "DELETE FROM
                        ' SAPH_Historico.Hist.dbo.PAISES WHERE COD_PAIS = 42 ".
                        sb.Append(String.Format("DELETE FROM {1} WHERE COD_PAIS = {0} ", obj._CodPais.Value, String.Format("SAPH_Historico.{0}.dbo.PAISES", DBControl.UserDW)))

                    Else
                        sb.Append(String.Format("DELETE FROM {1} WHERE COD_PAIS = {0} ", obj._CodPais.Value, String.Format("{0}.dbo.PAISES", DBControl.UserDW)))
                    End If
                    .CommandText = sb.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bExtTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch exSql As SqlException
            ' A dependency error gets its own message; every other SqlException is reported as a
            ' general removal failure.
            If exSql.Number = SQL_POSSUI_DEPENDENCIAS Then
                oExc = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabPAISESSingular")), exSql)
            Else
                oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPAISESSingular")), exSql)
            End If
            ' Unlike Salva, Remove does not throw from inside its Catch clauses. The error waits
            ' in oExc until the connection has been released below.
            If Not bExtTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPAISESSingular")), ex)
            If Not bExtTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Release happens before the throw below, so a failed removal still returns an obtained
        ' connection.
        If Not bExtTrans Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oExc IsNot Nothing Then
            Throw oExc
        End If
    End Sub

#End Region

#Region "Funções Auxiliares"

    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOPais)
        With oCmd
            If obj._CodPais IsNot Nothing Then
                .Parameters.AddWithValue("@COD_PAIS", obj._CodPais.Value)
            End If

            If obj._Ativo IsNot Nothing Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If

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
