' Maps rows of the APP_LIGACOES_COMPLETADAS table to BOAPPLigacaoCompletada objects and back,
' using ADO.NET commands against SQL Server. Reads share one SELECT text from SqlSelect. Carrega
' narrows it by key, CarregaArray narrows it through MontaFiltros, and CarregaDR copies each row
' into an object. Insere and Remove each write one row inside a transaction. Every public method
' takes an optional transaction: without one it gets a connection from DBControl and releases it
' before returning, and with one it reuses that transaction's connection and leaves commit,
' rollback and release to the caller. Failures are rethrown as ApplicationException with a message
' from ML.Valor and the original error as the inner exception.
Imports TeldeRex

Namespace APP192
''' <summary>
''' All routines are Shared and work on the object or filter passed in. The Trans parameters are
''' typed Object, so their members are bound late; because Trans is assigned to
''' SqlCommand.Transaction, it must be a SqlTransaction or Nothing at run time.
''' </summary>
Public Class DBAPPLigacaoCompletada

    Friend BOAPPLigacaoCompletada As Object

    ''' <summary>
    ''' Loads the row whose key equals CodAPPLigacaoCompletada into obj and returns True. When no
    ''' row matches it returns False and leaves obj's fields as they were. The database comes from
    ''' obj.CurrentDB only when no transaction is given, so in that case obj must not be Nothing.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOAPPLigacaoCompletada, ByVal CodAPPLigacaoCompletada As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oConn As System.Data.SqlClient.SqlConnection = Nothing
        Dim sSql As Text.StringBuilder
        Dim eException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bResult As Boolean = False

        ' A failure to open the connection is wrapped and thrown at once, since nothing has been
        ' acquired yet that would need releasing.
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"),
                    ML.Valor("TabAPPLigacoesCompletadasSingular")), e)
            End Try
        Else
            ' With a caller's transaction its connection is reused and is not released at the end,
            ' because the caller keeps ownership of it.
            oConn = Trans.Connection
        End If
        Try
            sSql = New Text.StringBuilder
            sSql.Append(SqlSelect)
            ' SqlSelect ends with the FROM clause and alias P and has no WHERE, so the key
            ' condition is appended directly. The key goes in as a parameter, not as literal text.
            sSql.Append("WHERE  P.COD_APP_LIGACAO_COMPLETADA = @COD_APP_LIGACAO_COMPLETADA ")
            Using oCmd As New SqlClient.SqlCommand(sSql.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_APP_LIGACAO_COMPLETADA", CodAPPLigacaoCompletada)
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader
                ' Only the first row is read, on the expectation that the key matches at most one
                ' row. CarregaDR fills the caller's existing obj rather than creating a new one.
                If oDR.Read Then
                    bResult = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch exg As Exception
            DBControl.FechaDataReader(oDR)
            ' The error is stored instead of thrown so that the code below still releases an owned
            ' connection before the exception leaves the method.
            eException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"),
                    ML.Valor("TabAPPLigacoesCompletadasSingular")), exg)
        End Try
        ' The connection is released only when this method opened it, so that a caller's
        ' transaction connection stays open for the caller's further work.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If Not eException Is Nothing Then
            Throw eException
        End If
        Return bResult
    End Function

    Protected Shared Sub MontaFiltros(
              ByVal Filtro As FiltroAppLigacaoCompletada,
              ByRef sb As System.Text.StringBuilder,
              ByRef oCmd As System.Data.SqlClient.SqlCommand,
              ByRef bWhere As Boolean)

        If Not Filtro Is Nothing Then
            If Filtro.CodAppLigacaoCompletada.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_APP_LIGACAO_COMPLETADA = @CodAppLigacaoCompletada ")
                oCmd.Parameters.AddWithValue("@CodAppLigacaoCompletada", Filtro.CodAppLigacaoCompletada.Value)
            End If
            ' The insertion-time range is half-open: DataHoraInsercaoI is inclusive and
            ' DataHoraInsercaoF is exclusive. Passing midnight of one day and midnight of the next
            ' selects exactly that day, and consecutive ranges never share a row.
            If Filtro.DataHoraInsercaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_INSERCAO >= @DataHoraInsercaoI ")
                oCmd.Parameters.AddWithValue("@DataHoraInsercaoI", Filtro.DataHoraInsercaoI.Value)
            End If
            If Filtro.DataHoraInsercaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_INSERCAO < @DataHoraInsercaoF ")
                oCmd.Parameters.AddWithValue("@DataHoraInsercaoF", Filtro.DataHoraInsercaoF.Value)
            End If
            ' SemChamado is a plain Boolean with no parameter. When it is True, only rows that no
            ' APP_CHAMADOS row points to are kept.
            If Filtro.SemChamado Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" NOT EXISTS (SELECT 1 FROM APP_CHAMADOS C WHERE C.COD_APP_LIGACAO_COMPLETADA = P.COD_APP_LIGACAO_COMPLETADA) ")
            End If
            ' Keeps the rows referenced by APP_CHAMADOS rows with the given COD_CHAMADO. If
            ' SemChamado is also True, both conditions must hold at once, so no row can match.
            If Filtro.CodChamado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" P.COD_APP_LIGACAO_COMPLETADA IN (SELECT COD_APP_LIGACAO_COMPLETADA FROM APP_CHAMADOS WHERE COD_CHAMADO = @CodChamado ) ")
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns every row matching Filtro as an array; a Filtro of Nothing means no condition. An
    ''' nMaxReg above zero caps the row count, and zero or less means no cap. UseDB picks the
    ''' database only when no transaction is passed and is ignored otherwise.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroAppLigacaoCompletada,
                    Optional ByVal nMaxReg As Integer = 0, Optional ByVal UseDB As eDatabases = eDatabases.Producao,
                    Optional ByVal Trans As Object = Nothing) As BOAPPLigacaoCompletada()

        Dim oConn As System.Data.SqlClient.SqlConnection = Nothing
        Dim sSql As Text.StringBuilder
        Dim eException As ApplicationException = Nothing
        Dim oDr As System.Data.SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim lObjs As New ArrayList
        Dim obj As BOAPPLigacaoCompletada

        ' The connection is obtained from UseDB rather than from an object, because no object
        ' exists yet when a list is loaded.
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"),
                    ML.Valor("TabAPPLigacoesCompletadasSingular")), e)
            End Try
        Else
            oConn = Trans.Connection
        End If
        Try
            Using oCmd As New System.Data.SqlClient.SqlCommand
                sSql = New Text.StringBuilder
                sSql.Append(SqlSelect)
                ' TOP is added by text replacement, which must run before MontaFiltros.
                ' StringBuilder.Replace changes every "SELECT", and the filter subqueries contain
                ' that word too. Example: nMaxReg = 50 turns the leading SELECT into SELECT TOP
                ' 50. Since SqlSelect has no ORDER BY, the server decides which rows fall under
                ' the cap.
                If nMaxReg > 0 Then
                    sSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                ' bWhere starts False because SqlSelect ends without a WHERE clause, so the first
                ' set filter opens one.
                MontaFiltros(Filtro, sSql, oCmd, bWhere)
                oCmd.CommandText = sSql.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDr = oCmd.ExecuteReader
                ' Each row gets a fresh object, so entries in the result never share state.
                Do While oDr.Read
                    obj = New BOAPPLigacaoCompletada
                    CarregaDR(oDr, obj)
                    lObjs.Add(obj)
                Loop
                oDr.Close()
                oDr = Nothing
            End Using
        Catch exg As Exception
            ' Closing the reader is wrapped in its own empty Catch so that a failure during
            ' cleanup cannot replace the error being reported.
            Try
                If Not oDr Is Nothing Then
                    oDr.Close()
                    oDr = Nothing
                End If
            Catch
            End Try
            eException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaListaF"),
                ML.Valor("TabAPPLigacoesCompletadasPlural")), exg)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If Not eException Is Nothing Then
            Throw eException
        End If
        ' When no row matches, the result is an empty array rather than Nothing.
        Return lObjs.ToArray(GetType(BOAPPLigacaoCompletada))

    End Function

    ''' <summary>
    ''' Builds the shared column list and the FROM clause with alias P, with no WHERE or ORDER BY;
    ''' callers append their own conditions. The column names must match those CarregaDR reads by
    ''' name. The text must begin with SELECT for the TOP replacement in CarregaArray to work.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sSql As Text.StringBuilder = New Text.StringBuilder
        sSql.Append("SELECT	 ")
        sSql.Append("  	COD_APP_LIGACAO_COMPLETADA	 ")
        sSql.Append(" , 	COD_LIGACAO	 ")
        sSql.Append(" , 	NOME	 ")
        sSql.Append(" , 	SEXO	 ")
        sSql.Append(" , 	DATA_NASCIMENTO	 ")
        sSql.Append(" , 	CIDADE	 ")
        sSql.Append(" , 	BAIRRO	 ")
        sSql.Append(" , 	LOGRADOURO	 ")
        sSql.Append(" , 	NUMERO	 ")
        sSql.Append(" , 	COMPLEMENTO	 ")
        sSql.Append(" , 	REFERENCIA	 ")
        sSql.Append(" , 	LATITUDE	 ")
        sSql.Append(" , 	LONGITUDE	 ")
        sSql.Append(" , 	QUEIXA	 ")
        sSql.Append(" , 	DATAHORA_INSERCAO	 ")
        sSql.Append(" ,	FCM_REGISTRATION ")
        sSql.Append(" ,	IDENTIFICADOR ")
        sSql.Append(" ,	LATITUDE_APP ")
        sSql.Append(" ,	LONGITUDE_APP ")
        sSql.Append(" ,	OUTRA_PESSOA ")
        sSql.Append(" ,	SISTEMA ")
        sSql.Append(" ,	TELEFONE1 ")
        sSql.Append(" ,	TELEFONE2 ")
        sSql.Append(" ,	ENDERECO_IP ")
        sSql.Append(" ,	UF ")
        sSql.Append("FROM	APP_LIGACOES_COMPLETADAS P ")
        Return sSql.ToString
    End Function

    ''' <summary>
    ''' Copies the reader's current row into obj's fields, so the caller must already have called
    ''' Read and got True. Null text columns become String.Empty, and null numeric, date and flag
    ''' columns become Nothing. Insere turns both back into DBNull, so a NULL read here is written
    ''' back as NULL. An explicitly empty string is also stored as NULL.
    ''' </summary>
    Protected Shared Sub CarregaDR(
              ByVal oDR As SqlClient.SqlDataReader,
              ByRef obj As BOAPPLigacaoCompletada)

        ' The key and DATAHORA_INSERCAO are read without a DBNull check; the code treats both as
        ' always filled in stored rows.
        obj._CodAPPLigacaoCompletada = oDR("COD_APP_LIGACAO_COMPLETADA")
        If oDR("COD_LIGACAO") IsNot DBNull.Value Then
            obj._CodLigacao = oDR("COD_LIGACAO")
        Else
            obj._CodLigacao = Nothing
        End If
        If oDR("NOME") IsNot DBNull.Value Then
            obj._Nome = oDR("NOME")
        Else
            obj._Nome = String.Empty
        End If
        If oDR("SEXO") IsNot DBNull.Value Then
            obj._Sexo = oDR("SEXO")
        Else
            obj._Sexo = String.Empty
        End If
        If oDR("DATA_NASCIMENTO") IsNot DBNull.Value Then
            obj._DataNascimento = oDR("DATA_NASCIMENTO")
        Else
            obj._DataNascimento = Nothing
        End If
        If oDR("CIDADE") IsNot DBNull.Value Then
            obj._Cidade = oDR("CIDADE")
        Else
            obj._Cidade = String.Empty
        End If
        If oDR("BAIRRO") IsNot DBNull.Value Then
            obj._Bairro = oDR("BAIRRO")
        Else
            obj._Bairro = String.Empty
        End If
        If oDR("LOGRADOURO") IsNot DBNull.Value Then
            obj._Logradouro = oDR("LOGRADOURO")
        Else
            obj._Logradouro = String.Empty
        End If
        If oDR("NUMERO") IsNot DBNull.Value Then
            obj._Numero = oDR("NUMERO")
        Else
            obj._Numero = String.Empty
        End If
        If oDR("COMPLEMENTO") IsNot DBNull.Value Then
            obj._Complemento = oDR("COMPLEMENTO")
        Else
            obj._Complemento = String.Empty
        End If
        If oDR("REFERENCIA") IsNot DBNull.Value Then
            obj._Referencia = oDR("REFERENCIA")
        Else
            obj._Referencia = String.Empty
        End If
        ' The coordinates go to nullable fields, so a missing position stays Nothing instead of
        ' becoming zero, which would be a real location.
        If oDR("LATITUDE") IsNot DBNull.Value Then
            obj._Latitude = oDR("LATITUDE")
        Else
            obj._Latitude = Nothing
        End If
        If oDR("LONGITUDE") IsNot DBNull.Value Then
            obj._Longitude = oDR("LONGITUDE")
        Else
            obj._Longitude = Nothing
        End If
        If oDR("QUEIXA") IsNot DBNull.Value Then
            obj._Queixa = oDR("QUEIXA")
        Else
            obj._Queixa = String.Empty
        End If
        obj._DataHoraInsercao = oDR("DATAHORA_INSERCAO")
        If oDR("FCM_REGISTRATION") IsNot DBNull.Value Then
            obj._FcmRegistration = oDR("FCM_REGISTRATION")
        Else
            obj._FcmRegistration = String.Empty
        End If
        If oDR("IDENTIFICADOR") IsNot DBNull.Value Then
            obj._Identificador = oDR("IDENTIFICADOR")
        Else
            obj._Identificador = String.Empty
        End If
        If oDR("LATITUDE_APP") IsNot DBNull.Value Then
            obj._LatitudeApp = oDR("LATITUDE_APP")
        Else
            obj._LatitudeApp = Nothing
        End If
        If oDR("LONGITUDE_APP") IsNot DBNull.Value Then
            obj._LongitudeApp = oDR("LONGITUDE_APP")
        Else
            obj._LongitudeApp = Nothing
        End If
        ' OUTRA_PESSOA and SISTEMA follow the nullable pattern, so Nothing here means the column
        ' was NULL, not False or zero.
        If oDR("OUTRA_PESSOA") IsNot DBNull.Value Then
            obj._OutraPessoa = oDR("OUTRA_PESSOA")
        Else
            obj._OutraPessoa = Nothing
        End If
        If oDR("SISTEMA") IsNot DBNull.Value Then
            obj._Sistema = oDR("SISTEMA")
        Else
            obj._Sistema = Nothing
        End If
        If oDR("TELEFONE1") IsNot DBNull.Value Then
            obj._Telefone1 = oDR("TELEFONE1")
        Else
            obj._Telefone1 = String.Empty
        End If
        If oDR("TELEFONE2") IsNot DBNull.Value Then
            obj._Telefone2 = oDR("TELEFONE2")
        Else
            obj._Telefone2 = String.Empty
        End If
        If oDR("ENDERECO_IP") IsNot DBNull.Value Then
            obj._EnderecoIP = oDR("ENDERECO_IP")
        Else
            obj._EnderecoIP = String.Empty
        End If
        If oDR("UF") IsNot DBNull.Value Then
            obj._UF = oDR("UF")
        Else
            obj._UF = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Inserts obj as a new row. On the normal database the server sets DATAHORA_INSERCAO and the
    ''' identity key, and the key is then written back into obj. On the DataWarehouse both values
    ''' come from obj and must be set. An insert that affects zero rows is reported with the
    ''' changed-data message.
    ''' </summary>
    Public Shared Sub Insere(ByRef obj As BOAPPLigacaoCompletada, Optional ByVal Trans As Object = Nothing)
        Dim oConn As System.Data.SqlClient.SqlConnection = Nothing
        Dim sSql As Text.StringBuilder
        Dim eException As ApplicationException = Nothing
        Dim bUseTrans As Boolean

        ' Without a caller's transaction, this method opens the connection, begins and ends its
        ' own transaction and releases the connection. bUseTrans records which case applies, and
        ' every cleanup step below checks it.
        If Trans Is Nothing Then
            bUseTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"),
                    ML.Valor("TabAPPLigacoesCompletadasSingular")), e)
            End Try
        Else
            bUseTrans = True
            oConn = Trans.Connection
        End If
        Try
            If Not bUseTrans Then
                ' The transaction begins before the command is built so that the insert and the
                ' identity read after it run in the same transaction.
                Trans = oConn.BeginTransaction
            End If
            Using oCmd As New System.Data.SqlClient.SqlCommand
                With oCmd
                    .Connection = oConn
                    .Transaction = Trans
                    sSql = New Text.StringBuilder
                    sSql.Append("INSERT INTO APP_LIGACOES_COMPLETADAS( ")
                    sSql.Append("		COD_LIGACAO	")
                    sSql.Append("	,	NOME	")
                    sSql.Append("	,	SEXO	")
                    sSql.Append("	,	DATA_NASCIMENTO	")
                    sSql.Append("	,	CIDADE	")
                    sSql.Append("	,	BAIRRO	")
                    sSql.Append("	,	LOGRADOURO	")
                    sSql.Append("	,	NUMERO	")
                    sSql.Append("	,	COMPLEMENTO	")
                    sSql.Append("	,	REFERENCIA	")
                    sSql.Append("	,	LATITUDE	")
                    sSql.Append("	,	LONGITUDE	")
                    sSql.Append("	,	QUEIXA	")
                    sSql.Append(" ,	FCM_REGISTRATION ")
                    sSql.Append(" ,	IDENTIFICADOR ")
                    sSql.Append(" ,	LATITUDE_APP ")
                    sSql.Append(" ,	LONGITUDE_APP ")
                    sSql.Append(" ,	OUTRA_PESSOA ")
                    sSql.Append(" ,	SISTEMA ")
                    sSql.Append(" ,	TELEFONE1 ")
                    sSql.Append(" ,	TELEFONE2 ")
                    sSql.Append(" ,	ENDERECO_IP ")
                    sSql.Append(" ,	UF ")
                    sSql.Append("	,	DATAHORA_INSERCAO	")
                    ' The key column is listed only for the DataWarehouse, where the key comes
                    ' from obj. On the normal database the server assigns it.
                    If obj.CurrentDB = eDatabases.DataWarehouse Then
                        sSql.Append("	,	COD_APP_LIGACAO_COMPLETADA	")
                    End If
                    sSql.Append(") VALUES ( ")
                    sSql.Append("		@COD_LIGACAO	")
                    sSql.Append("	,	@NOME	")
                    sSql.Append("	,	@SEXO	")
                    sSql.Append("	,	@DATA_NASCIMENTO	")
                    sSql.Append("	,	@CIDADE	")
                    sSql.Append("	,	@BAIRRO	")
                    sSql.Append("	,	@LOGRADOURO	")
                    sSql.Append("	,	@NUMERO	")
                    sSql.Append("	,	@COMPLEMENTO	")
                    sSql.Append("	,	@REFERENCIA	")
                    sSql.Append("	,	@LATITUDE	")
                    sSql.Append("	,	@LONGITUDE	")
                    sSql.Append("	,	@QUEIXA	")
                    sSql.Append(" ,	@FCM_REGISTRATION ")
                    sSql.Append(" ,	@IDENTIFICADOR ")
                    sSql.Append(" ,	@LATITUDE_APP ")
                    sSql.Append(" ,	@LONGITUDE_APP ")
                    sSql.Append(" ,	@OUTRA_PESSOA ")
                    sSql.Append(" ,	@SISTEMA ")
                    sSql.Append(" ,	@TELEFONE1 ")
                    sSql.Append(" ,	@TELEFONE2 ")
                    sSql.Append(" ,	@ENDERECO_IP ")
                    sSql.Append(" ,	@UF ")
                    ' The VALUES list must stay in the same order as the column list. On the
                    ' DataWarehouse the last two values are the supplied time and key. Otherwise
                    ' only getdate() is added, so the server clock sets the insertion time and
                    ' obj._DataHoraInsercao is ignored.
                    If obj.CurrentDB = eDatabases.DataWarehouse Then
                        sSql.Append("	,	@DATAHORA_INSERCAO	")
                        sSql.Append("	,	@COD_APP_LIGACAO_COMPLETADA	")
                    Else
                        sSql.Append("	,	getdate()	")
                    End If
                    sSql.Append(") ")
                    ' Every field follows one pattern. A set value is bound with AddWithValue. An
                    ' unset nullable or an empty string becomes DBNull through a parameter with an
                    ' explicit SqlDbType, so the NULL is sent with a declared type instead of an
                    ' inferred one.
                    If obj._CodLigacao.HasValue Then
                        .Parameters.AddWithValue("@COD_LIGACAO", obj._CodLigacao)
                    Else
                        .Parameters.Add("@COD_LIGACAO", SqlDbType.Int)
                        .Parameters.Item("@COD_LIGACAO").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Nome) Then
                        .Parameters.AddWithValue("@NOME", obj._Nome)
                    Else
                        .Parameters.Add("@NOME", SqlDbType.VarChar)
                        .Parameters.Item("@NOME").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Sexo) Then
                        .Parameters.AddWithValue("@SEXO", obj._Sexo)
                    Else
                        .Parameters.Add("@SEXO", SqlDbType.VarChar)
                        .Parameters.Item("@SEXO").Value = DBNull.Value
                    End If
                    If obj._DataNascimento.HasValue Then
                        .Parameters.AddWithValue("@DATA_NASCIMENTO", obj._DataNascimento)
                    Else
                        .Parameters.Add("@DATA_NASCIMENTO", SqlDbType.Date)
                        .Parameters.Item("@DATA_NASCIMENTO").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Cidade) Then
                        .Parameters.AddWithValue("@CIDADE", obj._Cidade)
                    Else
                        .Parameters.Add("@CIDADE", SqlDbType.VarChar)
                        .Parameters.Item("@CIDADE").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Bairro) Then
                        .Parameters.AddWithValue("@BAIRRO", obj._Bairro)
                    Else
                        .Parameters.Add("@BAIRRO", SqlDbType.VarChar)
                        .Parameters.Item("@BAIRRO").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Logradouro) Then
                        .Parameters.AddWithValue("@LOGRADOURO", obj._Logradouro)
                    Else
                        .Parameters.Add("@LOGRADOURO", SqlDbType.VarChar)
                        .Parameters.Item("@LOGRADOURO").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Numero) Then
                        .Parameters.AddWithValue("@NUMERO", obj._Numero)
                    Else
                        .Parameters.Add("@NUMERO", SqlDbType.VarChar)
                        .Parameters.Item("@NUMERO").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Complemento) Then
                        .Parameters.AddWithValue("@COMPLEMENTO", obj._Complemento)
                    Else
                        .Parameters.Add("@COMPLEMENTO", SqlDbType.VarChar)
                        .Parameters.Item("@COMPLEMENTO").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Referencia) Then
                        .Parameters.AddWithValue("@REFERENCIA", obj._Referencia)
                    Else
                        .Parameters.Add("@REFERENCIA", SqlDbType.VarChar)
                        .Parameters.Item("@REFERENCIA").Value = DBNull.Value
                    End If
                    If obj._Latitude.HasValue Then
                        .Parameters.AddWithValue("@LATITUDE", obj._Latitude)
                    Else
                        .Parameters.Add("@LATITUDE", SqlDbType.Float)
                        .Parameters.Item("@LATITUDE").Value = DBNull.Value
                    End If
                    If obj._Longitude.HasValue Then
                        .Parameters.AddWithValue("@LONGITUDE", obj._Longitude)
                    Else
                        .Parameters.Add("@LONGITUDE", SqlDbType.Float)
                        .Parameters.Item("@LONGITUDE").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Queixa) Then
                        .Parameters.AddWithValue("@QUEIXA", obj._Queixa)
                    Else
                        .Parameters.Add("@QUEIXA", SqlDbType.VarChar)
                        .Parameters.Item("@QUEIXA").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._FcmRegistration) Then
                        .Parameters.AddWithValue("@FCM_REGISTRATION", obj._FcmRegistration)
                    Else
                        .Parameters.Add("@FCM_REGISTRATION", SqlDbType.VarChar)
                        .Parameters.Item("@FCM_REGISTRATION").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Identificador) Then
                        .Parameters.AddWithValue("@IDENTIFICADOR", obj._Identificador)
                    Else
                        .Parameters.Add("@IDENTIFICADOR", SqlDbType.VarChar)
                        .Parameters.Item("@IDENTIFICADOR").Value = DBNull.Value
                    End If
                    If obj._LatitudeApp.HasValue Then
                        .Parameters.AddWithValue("@LATITUDE_APP", obj._LatitudeApp)
                    Else
                        .Parameters.Add("@LATITUDE_APP", SqlDbType.Float)
                        .Parameters.Item("@LATITUDE_APP").Value = DBNull.Value
                    End If
                    If obj._LongitudeApp.HasValue Then
                        .Parameters.AddWithValue("@LONGITUDE_APP", obj._LongitudeApp)
                    Else
                        .Parameters.Add("@LONGITUDE_APP", SqlDbType.Float)
                        .Parameters.Item("@LONGITUDE_APP").Value = DBNull.Value
                    End If
                    If obj._OutraPessoa.HasValue Then
                        .Parameters.AddWithValue("@OUTRA_PESSOA", obj._OutraPessoa)
                    Else
                        .Parameters.Add("@OUTRA_PESSOA", SqlDbType.Bit)
                        .Parameters.Item("@OUTRA_PESSOA").Value = DBNull.Value
                    End If
                    If obj._Sistema.HasValue Then
                        .Parameters.AddWithValue("@SISTEMA", obj._Sistema)
                    Else
                        .Parameters.Add("@SISTEMA", SqlDbType.Int)
                        .Parameters.Item("@SISTEMA").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Telefone1) Then
                        .Parameters.AddWithValue("@TELEFONE1", obj._Telefone1)
                    Else
                        .Parameters.Add("@TELEFONE1", SqlDbType.VarChar)
                        .Parameters.Item("@TELEFONE1").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Telefone2) Then
                        .Parameters.AddWithValue("@TELEFONE2", obj._Telefone2)
                    Else
                        .Parameters.Add("@TELEFONE2", SqlDbType.VarChar)
                        .Parameters.Item("@TELEFONE2").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._EnderecoIP) Then
                        .Parameters.AddWithValue("@ENDERECO_IP", obj._EnderecoIP)
                    Else
                        .Parameters.Add("@ENDERECO_IP", SqlDbType.VarChar)
                        .Parameters.Item("@ENDERECO_IP").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._UF) Then
                        .Parameters.AddWithValue("@UF", obj._UF)
                    Else
                        .Parameters.Add("@UF", SqlDbType.VarChar)
                        .Parameters.Item("@UF").Value = DBNull.Value
                    End If
                    ' Both checks throw inside the Try. The generic handler below wraps them in
                    ' the saving error, rolls back a transaction this method began, and the
                    ' Finally releases the connection.
                    If obj.CurrentDB = eDatabases.DataWarehouse Then
                        If obj._DataHoraInsercao.HasValue Then
                            .Parameters.AddWithValue("@DATAHORA_INSERCAO", obj._DataHoraInsercao)
                        Else
                            Throw New ApplicationException("O campo DATAHORA_INSERCAO é obrigatório para arquivamento no database DW.")
                        End If
                        If obj._CodAPPLigacaoCompletada.HasValue Then
                            .Parameters.AddWithValue("@COD_APP_LIGACAO_COMPLETADA", obj._CodAPPLigacaoCompletada)
                        Else
                            Throw New ApplicationException("O campo COD_APP_LIGACAO_COMPLETADA é obrigatório para arquivamento no database DW.")
                        End If
                    End If
                    .CommandText = sSql.ToString
                    ' When zero rows are affected, the error is kept pending, an owned transaction
                    ' is rolled back and the code leaves with Exit Try. The Finally then releases
                    ' the connection, and the error is thrown after it.
                    If .ExecuteNonQuery = 0 Then
                        eException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"),
                         ML.Valor("TabAPPLigacoesCompletadasSingular")))
                        If Not bUseTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With
                ' The key is read back on the normal-database path, replacing any key obj
                ' arrived with; in the DataWarehouse the key was supplied. SELECT
                ' @@IDENTITY runs on the same connection and transaction as the insert, so it sees
                ' that insert.
                If obj.CurrentDB <> eDatabases.DataWarehouse Then
                    ' The command object is reused, so the insert's parameters are cleared before
                    ' the identity query runs.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    ' ExecuteScalar returns the identity as a numeric value and CInt converts it.
                    ' A value outside Integer range would fail here and, with an owned
                    ' transaction, roll the insert back.
                    obj._CodAPPLigacaoCompletada = CInt(oCmd.ExecuteScalar)
                End If
            End Using
            ' Only an owned transaction is committed here. With a caller's transaction the insert
            ' stays pending until the caller commits.
            If Not bUseTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch sqlex As SqlClient.SqlException
            eException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"),
                ML.Valor("TabAPPLigacoesCompletadasSingular")), sqlex)
            If Not bUseTrans AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection is Nothing once the transaction has ended, so this
                ' check skips Rollback on a finished transaction. A caller's transaction is never
                ' rolled back here.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' The throw takes effect after the Finally has released an owned connection.
            Throw eException
        Catch exg As Exception
            eException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"),
                ML.Valor("TabAPPLigacoesCompletadasSingular")), exg)
            If Not bUseTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw eException
        Finally
            If Not bUseTrans Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try
        ' This line is reached only on the zero-row path, where the error was kept instead of
        ' thrown.
        If Not eException Is Nothing Then
            Throw eException
        End If
    End Sub


    ''' <summary>
    ''' Deletes the row whose key is obj._CodAPPLigacaoCompletada, inside its own transaction unless
    ''' the caller passes one. Database errors are rethrown with the removal message, or with a
    ''' distinct message when the error number equals SQL_POSSUI_DEPENDENCIAS.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOAPPLigacaoCompletada, Optional ByVal Trans As Object = Nothing)
        Dim oConn As System.Data.SqlClient.SqlConnection = Nothing
        Dim sSql As Text.StringBuilder
        Dim eException As ApplicationException = Nothing
        Dim bUseTrans As Boolean

        If Trans Is Nothing Then
            bUseTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"),
                    ML.Valor("TabAPPLigacoesCompletadasSingular")), e)
            End Try
        Else
            bUseTrans = True
            oConn = Trans.Connection
        End If
        Try
            If Not bUseTrans Then
                ' The delete runs in a transaction even though it is a single statement, so
                ' ownership and rollback work the same way as in Insere.
                Trans = oConn.BeginTransaction
            End If
            Using oCmd As New System.Data.SqlClient.SqlCommand
                With oCmd
                    .Connection = oConn
                    .Transaction = Trans
                    sSql = New Text.StringBuilder
                    sSql.Append("DELETE FROM APP_LIGACOES_COMPLETADAS ")
                    sSql.Append("WHERE	COD_APP_LIGACAO_COMPLETADA = @COD_APP_LIGACAO_COMPLETADA ")
                    ' If obj has no key, .Value throws before any SQL runs, and the generic
                    ' handler turns that into a removal error.
                    .Parameters.AddWithValue("@COD_APP_LIGACAO_COMPLETADA", obj._CodAPPLigacaoCompletada.Value)
                    .CommandText = sSql.ToString
                    ' The affected-row count is not checked, so removing a key that matches no row
                    ' finishes without error.
                    .ExecuteNonQuery()
                End With
            End Using
            If Not bUseTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch sqlex As SqlClient.SqlException
            ' The number of the SqlException chooses which of the two messages the caller
            ' receives. The original exception stays inner in both cases.
            If sqlex.Number = SQL_POSSUI_DEPENDENCIAS Then
                eException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabAPPLigacoesCompletadasSingular")), sqlex)
            Else
                eException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"),
                    ML.Valor("TabAPPLigacoesCompletadasSingular")), sqlex)
            End If
            If Not bUseTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch exg As Exception
            eException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"),
                ML.Valor("TabAPPLigacoesCompletadasSingular")), exg)
            If Not bUseTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Unlike Insere there is no Finally, but every exception is caught above and stored. This
        ' release therefore still runs on failure, before the stored error is thrown.
        If Not bUseTrans Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If Not eException Is Nothing Then
            Throw eException
        End If

    End Sub

End Class
End Namespace
