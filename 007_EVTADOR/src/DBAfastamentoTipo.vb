' Maps rows of the AFASTAMENTO_TIPOS table to BOAfastamentoTipo objects and back. Shared methods
' load one row by code or by MOTIVO, load filtered arrays, fill a list with code and MOTIVO pairs,
' and save or delete a row. Each public method follows one pattern: take a connection from
' DBControl or borrow the one behind the caller's transaction, run parameterized SQL, wrap any
' failure in an ApplicationException with a localized message from ML, release only a connection
' it took itself, then throw. The readers share SqlSelect for the column list, MontaFiltros for
' the optional WHERE clause and CarregaDR for copying a row into an object. Salva checks the
' TSTAMP that CarregaDR stored to detect concurrent changes, so an object should be loaded before
' it is updated.
Imports SyleNia
Imports TeldeRex
Imports System.Data.SqlClient
Imports System.Text
Imports SAPHPBO
''' <summary>
''' All data-access members shown are Shared, so callers use the class without creating an instance.
''' </summary>
Public Class DBAfastamentoTipo

    Friend BOAfastamentoTipo As Object

#Region "Métodos Públicos de Acesso a Dados"

    ''' <summary>
    ''' Loads the row whose COD_AFASTAMENTO_TIPO equals CodAfastamentoTipo into obj and returns
    ''' True. When no row matches it returns False and leaves obj untouched. obj must not be
    ''' Nothing, because its CurrentDB picks the database when no transaction is passed. With Trans,
    ''' the query runs on that transaction's connection, which stays open for the caller.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOAfastamentoTipo, ByVal CodAfastamentoTipo As Int32, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim Conn As SqlConnection = Nothing, sql As StringBuilder, oAppEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing, bLoad As Boolean = False

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                ' No connection was obtained, so the error is thrown at once with nothing to
                ' release.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAFASTAMENTO_TIPOSSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try

            sql = New StringBuilder
            sql.Append(SqlSelect())
            sql.Append("WHERE " & " COD_AFASTAMENTO_TIPO = @COD_AFASTAMENTO_TIPO ")

            Using oCmd As New SqlCommand(sql.ToString, Conn)

                oCmd.Parameters.AddWithValue("@COD_AFASTAMENTO_TIPO", CodAfastamentoTipo)
                ' A command on a connection with a pending local transaction must be enlisted in
                ' it, or SqlClient refuses to execute it.
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader

                ' Only the first row is read; the WHERE tests the code for equality.
                If oDR.Read Then
                    bLoad = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()
            End Using

        Catch ex As Exception
            ' The error is kept instead of thrown so the connection release below still runs
            ' before it reaches the caller.
            DBControl.FechaDataReader(oDR)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabAFASTAMENTO_TIPOSSingular")), ex)
        End Try

        ' Only a connection taken here is released; a borrowed one belongs to whoever owns the
        ' transaction.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not oAppEx Is Nothing Then
            Throw oAppEx
        End If

        Return bLoad

    End Function

    ''' <summary>
    ''' Returns one new BOAfastamentoTipo for each row that passes Filtro, in the order the server
    ''' returns them, because no ORDER BY is added. When nothing matches it returns an empty array,
    ''' not Nothing. An nMaxReg of zero or less means no row limit.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroAfastamentoTipo, _
                                      Optional ByVal nMaxReg As Int32 = 0, _
                                      Optional ByVal Trans As Object = Nothing) As BOAfastamentoTipo()

        Dim Conn As SqlConnection = Nothing, sql As StringBuilder, oAppEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing, bWhere As Boolean = False
        Dim alObjs As New ArrayList, oObj As BOAfastamentoTipo

        If Trans Is Nothing Then
            Try
                ' Without a transaction this reads the Producao database, since there is no object
                ' here to supply CurrentDB.
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("AfastamentoTipo: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect())
                ' Puts TOP into the shared select text; for nMaxReg = 50 the text starts "SELECT
                ' TOP 50" followed by the tab and ATIVO. SqlSelect contains the word SELECT only
                ' once, so only that spot changes.
                If nMaxReg > 0 Then sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))

                ' bWhere starts False, so the first filter condition opens the WHERE clause.
                MontaFiltros(Filtro, sql, oCmd, bWhere)

                oCmd.CommandText = sql.ToString
                oCmd.Connection = Conn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader

                While oDR.Read
                    ' A fresh object per row is needed because CarregaDR overwrites every field of
                    ' the object it is given.
                    oObj = New BOAfastamentoTipo
                    CarregaDR(oDR, oObj)
                    alObjs.Add(oObj)
                End While

                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oAppEx = New ApplicationException("Erro durante a carga do array de AfastamentoTipo. ", ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not oAppEx Is Nothing Then
            Throw oAppEx
        End If

        ' ToArray with the element type builds a typed array, which is what lets the DirectCast to
        ' BOAfastamentoTipo() succeed.
        Return DirectCast(alObjs.ToArray(GetType(BOAfastamentoTipo)), BOAfastamentoTipo())

    End Function

    ''' <summary>
    ''' Loads the row whose MOTIVO equals Motivo into obj and returns True, or returns False when
    ''' none matches. This is an equality test, unlike the LIKE used by MontaFiltros. The function
    ''' has no As clause, so the Boolean result is returned typed as Object.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOAfastamentoTipo, _
                                          ByVal Motivo As String, _
                                          Optional ByVal Trans As Object = Nothing)

        Dim Conn As SqlConnection = Nothing, sql As StringBuilder, oAppEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing, bLoad As Boolean = False

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAFASTAMENTO_TIPOSSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect())
                sql.Append("WHERE " & " MOTIVO = @MOTIVO ")

                oCmd.Parameters.AddWithValue("@MOTIVO", Motivo)

                oCmd.CommandText = sql.ToString
                oCmd.Connection = Conn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader

                ' If several rows share the same MOTIVO, only the first one returned is copied
                ' into obj.
                If oDR.Read Then
                    bLoad = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabAFASTAMENTO_TIPOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not oAppEx Is Nothing Then
            Throw oAppEx
        End If

        Return bLoad

    End Function

    ''' <summary>
    ''' Fills oList with one item per row, holding MOTIVO and the code as text, sorted by MOTIVO,
    ''' and leaves out every code whose value appears in oExceptionList. Both lists are late bound:
    ''' each needs an Items collection, and each exception item needs a Value. oList is cleared only
    ''' after the query has run, so a failure while building or executing the query leaves its old
    ''' items in place.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                                                      ByVal Filtro As FiltroAfastamentoTipo, _
                                                      ByVal oExceptionList As Object, _
                                                      Optional ByVal nMaxReg As Int32 = 0, _
                                                      Optional ByVal Trans As Object = Nothing, _
                                                      Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        Dim Conn As SqlConnection = Nothing, sql As StringBuilder, oAppEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing, bWhere As Boolean = False
        Dim oParam As ListItem

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAFASTAMENTO_TIPOSSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand

                sql = New StringBuilder
                ' The select text is built here instead of taken from SqlSelect because only the
                ' code and MOTIVO are needed. The alias P is kept so the P.-prefixed conditions
                ' from MontaFiltros still resolve.
                sql.Append("SELECT" & vbTab)
                ' TOP goes right after SELECT and its tab; nMaxReg = 10 gives SELECT, a tab, then
                ' "TOP 10 COD_AFASTAMENTO_TIPO, MOTIVO".
                If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString)

                sql.Append("COD_AFASTAMENTO_TIPO, MOTIVO ")
                sql.Append("FROM" & vbTab & "AFASTAMENTO_TIPOS AS P ")

                MontaFiltros(Filtro, sql, oCmd, bWhere)

                ' A missing or empty exception list adds no condition, so an empty NOT IN ( )
                ' never reaches the server.
                If Not oExceptionList Is Nothing Then
                    If oExceptionList.Items.Count > 0 Then

                        ' bWhere, as left by MontaFiltros, decides whether this condition opens
                        ' the WHERE clause or joins with AND.
                        If Not bWhere Then
                            sql.Append(" WHERE ")
                            bWhere = True
                        Else
                            sql.Append(" AND ")
                        End If
                        sql.Append(" COD_AFASTAMENTO_TIPO NOT IN ( ")
                        Dim sBuff As New StringBuilder
                        Dim nExc As Int32 = 0
                        ' Each exception value becomes its own numbered parameter. With two items
                        ' valued 3 and 7 the text reads "COD_AFASTAMENTO_TIPO NOT IN ( @EXC0,@EXC1
                        ' )", with @EXC0 = 3 and @EXC1 = 7.
                        For Each oParam In oExceptionList.Items
                            If sBuff.Length > 0 Then sBuff.Append(",")
                            sBuff.Append("@EXC" & nExc.ToString)
                            oCmd.Parameters.AddWithValue("@EXC" & nExc.ToString, oParam.Value)
                            nExc += 1
                        Next
                        sql.Append(sBuff.ToString)
                        sql.Append(" ) ")
                    End If
                End If

                ' ORDER BY 2 sorts on the second selected column, MOTIVO.
                sql.Append("ORDER BY 2 ")

                oCmd.CommandText = sql.ToString
                oCmd.Connection = Conn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader

                oList.Items.Clear()
                While oDR.Read
                    ' Column 1 is MOTIVO and column 0 is the code, which is turned into text for
                    ' the item.
                    oList.Items.Add(New SyleNia.ListItem(oDR(1), CStr(oDR(0))))
                End While

                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabAFASTAMENTO_TIPOSPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not oAppEx Is Nothing Then
            Throw oAppEx
        End If

    End Sub

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroAfastamentoTipo, _
                                              ByRef sb As StringBuilder, _
                                              ByRef oCmd As SqlCommand, _
                                              ByRef bWhere As Boolean)

        If Not Filtro Is Nothing Then
            ' Conditions combine with AND, so setting both Ativo and CodCentral returns only rows
            ' that match both.
            If Filtro.Ativo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.ATIVO = @Ativo ")
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If
            If Filtro.CodAfastamentoTipo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_AFASTAMENTO_TIPO = @CodAfastamentoTipo ")
                oCmd.Parameters.AddWithValue("@CodAfastamentoTipo", Filtro.CodAfastamentoTipo.Value)
            End If
            If Filtro.CodAfastamentoTipoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_AFASTAMENTO_TIPO >= @CodAfastamentoTipoI ")
                oCmd.Parameters.AddWithValue("@CodAfastamentoTipoI", Filtro.CodAfastamentoTipoI.Value)
            End If
            If Filtro.CodAfastamentoTipoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_AFASTAMENTO_TIPO <= @CodAfastamentoTipoF ")
                oCmd.Parameters.AddWithValue("@CodAfastamentoTipoF", Filtro.CodAfastamentoTipoF.Value)
            End If
            If Filtro.CodCentral.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_CENTRAL = @CodCentral ")
                oCmd.Parameters.AddWithValue("@CodCentral", Filtro.CodCentral.Value)
            End If
            If Filtro.CodCentralI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_CENTRAL >= @CodCentralI ")
                oCmd.Parameters.AddWithValue("@CodCentralI", Filtro.CodCentralI.Value)
            End If
            If Filtro.CodCentralF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_CENTRAL <= @CodCentralF ")
                oCmd.Parameters.AddWithValue("@CodCentralF", Filtro.CodCentralF.Value)
            End If
            If Filtro.DiasConcedidos.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.DIAS_CONCEDIDOS = @DiasConcedidos ")
                oCmd.Parameters.AddWithValue("@DiasConcedidos", Filtro.DiasConcedidos.Value)
            End If
            If Filtro.DiasConcedidosI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.DIAS_CONCEDIDOS >= @DiasConcedidosI ")
                oCmd.Parameters.AddWithValue("@DiasConcedidosI", Filtro.DiasConcedidosI.Value)
            End If
            If Filtro.DiasConcedidosF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.DIAS_CONCEDIDOS <= @DiasConcedidosF ")
                oCmd.Parameters.AddWithValue("@DiasConcedidosF", Filtro.DiasConcedidosF.Value)
            End If
            ' In Visual Basic, Nothing compares equal to String.Empty, so a Nothing Motivo also
            ' adds no condition.
            If Filtro.Motivo <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The value is used as a LIKE pattern exactly as given, so wildcards such as %
                ' must already be in Filtro.Motivo; without them the test acts as an equality
                ' match.
                sb.Append(vbTab & "P.MOTIVO LIKE @Motivo ")
                oCmd.Parameters.AddWithValue("@Motivo", Filtro.Motivo)
            End If
        End If

    End Sub

