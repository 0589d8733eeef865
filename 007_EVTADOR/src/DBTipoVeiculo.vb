' Reads and writes rows of the TIPOS_VEICULOS table for BOTipoVeiculo objects through SqlClient.
' The load methods start from SqlSelect, narrow the query with MontaFiltros or a key condition,
' and copy each row into an object through CarregaDR; Salva and Remove write an object back. Every
' public method takes an optional Trans. Without it, the method opens its own connection, runs its
' own transaction for writes, and releases the connection at the end. With it, the method uses
' Trans.Connection and leaves commit and release to the caller. Failures are wrapped in
' ApplicationException with a message from ML.Valor, and TSTAMP read as INT carries the row
' version from a load to Salva.
Imports SAPHPBO
Imports SyleNia
Imports TeldeRex

Public Class DBTipoVeiculo

    ''' <summary>
    ''' Appends one condition to sb for each filter field that is set, and adds the matching
    ''' parameter to oCmd. bWhere is ByRef, so the first condition writes WHERE and every later one,
    ''' here or in the caller, writes AND. A Nothing filter adds nothing. The columns carry the
    ''' alias P, so the query being built must alias TIPOS_VEICULOS as P, as both SqlSelect and
    ''' CarregaListaAK1Excecao do.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTipoVeiculo, ByRef sb As System.Text.StringBuilder, ByRef oCmd As System.Data.SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
            If Filtro.CodTipoVeiculo.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_TIPO_VEICULO = @CodTipoVeiculo ")
                oCmd.Parameters.AddWithValue("@CodTipoVeiculo", Filtro.CodTipoVeiculo.Value)
            End If

            ' In VB, Nothing compares equal to String.Empty, so a Nothing name adds no filter
            ' either. LIKE gets Nome exactly as given and no wildcards are added, so a partial
            ' match needs the caller to pass something like "Cam%".
            If Filtro.Nome <> String.Empty Then
                If bWhere = False Then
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

    ''' <summary>
    ''' Returns the select list and FROM clause with no WHERE, ending in a space so callers can
    ''' append a WHERE or call MontaFiltros directly. The column names and aliases here are the ones
    ''' CarregaDR reads by name.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New System.Text.StringBuilder
        sb.Append("SELECT" & vbTab & "COD_TIPO_VEICULO ")
        sb.Append(vbTab & ",NOME ")
        ' The row version is read as INT so it fits the Integer? in CarregaDR. Salva compares it
        ' in that form for the concurrency check.
        sb.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM" & vbTab & "TIPOS_VEICULOS P ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the reader's current row into obj's fields. DBNull becomes Nothing for the code and
    ''' TSTAMP and becomes String.Empty for NOME. It needs all three columns of SqlSelect, so it is
    ''' not used on the two-column query of CarregaListaAK1Excecao.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOTipoVeiculo)
        If oDR.Item("COD_TIPO_VEICULO") IsNot DBNull.Value Then
            obj._CodTipoVeiculo = DirectCast(oDR.Item("COD_TIPO_VEICULO"), Integer?)
        Else
            obj._CodTipoVeiculo = Nothing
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

    ''' <summary>
    ''' Loads one row by primary key into obj. It returns True when a row is found and False when
    ''' none is, and on False obj's fields are left as they were. The connection comes from
    ''' obj.CurrentDB, so obj must already exist with that property set.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOTipoVeiculo, _
 ByVal CodTVTE As Integer, _
        Optional ByVal Trans As Object = Nothing) As Boolean
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim Ret As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_VEICULOSSingular")), ex)
            End Try
        Else
            ' A command on a connection that has a pending local transaction must be enlisted in
            ' it, which is why the command is assigned Trans further down whenever one is given.
            cn = Trans.Connection
        End If
        Try
            sql = New System.Text.StringBuilder
            sql.Append(SqlSelect)
            sql.Append("WHERE  COD_TIPO_VEICULO = @COD_TIPO_VEICULO ")
            Using DBCommand As New SqlClient.SqlCommand(sql.ToString, cn)
                DBCommand.Parameters.AddWithValue("@COD_TIPO_VEICULO", CodTVTE)

                If Trans Is Nothing Then
                Else
                    DBCommand.Transaction = Trans
                End If

                dr = DBCommand.ExecuteReader
                If dr.Read Then
                    Ret = True
                    CarregaDR(dr, obj)
                End If
                ' On success the reader is closed here. On failure the catch below hands dr, which
                ' is still Nothing if ExecuteReader failed, to DBControl.FechaDataReader. The
                ' wrapped error is kept in oEx and not thrown at once, so the connection release
                ' that follows still runs.
                dr.Close()
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTIPOS_VEICULOSSingular")), ex)
        End Try


        ' Only a connection this method opened is released. A caller's connection stays open for
        ' the rest of its transaction.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        Else
        End If

        If Not oEx Is Nothing Then
            Throw oEx
        End If

        Return Ret
    End Function


    ''' <summary>
    ''' Does the same as Carrega but matches the name with equality rather than LIKE. The function
    ''' has no As clause, so the Boolean result comes back as an Object. If several rows share the
    ''' name, only the first row the server returns is loaded.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOTipoVeiculo, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim Ret As Boolean = False

        If Trans Is Nothing Then
            Try
                ' Connects to obj.CurrentDB, as Carrega does.
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_VEICULOSSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If
        Try
            Using DBCommand As New SqlClient.SqlCommand()

                sql = New System.Text.StringBuilder
                sql.Append(SqlSelect)
                sql.Append("WHERE  NOME = @NOME ")
                DBCommand.Parameters.AddWithValue("@NOME", Nome)

                DBCommand.CommandText = sql.ToString

                DBCommand.Connection = cn
                If Trans Is Nothing Then
                Else
                    DBCommand.Transaction = Trans
                End If
                dr = DBCommand.ExecuteReader
                If dr.Read Then
                    Ret = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTIPOS_VEICULOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        Else
        End If

        If Not oEx Is Nothing Then
            Throw oEx
        End If

        Return Ret
    End Function


    ''' <summary>
    ''' Fills a list with code and name pairs sorted by name, filtered by Filtro, and skips codes
    ''' already present in oExceptionList. oList and oExceptionList are typed Object and used
    ''' through late binding. UseDB picks the database only when no Trans is given.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTipoVeiculo, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_VEICULOSSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If
        Try
            Using DBCommand As New SqlClient.SqlCommand()

                sql = New System.Text.StringBuilder
                sql.Append("SELECT" & vbTab)
                ' TOP is added only for a positive nMaxReg, so 0 or a negative value returns every
                ' row. For nMaxReg = 10 the start of the text reads "SELECT<tab>TOP 10
                ' COD_TIPO_VEICULO, NOME ".
                If nMaxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sql.Append("COD_TIPO_VEICULO, NOME ")
                sql.Append("FROM" & vbTab & "TIPOS_VEICULOS AS P ")
                MontaFiltros(Filtro, sql, DBCommand, bWhere)

                ' A Nothing or empty exclusion list adds no clause, which avoids writing an empty
                ' IN (). Each item becomes its own parameter: two items with values 3 and 7 give
                ' "COD_TIPO_VEICULO NOT IN ( @Excecao0,@Excecao1 ) ", with @Excecao0 = 3 and
                ' @Excecao1 = 7.
                If (Not oExceptionList Is Nothing) AndAlso (oExceptionList.Items.Count > 0) Then
                    If (Not bWhere) Then
                        sql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sql.Append(" AND ")
                    End If
                    sql.Append(" COD_TIPO_VEICULO NOT IN ( ")
                    Dim sExceptionList As New System.Text.StringBuilder
                    Dim nExcecao As Integer = 0
                    For Each oListItem As SyleNia.ListItem In oExceptionList.Items
                        If (sExceptionList.Length > 0) Then
                            sExceptionList.Append(",")
                        End If
                        sExceptionList.Append("@Excecao" & nExcecao.ToString)
                        DBCommand.Parameters.AddWithValue("@Excecao" & nExcecao.ToString, oListItem.Value)
                        nExcecao += 1
                    Next
                    sql.Append(sExceptionList.ToString)
                    sql.Append(" ) ")
                End If

                ' Column 2 of the select list is NOME, so the rows come back sorted by name.
                sql.Append("ORDER BY 2 ")

                DBCommand.CommandText = sql.ToString
                DBCommand.Connection = cn
                If Trans Is Nothing Then
                Else
                    DBCommand.Transaction = Trans
                End If

                dr = DBCommand.ExecuteReader
                'se a lista é um autocompletestringcollection, tem que usar Add
                If (oList.GetType.Name = "AutoCompleteStringCollection") Then
                    While dr.Read
                        ' This branch only appends names and does not clear the collection first,
                        ' so repeated calls add to what is already there.
                        oList.Add(dr.Item(1).ToString)
                    End While
                Else
                    'senao, é uma objectlist, tem que usar Items.Add
                    oList.Items.Clear()
                    ' Column 1 is NOME and column 0 is the code, so each ListItem gets the name
                    ' first and the code second. This list was cleared above, so it holds only
                    ' this query's rows.
                    While dr.Read
                        oList.Items.Add(New SyleNia.ListItem(dr.Item(1), dr.Item(0)))
                    End While
                End If
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTIPOS_VEICULOSPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        Else
        End If

        If Not oEx Is Nothing Then
            Throw oEx
        End If

    End Sub


    ''' <summary>
    ''' Returns one BOTipoVeiculo per row that matches Filtro, with TSTAMP filled in so the objects
    ''' can be passed to Salva. When no row matches, it returns an empty array, not Nothing. There
    ''' is no ORDER BY, so the row order is up to the server.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroTipoVeiculo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOTipoVeiculo()
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim al As New ArrayList
        Dim al_item As BOTipoVeiculo

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_VEICULOSSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If
        Try
            Using DBCommand As New SqlClient.SqlCommand()

                sql = New System.Text.StringBuilder
                sql.Append(SqlSelect())
                If nMaxReg > 0 Then
                    ' Replace changes every "SELECT" in the builder. At this point the builder
                    ' holds only SqlSelect's text, where the word appears once, at the start.
                    ' nMaxReg = 5 gives "SELECT TOP 5<tab>COD_TIPO_VEICULO ...". The replace runs
                    ' before MontaFiltros, so the filter text is never touched.
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                MontaFiltros(Filtro, sql, DBCommand, bWhere)

                DBCommand.CommandText = sql.ToString

                DBCommand.Connection = cn
                If Trans Is Nothing Then
                Else
                    DBCommand.Transaction = Trans
                End If
                dr = DBCommand.ExecuteReader
                While dr.Read
                    al_item = New BOTipoVeiculo
                    CarregaDR(dr, al_item)
                    al.Add(al_item)
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTIPOS_VEICULOSPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        Else
        End If

        If Not oEx Is Nothing Then
            Throw oEx
        End If

        ' ToArray with a type builds a BOTipoVeiculo array, and the declared return type converts
        ' it.
        Return al.ToArray(GetType(BOTipoVeiculo))
    End Function

    ''' <summary>
    ''' Inserts obj when it has no code; otherwise it updates the name, guarded by the loaded
    ''' TSTAMP. It then reads the code, on an insert, and the new TSTAMP back into obj. When Salva
    ''' owns the transaction, it commits only after that read-back, so the write and the values
    ''' stored in obj belong to the same committed state.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOTipoVeiculo, Optional ByVal Trans As Object = Nothing)
        Dim bInsert As Boolean
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bExternalTransaction As Boolean

        If Trans Is Nothing Then
            bExternalTransaction = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_VEICULOSSingular")), ex)
            End Try
        Else
            bExternalTransaction = True
            cn = Trans.Connection
        End If
        Try
            If Not bExternalTransaction Then
                Trans = cn.BeginTransaction
            End If
            Using DBCommand As New SqlClient.SqlCommand()
                DBCommand.Connection = cn
                DBCommand.Transaction = Trans

                sql = New System.Text.StringBuilder

                With DBCommand
                    If Not obj._CodTipoVeiculo.HasValue Then
                        bInsert = True
                        sql.Append("INSERT INTO TIPOS_VEICULOS( ")
                        sql.Append(vbTab & "NOME ")
                        sql.Append(") VALUES ( ")
                        sql.Append(vbTab & "@NOME ")
                        sql.Append(") ")
                    Else
                        sql.Append("UPDATE TIPOS_VEICULOS SET ")
                        sql.Append(vbTab & "NOME = @NOME ")
                        sql.Append("WHERE" & vbTab & "COD_TIPO_VEICULO = @COD_TIPO_VEICULO ")
                        ' Optimistic concurrency check. TSTAMP was read as INT (see SqlSelect) and
                        ' is compared in that form, so the update only matches while the row still
                        ' carries the version the object was loaded with.
                        sql.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' Adds @NOME and, when obj has a code, @COD_TIPO_VEICULO. On an insert the
                    ' code parameter is left out, and the INSERT text does not use it.
                    ParametrosSqlCommand(DBCommand, obj)

                    .CommandText = sql.ToString
                    ' Zero rows affected on an update means the code no longer exists or its
                    ' TSTAMP changed after obj was loaded. An owned transaction is rolled back,
                    ' and a caller's transaction is left for the caller to handle. Exit Try skips
                    ' the read-back and the commit and runs Finally, and the held oEx is thrown at
                    ' the end of the method.
                    If .ExecuteNonQuery = 0 Then
                        oEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTIPOS_VEICULOSSingular")))
                        If Not bExternalTransaction Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        Else
                        End If
                        Exit Try
                    End If
                End With
                sql = New System.Text.StringBuilder

                If bInsert Then
                    DBCommand.Parameters.Clear()
                    ' Runs on the same connection and transaction right after the INSERT and
                    ' returns the last identity value produced in this session, which becomes
                    ' obj's new code.
                    DBCommand.CommandText = "SELECT @@IDENTITY"
                    obj._CodTipoVeiculo = CInt(DBCommand.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                DBCommand.Parameters.Clear()
                ' Uses the code in obj, whether just assigned by the insert or already held for an
                ' update, to fetch the stored version.
                DBCommand.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM TIPOS_VEICULOS WHERE COD_TIPO_VEICULO = @COD_TIPO_VEICULO"
                DBCommand.Parameters.AddWithValue("@COD_TIPO_VEICULO", obj._CodTipoVeiculo.Value)
                obj._Tstamp = CInt(DBCommand.ExecuteScalar)
            End Using
            If Not bExternalTransaction Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            Else
            End If
        Catch ex As SqlClient.SqlException
            ' The two duplicate-key error numbers get a message saying the NOME column cannot
            ' repeat, and every other SQL error gets the general save message. An owned
            ' transaction is rolled back only if its Connection is still set, because a
            ' transaction that has already completed no longer has one and cannot be rolled back.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabTIPOS_VEICULOSSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTiposVeiculoColNOME"))), ex)
            Else
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTIPOS_VEICULOSSingular")), ex)
            End If
            If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oEx
        Catch ex As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTIPOS_VEICULOSSingular")), ex)
            If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oEx
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code.
            If bInsert AndAlso oEx IsNot Nothing Then obj._CodTipoVeiculo = Nothing : obj._Tstamp = Nothing
            ' Only a connection Salva opened itself is released, and this happens in Finally so it
            ' also runs on the error and Exit Try paths.
            If Not bExternalTransaction Then
                DBControl.ReleaseDBConnection(cn)
            End If
        End Try

        ' Reached with oEx set only after the zero-rows case, which leaves through Exit Try and
        ' not through Throw.
        If Not oEx Is Nothing Then
            Throw oEx
        End If

    End Sub
    ''' <summary>
    ''' Deletes the row with obj's code. There is no TSTAMP check, and deleting a code that no
    ''' longer exists affects no rows and raises nothing. Both catch blocks only record oEx, which
    ''' is thrown after the connection is released, rather than throwing from inside the catch as
    ''' Salva does.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOTipoVeiculo, Optional ByVal Trans As Object = Nothing)
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bExternalTransaction As Boolean

        If Trans Is Nothing Then
            bExternalTransaction = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_VEICULOSSingular")), ex)
            End Try
        Else
            bExternalTransaction = True
            cn = Trans.Connection
        End If
        Try
            If Not bExternalTransaction Then
                Trans = cn.BeginTransaction
            End If
            Using DBCommand As New SqlClient.SqlCommand()
                DBCommand.Connection = cn
                DBCommand.Transaction = Trans
                With DBCommand

                    sql = New System.Text.StringBuilder

                    sql.Append("DELETE FROM TIPOS_VEICULOS ")
                    sql.Append("WHERE" & vbTab & "COD_TIPO_VEICULO = @COD_TIPO_VEICULO ")
                    ' .Value throws when obj has no code. The general catch below wraps that error
                    ' in the removal message, and an owned transaction is rolled back.
                    .Parameters.AddWithValue("@COD_TIPO_VEICULO", obj._CodTipoVeiculo.Value)
                    .CommandText = sql.ToString
                    .ExecuteNonQuery()
                End With
            End Using
            If Not bExternalTransaction Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            Else
            End If
        Catch ex As SqlClient.SqlException
            ' The error number equal to SQL_POSSUI_DEPENDENCIAS gets the dependency message, and
            ' every other SQL error gets the general removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTIPOS_VEICULOSSingular")), ex)
            Else
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTIPOS_VEICULOSSingular")), ex)
            End If
            If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTIPOS_VEICULOSSingular")), ex)
            If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Only a connection Remove opened is released, and the release comes before oEx is thrown.
        If Not bExternalTransaction Then
            DBControl.ReleaseDBConnection(cn)
        Else
        End If
        If Not oEx Is Nothing Then
            Throw oEx
        End If
    End Sub

    ''' <summary>
    ''' Fills in the parameters shared by the INSERT and UPDATE in Salva. The code is added only
    ''' when it has a value. A name that is empty or Nothing goes to the database as NULL, through a
    ''' VarChar parameter.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOTipoVeiculo)

        With oCmd
            If obj._CodTipoVeiculo Is Nothing Then
            Else
                .Parameters.AddWithValue("@COD_TIPO_VEICULO", obj._CodTipoVeiculo.Value)
            End If
            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If
        End With
    End Sub

End Class
