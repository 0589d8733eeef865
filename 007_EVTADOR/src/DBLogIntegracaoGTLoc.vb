' Reads and writes rows of the LOG_INTEGRACAO_GTLOC table for BOLogIntegracaoGTLoc objects, using
' only shared methods. SqlSelect supplies the common column list, MontaFiltros appends optional
' WHERE conditions, and CarregaDR copies one reader row into an object. Carrega and CarregaList
' build on these three to load one record by key or a filtered, ordered list. Salva inserts or
' updates, checking TSTAMP on update, and Remove deletes by key. Each public method accepts an
' optional caller transaction, whose connection it reuses and leaves open; without one, it gets
' and releases its own DBControl connection and wraps failures in ApplicationException with a
' message from ML.Valor.
Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex

Public Class DBLogIntegracaoGTLoc
    Friend BOLogIntegracaoGTLoc As Object
#Region "Carrega Log de Integração"
    ''' <summary>
    ''' Carrega os dados do Log de Integração GTLoc com o código informado no objeto passado por parâmetro.
    ''' </summary>
    ''' <returns>Retorna True se encontrou o Log de Integração GTLoc. False se não encontrado.</returns>
    Public Shared Function Carrega(ByRef obj As BOLogIntegracaoGTLoc, ByVal CodLogIntegracao As Integer, Optional ByVal Trans As Object = Nothing, Optional ByVal oDatabase As eDatabases? = Nothing) As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False

        ' Database choice applies only without a transaction. oDatabase, when given, overrides
        ' obj.CurrentDB; with Trans, the transaction's own connection decides the database and
        ' oDatabase is ignored.
        If Trans Is Nothing Then
            Try
                Dim db As eDatabases = obj.CurrentDB
                If oDatabase.HasValue Then
                    db = oDatabase.Value
                End If
                oConn = DBControl.GetDBConnection(db)
            Catch ex As Exception
                ' Connection failures are rethrown at once, because there is nothing to release
                ' yet.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), "Log de Integração"), ex)
            End Try
        Else
            ' A borrowed connection is never released here; the owner of Trans keeps it.
            oConn = Trans.Connection
        End If

        Try
            sb = New StringBuilder()
            sb.Append(SqlSelect())

            ' COD_LOG_INTEGRACAO carries no P. prefix here, which still resolves because SqlSelect
            ' reads from one table only. The WHERE clause can be appended directly because the
            ' select text ends with a space.
            sb.Append("WHERE  COD_LOG_INTEGRACAO = @COD_LOG_INTEGRACAO ")

            Using oCmd As New SqlClient.SqlCommand(sb.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_LOG_INTEGRACAO", CodLogIntegracao)
                ' SqlClient refuses to run a command on a connection that has a pending
                ' transaction unless the command is enlisted in it, so the command must join the
                ' caller's transaction.
                If Trans IsNot Nothing Then
                    oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If
                oDR = oCmd.ExecuteReader()

                ' CarregaDR runs only after a successful Read, so it never sees an empty reader.
                If oDR.Read() Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' The error is held in oErr instead of thrown here, so that an owned connection is
            ' released first and the exception is raised only at the end.
            DBControl.FechaDataReader(oDR)
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), "Log de Integração"), ex)
        End Try

        ' The connection is released only when this method obtained it, mirroring the branch
        ' above.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not oErr Is Nothing Then
            Throw oErr
        End If
        Return bRet

    End Function
#End Region