#End Region

#Region "Métodos Privados de Acesso a Dados"

    ''' <summary>
    ''' Returns the shared column list and FROM clause with no WHERE, ending in a space so callers
    ''' can append conditions directly. Column names here must match those CarregaDR reads, since it
    ''' looks columns up by name.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sql As New StringBuilder

        sql.Append("SELECT" & vbTab & "ATIVO ")
        sql.Append(vbTab & ",COD_AFASTAMENTO_TIPO ")
        sql.Append(vbTab & ",COD_CENTRAL ")
        sql.Append(vbTab & ",DIAS_CONCEDIDOS ")
        sql.Append(vbTab & ",MOTIVO ")
        ' TSTAMP is cast to INT so it fits the Int32? field; Salva compares it as INT for the
        ' concurrency comparison.
        sql.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sql.Append("FROM" & vbTab & "AFASTAMENTO_TIPOS AS P ")

        Return sql.ToString

    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's fields, turning DBNull into Nothing, or into
    ''' String.Empty for MOTIVO. Every field is overwritten, so no value from an earlier load
    ''' survives. The reader must expose all six columns produced by SqlSelect.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOAfastamentoTipo)

        If oDR("ATIVO") IsNot DBNull.Value Then
            ' DirectCast unboxes directly to the nullable type, so the column's SQL type must map
            ' exactly: bit to Boolean here and int to Int32 for the other numeric fields.
            obj._Ativo = DirectCast(oDR("ATIVO"), Boolean?)
        Else
            obj._Ativo = Nothing
        End If
        If oDR("COD_AFASTAMENTO_TIPO") IsNot DBNull.Value Then
            obj._CodAfastamentoTipo = DirectCast(oDR("COD_AFASTAMENTO_TIPO"), Int32?)
        Else
            obj._CodAfastamentoTipo = Nothing
        End If
        If oDR("COD_CENTRAL") IsNot DBNull.Value Then
            obj._CodCentral = DirectCast(oDR("COD_CENTRAL"), Int32?)
        Else
            obj._CodCentral = Nothing
        End If
        If oDR("DIAS_CONCEDIDOS") IsNot DBNull.Value Then
            obj._DiasConcedidos = DirectCast(oDR("DIAS_CONCEDIDOS"), Int32?)
        Else
            obj._DiasConcedidos = Nothing
        End If
        If oDR("MOTIVO") IsNot DBNull.Value Then
            obj._Motivo = CStr(oDR("MOTIVO"))
        Else
            ' Salva writes an empty MOTIVO back as NULL, so NULL survives a load followed by a
            ' save.
            obj._Motivo = String.Empty
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = DirectCast(oDR("TSTAMP"), Int32?)
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

