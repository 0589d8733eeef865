' Reads and writes rows of table PCR_PACIENTES_VOLUNTARIOS and maps them to and from
' BOPCRPacienteVoluntario objects. The three load methods start their query from SqlSelect and add
' WHERE conditions, either fixed key columns or MontaFiltros for a filter object, then map each
' row with CarregaDR. Salva inserts or updates depending on whether the object already has its
' key, and uses the INT-cast TSTAMP as an optimistic concurrency check. Remove deletes by key.
' Each public method takes an optional transaction: when given, it runs on that transaction's
' connection and leaves commit and release to the caller; otherwise it opens its own connection,
' and Salva and Remove also open and finish their own transaction.
Imports TeldeRex

Namespace PCR
Public Class DBPCRPacienteVoluntario

    ''' <summary>
    ''' Loads the row with the given key into obj and returns True; with no match it returns False
    ''' and leaves obj untouched. A failure to get a connection is wrapped and thrown at once, but a
    ''' query failure is held in oExcp so the connection can be released before the error is thrown.
    ''' </summary>
    Public Shared Function Carrega(obj As BOPCRPacienteVoluntario, CodPCRPacienteVoluntario As Integer, Optional Trans As Object = Nothing) As Boolean
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oExcp As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim Achou As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPCR_PACIENTES_VOLUNTARIOSSingular")), ex)
            End Try
        Else
            ' With a caller's transaction the query runs on that transaction's connection, which
            ' this method then does not release.
            cn = Trans.Connection
        End If

        Try
            sb = New Text.StringBuilder
            sb.Append(SqlSelect())
            sb.Append("WHERE  COD_PCR_PACIENTE_VOLUNTARIO = @COD_PCR_PACIENTE_VOLUNTARIO ")

            Using cmd As New SqlClient.SqlCommand(sb.ToString(), cn)
                cmd.Parameters.AddWithValue("@COD_PCR_PACIENTE_VOLUNTARIO", CodPCRPacienteVoluntario)

                ' A command on a connection with a pending transaction must be enlisted in it, or
                ' ADO.NET refuses to execute it.
                If Trans IsNot Nothing Then cmd.Transaction = Trans
                dr = cmd.ExecuteReader()
                If dr.Read() Then
                    Achou = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using

        Catch ex As Exception
            ' Closes a reader left open when the read or the mapping throws, so the connection can
            ' still be released or reused by the caller's transaction.
            DBControl.FechaDataReader(dr)
            oExcp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPCR_PACIENTES_VOLUNTARIOSSingular")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(cn)
        If oExcp IsNot Nothing Then Throw oExcp
        Return Achou
    End Function


    ''' <summary>
    ''' Follows the same flow as Carrega, but finds the row by patient code plus volunteer code
    ''' instead of by the row key. Only the first matching row is mapped, so if several rows share
    ''' the pair, which one is loaded depends on the server's order.
    ''' </summary>
    Public Shared Function CarregaAK1(obj As BOPCRPacienteVoluntario, CodPaciente As Integer, CodPCRVoluntario As Integer, Optional Trans As Object = Nothing) As Boolean
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oExcp As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim Achou As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPCR_PACIENTES_VOLUNTARIOSSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            sb = New Text.StringBuilder
            sb.Append(SqlSelect())
            sb.Append("WHERE COD_PACIENTE = @COD_PACIENTE ")
            sb.Append("AND  COD_PCR_VOLUNTARIO = @COD_PCR_VOLUNTARIO ")

            Using cmd As New SqlClient.SqlCommand(sb.ToString(), cn)
                cmd.Parameters.AddWithValue("@COD_PACIENTE", CodPaciente)
                cmd.Parameters.AddWithValue("@COD_PCR_VOLUNTARIO", CodPCRVoluntario)

                If Trans IsNot Nothing Then cmd.Transaction = Trans
                dr = cmd.ExecuteReader()
                If dr.Read() Then
                    Achou = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oExcp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPCR_PACIENTES_VOLUNTARIOSSingular")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(cn)
        If oExcp IsNot Nothing Then Throw oExcp
        Return Achou
    End Function


    ''' <summary>
    ''' Returns every row that passes the filter, capped at nMaxReg rows when it is positive; zero
    ''' or a negative value means no cap. A null filter returns all rows, and an empty list means
    ''' nothing matched. Errors are raised the same way as in Carrega.
    ''' </summary>
    Public Shared Function CarregaList(Filtro As FiltroPCRPacienteVoluntario, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As List(Of BOPCRPacienteVoluntario)
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oExcp As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim resp As New List(Of BOPCRPacienteVoluntario)

        If Trans Is Nothing Then
            Try
                cn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPCR_PACIENTES_VOLUNTARIOSSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using cmd As New SqlClient.SqlCommand
                sb = New Text.StringBuilder
                sb.Append(SqlSelect())

                ' SqlSelect contains SELECT once, so the TOP lands there: nMaxReg = 50 gives
                ' "SELECT TOP 50 COD_PACIENTE, ...". There is no ORDER BY, so the server chooses
                ' which 50 rows come back.
                If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                ' bWhere starts False because SqlSelect ends at FROM, so the first condition
                ' MontaFiltros writes opens the WHERE clause.
                MontaFiltros(Filtro, sb, cmd, bWhere)

                cmd.CommandText = sb.ToString()
                cmd.Connection = cn
                If Trans IsNot Nothing Then cmd.Transaction = Trans
                dr = cmd.ExecuteReader()
                While dr.Read()
                    Dim obj As New BOPCRPacienteVoluntario
                    CarregaDR(dr, obj)
                    resp.Add(obj)
                End While
                dr.Close()
                ' Cleared so that FechaDataReader in the catch block gets Nothing rather than a
                ' reader that is already closed.
                dr = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oExcp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabPCR_PACIENTES_VOLUNTARIOSSingular")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(cn)
        If oExcp IsNot Nothing Then Throw oExcp
        Return resp
    End Function

    Protected Shared Sub MontaFiltros(Filtro As FiltroPCRPacienteVoluntario, sb As Text.StringBuilder, oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro Is Nothing Then Exit Sub

        If Filtro.CodPaciente.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_PACIENTE = @CodPaciente ")
            oCmd.Parameters.AddWithValue("@CodPaciente", Filtro.CodPaciente.Value)
        End If

        If Filtro.CodPCRPacienteVoluntario.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_PCR_PACIENTE_VOLUNTARIO = @CodPCRPacienteVoluntario ")
            oCmd.Parameters.AddWithValue("@CodPCRPacienteVoluntario", Filtro.CodPCRPacienteVoluntario.Value)
        End If

        If Filtro.CodPCRVoluntario.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_PCR_VOLUNTARIO = @CodPCRVoluntario ")
            oCmd.Parameters.AddWithValue("@CodPCRVoluntario", Filtro.CodPCRVoluntario.Value)
        End If

        If Filtro.Datahora.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA = @Datahora ")
            oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
        End If

        ' DatahoraI is inclusive and DatahoraF exclusive, so a range from midnight of one day to
        ' midnight of the next covers exactly that day. Datahora alone matches one exact instant.
        If Filtro.DatahoraI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA >= @DatahoraI ")
            oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
        End If

        If Filtro.DatahoraF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA < @DatahoraF ")
            oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
        End If

        If Filtro.Situacao.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.SITUACAO = @Situacao ")
            oCmd.Parameters.AddWithValue("@Situacao", Filtro.Situacao.Value)
        End If

        If Filtro.Timestamp.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' Keeps rows whose stamp read as INT is above the given value: with Timestamp = 1500,
            ' only rows with stamp 1501 or more are returned. The value is written into the SQL
            ' text and is not passed as a parameter.
            sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
        End If
    End Sub
    ''' <summary>
    ''' Builds the shared column list and a FROM clause with alias P, which the conditions in
    ''' MontaFiltros refer to. It ends without WHERE so callers can append their own. CarregaDR
    ''' reads columns by these names, so a renamed column or alias must be changed in both places.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New Text.StringBuilder
        sb.Append("SELECT	COD_PACIENTE ")
        sb.Append(", COD_PCR_PACIENTE_VOLUNTARIO")
        sb.Append(", COD_PCR_VOLUNTARIO")
        sb.Append(", DATAHORA")
        sb.Append(", SITUACAO")
        ' The stamp is read as INT so it fits the object's field. Salva compares it as INT
        ' for its concurrency check.
        sb.Append(", CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	PCR_PACIENTES_VOLUNTARIOS P ")
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Copies the row the reader is on into obj's fields and turns a database NULL into Nothing. It
    ''' does not advance the reader; the caller's Read decides which row is mapped.
    ''' </summary>
    Protected Shared Sub CarregaDR(oDR As SqlClient.SqlDataReader, resp As BOPCRPacienteVoluntario)

        If oDR("COD_PACIENTE") IsNot DBNull.Value Then resp._CodPaciente = oDR("COD_PACIENTE") Else resp._CodPaciente = Nothing
        If oDR("COD_PCR_PACIENTE_VOLUNTARIO") IsNot DBNull.Value Then resp._CodPCRPacienteVoluntario = oDR("COD_PCR_PACIENTE_VOLUNTARIO") Else resp._CodPCRPacienteVoluntario = Nothing
        If oDR("COD_PCR_VOLUNTARIO") IsNot DBNull.Value Then resp._CodPCRVoluntario = oDR("COD_PCR_VOLUNTARIO") Else resp._CodPCRVoluntario = Nothing
        If oDR("DATAHORA") IsNot DBNull.Value Then resp._Datahora = oDR("DATAHORA") Else resp._Datahora = Nothing
        If oDR("SITUACAO") IsNot DBNull.Value Then resp._Situacao = oDR("SITUACAO") Else resp._Situacao = Nothing
        If oDR("TSTAMP") IsNot DBNull.Value Then resp._Tstamp = oDR("TSTAMP") Else resp._Tstamp = Nothing
    End Sub

    ''' <summary>
    ''' Inserts when obj has no key and updates otherwise. The update only matches if the row's
    ''' current stamp equals obj._Tstamp, so if another save changed the row after obj was loaded,
    ''' no row is affected and the save fails. On success obj._Tstamp is refreshed, so a later save
    ''' of the same object passes the check. DATAHORA is set by the server on both paths.
    ''' </summary>
    Public Shared Sub Salva(obj As BOPCRPacienteVoluntario, Optional Trans As Object = Nothing)
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oExcp As ApplicationException = Nothing
        Dim RecursiveCall As Boolean

        If Trans Is Nothing Then
            RecursiveCall = False
            Try
                cn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPCR_PACIENTES_VOLUNTARIOSSingular")), ex)
            End Try

        Else
            RecursiveCall = True
            cn = Trans.Connection
        End If

        Try
            ' Without a caller's transaction, the write and the stamp read-back run in a
            ' transaction of their own, which is committed after both succeed.
            If Not RecursiveCall Then Trans = cn.BeginTransaction
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = cn
                cmd.Transaction = Trans

                sb = New Text.StringBuilder
                With cmd

                    If Not obj._CodPCRPacienteVoluntario.HasValue Then
                        sb.Append("INSERT INTO PCR_PACIENTES_VOLUNTARIOS( ")
                        sb.Append(" COD_PACIENTE")
                        sb.Append(", COD_PCR_VOLUNTARIO")
                        sb.Append(", DATAHORA")
                        sb.Append(", SITUACAO")
                        sb.Append(") VALUES ( ")
                        sb.Append(" @COD_PACIENTE")
                        sb.Append(", @COD_PCR_VOLUNTARIO")
                        sb.Append(", GETDATE()")
                        sb.Append(", @SITUACAO")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE PCR_PACIENTES_VOLUNTARIOS SET ")
                        sb.Append(" COD_PACIENTE = @COD_PACIENTE")
                        sb.Append(", COD_PCR_VOLUNTARIO = @COD_PCR_VOLUNTARIO")
                        sb.Append(", DATAHORA = GETDATE()")
                        sb.Append(", SITUACAO = @SITUACAO")
                        sb.Append(" WHERE	COD_PCR_PACIENTE_VOLUNTARIO = @COD_PCR_PACIENTE_VOLUNTARIO ")
                        ' Example: obj is loaded with stamp 1500, another save moves the row to
                        ' 1501, and this WHERE then matches nothing, so ExecuteNonQuery returns 0.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")

                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' Adds the value parameters and, only for an update, the key parameter used by
                    ' the WHERE above.
                    ParametrosSqlCommand(cmd, obj)

                    .CommandText = sb.ToString()
                    ' Zero rows means the row was deleted or changed after it was loaded. The
                    ' error is kept in oExcp, the method's own transaction is rolled back, and
                    ' Exit Try skips the commit; Finally then releases the connection and the
                    ' throw after the Try raises the error.
                    If .ExecuteNonQuery() = 0 Then
                        oExcp = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabPCR_PACIENTES_VOLUNTARIOSSingular")))
                        If Not RecursiveCall Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                    ' On insert the key is still empty, so @@IDENTITY picks the identity value
                    ' just generated on this connection and obj receives the new row's stamp.
                    .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM PCR_PACIENTES_VOLUNTARIOS WHERE COD_PCR_PACIENTE_VOLUNTARIO = " & If(obj._CodPCRPacienteVoluntario.HasValue, "@COD_PCR_PACIENTE_VOLUNTARIO", "@@IDENTITY")
                    obj._Tstamp = CInt(.ExecuteScalar)
                End With
            End Using
            If Not RecursiveCall Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' When the error number matches either constant, the message says the volunteer is
            ' already linked to this patient; any other SQL error gets the generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oExcp = New ApplicationException("Voluntário já está vinculado a este paciente.", ex)
            Else
                oExcp = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPCR_PACIENTES_VOLUNTARIOSSingular")), ex)
            End If
            If Not RecursiveCall AndAlso Trans IsNot Nothing Then
                ' A transaction that has already completed, or whose connection broke, reports no
                ' connection, and rolling it back would throw a second error that hides the first.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw (oExcp)
        Catch ex As Exception
            oExcp = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPCR_PACIENTES_VOLUNTARIOSSingular")), ex)
            If Not RecursiveCall AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw (oExcp)
        Finally
            ' Runs on every exit, including Exit Try and both rethrows, so a connection this call
            ' opened is released in each case.
            If Not RecursiveCall Then Call ReleaseDBConnection(cn)
        End Try

        If oExcp IsNot Nothing Then Throw oExcp
    End Sub


    ''' <summary>
    ''' Deletes the row with obj's key, in its own transaction unless one is passed. A key with no
    ''' row deletes nothing and raises no error, because the affected count is not checked. An obj
    ''' without a key fails when .Value is read, and that error is reported as a removal error.
    ''' </summary>
    Public Shared Sub Remove(obj As BOPCRPacienteVoluntario, Optional Trans As Object = Nothing)
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oExcp As ApplicationException = Nothing
        Dim RecursiveCall As Boolean

        If Trans Is Nothing Then
            RecursiveCall = False
            Try
                cn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPCR_PACIENTES_VOLUNTARIOSSingular")), ex)
            End Try

        Else
            RecursiveCall = True
            cn = Trans.Connection
        End If

        Try
            If Not RecursiveCall Then Trans = cn.BeginTransaction
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = cn
                cmd.Transaction = Trans

                With cmd
                    sb = New Text.StringBuilder
                    sb.Append("DELETE FROM PCR_PACIENTES_VOLUNTARIOS ")
                    sb.Append("WHERE	COD_PCR_PACIENTE_VOLUNTARIO = @COD_PCR_PACIENTE_VOLUNTARIO ")
                    .Parameters.AddWithValue("@COD_PCR_PACIENTE_VOLUNTARIO", obj._CodPCRPacienteVoluntario.Value)

                    .CommandText = sb.ToString()
                    .ExecuteNonQuery()

                End With

            End Using
            If Not RecursiveCall Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' A SQL error matching SQL_POSSUI_DEPENDENCIAS gets the WErroDependenciaF message;
            ' other errors get the generic removal message. Unlike in Salva, these catch blocks do
            ' not throw, so the connection is released first and the error is thrown afterwards.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oExcp = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabPCR_PACIENTES_VOLUNTARIOSSingular")), ex)
            Else
                oExcp = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabPCR_PACIENTES_VOLUNTARIOSSingular")), ex)
            End If
            If Not RecursiveCall AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oExcp = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabPCR_PACIENTES_VOLUNTARIOSSingular")), ex)
            If Not RecursiveCall AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        If Not RecursiveCall Then ReleaseDBConnection(cn)
        If oExcp IsNot Nothing Then Throw oExcp
    End Sub
    ''' <summary>
    ''' Adds the value parameters shared by INSERT and UPDATE. A missing value is sent as an Int
    ''' parameter holding DBNull, so the column is written as NULL. The key parameter is added only
    ''' when obj has a key, which is the UPDATE case; the INSERT text does not use it.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(oCmd As SqlClient.SqlCommand, obj As BOPCRPacienteVoluntario)
        With oCmd
            If obj._CodPCRPacienteVoluntario.HasValue Then .Parameters.AddWithValue("@COD_PCR_PACIENTE_VOLUNTARIO", obj._CodPCRPacienteVoluntario.Value)
            If obj._CodPaciente.HasValue Then
                .Parameters.AddWithValue("@COD_PACIENTE", obj._CodPaciente.Value)
            Else
                .Parameters.Add("@COD_PACIENTE", SqlDbType.Int)
                .Parameters("@COD_PACIENTE").Value = DBNull.Value
            End If
            If obj._CodPCRVoluntario.HasValue Then
                .Parameters.AddWithValue("@COD_PCR_VOLUNTARIO", obj._CodPCRVoluntario.Value)
            Else
                .Parameters.Add("@COD_PCR_VOLUNTARIO", SqlDbType.Int)
                .Parameters("@COD_PCR_VOLUNTARIO").Value = DBNull.Value
            End If
            If obj._Situacao.HasValue Then
                .Parameters.AddWithValue("@SITUACAO", obj._Situacao.Value)
            Else
                .Parameters.Add("@SITUACAO", SqlDbType.Int)
                .Parameters("@SITUACAO").Value = DBNull.Value
            End If
        End With

    End Sub
End Class
End Namespace
