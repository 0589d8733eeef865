' Reads, lists, inserts and deletes rows of the APP_CONVERSAS_COMPLETADAS table for
' BOAPPConversaCompletada records, using ADO.NET against SQL Server. SqlSelect supplies the shared
' column list. Carrega narrows it by key, and CarregaArray narrows it through MontaFiltros; both
' then hand each row to CarregaDR, which maps columns to the record's fields. Every public method
' takes an optional transaction object. When it is absent, the method gets its own connection from
' DBControl and releases it before returning; Insere and Remove also open and finish their own
' transaction. When it is present, its connection is reused and its lifetime is left to the
' caller. Failures are rethrown as ApplicationException with a localized message from ML.Valor and
' the original exception as inner.
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports EVTADOR.APP192
Imports TeldeRex
Namespace APP192
Public Class DBAPPConversaCompletada
    Friend BOAPPConversaCompletada As Object


    ''' <summary>
    ''' Loads one record by primary key into obj, returning True when a row was found and False
    ''' otherwise; on False obj keeps the values it had. Without Trans the connection is chosen by
    ''' obj.CurrentDB, so obj must be non-null even though it is the target being filled. Query
    ''' errors are held in excThrow so the connection is released before the exception is thrown. A
    ''' connection failure is thrown at once, since nothing exists yet to clean up.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOAPPConversaCompletada, ByVal CodAPPConversaCompletada As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        'Abre uma nova Conexão 
        Dim dbConn As SqlConnection = Nothing
        If Trans Is Nothing Then
            Try
                dbConn = DBControl.GetDBConnection(obj.CurrentDB) 'conexao padrao
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAPPConversasCompletadasSingular")), ex)
            End Try
        Else
            ' Trans is late-bound. The command is also enlisted in it below, because SqlClient
            ' refuses to run a command on a connection with an open local transaction unless the
            ' command carries that transaction.
            dbConn = Trans.Connection
        End If

        Dim LeituraOK As Boolean = False
        Dim excThrow As ApplicationException = Nothing
        Dim dbDR As SqlDataReader = Nothing
        Try
            Dim sSQL As StringBuilder = New StringBuilder
            ' SqlSelect already ends with the FROM clause and the alias P, so the WHERE can be
            ' appended directly and can refer to P.
            sSQL.Append(SqlSelect() & "WHERE  P.COD_APP_CONVERSA_COMPLETADA = @COD_APP_CONVERSA_COMPLETADA ")
            Using dbComm As SqlCommand = New SqlCommand(sSQL.ToString, dbConn)
                dbComm.Parameters.AddWithValue("@COD_APP_CONVERSA_COMPLETADA", CodAPPConversaCompletada)
                If Trans IsNot Nothing Then
                    dbComm.Transaction = Trans
                End If
                dbDR = dbComm.ExecuteReader()
                ' The key is expected to match at most one row, so only the first row is read and
                ' mapped; any further row would be ignored.
                If dbDR.Read Then
                    LeituraOK = True
                    CarregaDR(dbDR, obj)
                End If
                dbDR.Close()
            End Using
        Catch ex As Exception
            ' Closes the reader if the failure happened after it was opened, so the connection can
            ' be released below without an open reader on it.
            DBControl.FechaDataReader(dbDR)
            excThrow = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabAPPConversasCompletadasSingular")), ex)
        End Try
        ' Libera connection

        If Trans Is Nothing Then
            ' Only a connection obtained in this method is released; a caller's transaction keeps
            ' its connection open.
            DBControl.ReleaseDBConnection(dbConn)
        End If
        If excThrow IsNot Nothing Then Throw excThrow
        Return LeituraOK
    End Function
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroAppConversaCompletada, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If (Filtro IsNot Nothing) Then
            If Filtro.CodAppConversaCompletada.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	" & "P.COD_APP_CONVERSA_COMPLETADA = @CodAppConversaCompletada ")
                oCmd.Parameters.AddWithValue("@CodAppConversaCompletada", Filtro.CodAppConversaCompletada.Value)
            End If
            If Filtro.DataHoraInsercaoI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The lower bound is inclusive.
                sb.Append("	" & "P.DATAHORA_INSERCAO >= @DataHoraInsercaoI ")
                oCmd.Parameters.AddWithValue("@DataHoraInsercaoI", Filtro.DataHoraInsercaoI.Value)
            End If
            If Filtro.DataHoraInsercaoF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The upper bound is exclusive. Setting DataHoraInsercaoI to the start of day D
                ' and DataHoraInsercaoF to the start of day D+1 selects exactly the rows inserted
                ' on day D, and a row stamped at midnight of D+1 falls only in the next day's
                ' range.
                sb.Append("	" & "P.DATAHORA_INSERCAO < @DataHoraInsercaoF ")
                oCmd.Parameters.AddWithValue("@DataHoraInsercaoF", Filtro.DataHoraInsercaoF.Value)
            End If

            If Filtro.CodChamado.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Keeps the records referenced by APP_CHAMADOS rows with the given COD_CHAMADO.
                ' Using IN means several call rows pointing at the same record still return that
                ' record only once.
                sb.Append(" P.COD_APP_CONVERSA_COMPLETADA IN (SELECT COD_APP_CONVERSA_COMPLETADA FROM APP_CHAMADOS WHERE COD_CHAMADO = @CodChamado ) ")
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado)
            End If

            ' Nothing and the empty string both mean no filter here, so an empty identifier is not
            ' searched for. This matches Insere, which stores empty strings as NULL.
            If Not String.IsNullOrEmpty(Filtro.Identificador) Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	" & "P.IDENTIFICADOR = @Identificador ")
                oCmd.Parameters.AddWithValue("@Identificador", Filtro.Identificador)
            End If

            If Not String.IsNullOrEmpty(Filtro.FcmRegistration) Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	" & "P.FCM_REGISTRATION = @FcmRegistration ")
                oCmd.Parameters.AddWithValue("@FcmRegistration", Filtro.FcmRegistration)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Returns every record matching Filtro as an array, which is empty, not Nothing, when no row
    ''' matches. An nMaxReg above zero limits the count; zero (the default) or a negative value
    ''' returns all matches. UseDB picks the database only when no Trans is given; with Trans, the
    ''' transaction's connection decides. No ORDER BY is added, so with a limit, which rows come
    ''' back is left to SQL Server.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroAppConversaCompletada, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal UseDB As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing) As BOAPPConversaCompletada()
        'Abre uma nova Conexão 
        Dim dbConn As SqlConnection = Nothing
        If Trans Is Nothing Then
            Try
                dbConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAPPConversasCompletadasSingular")), ex)
            End Try
        Else
            dbConn = Trans.Connection
        End If
        Dim bWhere As Boolean = False
        Dim excThrow As ApplicationException = Nothing
        Dim dbDR As SqlDataReader = Nothing
        Dim oLista As ArrayList = New ArrayList
        Try
            ' The command is created empty because MontaFiltros must add parameters to it while
            ' the text is still being built; the text and connection are set afterwards.
            Using cmd As New SqlCommand
                Dim sSQL As StringBuilder = New StringBuilder
                sSQL.Append(SqlSelect())

                If nMaxReg > 0 Then
                    ' At this point the builder holds only the SqlSelect text, whose single SELECT
                    ' is the leading keyword, so nMaxReg = 50 yields "SELECT TOP 50 ...". This
                    ' must run before MontaFiltros, because Replace rewrites every occurrence and
                    ' would also change the SELECT in the CodChamado subquery.
                    sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' bWhere starts False here and is the WHERE flag for MontaFiltros.
                ' It is never read as a read result.
                MontaFiltros(Filtro, sSQL, cmd, bWhere)
                cmd.CommandText = sSQL.ToString
                cmd.Connection = dbConn
                If Trans IsNot Nothing Then
                    cmd.Transaction = Trans
                End If
                dbDR = cmd.ExecuteReader()
                Dim objItem As BOAPPConversaCompletada
                While dbDR.Read
                    objItem = New BOAPPConversaCompletada()
                    ' A fresh object is used for each row, and CarregaDR assigns every selected
                    ' column, so no value carries over from one row to the next.
                    CarregaDR(dbDR, objItem)
                    oLista.Add(objItem)
                End While
                dbDR.Close()
                ' Cleared so the catch handler below does not close the reader a second time.
                dbDR = Nothing
            End Using
        Catch ex As Exception
            ' Closing the reader is best effort: any error it raises is swallowed, so the
            ' exception that is reported is the original one.
            Try
                If dbDR IsNot Nothing Then
                    dbDR.Close()
                    dbDR = Nothing
                End If
            Catch
            End Try
            excThrow = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabAPPConversasCompletadasPlural")), ex)
        End Try
        ' Libera connection
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(dbConn)
        End If
        If excThrow IsNot Nothing Then Throw excThrow
        ' ToArray with the element type builds a BOAPPConversaCompletada array from the list,
        ' matching the declared return type.
        Return oLista.ToArray(GetType(BOAPPConversaCompletada))
    End Function

    ''' <summary>
    ''' Builds the SELECT ... FROM text shared by both loaders, with no WHERE, ending in the alias P
    ''' that the key and filter conditions refer to. These column names are the ones CarregaDR reads
    ''' by name. A new column has to be added here and there, and also in Insere if it is written.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sSQL As StringBuilder = New StringBuilder()
        sSQL.Append("SELECT	 ")
        sSQL.Append("  	COD_APP_CONVERSA_COMPLETADA ")
        sSQL.Append(" , 	NOME	 ")
        sSQL.Append(" , 	SEXO	 ")
        sSQL.Append(" , 	DATA_NASCIMENTO	 ")
        sSQL.Append(" , 	CIDADE	 ")
        sSQL.Append(" , 	BAIRRO	 ")
        sSQL.Append(" , 	LOGRADOURO	 ")
        sSQL.Append(" , 	NUMERO	 ")
        sSQL.Append(" , 	COMPLEMENTO	 ")
        sSQL.Append(" , 	REFERENCIA	 ")
        sSQL.Append(" , 	LATITUDE	 ")
        sSQL.Append(" , 	LONGITUDE	 ")
        sSQL.Append(" , 	QUEIXA	 ")
        sSQL.Append(" , 	DATAHORA_INSERCAO	 ")
        sSQL.Append(" ,	FCM_REGISTRATION ")
        sSQL.Append(" ,	IDENTIFICADOR ")
        sSQL.Append(" ,	LATITUDE_APP ")
        sSQL.Append(" ,	LONGITUDE_APP ")
        sSQL.Append(" ,	OUTRA_PESSOA ")
        sSQL.Append(" ,	SISTEMA ")
        sSQL.Append(" ,	TELEFONE1 ")
        sSQL.Append(" ,	TELEFONE2 ")
        sSQL.Append(" ,	ENDERECO_IP ")
        sSQL.Append(" ,	UF ")
        ' The trailing space after P lets callers append a WHERE clause or filters directly.
        sSQL.Append("FROM	APP_CONVERSAS_COMPLETADAS P ")
        Return sSQL.ToString()
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's fields by column name; the reader must already be
    ''' positioned on a row by Read. NULL text columns become String.Empty, and NULL date,
    ''' coordinate, flag and number columns become Nothing, so callers never see DBNull. Because
    ''' Insere turns empty strings back into NULL, empty and NULL text come back as the same value
    ''' after a round trip.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOAPPConversaCompletada)
        ' Read without a NULL check, since the key column is taken to be always filled.
        obj._CodAPPConversaCompletada = oDR("COD_APP_CONVERSA_COMPLETADA")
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
            ' Nothing on a nullable field means no value, which Insere tests through HasValue
            ' before writing.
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
        ' Also read without a NULL check; Insere always fills this column, either with GETDATE()
        ' or with the supplied value in the DataWarehouse.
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

        If oDR("OUTRA_PESSOA") IsNot DBNull.Value Then
            obj._OutraPessoa = oDR("OUTRA_PESSOA")
        Else
            ' Insere writes OUTRA_PESSOA as a bit and SISTEMA as an int; here both become Nothing
            ' when the column is NULL.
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
    ''' Inserts obj as a new row and, outside the DataWarehouse, stores the generated key back into
    ''' obj. In the DataWarehouse the row keeps obj's own key and insertion time, so both must be
    ''' set or the insert is refused. Elsewhere the key comes from the identity column and the time
    ''' from GETDATE(). Without Trans, the insert and the key lookup run in one transaction of their
    ''' own, committed at the end or rolled back on any failure.
    ''' </summary>
    Public Shared Sub Insere(ByRef obj As BOAPPConversaCompletada, Optional ByVal Trans As Object = Nothing)
        Dim dbConn As SqlConnection = Nothing
        Dim bExternalTrans As Boolean
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                dbConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAPPConversasCompletadasSingular")), ex)
            End Try
        Else
            ' bExternalTrans is True when the caller supplied Trans. In that case commit, rollback and
            ' releasing the connection are left to the caller, and every "If Not bExternalTrans" block
            ' below runs only for the transaction opened here.
            bExternalTrans = True
            dbConn = Trans.Connection
        End If
        Dim excThrow As ApplicationException
        Try
            If (Not bExternalTrans) Then
                ' The transaction is begun on the connection before the command is created, so the
                ' insert and the identity lookup both run inside it.
                Trans = dbConn.BeginTransaction
            End If
            Using dbCmd As SqlCommand = New SqlCommand()
                dbCmd.Connection = dbConn
                dbCmd.Transaction = Trans
                Dim sSQL As StringBuilder = New StringBuilder()
                With dbCmd
                    sSQL.Append("INSERT INTO APP_CONVERSAS_COMPLETADAS ( ")
                    sSQL.Append("		NOME	")
                    sSQL.Append("	,	SEXO	")
                    sSQL.Append("	,	DATA_NASCIMENTO	")
                    sSQL.Append("	,	CIDADE	")
                    sSQL.Append("	,	BAIRRO	")
                    sSQL.Append("	,	LOGRADOURO	")
                    sSQL.Append("	,	NUMERO	")
                    sSQL.Append("	,	COMPLEMENTO	")
                    sSQL.Append("	,	REFERENCIA	")
                    sSQL.Append("	,	LATITUDE	")
                    sSQL.Append("	,	LONGITUDE	")
                    sSQL.Append("	,	QUEIXA	")
                    sSQL.Append(" ,	FCM_REGISTRATION ")
                    sSQL.Append(" ,	IDENTIFICADOR ")
                    sSQL.Append(" ,	LATITUDE_APP ")
                    sSQL.Append(" ,	LONGITUDE_APP ")
                    sSQL.Append(" ,	OUTRA_PESSOA ")
                    sSQL.Append(" ,	SISTEMA ")
                    sSQL.Append(" ,	TELEFONE1 ")
                    sSQL.Append(" ,	TELEFONE2 ")
                    sSQL.Append(" ,	ENDERECO_IP ")
                    sSQL.Append(" ,	UF ")

                    sSQL.Append("	,	DATAHORA_INSERCAO	")
                    ' In the DataWarehouse the column list gains the key, and the VALUES list
                    ' below gains @DATAHORA_INSERCAO and then @COD_APP_CONVERSA_COMPLETADA. Both
                    ' lists must keep the same order, with DATAHORA_INSERCAO before the key in
                    ' each.
                    If obj.CurrentDB = eDatabases.DataWarehouse Then
                        sSQL.Append("	,	COD_APP_CONVERSA_COMPLETADA	")
                    End If
                    sSQL.Append(") VALUES ( ")
                    sSQL.Append("		@NOME	")
                    sSQL.Append("	,	@SEXO	")
                    sSQL.Append("	,	@DATA_NASCIMENTO	")
                    sSQL.Append("	,	@CIDADE	")
                    sSQL.Append("	,	@BAIRRO	")
                    sSQL.Append("	,	@LOGRADOURO	")
                    sSQL.Append("	,	@NUMERO	")
                    sSQL.Append("	,	@COMPLEMENTO	")
                    sSQL.Append("	,	@REFERENCIA	")
                    sSQL.Append("	,	@LATITUDE	")
                    sSQL.Append("	,	@LONGITUDE	")
                    sSQL.Append("	,	@QUEIXA	")
                    sSQL.Append(" ,	@FCM_REGISTRATION ")
                    sSQL.Append(" ,	@IDENTIFICADOR ")
                    sSQL.Append(" ,	@LATITUDE_APP ")
                    sSQL.Append(" ,	@LONGITUDE_APP ")
                    sSQL.Append(" ,	@OUTRA_PESSOA ")
                    sSQL.Append(" ,	@SISTEMA ")
                    sSQL.Append(" ,	@TELEFONE1 ")
                    sSQL.Append(" ,	@TELEFONE2 ")
                    sSQL.Append(" ,	@ENDERECO_IP ")
                    sSQL.Append(" ,	@UF ")

                    If obj.CurrentDB = eDatabases.DataWarehouse Then
                        sSQL.Append("	,	@DATAHORA_INSERCAO	")
                        sSQL.Append("	,	@COD_APP_CONVERSA_COMPLETADA	")
                    Else
                        ' Outside the DataWarehouse the insertion time comes from the database
                        ' server clock; obj._DataHoraInsercao is ignored and is not updated with
                        ' the stored value.
                        sSQL.Append("	,	GETDATE()	")
                    End If
                    sSQL.Append(") ")
                    ' Every optional value follows this pattern. A set value goes through
                    ' AddWithValue. An empty string, or a nullable without a value, is sent as
                    ' NULL through a parameter declared with an explicit SqlDbType, so the NULL
                    ' still carries a SQL type.
                    If Not String.IsNullOrEmpty(obj._Nome) Then
                        .Parameters.AddWithValue("@NOME", obj._Nome)
                    Else
                        .Parameters.Add("@NOME", SqlDbType.VarChar)
                        .Parameters("@NOME").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Sexo) Then
                        .Parameters.AddWithValue("@SEXO", obj._Sexo)
                    Else
                        .Parameters.Add("@SEXO", SqlDbType.VarChar)
                        .Parameters("@SEXO").Value = DBNull.Value
                    End If
                    If obj._DataNascimento.HasValue Then
                        .Parameters.AddWithValue("@DATA_NASCIMENTO", obj._DataNascimento)
                    Else
                        .Parameters.Add("@DATA_NASCIMENTO", SqlDbType.Date)
                        .Parameters("@DATA_NASCIMENTO").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Cidade) Then
                        .Parameters.AddWithValue("@CIDADE", obj._Cidade)
                    Else
                        .Parameters.Add("@CIDADE", SqlDbType.VarChar)
                        .Parameters("@CIDADE").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Bairro) Then
                        .Parameters.AddWithValue("@BAIRRO", obj._Bairro)
                    Else
                        .Parameters.Add("@BAIRRO", SqlDbType.VarChar)
                        .Parameters("@BAIRRO").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Logradouro) Then
                        .Parameters.AddWithValue("@LOGRADOURO", obj._Logradouro)
                    Else
                        .Parameters.Add("@LOGRADOURO", SqlDbType.VarChar)
                        .Parameters("@LOGRADOURO").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Numero) Then
                        .Parameters.AddWithValue("@NUMERO", obj._Numero)
                    Else
                        .Parameters.Add("@NUMERO", SqlDbType.VarChar)
                        .Parameters("@NUMERO").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Complemento) Then
                        .Parameters.AddWithValue("@COMPLEMENTO", obj._Complemento)
                    Else
                        .Parameters.Add("@COMPLEMENTO", SqlDbType.VarChar)
                        .Parameters("@COMPLEMENTO").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Referencia) Then
                        .Parameters.AddWithValue("@REFERENCIA", obj._Referencia)
                    Else
                        .Parameters.Add("@REFERENCIA", SqlDbType.VarChar)
                        .Parameters("@REFERENCIA").Value = DBNull.Value
                    End If
                    ' Coordinates are sent as float; a latitude of 0 has a value and is stored as
                    ' 0, not as NULL.
                    If obj._Latitude.HasValue Then
                        .Parameters.AddWithValue("@LATITUDE", obj._Latitude)
                    Else
                        .Parameters.Add("@LATITUDE", SqlDbType.Float)
                        .Parameters("@LATITUDE").Value = DBNull.Value
                    End If
                    If obj._Longitude.HasValue Then
                        .Parameters.AddWithValue("@LONGITUDE", obj._Longitude)
                    Else
                        .Parameters.Add("@LONGITUDE", SqlDbType.Float)
                        .Parameters("@LONGITUDE").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Queixa) Then
                        .Parameters.AddWithValue("@QUEIXA", obj._Queixa)
                    Else
                        .Parameters.Add("@QUEIXA", SqlDbType.VarChar)
                        .Parameters("@QUEIXA").Value = DBNull.Value
                    End If

                    If Not String.IsNullOrEmpty(obj._FcmRegistration) Then
                        .Parameters.AddWithValue("@FCM_REGISTRATION", obj._FcmRegistration)
                    Else
                        .Parameters.Add("@FCM_REGISTRATION", SqlDbType.VarChar)
                        .Parameters("@FCM_REGISTRATION").Value = DBNull.Value
                    End If

                    If Not String.IsNullOrEmpty(obj._Identificador) Then
                        .Parameters.AddWithValue("@IDENTIFICADOR", obj._Identificador)
                    Else
                        .Parameters.Add("@IDENTIFICADOR", SqlDbType.VarChar)
                        .Parameters("@IDENTIFICADOR").Value = DBNull.Value
                    End If

                    If obj._LatitudeApp.HasValue Then
                        .Parameters.AddWithValue("@LATITUDE_APP", obj._LatitudeApp)
                    Else
                        .Parameters.Add("@LATITUDE_APP", SqlDbType.Float)
                        .Parameters("@LATITUDE_APP").Value = DBNull.Value
                    End If

                    If obj._LongitudeApp.HasValue Then
                        .Parameters.AddWithValue("@LONGITUDE_APP", obj._LongitudeApp)
                    Else
                        .Parameters.Add("@LONGITUDE_APP", SqlDbType.Float)
                        .Parameters("@LONGITUDE_APP").Value = DBNull.Value
                    End If

                    If obj._OutraPessoa.HasValue Then
                        .Parameters.AddWithValue("@OUTRA_PESSOA", obj._OutraPessoa)
                    Else
                        .Parameters.Add("@OUTRA_PESSOA", SqlDbType.Bit)
                        .Parameters("@OUTRA_PESSOA").Value = DBNull.Value
                    End If

                    If obj._Sistema.HasValue Then
                        .Parameters.AddWithValue("@SISTEMA", obj._Sistema)
                    Else
                        .Parameters.Add("@SISTEMA", SqlDbType.Int)
                        .Parameters("@SISTEMA").Value = DBNull.Value
                    End If

                    If Not String.IsNullOrEmpty(obj._Telefone1) Then
                        .Parameters.AddWithValue("@TELEFONE1", obj._Telefone1)
                    Else
                        .Parameters.Add("@TELEFONE1", SqlDbType.VarChar)
                        .Parameters("@TELEFONE1").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Telefone2) Then
                        .Parameters.AddWithValue("@TELEFONE2", obj._Telefone2)
                    Else
                        .Parameters.Add("@TELEFONE2", SqlDbType.VarChar)
                        .Parameters("@TELEFONE2").Value = DBNull.Value
                    End If

                    If Not String.IsNullOrEmpty(obj._EnderecoIP) Then
                        .Parameters.AddWithValue("@ENDERECO_IP", obj._EnderecoIP)
                    Else
                        .Parameters.Add("@ENDERECO_IP", SqlDbType.VarChar)
                        .Parameters("@ENDERECO_IP").Value = DBNull.Value
                    End If

                    If Not String.IsNullOrEmpty(obj._UF) Then
                        .Parameters.AddWithValue("@UF", obj._UF)
                    Else
                        .Parameters.Add("@UF", SqlDbType.VarChar)
                        .Parameters("@UF").Value = DBNull.Value
                    End If

                    ' These checks throw inside the Try. The catch below therefore wraps them in
                    ' the generic save-failure message, with this text as the inner exception, and
                    ' rolls back any transaction opened here.
                    If obj.CurrentDB = eDatabases.DataWarehouse Then
                        If obj._DataHoraInsercao.HasValue Then
                            .Parameters.AddWithValue("@DATAHORA_INSERCAO", obj._DataHoraInsercao)
                        Else
                            Throw New ApplicationException("O campo DATAHORA_INSERCAO é obrigatório para arquivamento no database DW.")
                        End If
                        If obj._CodAPPConversaCompletada.HasValue Then
                            .Parameters.AddWithValue("@COD_APP_CONVERSA_COMPLETADA", obj._CodAPPConversaCompletada)
                        Else
                            Throw New ApplicationException("O campo COD_APP_CONVERSA_COMPLETADA é obrigatório para arquivamento no database DW.")
                        End If
                    End If

                    .CommandText = sSQL.ToString
                    ' Zero affected rows is reported with the WDadoAlteradoM message. A local
                    ' transaction is rolled back, and Exit Try skips the identity lookup and the
                    ' commit, leaving excThrow to be thrown after Finally releases the connection.
                    ' With a caller's transaction nothing is rolled back here.
                    If .ExecuteNonQuery() = 0 Then
                        excThrow = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabAPPConversasCompletadasSingular")))
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With
                If obj.CurrentDB <> eDatabases.DataWarehouse Then
                    dbCmd.Parameters.Clear()
                    ' This runs on every insert outside the DataWarehouse, where the code is
                    ' supplied, and replaces any code the record arrived with. It uses the same
                    ' connection and transaction as the insert, so it reads the identity generated
                    ' in that session. The parameters are cleared because the insert parameters do
                    ' not belong to this statement.
                    dbCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodAPPConversaCompletada = CInt(dbCmd.ExecuteScalar())
                End If
            End Using
            ' Only a transaction opened here is committed; a caller's transaction stays open for
            ' the caller's further work.
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            excThrow = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabAPPConversasCompletadasSingular")), ex)
            ' Trans.Connection becomes Nothing once SqlClient has already ended the transaction,
            ' for example after a severe error, and Rollback would then throw. Checking it first
            ' keeps the original error as the one reported.
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Thrown straight from the handler; the Finally block below still runs first and
            ' releases the connection.
            Throw excThrow
        Catch ex As Exception
            excThrow = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabAPPConversasCompletadasSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw excThrow
        Finally
            ' Libera a Conexão
            If Not bExternalTrans Then
                ' Runs on success, on the zero-row exit and on every exception, but only for a
                ' connection obtained in this method.
                DBControl.ReleaseDBConnection(dbConn) 'devolve a conexao
            End If
        End Try
        If excThrow IsNot Nothing Then Throw excThrow
    End Sub

    ''' <summary>
    ''' Deletes the row whose key is obj._CodAPPConversaCompletada, in its own transaction unless
    ''' Trans is supplied. The key must have a value: reading .Value on an empty nullable throws
    ''' inside the Try and surfaces as the generic removal error. Deleting a key that no longer
    ''' exists affects no rows and raises nothing, unlike Insere's zero-row check. Errors are
    ''' collected in excThrow and thrown only after the connection has been released.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOAPPConversaCompletada, Optional ByVal Trans As Object = Nothing)
        Dim dbConn As SqlConnection = Nothing
        Dim bExternalTrans As Boolean
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                dbConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAPPConversasCompletadasSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            dbConn = Trans.Connection
        End If
        Dim excThrow As ApplicationException
        Try
            If (Not bExternalTrans) Then
                Trans = dbConn.BeginTransaction
            End If
            'objeto de comando
            Using dbCmd As SqlCommand = New SqlCommand()
                'Abre transação do objeto de comando
                dbCmd.Connection = dbConn
                dbCmd.Transaction = Trans
                With dbCmd
                    Dim sSQL As StringBuilder = New StringBuilder()
                    sSQL.Append("DELETE FROM APP_CONVERSAS_COMPLETADAS ")
                    sSQL.Append("WHERE	COD_APP_CONVERSA_COMPLETADA = @COD_APP_CONVERSA_COMPLETADA ")
                    .Parameters.AddWithValue("@COD_APP_CONVERSA_COMPLETADA", obj._CodAPPConversaCompletada.Value)
                    .CommandText = sSQL.ToString
                    .ExecuteNonQuery()
                End With
            End Using
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' A constraint failure gets its own dependency message, so callers can tell a row that
            ' is still referenced elsewhere apart from other removal failures.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then 'CONSTRAINT DELETE
                excThrow = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabAPPConversasCompletadasSingular")), ex)
            Else
                excThrow = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabAPPConversasCompletadasSingular")), ex)
            End If
            If Not bExternalTrans Then
                ' Rollback and Dispose are best effort: if the transaction has already ended,
                ' their errors are swallowed so excThrow keeps the original failure.
                Try
                    Trans.Rollback()
                    Trans.Dispose()
                Catch
                End Try
                Trans = Nothing
            End If
        Catch ex As Exception
            excThrow = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabAPPConversasCompletadasSingular")), ex)
            If Not bExternalTrans Then
                Try
                    Trans.Rollback()
                    Trans.Dispose()
                Catch
                End Try
                Trans = Nothing
            End If
        End Try
        ' Release happens here after either handler as well as on success, and only for a
        ' connection obtained in this method.
        If Not bExternalTrans Then
            ' Libera a Conexão
            DBControl.ReleaseDBConnection(dbConn) 'devolve a conexao
        End If
        If excThrow IsNot Nothing Then Throw excThrow
    End Sub

End Class
End Namespace
