' Reads and writes rows of the CONVERSAS_MENSAGENS table as BOConversaMensagem objects through
' ADO.NET commands. The loading methods build a SELECT, let MontaFiltros add a WHERE clause from a
' FiltroConversaMensagem, and copy each row into an object through CarregaDR or into a DataTable.
' Salva inserts or updates one object, guarded by an optimistic check on an INT cast of TSTAMP,
' and both Salva and UpdateStamp keep the object's stamp current for the next save. Each public
' method either opens and releases its own connection or runs on the connection of a transaction
' the caller passes, leaving that transaction for the caller to end. Database errors are rethrown
' as ApplicationException carrying a message chosen per kind of failure.
Imports SAPHPBO
Imports System.Text
Imports SyleNia
Imports SyleNia.DBControl
Imports TeldeRex
Imports eDatabases = SyleNia.DBControl.eDatabases

Namespace APP192
''' <summary>
''' Every member is Shared, so callers use the class without creating an instance. The Protected
''' helpers build SQL and fill objects for the public load and save methods below.
''' </summary>
Public Class DBConversaMensagem

#Region " Propriedades "

    ''' <summary>
    ''' Holds the cached table check. It stays Nothing until EhView is first read, then keeps its
    ''' answer for the rest of the process because the field is Shared.
    ''' </summary>
    Private Shared _EhView As Boolean?
    ''' <summary>
    ''' Declared without an As clause, so the Boolean comes back typed as Object. The first read
    ''' asks VerificaExistenciaTabela about CONVERSAS_MENSAGENS_PRINCIPAL in the DataWarehouse
    ''' database. Later reads return the cached answer without querying, so a table created or
    ''' dropped afterwards is not noticed.
    ''' </summary>
    Public Shared ReadOnly Property EhView
        Get
            If Not (_EhView.HasValue) Then
                _EhView = VerificaExistenciaTabela("CONVERSAS_MENSAGENS_PRINCIPAL", eDatabases.DataWarehouse)
            End If
            Return _EhView.Value
        End Get
    End Property

#End Region

#Region " Carrega Data Reader "
    ''' <summary>
    ''' Copies the current row of oDR into obj's backing fields. Each column is read by name, so the
    ''' reader must come from a query that returns all fourteen columns under these names, as
    ''' SqlSelect and CarregaArray do; a missing column makes the indexer throw. SQL NULL becomes
    ''' Nothing for the value fields and String.Empty for the two text fields, which is the form
    ''' Salva turns back into NULL.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOConversaMensagem)
        ' Each reader value is assigned late-bound, so the column's SQL type must convert to the
        ' field's type, such as uniqueidentifier to the Guid that Carrega and Salva work with.
        If oDR("COD_CONVERSA_MENSAGEM") IsNot System.DBNull.Value Then
            obj._CodConversaMensagem = oDR("COD_CONVERSA_MENSAGEM")
        Else
            obj._CodConversaMensagem = Nothing
        End If

        If oDR("COD_CHAMADO") IsNot System.DBNull.Value Then
            obj._CodChamado = oDR("COD_CHAMADO")
        Else
            obj._CodChamado = Nothing
        End If

        If oDR("SENTIDO") IsNot System.DBNull.Value Then
            obj._Sentido = oDR("SENTIDO")
        Else
            obj._Sentido = Nothing
        End If

        ' The column is spelled HORARIO_REGISTO while the field is _HorarioRegistro. The column
        ' name must stay exactly as the SELECT statements alias it, or this lookup throws.
        If oDR("HORARIO_REGISTO") IsNot System.DBNull.Value Then
            obj._HorarioRegistro = oDR("HORARIO_REGISTO")
        Else
            obj._HorarioRegistro = Nothing
        End If

        If oDR("HORARIO_ENVIADA") IsNot System.DBNull.Value Then
            obj._HorarioEnviada = oDR("HORARIO_ENVIADA")
        Else
            obj._HorarioEnviada = Nothing
        End If

        If oDR("HORARIO_RECEBIDA") IsNot System.DBNull.Value Then
            obj._HorarioRecebida = oDR("HORARIO_RECEBIDA")
        Else
            obj._HorarioRecebida = Nothing
        End If

        If oDR("HORARIO_LIDA") IsNot System.DBNull.Value Then
            obj._HorarioLida = oDR("HORARIO_LIDA")
        Else
            obj._HorarioLida = Nothing
        End If

        If oDR("COD_USUARIO_LEITOR") IsNot System.DBNull.Value Then
            obj._CodUsuarioLeitor = oDR("COD_USUARIO_LEITOR")
        Else
            obj._CodUsuarioLeitor = Nothing
        End If

        If oDR("COD_USUARIO_REMETENTE") IsNot System.DBNull.Value Then
            obj._CodUsuarioRemetente = oDR("COD_USUARIO_REMETENTE")
        Else
            obj._CodUsuarioRemetente = Nothing
        End If

        ' NULL text becomes String.Empty rather than Nothing. Salva writes an empty string back as
        ' NULL, so an unchanged empty message round-trips without change.
        If oDR("MENSAGEM") IsNot System.DBNull.Value Then
            obj._Mensagem = oDR("MENSAGEM")
        Else
            obj._Mensagem = String.Empty
        End If

        If oDR("ACAO") IsNot System.DBNull.Value Then
            obj._Acao = oDR("ACAO")
        Else
            obj._Acao = Nothing
        End If

        If oDR("ERROS") IsNot System.DBNull.Value Then
            obj._Erros = oDR("ERROS")
        Else
            obj._Erros = Nothing
        End If

        If oDR("MENSAGEM_ULTIMO_ERRO") IsNot System.DBNull.Value Then
            obj._MensagemUltimoErro = oDR("MENSAGEM_ULTIMO_ERRO")
        Else
            obj._MensagemUltimoErro = String.Empty
        End If

        ' TSTAMP arrives already cast to INT by the query, so this is the same integer form that
        ' Salva later compares against the row.
        If oDR("TSTAMP") IsNot System.DBNull.Value Then
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If

    End Sub


