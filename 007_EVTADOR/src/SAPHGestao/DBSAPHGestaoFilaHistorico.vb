' Reads and writes rows of the SAPH_GESTAO_FILAS_HISTORICO table for BOSAPHGestaoFilaHistorico
' objects through ADO.NET with parameterized SQL. Queries join the column list from SqlSelect with
' WHERE conditions added by MontaFiltros, and CarregaDR copies each result row into an object.
' Salva inserts or updates depending on whether the object already has its key, and Remove deletes
' by key. Each public method takes an optional transaction. Without one, it gets its own
' connection from DBControl, opens its own transaction for writes, and releases the connection at
' the end. With one, it reuses that transaction's connection and leaves commit and release to the
' caller.
Imports System
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient

Imports TeldeRex

Namespace SAPHGestao
    ''' <summary>
    ''' Has only Shared members and keeps no state. Every call builds its own command and reader.
    ''' The methods share only the SQL text from SqlSelect, the filter logic in MontaFiltros and the
    ''' row mapping in CarregaDR.
    ''' </summary>
    Public Class DBSAPHGestaoFilaHistorico

        ''' <summary>
        ''' Loads the row whose key equals CodSAPHGestaoFilaHistorico into the caller's obj and
        ''' returns True. When no row matches, it returns False and leaves obj unchanged. The
        ''' connection comes from obj.CurrentDB unless Trans is given; in that case Trans.Connection
        ''' is reused and Trans is attached to the command.
        ''' </summary>
        Public Shared Function Carrega(ByRef obj As BOSAPHGestaoFilaHistorico, CodSAPHGestaoFilaHistorico As Integer, Optional Trans As Object = Nothing) As Boolean

            Dim DB As SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim oException As ApplicationException = Nothing
            Dim dr As SqlDataReader = Nothing
            Dim ObjExiste As Boolean = False

            If Trans Is Nothing Then
                Try
                    DB = DBControl.GetDBConnection(obj.CurrentDB)
                Catch ex As Exception
                    Throw New ApplicationException("SAPHGestaoFilaHistorico: Erro durante a conexão com o banco de dados. ", ex)
                End Try
            Else
                ' A borrowed connection belongs to the caller's transaction, so the later checks
                ' on Trans keep this method from releasing it.
                DB = Trans.Connection
            End If

            Try
                sb = New StringBuilder
                sb.Append(SqlSelect())
                ' SqlSelect ends with the alias P and a trailing space, so the WHERE can be
                ' appended directly. The key goes in as a parameter, not as text.
                sb.Append("WHERE  P.COD_SAPH_GESTAO_FILA_HISTORICO = @COD_SAPH_GESTAO_FILA_HISTORICO ")

                Using cmd As New SqlCommand(sb.ToString(), DB)
                    cmd.Parameters.AddWithValue("@COD_SAPH_GESTAO_FILA_HISTORICO", CodSAPHGestaoFilaHistorico)
                    If Trans IsNot Nothing Then cmd.Transaction = Trans
                    dr = cmd.ExecuteReader()
                    ' Only the first row is read, since the key column selects a single record.
                    If dr.Read() Then
                        ObjExiste = True
                        CarregaDR(dr, obj)
                    End If
                    dr.Close()
                End Using

            Catch ex As Exception
                ' Closes the reader on failure so the connection can be released below. The error
                ' is kept in oException instead of being thrown at once.
                DBControl.FechaDataReader(dr)
                oException = New ApplicationException("Erro durante a carga do SAPHGestaoFilaHistorico. ", ex)
            End Try

            ' The connection is released only when this method obtained it, and before the stored
            ' error is rethrown, so a failure does not keep the connection held.
            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(DB)
            End If

            If (oException IsNot Nothing) Then Throw oException

            Return ObjExiste

        End Function

        ''' <summary>
        ''' Returns every row matching Filtro as an array. A null Filtro adds no WHERE, so all rows
        ''' come back. nMaxReg above zero caps the count; zero or a negative value means no cap.
        ''' Without Trans it reads from eDatabases.TEL rather than from an object's CurrentDB.
        ''' </summary>
        Public Shared Function CarregaArray(Filtro As FiltroSAPHGestaoFilaHistorico, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOSAPHGestaoFilaHistorico()

            Dim DB As SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim oException As ApplicationException = Nothing
            Dim dr As SqlDataReader = Nothing
            Dim bWhere As Boolean = False
            Dim alRet As New ArrayList
            Dim obj As BOSAPHGestaoFilaHistorico

            If Trans Is Nothing Then
                Try
                    DB = DBControl.GetDBConnection(eDatabases.TEL)
                Catch ex As Exception
                    Throw New ApplicationException("SAPHGestaoFilaHistorico: Erro durante a conexão com o banco de dados. ", ex)
                End Try
            Else
                DB = Trans.Connection
            End If

            Try
                Using oCmd As New System.Data.SqlClient.SqlCommand
                    sb = New StringBuilder
                    sb.Append(SqlSelect())
                    ' Replace rewrites every occurrence of SELECT, and the SqlSelect text contains
                    ' that word once. So nMaxReg = 50 turns the start into SELECT TOP 50 followed
                    ' by the column list. No ORDER BY is added, so the server picks which rows
                    ' fall within the cap.
                    If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                    ' bWhere starts False, so the first filter writes WHERE and the rest write
                    ' AND.
                    MontaFiltros(Filtro, sb, oCmd, bWhere)

                    oCmd.CommandText = sb.ToString()
                    oCmd.Connection = DB
                    If Trans IsNot Nothing Then oCmd.Transaction = Trans

                    ' Each row becomes a new object filled by CarregaDR, and the ArrayList
                    ' collects them in reader order.
                    dr = oCmd.ExecuteReader()
                    While dr.Read
                        obj = New BOSAPHGestaoFilaHistorico
                        CarregaDR(dr, obj)
                        alRet.Add(obj)
                    End While
                    dr.Close()
                    ' Setting dr to Nothing tells the Catch block that no open reader is left to
                    ' close.
                    dr = Nothing
                End Using

            Catch ex As Exception
                ' Closing the reader sits in its own empty Try, so a failure while closing cannot
                ' replace the original exception wrapped below.
                Try
                    If dr IsNot Nothing Then
                        dr.Close()
                        dr = Nothing
                    End If
                Catch
                End Try
                oException = New ApplicationException("Erro durante a carga do array de SAPHGestaoFilaHistorico. ", ex)
            End Try

            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(DB)
            End If

            If (oException IsNot Nothing) Then Throw oException

            ' ToArray with the element type gives a typed array. When nothing matched, the result
            ' is a zero-length array rather than Nothing.
            Return alRet.ToArray(GetType(BOSAPHGestaoFilaHistorico))

        End Function

        ''' <summary>
        ''' Returns the latest DATAHORA among rows matching Filtro. It returns Nothing when no row
        ''' matches or every matching DATAHORA is null. It uses the same MontaFiltros as
        ''' CarregaArray, so a given filter selects the same rows in both.
        ''' </summary>
        Public Shared Function HorarioMaisRecente(Filtro As FiltroSAPHGestaoFilaHistorico, Optional Trans As Object = Nothing) As Date?
            Dim DB As SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim oException As ApplicationException = Nothing
            Dim dr As SqlDataReader = Nothing
            Dim bWhere As Boolean = False
            Dim Ret As Date? = Nothing

            If Trans Is Nothing Then
                Try
                    DB = DBControl.GetDBConnection(eDatabases.TEL)
                Catch ex As Exception
                    Throw New ApplicationException("SAPHGestaoFilaHistorico: Erro durante a conexão com o banco de dados. ", ex)
                End Try
            Else
                DB = Trans.Connection
            End If

            Try
                Using oCmd As New System.Data.SqlClient.SqlCommand
                    sb = New StringBuilder
                    ' Only the aggregate is selected, but the table keeps the alias P because
                    ' every condition from MontaFiltros refers to it.
                    sb.Append("SELECT MAX(P.DATAHORA) ")
                    sb.Append("FROM SAPH_GESTAO_FILAS_HISTORICO P ")

                    MontaFiltros(Filtro, sb, oCmd, bWhere)

                    oCmd.CommandText = sb.ToString()
                    oCmd.Connection = DB
                    If Trans IsNot Nothing Then oCmd.Transaction = Trans

                    dr = oCmd.ExecuteReader()
                    ' Both tests are needed. Read guards an empty result, and the DBNull test
                    ' covers MAX over no rows, which still returns one row holding NULL. For
                    ' example, a Fila with no history yields that NULL, and Ret stays Nothing.
                    If dr.Read AndAlso dr(0) IsNot DBNull.Value Then
                        Ret = dr(0)
                    End If
                    dr.Close()
                    dr = Nothing
                End Using

            Catch ex As Exception
                Try
                    If dr IsNot Nothing Then
                        dr.Close()
                        dr = Nothing
                    End If
                Catch
                End Try
                oException = New ApplicationException("Erro durante a carga em SAPHGestaoFilaHistorico. ", ex)
            End Try

            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(DB)
            End If

            If (oException IsNot Nothing) Then Throw oException

            Return Ret
        End Function

        Protected Shared Sub MontaFiltros(Filtro As FiltroSAPHGestaoFilaHistorico, ByRef sb As StringBuilder, ByRef oCmd As System.Data.SqlClient.SqlCommand, ByRef bWhere As Boolean)

            ' A null Filtro, or one with no property set, adds nothing and leaves bWhere as it
            ' was.
            If (Filtro IsNot Nothing) Then


                With Filtro
                    If .CodSAPHGestaoFilaHistorico.HasValue Then

                        If (bWhere = False) Then

                            sb.Append(" WHERE ")

                            bWhere = True

                        Else

                            sb.Append(" AND ")

                        End If

                        ' Each parameter name appears once per command, because each property is
                        ' tested only once.
                        sb.Append("	P.COD_SAPH_GESTAO_FILA_HISTORICO = @CodSaphGestaoFilaHistorico ")

                        oCmd.Parameters.AddWithValue("@CodSaphGestaoFilaHistorico", .CodSAPHGestaoFilaHistorico.Value)


                    End If

                    If .Fila.HasValue Then

                        If (bWhere = False) Then

                            sb.Append(" WHERE ")

                            bWhere = True

                        Else

                            sb.Append(" AND ")

                        End If

                        sb.Append("	P.FILA = @Fila ")

                        oCmd.Parameters.AddWithValue("@Fila", .Fila.Value)


                    End If

                    If .Intervalo.HasValue Then

                        If (bWhere = False) Then

                            sb.Append(" WHERE ")

                            bWhere = True

                        Else

                            sb.Append(" AND ")

                        End If

                        sb.Append("	P.INTERVALO = @Intervalo ")

                        oCmd.Parameters.AddWithValue("@Intervalo", .Intervalo.Value)


                    End If

                    ' Datahora is an exact match, while DatahoraI and DatahoraF below bound a
                    ' range. All three can be set together; they are combined with AND.
                    If .Datahora.HasValue Then

                        If (bWhere = False) Then

                            sb.Append(" WHERE ")

                            bWhere = True

                        Else

                            sb.Append(" AND ")

                        End If

                        sb.Append("	P.DATAHORA = @Datahora ")

                        oCmd.Parameters.AddWithValue("@Datahora", .Datahora.Value)


                    End If

                    If .DatahoraI.HasValue Then

                        If (bWhere = False) Then

                            sb.Append(" WHERE ")

                            bWhere = True

                        Else

                            sb.Append(" AND ")

                        End If

                        ' Both range bounds are inclusive. DatahoraI = 08:00 with DatahoraF =
                        ' 09:00 keeps rows stamped exactly 08:00 and exactly 09:00.
                        sb.Append("	P.DATAHORA >= @DatahoraI ")

                        oCmd.Parameters.AddWithValue("@DatahoraI", .DatahoraI.Value)


                    End If

                    If .DatahoraF.HasValue Then

                        If (bWhere = False) Then

                            sb.Append(" WHERE ")

                            bWhere = True

                        Else

                            sb.Append(" AND ")

                        End If

                        sb.Append("	P.DATAHORA <= @DatahoraF ")

                        oCmd.Parameters.AddWithValue("@DatahoraF", .DatahoraF.Value)


                    End If


                End With

            End If

        End Sub

        ''' <summary>
        ''' Builds the shared column list and FROM clause with no WHERE. It ends in the alias P and
        ''' a space so callers can append conditions or filters. CarregaDR reads these five columns
        ''' by name, so removing one here breaks the mapping.
        ''' </summary>
        Protected Shared Function SqlSelect() As String

            Dim sb As StringBuilder = New StringBuilder
            sb.Append("SELECT	COD_SAPH_GESTAO_FILA_HISTORICO ")
            sb.Append("	,FILA ")
            sb.Append("	,INTERVALO ")
            sb.Append("	,DATAHORA ")
            sb.Append("	,MEDIA ")
            sb.Append("FROM	SAPH_GESTAO_FILAS_HISTORICO P ")

            Return sb.ToString

        End Function

        ''' <summary>
        ''' Copies the row the reader is positioned on into obj's fields. The reader must already
        ''' have been advanced with Read and must expose the columns named in SqlSelect.
        ''' </summary>
        Protected Shared Sub CarregaDR(oDR As SqlClient.SqlDataReader, ByRef obj As BOSAPHGestaoFilaHistorico)


            ' A DBNull column becomes Nothing in the field, so a null in the table shows up as
            ' HasValue = False on the object, which is what Salva tests when writing back.
            If (oDR("COD_SAPH_GESTAO_FILA_HISTORICO") IsNot DBNull.Value) Then
                obj._CodSaphGestaoFilaHistorico = oDR("COD_SAPH_GESTAO_FILA_HISTORICO")
            Else
                obj._CodSaphGestaoFilaHistorico = Nothing
            End If


            If (oDR("FILA") IsNot DBNull.Value) Then
                obj._Fila = oDR("FILA")
            Else
                obj._Fila = Nothing
            End If


            If (oDR("INTERVALO") IsNot DBNull.Value) Then
                obj._Intervalo = oDR("INTERVALO")
            Else
                obj._Intervalo = Nothing
            End If

            If (oDR("DATAHORA") IsNot DBNull.Value) Then
                obj._Datahora = oDR("DATAHORA")
            Else
                obj._Datahora = Nothing
            End If

            If (oDR("MEDIA") IsNot DBNull.Value) Then
                obj._Media = oDR("MEDIA")
            Else
                obj._Media = Nothing
            End If


        End Sub

        ''' <summary>
        ''' Inserts obj when its key has no value; otherwise it updates the row with that key.
        ''' Either way it writes all four data columns. After an insert, the generated key is stored
        ''' in obj. Any failure is thrown as an ApplicationException. When this method owns the
        ''' transaction, it rolls back first, and a failed insert leaves the key empty again so a
        ''' retry inserts anew.
        ''' </summary>
        Public Shared Sub Salva(ByRef obj As BOSAPHGestaoFilaHistorico, Optional Trans As Object = Nothing)

            Dim DB As SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim oException As ApplicationException = Nothing
            ' bExternalTrans is True when the caller supplied Trans. In that case this method never
            ' commits, rolls back or releases the connection; the caller owns them.
            Dim bExternalTrans As Boolean

            If Trans Is Nothing Then
                bExternalTrans = False
                Try
                    DB = DBControl.GetDBConnection(obj.CurrentDB)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSAPHGestaoFilasHistoricoSingular")), ex)
                End Try
            Else
                bExternalTrans = True
                DB = Trans.Connection
            End If

            ' bInsere records the mode before anything changes. The key gets set during an insert,
            ' and the Finally block still needs to know that the call began as an insert.
            Dim bInsere As Boolean = Not obj._CodSaphGestaoFilaHistorico.HasValue
            Try
                ' Even a single statement runs inside a transaction here, so the insert and the
                ' identity read that follows share one transaction on one connection.
                If Not bExternalTrans Then Trans = DB.BeginTransaction()
                Using oCmd As New SqlCommand
                    oCmd.Connection = DB
                    oCmd.Transaction = Trans
                    sb = New StringBuilder
                    With oCmd

                        If (obj._CodSaphGestaoFilaHistorico.HasValue = False) Then

                            sb.Append("INSERT INTO SAPH_GESTAO_FILAS_HISTORICO( ")

                            sb.Append("	FILA ")
                            sb.Append("	,INTERVALO ")
                            sb.Append("	,DATAHORA ")
                            sb.Append("	,MEDIA ")
                            sb.Append(") VALUES ( ")
                            sb.Append("	@FILA ")
                            sb.Append("	,@INTERVALO ")
                            sb.Append("	,@DATAHORA ")
                            sb.Append("	,@MEDIA ")
                            sb.Append(") ")

                        Else

                            ' The update rewrites every column from obj, so a field left Nothing
                            ' on the object sets its column to NULL.
                            sb.Append("UPDATE SAPH_GESTAO_FILAS_HISTORICO SET ")
                            sb.Append("	FILA = @FILA ")
                            sb.Append("	,INTERVALO  = @INTERVALO ")
                            sb.Append("	,DATAHORA = @DATAHORA ")
                            sb.Append("	,MEDIA = @MEDIA ")
                            sb.Append("WHERE	COD_SAPH_GESTAO_FILA_HISTORICO = @COD_SAPH_GESTAO_FILA_HISTORICO ")

                            .Parameters.AddWithValue("@COD_SAPH_GESTAO_FILA_HISTORICO", obj._CodSaphGestaoFilaHistorico.Value)

                        End If
                        ' A missing value is sent as DBNull with an explicit SqlDbType, so the
                        ' parameter has the column's type rather than one inferred from DBNull.
                        If (obj._Fila.HasValue) Then
                            .Parameters.AddWithValue("@FILA", obj._Fila.Value)
                        Else
                            .Parameters.Add("@FILA", SqlDbType.Int)
                            .Parameters("@FILA").Value = DBNull.Value
                        End If

                        If (obj._Intervalo.HasValue) Then
                            .Parameters.AddWithValue("@INTERVALO", obj._Intervalo.Value)
                        Else
                            .Parameters.Add("@INTERVALO", SqlDbType.Int)
                            .Parameters("@INTERVALO").Value = DBNull.Value
                        End If

                        If (obj._Datahora.HasValue) Then
                            .Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
                        Else
                            .Parameters.Add("@DATAHORA", SqlDbType.DateTime)
                            .Parameters("@DATAHORA").Value = DBNull.Value
                        End If

                        If (obj._Media.HasValue) Then
                            .Parameters.AddWithValue("@MEDIA", obj._Media.Value)
                        Else
                            .Parameters.Add("@MEDIA", SqlDbType.Decimal)
                            .Parameters("@MEDIA").Value = DBNull.Value
                        End If

                        .CommandText = sb.ToString()

                        ' Zero affected rows means the UPDATE found no row with this key, and the
                        ' message reports this as a change by another user. An owned transaction
                        ' is rolled back. Exit Try skips the identity read and the commit; Finally
                        ' runs, and the stored error is thrown after it.
                        If (.ExecuteNonQuery() = 0) Then

                            oException = New ApplicationException("SAPHGestaoFilaHistorico:Este registro foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
                            If Not bExternalTrans Then
                                Trans.Rollback()
                                Trans.Dispose()
                                Trans = Nothing
                            End If
                            Exit Try

                        End If


                    End With

                    ' A key that is still empty means this was an insert. The parameters are
                    ' cleared, and SELECT @@IDENTITY runs on the same connection and transaction
                    ' to return the identity value the insert created, converted with CInt.
                    If (obj._CodSaphGestaoFilaHistorico.HasValue = False) Then
                        oCmd.Parameters.Clear()
                        oCmd.CommandText = "SELECT @@IDENTITY"
                        obj._CodSaphGestaoFilaHistorico = CInt(oCmd.ExecuteScalar())
                    End If

                End Using

                ' Commit happens only for an owned transaction. With an external one, the write
                ' stays pending until the caller commits.
                If Not bExternalTrans Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing


                End If

            Catch DbEx As SqlException
                oException = New ApplicationException("Erro durante a gravação em SAPHGestaoFilaHistorico. ", DbEx)
                ' A transaction that is no longer usable reports Connection as Nothing, so
                ' rollback is tried only while a connection is still attached. Dispose runs either
                ' way.
                If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing

                End If
                ' Rethrown here; the Finally block still runs before the exception leaves the
                ' method.
                Throw oException
            Catch ex As Exception
                oException = New ApplicationException("Erro durante a gravação em SAPHGestaoFilaHistorico. ", ex)
                If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing

                End If
                Throw oException
            Finally
                ' If an insert fails, the key taken from the identity read is cleared, so obj does
                ' not keep a key from a failed write. An owned connection is released here on both
                ' success and failure.
                If bInsere AndAlso oException IsNot Nothing Then obj._CodSaphGestaoFilaHistorico = Nothing
                If Not bExternalTrans Then DBControl.ReleaseDBConnection(DB)
            End Try

            If (oException IsNot Nothing) Then Throw oException


        End Sub

        ''' <summary>
        ''' Deletes the row whose key is obj's key, inside its own transaction unless Trans is
        ''' given. obj must already carry a key, because its Value is read to build the parameter.
        ''' Errors are kept in oException and thrown only after an owned transaction is rolled back
        ''' and the connection released.
        ''' </summary>
        Public Shared Sub Remove(ByRef obj As BOSAPHGestaoFilaHistorico, Optional Trans As Object = Nothing)

            Dim DB As SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim oException As ApplicationException = Nothing
            Dim bExternalTrans As Boolean

            If Trans Is Nothing Then
                bExternalTrans = False
                Try
                    DB = DBControl.GetDBConnection(obj.CurrentDB)
                Catch ex As Exception
                    Throw New ApplicationException("SAPHGestaoFilaHistorico: Erro durante a conexão com o banco de dados. ", ex)
                End Try
            Else
                bExternalTrans = True
                DB = Trans.Connection
            End If

            Try
                If Not bExternalTrans Then Trans = DB.BeginTransaction()
                Using oCmd As New SqlCommand
                    oCmd.Connection = DB
                    oCmd.Transaction = Trans
                    With oCmd
                        sb = New StringBuilder
                        sb.Append("DELETE FROM SAPH_GESTAO_FILAS_HISTORICO ")
                        sb.Append("WHERE	COD_SAPH_GESTAO_FILA_HISTORICO = @COD_SAPH_GESTAO_FILA_HISTORICO ")

                        .Parameters.AddWithValue("@COD_SAPH_GESTAO_FILA_HISTORICO", obj._CodSaphGestaoFilaHistorico.Value)

                        .CommandText = sb.ToString
                        ' The affected-row count is not checked, so deleting a key that no longer
                        ' exists completes without error.
                        .ExecuteNonQuery()
                    End With
                End Using

                If Not bExternalTrans Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing

                End If

            Catch DbEx As SqlException
                ' A server error number equal to SQL_POSSUI_DEPENDENCIAS gets a message saying
                ' other records depend on this one. Any other SQL error gets the general removal
                ' message.
                If (DbEx.Number = SQL_POSSUI_DEPENDENCIAS) Then
                    oException = New ApplicationException("Este registro de SAPHGestaoFilasHistorico não pode ser removido porque outros objetos dependem dele.", DbEx)
                Else
                    oException = New ApplicationException("Erro durante a remoção de registro em SAPHGestaoFilasHistorico. ", DbEx)
                End If
                If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing

                End If
            Catch ex As Exception
                oException = New ApplicationException("Erro durante a remoção de registro em SAPHGestaoFilasHistorico. ", ex)
                If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing

                End If
            End Try

            ' Unlike Salva, the release here comes after the Try instead of in a Finally. It still
            ' runs on every path, because neither Catch rethrows.
            If Not bExternalTrans Then DBControl.ReleaseDBConnection(DB)
            If (oException IsNot Nothing) Then Throw oException


        End Sub

    End Class
End Namespace
