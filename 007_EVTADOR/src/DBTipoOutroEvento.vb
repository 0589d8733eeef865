' Reads, lists, saves and deletes rows of the TIPOS_OUTRO_EVENTO table (columns COD_TPOE, NOME and
' TSTAMP) for a BOTipoOutroEvento object, building parameterized SqlCommand text in
' StringBuilders. Each public method either gets its own connection from DBControl and releases it
' at the end, or reuses the connection of a transaction passed as Trans and leaves commit and
' release to the caller. SqlSelect supplies the shared column list, CarregaDR copies a reader row
' into the object's fields, and MontaFiltros appends optional WHERE conditions for the list query.
' Salva and Remove change the main table and then repeat the same change on a copy of the table
' named from DBControl.UserDW, inside one transaction, so both tables change together or neither
' does.
Imports System.Text

Imports SAPHPBO
Imports System.Data.SqlClient
Imports SyleNia
Imports TeldeRex

''' <summary>
''' All methods are Shared and take the business object as a parameter, reading and writing its
''' underscore-prefixed fields directly.
''' </summary>
Public Class DBTipoOutroEvento
    'Var obrigatória para interação com o fw de acesso ao BD
    Friend BOTipoOutroEvento As Object

    ''' <summary>
    ''' Looks up one row by COD_TPOE and fills obj, returning True when a row was found and False,
    ''' with obj left unchanged, when none matched. Query errors are caught so the reader is closed
    ''' and an own connection released before the wrapped exception is rethrown.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOTipoOutroEvento, ByVal CodTpoe As Integer, _
        Optional Trans As Object = Nothing) As Boolean

        Dim Cn As SqlConnection = Nothing
        Dim Sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        ' A connection failure is rethrown at once, since nothing has been opened yet that would
        ' need releasing.
        If Trans Is Nothing Then
            Try
                Cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabTIPOS_OUTRO_EVENTOSingular")), ex)
            End Try
        Else
            ' Trans is late bound as Object; its connection is used so the command runs inside the
            ' caller's transaction, and the command is enlisted below because SqlCommand refuses a
            ' connection with a pending transaction unless the transaction is set.
            Cn = Trans.Connection
        End If

        Try
            Sb = New StringBuilder()
            Sb.Append(SqlSelect())
            Sb.Append("WHERE  COD_TPOE = @COD_TPOE ")

            Using Cm = New SqlCommand(Sb.ToString(), Cn)
                Cm.Parameters.AddWithValue("@COD_TPOE", CodTpoe)

                If Trans IsNot Nothing Then
                    Cm.Transaction = Trans
                End If

                oDR = Cm.ExecuteReader()
                ' Only the first returned row is read.
                If oDR.Read Then
                    bAchou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                ML.Valor("TabTIPOS_OUTRO_EVENTOSingular")), ex)
        End Try

        ' The release runs after the catch, so it happens on both the success and the error path;
        ' with an external Trans the caller keeps ownership of the connection.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cn)

        If oEx IsNot Nothing Then Throw oEx

        Return bAchou
    End Function

    ''' <summary>
    ''' Same flow as Carrega but matches on NOME exactly. It has no As clause, so the Boolean in
    ''' bAchou comes back typed as Object.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOTipoOutroEvento, ByVal Nome As String, _
        Optional Trans As Object = Nothing)

        Dim Cn As SqlConnection = Nothing
        Dim Sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        If Trans Is Nothing Then
            Try
                Cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabTIPOS_OUTRO_EVENTOSingular")), ex)
            End Try
        Else
            Cn = Trans.Connection
        End If

        Try
            Using Cm = New SqlCommand()
                Sb = New StringBuilder()
                Sb.Append(SqlSelect())
                Sb.Append("WHERE  NOME = @NOME ")

                Cm.Parameters.AddWithValue("@NOME", Nome)
                Cm.CommandText = Sb.ToString()
                Cm.Connection = Cn

                If Trans IsNot Nothing Then
                    Cm.Transaction = Trans
                End If

                oDR = Cm.ExecuteReader()
                ' When several rows share the name, only the first returned row is loaded into
                ' obj.
                If oDR.Read Then
                    bAchou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()

                ' Clearing oDR keeps a later exception from handing the already closed reader to
                ' FechaDataReader.
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                ML.Valor("TabTIPOS_OUTRO_EVENTOSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cn)

        If oEx IsNot Nothing Then Throw oEx

        Return bAchou
    End Function

    ''' <summary>
    ''' Fills oList.Items with one ListItem per row, text NOME and value COD_TPOE, sorted by name,
    ''' after applying Filtro and leaving out every code held in oExceptionList.Items. Both lists
    ''' are late bound, so any object exposing an Items collection of ListItem works. Without Trans
    ''' the database comes from UseDB, since there is no business object to supply CurrentDB.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTipoOutroEvento, _
                                    ByVal oExceptionList As Object, _
                                    Optional ByVal nMaxReg As Integer = 0, _
                                    Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        Dim Cn As SqlConnection = Nothing
        Dim Sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                Cn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabTIPOS_OUTRO_EVENTOSingular")), ex)
            End Try
        Else
            Cn = Trans.Connection
        End If

        Try
            Using Cm = New SqlCommand()
                Sb = New StringBuilder()
                Sb.Append("SELECT	")
                ' Zero or a negative nMaxReg means no row limit; for example 50 yields SELECT TOP
                ' 50 COD_TPOE, NOME.
                If nMaxReg > 0 Then Sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                Sb.Append("COD_TPOE, NOME ")
                Sb.Append("FROM	TIPOS_OUTRO_EVENTO AS P ")
                ' From here bWhere means a WHERE has already been written, so the exclusion
                ' clause knows whether to start with WHERE or AND.
                MontaFiltros(Filtro, Sb, Cm, bWhere)

                ' An empty or Nothing exception list adds no clause, since NOT IN ( ) with no
                ' values is not valid SQL.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        Sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        Sb.Append(" AND ")
                    End If
                    Sb.Append(" COD_TPOE NOT IN ( ")
                    Dim s1 As StringBuilder = New StringBuilder
                    Dim itm As ListItem
                    Dim nExc As Integer = 0

                    ' Each excluded value gets its own numbered parameter; with values 3 and 7 the
                    ' clause becomes COD_TPOE NOT IN ( @EXC0,@EXC1 ) with those two parameters
                    ' bound.
                    For Each itm In oExceptionList.Items
                        If s1.Length > 0 Then s1.Append(",")
                        s1.Append("@EXC" & nExc.ToString)
                        Cm.Parameters.AddWithValue("@EXC" & nExc.ToString, itm.Value)
                        nExc += 1
                    Next

                    Sb.Append(s1.ToString)
                    Sb.Append(" ) ")

                End If

                ' Sorts by the second selected column, NOME.
                Sb.Append("ORDER BY 2 ")

                Cm.CommandText = Sb.ToString()
                Cm.Connection = Cn

                If Trans IsNot Nothing Then
                    Cm.Transaction = Trans
                End If

                oDR = Cm.ExecuteReader()

                ' The list is cleared only after the query has run, so a failed query leaves the
                ' previous items in place.
                oList.Items.Clear()
                Do While oDR.Read
                    ' A NULL name becomes empty text; the code is stored as the item's string
                    ' value.
                    oList.Items.Add(New ListItem(If(oDR(1) Is DBNull.Value, String.Empty, CStr(oDR(1))), CStr(oDR(0))))
                Loop
                oDR.Close()

                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), _
                ML.Valor("TabTIPOS_OUTRO_EVENTOPlural")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cn)

        If oEx IsNot Nothing Then Throw oEx
    End Sub

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTipoOutroEvento, ByRef sb As StringBuilder, _
                                    ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

        If Filtro IsNot Nothing Then
            If Filtro.CodTpoe IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TPOE = @CodTpoe ")
                oCmd.Parameters.AddWithValue("@CodTpoe", Filtro.CodTpoe)
            End If

            If Filtro.CodTpoeI IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TPOE >= @CodTpoeI ")
                oCmd.Parameters.AddWithValue("@CodTpoeI", Filtro.CodTpoeI)
            End If

            If Filtro.CodTpoeF IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TPOE <= @CodTpoeF ")
                oCmd.Parameters.AddWithValue("@CodTpoeF", Filtro.CodTpoeF)
            End If

            ' In VB a Nothing string compares equal to String.Empty, so both skip this condition.
            ' The value goes to LIKE unchanged, so any wildcards such as a trailing % must already
            ' be in Filtro.Nome.
            If Filtro.Nome <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns the SELECT with no WHERE clause; Carrega and CarregaAK1 append their own condition,
    ''' relying on the trailing space after the table name.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As StringBuilder = New StringBuilder()

        sb.Append("SELECT	COD_TPOE ")
        sb.Append("	,NOME ")
        ' The value is returned as INT and compared as INT by the update in Salva.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	TIPOS_OUTRO_EVENTO ")

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Reads columns by name, so the reader must come from SqlSelect's column list with the TSTAMP
    ''' alias. NULL code and stamp become Nothing; a NULL name becomes an empty string.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOTipoOutroEvento)
        If oDR("COD_TPOE") IsNot DBNull.Value Then
            obj._CodTpoe = oDR("COD_TPOE")
        Else
            obj._CodTpoe = Nothing
        End If
        If oDR("NOME") IsNot DBNull.Value Then
            obj._Nome = oDR("NOME")
        Else
            obj._Nome = String.Empty
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Inserts when obj._CodTpoe is Nothing, otherwise updates only while TSTAMP still matches. It
    ''' then reads the current stamp back into obj, on insert also reads the new identity into
    ''' _CodTpoe, and finally repeats the insert or update on the copy table. If no row is affected
    ''' by either statement, a changed-data exception is raised and an own transaction is rolled
    ''' back.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOTipoOutroEvento, Optional ByVal Trans As Object = Nothing)
        Dim Cn As SqlConnection = Nothing
        Dim Sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bExternalTrans As Boolean
        Dim bInsert As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                Cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_OUTRO_EVENTOSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            Cn = Trans.Connection
        End If

        Try
            ' bExternalTrans is True when the caller passed a transaction. Begin, commit,
            ' rollback and connection release happen in this method only when it is False.
            If Not (bExternalTrans) Then Trans = Cn.BeginTransaction

            Using Cm = New SqlCommand()
                Cm.Connection = Cn
                Cm.Transaction = Trans
                ' With a linked server, XACT_ABORT ON makes SQL Server abort the whole transaction
                ' on any runtime error, which SQL Server requires for data changes through most
                ' linked-server providers inside a transaction.
                If DBControl.UtilizarLinkServer Then
                    Cm.CommandText = "SET XACT_ABORT ON"
                    Cm.ExecuteNonQuery()
                End If

                Sb = New StringBuilder()
                With Cm
                    If obj._CodTpoe Is Nothing Then
                        bInsert = True
                        Sb.Append("INSERT INTO TIPOS_OUTRO_EVENTO( ")
                        Sb.Append("	NOME ")
                        Sb.Append(") VALUES ( ")
                        Sb.Append("	@NOME ")
                        Sb.Append(") ")
                    Else
                        Sb.Append("UPDATE TIPOS_OUTRO_EVENTO SET ")
                        Sb.Append("	NOME = @NOME ")
                        Sb.Append("WHERE	COD_TPOE = @COD_TPOE ")
                        ' TSTAMP was read as INT in SqlSelect and the column is cast to INT
                        ' here. The update matches only while the stored value still equals
                        ' the one loaded into obj.
                        Sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")

                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' Adds @NOME and, on update only, @COD_TPOE, because on insert _CodTpoe is
                    ' still Nothing.
                    ParametrosSqlCommand(Cm, obj)

                    .CommandText = Sb.ToString()
                    ' Zero rows on update means the row was deleted or its TSTAMP changed since it
                    ' was loaded. Exit Try skips the commit; Finally then releases the connection
                    ' and the final line throws oEx.
                    If .ExecuteNonQuery() = 0 Then
                        oEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTIPOS_OUTRO_EVENTOSingular")))
                        If Not (bExternalTrans) Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If

                        Exit Try
                    End If
                    ' Reading the stamp back lets the next Salva on the same object pass the
                    ' concurrency check. On insert the row is located through @@IDENTITY, the last
                    ' identity value generated on this connection.
                    .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM TIPOS_OUTRO_EVENTO WHERE COD_TPOE = " & If(bInsert, "@@IDENTITY", "@COD_TPOE")
                    obj._Tstamp = CInt(.ExecuteScalar)
                End With

                ' With a linked server the copy is reached by a four-part name through
                ' SAPH_Historico; otherwise by a three-part name whose database part is
                ' DBControl.UserDW.
                Dim sTabelaDW As String
                If DBControl.UtilizarLinkServer Then
                    sTabelaDW = String.Format("SAPH_Historico.{0}.dbo.TIPOS_OUTRO_EVENTO", DBControl.UserDW)
                Else
                    sTabelaDW = String.Format("{0}.dbo.TIPOS_OUTRO_EVENTO", DBControl.UserDW)
                End If
                Sb = New StringBuilder()

                If bInsert Then
                    ' Parameters are cleared because ParametrosSqlCommand adds @COD_TPOE and @NOME
                    ' again for the copy statement, and duplicate parameter names would be
                    ' rejected.
                    Cm.Parameters.Clear()

                    Cm.CommandText = "SELECT @@IDENTITY"
                    ' The code has to be in obj before ParametrosSqlCommand runs, so that
                    ' @COD_TPOE is added and the copy row gets the same code as the main row.
                    obj._CodTpoe = CInt(Cm.ExecuteScalar())

                    Sb.Append(String.Format("INSERT INTO {0}(COD_TPOE, NOME ", sTabelaDW))
                    Sb.Append(") VALUES ( ")
                    Sb.Append("	@COD_TPOE ")
                    Sb.Append("	,@NOME ")
                    Sb.Append(") ")
                Else
                    Cm.Parameters.Clear()
                    Sb.Append(String.Format("UPDATE {0} SET ", sTabelaDW))
                    Sb.Append("	NOME = @NOME ")
                    Sb.Append("WHERE	COD_TPOE = @COD_TPOE ")

                End If
                ParametrosSqlCommand(Cm, obj)

                Cm.CommandText = Sb.ToString()
                ' An update that finds no matching row in the copy table is also reported as
                ' changed data, and an own transaction rolls back the main update with it.
                If Cm.ExecuteNonQuery() = 0 Then
                    oEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTIPOS_OUTRO_EVENTOSingular")))
                    If Not (bExternalTrans) Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If

                    Exit Try
                End If

            End Using

            If Not (bExternalTrans) Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' Either duplicate-key error number is reported as an already-registered item, with a
            ' message saying NOME may not repeat.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), _
                    ML.Valor("TabTIPOS_OUTRO_EVENTOSingular"), _
                    String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTiposOutrosEventosColNOME"))), ex)
            Else
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                    ML.Valor("TabTIPOS_OUTRO_EVENTOSingular")), ex)
            End If

            ' Trans.Connection is Nothing once a SqlTransaction has completed or its connection is
            ' gone, and Rollback would then fail; the check avoids that.
            If Not (bExternalTrans) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oEx

        Catch ex As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                ML.Valor("TabTIPOS_OUTRO_EVENTOSingular")), ex)

            If Not (bExternalTrans) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oEx

        Finally
            ' Finally also runs on the Exit Try paths, so a failed insert always resets _CodTpoe
            ' to Nothing and the object can be saved again as new.
            If bInsert AndAlso oEx IsNot Nothing Then obj._CodTpoe = Nothing
            If Not (bExternalTrans) Then
                DBControl.ReleaseDBConnection(Cn)
            End If

        End Try

        ' Reached with an exception only through the Exit Try paths, because both catch blocks
        ' throw directly.
        If oEx IsNot Nothing Then Throw oEx
    End Sub 

    ''' <summary>
    ''' Deletes the row with obj._CodTpoe from the main table, then from the copy table, in one
    ''' transaction. Row counts are ignored, so removing a code that is not present is not an error.
    ''' A Nothing _CodTpoe makes .Value throw, which lands in the general catch. Unlike Salva,
    ''' errors are held in oEx and thrown only after an own connection is released.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOTipoOutroEvento, Optional ByVal Trans As Object = Nothing)
        Dim Cn As SqlConnection = Nothing
        Dim Sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                Cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_OUTRO_EVENTOSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            Cn = Trans.Connection
        End If

        Try

            If Not (bExternalTrans) Then Trans = Cn.BeginTransaction

            Using Cm = New SqlCommand()
                Cm.Connection = Cn
                Cm.Transaction = Trans
                If DBControl.UtilizarLinkServer Then
                    Cm.CommandText = "SET XACT_ABORT ON"
                    Cm.ExecuteNonQuery()
                End If

                Sb = New StringBuilder()
                Sb.Append("DELETE FROM TIPOS_OUTRO_EVENTO ")
                Sb.Append("WHERE	COD_TPOE = @COD_TPOE ")

                With Cm
                    .Parameters.AddWithValue("@COD_TPOE", obj._CodTpoe.Value)

                    .CommandText = Sb.ToString()
                    .ExecuteNonQuery()

                    Sb = New StringBuilder()
                    If DBControl.UtilizarLinkServer Then
                        ' Uses the same copy-table naming as Salva, with the integer code written
                        ' into the command text.
                        Sb.Append(String.Format("DELETE FROM {1} WHERE COD_TPOE = {0} ", obj._CodTpoe.Value, String.Format("SAPH_Historico.{0}.dbo.TIPOS_OUTRO_EVENTO", DBControl.UserDW)))
                    Else
                        Sb.Append(String.Format("DELETE FROM {1} WHERE COD_TPOE = {0} ", obj._CodTpoe.Value, String.Format("{0}.dbo.TIPOS_OUTRO_EVENTO", DBControl.UserDW)))
                    End If
                    .CommandText = Sb.ToString()
                    .ExecuteNonQuery()
                End With
            End Using

            If Not (bExternalTrans) Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' The dependency error number gets its own message; any other SQL error is reported as
            ' a removal failure.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), _
                    ML.Valor("TabTIPOS_OUTRO_EVENTOSingular")), ex)
            Else
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                    ML.Valor("TabTIPOS_OUTRO_EVENTOSingular")), ex)
            End If

            If Not (bExternalTrans) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If


        Catch ex As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                ML.Valor("TabTIPOS_OUTRO_EVENTOSingular")), ex)

            If Not (bExternalTrans) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        End Try

        ' Runs after both catch blocks, so an own connection is released whether the removal
        ' succeeded or failed.
        If Not (bExternalTrans) Then DBControl.ReleaseDBConnection(Cn)

        If oEx IsNot Nothing Then Throw oEx
    End Sub 

    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOTipoOutroEvento)
        With oCmd
            If obj._CodTpoe IsNot Nothing Then .Parameters.AddWithValue("@COD_TPOE", obj._CodTpoe.Value)
            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If
        End With
    End Sub 
End Class
