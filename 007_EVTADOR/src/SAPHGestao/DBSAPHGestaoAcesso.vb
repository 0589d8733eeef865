' Data access for the GESTAO_ACESSOS table, where each row ties a user to an installation, with a
' registration string, an identifier and a last-login time. Reads build on SqlSelect: Carrega and
' CarregaAK1 copy one row into a BOSAPHGestaoAcesso through CarregaDR, and CarregaArray adds the
' conditions MontaFiltros builds from a filter object. Salva inserts or updates a row and guards
' updates with the TSTAMP column loaded by SqlSelect, Remove deletes a row, and the two Desloga
' methods clear ULTIMO_LOGIN for many rows at once. Every public method takes an optional Trans:
' when given, its connection is used and commit, rollback and release are left to the caller.
' Otherwise the method opens its own connection, the write methods also open their own
' transaction, and both are released before returning.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

Namespace SAPHGestao
''' <summary>
''' Has only shared members, so it holds no state between calls; everything a call needs comes
''' through its arguments.
''' </summary>
Public Class DBSAPHGestaoAcesso

    ''' <summary>
    ''' Copies the row whose COD_GESTAO_ACESSO equals CodGestaoAcesso into obj and returns True, or
    ''' returns False and leaves obj unchanged when no row matches. obj must not be Nothing, because
    ''' its CurrentDB picks the database when no transaction is passed.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOSAPHGestaoAcesso, _
            ByVal CodGestaoAcesso As Integer, _
           Optional ByVal Trans As Object = Nothing) As Boolean


        Dim cn As SqlConnection = Nothing
        Dim sql As StringBuilder
        ' Errors in the query are kept here rather than thrown at once, so the connection is
        ' released before the exception reaches the caller.
        Dim oException As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then

            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("SAPHGestaoAcesso: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            ' Trans is typed Object, so its Connection property and the assignment to
            ' cmd.Transaction are resolved at run time, and the object must be usable as the
            ' SqlTransaction the command expects.
            cn = Trans.Connection
        End If

        Try
            sql = New StringBuilder
            sql.Append(SqlSelect)
            ' SqlSelect ends with the FROM clause and a trailing space, and it aliases the table
            ' as P, so the WHERE can be appended directly and must use that alias.
            sql.Append("WHERE  P.COD_GESTAO_ACESSO = @COD_GESTAO_ACESSO ")

            Using cmd As New SqlCommand(sql.ToString, cn)

                cmd.Parameters.AddWithValue("@COD_GESTAO_ACESSO", CodGestaoAcesso)

                If Trans IsNot Nothing Then
                    cmd.Transaction = Trans
                End If
                dr = cmd.ExecuteReader
                ' Only the first row the reader returns is copied into obj.
                If dr.Read Then
                    bRet = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using

        Catch ex As Exception
            ' Closes the reader if the failure left it open, so the connection can be released or
            ' reused after this.
            DBControl.FechaDataReader(dr)
            oException = New ApplicationException("Erro durante a carga do SAPHGestaoAcesso. ", ex)
        End Try
        'Libera a conexao com o banco
        If Trans Is Nothing Then
            ' A connection that came from the caller's transaction is left open, because the
            ' caller still owns it.
            DBControl.ReleaseDBConnection(cn)
        End If
        'Caso necessario, lanca a excecaopara o nivel 
        'de tratamento superior.
        If oException IsNot Nothing Then
            Throw oException
        End If
        Return (bRet)
    End Function

    ''' <summary>
    ''' Same flow as Carrega, but the lookup is by the user and installation pair. If several rows
    ''' share that pair, only the first one the reader returns is loaded.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOSAPHGestaoAcesso, _
            ByVal CodUsuario As Integer, _
            ByVal Instalacao As String, _
           Optional ByVal Trans As Object = Nothing) As Boolean


        Dim cn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then

            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("SAPHGestaoAcesso: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            sql = New StringBuilder
            sql.Append(SqlSelect)
            sql.Append("WHERE  P.COD_USUARIO = @COD_USUARIO ")
            sql.Append("AND  P.INSTALACAO = @INSTALACAO ")

            Using cmd As New SqlCommand(sql.ToString, cn)

                ' Parameters are matched by name, so the order they are added in does not matter.
                cmd.Parameters.AddWithValue("@INSTALACAO", Instalacao)
                cmd.Parameters.AddWithValue("@COD_USUARIO", CodUsuario)

                If Trans IsNot Nothing Then
                    cmd.Transaction = Trans
                End If
                dr = cmd.ExecuteReader
                If dr.Read Then
                    bRet = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oException = New ApplicationException("Erro durante a carga do SAPHGestaoAcesso. ", ex)
        End Try
        'Libera a conexao com o banco
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If
        'Caso necessario, lanca a excecaopara o nivel 
        'de tratamento superior.
        If oException IsNot Nothing Then
            Throw oException
        End If
        Return (bRet)
    End Function

    ''' <summary>
    ''' Returns every row that matches Filtro as a new object, or an empty array when none match. An
    ''' nMaxReg of zero or less sets no limit. Without a transaction it connects to
    ''' eDatabases.Producao, because it has no business object whose CurrentDB could be read.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroSAPHGestaoAcesso, _
                                        Optional ByVal nMaxReg As Integer = 0, _
                                        Optional ByVal Trans As Object = Nothing) As BOSAPHGestaoAcesso()
        Dim cn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim al As New ArrayList
        Dim obj As BOSAPHGestaoAcesso

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("SAPHGestaoAcesso: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using cmd As New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect)

                If nMaxReg > 0 Then
                    ' SqlSelect holds the word SELECT only once, so exactly one replacement
                    ' happens. With nMaxReg = 50 the query starts "SELECT TOP 50
                    ' COD_GESTAO_ACESSO".
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' bWhere is still False here because SqlSelect has no WHERE. MontaFiltros sets it
                ' when it adds the first condition.
                MontaFiltros(Filtro, sql, cmd, bWhere)

                ' The text is set only after MontaFiltros has run, because that call appends
                ' conditions to sql and adds their parameters to this same command.
                cmd.CommandText = sql.ToString
                cmd.Connection = cn
                If Trans IsNot Nothing Then
                    cmd.Transaction = Trans
                End If
                dr = cmd.ExecuteReader
                While dr.Read
                    ' A new object is made for each row, so every entry in the array is a separate
                    ' instance.
                    obj = New BOSAPHGestaoAcesso
                    CarregaDR(dr, obj)
                    al.Add(obj)
                End While
                dr.Close()
                ' Clearing dr after closing it keeps the catch block from closing the reader a
                ' second time.
                dr = Nothing
            End Using
        Catch ex As Exception
            ' An error while closing the reader is ignored, so the exception that gets wrapped is
            ' the one from the query.
            Try
                If Not dr Is Nothing Then
                    dr.Close()
                    dr = Nothing
                End If
            Catch
                'ignore
            End Try
            oException = New ApplicationException("Erro durante a carga do array de SAPHGestaoAcesso. ", ex)
        End Try

        'Libera a conexao com o banco
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If
        'Caso necessario, lanca a excecaopara o nivel tratamento superior.
        If oException IsNot Nothing Then
            Throw oException
        End If
        ' The ArrayList holds plain Objects, so ToArray with the element type is needed to return
        ' a typed array.
        Return (DirectCast(al.ToArray(GetType(BOSAPHGestaoAcesso)), BOSAPHGestaoAcesso()))

    End Function

    ''' <summary>
    ''' Appends one condition for each filter field that is set, joins them with AND, and adds a
    ''' parameter named after each one. bWhere goes both ways: on input it says whether the text
    ''' already has a WHERE, and it is set to True once this method adds one. A Filtro of Nothing,
    ''' or one with no fields set, adds nothing, so every row is returned.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroSAPHGestaoAcesso, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
            If Filtro.CodGestaoAcesso.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The parameter names here differ from the @COD_... names used by Carrega and
                ' Salva; the SQL text and the AddWithValue name in each block must stay identical.
                sb.Append("	P.COD_GESTAO_ACESSO = @CodGestaoAcesso ")
                oCmd.Parameters.AddWithValue("@CodGestaoAcesso", CInt(Filtro.CodGestaoAcesso))

            End If

            If Filtro.CodGestaoAutorizacao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_GESTAO_AUTORIZACAO = @CodGestaoAutorizacao ")
                oCmd.Parameters.AddWithValue("@CodGestaoAutorizacao", CInt(Filtro.CodGestaoAutorizacao))

            End If

            If Filtro.CodUsuario.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO = @CodUsuario ")
                oCmd.Parameters.AddWithValue("@CodUsuario", CInt(Filtro.CodUsuario))

            End If

            ' Strings that are Nothing, empty or only whitespace count as not set and add no
            ' condition.
            If Not String.IsNullOrWhiteSpace(Filtro.FCMRegistration) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' A value that contains % or _ switches the test to LIKE. For example "abc%"
                ' matches every registration that begins with abc, while "abc" without wildcards
                ' needs an exact match. A value with an underscore is therefore matched by LIKE,
                ' where the underscore stands for any single character.
                If Filtro.FCMRegistration.Contains("%") Or Filtro.FCMRegistration.Contains("_") Then
                    sb.Append("	P.FCM_REGISTRATION LIKE @FCMRegistration ")
                Else
                    sb.Append("	P.FCM_REGISTRATION = @FCMRegistration ")
                End If
                oCmd.Parameters.AddWithValue("@FCMRegistration", Filtro.FCMRegistration)

            End If

            If Not String.IsNullOrWhiteSpace(Filtro.Identificador) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                If Filtro.Identificador.Contains("%") Or Filtro.Identificador.Contains("_") Then
                    sb.Append("	P.IDENTIFICADOR LIKE @Identificador ")
                Else
                    sb.Append("	P.IDENTIFICADOR = @Identificador ")
                End If
                oCmd.Parameters.AddWithValue("@Identificador", Filtro.Identificador)

            End If

            If Not String.IsNullOrWhiteSpace(Filtro.Instalacao) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                If Filtro.Instalacao.Contains("%") Or Filtro.Instalacao.Contains("_") Then
                    sb.Append("	P.INSTALACAO LIKE @Instalacao ")
                Else
                    sb.Append("	P.INSTALACAO = @Instalacao ")
                End If
                oCmd.Parameters.AddWithValue("@Instalacao", Filtro.Instalacao)

            End If

            ' An exact match on the stored date and time. For ranges, use UltimoLoginI and
            ' UltimoLoginF.
            If Filtro.UltimoLogin.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ULTIMO_LOGIN = @UltimoLogin ")
                oCmd.Parameters.AddWithValue("@UltimoLogin", CDate(Filtro.UltimoLogin))

            End If

            If Filtro.UltimoLoginI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The lower bound is inclusive.
                sb.Append("	P.ULTIMO_LOGIN >= @UltimoLoginI ")
                oCmd.Parameters.AddWithValue("@UltimoLoginI", CDate(Filtro.UltimoLoginI))

            End If

            If Filtro.UltimoLoginF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The upper bound is exclusive, so UltimoLoginI set to the start of a day and
                ' UltimoLoginF set to the start of the next day select that whole day once, and
                ' adjoining ranges never overlap.
                sb.Append("	P.ULTIMO_LOGIN < @UltimoLoginF ")
                oCmd.Parameters.AddWithValue("@UltimoLoginF", CDate(Filtro.UltimoLoginF))

            End If


        End If
    End Sub

    ''' <summary>
    ''' Builds the shared column list. The table alias P is required by the WHERE clauses the
    ''' callers append, and the text ends at FROM so that they can add to it. CarregaArray depends
    ''' on the word SELECT appearing only once.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sql As New StringBuilder
        sql.Append("SELECT	COD_GESTAO_ACESSO ")
        sql.Append(" ,COD_GESTAO_AUTORIZACAO ")
        sql.Append("	,COD_USUARIO ")
        sql.Append("	,FCM_REGISTRATION ")
        sql.Append("	,IDENTIFICADOR ")
        sql.Append("	,INSTALACAO ")
        sql.Append("	,ULTIMO_LOGIN ")
        ' TSTAMP is cast to INT so that CarregaDR can unbox it as Integer? and so that Salva can
        ' compare it with the same cast in its UPDATE.
        sql.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
        sql.Append("FROM	GESTAO_ACESSOS P ")
        Return (sql.ToString)
    End Function

    ''' <summary>
    ''' Copies one reader row into the object's backing fields. A NULL becomes Nothing in the
    ''' nullable numeric and date fields and String.Empty in the string fields. The reader must come
    ''' from SqlSelect, because the columns are read by those names.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, _
                                 ByRef obj As BOSAPHGestaoAcesso)
        If oDR("COD_GESTAO_ACESSO") IsNot DBNull.Value Then
            ' DirectCast to Integer? only succeeds when the column value is a boxed 32-bit
            ' integer; a column of another numeric type would raise InvalidCastException.
            obj._CodGestaoAcesso = DirectCast(oDR("COD_GESTAO_ACESSO"), Integer?)
        Else
            obj._CodGestaoAcesso = Nothing
        End If

        If oDR("COD_GESTAO_AUTORIZACAO") IsNot DBNull.Value Then
            obj._CodGestaoAutorizacao = DirectCast(oDR("COD_GESTAO_AUTORIZACAO"), Integer?)
        Else
            obj._CodGestaoAutorizacao = Nothing
        End If

        If oDR("COD_USUARIO") IsNot DBNull.Value Then
            obj._CodUsuario = DirectCast(oDR("COD_USUARIO"), Integer?)
        Else
            obj._CodUsuario = Nothing
        End If

        If oDR("FCM_REGISTRATION") IsNot DBNull.Value Then
            obj._FCMRegistration = CStr(oDR("FCM_REGISTRATION"))
        Else
            ' A NULL and an empty string both load as String.Empty, so a loaded object cannot tell
            ' them apart.
            obj._FCMRegistration = String.Empty
        End If

        If oDR("IDENTIFICADOR") IsNot DBNull.Value Then
            obj._Identificador = CStr(oDR("IDENTIFICADOR"))
        Else
            obj._Identificador = String.Empty
        End If

        If oDR("INSTALACAO") IsNot DBNull.Value Then
            obj._Instalacao = CStr(oDR("INSTALACAO"))
        Else
            obj._Instalacao = String.Empty
        End If

        If oDR("ULTIMO_LOGIN") IsNot DBNull.Value Then
            obj._UltimoLogin = DirectCast(oDR("ULTIMO_LOGIN"), Date?)
        Else
            obj._UltimoLogin = Nothing
        End If

        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Inserts obj when it has no key and updates it otherwise. It then refreshes obj's TSTAMP and,
    ''' after an insert, stores the new key, so the object matches the stored row.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOSAPHGestaoAcesso, _
                          Optional ByVal Trans As Object = Nothing)
        Dim cn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim TransOk As Boolean

        If Trans Is Nothing Then
            TransOk = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException( _
                            String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSAPHGestaoFilasHistoricoSingular")), _
                            ex)
            End Try
        Else
            ' TransOk marks a transaction owned by the caller: this method then never commits,
            ' rolls back or releases it.
            TransOk = True
            cn = Trans.Connection
        End If

        ' Recorded before the key can be filled in after the insert, so the Finally block still
        ' knows the call was an insert.
        Dim bInsere As Boolean = Not obj._CodGestaoAcesso.HasValue
        Try
            'faz o begin da transacao
            If Not TransOk Then
                ' The method's own transaction groups the write with the reads that follow it, and
                ' it is committed only after all of them succeed.
                Trans = cn.BeginTransaction
            End If
            Using cmd As New SqlCommand
                cmd.Connection = cn
                cmd.Transaction = Trans
                sql = New StringBuilder
                With cmd
                    ' The key and TSTAMP are not listed in the INSERT; their new values are read
                    ' back from the database after it runs.
                    If Not obj._CodGestaoAcesso.HasValue Then
                        sql.Append("INSERT INTO GESTAO_ACESSOS( ")
                        sql.Append("	COD_GESTAO_AUTORIZACAO ")
                        sql.Append("	,COD_USUARIO ")
                        sql.Append("	,FCM_REGISTRATION ")
                        sql.Append("	,IDENTIFICADOR ")
                        sql.Append("	,INSTALACAO ")
                        sql.Append("	,ULTIMO_LOGIN ")

                        sql.Append(") VALUES ( ")
                        sql.Append("	@COD_GESTAO_AUTORIZACAO ")
                        sql.Append("	,@COD_USUARIO ")
                        sql.Append("	,@FCM_REGISTRATION ")
                        sql.Append("	,@IDENTIFICADOR ")
                        sql.Append("	,@INSTALACAO ")
                        sql.Append("	,@ULTIMO_LOGIN ")

                        sql.Append(") ")
                    Else
                        sql.Append("UPDATE GESTAO_ACESSOS SET ")
                        sql.Append("	COD_GESTAO_AUTORIZACAO = @COD_GESTAO_AUTORIZACAO ")
                        sql.Append("	,COD_USUARIO = @COD_USUARIO ")
                        sql.Append("	,FCM_REGISTRATION = @FCM_REGISTRATION ")
                        sql.Append("	,IDENTIFICADOR = @IDENTIFICADOR ")
                        sql.Append("	,INSTALACAO = @INSTALACAO ")
                        sql.Append("	,ULTIMO_LOGIN = @ULTIMO_LOGIN ")

                        sql.Append("WHERE	COD_GESTAO_ACESSO = @COD_GESTAO_ACESSO ")
                        ' Optimistic concurrency: the row is updated only if its TSTAMP still
                        ' equals the value loaded through SqlSelect, which casts it to INT. The
                        ' column is cast to INT the same way for this comparison, so both casts
                        ' must stay in step.
                        sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        ' The update needs both values: a _Tstamp of Nothing makes .Value throw
                        ' InvalidOperationException, which the general catch wraps.
                        .Parameters.AddWithValue("@COD_GESTAO_ACESSO", obj._CodGestaoAcesso.Value)
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp.Value)
                    End If
                    ' These six parameters serve both the INSERT and the UPDATE, because the two
                    ' statements use the same names.
                    DBControl.AdicionaParametro(.Parameters, obj._CodGestaoAutorizacao, "@COD_GESTAO_AUTORIZACAO", SqlDbType.Int)
                    DBControl.AdicionaParametro(.Parameters, obj._CodUsuario, "@COD_USUARIO", SqlDbType.Int)
                    DBControl.AdicionaParametro(.Parameters, obj._FCMRegistration, "@FCM_REGISTRATION", SqlDbType.VarChar)
                    DBControl.AdicionaParametro(.Parameters, obj._Identificador, "@IDENTIFICADOR", SqlDbType.VarChar)
                    DBControl.AdicionaParametro(.Parameters, obj._Instalacao, "@INSTALACAO", SqlDbType.VarChar)
                    DBControl.AdicionaParametro(.Parameters, obj._UltimoLogin, "@ULTIMO_LOGIN", SqlDbType.DateTime)

                    .CommandText = sql.ToString
                    ' An UPDATE that touches no row means the key is gone or TSTAMP no longer
                    ' matches. For example, an object loaded with TSTAMP 15 fails once another
                    ' save has changed the row's TSTAMP to another value.
                    If .ExecuteNonQuery = 0 Then
                        oException = New ApplicationException( _
                                    "SAPHGestaoAcesso:Este registro foi alterado recentemente por outro usuário. " & _
                                    "Por favor atualize esta informação e tente novamente.")

                        ' Only a transaction opened here is rolled back. Exit Try then goes
                        ' through Finally, and the stored exception is thrown afterwards.
                        If Not TransOk Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                    ' During an insert the object has no key yet, so the new row is found through
                    ' @@IDENTITY. During an update the @COD_GESTAO_ACESSO parameter added above is
                    ' reused.
                    .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM GESTAO_ACESSOS WHERE COD_GESTAO_ACESSO = " & If(obj._CodGestaoAcesso.HasValue, "@COD_GESTAO_ACESSO", "@@IDENTITY")
                    ' Storing the new TSTAMP lets the next Salva on this object pass the
                    ' concurrency check.
                    obj._Tstamp = CInt(.ExecuteScalar)
                End With

                'carrega as informacoes de identificacao do objeto
                'de campos autoincremento com valores gerados durante
                'o insert no banco

                If Not obj._CodGestaoAcesso.HasValue Then
                    With cmd
                        ' The old parameters are removed before the command is reused; SELECT
                        ' @@IDENTITY takes none.
                        .Parameters.Clear()
                        .CommandText = "SELECT @@IDENTITY"
                        ' @@IDENTITY is the last identity value made on this connection, so it has
                        ' to be read before other inserts on the same connection.
                        obj._CodGestaoAcesso = CInt(.ExecuteScalar)
                    End With
                End If
            End Using

            If Not TransOk Then
                ' Reached only when every step succeeded; a caller's transaction stays open for
                ' the caller to commit.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            oException = New ApplicationException("Erro durante a gravação em SAPHGestaoAcesso. ", ex)
            ' Rolls back only a transaction opened here, and only while it still has a connection;
            ' a transaction that has already completed reports Connection as Nothing.
            If Not TransOk AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oException
        Catch ex As Exception
            oException = New ApplicationException("Erro durante a gravação em SAPHGestaoAcesso. ", ex)
            If Not TransOk AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oException
        Finally
            ' If an insert fails, even at commit after the key was read, the key is reset so the
            ' object is treated as unsaved and a retry inserts again.
            If bInsere AndAlso oException IsNot Nothing Then obj._CodGestaoAcesso = Nothing
            'rastreia e libera a conexao
            If Not TransOk Then
                DBControl.ReleaseDBConnection(cn)
            End If
        End Try
        If oException IsNot Nothing Then
            Throw oException
        End If
    End Sub

    ''' <summary>
    ''' Deletes the row with obj's key. obj must already have a key, since .Value is read without a
    ''' check.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOSAPHGestaoAcesso, _
                          Optional ByVal Trans As Object = Nothing)
        Dim cn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim TransOk As Boolean

        If Trans Is Nothing Then
            TransOk = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException( _
                            "SAPHGestaoAcesso: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            TransOk = True
            cn = Trans.Connection
        End If
        Try

            'faz o begin da transacao
            If Not TransOk Then
                Trans = cn.BeginTransaction
            End If
            Using cmd As New SqlCommand
                cmd.Connection = cn
                cmd.Transaction = Trans
                With cmd
                    sql = New StringBuilder
                    sql.Append("DELETE FROM GESTAO_ACESSOS ")
                    sql.Append("WHERE	COD_GESTAO_ACESSO = @COD_GESTAO_ACESSO ")
                    .Parameters.AddWithValue("@COD_GESTAO_ACESSO", obj._CodGestaoAcesso.Value)

                    .CommandText = sql.ToString
                    ' The number of rows deleted is not checked, so removing a row that no longer
                    ' exists completes without an error.
                    .ExecuteNonQuery()
                End With
            End Using

            If Not TransOk Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' This specific server error number is reported as a dependency message, and any other
            ' SQL error gets the generic message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oException = New ApplicationException( _
                       "Este registro de SAPHGestaoFilasHistorico não pode ser removido " & _
                       "porque outros objetos dependem dele.", ex)
            Else
                oException = New ApplicationException( _
                       "Erro durante a remoção de registro em SAPHGestaoFilasHistorico. ", ex)
            End If
            If Not TransOk AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oException = New ApplicationException( _
                   "Erro durante a remoção de registro em SAPHGestaoFilasHistorico. ", ex)
            If Not TransOk AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        'rastreia e libera a conexao
        If Not TransOk Then
            ' Unlike Salva, the release and the throw come after the Try block and not in a
            ' Finally block, so an error is stored and thrown only after the connection is
            ' released.
            DBControl.ReleaseDBConnection(cn)
        End If
        'testa se encontrou alguma excecao ao tentar excluir,
        'caso positivo, passa ela para cima para o tratamento
        'adequado
        If oException IsNot Nothing Then
            Throw oException
        End If

    End Sub

    ''' <summary>
    ''' Sets ULTIMO_LOGIN to NULL on every row of the user, except rows whose INSTALACAO equals
    ''' DispositivoPreservado when one is given. For example, with installations A, B and C and B
    ''' preserved, only A and C are cleared.
    ''' </summary>
    Public Shared Sub DeslogaTodosDispositivosUsuario(ByVal CodUsuario As Integer, _
                                Optional ByVal DispositivoPreservado As String = Nothing, _
                                Optional ByVal Trans As Object = Nothing)


        Dim cn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim TransOk As Boolean

        If Trans Is Nothing Then
            TransOk = False
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException( _
                            String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSAPHGestaoAcessosSingular")), _
                            ex)
            End Try
        Else
            TransOk = True
            cn = Trans.Connection
        End If

        Try

            'faz o begin da transacao
            If Not TransOk Then
                Trans = cn.BeginTransaction
            End If
            Using cmd As New SqlCommand
                cmd.Connection = cn
                cmd.Transaction = Trans
                sql = New StringBuilder
                With cmd
                    sql.Append("UPDATE GESTAO_ACESSOS SET ")
                    sql.Append("	ULTIMO_LOGIN = NULL ")
                    sql.Append("WHERE	COD_USUARIO = @COD_USUARIO ")
                    If Not String.IsNullOrWhiteSpace(DispositivoPreservado) Then
                        ' Under SQL comparison rules a row whose INSTALACAO is NULL does not
                        ' satisfy <>, so such rows are left unchanged when a device is preserved.
                        sql.Append(" AND	INSTALACAO <> @DispositivoPreservado ")
                        .Parameters.AddWithValue("@DispositivoPreservado", DispositivoPreservado)
                    End If
                    .Parameters.AddWithValue("@COD_USUARIO", CodUsuario)

                    .CommandText = sql.ToString()
                    .ExecuteNonQuery()
                End With
            End Using

            If Not TransOk Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            oException = New ApplicationException("Erro durante a gravação em SAPHGestaoAcesso. ", ex)
            If Not TransOk AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oException
        Catch ex As Exception
            oException = New ApplicationException("Erro durante a gravação em SAPHGestaoAcesso. ", ex)
            If Not TransOk AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oException
        Finally
            'rastreia e libera a conexao
            If Not TransOk Then
                DBControl.ReleaseDBConnection(cn)
            End If
        End Try
        If oException IsNot Nothing Then
            Throw oException
        End If


    End Sub
    ''' <summary>
    ''' Clears ULTIMO_LOGIN on every row that belongs to any user linked to CodPerfil, with the same
    ''' transaction and connection handling as DeslogaTodosDispositivosUsuario.
    ''' </summary>
    Public Shared Sub DeslogaTodosDispositivosPerfil(ByVal CodPerfil As Integer,
                                Optional ByVal Trans As Object = Nothing)
        Dim cn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim TransOk As Boolean

        If Trans Is Nothing Then
            TransOk = False
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(
                            String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSAPHGestaoAcessosSingular")),
                            ex)
            End Try
        Else
            TransOk = True
            cn = Trans.Connection
        End If

        Try

            'faz o begin da transacao
            If Not TransOk Then
                Trans = cn.BeginTransaction
            End If
            Using cmd As New SqlCommand
                cmd.Connection = cn
                cmd.Transaction = Trans
                sql = New StringBuilder
                With cmd
                    sql.Append("UPDATE GESTAO_ACESSOS SET ")
                    sql.Append("	ULTIMO_LOGIN = NULL ")
                    ' The subquery gathers the profile's users from USUARIOS_PERFIS. A profile
                    ' with no users matches no rows and updates nothing.
                    sql.Append("WHERE	COD_USUARIO IN ( SELECT COD_USUARIO FROM USUARIOS_PERFIS WHERE COD_PERFIL = @COD_PERFIL) ")
                    .Parameters.AddWithValue("@COD_PERFIL", CodPerfil)

                    .CommandText = sql.ToString()
                    .ExecuteNonQuery()
                End With
            End Using

            If Not TransOk Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            oException = New ApplicationException("Erro durante a gravação em SAPHGestaoAcesso. ", ex)
            If Not TransOk AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oException
        Catch ex As Exception
            oException = New ApplicationException("Erro durante a gravação em SAPHGestaoAcesso. ", ex)
            If Not TransOk AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oException
        Finally
            'rastreia e libera a conexao
            If Not TransOk Then
                DBControl.ReleaseDBConnection(cn)
            End If
        End Try
        If oException IsNot Nothing Then
            Throw oException
        End If


    End Sub
End Class

End Namespace