#End Region


#Region " Funções Auxiliares "

    ''' <summary>
    ''' Returns the SELECT and FROM for all fourteen columns with no WHERE. The text ends in a
    ''' space, so a caller can append a WHERE clause straight after it, as Carrega does.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim oSB As StringBuilder = New StringBuilder

        oSB.Append("SELECT COD_CONVERSA_MENSAGEM ")
        oSB.Append("	,COD_CHAMADO ")
        oSB.Append("	,SENTIDO ")
        oSB.Append("	,HORARIO_REGISTO ")
        oSB.Append("	,HORARIO_ENVIADA ")
        oSB.Append("	,HORARIO_RECEBIDA ")
        oSB.Append("	,HORARIO_LIDA ")
        oSB.Append("	,COD_USUARIO_LEITOR ")
        oSB.Append("	,COD_USUARIO_REMETENTE ")
        oSB.Append("	,MENSAGEM ")
        oSB.Append("	,ACAO ")
        oSB.Append("	,ERROS ")
        oSB.Append("	,MENSAGEM_ULTIMO_ERRO ")
        ' TSTAMP is read as INT so it fits an integer field. Salva compares this value with
        ' the row's TSTAMP cast to INT the same way, so the two casts must stay in step.
        oSB.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        ' The alias P must stay, because Carrega and MontaFiltros write their conditions as
        ' P.column.
        oSB.Append("FROM	CONVERSAS_MENSAGENS P ")

        SqlSelect = oSB.ToString
    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroConversaMensagem, _
                                      ByRef sb As Text.StringBuilder, _
                                      ByRef oCmd As SqlClient.SqlCommand, _
                                      ByRef bWhere As Boolean, _
                                      ByVal database As eDatabases)
        If Filtro IsNot Nothing Then

            If Filtro.CodConversaMensagem.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CONVERSA_MENSAGEM = @CodConversaMensagem ")
                oCmd.Parameters.AddWithValue("@CodConversaMensagem", Filtro.CodConversaMensagem.Value)
            End If

            If Filtro.CodChamado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHAMADO = @CodChamado ")
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            End If

            ' Sentido, SentidoI and SentidoF may all be set at once; for example SentidoI 1 with
            ' SentidoF 3 keeps 1, 2 and 3, and an exact Sentido narrows that further.
            If Filtro.Sentido.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SENTIDO = @Sentido ")
                oCmd.Parameters.AddWithValue("@Sentido", Filtro.Sentido.Value)
            End If

            If Filtro.SentidoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SENTIDO >= @SentidoI ")
                oCmd.Parameters.AddWithValue("@SentidoI", Filtro.SentidoI.Value)
            End If

            If Filtro.SentidoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SENTIDO <= @SentidoF ")
                oCmd.Parameters.AddWithValue("@SentidoF", Filtro.SentidoF.Value)
            End If

            ' Date filters are bound explicitly as DateTime2 instead of through AddWithValue,
            ' which would infer the older DateTime type and round the value; DateTime2 keeps the
            ' full precision of the .NET DateTime.
            If Filtro.HorarioRegistro.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORARIO_REGISTO = @HorarioRegistro ")
                oCmd.Parameters.Add("@HorarioRegistro", SqlDbType.DateTime2).Value = Filtro.HorarioRegistro.Value
            End If

            If Filtro.HorarioRegistroI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORARIO_REGISTO >= @HorarioRegistroI ")
                oCmd.Parameters.Add("@HorarioRegistroI", SqlDbType.DateTime2).Value = Filtro.HorarioRegistroI.Value
            End If

            If Filtro.HorarioRegistroF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORARIO_REGISTO <= @HorarioRegistroF ")
                oCmd.Parameters.Add("@HorarioRegistroF", SqlDbType.DateTime2).Value = Filtro.HorarioRegistroF.Value
            End If

            ' The exact value takes priority over the null test. HorarioEnviadaNula adds IS NULL
            ' only when HorarioEnviada is not set and HorarioEnviadaNula is True; a False value
            ' adds nothing, so there is no IS NOT NULL form of this filter.
            If Filtro.HorarioEnviada.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORARIO_ENVIADA = @HoraEnviada ")
                oCmd.Parameters.Add("@HoraEnviada", SqlDbType.DateTime2).Value = Filtro.HorarioEnviada.Value
            ElseIf Not Filtro.HorarioEnviada.HasValue AndAlso _
                Filtro.HorarioEnviadaNula.HasValue AndAlso _
                Filtro.HorarioEnviadaNula.Value = True _
                Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORARIO_ENVIADA IS NULL ")
            End If

            ' These bounds are applied independently of the null test. Combined with IS NULL they
            ' match no row, because NULL fails every comparison in SQL.
            If Filtro.HorarioEnviadaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORARIO_ENVIADA >= @HoraEnviadaI ")
                oCmd.Parameters.Add("@HoraEnviadaI", SqlDbType.DateTime2).Value = Filtro.HorarioEnviadaI.Value
            End If

            If Filtro.HorarioEnviadaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORARIO_ENVIADA <= @HoraEnviadaF ")
                oCmd.Parameters.Add("@HoraEnviadaF", SqlDbType.DateTime2).Value = Filtro.HorarioEnviadaF.Value
            End If

            ' Same rule as for HorarioEnviada: an exact HorarioRecebida suppresses the IS NULL
            ' test, which needs HorarioRecebidaNula set to True.
            If Filtro.HorarioRecebida.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORARIO_RECEBIDA = @HoraRecebida ")
                oCmd.Parameters.Add("@HoraRecebida", SqlDbType.DateTime2).Value = Filtro.HorarioRecebida.Value
            ElseIf Not Filtro.HorarioRecebida.HasValue AndAlso _
                Filtro.HorarioRecebidaNula.HasValue AndAlso _
                Filtro.HorarioRecebidaNula.Value = True _
                Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORARIO_RECEBIDA IS NULL ")
            End If

            If Filtro.HorarioRecebidaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORARIO_RECEBIDA >= @HoraRecebidaI ")
                oCmd.Parameters.Add("@HoraRecebidaI", SqlDbType.DateTime2).Value = Filtro.HorarioRecebidaI.Value
            End If

            If Filtro.HorarioRecebidaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORARIO_RECEBIDA <= @HoraRecebidaF ")
                oCmd.Parameters.Add("@HoraRecebidaF", SqlDbType.DateTime2).Value = Filtro.HorarioRecebidaF.Value
            End If

            ' Same exact-or-null rule again, here driven by HorarioLida and HorarioLidaNula.
            If Filtro.HorarioLida.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORARIO_LIDA = @HoraLida ")
                oCmd.Parameters.Add("@HoraLida", SqlDbType.DateTime2).Value = Filtro.HorarioLida.Value
            ElseIf Not Filtro.HorarioLida.HasValue AndAlso _
                Filtro.HorarioLidaNula.HasValue AndAlso _
                Filtro.HorarioLidaNula.Value = True _
                Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORARIO_LIDA IS NULL ")
            End If

            If Filtro.HorarioLidaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORARIO_LIDA >= @HoraLidaI ")
                oCmd.Parameters.Add("@HoraLidaI", SqlDbType.DateTime2).Value = Filtro.HorarioLidaI.Value
            End If

            If Filtro.HorarioLidaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORARIO_LIDA <= @HoraLidaF ")
                oCmd.Parameters.Add("@HoraLidaF", SqlDbType.DateTime2).Value = Filtro.HorarioLidaF.Value
            End If

            ' Integer codes, actions and counters go through AddWithValue, so each parameter's SQL
            ' type is inferred from the .NET type of the filter value.
            If Filtro.CodUsuarioLeitor.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO_LEITOR = @CodUsuarioLeitor ")
                oCmd.Parameters.AddWithValue("@CodUsuarioLeitor", Filtro.CodUsuarioLeitor.Value)
            End If

            If Filtro.CodUsuarioLeitorI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO_LEITOR >= @CodUsuarioLeitorI ")
                oCmd.Parameters.AddWithValue("@CodUsuarioLeitorI", Filtro.CodUsuarioLeitorI.Value)
            End If

            If Filtro.CodUsuarioLeitorF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO_LEITOR <= @CodUsuarioLeitorF ")
                oCmd.Parameters.AddWithValue("@CodUsuarioLeitorF", Filtro.CodUsuarioLeitorF.Value)
            End If

            If Filtro.CodUsuarioRemetente.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO_REMETENTE = @CodUsuarioRemetente ")
                oCmd.Parameters.AddWithValue("@CodUsuarioRemetente", Filtro.CodUsuarioRemetente.Value)
            End If

            If Filtro.CodUsuarioRemetenteI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO_REMETENTE >= @CodUsuarioRemetenteI ")
                oCmd.Parameters.AddWithValue("@CodUsuarioRemetenteI", Filtro.CodUsuarioRemetenteI.Value)
            End If

            If Filtro.CodUsuarioRemetenteF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO_REMETENTE <= @CodUsuarioRemetenteF ")
                oCmd.Parameters.AddWithValue("@CodUsuarioRemetenteF", Filtro.CodUsuarioRemetenteF.Value)
            End If

            If Filtro.Acao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ACAO = @Acao ")
                oCmd.Parameters.AddWithValue("@Acao", Filtro.Acao.Value)
            End If

            If Filtro.AcaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ACAO >= @AcaoI ")
                oCmd.Parameters.AddWithValue("@AcaoI", Filtro.AcaoI.Value)
            End If

            If Filtro.AcaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ACAO <= @AcaoF ")
                oCmd.Parameters.AddWithValue("@AcaoF", Filtro.AcaoF.Value)
            End If

            If Filtro.Erros.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ERROS = @Erros ")
                oCmd.Parameters.AddWithValue("@Erros", Filtro.Erros.Value)
            End If

            If Filtro.ErrosI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ERROS >= @ErrosI ")
                oCmd.Parameters.AddWithValue("@ErrosI", Filtro.ErrosI.Value)
            End If

            If Filtro.ErrosF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ERROS <= @ErrosF ")
                oCmd.Parameters.AddWithValue("@ErrosF", Filtro.ErrosF.Value)
            End If

            ' Keeps rows whose TSTAMP, cast to INT like the value Salva stores, is strictly
            ' greater than the given number; equal stamps are excluded. The value is formatted
            ' into the SQL text itself rather than added to oCmd as a parameter.
            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

        End If

    End Sub

#End Region


#Region " Funções de Carga "

    ''' <summary>
    ''' Loads the row with the given id into obj and returns True; when no row matches it returns
    ''' False and leaves obj's fields as they were. Without Trans it connects to obj.CurrentDB and
    ''' releases that connection before returning or throwing; with Trans it uses Trans.Connection
    ''' and enlists the command in that transaction. Trans is typed Object and read late-bound, so
    ''' it must be an SqlTransaction.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOConversaMensagem, _
                                   ByVal CodConversaMensagem As Guid, _
                                   Optional ByVal Trans As Object = Nothing _
    ) As Boolean

        Dim oSB As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim achou As Boolean = False
        Dim oConn As SqlClient.SqlConnection

        If Trans Is Nothing Then
            Try
                ' A connection failure is rethrown at once as a connection error; nothing has been
                ' opened yet that would need releasing.
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCONVERSAMENSAGEMSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            oSB = New StringBuilder
            oSB.Append(SqlSelect)
            ' SqlSelect ends with the FROM clause and a trailing space, so this WHERE attaches
            ' directly to it.
            oSB.Append("WHERE P.COD_CONVERSA_MENSAGEM = @COD_CONVERSA_MENSAGEM ")

            Using oCmd As SqlClient.SqlCommand = _
                New SqlClient.SqlCommand(oSB.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_CONVERSA_MENSAGEM", CodConversaMensagem)
                If Trans IsNot Nothing Then
                    ' SqlClient refuses to run a command on a connection with a pending
                    ' transaction unless the command carries that transaction, so this assignment
                    ' is required whenever Trans is passed.
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader

                ' Only the first row is read; the WHERE matches on the id column alone.
                If oDR.Read Then
                    achou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()

            End Using

        Catch ex As Exception
            ' The error is stored rather than thrown at this point, so the connection release
            ' below still runs before the method throws.
            FechaDataReader(oDR)
            oEx = _
                New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCONVERSAMENSAGEMSingular")), ex)
        End Try

        ' A connection opened by this method is released on both success and failure; the
        ' connection of a caller's transaction is left open for the caller.
        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If

        If oEx IsNot Nothing Then
            Throw oEx
        End If

        Carrega = achou

    End Function


    ''' <summary>
    ''' Returns one new BOConversaMensagem per matching row, ordered by HORARIO_REGISTO, ascending
    ''' unless OrderByAsc is False. An nMaxReg above zero adds TOP n, so the first n rows in that
    ''' order come back; zero or a negative number returns all rows. UseDB picks the database only
    ''' when Trans is Nothing; with a transaction its connection is used whatever UseDB says. No
    ''' match yields an empty list, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray( _
        ByVal Filtro As FiltroConversaMensagem, _
        Optional ByVal nMaxReg As Integer = 0, _
        Optional ByVal OrderByAsc As Boolean = True, _
        Optional ByVal Trans As Object = Nothing, _
        Optional ByVal UseDB As eDatabases = eDatabases.Producao _
    ) As List(Of BOConversaMensagem)

        Dim oSB As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        ' Rows are gathered in an untyped ArrayList and converted into a typed List at the end.
        Dim aRet As New ArrayList()
        Dim oConn As SqlClient.SqlConnection

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCONVERSAMENSAGEMSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                Dim oDR As SqlClient.SqlDataReader

                oSB = New StringBuilder
                oSB.Append("SELECT ")
                If nMaxReg > 0 Then
                    ' nMaxReg is an Integer, so only digits can reach the text; for example 50
                    ' gives "SELECT TOP 50 " before the column list.
                    oSB.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' This column list must match the names CarregaDR reads, including the TSTAMP
                ' alias, or loading each row throws.
                oSB.Append(" P.COD_CONVERSA_MENSAGEM ")
                oSB.Append(" ,P.COD_CHAMADO ")
                oSB.Append("	,P.SENTIDO ")
                oSB.Append("	,P.HORARIO_REGISTO ")
                oSB.Append("	,P.HORARIO_ENVIADA ")
                oSB.Append("	,P.HORARIO_RECEBIDA ")
                oSB.Append("	,P.HORARIO_LIDA ")
                oSB.Append("	,P.COD_USUARIO_LEITOR ")
                oSB.Append("	,P.COD_USUARIO_REMETENTE ")
                oSB.Append("	,P.MENSAGEM ")
                oSB.Append("	,P.ACAO ")
                oSB.Append("	,P.ERROS ")
                oSB.Append("	,P.MENSAGEM_ULTIMO_ERRO ")
                oSB.Append("	,CAST(P.TSTAMP AS INT) AS TSTAMP ")
                ' READPAST makes the query skip rows locked by other transactions instead of
                ' waiting for them, so a row being written elsewhere at that moment can be missing
                ' from the result.
                oSB.Append("FROM	CONVERSAS_MENSAGENS P WITH(READPAST) ")
                ' bWhere starts False, so the first filter condition opens the WHERE clause. The
                ' ORDER BY is appended afterwards, which is why the filters must be added before
                ' it.
                MontaFiltros(Filtro, oSB, oCmd, bWhere, UseDB)
                ' IIf returns an Object, and String.Format turns the chosen word into text, so the
                ' clause reads ORDER BY P.HORARIO_REGISTO ASC or DESC.
                oSB.Append(String.Format("ORDER BY P.HORARIO_REGISTO {0} ", IIf(OrderByAsc, "ASC", "DESC")))

                oCmd.CommandText = oSB.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader
                ' The Finally closes the reader even when CarregaDR throws part way through; the
                ' outer Catch then wraps the error and the rows read so far are discarded with
                ' aRet.
                Try
                    While oDR.Read
                        Dim bo As New BOConversaMensagem
                        CarregaDR(oDR, bo)
                        aRet.Add(bo)
                    End While
                Finally
                    oDR.Close()
                End Try
                oDR = Nothing
            End Using
        Catch ex As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCONVERSAMENSAGEMSingular")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If

        If oEx IsNot Nothing Then
            Throw oEx
        End If

        ' Cast converts each stored element back to BOConversaMensagem, keeping the order in which
        ' the rows were read.
        Return aRet.Cast(Of BOConversaMensagem).ToList()

    End Function


    ''' <summary>
    ''' Returns the matching rows as a DataTable, always newest HORARIO_REGISTO first. Unlike
    ''' CarregaArray it has no ordering switch and omits TSTAMP, so rows from here carry no stamp
    ''' for Salva's concurrency check. The same TOP, READPAST, filter and connection rules as
    ''' CarregaArray apply.
    ''' </summary>
    Public Shared Function CarregaDT( _
        ByVal Filtro As FiltroConversaMensagem, _
        Optional ByVal nMaxReg As Integer = 0, _
        Optional ByVal Trans As Object = Nothing, _
        Optional ByVal UseDB As eDatabases = eDatabases.Producao _
    ) As DataTable
        Dim oSB As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim aRet As New DataTable
        Dim oConn As SqlClient.SqlConnection

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException( _
                    String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCONVERSAMENSAGEMSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand

                oSB = New StringBuilder
                oSB.Append("SELECT ")
                If nMaxReg > 0 Then
                    oSB.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                oSB.Append(" P.COD_CONVERSA_MENSAGEM ")
                oSB.Append(" ,P.COD_CHAMADO ")
                oSB.Append("	,P.SENTIDO ")
                oSB.Append("	,P.HORARIO_REGISTO ")
                oSB.Append("	,P.HORARIO_ENVIADA ")
                oSB.Append("	,P.HORARIO_RECEBIDA ")
                oSB.Append("	,P.HORARIO_LIDA ")
                oSB.Append("	,P.COD_USUARIO_LEITOR ")
                oSB.Append("	,P.COD_USUARIO_REMETENTE ")
                oSB.Append("	,P.MENSAGEM ")
                oSB.Append("	,P.ACAO ")
                oSB.Append("	,P.ERROS ")
                oSB.Append("	,P.MENSAGEM_ULTIMO_ERRO ")
                ' The result has no TSTAMP column, yet Filtro.Timestamp can still add a TSTAMP
                ' condition to the WHERE clause through MontaFiltros.
                oSB.Append("FROM	CONVERSAS_MENSAGENS P WITH(READPAST) ")
                MontaFiltros(Filtro, oSB, oCmd, bWhere, UseDB)
                ' The order is fixed as descending here, whatever the caller wants; the DataTable
                ' rows keep that order.
                oSB.Append("ORDER BY P.HORARIO_REGISTO DESC ")

                oCmd.CommandText = oSB.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If

                aRet = New DataTable
                ' The adapter runs the command and fills aRet with one DataRow per result row,
                ' naming columns as the SELECT returns them, without the P prefix.
                Dim oDA As New SqlClient.SqlDataAdapter(oCmd)
                oDA.Fill(aRet)
                oDA.Dispose()

            End Using
        Catch ex As Exception
            oEx = New ApplicationException( _
                String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabCONVERSAMENSAGEMSingular")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If

        If oEx IsNot Nothing Then
            Throw oEx
        End If

        Return aRet

    End Function

#End Region

#Region " Funções de Gravação "

    ''' <summary>
    ''' Writes obj as an INSERT when it has no id, or when SaveAs is set on an object that has one,
    ''' in which case that id is inserted explicitly; otherwise as an UPDATE of the row with its id.
    ''' On success obj holds the row's id and, unless SaveAs is set, its new stamp. Force skips the
    ''' concurrency check on UPDATE. Every failure is thrown as ApplicationException, a changed-data
    ''' conflict included.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOConversaMensagem, _
                            Optional ByVal Trans As Object = Nothing, _
                            Optional ByVal Force As Boolean = False _
    )

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim oSB As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bExternalTrans As Boolean
        Dim bInsert As Boolean
        ' Captured before anything runs, because a successful insert fills _CodConversaMensagem
        ' and the Finally below must still know that the object started without an id.
        Dim bNovo As Boolean = Not obj._CodConversaMensagem.HasValue

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCONVERSAMENSAGEMSingular")), ex)
            End Try
        Else
            ' bExternalTrans is True when the caller passed a transaction.
            ' Only when it is False does this method begin, commit, roll back and dispose the
            ' transaction and release the connection. A caller's transaction is left open for the
            ' caller to commit or roll back, even after an error.
            bExternalTrans = True
            oConn = Trans.Connection
        End If

        Try
            If Not bExternalTrans Then
                ' A transaction opened here covers both the write and the stamp read-back, so they
                ' commit or roll back together.
                Trans = oConn.BeginTransaction
            End If
            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                oSB = New Text.StringBuilder

                With oCmd
                    ' Example: an object whose _CodConversaMensagem is Nothing takes the INSERT
                    ' with an id supplied by the table; an id with SaveAs False takes the UPDATE;
                    ' an id with SaveAs True takes the INSERT carrying that same id.
                    If (Not obj._CodConversaMensagem.HasValue) Or (obj.SaveAs And obj._CodConversaMensagem.HasValue) Then
                        bInsert = True
                        oSB.Append("INSERT INTO CONVERSAS_MENSAGENS ( ")
                        oSB.Append("	COD_CHAMADO ")
                        oSB.Append("	,SENTIDO ")
                        oSB.Append("	,HORARIO_REGISTO ")
                        oSB.Append("	,HORARIO_ENVIADA ")
                        oSB.Append("	,HORARIO_RECEBIDA ")
                        oSB.Append("	,HORARIO_LIDA ")
                        oSB.Append("	,COD_USUARIO_LEITOR ")
                        oSB.Append("	,COD_USUARIO_REMETENTE ")
                        oSB.Append("	,MENSAGEM ")
                        oSB.Append("	,ACAO ")
                        oSB.Append("	,ERROS ")
                        oSB.Append("	,MENSAGEM_ULTIMO_ERRO ")
                        ' Only the SaveAs case writes the id column; otherwise the table has to
                        ' supply the id, and OUTPUT returns it in both cases.
                        If obj.SaveAs AndAlso obj._CodConversaMensagem.HasValue Then
                            oSB.Append(" ,COD_CONVERSA_MENSAGEM ")
                        End If
                        oSB.Append(")  ")
                        ' OUTPUT INSERTED returns the new row's id as the single result value read
                        ' by ExecuteScalar below; SQL Server requires this clause between the
                        ' column list and VALUES.
                        oSB.Append(" OUTPUT INSERTED.COD_CONVERSA_MENSAGEM ")
                        oSB.Append(" VALUES  ")
                        oSB.Append(" ( ")
                        oSB.Append("	@COD_CHAMADO ")
                        oSB.Append("	,@SENTIDO ")
                        oSB.Append("	,@HORARIO_REGISTO ")
                        oSB.Append("	,@HORARIO_ENVIADA ")
                        oSB.Append("	,@HORARIO_RECEBIDA ")
                        oSB.Append("	,@HORARIO_LIDA ")
                        oSB.Append("	,@COD_USUARIO_LEITOR ")
                        oSB.Append("	,@COD_USUARIO_REMETENTE ")
                        oSB.Append("	,@MENSAGEM ")
                        oSB.Append("	,@ACAO ")
                        oSB.Append("	,@ERROS ")
                        oSB.Append("	,@MENSAGEM_ULTIMO_ERRO ")
                        If obj.SaveAs AndAlso obj._CodConversaMensagem.HasValue Then
                            oSB.Append(" ,@COD_CONVERSA_MENSAGEM ")
                        End If
                        oSB.Append(") ")

                    Else

                        oSB.Append("UPDATE CONVERSAS_MENSAGENS SET ")
                        oSB.Append("	COD_CHAMADO = @COD_CHAMADO ")
                        oSB.Append("	,SENTIDO = @SENTIDO ")
                        oSB.Append("	,HORARIO_REGISTO = @HORARIO_REGISTO ")
                        oSB.Append("	,HORARIO_ENVIADA = @HORARIO_ENVIADA ")
                        oSB.Append("	,HORARIO_RECEBIDA = @HORARIO_RECEBIDA ")
                        oSB.Append("	,HORARIO_LIDA = @HORARIO_LIDA ")
                        oSB.Append("	,COD_USUARIO_LEITOR = @COD_USUARIO_LEITOR ")
                        oSB.Append("	,COD_USUARIO_REMETENTE = @COD_USUARIO_REMETENTE ")
                        oSB.Append("	,MENSAGEM = @MENSAGEM ")
                        oSB.Append("	,ACAO = @ACAO ")
                        oSB.Append("	,ERROS = @ERROS ")
                        oSB.Append("	,MENSAGEM_ULTIMO_ERRO = @MENSAGEM_ULTIMO_ERRO ")
                        oSB.Append("WHERE COD_CONVERSA_MENSAGEM = @COD_CONVERSA_MENSAGEM ")

                        ' The id parameter for the WHERE is added only on the UPDATE branch. The
                        ' SaveAs branch adds the same name further down, and the two conditions
                        ' exclude each other, so the parameter is never added twice.
                        .Parameters.AddWithValue("@COD_CONVERSA_MENSAGEM", obj._CodConversaMensagem.Value)
                        If Not Force Then
                            ' This is the optimistic concurrency check. _Tstamp holds the INT cast
                            ' read by SqlSelect, and here it is compared with the row's current
                            ' TSTAMP cast to INT. If another writer changed the row after it was
                            ' loaded, or the row was deleted, no row matches and ExecuteNonQuery
                            ' returns 0. With Force the check is skipped and the last writer wins.
                            oSB.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                            ' _Tstamp must hold a value whenever Force is False. Otherwise .Value
                            ' throws, and the save is reported with the generic recording error.
                            .Parameters.AddWithValue("@TSTAMP", obj._Tstamp.Value)
                        End If
                    End If
                    If obj.SaveAs AndAlso obj._CodConversaMensagem.HasValue Then
                        .Parameters.AddWithValue("@COD_CONVERSA_MENSAGEM", obj._CodConversaMensagem.Value)
                    End If

                    ' Each nullable field is bound either with its value, its SQL type inferred by
                    ' AddWithValue, or as an explicitly typed parameter holding DBNull. Every
                    ' placeholder in both the INSERT and the UPDATE receives a parameter this way,
                    ' so neither statement is left with an unbound name.
                    If obj._CodChamado.HasValue Then
                        .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
                    Else
                        .Parameters.Add("@COD_CHAMADO", SqlDbType.Int)
                        .Parameters.Item("@COD_CHAMADO").Value = DBNull.Value
                    End If

                    If obj._Sentido.HasValue Then
                        .Parameters.AddWithValue("@SENTIDO", obj._Sentido.Value)
                    Else
                        .Parameters.Add("@SENTIDO", SqlDbType.Int)
                        .Parameters.Item("@SENTIDO").Value = DBNull.Value
                    End If

                    If obj._HorarioRegistro.HasValue Then
                        .Parameters.AddWithValue("@HORARIO_REGISTO", obj._HorarioRegistro.Value)
                    Else
                        .Parameters.Add("@HORARIO_REGISTO", SqlDbType.DateTime)
                        .Parameters.Item("@HORARIO_REGISTO").Value = DBNull.Value
                    End If

                    If obj._HorarioEnviada.HasValue Then
                        .Parameters.AddWithValue("@HORARIO_ENVIADA", obj._HorarioEnviada.Value)
                    Else
                        .Parameters.Add("@HORARIO_ENVIADA", SqlDbType.DateTime)
                        .Parameters.Item("@HORARIO_ENVIADA").Value = DBNull.Value
                    End If

                    If obj._HorarioRecebida.HasValue Then
                        .Parameters.AddWithValue("@HORARIO_RECEBIDA", obj._HorarioRecebida.Value)
                    Else
                        .Parameters.Add("@HORARIO_RECEBIDA", SqlDbType.DateTime)
                        .Parameters.Item("@HORARIO_RECEBIDA").Value = DBNull.Value
                    End If

                    If obj._HorarioLida.HasValue Then
                        .Parameters.AddWithValue("@HORARIO_LIDA", obj._HorarioLida.Value)
                    Else
                        .Parameters.Add("@HORARIO_LIDA", SqlDbType.DateTime)
                        .Parameters.Item("@HORARIO_LIDA").Value = DBNull.Value
                    End If

                    If obj._CodUsuarioLeitor.HasValue Then
                        .Parameters.AddWithValue("@COD_USUARIO_LEITOR", obj._CodUsuarioLeitor.Value)
                    Else
                        .Parameters.Add("@COD_USUARIO_LEITOR", SqlDbType.Int)
                        .Parameters.Item("@COD_USUARIO_LEITOR").Value = DBNull.Value
                    End If

                    If obj._CodUsuarioRemetente.HasValue Then
                        .Parameters.AddWithValue("@COD_USUARIO_REMETENTE", obj._CodUsuarioRemetente.Value)
                    Else
                        .Parameters.Add("@COD_USUARIO_REMETENTE", SqlDbType.Int)
                        .Parameters.Item("@COD_USUARIO_REMETENTE").Value = DBNull.Value
                    End If

                    ' In Visual Basic a Nothing string compares equal to String.Empty, so both an
                    ' empty and a Nothing message are stored as NULL; CarregaDR reads that NULL
                    ' back as String.Empty.
                    If obj._Mensagem <> String.Empty Then
                        .Parameters.AddWithValue("@MENSAGEM", obj._Mensagem)
                    Else
                        .Parameters.Add("@MENSAGEM", SqlDbType.NText)
                        .Parameters.Item("@MENSAGEM").Value = DBNull.Value
                    End If

                    If obj._Acao.HasValue Then
                        .Parameters.AddWithValue("@ACAO", obj._Acao.Value)
                    Else
                        .Parameters.Add("@ACAO", SqlDbType.Int)
                        .Parameters.Item("@ACAO").Value = DBNull.Value
                    End If

                    If obj._Erros.HasValue Then
                        .Parameters.AddWithValue("@ERROS", obj._Erros.Value)
                    Else
                        .Parameters.Add("@ERROS", SqlDbType.Int)
                        .Parameters.Item("@ERROS").Value = DBNull.Value
                    End If

                    If obj._MensagemUltimoErro <> String.Empty Then
                        .Parameters.AddWithValue("@MENSAGEM_ULTIMO_ERRO", obj._MensagemUltimoErro)
                    Else
                        .Parameters.Add("@MENSAGEM_ULTIMO_ERRO", SqlDbType.NText)
                        .Parameters.Item("@MENSAGEM_ULTIMO_ERRO").Value = DBNull.Value
                    End If

                    .CommandText = oSB.ToString


                    If bInsert Then
                        ' ExecuteScalar returns the id from the OUTPUT clause; ToString followed
                        ' by Guid.Parse turns it into the Guid stored on obj. In the SaveAs case
                        ' this is the same id that was sent.
                        obj._CodConversaMensagem = Guid.Parse(.ExecuteScalar.ToString)
                    Else
                        ' Zero rows affected means no row had both this id and, without Force,
                        ' this stamp. The error is stored instead of thrown, and control jumps to
                        ' THEEND.
                        If .ExecuteNonQuery = 0 Then
                            oEx = New ApplicationException( _
                                String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCONVERSAMENSAGEMSingular")))
                            If Not bExternalTrans Then
                                Trans.Rollback()
                                Trans.Dispose()
                                Trans = Nothing
                            End If
                            ' Leaving the Try through GoTo still runs the Finally, which releases
                            ' the connection; THEEND then throws the stored error.
                            GoTo THEEND
                        End If
                    End If
                    ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                    ' current value. A SaveAs copy keeps its source's stamp.
                    If Not obj.SaveAs Then
                        .Parameters.Clear()
                        ' The read runs inside the same transaction, so it sees the stamp produced
                        ' by this very write even before the commit.
                        .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CONVERSAS_MENSAGENS WHERE COD_CONVERSA_MENSAGEM = @COD_CONVERSA_MENSAGEM"
                        .Parameters.AddWithValue("@COD_CONVERSA_MENSAGEM", obj._CodConversaMensagem.Value)
                        obj._Tstamp = CInt(.ExecuteScalar)
                    End If

                End With
            End Using

            ' Only a transaction begun by this method is committed and disposed here.
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' Either duplicate-key number, for example a SaveAs copy whose id already exists, maps
            ' to the already-registered message; every other SQL error maps to the generic
            ' recording message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oEx = New ApplicationException( _
                    String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCONVERSAMENSAGEMSingular"), String.Empty), ex)
            Else
                oEx = New ApplicationException( _
                    String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCONVERSAMENSAGEMSingular")), ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' After a commit or rollback an SqlTransaction's Connection is Nothing, so this
                ' test skips Rollback on a transaction that has already ended, where the call
                ' would throw.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from inside the Catch still runs the Finally before the exception leaves
            ' the method, so the id reset and connection release happen first.
            Throw oEx
        Catch ex As Exception
            oEx = _
                New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCONVERSAMENSAGEMSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oEx
        Finally
            ' A failed insert does not keep the id and stamp read before the failure.
            If bNovo AndAlso oEx IsNot Nothing Then
                obj._CodConversaMensagem = Nothing
                obj._Tstamp = Nothing
            End If
            ' This release covers every way out of the Try: normal completion, the GoTo to THEEND,
            ' and both rethrows.
            If Not bExternalTrans Then
                ReleaseDBConnection(oConn)
            End If
        End Try

' Reached after a normal save, where oEx is Nothing, or by the GoTo, where oEx holds the
' changed-data error.
THEEND:

        If oEx IsNot Nothing Then
            Throw oEx
        End If

    End Sub


    ''' <summary>
    ''' Deletes the row with obj's id, inside its own transaction unless Trans is passed. obj must
    ''' have an id; without one .Value throws and the error is reported as a removal error. The
    ''' number of deleted rows is not checked, so removing a row that no longer exists completes
    ''' without error. obj's fields are left unchanged.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOConversaMensagem, _
                             Optional ByVal Trans As Object = Nothing _
    )

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim oSB As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        'Acerta as transacoes
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCONVERSAMENSAGEMSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            oConn = Trans.Connection
        End If

        Try
            If Not bExternalTrans Then
                ' The DELETE runs inside this transaction, so the Catch blocks below can roll it
                ' back on failure.
                Trans = oConn.BeginTransaction
            End If
            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                With oCmd

                    oSB = New StringBuilder
                    oSB.Append("DELETE FROM CONVERSAS_MENSAGENS ")
                    oSB.Append("WHERE COD_CONVERSA_MENSAGEM = @COD_CONVERSA_MENSAGEM ")
                    .Parameters.AddWithValue("@COD_CONVERSA_MENSAGEM", obj._CodConversaMensagem.Value)
                    .CommandText = oSB.ToString

                    .ExecuteNonQuery()

                End With

            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' An error number equal to SQL_POSSUI_DEPENDENCIAS gets the dependency message; any
            ' other SQL error gets the generic removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oEx = _
                    New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCONVERSAMENSAGEMSingular")), _
                                             ex)
            Else
                oEx = _
                    New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCONVERSAMENSAGEMSingular")), _
                                             ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            ' Unlike Salva, these Catch blocks only store the error; the connection is released
            ' below first and the error is thrown afterwards.
            oEx = _
                New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCONVERSAMENSAGEMSingular")), _
                                         ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' A connection opened by this method is released whether the delete succeeded or failed; a
        ' caller's connection stays open.
        If Not bExternalTrans Then
            ReleaseDBConnection(oConn)
        End If

        If oEx IsNot Nothing Then
            Throw oEx
        End If
    End Sub

    ''' <summary>
    ''' Re-reads the row's TSTAMP into obj so that a later Salva without Force passes the
    ''' concurrency check. Without a transaction it reads obj.CurrentDB, as Carrega and Salva do.
    ''' </summary>
    Public Shared Sub UpdateStamp(ByRef obj As BOConversaMensagem, _
                                  Optional ByVal Trans As Object = Nothing _
    )
        Dim oSB As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oConn As SqlClient.SqlConnection

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCONVERSAMENSAGEMSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            oSB = New StringBuilder
            oSB.Append("SELECT CAST([TSTAMP] AS INT) AS [TSTAMP] ")
            oSB.Append(" FROM CONVERSAS_MENSAGENS ")
            oSB.Append(" WHERE COD_CONVERSA_MENSAGEM = @COD_CONVERSA_MENSAGEM ")
            Using oCmd As SqlClient.SqlCommand = _
                New SqlClient.SqlCommand(oSB.ToString, oConn)
                ' The id is read through CodConversaMensagem rather than the backing field, and
                ' .Value throws when obj has no id, which is then reported as a load error.
                oCmd.Parameters.AddWithValue("@COD_CONVERSA_MENSAGEM", obj.CodConversaMensagem.Value)

                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If

                ' ExecuteScalar's Object result is assigned late-bound to _Tstamp. It is the same
                ' INT cast that Salva's WHERE compares, so the next non-forced Salva passes as
                ' long as no one else has written the row in the meantime.
                obj._Tstamp = oCmd.ExecuteScalar
            End Using

        Catch ex As Exception
            oEx = _
                New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabCONVERSAMENSAGEMSingular")), ex)
        End Try

        ' As in Carrega, only a connection opened here is released, and it is released before any
        ' stored error is thrown.
        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If

        If oEx IsNot Nothing Then
            Throw oEx
        End If
    End Sub

#End Region


End Class
End Namespace