#End Region

#Region "Métodos Públicos de Acesso a Dados para Gravação"

    ''' <summary>
    ''' Inserts obj when its code is Nothing and updates it otherwise, in a transaction of its own
    ''' when none is passed. After a successful write the object holds the new identity code (on
    ''' insert) and the current TSTAMP. If the write changes zero rows, for example an update whose
    ''' code is gone or whose TSTAMP is out of date, an error is raised instead of passing silently.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOAfastamentoTipo, Optional ByVal Trans As Object = Nothing)

        Dim Conn As SqlConnection = Nothing, sql As StringBuilder, oAppEx As ApplicationException = Nothing
        Dim bExternalTrans As Boolean, bInsert As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAFASTAMENTO_TIPOSSingular")), ex)
            End Try
        Else
            ' bExternalTrans is True when the caller supplied the transaction. The caller then owns
            ' commit, rollback and the connection; this method only begins, commits and rolls back
            ' a transaction it opened itself.
            bExternalTrans = True
            Conn = Trans.Connection
        End If

        Try

            ' The method's own transaction covers the write and the read-back queries below, so
            ' they commit or roll back together.
            If Not bExternalTrans Then
                Trans = Conn.BeginTransaction
            End If
            Using oCmd As New SqlCommand
                oCmd.Connection = Conn
                oCmd.Transaction = Trans
                sql = New StringBuilder
                With oCmd
                    ' A Nothing code is what selects the insert. The code column is left out of
                    ' the INSERT because the database assigns it, and it is read back afterwards.
                    If obj._CodAfastamentoTipo Is Nothing Then
                        bInsert = True
                        sql.Append("INSERT INTO AFASTAMENTO_TIPOS( ")
                        sql.Append(vbTab & "ATIVO ")
                        sql.Append(vbTab & ",COD_CENTRAL ")
                        sql.Append(vbTab & ",DIAS_CONCEDIDOS ")
                        sql.Append(vbTab & ",MOTIVO ")
                        sql.Append(") VALUES ( ")
                        sql.Append(vbTab & "@ATIVO ")
                        sql.Append(vbTab & ",@COD_CENTRAL ")
                        sql.Append(vbTab & ",@DIAS_CONCEDIDOS ")
                        sql.Append(vbTab & ",@MOTIVO ")
                        sql.Append(") ")
                    Else
                        sql.Append("UPDATE AFASTAMENTO_TIPOS SET ")
                        sql.Append(vbTab & "ATIVO = @ATIVO ")
                        sql.Append(vbTab & ",COD_CENTRAL = @COD_CENTRAL ")
                        sql.Append(vbTab & ",DIAS_CONCEDIDOS = @DIAS_CONCEDIDOS ")
                        sql.Append(vbTab & ",MOTIVO = @MOTIVO ")

                        sql.Append("WHERE" & vbTab & "COD_AFASTAMENTO_TIPO = @COD_AFASTAMENTO_TIPO ")
                        .Parameters.AddWithValue("@COD_AFASTAMENTO_TIPO", obj._CodAfastamentoTipo.Value)
                        ' SqlSelect hands TSTAMP out as an INT, and here it is compared with
                        ' the stored row version cast to INT. If another save
                        ' changed the row since it was loaded, this WHERE matches nothing and the
                        ' update affects zero rows.
                        sql.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' A field without a value is written as NULL through a parameter whose type is
                    ' given explicitly, bit, int or varchar to match the column.
                    If obj._Ativo IsNot Nothing Then
                        .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
                    Else
                        .Parameters.Add("@ATIVO", SqlDbType.Bit)
                        .Parameters("@ATIVO").Value = System.DBNull.Value
                    End If
                    If obj._CodCentral IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_CENTRAL", obj._CodCentral.Value)
                    Else
                        .Parameters.Add("@COD_CENTRAL", SqlDbType.Int)
                        .Parameters("@COD_CENTRAL").Value = System.DBNull.Value
                    End If
                    If obj._DiasConcedidos IsNot Nothing Then
                        .Parameters.AddWithValue("@DIAS_CONCEDIDOS", obj._DiasConcedidos.Value)
                    Else
                        .Parameters.Add("@DIAS_CONCEDIDOS", SqlDbType.Int)
                        .Parameters("@DIAS_CONCEDIDOS").Value = System.DBNull.Value
                    End If
                    ' String.Empty and Nothing both store NULL, which matches CarregaDR reading
                    ' NULL back as String.Empty.
                    If obj._Motivo <> String.Empty Then
                        .Parameters.AddWithValue("@MOTIVO", obj._Motivo)
                    Else
                        .Parameters.Add("@MOTIVO", SqlDbType.VarChar)
                        .Parameters("@MOTIVO").Value = System.DBNull.Value
                    End If

                    .CommandText = sql.ToString

                    ' On zero changed rows, a transaction opened here is rolled back at once. A
                    ' caller's transaction is left for the caller to decide. The error is kept and
                    ' thrown only after the connection is released.
                    If .ExecuteNonQuery = 0 Then
                        oAppEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabAFASTAMENTO_TIPOSSingular")))
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' The jump leaves the With and Using blocks, so the command is disposed,
                        ' and then the Finally runs before the throw at the end.
                        GoTo RELEASE_OBJECTS
                    End If

                End With

                ' SELECT @@IDENTITY runs on the same connection and transaction as the insert, so
                ' the new code can be used for the TSTAMP read below and for later updates or
                ' removal.
                If bInsert Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodAfastamentoTipo = CInt(oCmd.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back in its INT form, so the next update of this
                ' object compares against the current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM AFASTAMENTO_TIPOS WHERE COD_AFASTAMENTO_TIPO = @COD_AFASTAMENTO_TIPO"
                oCmd.Parameters.AddWithValue("@COD_AFASTAMENTO_TIPO", obj._CodAfastamentoTipo.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

' Target of the zero-rows jump; nothing follows it inside the Try, so control goes straight to the
' Finally.
RELEASE_OBJECTS:

        Catch oSQLEx As SqlException
            ' A duplicate-key error number gets a message saying MOTIVO may not repeat; any other
            ' SQL error gets the generic save message. Both are thrown from the catch after a
            ' transaction opened here is rolled back.
            If oSQLEx.Number = SQL_CHAVE_DUPLICADA Or oSQLEx.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabAFASTAMENTO_TIPOSSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmAfastamentosTiposColMOTIVO"))), oSQLEx)
            Else
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabAFASTAMENTO_TIPOSSingular")), oSQLEx)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' Rollback is skipped when the transaction no longer has a connection, because
                ' calling it then would throw and replace the original error.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oAppEx
        Catch ex As Exception
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabAFASTAMENTO_TIPOSSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oAppEx
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If bInsert AndAlso oAppEx IsNot Nothing Then obj._CodAfastamentoTipo = Nothing : obj._Tstamp = Nothing
            ' Runs after success and after every failure, so a connection taken here is returned
            ' before any exception reaches the caller.
            If Not bExternalTrans Then
                DBControl.ReleaseDBConnection(Conn)
            End If
        End Try

        ' Reached with an error only after the zero-rows jump, since both catches above throw
        ' themselves.
        If Not oAppEx Is Nothing Then
            Throw oAppEx
        End If

    End Sub

    ''' <summary>
    ''' Deletes the row with obj's code, in a transaction of its own when none is passed; obj must
    ''' hold a code. The affected-row count is not checked, so a delete that matches no row
    ''' completes without error. obj's fields are left unchanged.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOAfastamentoTipo, Optional ByVal Trans As Object = Nothing)

        Dim Conn As SqlConnection = Nothing, sql As StringBuilder, oAppEx As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAFASTAMENTO_TIPOSSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            Conn = Trans.Connection
        End If


        Try

            If Not bExternalTrans Then
                Trans = Conn.BeginTransaction
            End If
            Using oCmd As New SqlCommand
                oCmd.Connection = Conn
                oCmd.Transaction = Trans
                With oCmd
                    sql = New StringBuilder
                    sql.Append("DELETE FROM AFASTAMENTO_TIPOS ")

                    sql.Append("WHERE" & vbTab & "COD_AFASTAMENTO_TIPO = @COD_AFASTAMENTO_TIPO ")
                    .Parameters.AddWithValue("@COD_AFASTAMENTO_TIPO", obj._CodAfastamentoTipo.Value)

                    .CommandText = sql.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch sqlEx As SqlException
            ' The error number SQL_POSSUI_DEPENDENCIAS selects the dependency message; any other
            ' SQL error gets the generic removal message.
            If sqlEx.Number = SQL_POSSUI_DEPENDENCIAS Then
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabAFASTAMENTO_TIPOSSingular")), sqlEx)
            Else
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabAFASTAMENTO_TIPOSSingular")), sqlEx)
            End If
            ' Unlike Salva, the errors here are kept and thrown only after the connection release
            ' below.
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabAFASTAMENTO_TIPOSSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        If Not bExternalTrans Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not oAppEx Is Nothing Then
            Throw oAppEx
        End If

    End Sub

#End Region

End Class
