' Reads and writes ANDAMENTOS rows for BOAndamento objects, and builds filtered result sets over
' that table for several screens. The single-row loaders and CarregaLista select columns shaped
' like SqlSelect and pass each row to CarregaDR, which copies the columns into the object's
' underscore fields; the DataTable loaders join extra tables and return the raw rows. Every
' filtered query hands its StringBuilder and command to MontaFiltros, so the SELECT and FROM text,
' with alias P, must be complete before that call, and ORDER BY is appended after it. Apart from
' CarregaDTCEIC, which leaves the connection to a BOOpcoes object, each method either borrows a
' passed transaction's connection and leaves it open, or takes one from GetDBConnection and hands
' it to ReleaseDBConnection. Salva and Remove open their own transaction when none is passed, and
' Salva refuses updates when the row's TSTAMP, read as INT, no longer matches the object's.
Imports System.Text
Imports HBO = EVTADOR
Imports PBO = SAPHPBO
Imports System.Data.SqlClient
Imports System.Math


''' <summary>
''' Every member shown is Shared and gets its object, filter or transaction through arguments, so no
''' state is kept in this class between calls.
''' </summary>
Public Class DBAndamento
    Friend BOAndamento As Object

    ''' <summary>
    ''' Loads the row whose COD_ANDAMENTO equals CodAndamento into obj and returns True. When no row
    ''' matches it returns False and leaves obj untouched. Trans is late-bound: when given, its
    ''' Connection is used, the command is enlisted in it, and the connection stays open for the
    ''' caller. Otherwise a connection for obj.CurrentDB is obtained and then released before
    ''' returning. bNoLock adds the WITH(NOLOCK) hint, so the read takes no shared locks and can see
    ''' uncommitted changes.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOAndamento, ByVal CodAndamento As Integer, ByVal bNoLock As Boolean, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oCn As SqlConnection = Nothing
        Dim sbSQL As System.Text.StringBuilder
        Dim exReturn As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bReturn As Boolean = False

        ' A connection failure is rethrown at once with the connection message, since nothing has
        ' been opened yet that would need releasing.
        If Trans Is Nothing Then
            Try
                oCn = GetDBConnection(obj.CurrentDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)
            End Try
        Else
            ' Trans must expose a Connection that converts to SqlConnection, which a
            ' SqlTransaction does; the call is resolved at run time because Trans is typed Object.
            oCn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            sbSQL = New System.Text.StringBuilder
            sbSQL.Append(SqlSelect)
            ' The hint lands right after the table name because SqlSelect ends with 'FROM
            ' ANDAMENTOS ' and the WHERE is appended after it.
            If bNoLock Then
                sbSQL.Append(" WITH(NOLOCK) ")
            End If
            sbSQL.Append("WHERE  COD_ANDAMENTO = @COD_ANDAMENTO ")

            Using oCmd As SqlCommand = New SqlCommand(sbSQL.ToString, oCn)
                ' The key goes in as a parameter, so the SQL text stays the same for every code.
                oCmd.Parameters.AddWithValue("@COD_ANDAMENTO", CodAndamento)

                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                ' Only the first row is read; a COD_ANDAMENTO is expected to match at most one
                ' row.
                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bReturn = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using

        Catch ex As System.Exception
            ' The error is held in exReturn rather than thrown here, so the connection release
            ' below still runs. oDR is still Nothing when ExecuteReader itself failed, and it is
            ' handed to FechaDataReader either way.
            FechaDataReader(oDR)
            exReturn = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)
        End Try

        ' Only a connection this method obtained is released; a borrowed connection belongs to
        ' whoever owns the transaction.
        If Trans Is Nothing Then
            ReleaseDBConnection(oCn)
        End If

        ' The wrapped error is raised only after cleanup, with the original exception kept as its
        ' InnerException.
        If Not exReturn Is Nothing Then Throw exReturn

        Return bReturn
    End Function


    ''' <summary>
    ''' Finds the ANDAMENTOS row whose COD_CHAMADO is shared with a LIGACOES row whose PRV_CNN
    ''' equals pPRV_CNN, fills obj from it and returns True. CodLigacao receives that LIGACOES row's
    ''' COD_LIGACAO, or Nothing when it is NULL. When no row matches, the method returns False and
    ''' CodLigacao keeps the value passed in, because it is assigned only after a successful Read.
    ''' </summary>
    Public Shared Function CarregaPRVCNN(ByRef obj As BOAndamento, ByVal pPRV_CNN As String, ByRef CodLigacao As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oCn As SqlConnection = Nothing
        Dim sbSQL As System.Text.StringBuilder
        Dim exReturn As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bReturn As Boolean = False

        If Trans Is Nothing Then
            Try
                oCn = GetDBConnection(obj.CurrentDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)
            End Try
        Else
            oCn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            sbSQL = New System.Text.StringBuilder
            ' The column list mirrors SqlSelect, so CarregaDR finds every name it reads. The
            ' columns qualified with A are taken from ANDAMENTOS rather than from the joined
            ' LIGACOES row.
            sbSQL.Append("SELECT top 1 BAIRRO ")
            sbSQL.Append("	,CIDADE ")
            sbSQL.Append("	,COD_ANDAMENTO ")
            sbSQL.Append("	,A.COD_CHAMADO ")
            sbSQL.Append("	,COD_DECISAO ")
            sbSQL.Append("	,COD_DESTINO ")
            sbSQL.Append("	,A.COD_LIGACAO ")
            sbSQL.Append("	,COD_ORIGEM ")
            sbSQL.Append("	,COD_REGIAO ")
            sbSQL.Append("	,DATAHORA_PREVISTA ")
            sbSQL.Append("	,DECISAO_STR ")
            sbSQL.Append("	,DECISAO_VAL ")
            sbSQL.Append("	,DESC_EVENTO ")
            sbSQL.Append("	,DESCRICAO ")
            sbSQL.Append("	,A.ENDERECO ")
            sbSQL.Append("	,EQUIPE ")
            sbSQL.Append("	,EQUIPE_RESERVADA ")
            sbSQL.Append("	,EVENTO ")
            sbSQL.Append("	,GPS_QUALIDADE ")
            sbSQL.Append("	,GRAVIDADE ")
            sbSQL.Append("	,A.HORA_INICIO ")
            sbSQL.Append("	,HORARIO_DECISAO ")
            sbSQL.Append("	,HORARIO_EVENTO ")
            sbSQL.Append("	,MEDICO ")
            sbSQL.Append("	,MOTIVO ")
            sbSQL.Append("	,NOME_REGIAO ")
            sbSQL.Append("	,NR_EQUIPES ")
            sbSQL.Append("	,NR_PACIENTES ")
            sbSQL.Append("	,A.NUMERAL ")
            sbSQL.Append("	,PACIENTE1 ")
            sbSQL.Append("	,PAIS ")
            sbSQL.Append("	,REFERENCIA ")
            sbSQL.Append("	,SITUACAO ")
            sbSQL.Append("	,SITUACAO_STR ")
            sbSQL.Append("	,TARM ")
            sbSQL.Append("	,TIPO_TRANSF ")
            sbSQL.Append("	,CAST(A.TSTAMP AS INT) AS [TSTAMP] ")
            ' The LIGACOES key is aliased COD_LIGACAO2 so it does not collide with
            ' ANDAMENTOS.COD_LIGACAO, which CarregaDR reads under the plain name.
            sbSQL.Append("	, L.COD_LIGACAO COD_LIGACAO2 ")
            sbSQL.Append(" , (SELECT CH.COD_SERVICO FROM CHAMADOS CH WHERE CH.COD_CHAMADO = A.COD_CHAMADO) AS COD_SERVICO_APOIO ")

            ' Both tables are always read WITH(NOLOCK) here, unlike Carrega, where the hint
            ' depends on bNoLock.
            sbSQL.Append("FROM	ANDAMENTOS A  WITH(NOLOCK) ")
            sbSQL.Append("inner join LIGACOES l   WITH(NOLOCK) on A.COD_CHAMADO = L.COD_CHAMADO ")
            sbSQL.Append("WHERE L.PRV_CNN = @PRV_CNN ")
            ' TOP 1 with descending COD_LIGACAO picks the highest-numbered matching call. If
            ' LIGACOES rows 10 and 12 share the PRV_CNN, the row joined to 12 is used and
            ' CodLigacao becomes 12. When that chamado has several ANDAMENTOS rows, this ordering
            ' does not decide which of them comes first.
            sbSQL.Append("order by l.COD_LIGACAO desc ")

            Using oCmd As SqlCommand = New SqlCommand(sbSQL.ToString, oCn)
                oCmd.Parameters.AddWithValue("@PRV_CNN", pPRV_CNN)

                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bReturn = True
                    CarregaDR(oDR, obj)
                    ' The DBNull check comes first because DirectCast can unbox a boxed Integer
                    ' into Nullable(Of Integer) but cannot convert DBNull.
                    If oDR("COD_LIGACAO2") IsNot DBNull.Value Then
                        CodLigacao = DirectCast(oDR("COD_LIGACAO2"), Nullable(Of Integer))
                    Else
                        CodLigacao = Nothing
                    End If
                End If
                oDR.Close()
            End Using

        Catch ex As System.Exception
            FechaDataReader(oDR)
            exReturn = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oCn)
        End If

        If Not exReturn Is Nothing Then Throw exReturn

        Return bReturn
    End Function


    ''' <summary>
    ''' Loads into obj the first ANDAMENTOS row whose COD_CHAMADO equals CodChamado. The result is a
    ''' Boolean boxed as Object: True when a row was found, False otherwise. There is no ORDER BY,
    ''' so when a chamado has several rows the database decides which one is read.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOAndamento, ByVal CodChamado As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing) As Object
        Dim oCn As SqlConnection = Nothing
        Dim sbSQL As System.Text.StringBuilder
        Dim exReturn As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bReturn As Boolean = False

        If Trans Is Nothing Then
            Try
                oCn = GetDBConnection(obj.CurrentDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)
            End Try
        Else
            oCn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sbSQL = New System.Text.StringBuilder
                sbSQL.Append(SqlSelect)
                sbSQL.Append("WHERE  COD_CHAMADO = @COD_CHAMADO ")
                ' CodChamado.Value throws when CodChamado is Nothing. Because this line is inside
                ' the Try, that error reaches the caller as the load ApplicationException rather
                ' than as a raw InvalidOperationException.
                oCmd.Parameters.AddWithValue("@COD_CHAMADO", CodChamado.Value)

                oCmd.CommandText = sbSQL.ToString
                oCmd.Connection = oCn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bReturn = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing oDR after Close means a later exception in this Try does not hand an
                ' already closed reader to FechaDataReader.
                oDR = Nothing
            End Using

        Catch ex As System.Exception
            FechaDataReader(oDR)
            exReturn = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oCn)
        End If

        If Not exReturn Is Nothing Then Throw exReturn

        Return bReturn
    End Function

    ''' <summary>
    ''' Appends one SQL condition to sb for each set property of Filtro, and adds the matching
    ''' parameters to oCmd. bWhere tells whether sb already holds a WHERE: the first condition is
    ''' prefixed with WHERE and sets the flag, later ones get AND, and the updated flag goes back to
    ''' the caller. The conditions use alias P, and the Destino filter uses LD, so the caller's FROM
    ''' must define those aliases. A Nothing Filtro appends nothing.
    ''' </summary>
    Public Shared Sub MontaFiltros(ByVal Filtro As FiltroAndamento,
                                   ByRef sb As System.Text.StringBuilder,
                                   ByRef oCmd As SqlCommand,
                                   ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            ' Text filters use LIKE with the value as given, so the caller supplies any % or _
            ' wildcards; without them the whole text must match. In VB a Nothing string compares
            ' equal to String.Empty, so Nothing also skips the condition.
            If Filtro.Bairro <> String.Empty Then
                ' In a single-line If, all the colon-joined statements after Then belong to the
                ' Then part, so bWhere becomes True only when WHERE is written and the Else part
                ' writes AND. Every condition below repeats this pattern.
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.BAIRRO LIKE @Bairro ")
                oCmd.Parameters.AddWithValue("@Bairro", Filtro.Bairro)
            End If
            If Filtro.Cidade <> String.Empty Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.CIDADE LIKE @Cidade ")
                oCmd.Parameters.AddWithValue("@Cidade", Filtro.Cidade)
            End If
            ' Numeric and date filters are nullable, and Nothing means no condition. A field may
            ' come as an exact value plus I (>=) and F (<=) bounds, all ANDed together and
            ' inclusive. CodAndamentoI 100 with CodAndamentoF 200 yields 'P.COD_ANDAMENTO >=
            ' @CodAndamentoI AND P.COD_ANDAMENTO <= @CodAndamentoF'.
            If Not Filtro.CodAndamento Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_ANDAMENTO = @CodAndamento ")
                oCmd.Parameters.AddWithValue("@CodAndamento", Filtro.CodAndamento)
            End If
            If Not Filtro.CodAndamentoI Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_ANDAMENTO >= @CodAndamentoI ")
                oCmd.Parameters.AddWithValue("@CodAndamentoI", Filtro.CodAndamentoI)
            End If
            If Not Filtro.CodAndamentoF Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_ANDAMENTO <= @CodAndamentoF ")
                oCmd.Parameters.AddWithValue("@CodAndamentoF", Filtro.CodAndamentoF)
            End If
            If Not Filtro.CodChamado Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_CHAMADO = @CodChamado ")
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado)
            End If
            If Not Filtro.CodChamadoI Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_CHAMADO >= @CodChamadoI ")
                oCmd.Parameters.AddWithValue("@CodChamadoI", Filtro.CodChamadoI)
            End If
            If Not Filtro.CodChamadoF Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_CHAMADO <= @CodChamadoF ")
                oCmd.Parameters.AddWithValue("@CodChamadoF", Filtro.CodChamadoF)
            End If
            If Not Filtro.CodDecisao Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_DECISAO = @CodDecisao ")
                oCmd.Parameters.AddWithValue("@CodDecisao", Filtro.CodDecisao)
            End If
            If Not Filtro.CodDecisaoI Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_DECISAO >= @CodDecisaoI ")
                oCmd.Parameters.AddWithValue("@CodDecisaoI", Filtro.CodDecisaoI)
            End If
            If Not Filtro.CodDecisaoF Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_DECISAO <= @CodDecisaoF ")
                oCmd.Parameters.AddWithValue("@CodDecisaoF", Filtro.CodDecisaoF)
            End If
            If Not Filtro.CodDestino Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_DESTINO = @CodDestino ")
                oCmd.Parameters.AddWithValue("@CodDestino", Filtro.CodDestino)
            End If
            If Not Filtro.CodDestinoI Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_DESTINO >= @CodDestinoI ")
                oCmd.Parameters.AddWithValue("@CodDestinoI", Filtro.CodDestinoI)
            End If
            If Not Filtro.CodDestinoF Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_DESTINO <= @CodDestinoF ")
                oCmd.Parameters.AddWithValue("@CodDestinoF", Filtro.CodDestinoF)
            End If
            If Not Filtro.CodLigacao Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_LIGACAO = @CodLigacao ")
                oCmd.Parameters.AddWithValue("@CodLigacao", Filtro.CodLigacao)
            End If
            If Not Filtro.CodLigacaoI Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_LIGACAO >= @CodLigacaoI ")
                oCmd.Parameters.AddWithValue("@CodLigacaoI", Filtro.CodLigacaoI)
            End If
            If Not Filtro.CodLigacaoF Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_LIGACAO <= @CodLigacaoF ")
                oCmd.Parameters.AddWithValue("@CodLigacaoF", Filtro.CodLigacaoF)
            End If
            If Not Filtro.CodOrigem Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_ORIGEM = @CodOrigem ")
                oCmd.Parameters.AddWithValue("@CodOrigem", Filtro.CodOrigem)
            End If
            If Not Filtro.CodOrigemI Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_ORIGEM >= @CodOrigemI ")
                oCmd.Parameters.AddWithValue("@CodOrigemI", Filtro.CodOrigemI)
            End If
            If Not Filtro.CodOrigemF Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_ORIGEM <= @CodOrigemF ")
                oCmd.Parameters.AddWithValue("@CodOrigemF", Filtro.CodOrigemF)
            End If
            If Not Filtro.CodRegiaoI Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_REGIAO >= @CodRegiaoI ")
                oCmd.Parameters.AddWithValue("@CodRegiaoI", Filtro.CodRegiaoI)
            End If
            If Not Filtro.CodRegiaoF Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_REGIAO <= @CodRegiaoF ")
                oCmd.Parameters.AddWithValue("@CodRegiaoF", Filtro.CodRegiaoF)
            End If
            ' The exact planned time is compared for equality including the time part, unlike the
            ' DatahoraPrevistaI and DatahoraPrevistaF bounds handled later.
            If Not Filtro.DatahoraPrevista Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.DATAHORA_PREVISTA = @DatahoraPrevista ")
                oCmd.Parameters.AddWithValue("@DatahoraPrevista", Filtro.DatahoraPrevista)
            End If
            If Filtro.DecisaoStr <> String.Empty Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.DECISAO_STR LIKE @DecisaoStr ")
                oCmd.Parameters.AddWithValue("@DecisaoStr", Filtro.DecisaoStr)
            End If
            If Not Filtro.DecisaoVal Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.DECISAO_VAL = @DecisaoVal ")
                oCmd.Parameters.AddWithValue("@DecisaoVal", Filtro.DecisaoVal)
            End If
            If Not Filtro.DecisaoValI Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.DECISAO_VAL >= @DecisaoValI ")
                oCmd.Parameters.AddWithValue("@DecisaoValI", Filtro.DecisaoValI)
            End If
            If Not Filtro.DecisaoValF Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.DECISAO_VAL <= @DecisaoValF ")
                oCmd.Parameters.AddWithValue("@DecisaoValF", Filtro.DecisaoValF)
            End If
            If Filtro.DescEvento <> String.Empty Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.DESC_EVENTO LIKE @DescEvento ")
                oCmd.Parameters.AddWithValue("@DescEvento", Filtro.DescEvento)
            End If
            If Filtro.Descricao <> String.Empty Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.DESCRICAO LIKE @Descricao ")
                oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
            End If
            If Filtro.Endereco <> String.Empty Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.ENDERECO LIKE @Endereco ")
                oCmd.Parameters.AddWithValue("@Endereco", Filtro.Endereco)
            End If
            If Filtro.Equipe <> String.Empty Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.EQUIPE LIKE @Equipe ")
                oCmd.Parameters.AddWithValue("@Equipe", Filtro.Equipe)
            End If
            ' AddWithValue infers the SQL type from the boxed value, so a Boolean is sent as a bit
            ' parameter.
            If Not Filtro.EquipeReservada Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.EQUIPE_RESERVADA = @EquipeReservada ")
                oCmd.Parameters.AddWithValue("@EquipeReservada", Filtro.EquipeReservada)
            End If
            If Filtro.Evento <> String.Empty Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.EVENTO LIKE @Evento ")
                oCmd.Parameters.AddWithValue("@Evento", Filtro.Evento)
            End If
            If Not Filtro.GpsQualidade Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.GPS_QUALIDADE = @GpsQualidade ")
                oCmd.Parameters.AddWithValue("@GpsQualidade", Filtro.GpsQualidade)
            End If
            If Not Filtro.GpsQualidadeI Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.GPS_QUALIDADE >= @GpsQualidadeI ")
                oCmd.Parameters.AddWithValue("@GpsQualidadeI", Filtro.GpsQualidadeI)
            End If
            If Not Filtro.GpsQualidadeF Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.GPS_QUALIDADE <= @GpsQualidadeF ")
                oCmd.Parameters.AddWithValue("@GpsQualidadeF", Filtro.GpsQualidadeF)
            End If
            If Not Filtro.Gravidade Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.GRAVIDADE = @Gravidade ")
                oCmd.Parameters.AddWithValue("@Gravidade", Filtro.Gravidade)
            End If
            If Not Filtro.GravidadeI Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.GRAVIDADE >= @GravidadeI ")
                oCmd.Parameters.AddWithValue("@GravidadeI", Filtro.GravidadeI)
            End If
            If Not Filtro.GravidadeF Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.GRAVIDADE <= @GravidadeF ")
                oCmd.Parameters.AddWithValue("@GravidadeF", Filtro.GravidadeF)
            End If
            If Not Filtro.HoraInicio Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.HORA_INICIO = @HoraInicio ")
                oCmd.Parameters.AddWithValue("@HoraInicio", Filtro.HoraInicio)
            End If
            If Not Filtro.HoraInicioI Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.HORA_INICIO >= @HoraInicioI ")
                oCmd.Parameters.AddWithValue("@HoraInicioI", Filtro.HoraInicioI)
            End If
            If Not Filtro.HoraInicioF Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.HORA_INICIO <= @HoraInicioF ")
                oCmd.Parameters.AddWithValue("@HoraInicioF", Filtro.HoraInicioF)
            End If
            If Not Filtro.HorarioDecisao Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.HORARIO_DECISAO = @HorarioDecisao ")
                oCmd.Parameters.AddWithValue("@HorarioDecisao", Filtro.HorarioDecisao)
            End If
            If Not Filtro.HorarioDecisaoI Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.HORARIO_DECISAO >= @HorarioDecisaoI ")
                oCmd.Parameters.AddWithValue("@HorarioDecisaoI", Filtro.HorarioDecisaoI)
            End If
            If Not Filtro.HorarioDecisaoF Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.HORARIO_DECISAO <= @HorarioDecisaoF ")
                oCmd.Parameters.AddWithValue("@HorarioDecisaoF", Filtro.HorarioDecisaoF)
            End If
            If Not Filtro.HorarioEvento Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.HORARIO_EVENTO = @HorarioEvento ")
                oCmd.Parameters.AddWithValue("@HorarioEvento", Filtro.HorarioEvento)
            End If
            If Not Filtro.HorarioEventoI Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.HORARIO_EVENTO >= @HorarioEventoI ")
                oCmd.Parameters.AddWithValue("@HorarioEventoI", Filtro.HorarioEventoI)
            End If
            If Not Filtro.HorarioEventoF Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.HORARIO_EVENTO <= @HorarioEventoF ")
                oCmd.Parameters.AddWithValue("@HorarioEventoF", Filtro.HorarioEventoF)
            End If
            If Filtro.Medico <> String.Empty Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.MEDICO LIKE @Medico ")
                oCmd.Parameters.AddWithValue("@Medico", Filtro.Medico)
            End If
            If Not Filtro.Motivo Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.MOTIVO = @Motivo ")
                oCmd.Parameters.AddWithValue("@Motivo", Filtro.Motivo)
            End If
            If Not Filtro.MotivoI Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.MOTIVO >= @MotivoI ")
                oCmd.Parameters.AddWithValue("@MotivoI", Filtro.MotivoI)
            End If
            If Not Filtro.MotivoF Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.MOTIVO <= @MotivoF ")
                oCmd.Parameters.AddWithValue("@MotivoF", Filtro.MotivoF)
            End If
            If Filtro.NomeRegiao <> String.Empty Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.NOME_REGIAO LIKE @NomeRegiao ")
                oCmd.Parameters.AddWithValue("@NomeRegiao", Filtro.NomeRegiao)
            End If
            If Not Filtro.NrEquipes Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.NR_EQUIPES = @NrEquipes ")
                oCmd.Parameters.AddWithValue("@NrEquipes", Filtro.NrEquipes)
            End If
            If Not Filtro.NrEquipesI Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.NR_EQUIPES >= @NrEquipesI ")
                oCmd.Parameters.AddWithValue("@NrEquipesI", Filtro.NrEquipesI)
            End If
            If Not Filtro.NrEquipesF Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.NR_EQUIPES <= @NrEquipesF ")
                oCmd.Parameters.AddWithValue("@NrEquipesF", Filtro.NrEquipesF)
            End If
            If Not Filtro.NrPacientes Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.NR_PACIENTES = @NrPacientes ")
                oCmd.Parameters.AddWithValue("@NrPacientes", Filtro.NrPacientes)
            End If
            If Not Filtro.NrPacientesI Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.NR_PACIENTES >= @NrPacientesI ")
                oCmd.Parameters.AddWithValue("@NrPacientesI", Filtro.NrPacientesI)
            End If
            If Not Filtro.NrPacientesF Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.NR_PACIENTES <= @NrPacientesF ")
                oCmd.Parameters.AddWithValue("@NrPacientesF", Filtro.NrPacientesF)
            End If
            If Filtro.Numeral <> String.Empty Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.NUMERAL LIKE @Numeral ")
                oCmd.Parameters.AddWithValue("@Numeral", Filtro.Numeral)
            End If
            If Filtro.Paciente1 <> String.Empty Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.PACIENTE1 LIKE @Paciente1 ")
                oCmd.Parameters.AddWithValue("@Paciente1", Filtro.Paciente1)
            End If
            If Filtro.Pais <> String.Empty Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.PAIS LIKE @Pais ")
                oCmd.Parameters.AddWithValue("@Pais", Filtro.Pais)
            End If
            If Filtro.Referencia <> String.Empty Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.REFERENCIA LIKE @Referencia ")
                oCmd.Parameters.AddWithValue("@Referencia", Filtro.Referencia)
            End If
            If Not Filtro.Situacao Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.SITUACAO = @Situacao ")
                oCmd.Parameters.AddWithValue("@Situacao", Filtro.Situacao)
            End If
            If Not Filtro.SituacaoI Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.SITUACAO >= @SituacaoI ")
                oCmd.Parameters.AddWithValue("@SituacaoI", Filtro.SituacaoI)
            End If
            If Not Filtro.SituacaoF Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.SITUACAO <= @SituacaoF ")
                oCmd.Parameters.AddWithValue("@SituacaoF", Filtro.SituacaoF)
            End If
            If Filtro.SituacaoStr <> String.Empty Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.SITUACAO_STR LIKE @SituacaoStr ")
                oCmd.Parameters.AddWithValue("@SituacaoStr", Filtro.SituacaoStr)
            End If
            If Filtro.Tarm <> String.Empty Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.TARM LIKE @Tarm ")
                oCmd.Parameters.AddWithValue("@Tarm", Filtro.Tarm)
            End If
            If Not Filtro.TipoTransferencia Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.TIPO_TRANSF = @TipoTransferencia ")
                oCmd.Parameters.AddWithValue("@TipoTransferencia", Filtro.TipoTransferencia)
            End If
            If Not Filtro.TipoTransferenciaI Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.TIPO_TRANSF >= @TipoTransferenciaI ")
                oCmd.Parameters.AddWithValue("@TipoTransferenciaI", Filtro.TipoTransferenciaI)
            End If
            If Not Filtro.TipoTransferenciaF Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.TIPO_TRANSF <= @TipoTransferenciaF ")
                oCmd.Parameters.AddWithValue("@TipoTransferenciaF", Filtro.TipoTransferenciaF)
            End If
            ' Zero acts as a marker: CodRegiao 0 selects rows whose COD_REGIAO is NULL and adds no
            ' parameter. This matches the ISNULL(P.COD_REGIAO,0) column of CarregaDT and
            ' CarregaDTTransportes, so a 0 read from those tables selects the same rows when
            ' passed back as a filter.
            If Not Filtro.CodRegiao Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                If Filtro.CodRegiao.Value <> 0 Then
                    sb.Append("	P.COD_REGIAO = @CodRegiao ")
                    oCmd.Parameters.AddWithValue("@CodRegiao", Filtro.CodRegiao)
                Else
                    sb.Append("	P.COD_REGIAO IS NULL ")     'andamentos sem região (máquinas)
                End If
            End If
            ' A row passes when its region belongs to the given central or when it has no region
            ' at all, so region-less rows appear for every central.
            If Not Filtro.CodCentral Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	(P.COD_REGIAO IN (SELECT COD_REGIAO FROM REGIOES WHERE COD_CENTRAL = @CodCentral ) ")
                sb.Append("	 OR P.COD_REGIAO IS NULL) ")     'andamentos sem região (máquinas)
                oCmd.Parameters.AddWithValue("@CodCentral", Filtro.CodCentral)
            End If
            ' Exactly one of three branches runs: ExibirAgendados True, False or Nothing. Where
            ' motives are used, ParametrosMotivos turns the comma-separated MotivosAndamento into
            ' @MotivosAndamento0, @MotivosAndamento1 and so on. An empty motive list adds neither
            ' parameters nor a MOTIVO condition.
            If Not Filtro.ExibirAgendados Is Nothing Then
                If Filtro.ExibirAgendados.Value Then
                    Dim sMotivos As String = ParametrosMotivos(oCmd, Filtro.MotivosAndamento)
                    If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                    ' The True branch excludes situations 5 and 6 and, when motives are given,
                    ' keeps only those motives; no timestamp or planned-time test is added.
                    ' MotivosAndamento '0,2' yields ' (P.SITUACAO<>5 AND P.SITUACAO<>6) AND
                    ' (P.MOTIVO IN (@MotivosAndamento0,@MotivosAndamento1))'.
                    sb.AppendFormat(" (P.SITUACAO<>{0} AND P.SITUACAO<>{1})", 5, 6)
                    If sMotivos <> String.Empty Then sb.AppendFormat(" AND (P.MOTIVO IN ({0}))", sMotivos)
                Else
                    Dim sMotivos As String = ParametrosMotivos(oCmd, Filtro.MotivosAndamento)
                    If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                    ' The False branch writes Timestamp into the text as a number, not as a
                    ' parameter. Its trailing AND joins it to the situation test that always
                    ' follows, so only rows whose INT-cast TSTAMP is greater than it pass.
                    If Not Filtro.Timestamp Is Nothing Then
                        sb.AppendFormat(" CAST(P.[TSTAMP] AS INT) > {0} AND ", Filtro.Timestamp)
                    End If
                    ' Only situation 6 is excluded here, so rows in situation 5 stay, unlike the
                    ' True branch.
                    sb.AppendFormat(" (P.SITUACAO<>{0} )", 6)
                    If sMotivos <> String.Empty Then sb.AppendFormat(" AND (P.MOTIVO IN ({0}))", sMotivos)
                    ' Rows with no planned time are kept. The comparison uses GETDATE(), so the
                    ' database server's clock decides what counts as future, not the client's.
                    sb.Append(" AND (P.DATAHORA_PREVISTA <= Getdate() OR P.DATAHORA_PREVISTA IS NULL) ")       'não exibe os agendamentos para a Data/Hora Futura
                End If
            Else
                ' When ExibirAgendados is Nothing and CancelarLogicasObrigatorias is False, what
                ' is added depends on Timestamp. When CancelarLogicasObrigatorias is True, only
                ' the Timestamp test, if any, is added.
                If Not Filtro.CancelarLogicasObrigatorias Then
                    If Not Filtro.Timestamp Is Nothing Then         'aqui permito as canceladas manuais do RT. as obrigatorias nao exibem.
                        Dim sMotivos As String = ParametrosMotivos(oCmd, Filtro.MotivosAndamento)
                        If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                        ' With Timestamp 500 and motives '1,3' the text becomes 'CAST(P.[TSTAMP]
                        ' AS INT) > 500 AND (( P.SITUACAO<>6 AND P.MOTIVO IN
                        ' (@MotivosAndamento0,@MotivosAndamento1) ) OR (P.COD_LIGACAO IS NOT NULL)
                        ' AND P.MOTIVO IN (...) )'. AND binds before OR, so a row passes when its
                        ' motive is listed and it is either outside situation 6 or has a
                        ' COD_LIGACAO.
                        sb.AppendFormat(" CAST(P.[TSTAMP] AS INT) > {0} ", Filtro.Timestamp)
                        sb.AppendFormat(" AND (( P.SITUACAO<>{0} ", 6)
                        If sMotivos <> String.Empty Then
                            sb.AppendFormat(" AND P.MOTIVO IN ({0}) ) ", sMotivos)
                            sb.AppendFormat("  OR (P.COD_LIGACAO IS NOT NULL) ")
                            sb.AppendFormat("      AND P.MOTIVO IN ({0}) ) ", sMotivos)
                        Else
                            ' Without motives, the closing parentheses give ' AND (( P.SITUACAO<>6
                            ' ) OR (P.COD_LIGACAO IS NOT NULL) ) ', so newer rows pass when they
                            ' are outside situation 6 or have a COD_LIGACAO.
                            sb.Append(" ) OR (P.COD_LIGACAO IS NOT NULL) ) ")
                        End If

                    Else    'sem timestamp
                        '=> filtra por motivo e nao retorna as logicas.
                        If Not Filtro.MotivosAndamento = String.Empty Then
                            ' Without a Timestamp, nothing at all is added unless MotivosAndamento
                            ' has text.
                            Dim sMotivos As String = ParametrosMotivos(oCmd, Filtro.MotivosAndamento)
                            If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                            ' The motive test appears on both sides of the OR and AND binds first,
                            ' so the added text keeps exactly the rows outside situations 5 and 6
                            ' whose motive is listed. With motives '2' it reads '(P.SITUACAO<>5
                            ' AND P.SITUACAO<>6) AND ((P.MOTIVO IN (@MotivosAndamento0) ) OR
                            ' (P.COD_LIGACAO IS NOT NULL) AND P.MOTIVO IN (@MotivosAndamento0) )'.
                            sb.AppendFormat("     (P.SITUACAO<>{0} AND P.SITUACAO<>{1}) ", 5, 6)    'somente as nao logicas
                            sb.AppendFormat(" AND ((P.MOTIVO IN ({0}) )", sMotivos)
                            sb.AppendFormat("  OR (P.COD_LIGACAO IS NOT NULL)")
                            sb.AppendFormat("      AND P.MOTIVO IN ({0}) ) ", sMotivos)

                        End If
                    End If
                Else
                    ' With CancelarLogicasObrigatorias True, the situation and motive tests are
                    ' skipped and only the TSTAMP bound applies, again written into the text as a
                    ' number.
                    If Not Filtro.Timestamp Is Nothing Then
                        If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                        sb.AppendFormat(" CAST(P.[TSTAMP] AS INT) > {0} ", Filtro.Timestamp)
                    End If
                End If
            End If

            ' The lower bound is widened to whole days: a value at 15:30 sends that day's 00:00 as
            ' @HoraPrevistaI and the next day's 00:00 as @HoraPrevistaI2. Planned rows pass from
            ' that midnight on. Rows without a planned time pass when HORA_INICIO is before the
            ' next midnight, so unplanned rows started on earlier days also appear.
            If Not Filtro.DatahoraPrevistaI Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	((P.DATAHORA_PREVISTA >= @HoraPrevistaI) OR (P.DATAHORA_PREVISTA IS NULL AND P.HORA_INICIO < @HoraPrevistaI2)) ")
                oCmd.Parameters.AddWithValue("@HoraPrevistaI", Filtro.DatahoraPrevistaI.Value.Date)
                oCmd.Parameters.AddWithValue("@HoraPrevistaI2", Filtro.DatahoraPrevistaI.Value.Date.AddDays(1))
            End If
            ' The upper bound is used as given, with its time part, and is exclusive. Rows without
            ' a planned time fall back to HORA_INICIO, the same fallback that CarregaDT and
            ' CarregaDTTransportes show in DATAHORA_PREVISTA when either bound is set.
            If Not Filtro.DatahoraPrevistaF Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	(P.DATAHORA_PREVISTA < @HoraPrevistaF OR (P.DATAHORA_PREVISTA IS NULL AND P.HORA_INICIO < @HoraPrevistaF)) ")
                oCmd.Parameters.AddWithValue("@HoraPrevistaF", Filtro.DatahoraPrevistaF)
            End If

            ' Destino values other than 4 and 5 add nothing. Both conditions read alias LD, so
            ' this filter needs a query that joins LD, as CarregaDTTransportes does with the
            ' destination LOCAIS row.
            If Not Filtro.Destino Is Nothing Then
                If (Filtro.Destino.Value = 4 Or Filtro.Destino.Value = 5) Then
                    'APENAS POR REFERENCIA (LD.COD_HOSPITAL IS NULL AND ((LD.REFERENCIA IS NOT NULL AND LD.REFERENCIA<>'')) AND LD.ENDERECO IS NULL ) )
                    If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")

                    ' 4 keeps rows whose LD has no COD_HOSPITAL, LEITO, ENDERECO or REFERENCIA; 5
                    ' keeps rows whose LD has an ENDERECO, a REFERENCIA or a COD_HOSPITAL. When no
                    ' LD row is joined, every LD column is NULL and the row falls under 4.
                    If Filtro.Destino.Value = 4 Then
                        sb.Append("	( ld.COD_hospital IS NULL and ld.LEITO is null and (LD.ENDERECO IS NULL AND LD.REFERENCIA IS NULL)  )  ")
                    ElseIf Filtro.Destino.Value = 5 Then
                        sb.Append("	(  (LD.ENDERECO IS NOT NULL OR LD.REFERENCIA IS NOT NULL) or (ld.COD_HOSPITAL is not null) ) ")
                    End If
                End If
            End If
            ' The parameter is negated so DATEADD moves back in time. UltimosNDias 7 sends -7 and
            ' keeps rows whose HORA_INICIO or HORARIO_EVENTO lies within the last seven days,
            ' counted from the server clock.
            If Not Filtro.UltimosNDias Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	( P.HORA_INICIO >= DATEADD(dd, @UltimosNDias, GETDATE()) OR P.HORARIO_EVENTO >= DATEADD(dd, @UltimosNDias, GETDATE()) )")
                oCmd.Parameters.AddWithValue("@UltimosNDias", -Filtro.UltimosNDias)
            End If
            ' Keeps rows whose origin place belongs to a hospital with the given COD_USUARIO. The
            ' subquery is correlated on P.COD_ORIGEM, so it is evaluated against each row's own
            ' origin.
            If Not Filtro.CodUsuario Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_ORIGEM IN ( ")
                sb.Append("     SELECT L.COD_LOCAL ")
                sb.Append("     FROM LOCAIS L  ")
                sb.Append("     INNER JOIN HOSPITAIS H  ON L.COD_HOSPITAL = H.COD_HOSPITAL ")
                sb.Append(" WHERE   L.COD_LOCAL = P.COD_ORIGEM ")
                sb.Append(" AND     H.COD_USUARIO = @CodUsuario ) ")
                oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario)
            End If
            ' Keeps rows whose origin place lies in a bairro of the given city.
            If Not Filtro.CodCidade Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("P.COD_ORIGEM IN (")
                sb.Append("	SELECT L.COD_LOCAL")
                sb.Append("	FROM LOCAIS L")
                sb.Append("		INNER JOIN BAIRROS B ON L.COD_BAIRRO = B.COD_BAIRRO")
                sb.Append("	WHERE B.COD_CIDADE = @CodCidade)")
                oCmd.Parameters.AddWithValue("@CodCidade", Filtro.CodCidade)
            End If
            ' Keeps rows whose chamado has the given COD_SERVICO in CHAMADOS.
            If Not Filtro.CodServico Is Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("P.COD_CHAMADO IN (")
                sb.Append("	SELECT C.COD_CHAMADO")
                sb.Append("	FROM CHAMADOS C")
                sb.Append("	WHERE C.COD_SERVICO = @CodServico)")
                oCmd.Parameters.AddWithValue("@CodServico", Filtro.CodServico)
            End If
            ' The lists are used only when non-empty, because ParametrosLista returns an empty
            ' string for no items and 'IN ()' is not valid SQL.
            If Not Filtro.ListaCidades Is Nothing Then
                If Filtro.ListaCidades.Count > 0 Then
                    If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                    sb.Append("P.COD_ORIGEM IN (")
                    sb.Append("	SELECT L.COD_LOCAL")
                    sb.Append("	FROM LOCAIS L")
                    sb.Append("		INNER JOIN BAIRROS B ON L.COD_BAIRRO = B.COD_BAIRRO")
                    ' ParametrosLista adds @ListaCidades0, @ListaCidades1 and so on in list order,
                    ' one per element, and returns their names for the IN list.
                    sb.AppendFormat("	WHERE B.COD_CIDADE IN ({0}))", ParametrosLista(oCmd, "@ListaCidades", Filtro.ListaCidades))
                End If
            End If
            If Not Filtro.ListaRegioes Is Nothing Then
                If Filtro.ListaRegioes.Count > 0 Then
                    If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                    sb.AppendFormat("	P.COD_REGIAO IN ({0}) ", ParametrosLista(oCmd, "@ListaRegioes", Filtro.ListaRegioes))
                End If
            End If
            If Not Filtro.ListaServicos Is Nothing Then
                If Filtro.ListaServicos.Count > 0 Then
                    If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                    sb.Append("P.COD_CHAMADO IN (")
                    sb.Append("	SELECT C.COD_CHAMADO")
                    sb.Append("	FROM CHAMADOS C")
                    sb.AppendFormat("	WHERE C.COD_SERVICO IN ({0}))", ParametrosLista(oCmd, "@ListaServicos", Filtro.ListaServicos))
                End If
            End If

        End If
    End Sub

    Private Shared Function ParametrosMotivos(ByVal oCmd As SqlCommand, ByVal sMotivos As String) As String
        Dim oValores As New List(Of Integer)
        If Not String.IsNullOrEmpty(sMotivos) Then
            For Each sItem As String In sMotivos.Split(","c)
                If sItem.Trim <> String.Empty Then oValores.Add(Integer.Parse(sItem.Trim))
            Next
        End If
        Return ParametrosLista(oCmd, "@MotivosAndamento", oValores)
    End Function

    Private Shared Function ParametrosLista(ByVal oCmd As SqlCommand, ByVal sPrefixo As String, ByVal Valores As System.Collections.IEnumerable) As String
        Dim sbNomes As New System.Text.StringBuilder
        Dim n As Integer = 0
        For Each oValor As Object In Valores
            Dim sNome As String = sPrefixo & n.ToString
            If sbNomes.Length > 0 Then sbNomes.Append(",")
            sbNomes.Append(sNome)
            oCmd.Parameters.AddWithValue(sNome, oValor)
            n += 1
        Next
        Return sbNomes.ToString
    End Function

    ''' <summary>
    ''' Returns the unaliased ANDAMENTOS column list that CarregaDR expects. It ends in 'FROM
    ''' ANDAMENTOS ' with a trailing space, so a table hint or WHERE can be appended directly. It
    ''' defines no alias P, so MontaFiltros conditions cannot follow it; Carrega and CarregaAK1
    ''' append their own WHERE.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New System.Text.StringBuilder

        sb.Append("SELECT	BAIRRO ")
        sb.Append("	,CIDADE ")
        sb.Append("	,COD_ANDAMENTO ")
        sb.Append("	,COD_CHAMADO ")
        sb.Append("	,COD_DECISAO ")
        sb.Append("	,COD_DESTINO ")
        sb.Append("	,COD_LIGACAO ")
        sb.Append("	,COD_ORIGEM ")
        sb.Append("	,COD_REGIAO ")
        sb.Append("	,DATAHORA_PREVISTA ")
        sb.Append("	,DECISAO_STR ")
        sb.Append("	,DECISAO_VAL ")
        sb.Append("	,DESC_EVENTO ")
        sb.Append("	,DESCRICAO ")
        sb.Append("	,ENDERECO ")
        sb.Append("	,EQUIPE ")
        sb.Append("	,EQUIPE_RESERVADA ")
        sb.Append("	,EVENTO ")
        sb.Append("	,GPS_QUALIDADE ")
        sb.Append("	,GRAVIDADE ")
        sb.Append("	,HORA_INICIO ")
        sb.Append("	,HORARIO_DECISAO ")
        sb.Append("	,HORARIO_EVENTO ")
        sb.Append("	,MEDICO ")
        sb.Append("	,MOTIVO ")
        sb.Append("	,NOME_REGIAO ")
        sb.Append("	,NR_EQUIPES ")
        sb.Append("	,NR_PACIENTES ")
        sb.Append("	,NUMERAL ")
        sb.Append("	,PACIENTE1 ")
        sb.Append("	,PAIS ")
        sb.Append("	,REFERENCIA ")
        sb.Append("	,SITUACAO ")
        sb.Append("	,SITUACAO_STR ")
        sb.Append("	,TARM ")
        sb.Append("	,TIPO_TRANSF ")
        ' The rowversion is returned as INT so it fits obj._Tstamp. Salva compares it as
        ' INT for the concurrency check.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")

        sb.Append("FROM	ANDAMENTOS ")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the reader's current row into obj's fields by column name. Any query feeding it must
    ''' return every column read below, with TSTAMP already cast to INT; extra columns are ignored.
    ''' NULL becomes String.Empty for text fields and Nothing for nullable ones, and Salva turns
    ''' both back into NULL, so a load followed by a save keeps the NULLs. The caller must already
    ''' have positioned the reader on a row with Read.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOAndamento)

        If oDR("BAIRRO") IsNot DBNull.Value Then
            obj._Bairro = CType(oDR("BAIRRO"), String)
        Else
            obj._Bairro = String.Empty
        End If

        If oDR("CIDADE") IsNot DBNull.Value Then
            obj._Cidade = CType(oDR("CIDADE"), String)
        Else
            obj._Cidade = String.Empty
        End If

        If oDR("COD_ANDAMENTO") IsNot DBNull.Value Then
            obj._CodAndamento = CType(oDR("COD_ANDAMENTO"), Nullable(Of Integer))
        Else
            obj._CodAndamento = Nothing
        End If

        If oDR("COD_CHAMADO") IsNot DBNull.Value Then
            obj._CodChamado = CType(oDR("COD_CHAMADO"), Nullable(Of Integer))
        Else
            obj._CodChamado = Nothing
        End If

        If oDR("COD_DECISAO") IsNot DBNull.Value Then
            obj._CodDecisao = CType(oDR("COD_DECISAO"), Nullable(Of Integer))
        Else
            obj._CodDecisao = Nothing
        End If

        If oDR("COD_DESTINO") IsNot DBNull.Value Then
            obj._CodDestino = CType(oDR("COD_DESTINO"), Nullable(Of Integer))
        Else
            obj._CodDestino = Nothing
        End If

        If oDR("COD_LIGACAO") IsNot DBNull.Value Then
            obj._CodLigacao = CType(oDR("COD_LIGACAO"), Nullable(Of Integer))
        Else
            obj._CodLigacao = Nothing
        End If

        If oDR("COD_ORIGEM") IsNot DBNull.Value Then
            obj._CodOrigem = CType(oDR("COD_ORIGEM"), Nullable(Of Integer))
        Else
            obj._CodOrigem = Nothing
        End If

        If oDR("COD_REGIAO") IsNot DBNull.Value Then
            obj._CodRegiao = CType(oDR("COD_REGIAO"), Nullable(Of Integer))
        Else
            obj._CodRegiao = Nothing
        End If

        If oDR("DATAHORA_PREVISTA") IsNot DBNull.Value Then
            obj._DatahoraPrevista = CType(oDR("DATAHORA_PREVISTA"), Nullable(Of DateTime))
        Else
            obj._DatahoraPrevista = Nothing
        End If

        If oDR("DECISAO_STR") IsNot DBNull.Value Then
            obj._DecisaoStr = CType(oDR("DECISAO_STR"), String)
        Else
            obj._DecisaoStr = String.Empty
        End If

        If oDR("DECISAO_VAL") IsNot DBNull.Value Then
            obj._DecisaoVal = CType(oDR("DECISAO_VAL"), Nullable(Of Integer))
        Else
            obj._DecisaoVal = Nothing
        End If

        If oDR("DESC_EVENTO") IsNot DBNull.Value Then
            obj._DescEvento = CType(oDR("DESC_EVENTO"), String)
        Else
            obj._DescEvento = String.Empty
        End If

        If oDR("DESCRICAO") IsNot DBNull.Value Then
            obj._Descricao = CType(oDR("DESCRICAO"), String)
        Else
            obj._Descricao = String.Empty
        End If

        If oDR("ENDERECO") IsNot DBNull.Value Then
            obj._Endereco = CType(oDR("ENDERECO"), String)
        Else
            obj._Endereco = String.Empty
        End If

        If oDR("EQUIPE") IsNot DBNull.Value Then
            obj._Equipe = CType(oDR("EQUIPE"), String)
        Else
            obj._Equipe = String.Empty
        End If

        If oDR("EQUIPE_RESERVADA") IsNot DBNull.Value Then
            obj._EquipeReservada = CType(oDR("EQUIPE_RESERVADA"), Nullable(Of Boolean))
        Else
            obj._EquipeReservada = Nothing
        End If

        If oDR("EVENTO") IsNot DBNull.Value Then
            obj._Evento = CType(oDR("EVENTO"), String)
        Else
            obj._Evento = String.Empty
        End If

        If oDR("GPS_QUALIDADE") IsNot DBNull.Value Then
            obj._GpsQualidade = CType(oDR("GPS_QUALIDADE"), Nullable(Of Integer))
        Else
            obj._GpsQualidade = Nothing
        End If

        If oDR("GRAVIDADE") IsNot DBNull.Value Then
            obj._Gravidade = CType(oDR("GRAVIDADE"), Nullable(Of Integer))
        Else
            obj._Gravidade = Nothing
        End If

        If oDR("HORA_INICIO") IsNot DBNull.Value Then
            obj._HoraInicio = CType(oDR("HORA_INICIO"), Nullable(Of DateTime))
        Else
            obj._HoraInicio = Nothing
        End If

        If oDR("HORARIO_DECISAO") IsNot DBNull.Value Then
            obj._HorarioDecisao = CType(oDR("HORARIO_DECISAO"), Nullable(Of DateTime))
        Else
            obj._HorarioDecisao = Nothing
        End If

        If oDR("HORARIO_EVENTO") IsNot DBNull.Value Then
            obj._HorarioEvento = CType(oDR("HORARIO_EVENTO"), Nullable(Of DateTime))
        Else
            obj._HorarioEvento = Nothing
        End If

        If oDR("MEDICO") IsNot DBNull.Value Then
            obj._Medico = CType(oDR("MEDICO"), String)
        Else
            obj._Medico = String.Empty
        End If

        If oDR("MOTIVO") IsNot DBNull.Value Then
            obj._Motivo = CType(oDR("MOTIVO"), Nullable(Of Integer))
        Else
            obj._Motivo = Nothing
        End If

        If oDR("NOME_REGIAO") IsNot DBNull.Value Then
            obj._NomeRegiao = CType(oDR("NOME_REGIAO"), String)
        Else
            obj._NomeRegiao = String.Empty
        End If

        If oDR("NR_EQUIPES") IsNot DBNull.Value Then
            obj._NrEquipes = CType(oDR("NR_EQUIPES"), Nullable(Of Integer))
        Else
            obj._NrEquipes = Nothing
        End If

        If oDR("NR_PACIENTES") IsNot DBNull.Value Then
            obj._NrPacientes = CType(oDR("NR_PACIENTES"), Nullable(Of Integer))
        Else
            obj._NrPacientes = Nothing
        End If

        If oDR("NUMERAL") IsNot DBNull.Value Then
            obj._Numeral = CType(oDR("NUMERAL"), String)
        Else
            obj._Numeral = String.Empty
        End If

        If oDR("PACIENTE1") IsNot DBNull.Value Then
            obj._Paciente1 = CType(oDR("PACIENTE1"), String)
        Else
            obj._Paciente1 = String.Empty
        End If

        If oDR("PAIS") IsNot DBNull.Value Then
            obj._Pais = CType(oDR("PAIS"), String)
        Else
            obj._Pais = String.Empty
        End If

        If oDR("REFERENCIA") IsNot DBNull.Value Then
            obj._Referencia = CType(oDR("REFERENCIA"), String)
        Else
            obj._Referencia = String.Empty
        End If

        If oDR("SITUACAO") IsNot DBNull.Value Then
            obj._Situacao = CType(oDR("SITUACAO"), Nullable(Of Integer))
        Else
            obj._Situacao = Nothing
        End If

        If oDR("SITUACAO_STR") IsNot DBNull.Value Then
            obj._SituacaoStr = CType(oDR("SITUACAO_STR"), String)
        Else
            obj._SituacaoStr = String.Empty
        End If

        If oDR("TARM") IsNot DBNull.Value Then
            obj._Tarm = CType(oDR("TARM"), String)
        Else
            obj._Tarm = String.Empty
        End If

        If oDR("TIPO_TRANSF") IsNot DBNull.Value Then
            obj._TipoTransferencia = CType(oDR("TIPO_TRANSF"), Nullable(Of Integer))
        Else
            obj._TipoTransferencia = Nothing
        End If

        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR("TSTAMP"), Nullable(Of Integer))
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Returns the ANDAMENTOS rows that match Filtro as a DataTable, adding COD_SERVICO_APOIO and
    ''' SERVICO from the chamado and COD_CHAMADO_EXT and SINCRONIZADO from CHAMADOS_TERCEIRIZADAS.
    ''' UseDB chooses the database when no transaction is passed. Filtro must not be Nothing: its
    ''' date bounds are read before MontaFiltros is called, so a Nothing filter ends in the load
    ''' error.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal UtilizarCategoriaAtencao As Boolean,
                                     ByVal Filtro As FiltroAndamento,
                                     Optional ByVal nMaxReg As Integer = 0,
                                     Optional ByVal Trans As Object = Nothing,
                                     Optional ByVal UseDB As eDatabases = eDatabases.Producao,
                                     Optional ByVal bOrderData As Boolean = False) As DataTable

        Dim oCn As SqlConnection = Nothing
        Dim sbSQL As System.Text.StringBuilder
        Dim exReturn As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim dt As New DataTable

        ' Same ownership rule as the single-row loaders: a connection taken for UseDB is released
        ' at the end, a transaction's connection is not.
        If Trans Is Nothing Then
            Try
                oCn = GetDBConnection(UseDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)
            End Try
        Else
            oCn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sbSQL = New StringBuilder
                sbSQL.Append("SELECT ")
                ' nMaxReg is written into the text as a number, and 0 leaves TOP out. With TOP,
                ' the ORDER BY appended below decides which rows are kept.
                If nMaxReg <> 0 Then
                    sbSQL.AppendFormat(" TOP {0} ", nMaxReg)
                End If
                sbSQL.Append(" P.BAIRRO ")
                sbSQL.Append("	,P.CIDADE ")
                sbSQL.Append("	,P.COD_ANDAMENTO ")
                sbSQL.Append("	,P.COD_CHAMADO ")
                sbSQL.Append("	,P.COD_DECISAO ")
                sbSQL.Append("	,P.COD_DESTINO ")
                sbSQL.Append("	,P.COD_LIGACAO ")
                sbSQL.Append("	,P.COD_ORIGEM ")
                ' A NULL region comes out as 0, the value MontaFiltros reads as 'no region' in
                ' Filtro.CodRegiao.
                sbSQL.Append("	,ISNULL(P.COD_REGIAO,0) AS COD_REGIAO ")
                ' When a date bound is filtered, DATAHORA_PREVISTA falls back to HORA_INICIO,
                ' matching how MontaFiltros admits unplanned rows by HORA_INICIO. Otherwise the
                ' raw column is returned and may be NULL.
                If Filtro.DatahoraPrevistaI.HasValue Or Filtro.DatahoraPrevistaF.HasValue Then
                    sbSQL.Append("	,ISNULL(P.DATAHORA_PREVISTA, P.HORA_INICIO) AS DATAHORA_PREVISTA ")
                Else
                    sbSQL.Append("	,P.DATAHORA_PREVISTA ")
                End If
                sbSQL.Append("	,P.DECISAO_STR ")
                sbSQL.Append("	,P.DECISAO_VAL ")
                sbSQL.Append("	,P.DESC_EVENTO ")
                sbSQL.Append("	,P.DESCRICAO ")
                sbSQL.Append("	,P.ENDERECO ")
                sbSQL.Append("	,P.EQUIPE ")
                sbSQL.Append("	,P.EQUIPE_RESERVADA ")
                sbSQL.Append("	,P.EVENTO ")
                sbSQL.Append("	,P.HORA_INICIO ")
                sbSQL.Append("	,P.HORARIO_DECISAO ")
                sbSQL.Append("	,P.HORARIO_EVENTO ")
                sbSQL.Append("	,P.MEDICO ")
                sbSQL.Append("	,P.MOTIVO ")
                sbSQL.Append("	,P.NOME_REGIAO ")
                sbSQL.Append("	,P.NR_EQUIPES ")
                sbSQL.Append("	,P.NR_PACIENTES ")
                sbSQL.Append("	,P.NUMERAL ")
                sbSQL.Append("	,P.PACIENTE1 ")
                sbSQL.Append("	,P.PAIS ")
                sbSQL.Append("	,P.REFERENCIA ")
                sbSQL.Append("	,P.SITUACAO ")
                sbSQL.Append("	,P.SITUACAO_STR ")
                sbSQL.Append("	,P.TARM ")
                sbSQL.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
                ' A NULL TIPO_TRANSF comes out as 0.
                sbSQL.Append("	,ISNULL(P.TIPO_TRANSF,0) AS TIPO_TRANSF ")
                sbSQL.Append("	,CH.COD_SERVICO AS COD_SERVICO_APOIO ")
                sbSQL.Append("	,P.GPS_QUALIDADE ")
                sbSQL.Append("	,P.GRAVIDADE ")
                If UtilizarCategoriaAtencao Then
                    ' CATEGORIA_ATENCAO is the name of the lowest-ORDEM category among the
                    ' chamado's PACIENTES rows, or NULL when there is none. When the flag is False
                    ' the column still exists, holding '', so the table always has the same
                    ' columns.
                    sbSQL.Append(" , (SELECT TOP 1 CA.NOME FROM CATEGORIAS_ATENCAO CA INNER JOIN PACIENTES PA	ON PA.COD_CA = CA.COD_CA WHERE	PA.COD_CHAMADO = P.COD_CHAMADO ORDER BY CA.ORDEM) AS CATEGORIA_ATENCAO ")
                Else
                    sbSQL.Append(" ,'' AS CATEGORIA_ATENCAO ")
                End If
                ' SERVICO is looked up from the chamado's COD_SERVICO and is NULL when the chamado
                ' has none.
                sbSQL.Append(" , (SELECT S.NOME FROM SERVICOS_APOIO S WHERE S.COD_SERVICO = CH.COD_SERVICO) AS SERVICO ")
                sbSQL.Append(" , T.COD_CHAMADO_EXT ")
                sbSQL.Append(" , T.SINCRONIZADO ")

                sbSQL.Append("	FROM	ANDAMENTOS P WITH(NOLOCK)")
                ' The INNER JOIN drops ANDAMENTOS rows with no matching CHAMADOS row. The LEFT
                ' join keeps rows with no CHAMADOS_TERCEIRIZADAS match, leaving COD_CHAMADO_EXT
                ' and SINCRONIZADO NULL.
                sbSQL.Append("     INNER JOIN CHAMADOS CH  ON P.COD_CHAMADO = CH.COD_CHAMADO ")
                sbSQL.Append("     LEFT OUTER JOIN CHAMADOS_TERCEIRIZADAS T  ON P.COD_CHAMADO = T.COD_CHAMADO ")


                ' The filters go after the joins and before ORDER BY. bWhere starts False, so
                ' Filtro's first condition opens the WHERE.
                MontaFiltros(Filtro, sbSQL, oCmd, bWhere)
                ' Both orderings use the raw P columns. With bOrderData, rows with a NULL
                ' DATAHORA_PREVISTA sort first in ascending order, even when the output column
                ' shows HORA_INICIO in its place.
                If bOrderData Then
                    sbSQL.Append(" ORDER BY P.DATAHORA_PREVISTA, P.SITUACAO, P.MOTIVO  ")
                Else
                    sbSQL.Append(" ORDER BY P.MOTIVO, P.COD_DESTINO, P.SITUACAO ")
                End If

                oCmd.CommandText = sbSQL.ToString
                oCmd.Connection = oCn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                ' Fill runs the built command with its parameters and transaction and creates one
                ' DataColumn per selected column.
                dt = New DataTable
                Dim oDA As New SqlDataAdapter(oCmd)
                oDA.Fill(dt)
                oDA.Dispose()
            End Using
        Catch ex As System.Exception
            ' No reader is open on this path, so only the error is wrapped; the connection is
            ' released below before the error is rethrown.
            exReturn = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oCn)
        End If

        If Not exReturn Is Nothing Then Throw exReturn

        Return dt
    End Function


    ''' <summary>
    ''' Returns the ANDAMENTOS rows that match Filtro, with origin and destination names, transport
    ''' type and transport motive, service, the region's COD_CENTRAL, the decision-based GRAVIDADE
    ''' and a presentation time. Every table but CHAMADOS_TERCEIRIZADAS is read WITH(READPAST), so
    ''' rows locked by other transactions are skipped rather than waited for. It joins the
    ''' destination LOCAIS row as LD, which the Filtro.Destino condition needs.
    ''' </summary>
    Public Shared Function CarregaDTTransportes(ByVal UtilizarCategoriaAtencao As Boolean,
                                                ByVal Filtro As FiltroAndamento,
                                                Optional ByVal nMaxReg As Integer = 0,
                                                Optional ByVal Trans As Object = Nothing,
                                                Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable

        Dim oCn As SqlConnection = Nothing
        Dim sbSQL As System.Text.StringBuilder
        Dim exReturn As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim dt As New DataTable

        If Trans Is Nothing Then
            Try
                oCn = GetDBConnection(UseDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)
            End Try
        Else
            oCn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sbSQL = New StringBuilder
                sbSQL.Append("SELECT ")
                If nMaxReg <> 0 Then
                    sbSQL.AppendFormat(" TOP {0} ", nMaxReg)
                End If
                sbSQL.Append(" P.BAIRRO ")
                sbSQL.Append("	,P.CIDADE ")
                sbSQL.Append("	,P.COD_ANDAMENTO ")
                sbSQL.Append("	,P.COD_CHAMADO ")
                sbSQL.Append("	,P.COD_DECISAO ")
                sbSQL.Append("	,P.COD_DESTINO ")
                sbSQL.Append("	,P.COD_LIGACAO ")
                sbSQL.Append("	,P.COD_ORIGEM ")
                ' As in CarregaDT, a NULL region is shown as 0, which MontaFiltros reads back as
                ' 'no region'.
                sbSQL.Append("	,ISNULL(P.COD_REGIAO,0) AS COD_REGIAO ")
                If Filtro.DatahoraPrevistaI.HasValue Or Filtro.DatahoraPrevistaF.HasValue Then
                    sbSQL.Append("	,ISNULL(P.DATAHORA_PREVISTA, P.HORA_INICIO) AS DATAHORA_PREVISTA ")
                Else
                    sbSQL.Append("	,P.DATAHORA_PREVISTA ")
                End If
                sbSQL.Append("	,P.DECISAO_STR ")
                sbSQL.Append("	,P.DECISAO_VAL ")
                sbSQL.Append("	,P.DESC_EVENTO ")
                sbSQL.Append("	,P.DESCRICAO ")
                sbSQL.Append("	,P.ENDERECO ")
                sbSQL.Append("	,P.EQUIPE ")
                sbSQL.Append("	,P.EQUIPE_RESERVADA ")
                sbSQL.Append("	,P.EVENTO ")
                sbSQL.Append("	,P.HORA_INICIO ")
                sbSQL.Append("	,P.HORARIO_DECISAO ")
                sbSQL.Append("	,P.HORARIO_EVENTO ")
                sbSQL.Append("	,P.MEDICO ")
                sbSQL.Append("	,P.MOTIVO ")
                sbSQL.Append("	,P.NOME_REGIAO ")
                sbSQL.Append("	,P.NR_EQUIPES ")
                sbSQL.Append("	,P.NR_PACIENTES ")
                sbSQL.Append("	,P.NUMERAL ")
                sbSQL.Append("	,P.PACIENTE1 ")
                sbSQL.Append("	,P.PAIS ")
                sbSQL.Append("	,P.REFERENCIA ")
                sbSQL.Append("	,P.SITUACAO ")
                sbSQL.Append("	,P.SITUACAO_STR ")
                sbSQL.Append("	,P.TARM ")
                sbSQL.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
                sbSQL.Append("	,ISNULL(P.TIPO_TRANSF,0) AS TIPO_TRANSF ")
                sbSQL.Append("	,CH.COD_SERVICO AS COD_SERVICO_APOIO ")
                ' ORIGEM is the hospital name of the origin place, or the name of its city when
                ' the place has no hospital.
                sbSQL.Append("	,ISNULL(HO.NOME, CO.NOME) AS ORIGEM   ")
                ' DESTINO is the destination hospital's name. Otherwise, when the destination
                ' place has an ENDERECO or REFERENCIA, it is 'city/bairro' with '' for any missing
                ' part, so city X with no bairro gives 'X/'. Otherwise it is ''.
                sbSQL.Append("	,ISNULL(HD.NOME, CASE when LD.ENDERECO  IS NOT NULL OR LD.REFERENCIA IS NOT NULL  THEN   ISNULL(CD.NOME,'') + '/' + ISNULL(BD.NOME,'') ELSE '' END ) AS DESTINO  ")
                sbSQL.Append(" ,ISNULL(TT.NOME, '') AS TRANSPORTE ")
                sbSQL.Append(" ,LD.COD_HOSPITAL AS DESTINO_COD_HOSPITAL, LD.LEITO AS DESTINO_LEITO, LD.ENDERECO AS DESTINO_ENDERECO, LD.REFERENCIA AS DESTINO_REFERENCIA ")
                sbSQL.Append(" ,R.COD_CENTRAL ")
                sbSQL.Append("	,ISNULL(SA.NOME, '') AS SERVICO  ")
                ' The decision's GRAVIDADE takes precedence; the row's own value is used when
                ' there is no decision or the decision has none.
                sbSQL.Append(" ,Isnull(D.GRAVIDADE, P.GRAVIDADE) GRAVIDADE ")
                If UtilizarCategoriaAtencao Then
                    sbSQL.Append(" , (SELECT TOP 1 CA.NOME FROM CATEGORIAS_ATENCAO CA INNER JOIN PACIENTES PA	ON PA.COD_CA = CA.COD_CA WHERE	PA.COD_CHAMADO = P.COD_CHAMADO ORDER BY CA.ORDEM) AS CATEGORIA_ATENCAO ")
                Else
                    sbSQL.Append(" ,'' AS CATEGORIA_ATENCAO ")
                End If
                sbSQL.AppendLine(" , mt.NOME as MotivoTransporte")
                ' When LO.APRESENTAR is NULL or 0, DATA_HORA_APRESENTACAO is one day before the
                ' server's current time, so it is always in the past. Otherwise it is APRESENTAR
                ' minutes before the planned time, or before HORA_INICIO when there is none;
                ' APRESENTAR 30 with a planned 14:00 gives 13:30.
                sbSQL.Append(" ,  CASE ISNULL(LO.APRESENTAR, 0) WHEN 0 THEN GETDATE()-1 ELSE DATEADD(MINUTE,LO.APRESENTAR *(-1), ISNULL(P.DATAHORA_PREVISTA, P.HORA_INICIO)) END AS DATA_HORA_APRESENTACAO ")
                ' OrderByData exposes the same planned-or-start time that both ORDER BY forms
                ' below use.
                sbSQL.Append(" , ISNULL(P.DATAHORA_PREVISTA, P.HORA_INICIO) AS OrderByData ")
                sbSQL.Append(", LO.RETORNAR ")
                sbSQL.Append(", T.COD_CHAMADO_EXT ")
                sbSQL.Append(" , T.SINCRONIZADO ")
                sbSQL.Append("	FROM	ANDAMENTOS P WITH(READPAST)   ")
                sbSQL.Append("	INNER JOIN CHAMADOS CH WITH(READPAST) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                ' Together with the INNER JOIN to CHAMADOS, this join drops rows whose chamado has
                ' no origin place. All the later joins are LEFT and only add NULLs.
                sbSQL.Append("	INNER JOIN LOCAIS LO WITH(READPAST) ON CH.COD_ORIGEM = LO.COD_LOCAL ")

                sbSQL.Append("	LEFT OUTER JOIN SERVICOS_APOIO SA WITH(READPAST)    ON SA.COD_SERVICO = CH.COD_SERVICO ")
                sbSQL.Append("	LEFT OUTER JOIN HOSPITAIS HO WITH(READPAST) ON LO.COD_HOSPITAL = HO.COD_HOSPITAL ")
                sbSQL.Append("	LEFT OUTER JOIN BAIRROS BO WITH(READPAST) ON BO.COD_BAIRRO = LO.COD_BAIRRO ")
                sbSQL.Append("	LEFT OUTER JOIN CIDADES CO WITH(READPAST) ON CO.COD_CIDADE = BO.COD_CIDADE ")
                sbSQL.Append("	LEFT OUTER JOIN REGIOES R WITH(READPAST) ON P.COD_REGIAO = R.COD_REGIAO ")
                sbSQL.Append("	LEFT OUTER JOIN LOCAIS LD WITH(READPAST) ON CH.COD_DESTINO = LD.COD_LOCAL ")
                sbSQL.Append("	LEFT OUTER JOIN HOSPITAIS HD WITH(READPAST) ON LD.COD_HOSPITAL = HD.COD_HOSPITAL ")
                sbSQL.Append("	LEFT OUTER JOIN BAIRROS BD WITH(READPAST) ON BD.COD_BAIRRO = LD.COD_BAIRRO  ")
                sbSQL.Append("	LEFT OUTER JOIN CIDADES CD WITH(READPAST) ON CD.COD_CIDADE = BD.COD_CIDADE  ")
                sbSQL.Append("	LEFT OUTER JOIN DECISOES D WITH(READPAST) ON D.COD_DECISAO = P.COD_DECISAO ")
                sbSQL.Append("	LEFT OUTER JOIN TIPOS_TRANSPORTE TT WITH(READPAST) ON TT.COD_TPTRAN = D.COD_TPTRAN ")
                sbSQL.AppendLine(" LEFT OUTER JOIN motivos_transporte mt WITH(READPAST) ON mt.COD_MOTRAN  = d.COD_MOTIVO_TRANSPORTE ")
                ' CHAMADOS_TERCEIRIZADAS is read with the session's default locking, as it has no
                ' READPAST hint.
                sbSQL.Append("	LEFT OUTER JOIN CHAMADOS_TERCEIRIZADAS T ON P.COD_CHAMADO = T.COD_CHAMADO ")

                ' Filtro's conditions land after every join, so P and LD are both defined when
                ' they run.
                MontaFiltros(Filtro, sbSQL, oCmd, bWhere)
                ' OrderbyData True orders by the planned-or-start time only. Nothing or False
                ' orders by GRAVIDADE descending first, then by that time.
                If Filtro.OrderbyData.HasValue AndAlso Filtro.OrderbyData.Value Then
                    sbSQL.Append(" ORDER BY ISNULL(P.DATAHORA_PREVISTA, P.HORA_INICIO) ASC ")
                Else
                    sbSQL.Append(" ORDER BY GRAVIDADE DESC, ISNULL(P.DATAHORA_PREVISTA, P.HORA_INICIO)  ")
                End If


                oCmd.CommandText = sbSQL.ToString
                oCmd.Connection = oCn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                dt = New DataTable
                Dim oDA As New SqlDataAdapter(oCmd)
                oDA.Fill(dt)
                oDA.Dispose()
            End Using
        Catch ex As System.Exception
            exReturn = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oCn)
        End If

        If Not exReturn Is Nothing Then Throw exReturn

        Return dt
    End Function


    ''' <summary>
    ''' Returns a new BOAndamento for each ANDAMENTOS row matching Filtro, each filled by CarregaDR.
    ''' CarregaDR ignores COD_SERVICO_APOIO and CATEGORIA_ATENCAO, which this query also returns. No
    ''' ORDER BY is added, so the list has no fixed order, and nMaxReg 0 means no TOP.
    ''' </summary>
    Public Shared Function CarregaLista(ByVal Filtro As FiltroAndamento,
                                        Optional ByVal nMaxReg As Integer = 0,
                                        Optional ByVal Trans As Object = Nothing,
                                        Optional ByVal UseDB As eDatabases = eDatabases.Producao) As List(Of BOAndamento)

        Dim oCn As SqlConnection = Nothing
        Dim sbSQL As System.Text.StringBuilder
        Dim exReturn As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim oList As New List(Of BOAndamento)
        Dim oDR As SqlDataReader = Nothing

        If Trans Is Nothing Then
            Try
                oCn = GetDBConnection(UseDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)
            End Try
        Else
            oCn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sbSQL = New StringBuilder
                sbSQL.Append("SELECT ")
                If nMaxReg <> 0 Then
                    sbSQL.AppendFormat(" TOP {0} ", nMaxReg)
                End If
                sbSQL.Append(" P.BAIRRO ")
                sbSQL.Append("	,P.CIDADE ")
                sbSQL.Append("	,P.COD_ANDAMENTO ")
                sbSQL.Append("	,P.COD_CHAMADO ")
                sbSQL.Append("	,P.COD_DECISAO ")
                sbSQL.Append("	,P.COD_DESTINO ")
                sbSQL.Append("	,P.COD_LIGACAO ")
                sbSQL.Append("	,P.COD_ORIGEM ")
                ' COD_REGIAO is not wrapped in ISNULL here, so a NULL region stays Nothing in the
                ' loaded object.
                sbSQL.Append("	,P.COD_REGIAO ")
                sbSQL.Append("	,P.DATAHORA_PREVISTA ")
                sbSQL.Append("	,P.DECISAO_STR ")
                sbSQL.Append("	,P.DECISAO_VAL ")
                sbSQL.Append("	,P.DESC_EVENTO ")
                sbSQL.Append("	,P.DESCRICAO ")
                sbSQL.Append("	,P.ENDERECO ")
                sbSQL.Append("	,P.EQUIPE ")
                sbSQL.Append("	,P.EQUIPE_RESERVADA ")
                sbSQL.Append("	,P.EVENTO ")
                sbSQL.Append("	,P.HORA_INICIO ")
                sbSQL.Append("	,P.HORARIO_DECISAO ")
                sbSQL.Append("	,P.HORARIO_EVENTO ")
                sbSQL.Append("	,P.MEDICO ")
                sbSQL.Append("	,P.MOTIVO ")
                sbSQL.Append("	,P.NOME_REGIAO ")
                sbSQL.Append("	,P.NR_EQUIPES ")
                sbSQL.Append("	,P.NR_PACIENTES ")
                sbSQL.Append("	,P.NUMERAL ")
                sbSQL.Append("	,P.PACIENTE1 ")
                sbSQL.Append("	,P.PAIS ")
                sbSQL.Append("	,P.REFERENCIA ")
                sbSQL.Append("	,P.SITUACAO ")
                sbSQL.Append("	,P.SITUACAO_STR ")
                sbSQL.Append("	,P.TARM ")
                sbSQL.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
                ' ISNULL turns a NULL TIPO_TRANSF into 0, so objects built here hold 0 rather than
                ' Nothing, and saving such an object writes 0.
                sbSQL.Append("	,ISNULL(P.TIPO_TRANSF,0) AS TIPO_TRANSF ")
                sbSQL.Append("	,CH.COD_SERVICO AS COD_SERVICO_APOIO ")
                sbSQL.Append("	,P.GPS_QUALIDADE ")
                sbSQL.Append("	,P.GRAVIDADE ")
                sbSQL.Append(" ,'' AS CATEGORIA_ATENCAO ")

                sbSQL.Append("	FROM	ANDAMENTOS P WITH(NOLOCK)")
                sbSQL.Append("     INNER JOIN CHAMADOS CH  ON P.COD_CHAMADO = CH.COD_CHAMADO ")


                ' bWhere starts False, so Filtro's first condition opens the WHERE; a filter with
                ' nothing set returns every row joined to a chamado.
                MontaFiltros(Filtro, sbSQL, oCmd, bWhere)

                oCmd.CommandText = sbSQL.ToString
                oCmd.Connection = oCn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader
                While oDR.Read
                    ' CarregaDR sets only the column-backed fields, so every other member of the
                    ' new object keeps what the constructor gave it.
                    Dim obj As New BOAndamento
                    CarregaDR(oDR, obj)
                    oList.Add(obj)
                End While
                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As System.Exception
            ' A failure while reading discards the partly built list: the caller receives only the
            ' exception.
            FechaDataReader(oDR)
            exReturn = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oCn)
        End If

        If Not exReturn Is Nothing Then Throw exReturn

        Return oList
    End Function


    ''' <summary>
    ''' Returns the rows in situations 1, 2, 3 and 7 that match Filtro, with origin address, patient
    ''' and decided team. The origin's serialized INFO_GPS is parsed per row in .NET into
    ''' GPS_LAT_CHAMADO and GPS_LONG_CHAMADO and is then dropped from the table.
    ''' </summary>
    Public Shared Function CarregaDTGPS(ByVal Filtro As FiltroAndamento,
                                        Optional ByVal nMaxReg As Integer = 0,
                                        Optional ByVal Trans As Object = Nothing,
                                        Optional ByVal UseDB As eDatabases = eDatabases.Producao,
                                        Optional ByVal sFiltroServicos As String = "") As DataTable

        Dim oCn As SqlConnection = Nothing
        Dim sbSQL As System.Text.StringBuilder
        Dim exReturn As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim dt As New DataTable

        If Trans Is Nothing Then
            Try
                oCn = GetDBConnection(UseDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)
            End Try
        Else
            oCn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sbSQL = New StringBuilder
                sbSQL.Append(" SELECT ")
                sbSQL.Append("  A.COD_CHAMADO ")
                sbSQL.Append(" ,A.MOTIVO AS COD_MOTIVO ")
                sbSQL.Append(" ,A.COD_ORIGEM AS COD_ORIGEM ")
                ' MOTIVO becomes a fixed label for codes 0 to 3 and '' for any other value;
                ' COD_MOTIVO keeps the number.
                sbSQL.Append("	,CASE A.MOTIVO WHEN 0 THEN 'SOCORRO' WHEN 1 THEN 'MULTIPLAS VÍTIMAS' WHEN 2 THEN 'TRANSPORTE' WHEN 3 THEN 'EVENTO' ELSE '' END AS MOTIVO ")
                sbSQL.Append("	,A.SITUACAO AS SITUACAO ")
                sbSQL.Append("	,A.DESCRICAO AS DESCRICAO ")
                sbSQL.Append("	,ISNULL(LO.ENDERECO, '') AS ENDERECO, ISNULL(LO.NUMERAL, '') AS NUMERAL, B.NOME AS BAIRRO, C.NOME AS CIDADE  ")
                sbSQL.Append("	,LO.INFO_GPS ")
                sbSQL.Append(" ,PA.NOME AS PACIENTE, PA.COD_PACIENTE AS COD_PACIENTE ")
                sbSQL.Append(" ,D.COD_EQUIPE AS COD_EQUIPE ")

                sbSQL.Append(" FROM	ANDAMENTOS A WITH(READPAST) ")
                ' ANDAMENTOS is joined to itself on its key, so the same row is reachable as A,
                ' used by this SELECT, and as P, used by MontaFiltros.
                sbSQL.Append(" INNER JOIN ANDAMENTOS P WITH(READPAST) ON P.COD_ANDAMENTO = A.COD_ANDAMENTO ")
                sbSQL.Append(" INNER JOIN LOCAIS LO ON LO.COD_LOCAL = A.COD_ORIGEM  ")
                sbSQL.Append(" INNER JOIN BAIRROS B ON B.COD_BAIRRO = LO.COD_BAIRRO ")
                sbSQL.Append(" INNER JOIN CIDADES C ON C.COD_CIDADE = B.COD_CIDADE ")
                sbSQL.Append(" INNER JOIN ESTADOS E ON E.COD_ESTADO = C.COD_ESTADO ")
                ' The inner joins drop rows lacking a place, bairro, city, state or patient. Each
                ' patient of the chamado yields its own row.
                sbSQL.Append(" INNER JOIN PACIENTES PA ON PA.COD_CHAMADO = A.COD_CHAMADO ")
                ' Only decisions with DECISAO 1 or 10 are joined per patient. A patient with
                ' several such decisions appears once per decision, and one with none gets a NULL
                ' COD_EQUIPE.
                sbSQL.Append(" LEFT OUTER JOIN DECISOES D ON D.COD_PACIENTE = PA.COD_PACIENTE AND (D.DECISAO = 10 OR D.DECISAO = 1)  ")
                sbSQL.Append(" LEFT JOIN EQUIPES EQ ON EQ.COD_EQUIPE = D.COD_EQUIPE ")
                sbSQL.Append(" LEFT JOIN VEICULOS V ON V.COD_VEICULO = EQ.COD_VEICULO  ")

                ' The fixed situation test comes first, and every filter is ANDed to it.
                sbSQL.Append(" WHERE (A.SITUACAO = 1 OR A.SITUACAO = 2 OR A.SITUACAO = 3 OR A.SITUACAO = 7) ")
                ' The WHERE is already written, so bWhere is set and MontaFiltros prefixes each of
                ' its conditions with AND.
                bWhere = True
                MontaFiltros(Filtro, sbSQL, oCmd, bWhere)
                sbSQL.Append(" ORDER BY A.COD_CHAMADO DESC ")

                oCmd.CommandText = sbSQL.ToString
                oCmd.Connection = oCn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                dt = New DataTable
                Dim oDA As New SqlDataAdapter(oCmd)
                oDA.Fill(dt)
                oDA.Dispose()

                ' Columns added without a type are String columns, so the coordinates are stored
                ' as text.
                dt.Columns.Add("GPS_LAT_CHAMADO")
                dt.Columns.Add("GPS_LONG_CHAMADO")
                For Each oRow As DataRow In dt.Rows
                    ' A row with NULL or empty INFO_GPS keeps DBNull in both new columns.
                    Dim sInfoGps As String = If(IsDBNull(oRow("INFO_GPS")), String.Empty, CStr(oRow("INFO_GPS")))

                    If String.IsNullOrEmpty(sInfoGps) = False Then
                        ' If any row's text fails to parse, the whole call fails with the load
                        ' error, not just that row.
                        Dim oInfoGps As BOInfoGPS = BOInfoGPS.Deserialize(sInfoGps)
                        oRow("GPS_LAT_CHAMADO") = oInfoGps.Marcador.GpsLat
                        oRow("GPS_LONG_CHAMADO") = oInfoGps.Marcador.GpsLong
                    End If
                Next

                ' INFO_GPS is removed only after the loop has read it, so the caller never sees
                ' the serialized form.
                dt.Columns.Remove("INFO_GPS")
            End Using

        Catch ex As System.Exception
            exReturn = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oCn)
        End If

        If Not exReturn Is Nothing Then Throw exReturn

        Return dt
    End Function


    ''' <summary>
    ''' Fills oList.Items with the open records (situations 1, 2, 3 and 7). oList and oExceptionList
    ''' are late-bound and must expose an Items collection of SyleNia.ListItem.
    ''' </summary>
    Public Shared Sub CarregaListaAtivosGPS(ByVal oList As Object,
                                            ByVal Filtro As FiltroAndamento,
                                            ByVal oExceptionList As Object,
                                            Optional ByVal nMaxReg As Integer = 0,
                                            Optional ByVal Trans As Object = Nothing,
                                            Optional ByVal UseDB As eDatabases = eDatabases.Producao,
                                            Optional ByVal sFiltroServicos As String = "")

        Dim oCn As SqlConnection = Nothing
        Dim sbSQL As System.Text.StringBuilder
        Dim exReturn As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oCn = GetDBConnection(UseDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)
            End Try
        Else
            oCn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sbSQL = New StringBuilder
                sbSQL.Append("SELECT	")
                ' Here only a positive nMaxReg adds TOP.
                If nMaxReg > 0 Then sbSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
                ' The reader below reads these two columns by position: 0 is COD_ANDAMENTO and 1
                ' is COD_CHAMADO.
                sbSQL.Append("COD_ANDAMENTO, COD_CHAMADO ")
                sbSQL.Append("FROM	ANDAMENTOS AS P ")
                sbSQL.Append(" WHERE (P.SITUACAO = 1 OR P.SITUACAO = 2 OR P.SITUACAO = 3 OR P.SITUACAO = 7) ")

                ' The WHERE is already open, so MontaFiltros joins its conditions with AND.
                bWhere = True

                MontaFiltros(Filtro, sbSQL, oCmd, bWhere)

                ' Items of oExceptionList are excluded by their Value, which is compared to
                ' COD_ANDAMENTO through parameters @Excecao0, @Excecao1 and so on. An empty list
                ' adds nothing, which avoids an empty IN list.
                If Not oExceptionList Is Nothing Then
                    If oExceptionList.Items.Count > 0 Then
                        If Not bWhere Then sbSQL.Append(" WHERE ") : bWhere = True Else sbSQL.Append(" AND ")

                        sbSQL.Append(" COD_ANDAMENTO NOT IN ( ")

                        Dim sbExceptions As New System.Text.StringBuilder()
                        Dim nExcecao As Integer = 0
                        ' Each element of the late-bound Items collection is cast to
                        ' SyleNia.ListItem; an element of another type makes the call fail with
                        ' the list error.
                        For Each oItem As SyleNia.ListItem In oExceptionList.Items
                            If sbExceptions.Length > 0 Then sbExceptions.Append(",")
                            sbExceptions.Append("@Excecao" & nExcecao.ToString)
                            oCmd.Parameters.AddWithValue("@Excecao" & nExcecao.ToString, oItem.Value)
                            nExcecao += 1
                        Next

                        sbSQL.Append(sbExceptions.ToString)
                        sbSQL.Append(" ) ")
                    End If
                End If


                ' ORDER BY 2 sorts by the second selected column, COD_CHAMADO.
                sbSQL.Append("ORDER BY 2 ")

                oCmd.CommandText = sbSQL.ToString
                oCmd.Connection = oCn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader

                ' The target list is cleared only after the query has run, so a failing query
                ' leaves the old items in place; a failure while reading leaves the list partly
                ' filled.
                oList.Items.Clear()
                While oDR.Read
                    ' The first ListItem argument is COD_CHAMADO as text, or '' when it is NULL;
                    ' the second is COD_ANDAMENTO as text.
                    oList.Items.Add(New SyleNia.ListItem(If(oDR.IsDBNull(1), String.Empty, CType(oDR(1), String)), CType(oDR(0), String)))
                End While
                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As System.Exception
            FechaDataReader(oDR)
            ' This error uses the list message key and the plural table name, unlike the
            ' single-row loaders.
            exReturn = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaListaM"), TeldeRex.ML.Valor("TabANDAMENTOSPlural")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oCn)
        End If

        If Not exReturn Is Nothing Then Throw exReturn

    End Sub

    ''' <summary>
    ''' Inserts obj when _CodAndamento is Nothing. Otherwise it updates the row with that code, but
    ''' only while the row's TSTAMP still equals obj._Tstamp. On success obj holds the row's code
    ''' (new after an insert) and its current TSTAMP, so a later Salva can update it again. Without
    ''' Trans it runs in a transaction of its own on its own connection; with Trans it joins the
    ''' caller's transaction and leaves commit, rollback and the connection to the caller.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOAndamento, Optional ByVal Trans As Object = Nothing)
        Dim oCn As SqlConnection = Nothing
        Dim sbSQL As System.Text.StringBuilder
        Dim exReturn As ApplicationException = Nothing
        Dim bExternalTrans As Boolean
        Dim bIsInsert As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oCn = GetDBConnection(obj.CurrentDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            oCn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            If Not bExternalTrans Then
                ' Trans is reused to hold the internal transaction, so the same Commit and
                ' Rollback code serves both cases; bExternalTrans records who owns it.
                Trans = oCn.BeginTransaction
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oCn
                ' Every command on this connection must be enlisted, because SqlClient refuses to
                ' run a command on a connection with a pending local transaction unless its
                ' Transaction is set.
                oCmd.Transaction = CType(Trans, SqlTransaction)

                sbSQL = New StringBuilder
                ' Whether _CodAndamento is Nothing is the only test deciding insert versus update.
                If obj._CodAndamento Is Nothing Then
                    bIsInsert = True
                    ' COD_ANDAMENTO and TSTAMP are left out of the INSERT; the database fills
                    ' them, and both are read back after the insert.
                    sbSQL.Append("INSERT INTO ANDAMENTOS( ")
                    sbSQL.Append("	BAIRRO ")
                    sbSQL.Append("	,CIDADE ")
                    sbSQL.Append("	,COD_CHAMADO ")
                    sbSQL.Append("	,COD_DECISAO ")
                    sbSQL.Append("	,COD_DESTINO ")
                    sbSQL.Append("	,COD_LIGACAO ")
                    sbSQL.Append("	,COD_ORIGEM ")
                    sbSQL.Append("	,COD_REGIAO ")
                    sbSQL.Append("	,DATAHORA_PREVISTA ")
                    sbSQL.Append("	,DECISAO_STR ")
                    sbSQL.Append("	,DECISAO_VAL ")
                    sbSQL.Append("	,DESC_EVENTO ")
                    sbSQL.Append("	,DESCRICAO ")
                    sbSQL.Append("	,ENDERECO ")
                    sbSQL.Append("	,EQUIPE ")
                    sbSQL.Append("	,EQUIPE_RESERVADA ")
                    sbSQL.Append("	,EVENTO ")
                    sbSQL.Append("	,GPS_QUALIDADE ")
                    sbSQL.Append("	,GRAVIDADE ")
                    sbSQL.Append("	,HORA_INICIO ")
                    sbSQL.Append("	,HORARIO_DECISAO ")
                    sbSQL.Append("	,HORARIO_EVENTO ")
                    sbSQL.Append("	,MEDICO ")
                    sbSQL.Append("	,MOTIVO ")
                    sbSQL.Append("	,NOME_REGIAO ")
                    sbSQL.Append("	,NR_EQUIPES ")
                    sbSQL.Append("	,NR_PACIENTES ")
                    sbSQL.Append("	,NUMERAL ")
                    sbSQL.Append("	,PACIENTE1 ")
                    sbSQL.Append("	,PAIS ")
                    sbSQL.Append("	,REFERENCIA ")
                    sbSQL.Append("	,SITUACAO ")
                    sbSQL.Append("	,SITUACAO_STR ")
                    sbSQL.Append("	,TARM ")
                    sbSQL.Append("	,TIPO_TRANSF ")
                    sbSQL.Append(") VALUES ( ")
                    sbSQL.Append("	@BAIRRO ")
                    sbSQL.Append("	,@CIDADE ")
                    sbSQL.Append("	,@COD_CHAMADO ")
                    sbSQL.Append("	,@COD_DECISAO ")
                    sbSQL.Append("	,@COD_DESTINO ")
                    sbSQL.Append("	,@COD_LIGACAO ")
                    sbSQL.Append("	,@COD_ORIGEM ")
                    sbSQL.Append("	,@COD_REGIAO ")
                    sbSQL.Append("	,@DATAHORA_PREVISTA ")
                    sbSQL.Append("	,@DECISAO_STR ")
                    sbSQL.Append("	,@DECISAO_VAL ")
                    sbSQL.Append("	,@DESC_EVENTO ")
                    sbSQL.Append("	,@DESCRICAO ")
                    sbSQL.Append("	,@ENDERECO ")
                    sbSQL.Append("	,@EQUIPE ")
                    sbSQL.Append("	,@EQUIPE_RESERVADA ")
                    sbSQL.Append("	,@EVENTO ")
                    sbSQL.Append("	,@GPS_QUALIDADE ")
                    sbSQL.Append("	,@GRAVIDADE ")
                    sbSQL.Append("	,@HORA_INICIO ")
                    sbSQL.Append("	,@HORARIO_DECISAO ")
                    sbSQL.Append("	,@HORARIO_EVENTO ")
                    sbSQL.Append("	,@MEDICO ")
                    sbSQL.Append("	,@MOTIVO ")
                    sbSQL.Append("	,@NOME_REGIAO ")
                    sbSQL.Append("	,@NR_EQUIPES ")
                    sbSQL.Append("	,@NR_PACIENTES ")
                    sbSQL.Append("	,@NUMERAL ")
                    sbSQL.Append("	,@PACIENTE1 ")
                    sbSQL.Append("	,@PAIS ")
                    sbSQL.Append("	,@REFERENCIA ")
                    sbSQL.Append("	,@SITUACAO ")
                    sbSQL.Append("	,@SITUACAO_STR ")
                    sbSQL.Append("	,@TARM ")
                    sbSQL.Append("	,@TIPO_TRANSF ")
                    sbSQL.Append(") ")
                Else
                    sbSQL.Append("UPDATE ANDAMENTOS SET ")
                    sbSQL.Append("	BAIRRO = @BAIRRO ")
                    sbSQL.Append("	,CIDADE = @CIDADE ")
                    sbSQL.Append("	,COD_CHAMADO = @COD_CHAMADO ")
                    sbSQL.Append("	,COD_DECISAO = @COD_DECISAO ")
                    sbSQL.Append("	,COD_DESTINO = @COD_DESTINO ")
                    sbSQL.Append("	,COD_LIGACAO = @COD_LIGACAO ")
                    sbSQL.Append("	,COD_ORIGEM = @COD_ORIGEM ")
                    sbSQL.Append("	,COD_REGIAO = @COD_REGIAO ")
                    sbSQL.Append("	,DATAHORA_PREVISTA = @DATAHORA_PREVISTA ")
                    sbSQL.Append("	,DECISAO_STR = @DECISAO_STR ")
                    sbSQL.Append("	,DECISAO_VAL = @DECISAO_VAL ")
                    sbSQL.Append("	,DESC_EVENTO = @DESC_EVENTO ")
                    sbSQL.Append("	,DESCRICAO = @DESCRICAO ")
                    sbSQL.Append("	,ENDERECO = @ENDERECO ")
                    sbSQL.Append("	,EQUIPE = @EQUIPE ")
                    sbSQL.Append("	,EQUIPE_RESERVADA = @EQUIPE_RESERVADA ")
                    sbSQL.Append("	,EVENTO = @EVENTO ")
                    sbSQL.Append("	,GPS_QUALIDADE = @GPS_QUALIDADE ")
                    sbSQL.Append("	,GRAVIDADE = @GRAVIDADE ")
                    sbSQL.Append("	,HORA_INICIO = @HORA_INICIO ")
                    sbSQL.Append("	,HORARIO_DECISAO = @HORARIO_DECISAO ")
                    sbSQL.Append("	,HORARIO_EVENTO = @HORARIO_EVENTO ")
                    sbSQL.Append("	,MEDICO = @MEDICO ")
                    sbSQL.Append("	,MOTIVO = @MOTIVO ")
                    sbSQL.Append("	,NOME_REGIAO = @NOME_REGIAO ")
                    sbSQL.Append("	,NR_EQUIPES = @NR_EQUIPES ")
                    sbSQL.Append("	,NR_PACIENTES = @NR_PACIENTES ")
                    sbSQL.Append("	,NUMERAL = @NUMERAL ")
                    sbSQL.Append("	,PACIENTE1 = @PACIENTE1 ")
                    sbSQL.Append("	,PAIS = @PAIS ")
                    sbSQL.Append("	,REFERENCIA = @REFERENCIA ")
                    sbSQL.Append("	,SITUACAO = @SITUACAO ")
                    sbSQL.Append("	,SITUACAO_STR = @SITUACAO_STR ")
                    sbSQL.Append("	,TARM = @TARM ")
                    sbSQL.Append("	,TIPO_TRANSF = @TIPO_TRANSF ")
                    ' Both the key and the stamp must match. When the row's TSTAMP differs from
                    ' obj._Tstamp, no row is updated, and the zero count checked below becomes the
                    ' data-changed error.
                    sbSQL.Append("WHERE	COD_ANDAMENTO = @COD_ANDAMENTO ")
                    oCmd.Parameters.AddWithValue("@COD_ANDAMENTO", obj._CodAndamento)
                    ' The cast is on the column side, so the INT held in _Tstamp is compared
                    ' directly.
                    sbSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                    oCmd.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                End If

                ' Each field becomes a parameter. Text equal to String.Empty and nullable fields
                ' equal to Nothing are sent as NULL; anything else goes through AddWithValue. The
                ' same names serve the INSERT and the UPDATE, so both statements receive the full
                ' set, and an empty string is stored as NULL, never as ''.
                If obj._Bairro <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@BAIRRO", obj._Bairro)
                Else
                    ' For a NULL, the parameter is declared with a fixed SqlDbType and then given
                    ' DBNull, so its type does not depend on a value.
                    oCmd.Parameters.Add("@BAIRRO", SqlDbType.VarChar)
                    oCmd.Parameters("@BAIRRO").Value = DBNull.Value
                End If

                If obj._Cidade <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@CIDADE", obj._Cidade)
                Else
                    oCmd.Parameters.Add("@CIDADE", SqlDbType.VarChar)
                    oCmd.Parameters("@CIDADE").Value = DBNull.Value
                End If

                If Not obj._CodChamado Is Nothing Then
                    oCmd.Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado)
                Else
                    oCmd.Parameters.Add("@COD_CHAMADO", SqlDbType.Int)
                    oCmd.Parameters("@COD_CHAMADO").Value = DBNull.Value
                End If

                If Not obj._CodDecisao Is Nothing Then
                    oCmd.Parameters.AddWithValue("@COD_DECISAO", obj._CodDecisao)
                Else
                    oCmd.Parameters.Add("@COD_DECISAO", SqlDbType.Int)
                    oCmd.Parameters("@COD_DECISAO").Value = DBNull.Value
                End If

                If Not obj._CodDestino Is Nothing Then
                    oCmd.Parameters.AddWithValue("@COD_DESTINO", obj._CodDestino)
                Else
                    oCmd.Parameters.Add("@COD_DESTINO", SqlDbType.Int)
                    oCmd.Parameters("@COD_DESTINO").Value = DBNull.Value
                End If

                If Not obj._CodLigacao Is Nothing Then
                    oCmd.Parameters.AddWithValue("@COD_LIGACAO", obj._CodLigacao)
                Else
                    oCmd.Parameters.Add("@COD_LIGACAO", SqlDbType.Int)
                    oCmd.Parameters("@COD_LIGACAO").Value = DBNull.Value
                End If

                If Not obj._CodOrigem Is Nothing Then
                    oCmd.Parameters.AddWithValue("@COD_ORIGEM", obj._CodOrigem)
                Else
                    oCmd.Parameters.Add("@COD_ORIGEM", SqlDbType.Int)
                    oCmd.Parameters("@COD_ORIGEM").Value = DBNull.Value
                End If

                If Not obj._CodRegiao Is Nothing Then
                    oCmd.Parameters.AddWithValue("@COD_REGIAO", obj._CodRegiao)
                Else
                    oCmd.Parameters.Add("@COD_REGIAO", SqlDbType.Int)
                    oCmd.Parameters("@COD_REGIAO").Value = DBNull.Value
                End If

                If Not obj._DatahoraPrevista Is Nothing Then
                    oCmd.Parameters.AddWithValue("@DATAHORA_PREVISTA", obj._DatahoraPrevista)
                Else
                    oCmd.Parameters.Add("@DATAHORA_PREVISTA", SqlDbType.DateTime)
                    oCmd.Parameters("@DATAHORA_PREVISTA").Value = DBNull.Value
                End If

                If obj._DecisaoStr <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@DECISAO_STR", obj._DecisaoStr)
                Else
                    oCmd.Parameters.Add("@DECISAO_STR", SqlDbType.VarChar)
                    oCmd.Parameters("@DECISAO_STR").Value = DBNull.Value
                End If

                If Not obj._DecisaoVal Is Nothing Then
                    oCmd.Parameters.AddWithValue("@DECISAO_VAL", obj._DecisaoVal)
                Else
                    oCmd.Parameters.Add("@DECISAO_VAL", SqlDbType.Int)
                    oCmd.Parameters("@DECISAO_VAL").Value = DBNull.Value
                End If

                If obj._DescEvento <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@DESC_EVENTO", obj._DescEvento)
                Else
                    oCmd.Parameters.Add("@DESC_EVENTO", SqlDbType.VarChar)
                    oCmd.Parameters("@DESC_EVENTO").Value = DBNull.Value
                End If

                If obj._Descricao <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
                Else
                    oCmd.Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                    oCmd.Parameters("@DESCRICAO").Value = DBNull.Value
                End If

                If obj._Endereco <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@ENDERECO", obj._Endereco)
                Else
                    oCmd.Parameters.Add("@ENDERECO", SqlDbType.VarChar)
                    oCmd.Parameters("@ENDERECO").Value = DBNull.Value
                End If

                If obj._Equipe <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@EQUIPE", obj._Equipe)
                Else
                    oCmd.Parameters.Add("@EQUIPE", SqlDbType.VarChar)
                    oCmd.Parameters("@EQUIPE").Value = DBNull.Value
                End If

                If Not obj._EquipeReservada Is Nothing Then
                    oCmd.Parameters.AddWithValue("@EQUIPE_RESERVADA", obj._EquipeReservada)
                Else
                    oCmd.Parameters.Add("@EQUIPE_RESERVADA", SqlDbType.Bit)
                    oCmd.Parameters("@EQUIPE_RESERVADA").Value = DBNull.Value
                End If

                If obj._Evento <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@EVENTO", obj._Evento)
                Else
                    oCmd.Parameters.Add("@EVENTO", SqlDbType.VarChar)
                    oCmd.Parameters("@EVENTO").Value = DBNull.Value
                End If

                If Not obj._GpsQualidade Is Nothing Then
                    oCmd.Parameters.AddWithValue("@GPS_QUALIDADE", obj._GpsQualidade)
                Else
                    oCmd.Parameters.Add("@GPS_QUALIDADE", SqlDbType.Int)
                    oCmd.Parameters("@GPS_QUALIDADE").Value = DBNull.Value
                End If

                If Not obj._Gravidade Is Nothing Then
                    oCmd.Parameters.AddWithValue("@GRAVIDADE", obj._Gravidade)
                Else
                    oCmd.Parameters.Add("@GRAVIDADE", SqlDbType.Int)
                    oCmd.Parameters("@GRAVIDADE").Value = DBNull.Value
                End If

                If Not obj._HoraInicio Is Nothing Then
                    oCmd.Parameters.AddWithValue("@HORA_INICIO", obj._HoraInicio)
                Else
                    oCmd.Parameters.Add("@HORA_INICIO", SqlDbType.DateTime)
                    oCmd.Parameters("@HORA_INICIO").Value = DBNull.Value
                End If

                If Not obj._HorarioDecisao Is Nothing Then
                    oCmd.Parameters.AddWithValue("@HORARIO_DECISAO", obj._HorarioDecisao)
                Else
                    oCmd.Parameters.Add("@HORARIO_DECISAO", SqlDbType.DateTime)
                    oCmd.Parameters("@HORARIO_DECISAO").Value = DBNull.Value
                End If

                If Not obj._HorarioEvento Is Nothing Then
                    oCmd.Parameters.AddWithValue("@HORARIO_EVENTO", obj._HorarioEvento)
                Else
                    oCmd.Parameters.Add("@HORARIO_EVENTO", SqlDbType.DateTime)
                    oCmd.Parameters("@HORARIO_EVENTO").Value = DBNull.Value
                End If

                If obj._Medico <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@MEDICO", obj._Medico)
                Else
                    oCmd.Parameters.Add("@MEDICO", SqlDbType.VarChar)
                    oCmd.Parameters("@MEDICO").Value = DBNull.Value
                End If

                If Not obj._Motivo Is Nothing Then
                    oCmd.Parameters.AddWithValue("@MOTIVO", obj._Motivo)
                Else
                    oCmd.Parameters.Add("@MOTIVO", SqlDbType.Int)
                    oCmd.Parameters("@MOTIVO").Value = DBNull.Value
                End If

                If obj._NomeRegiao <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@NOME_REGIAO", obj._NomeRegiao)
                Else
                    oCmd.Parameters.Add("@NOME_REGIAO", SqlDbType.VarChar)
                    oCmd.Parameters("@NOME_REGIAO").Value = DBNull.Value
                End If

                If Not obj._NrEquipes Is Nothing Then
                    oCmd.Parameters.AddWithValue("@NR_EQUIPES", obj._NrEquipes)
                Else
                    oCmd.Parameters.Add("@NR_EQUIPES", SqlDbType.Int)
                    oCmd.Parameters("@NR_EQUIPES").Value = DBNull.Value
                End If

                If Not obj._NrPacientes Is Nothing Then
                    oCmd.Parameters.AddWithValue("@NR_PACIENTES", obj._NrPacientes)
                Else
                    oCmd.Parameters.Add("@NR_PACIENTES", SqlDbType.Int)
                    oCmd.Parameters("@NR_PACIENTES").Value = DBNull.Value
                End If

                If obj._Numeral <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@NUMERAL", obj._Numeral)
                Else
                    oCmd.Parameters.Add("@NUMERAL", SqlDbType.VarChar)
                    oCmd.Parameters("@NUMERAL").Value = DBNull.Value
                End If

                If obj._Paciente1 <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@PACIENTE1", obj._Paciente1)
                Else
                    oCmd.Parameters.Add("@PACIENTE1", SqlDbType.VarChar)
                    oCmd.Parameters("@PACIENTE1").Value = DBNull.Value
                End If

                If obj._Pais <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@PAIS", obj._Pais)
                Else
                    oCmd.Parameters.Add("@PAIS", SqlDbType.VarChar)
                    oCmd.Parameters("@PAIS").Value = DBNull.Value
                End If

                If obj._Referencia <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@REFERENCIA", obj._Referencia)
                Else
                    oCmd.Parameters.Add("@REFERENCIA", SqlDbType.VarChar)
                    oCmd.Parameters("@REFERENCIA").Value = DBNull.Value
                End If

                If Not obj._Situacao Is Nothing Then
                    oCmd.Parameters.AddWithValue("@SITUACAO", obj._Situacao)
                Else
                    oCmd.Parameters.Add("@SITUACAO", SqlDbType.Int)
                    oCmd.Parameters("@SITUACAO").Value = DBNull.Value
                End If

                If obj._SituacaoStr <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@SITUACAO_STR", obj._SituacaoStr)
                Else
                    oCmd.Parameters.Add("@SITUACAO_STR", SqlDbType.VarChar)
                    oCmd.Parameters("@SITUACAO_STR").Value = DBNull.Value
                End If

                If obj._Tarm <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@TARM", obj._Tarm)
                Else
                    oCmd.Parameters.Add("@TARM", SqlDbType.VarChar)
                    oCmd.Parameters("@TARM").Value = DBNull.Value
                End If

                If Not obj._TipoTransferencia Is Nothing Then
                    oCmd.Parameters.AddWithValue("@TIPO_TRANSF", obj._TipoTransferencia)
                Else
                    oCmd.Parameters.Add("@TIPO_TRANSF", SqlDbType.Int)
                    oCmd.Parameters("@TIPO_TRANSF").Value = DBNull.Value
                End If

                oCmd.CommandText = sbSQL.ToString
                ' For an UPDATE, zero rows affected means the key no longer exists or the stamp no
                ' longer matches. The error is held, an internal transaction is rolled back here,
                ' and Exit Try goes through Finally to the throw after End Try. A caller's
                ' transaction is left for the caller to roll back.
                If oCmd.ExecuteNonQuery = 0 Then
                    exReturn = New ApplicationException(String.Format(TeldeRex.ML.Valor("WDadoAlteradoM"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")))
                    If Not bExternalTrans Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If

                If bIsInsert Then
                    ' The command is reused, so the INSERT's parameters are cleared before it is
                    ' sent with the new text.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    ' SELECT @@IDENTITY runs on the same connection and transaction right after
                    ' the INSERT and returns the last identity value generated in this session. It
                    ' comes back as a Decimal, which CInt converts to the key.
                    obj._CodAndamento = CInt(oCmd.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back in its INT form, so the next update of this
                ' object compares against the current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM ANDAMENTOS WHERE COD_ANDAMENTO = @COD_ANDAMENTO"
                ' By this point _CodAndamento is set for both insert and update, so .Value does
                ' not fail.
                oCmd.Parameters.AddWithValue("@COD_ANDAMENTO", obj._CodAndamento.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            ' Commit runs only for an internal transaction and only after the stamp has been read,
            ' so a failure in any earlier step also rolls back the write.
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' A duplicate-key error gets a message that names the COD_CHAMADO field label as the
            ' one that cannot repeat; any other SQL error gets the generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                exReturn = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroJaCadastradoM"), TeldeRex.ML.Valor("TabANDAMENTOSSingular"), String.Format("{0} {1}.", TeldeRex.ML.Valor("WNaoPodeHaverRepeticaoEntre"), TeldeRex.ML.Valor("frmAndamentosColCOD_CHAMADO"))), ex)
            Else
                exReturn = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)
            End If

            ' A transaction the server has already ended reports Nothing as its Connection, and
            ' Rollback would then throw; the check skips the rollback in that case.
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing inside Catch still runs Finally, so the insert reset and the connection
            ' release happen before the caller sees the error.
            Throw exReturn
        Catch ex As System.Exception
            exReturn = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw exReturn
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If bIsInsert AndAlso exReturn IsNot Nothing Then obj._CodAndamento = Nothing : obj._Tstamp = Nothing
            ' Releasing the connection in Finally covers the success path, the Exit Try path and
            ' both rethrows.
            If Not bExternalTrans Then
                ReleaseDBConnection(oCn)
            End If
        End Try

        ' An error reaches this line only on the zero-rows path, since both Catch blocks have
        ' already thrown.
        If Not exReturn Is Nothing Then Throw exReturn

    End Sub


    ''' <summary>
    ''' Deletes the row whose COD_ANDAMENTO equals obj._CodAndamento, in a transaction of its own
    ''' when no Trans is passed. No TSTAMP check is made and the affected-row count is not read, so
    ''' a call for a row that is already gone finishes without error. obj itself is not changed, and
    ''' its code stays set after the delete.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOAndamento, Optional ByVal Trans As Object = Nothing)
        Dim oCn As SqlConnection = Nothing
        Dim sbSQL As System.Text.StringBuilder
        Dim exReturn As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oCn = GetDBConnection(obj.CurrentDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            oCn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            If Not bExternalTrans Then
                Trans = oCn.BeginTransaction
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oCn
                oCmd.Transaction = CType(Trans, SqlTransaction)

                With oCmd
                    sbSQL = New StringBuilder
                    sbSQL.Append("DELETE FROM ANDAMENTOS ")
                    sbSQL.Append("WHERE	COD_ANDAMENTO = @COD_ANDAMENTO ")

                    ' _CodAndamento.Value throws for an object that was never saved; inside the
                    ' Try, that becomes the removal error.
                    .Parameters.AddWithValue("@COD_ANDAMENTO", obj._CodAndamento.Value)
                    .CommandText = sbSQL.ToString

                    .ExecuteNonQuery()
                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' Errors numbered SQL_POSSUI_DEPENDENCIAS get the dependency message; every other SQL
            ' error gets the generic removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                exReturn = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDependenciaM"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)
            Else
                exReturn = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDo"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)
            End If

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As System.Exception
            ' Unlike Salva, errors are not thrown from the Catch blocks. They are held so that the
            ' connection release below runs first.
            exReturn = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDo"), TeldeRex.ML.Valor("TabANDAMENTOSSingular")), ex)

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        If Not bExternalTrans Then
            ReleaseDBConnection(oCn)
        End If

        If Not exReturn Is Nothing Then Throw exReturn

    End Sub

    ''' <summary>
    ''' Returns ANDAMENTOS rows with text labels for motive, GRAVIDADE, TIPO_SOCORRO and service.
    ''' Opcoes handles the connection, command execution and error conversion in place of
    ''' GetDBConnection. The SQL has no WHERE and no ORDER BY, so it returns every row that has an
    ''' origin place with a bairro, in no fixed order.
    ''' </summary>
    Public Shared Function CarregaDTCEIC(ByVal Filtro As FiltroAndamento,
                                         ByVal Opcoes As BOOpcoes,
                                         Optional ByVal MaxReg As Integer = 0) As DataTable

        Dim sbSql As System.Text.StringBuilder
        Dim bWhere As Boolean = False
        Dim exReturn As ApplicationException = Nothing
        Dim dt As New DataTable


        ' InicializaConnection must run before ExecutaDataAdapter. It pairs with
        ' FinalizaConnection(False) after the Try, which runs on both success and failure.
        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabANDAMENTOSSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlCommand
                sbSql = New System.Text.StringBuilder
                sbSql.Append(" SELECT ")
                sbSql.Append("  A.COD_CHAMADO ")
                sbSql.Append(" ,A.HORA_INICIO AS HORA_INICIO ")
                sbSql.Append(" ,A.SITUACAO_STR AS SITUACAO_ATENDIMENTO ")
                sbSql.Append(" ,A.MOTIVO AS COD_MOTIVO ")
                ' COD_MOTIVO keeps the number, while MOTIVO becomes a fixed label for 0 to 3 and
                ' '' for any other value.
                sbSql.Append(" ,CASE A.MOTIVO WHEN 0 THEN 'SOCORRO' WHEN 1 THEN 'MULTIPLAS VÍTIMAS' WHEN 2 THEN 'TRANSPORTE' WHEN 3 THEN 'EVENTO' ELSE '' END AS MOTIVO ")
                sbSql.Append(" ,ISNULL(TS.DESCRICAO, '') AS TIPO_SOCORRO ")
                sbSql.Append(" ,A.DESCRICAO AS DESCRICAO ")
                sbSql.Append(" ,ISNULL(LO.ENDERECO, '') AS ENDERECO, ISNULL(LO.NUMERAL, '') AS NUMERAL, B.NOME AS BAIRRO, ISNULL(A.REFERENCIA, '') AS REFERENCIA ")
                sbSql.Append(" ,ISNULL(LO.INFO_GPS,'') AS INFO_GPS, ISNULL(LO.GPS_QUALIDADE, '') AS GPS_QUALIDADE ")
                sbSql.Append(" ,A.HORARIO_DECISAO AS HORARIO_DECISAO ")
                sbSql.Append(" ,A.DECISAO_STR AS DECISAO ")
                sbSql.Append(" ,CASE ")
                ' GRAVIDADE codes 1 to 6 become fixed labels, and any other value, including NULL,
                ' becomes ''.
                sbSql.Append("    WHEN A.GRAVIDADE = 1 THEN 'ILESO' ")
                sbSql.Append("    WHEN A.GRAVIDADE = 2 THEN 'PEQUENA' ")
                sbSql.Append("    WHEN A.GRAVIDADE = 3 THEN 'MEDIA' ")
                sbSql.Append("    WHEN A.GRAVIDADE = 4 THEN 'SEVERA' ")
                sbSql.Append("    WHEN A.GRAVIDADE = 5 THEN 'INDETERMINADA' ")
                sbSql.Append("    WHEN A.GRAVIDADE = 6 THEN 'MORTE' ")
                sbSql.Append("  ELSE '' END AS GRAVIDADE ")
                sbSql.Append(" ,A.HORARIO_EVENTO AS HORARIO_EVENTO ")
                sbSql.Append(" ,ISNULL(A.EVENTO, '') AS EVENTO ")
                sbSql.Append(" ,ISNULL(A.DESC_EVENTO, '') AS DESCRICAO_EVENTO ")
                ' TIPO_SERVICO is the SERVICOS_APOIO name for the row's chamado, or NULL when the
                ' chamado has no service.
                sbSql.Append(" ,(SELECT SA.NOME FROM SERVICOS_APOIO SA INNER JOIN CHAMADOS CH ON CH.COD_SERVICO = SA.COD_SERVICO WHERE CH.COD_CHAMADO = A.COD_CHAMADO) AS TIPO_SERVICO ")
                sbSql.Append(" FROM  ANDAMENTOS A WITH(READPAST) ")
                sbSql.Append(" LEFT OUTER JOIN DECISOES D ON D.COD_DECISAO = A.COD_DECISAO  ")
                ' The label comes from the parent of the decision's COD_TS, not from COD_TS
                ' itself. Rows without a decision, or whose type has no parent, get '' through
                ' ISNULL.
                sbSql.Append(" LEFT OUTER JOIN TIPOS_SOCORRO TS ON TS.COD_TS = (SELECT COD_PAI FROM TIPOS_SOCORRO WHERE COD_TS = D.COD_TS)  ")
                ' The INNER JOINs to LOCAIS and BAIRROS drop rows that lack an origin place or its
                ' bairro.
                sbSql.Append(" INNER JOIN LOCAIS LO ON LO.COD_LOCAL = A.COD_ORIGEM  ")
                sbSql.Append(" INNER JOIN BAIRROS B ON B.COD_BAIRRO = LO.COD_BAIRRO ")
                dt = Opcoes.ExecutaDataAdapter(oCmd, sbSql.ToString())
            End Using

        Catch ex As Exception
            ' ExceptionInConsulta builds the error from the caught exception, and it is thrown
            ' only after FinalizaConnection has run.
            exReturn = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If exReturn IsNot Nothing Then
            Throw exReturn
        End If

        Return dt

    End Function

End Class
