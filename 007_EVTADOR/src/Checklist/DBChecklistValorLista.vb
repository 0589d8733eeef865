' Loads, lists, saves and deletes rows of the CHECKLIST_VALORES_LISTAS table, copying each row to
' and from a BOChecklistValorLista through its underscore fields. Every public method takes an
' optional transaction: with one, it runs on that transaction's connection and leaves commit,
' rollback and release to the caller; without one, it takes a connection from DBControl and
' releases it before returning. Reads are built from SqlSelect plus the WHERE clause from
' MontaFiltros and are mapped by CarregaDR. Salva and Remove bind values through
' ParametrosSqlCommand. Salva's update only succeeds when the stored TSTAMP still matches the one
' last read or saved.
Imports EVTADOR.Checklist
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

Namespace Checklist
''' <summary>
''' Every member is Shared and the class keeps no fields, so all state travels through the BO
''' object, the filter and the transaction argument.
''' </summary>
Public Class DBChecklistValorLista
    ''' <summary>
    ''' Fills obj from the row whose COD_CHECKLIST_VALOR_LISTA equals the given code and returns
    ''' True when such a row exists. On any database error the connection is released first and an
    ''' ApplicationException wrapping the cause is thrown.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOChecklistValorLista, CodChecklistValorLista As Integer, _
                        Optional ByVal Trans As Object = Nothing) As Boolean

        Dim objConn As SqlConnection = Nothing
        Dim sbSelect As StringBuilder
        Dim dr As SqlDataReader = Nothing
        Dim bRead As Boolean
        Dim aex As ApplicationException = Nothing

        ' Stays False when no row matches, in which case obj is left exactly as the caller passed
        ' it.
        Carrega = False

        ' Trans is typed Object, so Trans.Connection and the other calls on it below are resolved
        ' at run time against whatever transaction object the caller supplies.
        If Trans Is Nothing Then
            Try
                objConn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_VALORES_LISTASSingular")), ex)
            End Try
        Else
            objConn = Trans.Connection
        End If

        Try

            sbSelect = New StringBuilder

            sbSelect.Append(SqlSelect())

            ' SqlSelect ends with the table alias and a trailing space, so the WHERE clause can be
            ' appended directly.
            sbSelect.Append("WHERE  COD_CHECKLIST_VALOR_LISTA = @COD_CHECKLIST_VALOR_LISTA ")

            Using objCmd As New SqlCommand(sbSelect.ToString, objConn)
                objCmd.Parameters.AddWithValue("@COD_CHECKLIST_VALOR_LISTA", CodChecklistValorLista)
                If Not Trans Is Nothing Then objCmd.Transaction = Trans
                dr = objCmd.ExecuteReader()
                ' Only the first row is read; the key is expected to match at most one row.
                If dr.Read() Then
                    bRead = True
                    CarregaDR(dr, obj)
                    Carrega = True
                End If
                dr.Close()
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            ' The error is kept in aex rather than thrown here so the connection release below
            ' still runs before the caller sees it.
            aex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_VALORES_LISTASSingular")), ex)
        End Try

        ' A connection taken from a caller's transaction belongs to the caller and is not released
        ' here.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(objConn)

        If Not aex Is Nothing Then Throw aex

    End Function
    
    ''' <summary>
    ''' Looks up a row by the pair question code and VALOR, both compared with exact equality rather
    ''' than the LIKE used by MontaFiltros. Returns True and fills obj only when a row is found,
    ''' with the same connection and error handling as Carrega.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOChecklistValorLista, CodChecklistQuestao As Integer,  Valor As String,  _
          Optional ByVal Trans As Object = Nothing)
        Dim objConn As SqlConnection = Nothing
        Dim sbSelect As StringBuilder
        Dim dr As SqlDataReader = Nothing
        Dim bRead As Boolean
        Dim aex As ApplicationException = Nothing

        CarregaAK1 = False

        If Trans Is Nothing Then
            Try
                objConn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_VALORES_LISTASSingular")), ex)
            End Try
        Else
            objConn = Trans.Connection
        End If

        Try
            Using objCmd As New SqlCommand

                sbSelect = New StringBuilder

                sbSelect.Append(SqlSelect())

                sbSelect.Append("WHERE  VALOR = @VALOR ")
                objCmd.Parameters.AddWithValue("@VALOR", Valor)

                sbSelect.Append("AND  COD_CHECKLIST_QUESTAO = @CodChecklistQuestao ")
                objCmd.Parameters.AddWithValue("@CodChecklistQuestao", CodChecklistQuestao)

                objCmd.CommandText = sbSelect.ToString
                objCmd.Connection = objConn
                If Not Trans Is Nothing Then objCmd.Transaction = Trans
                dr = objCmd.ExecuteReader()
                If dr.Read() Then
                    bRead = True
                    CarregaDR(dr, obj)
                    CarregaAK1 = True
                End If
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            aex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_VALORES_LISTASSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(objConn)

        If Not aex Is Nothing Then Throw aex

    End Function

    ''' <summary>
    ''' Fills oList with one item per row (VALOR and code), sorted by VALOR, applying the filter and
    ''' leaving out every code whose value appears among the items of oExceptionList. Both lists are
    ''' used late bound through an Items collection.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroChecklistValorLista, oExceptionList As Object, Optional nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

        Dim objConn As SqlConnection = Nothing
        Dim sbSelect As StringBuilder
        Dim dr As SqlDataReader = Nothing, bWhere As Boolean
        Dim aex As ApplicationException = Nothing

        If Trans Is Nothing Then
            Try
                objConn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_VALORES_LISTASSingular")), ex)
            End Try
        Else
            objConn = Trans.Connection
        End If

        Try

            Using objCmd As New SqlCommand

                'SELECT 
                sbSelect = New StringBuilder

                sbSelect.Append("SELECT" & vbTab)
                ' With nMaxReg = 25 the text starts "SELECT\tTOP 25 COD_CHECKLIST_VALOR_LISTA,
                ' VALOR"; zero or a negative value leaves the result unlimited.
                If nMaxReg > 0 Then sbSelect.AppendFormat("TOP {0} ", nMaxReg.ToString)
                sbSelect.Append("COD_CHECKLIST_VALOR_LISTA, VALOR ")
                ' The alias P is required because MontaFiltros prefixes every column with "P.".
                sbSelect.Append("FROM" & vbTab & "CHECKLIST_VALORES_LISTAS AS P ")

                '>>>>>>>>> FILTROS
                MontaFiltros(Filtro, sbSelect, objCmd, bWhere)

                ' bWhere, set by MontaFiltros, decides whether the exclusion starts a WHERE clause
                ' or is joined with AND.
                If Not (oExceptionList Is Nothing) Then
                    If oExceptionList.Items.Count > 0 Then
                        If Not bWhere Then
                            sbSelect.Append(" WHERE ")
                            bWhere = True
                        Else
                            sbSelect.Append(" AND ")
                        End If
                        ' With three exception items this builds "NOT IN (
                        ' @Excecao0,@Excecao1,@Excecao2 )", one numbered parameter per item; an
                        ' empty exception list adds no clause at all.
                        sbSelect.Append(" COD_CHECKLIST_VALOR_LISTA NOT IN ( ")
                        Dim sb As New Text.StringBuilder
                        Dim li As SyleNia.ListItem
                        Dim nExcecao As Integer = 0
                        For Each li In oExceptionList.Items
                            If sb.Length > 0 Then sb.Append(",")
                            sb.Append("@Excecao" & nExcecao)
                            objCmd.Parameters.AddWithValue("@Excecao" & nExcecao, li.Value)
                            nExcecao += 1
                        Next
                        sbSelect.Append(sb.ToString)
                        sbSelect.Append(" ) ")
                    End If
                End If
                '>>>>>>>>> FIM FILTROS


                sbSelect.Append("ORDER BY VALOR ")


                objCmd.CommandText = sbSelect.ToString
                objCmd.Connection = objConn
                If Not Trans Is Nothing Then objCmd.Transaction = Trans
                dr = objCmd.ExecuteReader()
                ' The list is cleared only once the query has run, so a failure while building or
                ' executing the command leaves the previous items in place.
                oList.Items.Clear()
                Do While dr.Read()
                    ' Column 1 is VALOR and column 0 is COD_CHECKLIST_VALOR_LISTA, matching the
                    ' order of the SELECT list above.
                    oList.Items.Add(New SyleNia.ListItem(dr(1), dr(0)))
                Loop
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            aex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCHECKLIST_VALORES_LISTASSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(objConn)

        If Not aex Is Nothing Then Throw aex

    End Sub

    ''' <summary>
    ''' Returns every row matching the filter, optionally limited to nMaxReg rows, as a typed array
    ''' of fully loaded BO objects in the order the database returns them.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistValorLista, Optional nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOChecklistValorLista()

        Dim objConn As SqlConnection = Nothing
        Dim sbSelect As StringBuilder
        Dim dr As SqlDataReader = Nothing, bWhere As Boolean
        Dim aex As ApplicationException = Nothing
        Dim arrBO As New ArrayList, obj As BOChecklistValorLista

        If Trans Is Nothing Then
            Try
                objConn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_VALORES_LISTASSingular")), ex)
            End Try
        Else
            objConn = Trans.Connection
        End If

        Try

            Using objCmd As New SqlCommand

                'SELECT 
                sbSelect = New StringBuilder

                ' When nMaxReg > 0, the Replace just below turns the leading "SELECT" into "SELECT
                ' TOP n", so 10 gives "SELECT TOP 10\tCONFORME ...". It has to run before
                ' MontaFiltros appends its text, because Replace acts on every "SELECT" in the
                ' builder.
                sbSelect.Append(SqlSelect())

                'TOP
                If nMaxReg > 0 Then sbSelect.Replace("SELECT", String.Format("SELECT TOP {0}",  nMaxReg.ToString))


                'FILTROS
                MontaFiltros(Filtro, sbSelect, objCmd, bWhere)


                objCmd.CommandText = sbSelect.ToString
                objCmd.Connection = objConn
                If Not Trans Is Nothing Then objCmd.Transaction = Trans
                dr = objCmd.ExecuteReader()
                ' A new BO instance is created per row so each array element holds its own data.
                Do While dr.Read()
                    obj = New BOChecklistValorLista
                    CarregaDR(dr, obj)
                    arrBO.Add(obj)
                Loop
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            aex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabCHECKLIST_VALORES_LISTASSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(objConn)

        If Not aex Is Nothing Then Throw aex

        ' No match gives a zero-length array rather than Nothing; on error the exception is thrown
        ' above and this line is not reached.
        CarregaArray = arrBO.ToArray(GetType(BOChecklistValorLista))

    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChecklistValorLista, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

        If Not (Filtro Is Nothing) Then

            If Filtro.Conforme IsNot Nothing Then

                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.CONFORME = @Conforme ")
                oCmd.Parameters.AddWithValue("@Conforme", Filtro.Conforme.Value)

            End If

            ' Conforme, CodChecklistQuestao and CodChecklistValorLista are tested with IsNot
            ' Nothing and read through .Value, so an unset field adds no condition.
            If Filtro.CodChecklistQuestao IsNot Nothing Then

                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_CHECKLIST_QUESTAO = @CodChecklistQuestao ")
                oCmd.Parameters.AddWithValue("@CodChecklistQuestao", Filtro.CodChecklistQuestao.Value)

            End If

            If Filtro.CodChecklistValorLista IsNot Nothing Then

                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_CHECKLIST_VALOR_LISTA = @CodChecklistValorLista ")
                oCmd.Parameters.AddWithValue("@CodChecklistValorLista", Filtro.CodChecklistValorLista.Value)

            End If

            ' In VB a Nothing string compares equal to String.Empty, so both an unset and an empty
            ' Valor skip this condition.
            If Filtro.Valor <> String.Empty Then

                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' The value is passed as given, so any wildcards must come from the caller;
                ' without them LIKE compares the whole text.
                sb.Append("	P.VALOR LIKE @Valor ")
                oCmd.Parameters.AddWithValue("@Valor", Filtro.Valor)

            End If

            ' ** Tratamento específico de coluna: Timestamp
            If Filtro.Timestamp IsNot Nothing Then

                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' Keeps only rows whose stamp, cast to INT, is greater than the given value. The
                ' value is formatted into the SQL text instead of being bound as a parameter.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Builds the shared SELECT column list for Carrega, CarregaAK1 and CarregaArray, with the
    ''' table aliased as P. The text has no WHERE or ORDER BY, so callers can append to it freely.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sbSelect = New StringBuilder
        ' CarregaDR reads these columns by name, so each one used there must stay in this list
        ' under the same name.
        sbSelect.Append("SELECT" & vbTab & "CONFORME ")
        sbSelect.Append("	,COD_CHECKLIST_QUESTAO ")
        sbSelect.Append("	,COD_CHECKLIST_VALOR_LISTA ")
        sbSelect.Append("	,ORIENTACAO ")
        sbSelect.Append("	,VALOR ")
        ' TSTAMP is cast to INT so CarregaDR can read it with CInt. Salva compares it as INT for the
        ' concurrency check.
        sbSelect.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sbSelect.Append("FROM" & vbTab & "CHECKLIST_VALORES_LISTAS P ")
        Return sbSelect.ToString
    End Function

    ''' <summary>
    ''' Copies one reader row into obj's underscore fields. A NULL in a nullable column becomes
    ''' Nothing, and a NULL text column becomes String.Empty, so a loaded object never holds Nothing
    ''' for ORIENTACAO or VALOR.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOChecklistValorLista)

        If oDR.Item("CONFORME") IsNot DBNull.Value Then
            obj._Conforme = CBool(oDR.Item("CONFORME"))
        Else
            obj._Conforme = Nothing
        End If


        If oDR.Item("COD_CHECKLIST_QUESTAO") IsNot DBNull.Value Then
            obj._CodChecklistQuestao = CInt(oDR.Item("COD_CHECKLIST_QUESTAO"))
        Else
            obj._CodChecklistQuestao = Nothing
        End If


        If oDR.Item("COD_CHECKLIST_VALOR_LISTA") IsNot DBNull.Value Then
            obj._CodChecklistValorLista = CInt(oDR.Item("COD_CHECKLIST_VALOR_LISTA"))
        Else
            obj._CodChecklistValorLista = Nothing
        End If


        ' Because ParametrosSqlCommand saves an empty string as NULL, both NULL and '' in
        ' ORIENTACAO or VALOR load and save back as NULL.
        If oDR.Item("ORIENTACAO") IsNot DBNull.Value Then
            obj._Orientacao = CStr(oDR.Item("ORIENTACAO"))
        Else
            obj._Orientacao = String.Empty
        End If


        If oDR.Item("VALOR") IsNot DBNull.Value Then
            obj._Valor = CStr(oDR.Item("VALOR"))
        Else
            obj._Valor = String.Empty
        End If

        ' ** Tratamento específico de coluna: Timestamp
        If oDR.Item("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CInt(oDR.Item("TSTAMP"))
        Else
            obj._Tstamp = Nothing
        End If

    End Sub


    ''' <summary>
    ''' Inserts obj when it has no code and otherwise updates it. It writes back the new identity
    ''' and the current stamp so obj matches the stored row. Without a caller's transaction it
    ''' opens, commits or rolls back its own. A failed write throws an ApplicationException whose
    ''' message depends on the SQL error number.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOChecklistValorLista, Optional ByVal Trans As Object = Nothing)
        Dim objConn As SqlClient.SqlConnection = Nothing
        Dim sqlSql As System.Text.StringBuilder
        Dim aex As ApplicationException = Nothing
        Dim bExterno As Boolean
        Dim bInsert As Boolean


        If Trans Is Nothing Then
            bExterno = False
            Try
                objConn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_VALORES_LISTASSingular")), ex)
            End Try
        Else
            bExterno = True
            objConn = Trans.Connection
        End If

        Try

            ' The insert, the identity read and the stamp read must share one transaction, so a
            ' failure in any of them undoes the whole save.
            If Not bExterno Then Trans = objConn.BeginTransaction
            Using objCmd As New SqlClient.SqlCommand
                objCmd.Connection = objConn
                objCmd.Transaction = Trans
                sqlSql = New System.Text.StringBuilder
                With objCmd
                    ' A Nothing code marks a new object; the key is left to the database and read
                    ' back after the insert.
                    If obj._CodChecklistValorLista Is Nothing Then
                        bInsert = True
                        sqlSql.Append("INSERT INTO CHECKLIST_VALORES_LISTAS( ")
                        sqlSql.Append("	COD_CHECKLIST_QUESTAO ")
                        sqlSql.Append("	,CONFORME ")
                        sqlSql.Append("	,ORIENTACAO ")
                        sqlSql.Append("	,VALOR ")
                        sqlSql.Append(") VALUES ( ")
                        sqlSql.Append("	@COD_CHECKLIST_QUESTAO ")
                        sqlSql.Append("	,@CONFORME ")
                        sqlSql.Append("	,@ORIENTACAO ")
                        sqlSql.Append("	,@VALOR ")
                        sqlSql.Append(") ")
                    Else
                        sqlSql.Append("UPDATE CHECKLIST_VALORES_LISTAS SET ")
                        sqlSql.Append("	COD_CHECKLIST_QUESTAO = @COD_CHECKLIST_QUESTAO ")
                        sqlSql.Append("	,CONFORME = @CONFORME ")
                        sqlSql.Append("	,ORIENTACAO = @ORIENTACAO ")
                        sqlSql.Append("	,VALOR = @VALOR ")
                        sqlSql.Append("WHERE	COD_CHECKLIST_VALOR_LISTA = @COD_CHECKLIST_VALOR_LISTA ")

                        ' ** Tratamento específico de coluna: Timestamp
                        sqlSql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        ' The update matches only when the caller's stamp equals the stored one,
                        ' so a row changed by someone else since it was loaded affects zero rows.
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' The remaining named parameters are added after @TSTAMP; order does not
                    ' matter because SqlClient binds them by name.
                    ParametrosSqlCommand(objCmd, obj)
                    .CommandText = sqlSql.ToString
                    ' Zero affected rows means the stamp or code no longer matches a row. The save
                    ' is rolled back when this method owns the transaction, and the concurrency
                    ' message is prepared.
                    If .ExecuteNonQuery = 0 Then
                        aex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCHECKLIST_VALORES_LISTASSingular")))
                        If Not bExterno Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try still runs the Finally block, which resets a failed insert and
                        ' releases the connection, before the Throw at the end of the method.
                        Exit Try
                    End If
                End With
                If bInsert Then
                    objCmd.Parameters.Clear()
                    ' This runs on the same connection and transaction right after the insert, so
                    ' @@IDENTITY returns the identity value that insert generated.
                    objCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodChecklistValorLista = CInt(objCmd.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back in its INT form, so the next update of this
                ' object compares against the current value.
                objCmd.Parameters.Clear()
                objCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHECKLIST_VALORES_LISTAS WHERE COD_CHECKLIST_VALOR_LISTA = @COD_CHECKLIST_VALOR_LISTA"
                objCmd.Parameters.AddWithValue("@COD_CHECKLIST_VALOR_LISTA", obj._CodChecklistValorLista.Value)
                obj._Tstamp = CInt(objCmd.ExecuteScalar())
            End Using
            If Not bExterno Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' Duplicate-key errors get a message saying VALOR must not repeat; every other SQL
            ' error gets the generic save message.
            Select Case ex.Number
                Case SQL_CHAVE_DUPLICADA, SQL_CHAVE_INDICE_DUPLICADA
                    aex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCHECKLIST_VALORES_LISTASSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmChecklistValorListasColVALOR"))), ex)
                Case Else
                    aex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_VALORES_LISTASSingular")), ex)
            End Select
            If Not bExterno AndAlso Trans IsNot Nothing Then
                ' After a commit or rollback a SqlTransaction's Connection is Nothing, so this
                ' skips rolling back a transaction that has already completed.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' The Finally block below still runs before this exception leaves the method.
            Throw aex
        Catch ex As Exception
            aex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_VALORES_LISTASSingular")), ex)
            If Not bExterno AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw aex
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If bInsert AndAlso aex IsNot Nothing Then obj._CodChecklistValorLista = Nothing : obj._Tstamp = Nothing
            ' Only a connection this method obtained itself is released; a caller's transaction
            ' keeps its connection open.
            If Not bExterno Then DBControl.ReleaseDBConnection(objConn)
        End Try
        ' Reached with aex set only through the Exit Try taken for the zero-rows case; the catch
        ' blocks throw on their own.
        If Not aex Is Nothing Then Throw aex
    End Sub

    ''' <summary>
    ''' Deletes the row with obj's code inside its own transaction unless the caller supplies one.
    ''' Errors are held in aex and thrown only after the connection is released, with a specific
    ''' message when the row still has dependent data.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOChecklistValorLista, Optional ByVal Trans As Object = Nothing)
        Dim objConn As SqlClient.SqlConnection = Nothing
        Dim sqlSql As System.Text.StringBuilder
        Dim aex As ApplicationException = Nothing
        Dim bExterno As Boolean

        If Trans Is Nothing Then
            bExterno = False
            Try
                objConn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_VALORES_LISTASSingular")), ex)
            End Try
        Else
            bExterno = True
            objConn = Trans.Connection
        End If

        Try
            If Not bExterno Then Trans = objConn.BeginTransaction
            Using objCmd As New SqlClient.SqlCommand
                objCmd.Connection = objConn
                objCmd.Transaction = Trans
                With objCmd
                    sqlSql = New System.Text.StringBuilder
                    sqlSql.Append("DELETE FROM CHECKLIST_VALORES_LISTAS ")
                    sqlSql.Append("WHERE	COD_CHECKLIST_VALOR_LISTA = @COD_CHECKLIST_VALOR_LISTA ")
                    ' Only the code identifies the row; unlike Salva, the stamp is not checked, so
                    ' the delete does not depend on when obj was loaded.
                    .Parameters.AddWithValue("@COD_CHECKLIST_VALOR_LISTA", obj._CodChecklistValorLista.Value)
                    .CommandText = sqlSql.ToString
                    ' The affected-row count is ignored, so deleting a code that no longer exists
                    ' completes without error.
                    .ExecuteNonQuery()
                End With
            End Using
            If Not bExterno Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' SQL_POSSUI_DEPENDENCIAS gets its own message; any other SQL error gets the generic
            ' removal message.
            Select Case ex.Number
                Case SQL_POSSUI_DEPENDENCIAS
                    aex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCHECKLIST_VALORES_LISTASSingular")), ex)
                Case Else
                    aex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHECKLIST_VALORES_LISTASSingular")), ex)
            End Select
            If Not bExterno AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            aex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCHECKLIST_VALORES_LISTASSingular")), ex)
            If Not bExterno AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Runs after both catch blocks, so even a failed delete releases a connection this method
        ' obtained itself.
        If Not bExterno Then DBControl.ReleaseDBConnection(objConn)
        If Not aex Is Nothing Then Throw aex
    End Sub

    ''' <summary>
    ''' Adds one parameter per column to oCmd from obj. Unset numeric and bit fields and empty
    ''' strings are sent as typed parameters holding DBNull.Value, so the database stores NULL for
    ''' them.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOChecklistValorLista)
        With oCmd

            ' The code parameter is added only for an existing row, where the UPDATE's WHERE
            ' clause and the stamp read in Salva use it; the INSERT does not reference it.
            If obj._CodChecklistValorLista IsNot Nothing Then _
                .Parameters.AddWithValue("@COD_CHECKLIST_VALOR_LISTA", obj._CodChecklistValorLista.Value)

            If obj._CodChecklistQuestao IsNot Nothing Then
                .Parameters.AddWithValue("@COD_CHECKLIST_QUESTAO", obj._CodChecklistQuestao)
            Else
                ' The explicit SqlDbType gives the parameter a type even though its value is
                ' DBNull.Value.
                .Parameters.Add("@COD_CHECKLIST_QUESTAO", SqlDbType.Int)
                .Parameters("@COD_CHECKLIST_QUESTAO").Value = System.DBNull.Value
            End If

            If obj._Conforme IsNot Nothing Then
                .Parameters.AddWithValue("@CONFORME", obj._Conforme)
            Else
                .Parameters.Add("@CONFORME", SqlDbType.Bit)
                .Parameters("@CONFORME").Value = System.DBNull.Value
            End If

            ' An empty string is stored as NULL rather than as '', matching how CarregaDR maps
            ' NULL back to String.Empty.
            If obj._Orientacao <> String.Empty Then
                .Parameters.AddWithValue("@ORIENTACAO", obj._Orientacao)
            Else
                .Parameters.Add("@ORIENTACAO", SqlDbType.VarChar)
                .Parameters("@ORIENTACAO").Value = System.DBNull.Value
            End If

            If obj._Valor <> String.Empty Then
                .Parameters.AddWithValue("@VALOR", obj._Valor)
            Else
                .Parameters.Add("@VALOR", SqlDbType.VarChar)
                .Parameters("@VALOR").Value = System.DBNull.Value
            End If

        End With
    End Sub

End Class
End Namespace