#Region "Monta filtros"
    ''' <summary>
    ''' Cria o filtro para recuperar os logs de integração GTLoc de acordo com as conduções informados.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroLogIntegracaoGTLoc, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
            ' An exact code and the I/F range bounds can be combined; each bound is inclusive, so
            ' I = 10 and F = 20 keep codes 10 through 20.
            If Filtro.CodLogIntegracao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_LOG_INTEGRACAO = @CodLogIntegracao ")
                oCmd.Parameters.AddWithValue("@CodLogIntegracao", Filtro.CodLogIntegracao.Value)
            End If

            If Filtro.CodLogIntegracaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_LOG_INTEGRACAO >= @CodLogIntegracaoI ")
                oCmd.Parameters.AddWithValue("@CodLogIntegracaoI", Filtro.CodLogIntegracaoI.Value)
            End If

            If Filtro.CodLogIntegracaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_LOG_INTEGRACAO <= @CodLogIntegracaoF ")
                oCmd.Parameters.AddWithValue("@CodLogIntegracaoF", Filtro.CodLogIntegracaoF.Value)
            End If

            If Filtro.CodLigacao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_LIGACAO = @CodLigacao ")
                oCmd.Parameters.AddWithValue("@CodLigacao", Filtro.CodLigacao.Value)
            End If

            If Filtro.CodLigacaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_LIGACAO >= @CodLigacaoI ")
                oCmd.Parameters.AddWithValue("@CodLigacaoI", Filtro.CodLigacaoI.Value)
            End If

            If Filtro.CodLigacaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_LIGACAO <= @CodLigacaoF ")
                oCmd.Parameters.AddWithValue("@CodLigacaoF", Filtro.CodLigacaoF.Value)
            End If
            ' NumeroTentativa has only an equality test, with no range bounds.
            If Filtro.NumeroTentativa.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.NUMERO_TENTATIVA = @NumeroTentativa ")
                oCmd.Parameters.AddWithValue("@NumeroTentativa", Filtro.NumeroTentativa.Value)
            End If

            ' Request times are filtered only by range, with both bounds inclusive; the
            ' return-time and GeoAPI time columns have no filter here.
            If Filtro.DtHrRequisicaoGtLocI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.DT_HR_REQUISICAO_GTLOC >= @DtHrRequisicaoGtLocI ")
                oCmd.Parameters.AddWithValue("@DtHrRequisicaoGtLocI", Filtro.DtHrRequisicaoGtLocI.Value)
            End If

            If Filtro.DtHrRequisicaoGtLocF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.DT_HR_REQUISICAO_GTLOC <= @DtHrRequisicaoGtLocF ")
                oCmd.Parameters.AddWithValue("@DtHrRequisicaoGtLocF", Filtro.DtHrRequisicaoGtLocF.Value)
            End If

            ' Only the GTLoc and GeoAPI success flags can be filtered; RETORNOU_ENDERECO_GEOAPI
            ' cannot.
            If Filtro.SucessoGtLoc.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.SUCESSO_GTLOC = @SucessoGtLoc ")
                oCmd.Parameters.AddWithValue("@SucessoGtLoc", Filtro.SucessoGtLoc.Value)
            End If

            If Filtro.SucessoGeoAPI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.SUCESSO_GEOAPI = @SucessoGeoAPI ")
                oCmd.Parameters.AddWithValue("@SucessoGeoAPI", Filtro.SucessoGeoAPI.Value)
            End If

            If Filtro.CodUsuario.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_USUARIO = @CodUsuario ")
                oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
            End If

            ' The comparison is strictly greater than, so passing the highest TSTAMP already seen
            ' returns only rows whose cast stamp is above it. The cast to INT matches how
            ' SqlSelect and CarregaDR read the column.
            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The leading space replaces the tab used in the other conditions; either way, the
                ' fragment is separated from the preceding WHERE or AND.
                sb.Append(" CAST(P.[TSTAMP] AS INT) > @Timestamp ")
                oCmd.Parameters.AddWithValue("@Timestamp", Filtro.Timestamp.Value)
            End If
        End If
    End Sub
#End Region

