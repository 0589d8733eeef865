' Reads and writes rows of the CHECKLIST_CIENCIA_ALERTAS table in the CHK database through shared
' methods that each build a SQL command, run it and map the result. Every method either opens its
' own connection from DBControl or borrows the connection of a caller's transaction. When a method
' borrows a connection, it leaves both the connection and the transaction to the caller. The
' loaders combine the SqlSelect column list with MontaFiltros clauses and map each row with
' CarregaDR. Salva and Remove change rows, and each runs inside a transaction it starts unless one
' is passed in. Errors are wrapped in a localized ApplicationException, held while the connection
' is released, and then thrown.
Imports TeldeRex

Namespace Checklist
Public Class DBChecklistCienciaAlerta

    ''' <summary>
    ''' Fills obj from the row whose key equals CodChecklistCienciaAlerta and returns True, or
    ''' returns False and leaves obj untouched when no such row exists.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOChecklistCienciaAlerta, ByVal CodChecklistCienciaAlerta As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sbSql As Text.StringBuilder
        Dim oErro As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim blnExiste As Boolean = False

        ' With no transaction, the method opens its own connection and must release it below. With
        ' a transaction, it uses that transaction's connection and never releases it, because the
        ' caller still owns it.
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_CIENCIA_ALERTASSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            sbSql = New Text.StringBuilder()
            sbSql.Append(SqlSelect)
            ' The WHERE is appended directly after the FROM that SqlSelect ends with, so SqlSelect
            ' must not contain a WHERE of its own.
            sbSql.Append("WHERE  COD_CHECKLIST_CIENCIA_ALERTA = @COD_CHECKLIST_CIENCIA_ALERTA ")

            Using oCmd As New SqlClient.SqlCommand(sbSql.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_CHECKLIST_CIENCIA_ALERTA", CodChecklistCienciaAlerta)

                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader()

                ' Only the first row is read, because the key matches at most one row.
                If oDR.Read Then
                    blnExiste = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()

            End Using


        Catch ex As Exception
            ' The reader is still open when execution or mapping throws, so it is closed here
            ' before the exception is wrapped.
            DBControl.FechaDataReader(oDR)
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_CIENCIA_ALERTASSingular")), ex)
        End Try

        ' The connection is released before any error is thrown, so a failed load does not hold a
        ' connection it opened.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If oErro IsNot Nothing Then
            Throw oErro
        Else
            Return blnExiste
        End If

    End Function

    ''' <summary>
    ''' Loads by the alternate key COD_USUARIO plus COD_EQUIPE. It returns whether a row was found
    ''' and maps only the first row read, in the same way as Carrega.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOChecklistCienciaAlerta, ByVal CodUsuario As Int32, ByVal CodEquipe As Int32, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sbSql As Text.StringBuilder
        Dim oErro As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim blnExiste As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_CIENCIA_ALERTASSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sbSql = New Text.StringBuilder

                sbSql.Append(SqlSelect)
                sbSql.Append("WHERE  COD_USUARIO = @COD_USUARIO ")
                oCmd.Parameters.AddWithValue("@COD_USUARIO", CodUsuario)
                sbSql.Append("AND  COD_EQUIPE = @COD_EQUIPE ")
                oCmd.Parameters.AddWithValue("@COD_EQUIPE", CodEquipe)

                oCmd.CommandText = sbSql.ToString()
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader()

                If oDR.Read Then
                    blnExiste = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_CIENCIA_ALERTASSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If oErro IsNot Nothing Then
            Throw oErro
        Else
            Return blnExiste
        End If

    End Function

    ''' <summary>
    ''' Fills oList with one item per matching row, pairing COD_USUARIO with the row key. It leaves
    ''' out every key held in oExceptionList and applies the same filters as CarregaArray.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroChecklistCienciaAlerta, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = Nothing, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sbSql As Text.StringBuilder
        Dim oErro As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim blnWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_CIENCIA_ALERTASSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sbSql = New Text.StringBuilder()

                sbSql.Append("SELECT	")

                ' nMaxReg defaults to 0, so no TOP is written unless a positive limit is given.
                If nMaxReg > 0 Then sbSql.AppendFormat("TOP {0} ", nMaxReg.ToString())

                sbSql.Append(
                "COD_CHECKLIST_CIENCIA_ALERTA, " +
                "COD_USUARIO ")

                sbSql.Append(
                "FROM	CHECKLIST_CIENCIA_ALERTAS AS P ")

                ' MontaFiltros sets blnWhere when it writes a WHERE, so the exclusion clause below
                ' knows whether to open with WHERE or continue with AND.
                MontaFiltros(Filtro, sbSql, oCmd, blnWhere)

                ' A null or empty exception list adds no clause, because an empty NOT IN list
                ' would not be valid SQL.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not blnWhere Then
                        sbSql.Append(" WHERE ")
                        blnWhere = True
                    Else
                        sbSql.Append(" AND ")
                    End If

                    sbSql.Append(" COD_CHECKLIST_CIENCIA_ALERTA NOT IN ( ")
                    Dim sbException As New Text.StringBuilder
                    Dim oItem As SyleNia.ListItem
                    Dim nException As Int32 = 0
                    ' Each excluded key gets its own numbered parameter. For example, three items
                    ' produce "NOT IN ( @EXC0,@EXC1,@EXC2 )" with their values bound in the same
                    ' order.
                    For Each oItem In oExceptionList.Items
                        If sbException.Length > 0 Then sbException.Append(",")
                        sbException.AppendFormat("@EXC{0}", nException)
                        oCmd.Parameters.AddWithValue(String.Format("@EXC{0}", nException), oItem.Value)
                        nException += 1
                    Next
                    sbSql.Append(sbException.ToString)
                    sbSql.Append(" ) ")

                End If

                ' Sorts by the second selected column, which is COD_USUARIO.
                sbSql.Append("ORDER BY 2 ")

                oCmd.CommandText = sbSql.ToString()
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader()

                ' The list is cleared only after the query has run, so a query that fails leaves
                ' the caller's previous items in place.
                oList.Items.Clear()

                While oDR.Read
                    ' Column 1 (COD_USUARIO) is the first constructor argument and column 0 (the
                    ' key) is the second.
                    oList.Items.Add(New SyleNia.ListItem(oDR(1), oDR(0)))
                End While

                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_CIENCIA_ALERTASSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If oErro IsNot Nothing Then
            Throw oErro
        End If

    End Sub


    ''' <summary>
    ''' Returns every row that matches Filtro, each mapped to a new object by CarregaDR. The result
    ''' is an empty array when no rows match.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistCienciaAlerta, Optional ByVal nMaxReg As Int32 = Nothing, Optional ByVal Trans As Object = Nothing) As BOChecklistCienciaAlerta()
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sbSql As Text.StringBuilder
        Dim oErro As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim blnWhere As Boolean = False

        Dim oList As New ArrayList
        Dim oItem As BOChecklistCienciaAlerta

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_CIENCIA_ALERTASSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sbSql = New Text.StringBuilder()
                sbSql.Append(SqlSelect)

                If nMaxReg > 0 Then sbSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))

                MontaFiltros(Filtro, sbSql, oCmd, blnWhere)

                oCmd.CommandText = sbSql.ToString()
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader()

                While oDR.Read
                    oItem = New BOChecklistCienciaAlerta()
                    CarregaDR(oDR, oItem)
                    oList.Add(oItem)
                End While

                oDR.Close()
                oDR = Nothing

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabCHECKLIST_CIENCIA_ALERTASSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If oErro IsNot Nothing Then
            Throw oErro
        Else
            ' ArrayList.ToArray with the element type gives a typed array whose length equals the
            ' number of rows read.
            Return oList.ToArray(GetType(BOChecklistCienciaAlerta))
        End If
    End Function

    ''' <summary>
    ''' Appends one condition for each filter property that has a value, and binds each value as a
    ''' named parameter on oCmd. The first condition opens with WHERE and later ones with AND,
    ''' tracked through bWhere, which the caller can continue from. A null Filtro adds nothing.
    ''' Conditions use the alias P, so the preceding FROM must give the table that alias.
    ''' </summary>
    Friend Shared Sub MontaFiltros(ByVal Filtro As FiltroChecklistCienciaAlerta, ByRef sb As Text.StringBuilder, ByRef oCmd As System.Data.SqlClient.SqlCommand, ByRef bWhere As Boolean)

        If Filtro IsNot Nothing Then

            'CodUsuario
            If (Filtro.CodUsuario IsNot Nothing) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO = @CodUsuario ")
                oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
            End If

            'CodEquipe
            If (Filtro.CodEquipe IsNot Nothing) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EQUIPE = @CodEquipe ")
                oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
            End If

            'CodChecklistCienciaAlerta
            If (Filtro.CodChecklistCienciaAlerta IsNot Nothing) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHECKLIST_CIENCIA_ALERTA = @CodChecklistCienciaAlerta ")
                oCmd.Parameters.AddWithValue("@CodChecklistCienciaAlerta", Filtro.CodChecklistCienciaAlerta.Value)
            End If

            'Datahora
            If (Filtro.Datahora IsNot Nothing) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA = @Datahora ")
                oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
            End If

            'DatahoraI
            If (Filtro.DatahoraI IsNot Nothing) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' DatahoraI and DatahoraF are both inclusive bounds, and either can be used
                ' without the other.
                sb.Append("	P.DATAHORA >= @DatahoraI ")
                oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
            End If

            'DatahoraF
            If (Filtro.DatahoraF IsNot Nothing) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA <= @DatahoraF ")
                oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
            End If

            'Timestamp
            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Keeps only rows whose stamp, cast to INT as SqlSelect reads it, is strictly
                ' greater than the given value. The value is written into the SQL text rather than
                ' bound as a parameter.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Builds the shared column list for Carrega, CarregaAK1 and CarregaArray. The column names and
    ''' the TSTAMP alias must match the names CarregaDR reads by.
    ''' </summary>
    Friend Shared Function SqlSelect() As String
        Dim sbSql As Text.StringBuilder

        sbSql = New Text.StringBuilder()

        sbSql.Append("SELECT	COD_USUARIO ")
        sbSql.Append("	,COD_EQUIPE ")
        sbSql.Append("	,COD_CHECKLIST_CIENCIA_ALERTA ")
        sbSql.Append("	,DATAHORA ")
        ' TSTAMP is read cast to INT, so the object holds an integer. Salva compares it with
        ' CAST([TSTAMP] AS INT). Both casts must change together or every update will match
        ' zero rows.
        sbSql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        ' The alias P is what MontaFiltros prefixes its columns with, and no WHERE follows here,
        ' so callers append their own.
        sbSql.Append("FROM	CHECKLIST_CIENCIA_ALERTAS P ")

        Return sbSql.ToString

    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's fields by column name and turns DBNull into
    ''' Nothing. Any query passed in must return all five columns with these names.
    ''' </summary>
    Friend Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOChecklistCienciaAlerta)

        If oDR("COD_USUARIO") IsNot DBNull.Value Then obj._CodUsuario = oDR("COD_USUARIO") Else obj._CodUsuario = Nothing
        If oDR("COD_EQUIPE") IsNot DBNull.Value Then obj._CodEquipe = oDR("COD_EQUIPE") Else obj._CodEquipe = Nothing
        If oDR("COD_CHECKLIST_CIENCIA_ALERTA") IsNot DBNull.Value Then obj._CodChecklistCienciaAlerta = oDR("COD_CHECKLIST_CIENCIA_ALERTA") Else obj._CodChecklistCienciaAlerta = Nothing
        If oDR("DATAHORA") IsNot DBNull.Value Then obj._Datahora = oDR("DATAHORA") Else obj._Datahora = Nothing
        If oDR("TSTAMP") IsNot DBNull.Value Then obj._Tstamp = oDR("TSTAMP") Else obj._Tstamp = Nothing
    End Sub

    ''' <summary>
    ''' Inserts obj when it has no key and otherwise updates it. After the write it refreshes obj's
    ''' key and stamp from the database. The update matches both the key and the stored stamp, so it
    ''' changes nothing if the row was altered after obj was loaded.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOChecklistCienciaAlerta, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sbSql As Text.StringBuilder
        Dim oErro As ApplicationException = Nothing
        Dim lInserindo As Boolean
        Dim blnIsTrans As Boolean

        If Trans Is Nothing Then
            blnIsTrans = False
            Try
                oConn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_CIENCIA_ALERTASSingular")), ex)
            End Try
        Else
            blnIsTrans = True
            oConn = Trans.Connection
        End If

        Try
            ' Without a caller transaction, the write, the identity read and the stamp read all
            ' run in one transaction that this method owns and commits.
            If blnIsTrans = False Then Trans = oConn.BeginTransaction

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                sbSql = New Text.StringBuilder()

                With oCmd
                    ' A missing key is what selects INSERT. An object that has already been saved
                    ' once carries its key and is updated from then on.
                    If obj._CodChecklistCienciaAlerta Is Nothing Then
                        lInserindo = True

                        sbSql.Append("INSERT INTO CHECKLIST_CIENCIA_ALERTAS( ")
                        sbSql.Append("	COD_USUARIO ")
                        sbSql.Append("	,COD_EQUIPE ")
                        sbSql.Append("	,DATAHORA ")
                        sbSql.Append(") VALUES ( ")
                        sbSql.Append("	@COD_USUARIO ")
                        sbSql.Append("	,@COD_EQUIPE ")
                        sbSql.Append("	,@DATAHORA ")
                        sbSql.Append(") ")

                    Else
                        sbSql.Append("UPDATE CHECKLIST_CIENCIA_ALERTAS SET ")
                        sbSql.Append("	COD_USUARIO = @COD_USUARIO ")
                        sbSql.Append("	,COD_EQUIPE = @COD_EQUIPE ")
                        sbSql.Append("	,DATAHORA = @DATAHORA ")
                        sbSql.Append("WHERE	COD_CHECKLIST_CIENCIA_ALERTA = @COD_CHECKLIST_CIENCIA_ALERTA ")
                        sbSql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        ' obj._Tstamp holds the INT cast that was read earlier, so the WHERE only
                        ' matches while the stored stamp is unchanged.
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ParametrosSqlCommand(oCmd, obj)
                    .CommandText = sbSql.ToString()

                    ' For an update, zero rows means the row was deleted, or changed so that its
                    ' stamp differs. This is reported as altered data.
                    If .ExecuteNonQuery() = 0 Then
                        oErro = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCHECKLIST_CIENCIA_ALERTASSingular")))
                        If blnIsTrans = False Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try skips the commit and the read-back, and Finally still runs. The
                        ' error held in oErro is thrown after the Try block.
                        Exit Try
                    End If
                End With

                If lInserindo Then
                    oCmd.Parameters.Clear()
                    ' SELECT @@IDENTITY runs on the same connection and transaction as the INSERT,
                    ' so it returns the key generated for that insert.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodChecklistCienciaAlerta = CInt(oCmd.ExecuteScalar())
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHECKLIST_CIENCIA_ALERTAS WHERE COD_CHECKLIST_CIENCIA_ALERTA = @COD_CHECKLIST_CIENCIA_ALERTA"
                oCmd.Parameters.AddWithValue("@COD_CHECKLIST_CIENCIA_ALERTA", obj._CodChecklistCienciaAlerta.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar)
            End Using

            If blnIsTrans = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' A duplicate-key error gets a message saying that entries may not repeat. The message
            ' names the COD_USUARIO column label.
            If ex.Number = SQL_CHAVE_DUPLICADA _
            Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oErro = New ApplicationException(
                String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCHECKLIST_CIENCIA_ALERTASSingular"),
                              String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmQuestoesGruposColCOD_USUARIO"))), ex)
            Else
                oErro = New ApplicationException(
                    String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_CIENCIA_ALERTASSingular")), ex)
            End If
            If blnIsTrans = False AndAlso Trans IsNot Nothing Then
                ' A transaction whose Connection is already Nothing has been completed, so it is
                ' only disposed, not rolled back again.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oErro
        Catch ex As Exception
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_CIENCIA_ALERTASSingular")), ex)
            If blnIsTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oErro
        Finally
            ' A failed insert does not keep the key and stamp read before the failure.
            If lInserindo AndAlso oErro IsNot Nothing Then
                obj._CodChecklistCienciaAlerta = Nothing
                obj._Tstamp = Nothing
            End If
            ' Finally runs even after the Catch blocks rethrow, so a connection this method opened
            ' is always released. A connection passed in through Trans is left open.
            If blnIsTrans = False Then DBControl.ReleaseDBConnection(oConn)
        End Try

        ' Only the zero-rows path reaches this line with an error, because both Catch blocks throw
        ' on their own.
        If oErro IsNot Nothing Then Throw oErro

    End Sub

    ''' <summary>
    ''' Deletes the row with obj's key, inside its own transaction unless one is passed in. obj
    ''' itself is not changed.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOChecklistCienciaAlerta, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sbSql As Text.StringBuilder
        Dim oErro As ApplicationException = Nothing
        Dim lTrans As Boolean

        If Trans Is Nothing Then
            lTrans = False
            Try
                oConn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_CIENCIA_ALERTASSingular")), ex)
            End Try
        Else
            lTrans = True
            oConn = Trans.Connection
        End If

        Try
            If lTrans = False Then Trans = oConn.BeginTransaction
            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                With oCmd
                    sbSql = New Text.StringBuilder()
                    sbSql.Append("DELETE FROM CHECKLIST_CIENCIA_ALERTAS ")
                    sbSql.Append("WHERE	COD_CHECKLIST_CIENCIA_ALERTA = @COD_CHECKLIST_CIENCIA_ALERTA ")

                    ' The key must be set. With no key, reading .Value fails and surfaces as the
                    ' generic removal error.
                    .Parameters.AddWithValue("@COD_CHECKLIST_CIENCIA_ALERTA", obj._CodChecklistCienciaAlerta.Value)
                    .CommandText = sbSql.ToString()

                    ' The affected row count is not checked, so removing a key that no longer
                    ' exists completes without error.
                    .ExecuteNonQuery()
                End With
            End Using

            If lTrans = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' A dependency error (the row is still referenced elsewhere) gets its own message.
            ' Both Catch blocks store the error and let the connection be released before it is
            ' thrown.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oErro = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCHECKLIST_CIENCIA_ALERTASSingular")), ex)
            Else
                oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHECKLIST_CIENCIA_ALERTASSingular")), ex)
            End If
            If lTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHECKLIST_CIENCIA_ALERTASSingular")), ex)
            If lTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' The connection is released before the stored error is thrown, and only when this method
        ' opened it.
        If lTrans = False Then DBControl.ReleaseDBConnection(oConn)
        If oErro IsNot Nothing Then Throw oErro

    End Sub

    ''' <summary>
    ''' Binds the column values of obj for the INSERT or UPDATE in Salva. The key parameter is added
    ''' only when obj has a key, which is the update case and the only SQL that uses it.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOChecklistCienciaAlerta)
        With oCmd
            If obj._CodChecklistCienciaAlerta IsNot Nothing Then
                .Parameters.AddWithValue("@COD_CHECKLIST_CIENCIA_ALERTA", obj._CodChecklistCienciaAlerta.Value)
            End If
            If obj._CodUsuario IsNot Nothing Then
                .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
            Else
                ' A missing value is bound as DBNull with an explicit SQL type, so that the column
                ' is set to NULL with a known type. AddWithValue cannot infer a type from DBNull.
                .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
                .Parameters("@COD_USUARIO").Value = DBNull.Value
            End If
            If obj._CodEquipe IsNot Nothing Then
                .Parameters.AddWithValue("@COD_EQUIPE", obj._CodEquipe.Value)
            Else
                .Parameters.Add("@COD_EQUIPE", SqlDbType.Int)
                .Parameters("@COD_EQUIPE").Value = DBNull.Value
            End If
            If obj._Datahora IsNot Nothing Then
                .Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
            Else
                .Parameters.Add("@DATAHORA", SqlDbType.DateTime)
                .Parameters("@DATAHORA").Value = DBNull.Value
            End If
        End With
    End Sub

End Class
End Namespace
