' Maps rows of the PCR_DISPOSITIVOS table to BOPCRDispositivo objects and writes those objects
' back. The read methods, Carrega and CarregaList, start from the shared SqlSelect text, and
' CarregaList adds WHERE clauses through MontaFiltros; each row is then copied into an object by
' CarregaDR. Salva and Remove build their statements, with ParametrosSqlCommand supplying every
' column parameter that Salva's SQL uses. Every public method takes an optional caller
' transaction: with it, the caller's connection is borrowed and left open, and without it, the
' method gets its own connection from DBControl and releases it at the end. TSTAMP is read as INT
' and compared on update for optimistic concurrency.
Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex

Namespace PCR
    Public Class DBPCRDispositivo

        ''' <summary>
        ''' Looks up one row by its key and fills obj; returns True when a row was found and False
        ''' otherwise, in which case obj is left untouched. Any failure while querying is wrapped in
        ''' an ApplicationException, but it is thrown only after an owned connection has been
        ''' released.
        ''' </summary>
        Public Shared Function Carrega(ByVal obj As BOPCRDispositivo,
                                       ByVal CodPCRDispositivo As Integer,
                                       Optional Trans As Object = Nothing) As Boolean
            Dim oCon As SqlClient.SqlConnection = Nothing
            Dim oSQL As StringBuilder
            Dim oErr As ApplicationException = Nothing
            Dim oDR As SqlClient.SqlDataReader = Nothing

            Dim bAchei As Boolean = False

            ' Trans is typed as Object, so Trans.Connection and the later cmd.Transaction
            ' assignment are resolved at run time and need a SqlTransaction-compatible object.
            If Trans Is Nothing Then
                Try
                    oCon = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPCR_DISPOSITIVOSSingular")), ex)
                End Try
            Else
                oCon = Trans.Connection
            End If

            Try
                oSQL = New StringBuilder
                oSQL.Append(SqlSelect())
                oSQL.Append("WHERE  COD_PCR_DISPOSITIVO = @COD_PCR_DISPOSITIVO ")

                ' SqlSelect ends with the table alias and a trailing space, so the WHERE text can
                ' be appended directly.
                Using cmd = New SqlClient.SqlCommand(oSQL.ToString(), oCon)
                    cmd.Parameters.AddWithValue("@COD_PCR_DISPOSITIVO", CodPCRDispositivo)

                    If Trans IsNot Nothing Then
                        cmd.Transaction = Trans
                    End If

                    oDR = cmd.ExecuteReader
                    ' The key is expected to be unique, so only the first row is read; CarregaDR
                    ' fills the caller's object in place.
                    If oDR.Read Then
                        bAchei = True
                        CarregaDR(oDR, obj)
                    End If
                    oDR.Close()
                End Using
            Catch ex As Exception
                ' The reader may still be open if the failure happened mid-read, so it is closed
                ' before the connection is released below.
                DBControl.FechaDataReader(oDR)
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPCR_DISPOSITIVOSSingular")), ex)
            End Try

            ' A borrowed connection belongs to the caller's transaction and must stay open, so
            ' only a connection this method obtained is released.
            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(oCon)
            End If

            ' Deferring the throw until here lets the release above run on both the success path
            ' and the error path.
            If oErr IsNot Nothing Then Throw oErr

            Return bAchei
        End Function

        ''' <summary>
        ''' Returns every row matching Filtro, or every row in the table when Filtro is Nothing or
        ''' sets no fields. When nMaxReg is above zero, it caps the row count; zero or a negative
        ''' value means no limit. With no ORDER BY, the order of the rows, and which rows a TOP cap
        ''' keeps, are up to the server.
        ''' </summary>
        Public Shared Function CarregaList(ByVal Filtro As FiltroPCRDispositivo,
                                           Optional ByVal nMaxReg As Integer = 0,
                                           Optional Trans As Object = Nothing) As List(Of BOPCRDispositivo)
            Dim oCon As SqlClient.SqlConnection = Nothing
            Dim oSQL As StringBuilder
            Dim oErr As ApplicationException = Nothing
            Dim oDR As SqlClient.SqlDataReader = Nothing

            Dim bWhere As Boolean = False

            Dim resp As New List(Of BOPCRDispositivo)

            ' Connection ownership follows the same rule as in Carrega: it is fetched here only
            ' when there is no caller transaction.
            If Trans Is Nothing Then
                Try
                    oCon = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPCR_DISPOSITIVOSSingular")), ex)
                End Try
            Else
                oCon = Trans.Connection
            End If

            Try
                Using cmd = New SqlClient.SqlCommand()
                    oSQL = New StringBuilder
                    oSQL.Append(SqlSelect())

                    ' Replace acts on every "SELECT" in the builder, so it must run before filters
                    ' are appended, while the only occurrence is the one from SqlSelect. For
                    ' example, nMaxReg = 10 turns the start into "SELECT TOP 10" followed by the
                    ' column list.
                    If nMaxReg > 0 Then
                        oSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                    End If

                    ' MontaFiltros appends conditions to oSQL and adds matching parameters to cmd,
                    ' so the command text can only be set after this call.
                    MontaFiltros(Filtro, oSQL, cmd, bWhere)

                    cmd.CommandText = oSQL.ToString
                    cmd.Connection = oCon

                    If Trans IsNot Nothing Then
                        cmd.Transaction = Trans
                    End If

                    ' Each row becomes a new object, so the list holds independent instances; with
                    ' no matching rows, an empty list is returned and not Nothing.
                    oDR = cmd.ExecuteReader
                    Do While oDR.Read
                        Dim itm As New BOPCRDispositivo
                        CarregaDR(oDR, itm)
                        resp.Add(itm)
                    Loop
                    oDR.Close()
                    oDR = Nothing
                End Using
            Catch ex As Exception
                DBControl.FechaDataReader(oDR)
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabPCR_DISPOSITIVOSSingular")), ex)
            End Try

            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(oCon)
            End If

            If oErr IsNot Nothing Then Throw oErr

            Return resp
        End Function

        Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroPCRDispositivo,
                                          ByVal sb As StringBuilder,
                                          ByVal oCmd As SqlCommand,
                                          ByRef bWhere As Boolean)
            ' A Nothing filter adds no conditions, so the query returns the whole table.
            If Filtro IsNot Nothing Then
                ' String filters are skipped when blank or whitespace-only, and are otherwise used
                ' with LIKE exactly as given, so the caller supplies any % or _ wildcards; with no
                ' wildcard, LIKE acts as an equality test.
                If Not String.IsNullOrWhiteSpace(Filtro.Chave) Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.CHAVE LIKE @Chave ")
                    oCmd.Parameters.AddWithValue("@Chave", Filtro.Chave)
                End If
                ' Nullable filter fields are skipped when Nothing; setting one adds an exact-match
                ' condition.
                If Filtro.CodPCRDispositivo IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.COD_PCR_DISPOSITIVO = @CodPCRDispositivo ")
                    oCmd.Parameters.AddWithValue("@CodPCRDispositivo", Filtro.CodPCRDispositivo)
                End If
                If Filtro.CodPCRVoluntario IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.COD_PCR_VOLUNTARIO = @CodPCRVoluntario ")
                    oCmd.Parameters.AddWithValue("@CodPCRVoluntario", Filtro.CodPCRVoluntario)
                End If
                If Filtro.DataChave IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.DATA_CHAVE = @DataChave ")
                    oCmd.Parameters.AddWithValue("@DataChave", Filtro.DataChave)
                End If
                If Filtro.DataChaveI IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.DATA_CHAVE >= @DataChaveI ")
                    oCmd.Parameters.AddWithValue("@DataChaveI", Filtro.DataChaveI)
                End If
                If Filtro.DataChaveF IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.DATA_CHAVE < @DataChaveF ")
                    oCmd.Parameters.AddWithValue("@DataChaveF", Filtro.DataChaveF)
                End If
                ' The ...Null flags are three-state: Nothing adds no condition, True adds "IS
                ' NULL" and False adds "IS NOT NULL". No parameter is needed because the SQL text
                ' is fixed.
                If Filtro.DataChaveNull IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.DATA_CHAVE IS ")
                    ' The flag is known to have a value here, so Not on it yields a definite True
                    ' or False.
                    If Not Filtro.DataChaveNull Then sb.Append("NOT ")
                    sb.Append("NULL ")
                End If
                If Filtro.DataDesregistro IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.DATA_DESREGISTRO = @DataDesregistro ")
                    oCmd.Parameters.AddWithValue("@DataDesregistro", Filtro.DataDesregistro)
                End If
                If Filtro.DataDesregistroI IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.DATA_DESREGISTRO >= @DataDesregistroI ")
                    oCmd.Parameters.AddWithValue("@DataDesregistroI", Filtro.DataDesregistroI)
                End If
                If Filtro.DataDesregistroF IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.DATA_DESREGISTRO < @DataDesregistroF ")
                    oCmd.Parameters.AddWithValue("@DataDesregistroF", Filtro.DataDesregistroF)
                End If
                If Filtro.DataDesregistroNull IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.DATA_DESREGISTRO IS ")
                    If Not Filtro.DataDesregistroNull Then sb.Append("NOT ")
                    sb.Append("NULL ")
                End If
                If Filtro.DataRegistro IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.DATA_REGISTRO = @DataRegistro ")
                    oCmd.Parameters.AddWithValue("@DataRegistro", Filtro.DataRegistro)
                End If
                If Filtro.DataRegistroI IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.DATA_REGISTRO >= @DataRegistroI ")
                    oCmd.Parameters.AddWithValue("@DataRegistroI", Filtro.DataRegistroI)
                End If
                If Filtro.DataRegistroF IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.DATA_REGISTRO < @DataRegistroF ")
                    oCmd.Parameters.AddWithValue("@DataRegistroF", Filtro.DataRegistroF)
                End If
                If Filtro.DataRegistroNull IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.DATA_REGISTRO IS ")
                    If Not Filtro.DataRegistroNull Then sb.Append("NOT ")
                    sb.Append("NULL ")
                End If
                ' Identificador and the two LIKE filters below follow the same blank-skip and
                ' caller-supplied-wildcard rule as Chave.
                If Not String.IsNullOrWhiteSpace(Filtro.Identificador) Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.IDENTIFICADOR LIKE @Identificador ")
                    oCmd.Parameters.AddWithValue("@Identificador", Filtro.Identificador)
                End If
                If Not String.IsNullOrWhiteSpace(Filtro.Instalacao) Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.INSTALACAO LIKE @Instalacao ")
                    oCmd.Parameters.AddWithValue("@Instalacao", Filtro.Instalacao)
                End If
                If Not String.IsNullOrWhiteSpace(Filtro.FCMRegistration) Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.FCM_REGISTRATION LIKE @FCMRegistration ")
                    oCmd.Parameters.AddWithValue("@FCMRegistration", Filtro.FCMRegistration)
                End If
                ' Selects only the rows whose stamp, read as INT, is greater than the given value,
                ' as in the TSTAMP comparison used by Salva.
                If Filtro.Timestamp IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    ' This value goes into the SQL text as a formatted number and not as a
                    ' parameter, unlike every other filter here.
                    sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Builds the shared column list used by both read methods. CarregaDR reads each column by
        ''' name, so a column removed or renamed here also has to change there.
        ''' </summary>
        Protected Shared Function SqlSelect() As String
            Dim sb As New StringBuilder

            sb.Append("SELECT	COD_PCR_DISPOSITIVO ")
            sb.Append(", COD_PCR_VOLUNTARIO")
            sb.Append(", CHAVE")
            sb.Append(", DATA_CHAVE")
            sb.Append(", DATA_REGISTRO")
            sb.Append(", DATA_DESREGISTRO")
            sb.Append(", INSTALACAO")
            sb.Append(", IDENTIFICADOR")
            sb.Append(", FCM_REGISTRATION")
            ' TSTAMP is exposed as INT so the business object can hold it. Salva compares it as INT
            ' for the concurrency check.
            sb.Append(", CAST([TSTAMP] AS INT) AS [TSTAMP] ")
            ' The alias P is what the conditions from MontaFiltros refer to, and the trailing
            ' space lets WHERE or TOP edits follow directly.
            sb.Append("FROM	PCR_DISPOSITIVOS P ")

            Return sb.ToString
        End Function

        ''' <summary>
        ''' Copies one reader row into resp. Database NULLs in string columns become String.Empty,
        ''' while NULLs in key, date and stamp columns become Nothing. Because ParametrosSqlCommand
        ''' writes blank strings back as NULL, a NULL string column stays NULL when an object is
        ''' loaded and then saved.
        ''' </summary>
        Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByVal resp As BOPCRDispositivo)
            ' Columns are looked up by name, so every name read here must appear in the SqlSelect
            ' list, or the reader throws.
            If oDR("CHAVE") IsNot DBNull.Value Then
                resp._Chave = CStr(oDR("CHAVE"))
            Else
                resp._Chave = String.Empty
            End If
            ' The reader value is an Object assigned straight to a nullable field, which depends
            ' on late-bound conversion to the field's type.
            If oDR("COD_PCR_DISPOSITIVO") IsNot DBNull.Value Then
                resp._CodPCRDispositivo = oDR("COD_PCR_DISPOSITIVO")
            Else
                resp._CodPCRDispositivo = Nothing
            End If
            If oDR("COD_PCR_VOLUNTARIO") IsNot DBNull.Value Then
                resp._CodPCRVoluntario = oDR("COD_PCR_VOLUNTARIO")
            Else
                resp._CodPCRVoluntario = Nothing
            End If
            If oDR("DATA_CHAVE") IsNot DBNull.Value Then
                resp._DataChave = oDR("DATA_CHAVE")
            Else
                resp._DataChave = Nothing
            End If
            If oDR("DATA_DESREGISTRO") IsNot DBNull.Value Then
                resp._DataDesregistro = oDR("DATA_DESREGISTRO")
            Else
                resp._DataDesregistro = Nothing
            End If
            If oDR("DATA_REGISTRO") IsNot DBNull.Value Then
                resp._DataRegistro = oDR("DATA_REGISTRO")
            Else
                resp._DataRegistro = Nothing
            End If
            If oDR("INSTALACAO") IsNot DBNull.Value Then
                resp._Instalacao = CStr(oDR("INSTALACAO"))
            Else
                resp._Instalacao = String.Empty
            End If
            If oDR("IDENTIFICADOR") IsNot DBNull.Value Then
                resp._Identificador = CStr(oDR("IDENTIFICADOR"))
            Else
                resp._Identificador = String.Empty
            End If
            If oDR("FCM_REGISTRATION") IsNot DBNull.Value Then
                resp._FCMRegistration = CStr(oDR("FCM_REGISTRATION"))
            Else
                resp._FCMRegistration = String.Empty
            End If
            ' This is the INT form of TSTAMP from SqlSelect; Salva sends it back as @TSTAMP, so it
            ' must be kept unchanged between loading and saving.
            If oDR("TSTAMP") IsNot DBNull.Value Then
                resp._Tstamp = oDR("TSTAMP")
            Else
                resp._Tstamp = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Inserts or updates obj, and on success refreshes obj._Tstamp from the database. If no
        ''' transaction is passed, it opens one, then commits on success or rolls back on failure.
        ''' With a caller transaction, commit and rollback are left to the caller, including after
        ''' the "data changed" error.
        ''' </summary>
        Public Shared Sub Salva(ByVal obj As BOPCRDispositivo,
                                Optional Trans As Object = Nothing)
            Dim oCon As SqlClient.SqlConnection = Nothing
            Dim oSQL As StringBuilder
            Dim oErr As ApplicationException = Nothing
            Dim bInTrans As Boolean

            ' bInTrans records whether the transaction belongs to the caller, and the commit,
            ' rollback and release decisions below all depend on it.
            If Trans Is Nothing Then
                bInTrans = False
                Try
                    oCon = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPCR_DISPOSITIVOSSingular")), ex)
                End Try
            Else
                bInTrans = True
                oCon = Trans.Connection
            End If

            Try
                ' A local transaction keeps the write and the stamp read-back together, so both
                ' are committed or rolled back as one.
                If Not bInTrans Then
                    Trans = oCon.BeginTransaction
                End If

                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = oCon
                    ' On a caller connection in a transaction, commands must be given that
                    ' transaction, or SqlClient refuses to run them.
                    cmd.Transaction = Trans

                    oSQL = New StringBuilder
                    With cmd
                        ' A Nothing key means insert, and any other key means update. The
                        ' generated key is not read back, but the new TSTAMP is, so an updated
                        ' object can be saved again.
                        If obj._CodPCRDispositivo Is Nothing Then
                            oSQL.Append("INSERT INTO PCR_DISPOSITIVOS( ")
                            oSQL.Append(" COD_PCR_VOLUNTARIO")
                            oSQL.Append(", CHAVE")
                            oSQL.Append(", DATA_CHAVE")
                            oSQL.Append(", DATA_REGISTRO")
                            oSQL.Append(", DATA_DESREGISTRO")
                            oSQL.Append(", INSTALACAO")
                            oSQL.Append(", IDENTIFICADOR")
                            oSQL.Append(", FCM_REGISTRATION")
                            oSQL.Append(") VALUES ( ")
                            oSQL.Append(" @COD_PCR_VOLUNTARIO")
                            oSQL.Append(", @CHAVE")
                            oSQL.Append(", @DATA_CHAVE")
                            oSQL.Append(", @DATA_REGISTRO")
                            oSQL.Append(", @DATA_DESREGISTRO")
                            oSQL.Append(", @INSTALACAO")
                            oSQL.Append(", @IDENTIFICADOR")
                            oSQL.Append(", @FCM_REGISTRATION")
                            oSQL.Append(") ")
                        Else
                            oSQL.Append("UPDATE PCR_DISPOSITIVOS SET ")
                            oSQL.Append(" COD_PCR_VOLUNTARIO = @COD_PCR_VOLUNTARIO")
                            oSQL.Append(", CHAVE = @CHAVE")
                            oSQL.Append(", DATA_CHAVE = @DATA_CHAVE")
                            oSQL.Append(", DATA_REGISTRO = @DATA_REGISTRO")
                            oSQL.Append(", DATA_DESREGISTRO = @DATA_DESREGISTRO")
                            oSQL.Append(", INSTALACAO = @INSTALACAO")
                            oSQL.Append(", IDENTIFICADOR = @IDENTIFICADOR")
                            oSQL.Append(", FCM_REGISTRATION = @FCM_REGISTRATION")
                            oSQL.Append(" WHERE	COD_PCR_DISPOSITIVO = @COD_PCR_DISPOSITIVO ")
                            oSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                            ' The UPDATE matches only when the stored stamp still equals the one
                            ' obj was loaded with. If another writer changed the row, or it was
                            ' deleted, no row is affected and the check below reports it.
                            .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                        End If

                        ' Parameter order does not matter because they are bound by name; for an
                        ' insert, the key parameter is not added because the key is Nothing.
                        ParametrosSqlCommand(cmd, obj)

                        .CommandText = oSQL.ToString

                        ' Zero affected rows can come only from the UPDATE's key-and-stamp
                        ' condition here, so it is reported as a "data changed" error. Only a
                        ' transaction this method owns is rolled back; a caller's transaction is
                        ' left as it is.
                        If .ExecuteNonQuery = 0 Then
                            oErr = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabPCR_DISPOSITIVOSSingular")))
                            If Not bInTrans Then
                                Trans.Rollback()
                                Trans.Dispose()
                                Trans = Nothing
                            End If
                            ' Exit Try skips the commit but still runs Finally, which releases an
                            ' owned connection; oErr is then thrown at the end of the method.
                            Exit Try
                        End If
                        ' The same command is reused, so the parameters from the write are still
                        ' attached and are sent along, with only @COD_PCR_DISPOSITIVO referenced.
                        ' After an insert the key is still Nothing, so @@IDENTITY from the same
                        ' connection picks out the new row.
                        .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM PCR_DISPOSITIVOS WHERE COD_PCR_DISPOSITIVO = " & If(obj._CodPCRDispositivo.HasValue, "@COD_PCR_DISPOSITIVO", "@@IDENTITY")
                        obj._Tstamp = CInt(.ExecuteScalar)
                    End With
                End Using

                ' Commit happens only after the stamp has been read, so a failure in the read-back
                ' also rolls back the write.
                If Not bInTrans Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex As SqlClient.SqlException
                ' Both duplicate-key error numbers produce the message that only one device per
                ' volunteer may be registered and active at a time; any other SQL error gets the
                ' generic save message.
                If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                    oErr = New ApplicationException("Apenas um dispositivo por voluntário pode estar cadastrado e ativo por vez.", ex)
                Else
                    oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPCR_DISPOSITIVOSSingular")), ex)
                End If

                If Not bInTrans AndAlso Trans IsNot Nothing Then
                    ' A SqlTransaction whose Connection is Nothing has already been completed or
                    ' rolled back, and calling Rollback on it again would throw.
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                Throw oErr
            Catch ex As Exception
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPCR_DISPOSITIVOSSingular")), ex)
                If Not bInTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                Throw oErr
            Finally
                ' Finally runs on success, on Exit Try and on every rethrow, so an owned
                ' connection is always released.
                If Not bInTrans Then
                    DBControl.ReleaseDBConnection(oCon)
                End If
            End Try

            ' This is reached with an error only through the Exit Try path, because both Catch
            ' blocks rethrow themselves.
            If oErr IsNot Nothing Then
                Throw oErr
            End If
        End Sub

        ''' <summary>
        ''' Deletes the row with obj's key, owning the transaction and connection only when no
        ''' transaction is passed. A key that matches no row deletes nothing and raises no error.
        ''' </summary>
        Public Shared Sub Remove(ByVal obj As BOPCRDispositivo,
                                 Optional Trans As Object = Nothing)
            Dim oCon As SqlClient.SqlConnection = Nothing
            Dim oSQL As StringBuilder
            Dim oErr As ApplicationException = Nothing
            Dim bInTrans As Boolean

            If Trans Is Nothing Then
                bInTrans = False
                Try
                    oCon = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPCR_DISPOSITIVOSSingular")), ex)
                End Try
            Else
                bInTrans = True
                oCon = Trans.Connection
            End If

            Try
                ' The single DELETE runs in its own transaction when there is no caller
                ' transaction, so it follows the same commit and rollback path as Salva.
                If Not bInTrans Then
                    Trans = oCon.BeginTransaction
                End If

                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = oCon
                    cmd.Transaction = Trans

                    With cmd
                        oSQL = New StringBuilder
                        oSQL.Append("DELETE FROM PCR_DISPOSITIVOS ")
                        oSQL.Append("WHERE	COD_PCR_DISPOSITIVO = @COD_PCR_DISPOSITIVO ")

                        ' obj._CodPCRDispositivo must have a value; .Value on Nothing throws, and
                        ' that error is wrapped by the generic Catch below as a removal error.
                        .Parameters.AddWithValue("@COD_PCR_DISPOSITIVO", obj._CodPCRDispositivo.Value)

                        .CommandText = oSQL.ToString

                        .ExecuteNonQuery()
                    End With
                End Using

                If Not bInTrans Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex As SqlClient.SqlException
                ' The dependency error number gets its own message, separate from the generic
                ' removal message.
                If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                    oErr = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabPCR_DISPOSITIVOSSingular")), ex)
                Else
                    oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabPCR_DISPOSITIVOSSingular")), ex)
                End If
                If Not bInTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex As Exception
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabPCR_DISPOSITIVOSSingular")), ex)
                If Not bInTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            End Try

            ' Unlike Salva, the Catch blocks here keep the error without throwing, so the release
            ' runs before the error is rethrown below.
            If Not bInTrans Then
                DBControl.ReleaseDBConnection(oCon)
            End If

            If oErr IsNot Nothing Then
                Throw oErr
            End If
        End Sub

        ''' <summary>
        ''' Adds one parameter for each column placeholder in Salva's INSERT and UPDATE text, so
        ''' every placeholder there has a value. A missing value is sent as a typed DBNull parameter
        ''' and not left out, because SQL Server rejects a statement that references an undeclared
        ''' parameter.
        ''' </summary>
        Private Shared Sub ParametrosSqlCommand(oCmd As SqlClient.SqlCommand, obj As BOPCRDispositivo)
            With oCmd
                ' The key parameter is added only for an existing row, since only the UPDATE's
                ' WHERE clause and the stamp read-back use it.
                If obj._CodPCRDispositivo IsNot Nothing Then
                    .Parameters.AddWithValue("@COD_PCR_DISPOSITIVO", obj._CodPCRDispositivo.Value)
                End If

                ' Blank or whitespace-only strings are stored as NULL and not as empty text, which
                ' matches CarregaDR turning NULL back into String.Empty.
                If Not String.IsNullOrWhiteSpace(obj._Chave) Then
                    .Parameters.AddWithValue("@CHAVE", obj._Chave)
                Else
                    ' The explicit SqlDbType gives the NULL parameter a column-compatible type,
                    ' since there is no value to infer one from; non-null values take their type
                    ' from AddWithValue.
                    .Parameters.Add("@CHAVE", SqlDbType.VarChar)
                    .Parameters("@CHAVE").Value = DBNull.Value
                End If
                If obj._CodPCRVoluntario IsNot Nothing Then
                    .Parameters.AddWithValue("@COD_PCR_VOLUNTARIO", obj._CodPCRVoluntario.Value)
                Else
                    .Parameters.Add("@COD_PCR_VOLUNTARIO", SqlDbType.Int)
                    .Parameters("@COD_PCR_VOLUNTARIO").Value = DBNull.Value
                End If
                If obj._DataChave IsNot Nothing Then
                    .Parameters.AddWithValue("@DATA_CHAVE", obj._DataChave.Value)
                Else
                    .Parameters.Add("@DATA_CHAVE", SqlDbType.Date)
                    .Parameters("@DATA_CHAVE").Value = DBNull.Value
                End If
                If obj._DataDesregistro IsNot Nothing Then
                    .Parameters.AddWithValue("@DATA_DESREGISTRO", obj._DataDesregistro.Value)
                Else
                    .Parameters.Add("@DATA_DESREGISTRO", SqlDbType.Date)
                    .Parameters("@DATA_DESREGISTRO").Value = DBNull.Value
                End If
                If obj._DataRegistro IsNot Nothing Then
                    .Parameters.AddWithValue("@DATA_REGISTRO", obj._DataRegistro.Value)
                Else
                    .Parameters.Add("@DATA_REGISTRO", SqlDbType.Date)
                    .Parameters("@DATA_REGISTRO").Value = DBNull.Value
                End If
                If Not String.IsNullOrWhiteSpace(obj._Instalacao) Then
                    .Parameters.AddWithValue("@INSTALACAO", obj._Instalacao)
                Else
                    .Parameters.Add("@INSTALACAO", SqlDbType.VarChar)
                    .Parameters("@INSTALACAO").Value = DBNull.Value
                End If
                If Not String.IsNullOrWhiteSpace(obj._Identificador) Then
                    .Parameters.AddWithValue("@IDENTIFICADOR", obj._Identificador)
                Else
                    .Parameters.Add("@IDENTIFICADOR", SqlDbType.VarChar)
                    .Parameters("@IDENTIFICADOR").Value = DBNull.Value
                End If
                If Not String.IsNullOrWhiteSpace(obj._FCMRegistration) Then
                    .Parameters.AddWithValue("@FCM_REGISTRATION", obj._FCMRegistration)
                Else
                    .Parameters.Add("@FCM_REGISTRATION", SqlDbType.VarChar)
                    .Parameters("@FCM_REGISTRATION").Value = DBNull.Value
                End If
            End With
        End Sub
    End Class
End Namespace