#Region "Select Log de Integração"
    ''' <summary>
    ''' SQL Básico de carga de LogIntegracaoGTLoc
    ''' </summary>
    ''' <returns>String com o SQL de Carga do LogIntegracaoGTLoc</returns>
    Protected Shared Function SqlSelect() As String
        Dim sb As StringBuilder

        sb = New StringBuilder
        sb.Append("SELECT" & vbTab & "COD_LOG_INTEGRACAO ")
        sb.Append("" & vbTab & ",COD_LIGACAO ")
        sb.Append("" & vbTab & ",NUMERO_TENTATIVA ")
        sb.Append("" & vbTab & ",DT_HR_REQUISICAO_GTLOC ")
        sb.Append("" & vbTab & ",DT_HR_RETORNO_GTLOC ")
        sb.Append("" & vbTab & ",SUCESSO_GTLOC ")
        sb.Append("" & vbTab & ",ERRO_GTLOC ")
        sb.Append("" & vbTab & ",DT_HR_REQUISICAO_GEOAPI ")
        sb.Append("" & vbTab & ",DT_HR_RETORNO_GEOAPI ")
        sb.Append("" & vbTab & ",SUCESSO_GEOAPI ")
        sb.Append("" & vbTab & ",RETORNOU_ENDERECO_GEOAPI ")
        sb.Append("" & vbTab & ",ERRO_GEOAPI ")
        sb.Append("" & vbTab & ",LATITUDE ")
        sb.Append("" & vbTab & ",LONGITUDE ")
        sb.Append("" & vbTab & ",RAIO ")
        sb.Append("" & vbTab & ",ESTACAO ")
        sb.Append("" & vbTab & ",COD_USUARIO ")
        ' TSTAMP is cast to INT and aliased under its own name, so CarregaDR can read it as
        ' Integer and Salva can compare it against the same cast.
        sb.Append("" & vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        ' WITH (NOLOCK) makes SQL Server read without taking shared locks, so these loads may
        ' return rows from transactions that have not been committed yet.
        sb.Append("FROM" & vbTab & "LOG_INTEGRACAO_GTLOC P with (NOLOCK) ")

        Return sb.ToString
    End Function
#End Region

#Region "Carrega Data Reader no objeto"
    ''' <summary>
    ''' Carrega DataReader no objeto
    ''' </summary>
    ''' <param name="oDR">dataReader</param>
    ''' <param name="obj">Objeto a ser carregado com o dataReader</param>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOLogIntegracaoGTLoc)
        If oDR("COD_LOG_INTEGRACAO") IsNot DBNull.Value Then obj._CodLogIntegracao = DirectCast(oDR("COD_LOG_INTEGRACAO"), Integer?) Else obj._CodLogIntegracao = New Integer?()
        If oDR("COD_LIGACAO") IsNot DBNull.Value Then obj._CodLigacao = DirectCast(oDR("COD_LIGACAO"), Integer?) Else obj._CodLigacao = New Integer?()
        If oDR("NUMERO_TENTATIVA") IsNot DBNull.Value Then obj._NumeroTentativa = DirectCast(oDR("NUMERO_TENTATIVA"), Integer?) Else obj._NumeroTentativa = New Integer?()
        If oDR("DT_HR_REQUISICAO_GTLOC") IsNot DBNull.Value Then obj._DtHrRequisicaoGtLoc = DirectCast(oDR("DT_HR_REQUISICAO_GTLOC"), DateTime?) Else obj._DtHrRequisicaoGtLoc = New DateTime?()
        If oDR("DT_HR_RETORNO_GTLOC") IsNot DBNull.Value Then obj._DtHrRetornoGtLoc = DirectCast(oDR("DT_HR_RETORNO_GTLOC"), DateTime?) Else obj._DtHrRetornoGtLoc = New DateTime?()
        If oDR("SUCESSO_GTLOC") IsNot DBNull.Value Then obj._SucessoGtLoc = DirectCast(oDR("SUCESSO_GTLOC"), Boolean?) Else obj._SucessoGtLoc = New Boolean?()
        ' Text columns use CStr, and NULL becomes Nothing rather than an empty string.
        If oDR("ERRO_GTLOC") IsNot DBNull.Value Then obj._ErroGtLoc = CStr(oDR("ERRO_GTLOC")) Else obj._ErroGtLoc = Nothing
        If oDR("DT_HR_REQUISICAO_GEOAPI") IsNot DBNull.Value Then obj._DtHrRequisicaoGeoAPI = DirectCast(oDR("DT_HR_REQUISICAO_GEOAPI"), DateTime?) Else obj._DtHrRequisicaoGeoAPI = New DateTime?()
        If oDR("DT_HR_RETORNO_GEOAPI") IsNot DBNull.Value Then obj._DtHrRetornoGeoAPI = DirectCast(oDR("DT_HR_RETORNO_GEOAPI"), DateTime?) Else obj._DtHrRetornoGeoAPI = New DateTime?()
        If oDR("SUCESSO_GEOAPI") IsNot DBNull.Value Then obj._SucessoGeoAPI = DirectCast(oDR("SUCESSO_GEOAPI"), Boolean?) Else obj._SucessoGeoAPI = New Boolean?()
        If oDR("RETORNOU_ENDERECO_GEOAPI") IsNot DBNull.Value Then obj._RetornouEnderecoGeoAPI = DirectCast(oDR("RETORNOU_ENDERECO_GEOAPI"), Boolean?) Else obj._RetornouEnderecoGeoAPI = New Boolean?()
        If oDR("ERRO_GEOAPI") IsNot DBNull.Value Then obj._ErroGeoAPI = CStr(oDR("ERRO_GEOAPI")) Else obj._ErroGeoAPI = Nothing
        If oDR("LATITUDE") IsNot DBNull.Value Then obj._Latitude = DirectCast(oDR("LATITUDE"), Decimal?) Else obj._Latitude = New Decimal?()
        If oDR("LONGITUDE") IsNot DBNull.Value Then obj._Longitude = DirectCast(oDR("LONGITUDE"), Decimal?) Else obj._Longitude = New Decimal?()
        If oDR("RAIO") IsNot DBNull.Value Then obj._Raio = DirectCast(oDR("RAIO"), Decimal?) Else obj._Raio = New Decimal?()
        If oDR("ESTACAO") IsNot DBNull.Value Then obj._Estacao = CStr(oDR("ESTACAO")) Else obj._Estacao = Nothing
        If oDR("COD_USUARIO") IsNot DBNull.Value Then obj._CodUsuario = DirectCast(oDR("COD_USUARIO"), Integer?) Else obj._CodUsuario = New Integer?()
        ' TSTAMP arrives as an int only because SqlSelect casts it; the same value is later sent
        ' back by Salva for the concurrency check.
        If oDR("TSTAMP") IsNot DBNull.Value Then obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?) Else obj._Tstamp = New Integer?()
    End Sub
#End Region

#Region "Salva Log de Integração"
    ''' <summary>
    ''' Salva os dados do Log de Integração GTLoc.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOLogIntegracaoGTLoc, Optional ByVal Trans As Object = Nothing)
        ' bExternalTrans True means the caller supplied Trans. In that case this method
        ' neither commits, rolls back nor releases the connection. When it is False, the method
        ' opens and owns its own transaction.
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim blnInsert As Boolean
        Dim bExternalTrans As Boolean

        ' Without a caller transaction, the connection comes from obj.CurrentDB, and this method
        ' owns both the connection and the transaction it opens below.
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), "Log de Integração"), ex)
            End Try
        Else
            bExternalTrans = True
            ' Trans is read late-bound here and later cast to SqlTransaction, so it must be one.
            oConn = Trans.Connection
        End If

        Try
            If Not bExternalTrans Then
                ' Insert, identity read and TSTAMP read all run in this one transaction, so a
                ' failure in any of them rolls back the row.
                Trans = oConn.BeginTransaction
            End If

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)

                sb = New StringBuilder

                With oCmd
                    ' The command is an INSERT when the object has no code yet or SaveAs is set,
                    ' and an UPDATE otherwise. With SaveAs and an existing code, the row is
                    ' inserted under that explicit code instead of an identity-generated one.
                    If Not obj._CodLogIntegracao.HasValue OrElse obj.SaveAs Then
                        'Insert
                        blnInsert = True
                        ' The column list and the VALUES list must stay in the same order, because
                        ' values are matched to columns by position.
                        sb.Append("INSERT INTO LOG_INTEGRACAO_GTLOC( ")
                        sb.Append("" & vbTab & "COD_LIGACAO ")
                        sb.Append("" & vbTab & ",NUMERO_TENTATIVA ")
                        sb.Append("" & vbTab & ",DT_HR_REQUISICAO_GTLOC ")
                        sb.Append("" & vbTab & ",DT_HR_RETORNO_GTLOC ")
                        sb.Append("" & vbTab & ",SUCESSO_GTLOC ")
                        sb.Append("" & vbTab & ",ERRO_GTLOC ")
                        sb.Append("" & vbTab & ",DT_HR_REQUISICAO_GEOAPI ")
                        sb.Append("" & vbTab & ",DT_HR_RETORNO_GEOAPI ")
                        sb.Append("" & vbTab & ",SUCESSO_GEOAPI ")
                        sb.Append("" & vbTab & ",RETORNOU_ENDERECO_GEOAPI ")
                        sb.Append("" & vbTab & ",ERRO_GEOAPI ")
                        sb.Append("" & vbTab & ",LATITUDE ")
                        sb.Append("" & vbTab & ",LONGITUDE ")
                        sb.Append("" & vbTab & ",RAIO ")
                        sb.Append("" & vbTab & ",ESTACAO ")
                        sb.Append("" & vbTab & ",COD_USUARIO ")

                        sb.Append(") VALUES ( ")

                        sb.Append("" & vbTab & "@COD_LIGACAO ")
                        sb.Append("" & vbTab & ",@NUMERO_TENTATIVA ")
                        sb.Append("" & vbTab & ",@DT_HR_REQUISICAO_GTLOC ")
                        sb.Append("" & vbTab & ",@DT_HR_RETORNO_GTLOC ")
                        sb.Append("" & vbTab & ",@SUCESSO_GTLOC ")
                        sb.Append("" & vbTab & ",@ERRO_GTLOC ")
                        sb.Append("" & vbTab & ",@DT_HR_REQUISICAO_GEOAPI ")
                        sb.Append("" & vbTab & ",@DT_HR_RETORNO_GEOAPI ")
                        sb.Append("" & vbTab & ",@SUCESSO_GEOAPI ")
                        sb.Append("" & vbTab & ",@RETORNOU_ENDERECO_GEOAPI ")
                        sb.Append("" & vbTab & ",@ERRO_GEOAPI ")
                        sb.Append("" & vbTab & ",@LATITUDE ")
                        sb.Append("" & vbTab & ",@LONGITUDE ")
                        sb.Append("" & vbTab & ",@RAIO ")
                        sb.Append("" & vbTab & ",@ESTACAO ")
                        sb.Append("" & vbTab & ",@COD_USUARIO ")

                        sb.Append(") ")

                        ' Two Replace calls splice the key into both lists right after
                        ' COD_LIGACAO. For example, "\tCOD_LIGACAO \t,NUMERO_TENTATIVA" becomes
                        ' "\tCOD_LIGACAO ,COD_LOG_INTEGRACAO \t,NUMERO_TENTATIVA". The search
                        ' texts differ by the @, so each Replace hits only its own list. blnInsert
                        ' is cleared so that @@IDENTITY is not read afterwards, since the key is
                        ' already known.
                        If obj.SaveAs AndAlso obj._CodLogIntegracao.HasValue Then
                            blnInsert = False
                            sb.Replace(vbTab & "COD_LIGACAO ", vbTab & "COD_LIGACAO ,COD_LOG_INTEGRACAO ")
                            sb.Replace(vbTab & "@COD_LIGACAO ", vbTab & "@COD_LIGACAO ,@COD_LOG_INTEGRACAO ")
                        End If
                    Else
                        'Update
                        sb.Append("UPDATE LOG_INTEGRACAO_GTLOC SET ")
                        sb.Append("" & vbTab & "COD_LIGACAO = @COD_LIGACAO ")
                        sb.Append("" & vbTab & ",NUMERO_TENTATIVA = @NUMERO_TENTATIVA ")
                        sb.Append("" & vbTab & ",DT_HR_REQUISICAO_GTLOC = @DT_HR_REQUISICAO_GTLOC ")
                        sb.Append("" & vbTab & ",DT_HR_RETORNO_GTLOC = @DT_HR_RETORNO_GTLOC ")
                        sb.Append("" & vbTab & ",SUCESSO_GTLOC = @SUCESSO_GTLOC ")
                        sb.Append("" & vbTab & ",ERRO_GTLOC = @ERRO_GTLOC ")
                        sb.Append("" & vbTab & ",DT_HR_REQUISICAO_GEOAPI = @DT_HR_REQUISICAO_GEOAPI ")
                        sb.Append("" & vbTab & ",DT_HR_RETORNO_GEOAPI = @DT_HR_RETORNO_GEOAPI ")
                        sb.Append("" & vbTab & ",SUCESSO_GEOAPI = @SUCESSO_GEOAPI ")
                        sb.Append("" & vbTab & ",RETORNOU_ENDERECO_GEOAPI = @RETORNOU_ENDERECO_GEOAPI ")
                        sb.Append("" & vbTab & ",ERRO_GEOAPI = @ERRO_GEOAPI ")
                        sb.Append("" & vbTab & ",LATITUDE = @LATITUDE ")
                        sb.Append("" & vbTab & ",LONGITUDE = @LONGITUDE ")
                        sb.Append("" & vbTab & ",RAIO = @RAIO ")
                        sb.Append("" & vbTab & ",ESTACAO = @ESTACAO ")
                        sb.Append("" & vbTab & ",COD_USUARIO = @COD_USUARIO ")

                        ' The update matches both the key and the stamp read when the object was
                        ' loaded or last saved. If another save changed the row in between, the
                        ' stamp differs, no row is affected, and the zero-row check below reports
                        ' the data as changed.
                        sb.Append("WHERE" & vbTab & "COD_LOG_INTEGRACAO = @COD_LOG_INTEGRACAO ")
                        .Parameters.AddWithValue("@COD_LOG_INTEGRACAO", obj._CodLogIntegracao.Value)

                        sb.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' The explicit key parameter is needed only by the SaveAs insert; the update
                    ' branch has already added its own @COD_LOG_INTEGRACAO.
                    If obj.SaveAs AndAlso obj._CodLogIntegracao.HasValue Then
                        .Parameters.AddWithValue("@COD_LOG_INTEGRACAO", obj._CodLogIntegracao.Value)
                    End If
                    ' Each field follows one pattern: a value that is present goes in through
                    ' AddWithValue, and a missing one goes in as a typed parameter set to
                    ' DBNull.Value, because a parameter with no value would not be sent and the
                    ' query would fail. Both branches are needed so that every @ name in the SQL
                    ' text is always defined.
                    If obj._CodLigacao.HasValue Then
                        .Parameters.AddWithValue("@COD_LIGACAO", obj._CodLigacao.Value)
                    Else
                        .Parameters.Add("@COD_LIGACAO", SqlDbType.Int)
                        .Parameters("@COD_LIGACAO").Value = DBNull.Value
                    End If
                    If obj._NumeroTentativa.HasValue Then
                        .Parameters.AddWithValue("@NUMERO_TENTATIVA", obj._NumeroTentativa.Value)
                    Else
                        .Parameters.Add("@NUMERO_TENTATIVA", SqlDbType.Int)
                        .Parameters("@NUMERO_TENTATIVA").Value = DBNull.Value
                    End If
                    If obj._DtHrRequisicaoGtLoc.HasValue Then
                        .Parameters.AddWithValue("@DT_HR_REQUISICAO_GTLOC", obj._DtHrRequisicaoGtLoc.Value)
                    Else
                        .Parameters.Add("@DT_HR_REQUISICAO_GTLOC", SqlDbType.DateTime)
                        .Parameters("@DT_HR_REQUISICAO_GTLOC").Value = DBNull.Value
                    End If
                    If obj._DtHrRetornoGtLoc.HasValue Then
                        .Parameters.AddWithValue("@DT_HR_RETORNO_GTLOC", obj._DtHrRetornoGtLoc.Value)
                    Else
                        .Parameters.Add("@DT_HR_RETORNO_GTLOC", SqlDbType.DateTime)
                        .Parameters("@DT_HR_RETORNO_GTLOC").Value = DBNull.Value
                    End If
                    If obj._SucessoGtLoc.HasValue Then
                        .Parameters.AddWithValue("@SUCESSO_GTLOC", obj._SucessoGtLoc.Value)
                    Else
                        .Parameters.Add("@SUCESSO_GTLOC", SqlDbType.Bit)
                        .Parameters("@SUCESSO_GTLOC").Value = DBNull.Value
                    End If
                    ' Empty strings are stored as NULL, just as Nothing is, so a record saved with
                    ' ErroGtLoc = "" loads back with Nothing.
                    If Not String.IsNullOrEmpty(obj._ErroGtLoc) Then
                        .Parameters.AddWithValue("@ERRO_GTLOC", obj._ErroGtLoc)
                    Else
                        .Parameters.Add("@ERRO_GTLOC", SqlDbType.VarChar)
                        .Parameters("@ERRO_GTLOC").Value = DBNull.Value
                    End If
                    If obj._DtHrRequisicaoGeoAPI.HasValue Then
                        .Parameters.AddWithValue("@DT_HR_REQUISICAO_GEOAPI", obj._DtHrRequisicaoGeoAPI.Value)
                    Else
                        .Parameters.Add("@DT_HR_REQUISICAO_GEOAPI", SqlDbType.DateTime)
                        .Parameters("@DT_HR_REQUISICAO_GEOAPI").Value = DBNull.Value
                    End If
                    If obj._DtHrRetornoGeoAPI.HasValue Then
                        .Parameters.AddWithValue("@DT_HR_RETORNO_GEOAPI", obj._DtHrRetornoGeoAPI.Value)
                    Else
                        .Parameters.Add("@DT_HR_RETORNO_GEOAPI", SqlDbType.DateTime)
                        .Parameters("@DT_HR_RETORNO_GEOAPI").Value = DBNull.Value
                    End If
                    If obj._SucessoGeoAPI.HasValue Then
                        .Parameters.AddWithValue("@SUCESSO_GEOAPI", obj._SucessoGeoAPI.Value)
                    Else
                        .Parameters.Add("@SUCESSO_GEOAPI", SqlDbType.Bit)
                        .Parameters("@SUCESSO_GEOAPI").Value = DBNull.Value
                    End If
                    If obj._RetornouEnderecoGeoAPI.HasValue Then
                        .Parameters.AddWithValue("@RETORNOU_ENDERECO_GEOAPI", obj._RetornouEnderecoGeoAPI.Value)
                    Else
                        .Parameters.Add("@RETORNOU_ENDERECO_GEOAPI", SqlDbType.Bit)
                        .Parameters("@RETORNOU_ENDERECO_GEOAPI").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._ErroGeoAPI) Then
                        .Parameters.AddWithValue("@ERRO_GEOAPI", obj._ErroGeoAPI)
                    Else
                        .Parameters.Add("@ERRO_GEOAPI", SqlDbType.VarChar)
                        .Parameters("@ERRO_GEOAPI").Value = DBNull.Value
                    End If
                    If obj._Latitude.HasValue Then
                        .Parameters.AddWithValue("@LATITUDE", obj._Latitude.Value)
                    Else
                        .Parameters.Add("@LATITUDE", SqlDbType.Decimal)
                        .Parameters("@LATITUDE").Value = DBNull.Value
                    End If
                    If obj._Longitude.HasValue Then
                        .Parameters.AddWithValue("@LONGITUDE", obj._Longitude.Value)
                    Else
                        .Parameters.Add("@LONGITUDE", SqlDbType.Decimal)
                        .Parameters("@LONGITUDE").Value = DBNull.Value
                    End If
                    If obj._Raio.HasValue Then
                        .Parameters.AddWithValue("@RAIO", obj._Raio.Value)
                    Else
                        .Parameters.Add("@RAIO", SqlDbType.Decimal)
                        .Parameters("@RAIO").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Estacao) Then
                        .Parameters.AddWithValue("@ESTACAO", obj._Estacao)
                    Else
                        .Parameters.Add("@ESTACAO", SqlDbType.VarChar)
                        .Parameters("@ESTACAO").Value = DBNull.Value
                    End If
                    If obj._CodUsuario.HasValue Then
                        .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
                    Else
                        .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
                        .Parameters("@COD_USUARIO").Value = DBNull.Value
                    End If

                    .CommandText = sb.ToString
                    ' Zero affected rows counts as a concurrency conflict: on update, the stamp or
                    ' key no longer matches. Only an owned transaction is rolled back here; a
                    ' caller's transaction is left for the caller. Exit Try skips the identity and
                    ' stamp reads but still runs the Finally block, and the held error is thrown
                    ' after it.
                    If .ExecuteNonQuery = 0 Then
                        oErr = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), "Log de Integração"))
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                ' @@IDENTITY returns the last identity value generated on this connection's
                ' session. It is read immediately, on the same command and transaction, so no
                ' other insert on this session can come in between.
                If blnInsert Then
                    'Recupera o Identity para a propriedade
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodLogIntegracao = CInt(oCmd.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value. A SaveAs copy keeps its source's stamp.
                If Not obj.SaveAs Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM LOG_INTEGRACAO_GTLOC WHERE COD_LOG_INTEGRACAO = @COD_LOG_INTEGRACAO"
                    oCmd.Parameters.AddWithValue("@COD_LOG_INTEGRACAO", obj._CodLogIntegracao.Value)
                    obj._Tstamp = CInt(oCmd.ExecuteScalar())
                End If
            End Using

            ' Commit happens only after the write and both read-backs have succeeded, and only for
            ' a transaction this method opened.
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' The two duplicate-key error numbers become an "already registered" message, and
            ' every other SQL error becomes a generic save error; the SqlException stays the inner
            ' exception.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then 'Unique Key 
                oErr = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), "Log de Integração", String.Empty), ex)
            Else
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), "Log de Integração"), ex)
            End If
            ' Trans.Connection becomes Nothing once a SqlTransaction is completed or no longer
            ' usable, so Rollback is attempted only while it is still live. Rollback never touches
            ' a caller-supplied transaction.
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oErr
        Catch ex As Exception
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), "Log de Integração"), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oErr
        Finally
            ' After a failed insert, the code is cleared again, so the object is not left holding
            ' an identity from a rolled-back row. This runs before the connection is released, on
            ' every exit path.
            If blnInsert AndAlso oErr IsNot Nothing Then obj._CodLogIntegracao = Nothing
            If Not bExternalTrans Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try
        If Not oErr Is Nothing Then
            Throw oErr
        End If
    End Sub
#End Region

#Region "Remove Log de Integração"
    ''' <summary>
    ''' Remove o registro de Log de Integração GTLoc.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOLogIntegracaoGTLoc, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim oCmd As SqlClient.SqlCommand
        Dim sb As StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), "Log de Integração"), ex)
            End Try
        Else
            bExternalTrans = True
            oConn = Trans.Connection
        End If

        Try
            If Not bExternalTrans Then
                ' The delete runs inside a transaction even when it is the only statement, so that
                ' this method commits or rolls back the same way Salva does.
                Trans = oConn.BeginTransaction
            End If

            oCmd = New SqlClient.SqlCommand
            Try
                oCmd.Connection = oConn
                oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)

                With oCmd
                    sb = New StringBuilder
                    sb.Append("DELETE FROM LOG_INTEGRACAO_GTLOC ")
                    sb.Append("WHERE" & vbTab & "COD_LOG_INTEGRACAO = @COD_LOG_INTEGRACAO ")

                    .Parameters.AddWithValue("@COD_LOG_INTEGRACAO", obj._CodLogIntegracao.Value)

                    .CommandText = sb.ToString
                    .ExecuteNonQuery()
                End With
            Finally
                ' The inner Finally disposes the command even when ExecuteNonQuery throws; the
                ' outer Catch then handles rollback.
                If oCmd IsNot Nothing Then
                    oCmd.Dispose()
                End If
            End Try

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' A foreign-key dependency error becomes a dedicated message, so a row still
            ' referenced elsewhere is reported as in use rather than as a generic failure.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), "Log de Integração"), ex)
            Else
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), "Log de Integração"), ex)
            End If
            ' Unlike Salva, the error is held and not thrown here, so that the owned connection is
            ' released below before the exception leaves the method.
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), "Log de Integração"), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        If Not bExternalTrans Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not oErr Is Nothing Then
            Throw oErr
        End If
    End Sub
#End Region

#Region "Carrega lista de Logs de Integração"
    ''' <summary>
    ''' Carrega a lista de Logs de Integração GTLoc atravéz dos parâmetros passados.
    ''' </summary>
    ''' <param name="Filtro">Filtro a ser utilizado para carregar o Log de Integração GTLoc</param>
    ''' <param name="nMaxReg">Parâmetro opicional com o número máximo de registro que o sistema vai retornar.</param>
    Public Shared Function CarregaList(ByVal Filtro As FiltroLogIntegracaoGTLoc,
                                      Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing,
                                      Optional ByVal UseDB As eDatabases = eDatabases.Producao) As List(Of BOLogIntegracaoGTLoc)
        Dim oCmd As SqlClient.SqlCommand
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim obj As BOLogIntegracaoGTLoc
        Dim lObj As List(Of BOLogIntegracaoGTLoc) = New List(Of BOLogIntegracaoGTLoc)

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), "Log de Integração"), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            oCmd = New SqlClient.SqlCommand
            Try
                sb = New StringBuilder
                sb.Append(SqlSelect)

                ' TOP goes in by text replacement; for example, nMaxReg = 50 turns
                ' "SELECT\tCOD_LOG_INTEGRACAO" into "SELECT TOP 50\tCOD_LOG_INTEGRACAO". Combined
                ' with the ORDER BY, this keeps the 50 lowest matching codes.
                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' bWhere starts False, since SqlSelect has no WHERE of its own. The filters write
                ' straight into oCmd's parameters, so the command must exist before this call and
                ' must be the one executed.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                sb.Append("ORDER BY P.COD_LOG_INTEGRACAO ")

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If
                oDR = oCmd.ExecuteReader()

                ' Each row gets a fresh object, so no values carry over from one record to the
                ' next.
                While oDR.Read()
                    obj = New BOLogIntegracaoGTLoc
                    CarregaDR(oDR, obj)
                    lObj.Add(obj)
                End While
                oDR.Close()
                oDR = Nothing
            Finally
                If Not oCmd Is Nothing Then
                    oCmd.Dispose()
                End If
            End Try
        Catch ex As Exception
            ' On failure, the partially filled list is dropped, and only the wrapped exception
            ' reaches the caller, after the connection is released.
            DBControl.FechaDataReader(oDR)
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), "Log de Integração"), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not oErr Is Nothing Then
            Throw oErr
        End If
        Return lObj
    End Function
#End Region
End Class
