' Reads, writes and deletes rows of the TERCEIRIZADAS table. Each method either opens a connection
' with GetDBConnection or reuses the connection of the transaction passed as Trans, and releases
' the connection only when it opened it. Reads build their SQL from SqlSelect or a column list,
' add conditions through MontaFiltros, and copy each row into a BOTerceirizada with CarregaDR.
' Failures are stored as an ApplicationException and thrown only after cleanup. Salva and Remove
' run inside one transaction, their own unless Trans is given, and repeat each change on a second
' TERCEIRIZADAS table named through UserDW.
Imports System.ApplicationException
Imports SAPHPBO.DBControl
Imports TeldeRex

Public Class DBTerceirizada

#Region "Carrega Objeto..."

    ''' <summary>
    ''' Loads the row whose COD_TERCEIRIZADA equals CodTerceirizada into obj and returns True. It
    ''' returns False and leaves obj unchanged when no row matches. Without Trans the database comes
    ''' from obj.CurrentDB; with Trans the command joins that transaction and the connection stays
    ''' open for the caller.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOTerceirizada, ByVal CodTerceirizada As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim strSQL As Text.StringBuilder
        Dim ApplicationException As System.ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRetorno As Boolean = False

        ' A connection failure is thrown at once, because nothing has been opened yet that would
        ' need releasing.
        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTERCEIRIZADASSingular")), ex)
            End Try
        Else
            ' Trans is late-bound, so it only needs a Connection member here; it is later cast to
            ' SqlTransaction for the command.
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            strSQL = New Text.StringBuilder

            strSQL.Append(SqlSelect)

            ' SqlSelect ends with the FROM clause and has no WHERE, so the condition can be
            ' appended directly; the code travels as a parameter.
            strSQL.Append("WHERE  COD_TERCEIRIZADA = @COD_TERCEIRIZADA ")

            Using oCmd As New SqlClient.SqlCommand(strSQL.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_TERCEIRIZADA", CodTerceirizada)
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, System.Data.SqlClient.SqlTransaction)
                oDR = oCmd.ExecuteReader
                ' Only the first row is read; any further rows are ignored.
                If oDR.Read Then
                    bRetorno = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' The exception is stored rather than thrown so that the connection release below
            ' still runs before it is raised.
            FechaDataReader(oDR)
            ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabTERCEIRIZADASSingular")), ex)
        End Try

        ' A connection taken from a caller's transaction belongs to the caller and is never
        ' released here.
        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If

        If ApplicationException IsNot Nothing Then
            Throw ApplicationException
        End If

        Return bRetorno
    End Function

    ''' <summary>
    ''' Works the same way as Carrega, but matches NOME by plain equality, unlike the LIKE used for
    ''' Nome in MontaFiltros. The found flag is returned the same way.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOTerceirizada, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim strSQL As Text.StringBuilder
        Dim ApplicationException As System.ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRetorno As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTERCEIRIZADASSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                strSQL = New Text.StringBuilder

                strSQL.Append(SqlSelect)

                strSQL.Append("WHERE  NOME = @NOME ")

                oCmd.Parameters.AddWithValue("@NOME", Nome)

                oCmd.CommandText = strSQL.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, System.Data.SqlClient.SqlTransaction)
                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bRetorno = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing oDR means that a failure after this point hands FechaDataReader Nothing
                ' instead of the reader that was already closed.
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabTERCEIRIZADASSingular")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If

        If ApplicationException IsNot Nothing Then
            Throw ApplicationException
        End If

        Return bRetorno
    End Function

    ''' <summary>
    ''' Refills oList.Items with one item per row, using NOME as text and COD_TERCEIRIZADA as value,
    ''' sorted by name. Rows must match Filtro, and codes already present in oExceptionList are left
    ''' out. Both lists are late-bound and only need an Items collection. UseDB is used only when no
    ''' Trans is given.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTerceirizada, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim strSQL As Text.StringBuilder
        Dim ApplicationException As System.ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTERCEIRIZADASSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand

                strSQL = New Text.StringBuilder

                ' Selects only the two columns the list needs, with alias P so the P.-prefixed
                ' conditions from MontaFiltros resolve. TOP is written only when nMaxReg > 0, so 0
                ' or a negative value means no limit; nMaxReg = 50 gives "SELECT<tab>TOP 50
                ' COD_TERCEIRIZADA, NOME".
                strSQL.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then strSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
                strSQL.Append("COD_TERCEIRIZADA, NOME ")
                strSQL.Append("FROM" & vbTab & "TERCEIRIZADAS AS P ")

                ' bWhere tracks whether WHERE was already written. MontaFiltros sets
                ' it so the exclusion clause knows to use AND.
                MontaFiltros(Filtro, strSQL, oCmd, bWhere)

                'Exceções da lista
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    ' The exclusion joins the filter conditions with AND, or starts the WHERE
                    ' clause when MontaFiltros added nothing.
                    If Not bWhere Then
                        strSQL.Append(" WHERE ")
                        bWhere = True
                    Else
                        strSQL.Append(" AND ")
                    End If

                    strSQL.Append(" COD_TERCEIRIZADA NOT IN ( ")

                    ' Each Value is parsed as an Integer and rewritten, so only numbers enter the
                    ' IN list. For example, values "3" and "17" give "NOT IN ( 3,17 )". A
                    ' non-numeric Value throws, and the Catch turns it into the list-load error.
                    Dim sExcept As New Text.StringBuilder
                    For Each loItem As SyleNia.ListItem In oExceptionList.Items
                        If sExcept.Length > 0 Then
                            sExcept.Append(",")
                        End If
                        sExcept.Append(Integer.Parse(loItem.Value).ToString)
                    Next

                    strSQL.Append(sExcept.ToString)
                    strSQL.Append(" ) ")
                End If

                ' Column 2 of this select is NOME.
                strSQL.Append("ORDER BY 2 ")

                oCmd.CommandText = strSQL.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, System.Data.SqlClient.SqlTransaction)
                oDR = oCmd.ExecuteReader
                ' The list is cleared only after the query has started, so a failure before that
                ' keeps the old items. A failure while reading leaves a partly filled list.
                oList.Items.Clear()
                While oDR.Read
                    ' Column 1 (NOME) becomes the text and column 0 (COD_TERCEIRIZADA) becomes the
                    ' value, converted to a string.
                    oList.Items.Add(New SyleNia.ListItem(oDR(1).ToString, CType(oDR(0), String)))
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabTERCEIRIZADASSingular")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If

        If ApplicationException IsNot Nothing Then
            Throw ApplicationException
        End If

    End Sub

    ''' <summary>
    ''' Returns every row matching Filtro as a new BOTerceirizada, up to nMaxReg when that is
    ''' positive. It returns an empty array when no row matches.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroTerceirizada, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOTerceirizada()
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim strSQL As Text.StringBuilder
        Dim ApplicationException As System.ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oArList As ArrayList = New ArrayList

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTERCEIRIZADASSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand

                Dim oTerceirizada As BOTerceirizada

                strSQL = New Text.StringBuilder

                strSQL.Append(SqlSelect)

                ' TOP is inserted by rewriting the text "SELECT" in SqlSelect's output; nMaxReg =
                ' 10 gives "SELECT TOP 10<tab>ATIVO ...".
                If nMaxReg > 0 Then strSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))

                MontaFiltros(Filtro, strSQL, oCmd, bWhere)

                oCmd.CommandText = strSQL.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, System.Data.SqlClient.SqlTransaction)
                oDR = oCmd.ExecuteReader
                While oDR.Read
                    oTerceirizada = New BOTerceirizada
                    ' CurrentDB is set so that later loads through this object, such as Carrega,
                    ' use the same database the row came from.
                    oTerceirizada.CurrentDB = UseDB
                    CarregaDR(oDR, oTerceirizada)
                    oArList.Add(oTerceirizada)
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabTERCEIRIZADASSingular")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If

        If ApplicationException IsNot Nothing Then
            Throw ApplicationException
        End If

        ' ToArray with the element type gives a typed BOTerceirizada array instead of Object().
        Return CType(oArList.ToArray(GetType(BOTerceirizada)), BOTerceirizada())
    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTerceirizada, ByRef sb As System.Text.StringBuilder, ByRef oCmd As System.Data.SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro Is Nothing Then Exit Sub

        ' The fields are nullable, so Nothing means no condition while False or 0 still filters.
        If Filtro.Ativo IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("" & vbTab & "P.ATIVO = @Ativo ")
            oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
        End If

        If Filtro.CodTerceirizada IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("" & vbTab & "P.COD_TERCEIRIZADA = @CodTerceirizada ")
            oCmd.Parameters.AddWithValue("@CodTerceirizada", Filtro.CodTerceirizada.Value)
        End If

        ' VB string comparison treats Nothing as equal to String.Empty, so an unset Nome adds no
        ' condition either.
        If Filtro.Nome <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' Nome is used as a LIKE pattern as given; the caller supplies any wildcards, so "Ab%"
            ' matches names that start with "Ab".
            sb.Append("" & vbTab & "P.NOME LIKE @Nome ")
            oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
        End If

    End Sub

    ''' <summary>
    ''' Shared column list for reads that go through CarregaDR. It has no WHERE, so callers append
    ''' their conditions after the FROM clause.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim strSQL As Text.StringBuilder = New Text.StringBuilder

        strSQL.Append("SELECT" & vbTab & "ATIVO ")
        strSQL.Append(vbTab & ",COD_TERCEIRIZADA ")
        strSQL.Append(vbTab & ",NOME ")
        ' The timestamp is cast to INT so CarregaDR can read it as Integer?; Salva compares it
        ' in the same INT form for the concurrency check.
        strSQL.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        strSQL.Append("FROM" & vbTab & "TERCEIRIZADAS P ")

        Return strSQL.ToString
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's underscore fields. A DBNull becomes Nothing, except
    ''' NOME, which becomes String.Empty. The reader must expose the ATIVO, COD_TERCEIRIZADA, NOME
    ''' and TSTAMP columns, which is why the two-column list query does not use this method.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOTerceirizada)
        If oDR.Item("ATIVO") IsNot DBNull.Value Then
            ' Unboxing a boxed Boolean into Boolean? is allowed, so DirectCast works here; the
            ' same holds for the Integer? fields below.
            obj._Ativo = DirectCast(oDR.Item("ATIVO"), Boolean?)
        Else
            obj._Ativo = Nothing
        End If
        If oDR.Item("COD_TERCEIRIZADA") IsNot DBNull.Value Then
            obj._CodTerceirizada = DirectCast(oDR.Item("COD_TERCEIRIZADA"), Integer?)
        Else
            obj._CodTerceirizada = Nothing
        End If
        If oDR.Item("NOME") IsNot DBNull.Value Then
            obj._Nome = CType(oDR.Item("NOME"), String)
        Else
            obj._Nome = String.Empty
        End If
        If oDR.Item("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = DirectCast(oDR.Item("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
    End Sub

#End Region

#Region "Salva/Remove Objeto..."

    ''' <summary>
    ''' Inserts obj when _CodTerceirizada has no value and updates it otherwise, with a TSTAMP
    ''' concurrency check. It then reads back the new TSTAMP and repeats the change on the UserDW
    ''' copy of the table, all in one transaction. Without Trans it always uses eDatabases.Producao,
    ''' not obj.CurrentDB. On success obj carries its new code, after an insert, and its new Tstamp.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOTerceirizada, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim strSQL As Text.StringBuilder
        Dim ApplicationException As System.ApplicationException = Nothing
        Dim bNovo As Boolean

        ' exTrans records whether the caller owns the transaction; only when it is False does this
        ' method commit, roll back and release.
        Dim exTrans As Boolean

        If Trans Is Nothing Then
            exTrans = False
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTERCEIRIZADASSingular")), ex)
            End Try
        Else
            exTrans = True
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            If Not exTrans Then
                ' Both the main write and the copy write share this transaction, so they commit or
                ' roll back together.
                Trans = oConn.BeginTransaction()
            End If

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                ' With XACT_ABORT ON, SQL Server rolls back the whole transaction on a runtime
                ' error, which it requires for data changes through a linked server. The DW test
                ' matches the one that decides whether the copy write runs.
                If UtilizarLinkServer AndAlso Not oConn.Database.ToUpper.Contains("DW") Then
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If

                strSQL = New Text.StringBuilder
                With oCmd
                    ' The database assigns the code on insert, so COD_TERCEIRIZADA is not in the
                    ' column list.
                    If Not obj._CodTerceirizada.HasValue Then
                        bNovo = True
                        strSQL.Append("INSERT INTO TERCEIRIZADAS( ")
                        strSQL.Append(vbTab & "ATIVO ")
                        strSQL.Append(vbTab & ",NOME ")
                        strSQL.Append(") VALUES ( ")
                        strSQL.Append(vbTab & "@ATIVO ")
                        strSQL.Append(vbTab & ",@NOME ")
                        strSQL.Append(") ")
                    Else
                        strSQL.Append("UPDATE TERCEIRIZADAS SET ")
                        strSQL.Append(vbTab & "ATIVO = @ATIVO ")
                        strSQL.Append(vbTab & ",NOME = @NOME ")
                        strSQL.Append("WHERE" & vbTab & "COD_TERCEIRIZADA = @COD_TERCEIRIZADA ")
                        ' The update matches only while the stored TSTAMP, cast to INT, still
                        ' equals the value loaded into obj. For example, a value loaded as 1500 no
                        ' longer matches after another save moves it to 1502, and zero rows are
                        ' affected.
                        strSQL.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' @COD_TERCEIRIZADA is added only when the code has a value, so an insert
                    ' carries just @ATIVO and @NOME.
                    ParametrosSqlCommand(oCmd, obj)
                    .CommandText = strSQL.ToString
                    ' Zero rows means the row changed or no longer exists. Exit Try skips the
                    ' remaining steps, passes through Finally, and the stored exception is thrown
                    ' after the Try block.
                    If .ExecuteNonQuery = 0 Then
                        ApplicationException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTERCEIRIZADASSingular")))
                        If Not exTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                    ' The new TSTAMP is read back so obj can be saved again. After an insert the
                    ' row is found through @@IDENTITY, the last identity value created on this
                    ' connection.
                    .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM TERCEIRIZADAS WHERE COD_TERCEIRIZADA = " & If(bNovo, "@@IDENTITY", "@COD_TERCEIRIZADA")
                    obj._Tstamp = CInt(.ExecuteScalar)
                End With

                ' When the connected database name contains "DW" (compared in upper case), no copy
                ' write is made and only a new code is fetched.
                If Not oConn.Database.ToUpper.Contains("DW") Then
                    Dim sTable As String
                    If UtilizarLinkServer Then
                        ' With UtilizarLinkServer the copy table is reached through the
                        ' SAPH_Historico linked server, otherwise in a database on the same
                        ' server; UserDW "HIST" gives "SAPH_Historico.HIST.dbo.TERCEIRIZADAS".
                        sTable = String.Format("SAPH_Historico.{0}.dbo.TERCEIRIZADAS", UserDW)
                    Else
                        sTable = String.Format("{0}.dbo.TERCEIRIZADAS", UserDW)
                    End If

                    strSQL = New Text.StringBuilder

                    If bNovo Then
                        ' The parameters are cleared and rebuilt once the new code is known, so
                        ' the copy insert gets an explicit COD_TERCEIRIZADA and both tables hold
                        ' the same code.
                        oCmd.Parameters.Clear()
                        oCmd.CommandText = "SELECT @@IDENTITY"
                        obj._CodTerceirizada = CInt(oCmd.ExecuteScalar)
                        strSQL.Append(String.Format("INSERT INTO {0}(ATIVO, COD_TERCEIRIZADA, NOME ", sTable))
                        strSQL.Append(") VALUES ( ")
                        strSQL.Append(vbTab & "@ATIVO ")
                        strSQL.Append(vbTab & ",@COD_TERCEIRIZADA ")
                        strSQL.Append(vbTab & ",@NOME ")
                        strSQL.Append(") ")
                    Else
                        ' Clearing the parameters drops @TSTAMP; the copy update matches only by
                        ' code, without a timestamp check.
                        oCmd.Parameters.Clear()

                        strSQL.Append(String.Format("UPDATE {0} SET ", sTable))
                        strSQL.Append(vbTab & "ATIVO = @ATIVO ")
                        strSQL.Append(vbTab & ",NOME = @NOME ")
                        strSQL.Append("WHERE" & vbTab & "COD_TERCEIRIZADA = @COD_TERCEIRIZADA ")
                    End If

                    ParametrosSqlCommand(oCmd, obj)
                    oCmd.CommandText = strSQL.ToString
                    ' Zero rows here means the copy row was not found; this is reported as an
                    ' error and rolls back the main write as well.
                    If oCmd.ExecuteNonQuery = 0 Then
                        ApplicationException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabTERCEIRIZADASSingular")))
                        If Not exTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                ElseIf bNovo Then
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodTerceirizada = CInt(oCmd.ExecuteScalar)
                End If
            End Using

            ' A caller's transaction is left open for the caller to commit.
            If Not exTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' A duplicate key becomes an "already registered" message that names the NOME column
            ' as the one that cannot repeat; every other SQL error becomes the generic save error.
            Select Case ex.Number
                Case SQL_CHAVE_DUPLICADA, SQL_CHAVE_INDICE_DUPLICADA 'violaçăo da constraint única:  instruçăo INSERT foi finalizada.   -    Cannot insert duplicate key in object 'table name'.
                    ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabTERCEIRIZADASSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTerceirizadasColNOME"))), ex)
                Case Else
                    ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabTERCEIRIZADASSingular")), ex)
            End Select
            ' Rollback runs only while the transaction still has a connection. A transaction the
            ' server has already ended, for example under XACT_ABORT, reports Connection as
            ' Nothing, and calling Rollback then would throw.
            If Not exTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from the Catch still runs Finally, so the connection is released and a new
            ' object's code is reset.
            Throw ApplicationException
        Catch ex As Exception
            ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabTERCEIRIZADASSingular")), ex)
            If Not exTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ApplicationException
        Finally
            ' A new object whose save failed loses any code it picked up from SELECT @@IDENTITY,
            ' so a retry takes the insert path again.
            If bNovo AndAlso ApplicationException IsNot Nothing Then obj._CodTerceirizada = Nothing
            If Not exTrans Then
                ReleaseDBConnection(oConn)
            End If
        End Try

        ' Reached only through the Exit Try paths, after Finally has cleaned up.
        If ApplicationException IsNot Nothing Then
            Throw ApplicationException
        End If
    End Sub

    ''' <summary>
    ''' Deletes the object's parameter rows, its TERCEIRIZADAS row and the copy row, in that order
    ''' and in one transaction. obj._CodTerceirizada must have a value; otherwise reading .Value
    ''' throws and the error becomes the generic removal error. Row counts are not checked, so a
    ''' missing row is not reported, and unlike Salva the copy delete runs whatever the database
    ''' name.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOTerceirizada, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim strSQL As Text.StringBuilder
        Dim ApplicationException As System.ApplicationException = Nothing

        Dim exTrans As Boolean

        If Trans Is Nothing Then
            exTrans = False
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTERCEIRIZADASSingular")), ex)
            End Try
        Else
            exTrans = True
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            If Not exTrans Then
                Trans = oConn.BeginTransaction()
            End If

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                With oCmd

                    ' Here XACT_ABORT depends only on UtilizarLinkServer, with no check of the
                    ' database name.
                    If UtilizarLinkServer Then
                        oCmd.CommandText = "SET XACT_ABORT ON"
                        oCmd.ExecuteNonQuery()
                    End If

                    'Exclui ParametroTerceirizada
                    BOParametroTerceirizada.RemoveTerceirizada(obj.CodTerceirizada.Value, Trans)

                    ' This delete runs after the parameter rows for the same code have been
                    ' removed in this transaction.
                    strSQL = New Text.StringBuilder
                    strSQL.Append("DELETE FROM TERCEIRIZADAS ")
                    strSQL.Append("WHERE" & vbTab & "COD_TERCEIRIZADA = @COD_TERCEIRIZADA ")
                    .Parameters.AddWithValue("@COD_TERCEIRIZADA", obj._CodTerceirizada.Value)
                    .CommandText = strSQL.ToString
                    .ExecuteNonQuery()

                    strSQL = New Text.StringBuilder
                    If UtilizarLinkServer Then
                        ' The copy table is named as in Salva. The code is written into the SQL
                        ' text as a number, so the parameter still attached to the command is not
                        ' used by this statement.
                        strSQL.Append(String.Format("DELETE FROM {1} WHERE COD_TERCEIRIZADA = {0} ", obj._CodTerceirizada.Value, String.Format("SAPH_Historico.{0}.dbo.TERCEIRIZADAS", UserDW)))
                    Else
                        strSQL.Append(String.Format("DELETE FROM {1} WHERE COD_TERCEIRIZADA = {0} ", obj._CodTerceirizada.Value, String.Format("{0}.dbo.TERCEIRIZADAS", UserDW)))
                    End If

                    .CommandText = strSQL.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            If Not exTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' SQL_POSSUI_DEPENDENCIAS is turned into the dependency message; every other SQL error
            ' becomes the generic removal error.
            Select Case ex.Number
                Case SQL_POSSUI_DEPENDENCIAS    'instruçăo DELETE conflitou com a restriçăo do REFERENCE.  O conflito pode ocorrer no banco de dados 'x', tabela 'y', coluna 'z'.
                    ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabTERCEIRIZADASSingular")), ex)
                Case Else
                    ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabTERCEIRIZADASSingular")), ex)
            End Select
            ' Unlike Salva, both Catch blocks only store the exception, so the connection release
            ' below runs before it is thrown.
            If Not exTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabTERCEIRIZADASSingular")), ex)
            If Not exTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Only a connection this method opened is released.
        If Not exTrans Then
            ReleaseDBConnection(oConn)
        End If

        If ApplicationException IsNot Nothing Then
            Throw ApplicationException
        End If
    End Sub

    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOTerceirizada)
        With oCmd
            If obj._CodTerceirizada.HasValue Then .Parameters.AddWithValue("@COD_TERCEIRIZADA", obj._CodTerceirizada.Value)
            If obj._Ativo.HasValue Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit) : .Parameters("@ATIVO").Value = DBNull.Value
            End If
            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar) : .Parameters("@NOME").Value = DBNull.Value
            End If
        End With
    End Sub

#End Region

End Class
