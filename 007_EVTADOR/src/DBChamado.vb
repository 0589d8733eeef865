' Reads, writes and queries rows of the CHAMADOS table for BOChamado objects through SqlClient,
' and fills tree nodes with year, month, day and hour entries for browsing calls by date. The
' methods that take an optional transaction run on that transaction's connection and leave it to
' the caller; without one they take a connection from DBControl and release it before throwing any
' error, wrapped in an ApplicationException whose text comes from ML.Valor. Carrega and
' CarregaArray select the SqlSelect column list and map rows with CarregaDR. CarregaDT,
' ConsultaChamadoDT and CarregaArrayCodigos build their own SELECT and share MontaFiltros, which
' appends WHERE conditions and their parameters from a FiltroChamado. Salva and Remove start and
' commit their own transaction when none is passed, and an update by Salva only succeeds while the
' object's INT stamp still matches the row.
Imports System.Data.SqlClient
Imports System.Text
Imports SAPHPBO.Enumeradores
Imports System.Windows.Forms
Imports EVTADOR.FiltroChamado
Imports TeldeRex

Public Class DBChamado

#Region " Variáveis Internas "

    Friend BOChamado As Object

#End Region

#Region " Carrega "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Carrega um objeto de acordo com a chave primária.
    ''' </summary>
    ''' <param name="obj">Objeto a ser carregado</param>
    ''' <param name="CodChamado"> chave primaria.</param>
    ''' <param name="Trans">Transação</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Carrega(ByRef obj As BOChamado, _
                ByVal CodChamado As Integer, _
                Optional ByVal Trans As Object = Nothing, _
                Optional ByVal oDatabase As Nullable(Of eDatabases) = Nothing) As Boolean
        ' Loads one call by code into obj and returns True when the row exists. The reader,
        ' connection and error are declared up front so the cleanup after the Try can see them
        ' whatever step failed.
        Dim Conn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim Excecao As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRetorno As Boolean = False

        ' Without a transaction the method opens its own connection, on oDatabase when it is given
        ' and otherwise on obj.CurrentDB. A failure to connect is rethrown at once as
        ' WErroDeConexaoBD, before any query runs.
        If Trans Is Nothing Then
            Try
                ' obj must not be Nothing even when oDatabase is given, because CurrentDB is read
                ' before the override is checked.
                Dim oDB As eDatabases = obj.CurrentDB
                If oDatabase.HasValue Then
                    oDB = oDatabase.Value
                End If
                Conn = DBControl.GetDBConnection(oDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSSingular")), ex)
            End Try
        Else
            ' Trans is typed Object, so Connection and the later assignment to oCmd.Transaction
            ' are late-bound. The connection borrowed here is not released by this method; the
            ' check at the end skips the release whenever Trans was given.
            Conn = Trans.Connection
        End If

        Try
            sb = New StringBuilder
            sb.Append(SqlSelect)
            ' SqlSelect ends with its FROM clause and a trailing space, so the WHERE can be
            ' appended directly. No FiltroChamado conditions are applied on this path; only the
            ' code selects the row.
            sb.Append("WHERE  COD_CHAMADO = @COD_CHAMADO ")

            Using oCmd As New SqlCommand(sb.ToString, Conn)
                oCmd.Parameters.AddWithValue("@COD_CHAMADO", CodChamado)
                ' A SqlCommand on a connection that has a pending local transaction must carry
                ' that transaction, so it is set from the argument whenever one was passed.
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader()
                ' Only the first row is read. When no row matches, bRetorno stays False and obj
                ' keeps every value it already had, since CarregaDR is never called.
                If oDR.Read Then
                    bRetorno = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using

        Catch ex As System.Exception
            ' Read or CarregaDR may have failed with the reader still open, so it is closed here.
            ' The exception is stored rather than thrown, so the connection release below still
            ' runs before the error reaches the caller.
            DBControl.FechaDataReader(oDR)
            Excecao = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHAMADOSSingular")), ex)
        End Try

        ' A connection opened by this method is released whether or not the query failed; one
        ' borrowed from Trans stays open for its owner.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not Excecao Is Nothing Then
            Throw Excecao
        End If

        Return bRetorno
    End Function

#End Region

#Region " MontaFiltros e SqlSelect"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Prepara o WHERE do SqlCommand com os parametros
    ''' </summary>
    ''' <param name="Filtro">Classe contendo os valores a serem filtrados</param>
    ''' <param name="sb">StringBuilder que armazena o SQL</param>
    ''' <param name="oCmd">Command usado na execucao do SQL</param>
    ''' <param name="bWhere">Indica que o comando ja possui WHERE</param>
    ''' -----------------------------------------------------------------------------
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChamado, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        ' A Nothing filter adds nothing and leaves bWhere as it was. Each condition is prefixed
        ' with WHERE the first time (setting bWhere) and with AND afterwards, so a caller whose
        ' SQL already has a WHERE passes bWhere = True. All conditions are ANDed, so an exact
        ' value and an I/F range on the same column can be combined and must all hold.
        If Not (Filtro Is Nothing) Then
            ' Example: Gravidade = 3 and Ciclico = 1 on a query with no WHERE give ' WHERE
            ' P.GRAVIDADE = @Gravidade AND P.CICLICO = @Ciclico' with two parameters. Conditions
            ' use alias P, which every query built in this class gives to CHAMADOS.
            If Filtro.Gravidade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.GRAVIDADE = @Gravidade ")
                oCmd.Parameters.AddWithValue("@Gravidade", Filtro.Gravidade.Value)
            End If
            If Filtro.Ciclico.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CICLICO = @Ciclico ")
                oCmd.Parameters.AddWithValue("@Ciclico", Filtro.Ciclico.Value)
            End If
            If Filtro.CiclicoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CICLICO >= @CiclicoI ")
                oCmd.Parameters.AddWithValue("@CiclicoI", Filtro.CiclicoI.Value)
            End If
            If Filtro.CiclicoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CICLICO <= @CiclicoF ")
                oCmd.Parameters.AddWithValue("@CiclicoF", Filtro.CiclicoF.Value)
            End If
            ' Setting CodBairro also switches off the CodCidade, CodEstado and CodPais filters
            ' further down, since that block only runs when CodBairro has no value.
            If Filtro.CodBairro.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BAIRRO = @CodBairro ")
                oCmd.Parameters.AddWithValue("@CodBairro", Filtro.CodBairro.Value)
            End If
            If Filtro.CodBairroI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BAIRRO >= @CodBairroI ")
                oCmd.Parameters.AddWithValue("@CodBairroI", Filtro.CodBairroI.Value)
            End If
            If Filtro.CodBairroF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BAIRRO <= @CodBairroF ")
                oCmd.Parameters.AddWithValue("@CodBairroF", Filtro.CodBairroF.Value)
            End If
            ' CodChamado here narrows a list query; Carrega loads a single row by code without
            ' going through MontaFiltros.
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
            If Filtro.CodChamadoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHAMADO >= @CodChamadoI ")
                oCmd.Parameters.AddWithValue("@CodChamadoI", Filtro.CodChamadoI.Value)
            End If
            If Filtro.CodChamadoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHAMADO <= @CodChamadoF ")
                oCmd.Parameters.AddWithValue("@CodChamadoF", Filtro.CodChamadoF.Value)
            End If
            If Filtro.CodDestino.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_DESTINO = @CodDestino ")
                oCmd.Parameters.AddWithValue("@CodDestino", Filtro.CodDestino.Value)
            End If
            If Filtro.CodDestinoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_DESTINO >= @CodDestinoI ")
                oCmd.Parameters.AddWithValue("@CodDestinoI", Filtro.CodDestinoI.Value)
            End If
            If Filtro.CodDestinoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_DESTINO <= @CodDestinoF ")
                oCmd.Parameters.AddWithValue("@CodDestinoF", Filtro.CodDestinoF.Value)
            End If
            If Filtro.CodOrigem.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ORIGEM = @CodOrigem ")
                oCmd.Parameters.AddWithValue("@CodOrigem", Filtro.CodOrigem.Value)
            End If
            If Filtro.CodOrigemI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ORIGEM >= @CodOrigemI ")
                oCmd.Parameters.AddWithValue("@CodOrigemI", Filtro.CodOrigemI.Value)
            End If
            If Filtro.CodOrigemF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ORIGEM <= @CodOrigemF ")
                oCmd.Parameters.AddWithValue("@CodOrigemF", Filtro.CodOrigemF.Value)
            End If
            ' Setting CodSolicitante also turns off the broader Solicitante2 search further down.
            If Filtro.CodSolicitante.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SOLICITANTE = @CodSolicitante ")
                oCmd.Parameters.AddWithValue("@CodSolicitante", Filtro.CodSolicitante.Value)
            End If
            If Filtro.CodSolicitanteI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SOLICITANTE >= @CodSolicitanteI ")
                oCmd.Parameters.AddWithValue("@CodSolicitanteI", Filtro.CodSolicitanteI.Value)
            End If
            If Filtro.CodSolicitanteF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SOLICITANTE <= @CodSolicitanteF ")
                oCmd.Parameters.AddWithValue("@CodSolicitanteF", Filtro.CodSolicitanteF.Value)
            End If
            If Filtro.CodTerceirizada.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' CodTerceirizada matches through the CHAMADOS_TERCEIRIZADAS table, keeping a call
                ' when any of its rows there has that code, so a call with several such rows is
                ' still returned once by this test.
                sb.Append("	P.COD_CHAMADO IN (SELECT COD_CHAMADO FROM CHAMADOS_TERCEIRIZADAS T WHERE T.COD_TERCEIRIZADA = @CodTerceirizada) ")
                oCmd.Parameters.AddWithValue("@CodTerceirizada", Filtro.CodTerceirizada.Value)
            End If
            If Filtro.CodTpoe.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TPOE = @CodTpoe ")
                oCmd.Parameters.AddWithValue("@CodTpoe", Filtro.CodTpoe.Value)
            End If
            If Filtro.CodTpoeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TPOE >= @CodTpoeI ")
                oCmd.Parameters.AddWithValue("@CodTpoeI", Filtro.CodTpoeI.Value)
            End If
            If Filtro.CodTpoeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TPOE <= @CodTpoeF ")
                oCmd.Parameters.AddWithValue("@CodTpoeF", Filtro.CodTpoeF.Value)
            End If
            If Filtro.CodUsuario.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO = @CodUsuario ")
                oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
            End If
            If Filtro.CodUsuarioI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
                oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
            End If
            If Filtro.CodUsuarioF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
                oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
            End If
            ' String filters are compared with the VB = operator, which treats Nothing as equal to
            ' String.Empty, so a Nothing or empty value adds no condition. The value reaches LIKE
            ' unchanged: without wildcards supplied by the caller, such as '%text%', it behaves as
            ' an exact match.
            If Not (Filtro.Descricao = String.Empty) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DESCRICAO LIKE @Descricao ")
                oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
            End If
            If Not (Filtro.Endereco = String.Empty) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' One address text is tested against both the call's own ENDERECO and the ENDERECO
                ' of alias L, and either may match. The query must contain an L alias, which
                ' CarregaDT and ConsultaChamadoDT join as the origin LOCAIS row.
                sb.Append("	(P.ENDERECO LIKE @Endereco ")
                sb.Append(" OR L.ENDERECO LIKE  @LOCAL_ENDERECO )")
                oCmd.Parameters.AddWithValue("@LOCAL_ENDERECO", Filtro.Endereco)
                oCmd.Parameters.AddWithValue("@Endereco", Filtro.Endereco)
            End If
            If Filtro.HoraFim.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORA_FIM = @HoraFim ")
                oCmd.Parameters.AddWithValue("@HoraFim", Filtro.HoraFim.Value)
            End If
            If Filtro.HoraFimI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORA_FIM >= @HoraFimI ")
                oCmd.Parameters.AddWithValue("@HoraFimI", Filtro.HoraFimI.Value)
            End If
            If Filtro.HoraFimF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The upper bound of this range is exclusive, unlike the inclusive I/F pairs
                ' above. With HoraFimI at one midnight and HoraFimF at the next, the filter keeps
                ' exactly the calls that ended during that day, and a call ending at the second
                ' midnight falls into the following day.
                sb.Append("	P.HORA_FIM < @HoraFimF ")
                oCmd.Parameters.AddWithValue("@HoraFimF", Filtro.HoraFimF.Value)
            End If
            If Filtro.HoraInicio.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORA_INICIO = @HoraInicio ")
                oCmd.Parameters.AddWithValue("@HoraInicio", Filtro.HoraInicio.Value)
            End If
            If Filtro.HoraInicioI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORA_INICIO >= @HoraInicioI ")
                oCmd.Parameters.AddWithValue("@HoraInicioI", Filtro.HoraInicioI.Value)
            End If
            If Filtro.HoraInicioF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Same exclusive upper bound as HoraFimF, so a whole-day range on HORA_INICIO
                ' needs no end-of-day adjustment such as 23:59:59.
                sb.Append("	P.HORA_INICIO < @HoraInicioF ")
                oCmd.Parameters.AddWithValue("@HoraInicioF", Filtro.HoraInicioF.Value)
            End If
            If Filtro.Idade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.idade = @Idade ")
                oCmd.Parameters.AddWithValue("@Idade", Filtro.Idade.Value)
            End If
            If Filtro.IdadeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.idade >= @IdadeI ")
                oCmd.Parameters.AddWithValue("@IdadeI", Filtro.IdadeI.Value)
            End If
            If Filtro.IdadeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.idade <= @IdadeF ")
                oCmd.Parameters.AddWithValue("@IdadeF", Filtro.IdadeF.Value)
            End If
            If Filtro.Meses.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.meses = @Meses ")
                oCmd.Parameters.AddWithValue("@Meses", Filtro.Meses.Value)
            End If
            If Filtro.MesesI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.meses >= @MesesI ")
                oCmd.Parameters.AddWithValue("@MesesI", Filtro.MesesI.Value)
            End If
            If Filtro.MesesF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.meses <= @MesesF ")
                oCmd.Parameters.AddWithValue("@MesesF", Filtro.MesesF.Value)
            End If
            If Filtro.Motivo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.MOTIVO = @Motivo ")
                oCmd.Parameters.AddWithValue("@Motivo", Filtro.Motivo.Value)
            End If
            If Filtro.MotivoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.MOTIVO >= @MotivoI ")
                oCmd.Parameters.AddWithValue("@MotivoI", Filtro.MotivoI.Value)
            End If
            If Filtro.MotivoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.MOTIVO <= @MotivoF ")
                oCmd.Parameters.AddWithValue("@MotivoF", Filtro.MotivoF.Value)
            End If
            If Filtro.MotivoRegistrado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.MOTIVO_REGISTRADO = @MotivoRegistrado ")
                oCmd.Parameters.AddWithValue("@MotivoRegistrado", Filtro.MotivoRegistrado.Value)
            End If
            If Filtro.MotivoRegistradoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.MOTIVO_REGISTRADO >= @MotivoRegistradoI ")
                oCmd.Parameters.AddWithValue("@MotivoRegistradoI", Filtro.MotivoRegistradoI.Value)
            End If
            If Filtro.MotivoRegistradoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.MOTIVO_REGISTRADO <= @MotivoRegistradoF ")
                oCmd.Parameters.AddWithValue("@MotivoRegistradoF", Filtro.MotivoRegistradoF.Value)
            End If
            If Not (Filtro.Numeral = String.Empty) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NUMERAL LIKE @Numeral ")
                oCmd.Parameters.AddWithValue("@Numeral", Filtro.Numeral)
            End If
            If Not (Filtro.Paciente = String.Empty) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.paciente LIKE @Paciente ")
                oCmd.Parameters.AddWithValue("@Paciente", Filtro.Paciente)
            End If
            If Filtro.Periodicidade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.PERIODICIDADE = @Periodicidade ")
                oCmd.Parameters.AddWithValue("@Periodicidade", Filtro.Periodicidade.Value)
            End If
            If Filtro.PeriodicidadeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.PERIODICIDADE >= @PeriodicidadeI ")
                oCmd.Parameters.AddWithValue("@PeriodicidadeI", Filtro.PeriodicidadeI.Value)
            End If
            If Filtro.PeriodicidadeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.PERIODICIDADE <= @PeriodicidadeF ")
                oCmd.Parameters.AddWithValue("@PeriodicidadeF", Filtro.PeriodicidadeF.Value)
            End If
            If Not (Filtro.Referencia = String.Empty) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.REFERENCIA LIKE @Referencia ")
                oCmd.Parameters.AddWithValue("@Referencia", Filtro.Referencia)
            End If
            If Filtro.Relacao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.RELACAO = @Relacao ")
                oCmd.Parameters.AddWithValue("@Relacao", Filtro.Relacao.Value)
            End If
            If Filtro.RelacaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.RELACAO >= @RelacaoI ")
                oCmd.Parameters.AddWithValue("@RelacaoI", Filtro.RelacaoI.Value)
            End If
            If Filtro.RelacaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.RELACAO <= @RelacaoF ")
                oCmd.Parameters.AddWithValue("@RelacaoF", Filtro.RelacaoF.Value)
            End If
            ' Sexo is matched with LIKE, so a caller's value acts as an exact match unless it has
            ' wildcards. PacienteSexo, in the patient group below, uses = on the patient table
            ' instead.
            If Not (Filtro.Sexo = String.Empty) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.sexo LIKE @Sexo ")
                oCmd.Parameters.AddWithValue("@Sexo", Filtro.Sexo)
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
            If Filtro.SituacaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SITUACAO >= @SituacaoI ")
                oCmd.Parameters.AddWithValue("@SituacaoI", Filtro.SituacaoI.Value)
            End If
            If Filtro.SituacaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SITUACAO <= @SituacaoF ")
                oCmd.Parameters.AddWithValue("@SituacaoF", Filtro.SituacaoF.Value)
            End If
            ' SolicitanteNome matches only the typed SOLICITANTE text stored on the call. Setting
            ' it also turns off the Solicitante2 search below, which would otherwise look at
            ' registered requester names too.
            If Not (Filtro.SolicitanteNome = String.Empty) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SOLICITANTE LIKE @SolicitanteNome ")
                oCmd.Parameters.AddWithValue("@SolicitanteNome", Filtro.SolicitanteNome)
            End If
            ' A Telefone of '%%' matches every non-null phone, so it is handled like an empty
            ' value and adds no condition; any other text, wildcards included, is applied with
            ' LIKE.
            If Not (Filtro.Telefone = String.Empty) AndAlso Not (Filtro.Telefone = "%%") Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TELEFONE LIKE @Telefone ")
                oCmd.Parameters.AddWithValue("@Telefone", Filtro.Telefone)
            End If
            If Filtro.TempoRecepcao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_RECEPCAO = @TempoRecepcao ")
                oCmd.Parameters.AddWithValue("@TempoRecepcao", Filtro.TempoRecepcao.Value)
            End If
            If Filtro.TempoRecepcaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_RECEPCAO >= @TempoRecepcaoI ")
                oCmd.Parameters.AddWithValue("@TempoRecepcaoI", Filtro.TempoRecepcaoI.Value)
            End If
            If Filtro.TempoRecepcaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_RECEPCAO <= @TempoRecepcaoF ")
                oCmd.Parameters.AddWithValue("@TempoRecepcaoF", Filtro.TempoRecepcaoF.Value)
            End If
            If Filtro.TempoTotal.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_TOTAL = @TempoTotal ")
                oCmd.Parameters.AddWithValue("@TempoTotal", Filtro.TempoTotal.Value)
            End If
            If Filtro.TempoTotalI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_TOTAL >= @TempoTotalI ")
                oCmd.Parameters.AddWithValue("@TempoTotalI", Filtro.TempoTotalI.Value)
            End If
            If Filtro.TempoTotalF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_TOTAL <= @TempoTotalF ")
                oCmd.Parameters.AddWithValue("@TempoTotalF", Filtro.TempoTotalF.Value)
            End If
            If Filtro.TipoTransporte.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_TRANSPORTE = @TipoTransporte ")
                oCmd.Parameters.AddWithValue("@TipoTransporte", Filtro.TipoTransporte.Value)
            End If
            If Filtro.TipoTransporteI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_TRANSPORTE >= @TipoTransporteI ")
                oCmd.Parameters.AddWithValue("@TipoTransporteI", Filtro.TipoTransporteI.Value)
            End If
            If Filtro.TipoTransporteF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_TRANSPORTE <= @TipoTransporteF ")
                oCmd.Parameters.AddWithValue("@TipoTransporteF", Filtro.TipoTransporteF.Value)
            End If
            If Filtro.Valor.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.VALOR = @Valor ")
                oCmd.Parameters.AddWithValue("@Valor", Filtro.Valor.Value)
            End If
            If Filtro.ValorI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.VALOR >= @ValorI ")
                oCmd.Parameters.AddWithValue("@ValorI", Filtro.ValorI.Value)
            End If
            If Filtro.ValorF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.VALOR <= @ValorF ")
                oCmd.Parameters.AddWithValue("@ValorF", Filtro.ValorF.Value)
            End If
            ' The name test looks for 'PESSOAS P1' in the SQL built so far. CarregaDT and
            ' ConsultaChamadoDT join PESSOAS P1 to the user, so there P1.NOME is matched directly;
            ' the SqlSelect and code-only queries lack that join, so a subselect over USUARIOS and
            ' PESSOAS supplies the user codes instead. The search reads the whole builder, so SQL
            ' with that alias text added earlier changes which form is used.
            If Not Filtro.NomeUsuario = String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                'se nao estiver com a tabela PESSOAS, entao adiciona um sub-select
                If Not (sb.ToString.ToUpper.Contains("PESSOAS P1") Or sb.ToString.ToUpper.Contains("PESSOAS AS P1")) Then
                    sb.Append(" P.COD_USUARIO IN ( ")
                    sb.Append("    SELECT   U.COD_USUARIO ")
                    sb.Append("    FROM     USUARIOS U WITH (NOLOCK) ")
                    sb.Append("     INNER JOIN PESSOAS P1 WITH (NOLOCK)   ON U.COD_PESSOA = P1.COD_PESSOA  ")
                    sb.Append(" WHERE   P1.NOME LIKE @NomeUsuario ) ")
                Else
                    sb.Append("	P1.NOME LIKE @NomeUsuario ")
                End If
                oCmd.Parameters.AddWithValue("@NomeUsuario", Filtro.NomeUsuario)
            End If
            ' Geographic filters apply only when no CodBairro was given, and only the most
            ' specific one present is used: CodCidade wins over CodEstado, which wins over
            ' CodPais. Each branch looks for a joined alias in the SQL text and filters on it
            ' directly when found, otherwise it reaches P.COD_BAIRRO through a subselect.
            If (Filtro.CodBairro.HasValue = False) Then
                If Filtro.CodCidade.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' CarregaDT and ConsultaChamadoDT contain 'BAIRROS B', joined from the origin
                    ' LOCAIS row, so they compare B.COD_CIDADE. Queries without it keep calls
                    ' whose own COD_BAIRRO lies in the city, so the two forms test different
                    ' columns: the origin place's BAIRROS row in one, the call's own COD_BAIRRO in
                    ' the other.
                    If sb.ToString.Contains("BAIRROS AS B") Or sb.ToString.Contains("BAIRROS B") Then
                        sb.Append("	B.COD_CIDADE = @CodCidade ")
                    Else
                        sb.Append("	P.COD_BAIRRO IN ( ")
                        sb.Append("     SELECT COD_BAIRRO ")
                        sb.Append("     FROM    BAIRROS B1 WITH (NOLOCK) ")
                        sb.Append("     WHERE   B1.COD_CIDADE = @CodCidade ) ")
                    End If
                    oCmd.Parameters.AddWithValue("@CodCidade", Filtro.CodCidade.Value)
                ElseIf Filtro.CodEstado.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' With CIDADES C present (CarregaDT, ConsultaChamadoDT) the state code is
                    ' compared on C; with only BAIRROS B, B's city must belong to the state; with
                    ' neither, P.COD_BAIRRO must be a BAIRROS row of a city in that state.
                    ' Example: CodEstado = 7 on a CarregaArray query takes the third form with
                    ' @CodEstado = 7.
                    If sb.ToString.Contains("CIDADES AS C") Or sb.ToString.Contains("CIDADES C") Then
                        sb.Append("	C.COD_ESTADO = @CodEstado ")
                    ElseIf (sb.ToString.Contains("BAIRROS AS B") Or sb.ToString.Contains("BAIRROS B")) Then
                        sb.Append("	B.COD_CIDADE IN ( ")
                        sb.Append("     SELECT COD_CIDADE ")
                        sb.Append("     FROM CIDADES WITH (NOLOCK) ")
                        sb.Append("     WHERE COD_ESTADO = @CodEstado ) ")
                    Else
                        sb.Append("	P.COD_BAIRRO IN ( ")
                        sb.Append("     SELECT B1.COD_BAIRRO ")
                        sb.Append("     FROM CIDADES C1 WITH (NOLOCK) ")
                        sb.Append("         INNER JOIN BAIRROS B1 WITH (NOLOCK)  ON B1.COD_CIDADE = C1.COD_CIDADE ")
                        sb.Append("     WHERE C1.COD_ESTADO = @CodEstado ) ")
                    End If
                    oCmd.Parameters.AddWithValue("@CodEstado", Filtro.CodEstado.Value)
                ElseIf Filtro.CodPais.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' The country checks go from the highest joined level down: ESTADOS E first,
                    ' then CIDADES C, then BAIRROS B, and otherwise a subselect from BAIRROS
                    ' through CIDADES to ESTADOS for P.COD_BAIRRO. CarregaDT has C but not E, so
                    ' it takes the second form.
                    If sb.ToString.Contains("ESTADOS AS E") Or sb.ToString.Contains("ESTADOS E") Then
                        sb.Append("	E.COD_PAIS = @CodPais ")
                    ElseIf sb.ToString.Contains("CIDADES AS C") Or sb.ToString.Contains("CIDADES C") Then
                        sb.Append("	C.COD_ESTADO IN ( SELECT COD_ESTADO FROM ESTADOS WITH (NOLOCK) WHERE COD_PAIS = @CodPais ) ")
                    ElseIf sb.ToString.Contains("BAIRROS AS B") Or sb.ToString.Contains("BAIRROS B") Then
                        sb.Append("	B.COD_CIDADE IN ( ")
                        sb.Append("     SELECT CIDADE.COD_CIDADE ")
                        sb.Append("     FROM CIDADES WITH (NOLOCK) ")
                        sb.Append("         INNER JOIN ESTADOS WITH (NOLOCK) ON CIDADE.COD_ESTADO = CIDADE.COD_ESTADO ")
                        sb.Append("     WHERE ESTADO.COD_PAIS = @CodPais ) ")
                    Else
                        sb.Append("	P.COD_BAIRRO IN ( ")
                        sb.Append("     SELECT B1.COD_BAIRRO ")
                        sb.Append("     FROM BAIRROS B1 WITH (NOLOCK) ")
                        sb.Append("         INNER JOIN CIDADES C1 WITH (NOLOCK) ON B1.COD_CIDADE = C1.COD_CIDADE ")
                        sb.Append("         INNER JOIN ESTADOS E1 WITH (NOLOCK) ON C1.COD_ESTADO = E1.COD_ESTADO ")
                        sb.Append("     WHERE E1.COD_PAIS = @CodPais ) ")
                    End If
                    oCmd.Parameters.AddWithValue("@CodPais", Filtro.CodPais.Value)
                End If
            End If
            ' Solicitante2 is a looser requester search used only when neither CodSolicitante nor
            ' SolicitanteNome is set. It keeps a call when its typed SOLICITANTE text or the name
            ' of its registered requester matches the pattern.
            If Not (Filtro.CodSolicitante.HasValue) And (Filtro.SolicitanteNome = String.Empty) And Not (Filtro.Solicitante2 = String.Empty) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The alias test upper-cases the SQL first. CarregaDT and ConsultaChamadoDT join
                ' 'SOLICITANTES S', so S.NOME is used there; other queries use a subselect on
                ' SOLICITANTES. Both arms of the OR share the one @Solicitante2 parameter.
                If sb.ToString.ToUpper.Contains("SOLICITANTES AS S") Or sb.ToString.ToUpper.Contains("SOLICITANTES S") Then
                    sb.Append(" ( P.SOLICITANTE LIKE @Solicitante2 ")
                    sb.Append(" OR S.NOME LIKE @Solicitante2 ) ")
                Else
                    sb.Append(" ( P.SOLICITANTE LIKE @Solicitante2 ")
                    sb.Append(" OR P.COD_SOLICITANTE IN ( SELECT COD_SOLICITANTE FROM SOLICITANTES WITH (NOLOCK) WHERE NOME LIKE @Solicitante2 )) ")
                End If
                oCmd.Parameters.AddWithValue("@Solicitante2", Filtro.Solicitante2)
            End If
            ' Any of the five patient fields opens one condition group on PACIENTES alias P2, with
            ' its parts ANDed inside. The same five tests decide in CarregaDT and
            ' ConsultaChamadoDT whether P2 is joined, so these places must stay in step or the
            ' group would reference a missing alias or add a needless subselect.
            If Not (Filtro.CodCliente = String.Empty) Or _
               Not (Filtro.CpfCnpj = String.Empty) Or _
               Not (Filtro.PacienteNome = String.Empty) Or _
               Not (Filtro.PacienteSexo = String.Empty) Or _
               Filtro.PacienteIdade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                Dim bAnd As Boolean = False
                ' When the SQL already joins PACIENTES P2, the group follows the WHERE/AND
                ' directly; otherwise it is wrapped in P.COD_CHAMADO IN (SELECT COD_CHAMADO FROM
                ' PACIENTES P2 WHERE ...), closed further down. Example: CpfCnpj and PacienteIdade
                ' on CarregaArray give, spacing aside, that IN with 'P2.CPF_CNPJ = @CpfCnpj AND
                ' P2.IDADE = @PacienteIdade' inside.
                Dim bPacientesP As Boolean = Not sb.ToString.Contains("PACIENTES P2") 'So abre um Where IN () se nao esta com a tabela Pacientes
                If bPacientesP Then
                    sb.Append(" P.COD_CHAMADO IN ( SELECT COD_CHAMADO FROM PACIENTES P2 WHERE ")
                End If
                If Not (Filtro.CodCliente = String.Empty) Then
                    sb.Append("   P2.COD_CLIENTE = @CodCliente ")
                    oCmd.Parameters.AddWithValue("@CodCliente", Filtro.CodCliente)
                    bAnd = True
                End If
                If Not (Filtro.CpfCnpj = String.Empty) Then
                    If bAnd Then sb.Append(" AND ")
                    sb.Append("   P2.CPF_CNPJ = @CpfCnpj ")
                    oCmd.Parameters.AddWithValue("@CpfCnpj", Filtro.CpfCnpj)
                    bAnd = True
                End If
                If Not (Filtro.PacienteNome = String.Empty) Then
                    ' bAnd records whether the group already holds a condition, so only the first
                    ' one goes without a leading AND; the single-line If sets it in the Else arm,
                    ' with the same effect as the separate assignments above. CodCliente and
                    ' CpfCnpj compare exactly, while the patient name uses LIKE.
                    If bAnd Then sb.Append(" AND ") Else bAnd = True
                    sb.Append("   P2.NOME LIKE @PacienteNome ")
                    oCmd.Parameters.AddWithValue("@PacienteNome", Filtro.PacienteNome)
                End If
                If Not (Filtro.PacienteSexo = String.Empty) Then
                    If bAnd Then sb.Append(" AND ") Else bAnd = True
                    sb.Append("   P2.SEXO = @PacienteSexo ")
                    oCmd.Parameters.AddWithValue("@PacienteSexo", Filtro.PacienteSexo)
                End If
                If Filtro.PacienteIdade.HasValue Then
                    If bAnd Then sb.Append(" AND ") Else bAnd = True
                    sb.Append("   P2.IDADE = @PacienteIdade ")
                    oCmd.Parameters.AddWithValue("@PacienteIdade", Filtro.PacienteIdade.Value)
                End If
                ' The closing parenthesis pairs with the IN ( opened above and is added under the
                ' same flag, so the joined form gets neither.
                If bPacientesP Then sb.Append(" ) ")
            End If
            ' SituacaoDiferente excludes one situation value, the opposite of Situacao, and both
            ' may be set together.
            If Filtro.SituacaoDiferente.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SITUACAO <> @SituacaoDiferente ")
                oCmd.Parameters.AddWithValue("@SituacaoDiferente", Filtro.SituacaoDiferente.Value)
            End If
            'Filtro de Necessidade de Meios
            If sb.ToString.Contains("DECISOES D") Then 'so verifica se a tabela DECISOES esta presente
                ' These decision filters apply only when the SQL text contains 'DECISOES D'. None
                ' of the queries built in this class contains it, so for them Decisao,
                ' PacienteDecisao, UsuarioDecisao, NomeUsuarioDecisao and SomenteNecSemMeios add
                ' nothing. A query that does contain it must also provide the aliases PA and P1
                ' used below.
                If Filtro.Decisao.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	D.DECISAO = @Decisao ")
                    oCmd.Parameters.AddWithValue("@Decisao", Filtro.Decisao.Value)
                End If
                If Not (Filtro.PacienteDecisao = String.Empty) Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	PA.NOME LIKE @PacienteDecisao ")
                    oCmd.Parameters.AddWithValue("@PacienteDecisao", Filtro.PacienteDecisao)
                End If
                If Filtro.UsuarioDecisao.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	D.COD_USUARIO = @UsuarioDecisao ")
                    oCmd.Parameters.AddWithValue("@UsuarioDecisao", Filtro.UsuarioDecisao.Value)
                End If
                If Not (Filtro.NomeUsuarioDecisao = String.Empty) Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P1.NOME LIKE @NomeUsuarioDecisao ")
                    oCmd.Parameters.AddWithValue("@NomeUsuarioDecisao", Filtro.NomeUsuarioDecisao)
                End If
                'Se estiver querendo apenas as necessidades SEM MEIOS
                If Filtro.SomenteNecSemMeios.HasValue AndAlso Filtro.SomenteNecSemMeios.Value Then
                    ' D.DECISAO = 2 is written with its own WHERE or AND, and the count condition
                    ' below is then appended with AND. The count keeps only rows whose patient PA
                    ' has no DECISOES row with TIPO_DECISAO = 1 and DECISAO = 1, since '< 1' means
                    ' zero such rows.
                    If Not bWhere Then
                        sb.Append(" WHERE D.DECISAO = 2 ")
                        bWhere = True
                    Else
                        sb.Append(" AND D.DECISAO = 2 ")
                    End If
                    sb.Append("	AND (SELECT COUNT(*) FROM DECISOES WHERE COD_PACIENTE = PA.COD_PACIENTE AND TIPO_DECISAO = 1 AND DECISAO = 1) < 1 ")
                End If
            End If
            'CodServico
            If (Filtro.CodServico.HasValue) Then
                ' CodServico filters on one service and CodsServicos below on several; when both
                ' are set, both must hold.
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" P.COD_SERVICO = @CodServico ")
                oCmd.Parameters.AddWithValue("@CodServico", Filtro.CodServico.Value)
            End If
            'Lista de CodsServicos
            If Not (Filtro.CodsServicos Is Nothing) AndAlso Filtro.CodsServicos.Any Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The codes are written into the SQL text as a comma list: a list of 3 and 8 gives
                ' ' P.COD_SERVICO IN (3,8) '. A Nothing or empty list adds nothing.
                sb.AppendFormat(" P.COD_SERVICO IN ({0}) ", String.Join(",", Filtro.CodsServicos))
            End If
            ' The TipoCliente filters use alias P3, which CarregaDT and ConsultaChamadoDT join
            ' together with TIPOS_CLIENTES under the same ClienteIdentificado flag. Without that
            ' flag set to True, all three are ignored.
            If (Filtro.ClienteIdentificado.HasValue AndAlso Filtro.ClienteIdentificado.Value) Then
                'TipoCliente
                If (Filtro.TipoCliente.HasValue) Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P3.TIPO_CLIENTE = @TipoCliente ")
                    oCmd.Parameters.AddWithValue("@TipoCliente", Filtro.TipoCliente.Value)
                End If
                If (Filtro.TipoClienteI.HasValue) Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P3.TIPO_CLIENTE >= @TipoClienteI ")
                    oCmd.Parameters.AddWithValue("@TipoClienteI", Filtro.TipoClienteI.Value)
                End If
                If (Filtro.TipoClienteF.HasValue) Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P3.TIPO_CLIENTE <= @TipoClienteF ")
                    oCmd.Parameters.AddWithValue("@TipoClienteF", Filtro.TipoClienteF.Value)
                End If
            End If
            ' The decision date range uses alias D and sits outside the 'DECISOES D' check above,
            ' so it needs a query that provides D.
            If Filtro.DataHoraDecisaoInicio.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	D.DATAHORA >= @DataHoraDecisaoInicio ")
                oCmd.Parameters.AddWithValue("@DataHoraDecisaoInicio", Filtro.DataHoraDecisaoInicio.Value)
            End If
            If Filtro.DataHoraDecisaoFim.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	D.DATAHORA <= @DataHoraDecisaoFim ")
                oCmd.Parameters.AddWithValue("@DataHoraDecisaoFim", Filtro.DataHoraDecisaoFim.Value)
            End If
            'Pega somente os Chamados que tenham Local de Origem associado ao Hospital passado
            If (Filtro.CodHospitalOrigem.HasValue) Then
                ' Keeps calls whose origin place (a LOCAIS row) belongs to the given hospital;
                ' CodHospitalDestino below applies the same rule to the destination.
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ORIGEM IN ( ")
                sb.Append("     SELECT L.COD_LOCAL ")
                sb.Append("     FROM LOCAIS L WITH (NOLOCK) ")
                sb.Append("         INNER JOIN HOSPITAIS H WITH (NOLOCK) ON H.COD_HOSPITAL = L.COD_HOSPITAL ")
                sb.Append("     WHERE H.COD_HOSPITAL = @CodHospitalOrigem ) ")
                oCmd.Parameters.AddWithValue("@CodHospitalOrigem", Filtro.CodHospitalOrigem.Value)
            End If
            If (Filtro.CodHospitalDestino.HasValue) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_DESTINO IN ( ")
                sb.Append("     SELECT L.COD_LOCAL ")
                sb.Append("     FROM LOCAIS L WITH (NOLOCK) ")
                sb.Append("         INNER JOIN HOSPITAIS H WITH (NOLOCK) ON H.COD_HOSPITAL = L.COD_HOSPITAL ")
                sb.Append("     WHERE H.COD_HOSPITAL = @CodHospitalDestino ) ")
                oCmd.Parameters.AddWithValue("@CodHospitalDestino", Filtro.CodHospitalDestino.Value)
            End If
            If (Filtro.Timestamp.HasValue) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The stamp is compared in its INT form, the same form SqlSelect returns and Salva
                ' keeps in the object, so a stamp taken from a loaded object can be passed
                ' directly; only rows with a greater stamp remain.
                sb.AppendFormat(" CAST(P.[TSTAMP] AS INT) > {0} ", Filtro.Timestamp.Value)
            End If
            ' Filtro se o usuario possui alguma regiao vinculada
            ' o filtro tem que ser para os locais que estao nas regioes que o gestor possui
            If Not (Filtro.RegioesPermitidas Is Nothing) AndAlso Filtro.RegioesPermitidas.Any Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' EXISTS keeps a call when its origin place's BAIRROS code is listed in
                ' REGIOES_LOCAIS under any of the permitted region codes. A Nothing or empty list
                ' adds no restriction; once the list has entries, calls without an origin place in
                ' LOCAIS no longer pass.
                sb.Append(" EXISTS ( ")
                sb.Append("     SELECT 1 ")
                sb.Append("     FROM LOCAIS L WITH (NOLOCK) ")
                sb.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = L.COD_BAIRRO ")
                sb.Append("     WHERE L.COD_LOCAL = P.COD_ORIGEM ")
                sb.Append("       AND RL.COD_REGIAO IN (")
                sb.Append(String.Join(",", Filtro.RegioesPermitidas))
                sb.Append(") )")
            End If
        End If
    End Sub

    ''' <summary>
    ''' 	Normaliza uma lista de codigos separados por virgula, aceitando apenas numeros inteiros.
    ''' </summary>
    Private Shared Function ListaInteiros(ByVal Lista As String) As String
        ' Nothing, empty or whitespace-only input returns String.Empty.
        If String.IsNullOrWhiteSpace(Lista) Then Return String.Empty
        ' Each comma-separated entry is trimmed, parsed as Integer and written back, with empty
        ' entries dropped: ' 3, 5,,7 ' becomes '3,5,7'. A non-numeric entry makes Integer.Parse
        ' throw FormatException, so the resulting text holds only integers and commas.
        Return String.Join(",", Lista.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Integer.Parse(s.Trim()).ToString()))
    End Function

    ''' <summary>
    ''' Builds WHERE conditions from CodRegiao, Timestamp and MotivosAndamento only, ignoring every
    ''' other FiltroChamado field. The SQL it extends must provide alias R for regions, P for
    ''' CHAMADOS, and the LIGACOES table used in the subqueries.
    ''' </summary>
    Protected Shared Sub MontaFiltrosAndamento(ByVal Filtro As FiltroChamado, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Not (Filtro Is Nothing) Then
            If Filtro.CodRegiao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' A CodRegiao of 0 selects calls with no region (R.COD_REGIAO IS NULL) and adds no
                ' parameter; any other value is matched exactly. Example: CodRegiao = 4 gives
                ' 'R.COD_REGIAO = @CodRegiao' with @CodRegiao = 4.
                If Filtro.CodRegiao.Value <> 0 Then
                    sb.Append("	R.COD_REGIAO = @CodRegiao ")
                    oCmd.Parameters.AddWithValue("@CodRegiao", Filtro.CodRegiao.Value)
                Else
                    sb.Append("	R.COD_REGIAO IS NULL ")
                End If
            End If
            ''''''''' P.TSTAMP > 0 '''''''''''
            If (Filtro.Timestamp.HasValue) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' With a stamp, only rows with a greater stamp come back, and Transferido calls
                ' and calls whose HORA_FIM is two minutes or more before GETDATE() are dropped. At
                ' 10:00 a call ending at 09:59, or not ended, stays; one ending at 09:57 is
                ' dropped. Encerrado calls are not excluded in this branch, unlike the no-stamp
                ' branch below.
                sb.AppendFormat(" CAST(P.[TSTAMP] AS INT) > {0} ", Filtro.Timestamp.Value)
                'E sâ inclui chamados com Horario de Fim nâo nulo se for Hora final maior ou igual a 5 minutos da Hora Atual
                sb.AppendFormat(" AND ((P.HORA_FIM > DATEADD(MI, -2, GETDATE()) OR P.HORA_FIM IS NULL) AND P.SITUACAO<>{0}) ", CInt(eSituacaoChamado.Transferido))
                'Assim sâ resta obter registros Não Concluidos, ou Resolvidos.
                ''''''''' P.TSTAMP = 0 ( Primeira Vez ) '''''''''''
                If Not String.Empty = Filtro.MotivosAndamento Then
                    ' The motivo list goes through ListaInteiros and into the SQL text. In SQL,
                    ' AND binds tighter than OR, so the second arm reads: the CLASSIFICACAO of the
                    ' call's latest LIGACOES row, the one with the highest COD_LIGACAO, equals
                    ' Triagem, and MOTIVO is in the list. An empty MotivosAndamento adds no motivo
                    ' condition.
                    sb.AppendFormat(" AND ((P.MOTIVO IN ({0}) )", ListaInteiros(Filtro.MotivosAndamento))
                    'Adiciona ao filtro, todos os registros com FollowUp nâo Agendados que vâo retornar a Codificação na Triagem, e nâo estão com Resolução definida.
                    sb.AppendFormat("  OR (SELECT CLASSIFICACAO FROM LIGACOES WHERE COD_LIGACAO = (SELECT MAX(COD_LIGACAO) FROM LIGACOES WHERE COD_CHAMADO=P.COD_CHAMADO)) = {0} ", CInt(eClassificacaoLigacao.Triagem))
                    sb.AppendFormat("      AND P.MOTIVO IN ({0}) ) ", ListaInteiros(Filtro.MotivosAndamento))
                End If
                Exit Sub
            Else
                ''''''''' Primeira carga do Formulário, Sem valor para P.TSTAMP '''''''''''
                If Not String.Empty = Filtro.MotivosAndamento Then
                    ' Without a stamp, Encerrado and Transferido calls are both excluded and the
                    ' same motivo condition as above is applied. When MotivosAndamento is empty
                    ' this branch adds nothing, not even the situation test.
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    'Assim sâ resta obter registros Não Concluidos, ou Resolvidos.
                    sb.AppendFormat("     (P.SITUACAO<>{0} AND P.SITUACAO<>{1}) ", CInt(eSituacaoChamado.Encerrado), CInt(eSituacaoChamado.Transferido))
                    sb.AppendFormat(" AND ((P.MOTIVO IN ({0}) )", ListaInteiros(Filtro.MotivosAndamento))
                    'Adiciona ao filtro, todos os registros com FollowUp nâo Agendados que vâo retornar a Codificação na Triagem, e nâo estão com Resolução definida.
                    sb.AppendFormat("  OR (SELECT CLASSIFICACAO FROM LIGACOES WHERE COD_LIGACAO = (SELECT MAX(COD_LIGACAO) FROM LIGACOES WHERE COD_CHAMADO=P.COD_CHAMADO)) = {0} ", CInt(eClassificacaoLigacao.Triagem))
                    sb.AppendFormat("      AND P.MOTIVO IN ({0}) ) ", ListaInteiros(Filtro.MotivosAndamento))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds WHERE conditions for scheduled calls. CodRegiao and CodCentral narrow by region
    ''' through alias R, one of three situation and motivo forms is added on every non-Nothing
    ''' filter, and the DataHoraPrevista bounds use alias L with its DATAHORA_PREVISTA and
    ''' APRESENTAR columns.
    ''' </summary>
    Protected Shared Sub MontaFiltrosAgenda(ByVal Filtro As FiltroChamado, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Not (Filtro Is Nothing) Then
            If Filtro.CodRegiao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                If Filtro.CodRegiao.Value <> 0 Then
                    sb.Append("	R.COD_REGIAO = @CodRegiao ")
                    oCmd.Parameters.AddWithValue("@CodRegiao", Filtro.CodRegiao.Value)
                Else
                    sb.Append("	R.COD_REGIAO IS NULL ")
                End If
            End If
            If Filtro.CodCentral.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' CodCentral keeps calls in any region whose REGIOES row has that central code;
                ' with CodRegiao also set, both conditions must hold.
                sb.Append("	R.COD_REGIAO IN (SELECT COD_REGIAO FROM REGIOES WHERE COD_CENTRAL = @CodCentral ) ")
                oCmd.Parameters.AddWithValue("@CodCentral", Filtro.CodCentral.Value)
            End If
            ''''''''' P.TSTAMP > 0 '''''''''''
            If (Filtro.Timestamp.HasValue) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' With a stamp, only newer rows with motivo Agendamento or IgnorarAgendamento come
                ' back, whatever their situation or scheduled time.
                sb.AppendFormat(" CAST(P.[TSTAMP] AS INT) > {0} ", Filtro.Timestamp.Value)
                sb.AppendFormat(" AND (P.MOTIVO={0} OR P.MOTIVO={1})", CInt(eMotivo.Agendamento), CInt(eMotivo.IgnorarAgendamento))
            ElseIf Not (Filtro.ExibirAgendados Is Nothing) AndAlso Filtro.ExibirAgendados.Value Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.AppendFormat(" (P.SITUACAO<>{0} AND P.SITUACAO<>{1})", CInt(eSituacaoChamado.Encerrado), CInt(eSituacaoChamado.Transferido))
                sb.AppendFormat(" AND (P.MOTIVO={0} OR P.MOTIVO={1})", CInt(eMotivo.Agendamento), CInt(eMotivo.IgnorarAgendamento))
            Else
                ''''''''' Primeira carga do Formulário, Sem valor para P.TSTAMP '''''''''''
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' On a first load without a stamp, only open calls with those motivos are listed,
                ' and of these only the ones with no scheduled time or whose presentation time has
                ' come. The presentation time is DATAHORA_PREVISTA minus APRESENTAR minutes: for a
                ' call scheduled at 14:00 with APRESENTAR = 30, it appears from 13:30 on.
                sb.AppendFormat(" (P.SITUACAO<>{0} AND P.SITUACAO<>{1})", CInt(eSituacaoChamado.Encerrado), CInt(eSituacaoChamado.Transferido))
                sb.AppendFormat(" AND (P.MOTIVO={0} OR P.MOTIVO={1})", CInt(eMotivo.Agendamento), CInt(eMotivo.IgnorarAgendamento))
                'mostra apenas os chamados ja proximos da data agendada
                sb.Append(" AND (L.DATAHORA_PREVISTA IS NULL OR DATEADD(MINUTE,L.APRESENTAR *(-1),L.DATAHORA_PREVISTA) <= Getdate()) ")
            End If
            ''Pega somente os Chamados com Horario Previsto Inicial Maior igual a Filtro.DataHoraPrevistaI.Value
            If (Not Filtro.DataHoraPrevistaI Is Nothing) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' A call passes this lower bound when it is scheduled at or after
                ' DataHoraPrevistaI, or when its presentation time has already been reached, so a
                ' due call is not removed by the bound. A NULL DATAHORA_PREVISTA makes both
                ' comparisons unknown, so such calls are excluded whenever this bound is set.
                sb.Append("	(L.DATAHORA_PREVISTA >= @HoraPrevistaI ")
                oCmd.Parameters.AddWithValue("@HoraPrevistaI", Filtro.DataHoraPrevistaI.Value)
                sb.Append("  OR (DATEADD(MINUTE,L.APRESENTAR *(-1), L.DATAHORA_PREVISTA) <= Getdate())) ")
            End If
            ''Pega somente os Chamados com Horario Previsto Final Menor igual a Filtro.DataHoraPrevistaF.Value
            If (Not Filtro.DataHoraPrevistaF Is Nothing) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Same shape for the upper bound: scheduled at or before DataHoraPrevistaF, or
                ' already due. With both bounds set, each must hold.
                sb.Append("	(L.DATAHORA_PREVISTA <= @HoraPrevistaF ")
                oCmd.Parameters.AddWithValue("@HoraPrevistaF", Filtro.DataHoraPrevistaF.Value)
                sb.Append("  OR (DATEADD(MINUTE,L.APRESENTAR *(-1), L.DATAHORA_PREVISTA) <= Getdate())) ")
            End If
        End If
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Retorna o SQL usado para carregar os objetos (usado pelas 3 variacoes de Carrega()).
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Shared Function SqlSelect() As String
        ' Column list shared by Carrega and CarregaArray and read back by name in CarregaDR, so a
        ' column added here needs a matching read there, and any query handed to CarregaDR must
        ' return all of these columns. The text starts with 'SELECT' and a tab, which CarregaArray
        ' relies on when it inserts TOP at character 7.
        Dim sb As New StringBuilder
        sb.Append("SELECT	CICLICO ")
        sb.Append("	,COD_BAIRRO ")
        sb.Append("	,COD_CHAMADO ")
        sb.Append("	,COD_CLIENTE ")
        sb.Append("	,COD_DESTINO ")
        sb.Append("	,COD_ORIGEM ")
        sb.Append("	,COD_SOLICITANTE ")
        sb.Append("	,COD_TPOE ")
        sb.Append("	,COD_USUARIO ")
        sb.Append("	,DESCRICAO ")
        sb.Append("	,ENDERECO ")
        sb.Append("	,HORA_FIM ")
        sb.Append("	,HORA_INICIO ")
        sb.Append("	,idade ")
        sb.Append("	,meses ")
        sb.Append("	,MOTIVO ")
        sb.Append("	,MOTIVO_REGISTRADO ")
        sb.Append("	,NOME_CLIENTE ")
        sb.Append("	,NUMERAL ")
        sb.Append("	,paciente ")
        sb.Append("	,PERIODICIDADE ")
        sb.Append("	,REFERENCIA ")
        sb.Append("	,RELACAO ")
        sb.Append("	,SEXO ")
        sb.Append("	,SITUACAO ")
        sb.Append("	,SOLICITANTE ")
        sb.Append("	,TELEFONE ")
        sb.Append("	,TEMPO_RECEPCAO ")
        sb.Append("	,TEMPO_TOTAL ")
        sb.Append("	,TIPO_CLIENTE ")
        sb.Append("	,TIPO_TRANSPORTE ")
        ' The stamp is returned cast to INT under its own name; Salva compares and reads it back
        ' in the same INT form, and the Timestamp filters compare against it.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("	,VALOR ")
        sb.Append("	,COD_SERVICO ")
        sb.Append("	,GRAVIDADE ")
        ' The text ends with the FROM clause and alias P, so callers can append a WHERE directly.
        ' NOLOCK reads without waiting for locks held by other sessions, uncommitted changes
        ' included.
        sb.Append("FROM	CHAMADOS P with (NOLOCK) ")
        Return sb.ToString()
    End Function

#End Region

#Region " CarregaDR "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Carrega propriedades do objeto a partir do Data Reader.
    ''' </summary>
    ''' <param name="oDR">Um DataReader.</param>
    ''' <param name="obj">Chamados que terao propriedades carregadas.</param>
    ''' -----------------------------------------------------------------------------
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, _
                                   ByRef obj As BOChamado)


        ' Copies one reader row into obj's backing fields by column name. A database NULL becomes
        ' Nothing for numbers and dates and String.Empty for strings, so the string fields set
        ' here are never Nothing after a load.
        If oDR("GRAVIDADE") IsNot DBNull.Value Then
            obj._Gravidade = CType(oDR("GRAVIDADE"), Integer?)
        Else
            obj._Gravidade = Nothing
        End If

        If oDR("CICLICO") IsNot DBNull.Value Then
            obj._Ciclico = CType(oDR("CICLICO"), Integer?)
        Else
            obj._Ciclico = Nothing
        End If
        If oDR("COD_BAIRRO") IsNot DBNull.Value Then
            obj._CodBairro = CType(oDR("COD_BAIRRO"), Integer?)
        Else
            obj._CodBairro = Nothing
        End If
        If oDR("COD_CHAMADO") IsNot DBNull.Value Then
            obj._CodChamado = CType(oDR("COD_CHAMADO"), Integer?)
        Else
            obj._CodChamado = Nothing
        End If
        If oDR("COD_CLIENTE") IsNot DBNull.Value Then
            obj._CodCliente = CType(oDR("COD_CLIENTE"), String)
        Else
            obj._CodCliente = String.Empty
        End If
        If oDR("COD_DESTINO") IsNot DBNull.Value Then
            obj._CodDestino = CType(oDR("COD_DESTINO"), Integer?)
        Else
            obj._CodDestino = Nothing
        End If
        If oDR("COD_ORIGEM") IsNot DBNull.Value Then
            obj._CodOrigem = CType(oDR("COD_ORIGEM"), Integer?)
        Else
            obj._CodOrigem = Nothing
        End If
        If oDR("COD_SOLICITANTE") IsNot DBNull.Value Then
            obj._CodSolicitante = CType(oDR("COD_SOLICITANTE"), Integer?)
        Else
            obj._CodSolicitante = Nothing
        End If
        If oDR("COD_TPOE") IsNot DBNull.Value Then
            obj._CodTpoe = CType(oDR("COD_TPOE"), Integer?)
        Else
            obj._CodTpoe = Nothing
        End If
        If oDR("COD_USUARIO") IsNot DBNull.Value Then
            obj._CodUsuario = CType(oDR("COD_USUARIO"), Integer?)
        Else
            obj._CodUsuario = Nothing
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
        If oDR("HORA_FIM") IsNot DBNull.Value Then
            obj._HoraFim = CType(oDR("HORA_FIM"), DateTime?)
        Else
            obj._HoraFim = Nothing
        End If
        If oDR("HORA_INICIO") IsNot DBNull.Value Then
            obj._HoraInicio = CType(oDR("HORA_INICIO"), DateTime?)
        Else
            obj._HoraInicio = Nothing
        End If
        If oDR("idade") IsNot DBNull.Value Then
            obj._Idade = CType(oDR("idade"), Integer?)
        Else
            obj._Idade = Nothing
        End If
        If oDR("meses") IsNot DBNull.Value Then
            obj._Meses = CType(oDR("meses"), Integer)
        Else
            obj._Meses = Nothing
        End If
        If oDR("MOTIVO") IsNot DBNull.Value Then
            obj._Motivo = CType(oDR("MOTIVO"), Integer?)
        Else
            obj._Motivo = Nothing
        End If
        If oDR("MOTIVO_REGISTRADO") IsNot DBNull.Value Then
            obj._MotivoRegistrado = CType(oDR("MOTIVO_REGISTRADO"), Integer?)
        Else
            obj._MotivoRegistrado = Nothing
        End If
        If oDR("NOME_CLIENTE") IsNot DBNull.Value Then
            obj._NomeCliente = CType(oDR("NOME_CLIENTE"), String)
        Else
            obj._NomeCliente = String.Empty
        End If
        If oDR("NUMERAL") IsNot DBNull.Value Then
            obj._Numeral = CType(oDR("NUMERAL"), String)
        Else
            obj._Numeral = String.Empty
        End If
        If oDR("paciente") IsNot DBNull.Value Then
            obj._Paciente = CType(oDR("paciente"), String)
        Else
            obj._Paciente = String.Empty
        End If
        If oDR("PERIODICIDADE") IsNot DBNull.Value Then
            obj._Periodicidade = CType(oDR("PERIODICIDADE"), Integer?)
        Else
            obj._Periodicidade = Nothing
        End If
        If oDR("REFERENCIA") IsNot DBNull.Value Then
            obj._Referencia = CType(oDR("REFERENCIA"), String)
        Else
            obj._Referencia = String.Empty
        End If
        If oDR("RELACAO") IsNot DBNull.Value Then
            obj._Relacao = CType(oDR("RELACAO"), Integer?)
        Else
            obj._Relacao = Nothing
        End If
        If oDR("SEXO") IsNot DBNull.Value Then
            obj._Sexo = CType(oDR("SEXO"), String)
        Else
            obj._Sexo = String.Empty
        End If
        If oDR("SITUACAO") IsNot DBNull.Value Then
            obj._Situacao = CType(oDR("SITUACAO"), Integer?)
        Else
            obj._Situacao = Nothing
        End If
        If oDR("SOLICITANTE") IsNot DBNull.Value Then
            obj._Solicitante = CType(oDR("SOLICITANTE"), String)
        Else
            obj._Solicitante = String.Empty
        End If
        If oDR("TELEFONE") IsNot DBNull.Value Then
            obj._Telefone = CType(oDR("TELEFONE"), String)
        Else
            obj._Telefone = String.Empty
        End If
        If oDR("TEMPO_RECEPCAO") IsNot DBNull.Value Then
            ' TEMPO_RECEPCAO and TEMPO_TOTAL are converted to Single, matching the Real type Salva
            ' declares when it writes them as NULL.
            obj._TempoRecepcao = CType(oDR("TEMPO_RECEPCAO"), Single)
        Else
            obj._TempoRecepcao = Nothing
        End If
        If oDR("TEMPO_TOTAL") IsNot DBNull.Value Then
            obj._TempoTotal = CType(oDR("TEMPO_TOTAL"), Single)
        Else
            obj._TempoTotal = Nothing
        End If
        If oDR("TIPO_CLIENTE") IsNot DBNull.Value Then
            obj._TipoCliente = CType(oDR("TIPO_CLIENTE"), Integer?)
        Else
            obj._TipoCliente = Nothing
        End If
        If oDR("TIPO_TRANSPORTE") IsNot DBNull.Value Then
            obj._TipoTransporte = CType(oDR("TIPO_TRANSPORTE"), Integer?)
        Else
            obj._TipoTransporte = Nothing
        End If
        ' TSTAMP arrives as an Integer because SqlSelect casts it; this is the value Salva later
        ' compares in its UPDATE.
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
        If oDR("VALOR") IsNot DBNull.Value Then
            ' VALOR is read as Double; Salva writes a NULL VALOR with SqlDbType.Money.
            obj._Valor = CType(oDR("VALOR"), Double)
        Else
            obj._Valor = Nothing
        End If
        If oDR("COD_SERVICO") IsNot DBNull.Value Then
            obj._CodServico = CType(oDR("COD_SERVICO"), Integer?)
        Else
            obj._CodServico = Nothing
        End If
    End Sub

#End Region

#Region " Salva "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Salva um objeto no banco de dados, fazendo inserçao ou atualizaçao.
    ''' </summary>
    ''' <param name="obj">Objeto a ser salvo.</param>
    ''' <param name="Trans">Transaçao.</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub Salva(ByRef obj As BOChamado, _
                ByVal Optional Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim Excecao As ApplicationException = Nothing
        Dim bExternalTrans As Boolean
        Dim bInsert As Boolean

        ' Without a transaction a connection is taken on obj.CurrentDB. A connection failure is
        ' thrown at once, before any transaction exists, so there is nothing to roll back.
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSSingular")), ex)
            End Try
        Else
            ' bExternalTrans is True when the caller passed a transaction. The method then uses that
            ' transaction's connection and never begins, commits, rolls back or releases anything.
            ' When False, the method owns both the connection and a transaction it starts itself.
            bExternalTrans = True
            Conn = Trans.Connection
        End If

        Try
            ' The method's own transaction starts before any statement, so the write and the
            ' follow-up reads of identity and stamp commit or roll back together.
            If Not bExternalTrans Then Trans = Conn.BeginTransaction

            Using oCmd As New SqlCommand
                oCmd.Connection = Conn
                oCmd.Transaction = Trans

                sb = New StringBuilder

                With oCmd
                    'Tem chave na tabela? Ver se precisa de autonum...
                    If obj._CodChamado Is Nothing Or (obj.SaveAs And obj._CodChamado.HasValue) Then
                        bInsert = True
                        sb.Append("INSERT INTO CHAMADOS( ")
                        sb.Append("	CICLICO ")
                        sb.Append("	,COD_BAIRRO ")
                        sb.Append("	,COD_CLIENTE ")
                        sb.Append("	,COD_DESTINO ")
                        sb.Append("	,COD_ORIGEM ")
                        sb.Append("	,COD_SOLICITANTE ")
                        sb.Append("	,COD_TPOE ")
                        sb.Append("	,COD_USUARIO ")
                        sb.Append("	,DESCRICAO ")
                        sb.Append("	,ENDERECO ")
                        sb.Append("	,HORA_FIM ")
                        sb.Append("	,HORA_INICIO ")
                        sb.Append("	,idade ")
                        sb.Append("	,meses ")
                        sb.Append("	,MOTIVO ")
                        sb.Append("	,MOTIVO_REGISTRADO ")
                        sb.Append("	,NOME_CLIENTE ")
                        sb.Append("	,NUMERAL ")
                        sb.Append("	,paciente ")
                        sb.Append("	,PERIODICIDADE ")
                        sb.Append("	,REFERENCIA ")
                        sb.Append("	,RELACAO ")
                        sb.Append("	,sexo ")
                        sb.Append("	,SITUACAO ")
                        sb.Append("	,SOLICITANTE ")
                        sb.Append("	,TELEFONE ")
                        sb.Append("	,TEMPO_RECEPCAO ")
                        sb.Append("	,TEMPO_TOTAL ")
                        sb.Append("	,TIPO_CLIENTE ")
                        sb.Append("	,TIPO_TRANSPORTE ")
                        sb.Append("	,VALOR ")
                        sb.Append("	,COD_SERVICO ")
                        sb.Append("	,GRAVIDADE ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@CICLICO ")
                        sb.Append("	,@COD_BAIRRO ")
                        sb.Append("	,@COD_CLIENTE ")
                        sb.Append("	,@COD_DESTINO ")
                        sb.Append("	,@COD_ORIGEM ")
                        sb.Append("	,@COD_SOLICITANTE ")
                        sb.Append("	,@COD_TPOE ")
                        sb.Append("	,@COD_USUARIO ")
                        sb.Append("	,@DESCRICAO ")
                        sb.Append("	,@ENDERECO ")
                        sb.Append("	,@HORA_FIM ")
                        sb.Append("	,@HORA_INICIO ")
                        sb.Append("	,@idade ")
                        sb.Append("	,@meses ")
                        sb.Append("	,@MOTIVO ")
                        sb.Append("	,@MOTIVO_REGISTRADO ")
                        sb.Append("	,@NOME_CLIENTE ")
                        sb.Append("	,@NUMERAL ")
                        sb.Append("	,@paciente ")
                        sb.Append("	,@PERIODICIDADE ")
                        sb.Append("	,@REFERENCIA ")
                        sb.Append("	,@RELACAO ")
                        sb.Append("	,@sexo ")
                        sb.Append("	,@SITUACAO ")
                        sb.Append("	,@SOLICITANTE ")
                        sb.Append("	,@TELEFONE ")
                        sb.Append("	,@TEMPO_RECEPCAO ")
                        sb.Append("	,@TEMPO_TOTAL ")
                        sb.Append("	,@TIPO_CLIENTE ")
                        sb.Append("	,@TIPO_TRANSPORTE ")
                        sb.Append("	,@VALOR ")
                        sb.Append("	,@COD_SERVICO ")
                        sb.Append("	,@GRAVIDADE ")
                        sb.Append(") ")
                        If obj.SaveAs AndAlso obj._CodChamado.HasValue Then
                            ' With SaveAs and a code, the code comes from the caller. The
                            ' @@IDENTITY read after the insert must therefore be skipped, and
                            ' obj._CodChamado keeps the value it already has.
                            bInsert = False 'senao da erro no @@identity
                            ' Replace adds COD_CHAMADO to both lists right after COD_BAIRRO,
                            ' keeping columns and values aligned: ',COD_BAIRRO' becomes
                            ' ',COD_BAIRRO ,COD_CHAMADO ' and ',@COD_BAIRRO' becomes ',@COD_BAIRRO
                            ' ,@COD_CHAMADO '. The first pattern cannot match inside the second
                            ' because of the @.
                            sb.Replace(",COD_BAIRRO", ",COD_BAIRRO ,COD_CHAMADO ")
                            sb.Replace(",@COD_BAIRRO", ",@COD_BAIRRO ,@COD_CHAMADO ")
                        End If
                    Else
                        sb.Append("UPDATE CHAMADOS SET ")
                        sb.Append("	CICLICO = @CICLICO ")
                        sb.Append("	,COD_BAIRRO = @COD_BAIRRO ")
                        sb.Append("	,COD_CLIENTE = @COD_CLIENTE ")
                        sb.Append("	,COD_DESTINO = @COD_DESTINO ")
                        sb.Append("	,COD_ORIGEM = @COD_ORIGEM ")
                        sb.Append("	,COD_SOLICITANTE = @COD_SOLICITANTE ")
                        sb.Append("	,COD_TPOE = @COD_TPOE ")
                        sb.Append("	,COD_USUARIO = @COD_USUARIO ")
                        sb.Append("	,DESCRICAO = @DESCRICAO ")
                        sb.Append("	,ENDERECO = @ENDERECO ")
                        sb.Append("	,HORA_FIM = @HORA_FIM ")
                        sb.Append("	,HORA_INICIO = @HORA_INICIO ")
                        sb.Append("	,idade = @idade ")
                        sb.Append("	,meses = @meses ")
                        sb.Append("	,MOTIVO = @MOTIVO ")
                        sb.Append("	,MOTIVO_REGISTRADO = @MOTIVO_REGISTRADO ")
                        sb.Append("	,NOME_CLIENTE = @NOME_CLIENTE ")
                        sb.Append("	,NUMERAL = @NUMERAL ")
                        sb.Append("	,paciente = @paciente ")
                        sb.Append("	,PERIODICIDADE = @PERIODICIDADE ")
                        sb.Append("	,REFERENCIA = @REFERENCIA ")
                        sb.Append("	,RELACAO = @RELACAO ")
                        sb.Append("	,sexo = @sexo ")
                        sb.Append("	,SITUACAO = @SITUACAO ")
                        sb.Append("	,SOLICITANTE = @SOLICITANTE ")
                        sb.Append("	,TELEFONE = @TELEFONE ")
                        sb.Append("	,TEMPO_RECEPCAO = @TEMPO_RECEPCAO ")
                        sb.Append("	,TEMPO_TOTAL = @TEMPO_TOTAL ")
                        sb.Append("	,TIPO_CLIENTE = @TIPO_CLIENTE ")
                        sb.Append("	,TIPO_TRANSPORTE = @TIPO_TRANSPORTE ")
                        sb.Append("	,VALOR = @VALOR ")
                        sb.Append("	,COD_SERVICO = @COD_SERVICO ")
                        sb.Append("	,GRAVIDADE = @GRAVIDADE ")
                        sb.Append("WHERE	COD_CHAMADO = @COD_CHAMADO ")
                        ' This branch is reached only when _CodChamado has a value, as the insert
                        ' test above shows, so .Value is safe to read here.
                        .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
                        ' Optimistic concurrency. The update matches only while the row's TSTAMP
                        ' still equals the stamp read by SqlSelect. SqlSelect returned that stamp
                        ' cast to INT, so the row's stamp is cast to INT here for the comparison. If
                        ' someone else saved the row in between, no row matches and
                        ' ExecuteNonQuery returns 0.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' This condition holds only in the SaveAs insert case, so @COD_CHAMADO is
                    ' added at most once per call: here for that insert, in the UPDATE branch for
                    ' updates, and not at all for an identity insert.
                    If (obj.SaveAs) AndAlso (obj._CodChamado.HasValue) Then
                        .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
                    End If
                    ' Each nullable field becomes its value or DBNull. For NULL the parameter is
                    ' added with an explicit SqlDbType and then set to DBNull, so it carries a
                    ' declared type instead of one inferred from the value. The order of
                    ' parameters does not matter because SqlClient binds them by name.
                    If Not obj._Gravidade Is Nothing Then
                        .Parameters.AddWithValue("@GRAVIDADE", obj._Gravidade.Value)
                    Else
                        .Parameters.Add("@GRAVIDADE", Data.SqlDbType.Int)
                        .Parameters("@GRAVIDADE").Value = DBNull.Value
                    End If
                    If Not obj._Ciclico Is Nothing Then
                        .Parameters.AddWithValue("@CICLICO", obj._Ciclico.Value)
                    Else
                        .Parameters.Add("@CICLICO", Data.SqlDbType.Int)
                        .Parameters("@CICLICO").Value = DBNull.Value
                    End If
                    If Not obj._CodBairro Is Nothing Then
                        .Parameters.AddWithValue("@COD_BAIRRO", obj._CodBairro.Value)
                    Else
                        .Parameters.Add("@COD_BAIRRO", Data.SqlDbType.Int)
                        .Parameters("@COD_BAIRRO").Value = DBNull.Value
                    End If
                    ' COD_CLIENTE and NOME_CLIENTE use IsNullOrWhiteSpace, so '   ' is stored as
                    ' NULL. The other strings below use = String.Empty, which stores NULL for
                    ' Nothing or '' but writes '   ' as it is.
                    If Not String.IsNullOrWhiteSpace(obj._CodCliente) Then
                        .Parameters.AddWithValue("@COD_CLIENTE", obj._CodCliente)
                    Else
                        .Parameters.Add("@COD_CLIENTE", Data.SqlDbType.VarChar)
                        .Parameters("@COD_CLIENTE").Value = DBNull.Value
                    End If
                    If Not obj._CodDestino Is Nothing Then
                        .Parameters.AddWithValue("@COD_DESTINO", obj._CodDestino.Value)
                    Else
                        .Parameters.Add("@COD_DESTINO", Data.SqlDbType.Int)
                        .Parameters("@COD_DESTINO").Value = DBNull.Value
                    End If
                    If Not obj._CodOrigem Is Nothing Then
                        .Parameters.AddWithValue("@COD_ORIGEM", obj._CodOrigem.Value)
                    Else
                        .Parameters.Add("@COD_ORIGEM", Data.SqlDbType.Int)
                        .Parameters("@COD_ORIGEM").Value = DBNull.Value
                    End If
                    If Not obj._CodSolicitante Is Nothing Then
                        .Parameters.AddWithValue("@COD_SOLICITANTE", obj._CodSolicitante.Value)
                    Else
                        .Parameters.Add("@COD_SOLICITANTE", Data.SqlDbType.Int)
                        .Parameters("@COD_SOLICITANTE").Value = DBNull.Value
                    End If
                    If Not obj._CodTpoe Is Nothing Then
                        .Parameters.AddWithValue("@COD_TPOE", obj._CodTpoe.Value)
                    Else
                        .Parameters.Add("@COD_TPOE", Data.SqlDbType.Int)
                        .Parameters("@COD_TPOE").Value = DBNull.Value
                    End If
                    If Not obj._CodUsuario Is Nothing Then
                        .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
                    Else
                        .Parameters.Add("@COD_USUARIO", Data.SqlDbType.Int)
                        .Parameters("@COD_USUARIO").Value = DBNull.Value
                    End If
                    If Not obj._Descricao = String.Empty Then
                        .Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
                    Else
                        .Parameters.Add("@DESCRICAO", Data.SqlDbType.VarChar)
                        .Parameters("@DESCRICAO").Value = DBNull.Value
                    End If
                    If Not obj._Endereco = String.Empty Then
                        .Parameters.AddWithValue("@ENDERECO", obj._Endereco)
                    Else
                        .Parameters.Add("@ENDERECO", Data.SqlDbType.VarChar)
                        .Parameters("@ENDERECO").Value = DBNull.Value
                    End If
                    If Not obj._HoraFim Is Nothing Then
                        .Parameters.AddWithValue("@HORA_FIM", obj._HoraFim.Value)
                    Else
                        .Parameters.Add("@HORA_FIM", Data.SqlDbType.DateTime)
                        .Parameters("@HORA_FIM").Value = DBNull.Value
                    End If
                    If Not obj._HoraInicio Is Nothing Then
                        .Parameters.AddWithValue("@HORA_INICIO", obj._HoraInicio.Value)
                    Else
                        .Parameters.Add("@HORA_INICIO", Data.SqlDbType.DateTime)
                        .Parameters("@HORA_INICIO").Value = DBNull.Value
                    End If
                    If Not obj._Idade Is Nothing Then
                        .Parameters.AddWithValue("@idade", obj._Idade.Value)
                    Else
                        .Parameters.Add("@idade", Data.SqlDbType.Int)
                        .Parameters("@idade").Value = DBNull.Value
                    End If
                    If Not obj._Meses Is Nothing Then
                        .Parameters.AddWithValue("@meses", obj._Meses.Value)
                    Else
                        .Parameters.Add("@meses", Data.SqlDbType.Int)
                        .Parameters("@meses").Value = DBNull.Value
                    End If
                    If Not obj._Motivo Is Nothing Then
                        .Parameters.AddWithValue("@MOTIVO", obj._Motivo.Value)
                    Else
                        .Parameters.Add("@MOTIVO", Data.SqlDbType.Int)
                        .Parameters("@MOTIVO").Value = DBNull.Value
                    End If
                    If Not obj._MotivoRegistrado Is Nothing Then
                        .Parameters.AddWithValue("@MOTIVO_REGISTRADO", obj._MotivoRegistrado.Value)
                    Else
                        .Parameters.Add("@MOTIVO_REGISTRADO", Data.SqlDbType.Int)
                        .Parameters("@MOTIVO_REGISTRADO").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrWhiteSpace(obj._NomeCliente) Then
                        .Parameters.AddWithValue("@NOME_CLIENTE", obj._NomeCliente)
                    Else
                        .Parameters.Add("@NOME_CLIENTE", Data.SqlDbType.VarChar)
                        .Parameters("@NOME_CLIENTE").Value = DBNull.Value
                    End If
                    If Not obj._Numeral = String.Empty Then
                        .Parameters.AddWithValue("@NUMERAL", obj._Numeral)
                    Else
                        .Parameters.Add("@NUMERAL", Data.SqlDbType.VarChar)
                        .Parameters("@NUMERAL").Value = DBNull.Value
                    End If
                    If Not obj._Paciente = String.Empty Then
                        .Parameters.AddWithValue("@paciente", obj._Paciente)
                    Else
                        .Parameters.Add("@paciente", Data.SqlDbType.VarChar)
                        .Parameters("@paciente").Value = DBNull.Value
                    End If
                    If Not obj._Periodicidade Is Nothing Then
                        .Parameters.AddWithValue("@PERIODICIDADE", obj._Periodicidade.Value)
                    Else
                        .Parameters.Add("@PERIODICIDADE", Data.SqlDbType.Int)
                        .Parameters("@PERIODICIDADE").Value = DBNull.Value
                    End If
                    If Not obj._Referencia = String.Empty Then
                        .Parameters.AddWithValue("@REFERENCIA", obj._Referencia)
                    Else
                        .Parameters.Add("@REFERENCIA", Data.SqlDbType.VarChar)
                        .Parameters("@REFERENCIA").Value = DBNull.Value
                    End If
                    If Not obj._Relacao Is Nothing Then
                        .Parameters.AddWithValue("@RELACAO", obj._Relacao.Value)
                    Else
                        .Parameters.Add("@RELACAO", Data.SqlDbType.Int)
                        .Parameters("@RELACAO").Value = DBNull.Value
                    End If
                    If Not obj._Sexo = String.Empty Then
                        .Parameters.AddWithValue("@sexo", obj._Sexo)
                    Else
                        .Parameters.Add("@sexo", Data.SqlDbType.VarChar)
                        .Parameters("@sexo").Value = DBNull.Value
                    End If
                    If Not obj._Situacao Is Nothing Then
                        .Parameters.AddWithValue("@SITUACAO", obj._Situacao.Value)
                    Else
                        .Parameters.Add("@SITUACAO", Data.SqlDbType.Int)
                        .Parameters("@SITUACAO").Value = DBNull.Value
                    End If
                    If Not obj._Solicitante = String.Empty Then
                        .Parameters.AddWithValue("@SOLICITANTE", obj._Solicitante)
                    Else
                        .Parameters.Add("@SOLICITANTE", Data.SqlDbType.VarChar)
                        .Parameters("@SOLICITANTE").Value = DBNull.Value
                    End If
                    If Not obj._Telefone = String.Empty Then
                        .Parameters.AddWithValue("@TELEFONE", obj._Telefone)
                    Else
                        .Parameters.Add("@TELEFONE", Data.SqlDbType.VarChar)
                        .Parameters("@TELEFONE").Value = DBNull.Value
                    End If
                    ' A present TEMPO_RECEPCAO is a Single, which AddWithValue infers as Real, the
                    ' same type declared for NULL.
                    If Not obj._TempoRecepcao Is Nothing Then
                        .Parameters.AddWithValue("@TEMPO_RECEPCAO", obj._TempoRecepcao.Value)
                    Else
                        .Parameters.Add("@TEMPO_RECEPCAO", Data.SqlDbType.Real)
                        .Parameters("@TEMPO_RECEPCAO").Value = DBNull.Value
                    End If
                    If Not obj._TempoTotal Is Nothing Then
                        .Parameters.AddWithValue("@TEMPO_TOTAL", obj._TempoTotal.Value)
                    Else
                        .Parameters.Add("@TEMPO_TOTAL", Data.SqlDbType.Real)
                        .Parameters("@TEMPO_TOTAL").Value = DBNull.Value
                    End If
                    If Not obj._TipoCliente Is Nothing Then
                        .Parameters.AddWithValue("@TIPO_CLIENTE", obj._TipoCliente.Value)
                    Else
                        .Parameters.Add("@TIPO_CLIENTE", Data.SqlDbType.Int)
                        .Parameters("@TIPO_CLIENTE").Value = DBNull.Value
                    End If
                    If Not obj._TipoTransporte Is Nothing Then
                        .Parameters.AddWithValue("@TIPO_TRANSPORTE", obj._TipoTransporte.Value)
                    Else
                        .Parameters.Add("@TIPO_TRANSPORTE", Data.SqlDbType.Int)
                        .Parameters("@TIPO_TRANSPORTE").Value = DBNull.Value
                    End If
                    If Not obj._Valor Is Nothing Then
                        .Parameters.AddWithValue("@VALOR", obj._Valor.Value)
                    Else
                        ' A present VALOR is passed from a Double, which AddWithValue infers as
                        ' Float; only the NULL case is declared as Money.
                        .Parameters.Add("@VALOR", Data.SqlDbType.Money)
                        .Parameters("@VALOR").Value = DBNull.Value
                    End If
                    If Not obj._CodServico Is Nothing Then
                        .Parameters.AddWithValue("@COD_SERVICO", obj._CodServico.Value)
                    Else
                        .Parameters.Add("@COD_SERVICO", Data.SqlDbType.Int)
                        .Parameters("@COD_SERVICO").Value = DBNull.Value
                    End If

                    .CommandText = sb.ToString

                    ' For the UPDATE, zero affected rows means no row has this code and stamp any
                    ' more, for instance after another save or a delete since the object was
                    ' loaded. The WDadoAlteradoM error is kept and the method's own transaction
                    ' rolled back; a caller's transaction is left for the caller to end.
                    If .ExecuteNonQuery = 0 Then
                        Excecao = New ApplicationException( _
                            String.Format(ML.Valor("WDadoAlteradoM"), _
                                ML.Valor("TabCHAMADOSSingular")))
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try skips the identity and stamp reads and the commit, runs Finally
                        ' (which releases the connection) and reaches the Throw after the Try
                        ' block.
                        Exit Try
                    End If
                End With

                If bInsert Then
                    oCmd.Parameters.Clear()
                    ' @@IDENTITY is read on the same connection and transaction right after the
                    ' INSERT; it returns the last identity value generated in this session,
                    ' converted here to Integer.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodChamado = CType(oCmd.ExecuteScalar, Integer)
                End If
                ' The stored TSTAMP is read back in its INT form, so the next update of this
                ' object compares against the current value. A SaveAs copy keeps its source's stamp.
                If Not obj.SaveAs Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHAMADOS WHERE COD_CHAMADO = @COD_CHAMADO"
                    oCmd.Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
                    obj._Tstamp = CInt(oCmd.ExecuteScalar())
                End If
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' Duplicate-key errors, recognised by their SqlException numbers, get the
            ' WErroJaCadastradoM message; every other SQL error gets WErroDuranteGravacaoDo, with
            ' the original kept as the inner exception.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                Excecao = New ApplicationException(
                    String.Format(ML.Valor("WErroJaCadastradoM"),
                                    ML.Valor("TabCHAMADOSSingular"),
                                    String.Empty), ex)
            Else
                Excecao = New ApplicationException(
                    String.Format(ML.Valor("WErroDuranteGravacaoDo"),
                                    ML.Valor("TabCHAMADOSSingular")), ex)
            End If

            ' Only the method's own transaction is rolled back. A SqlTransaction whose Connection
            ' is Nothing has already been committed or rolled back, so Rollback is skipped for it
            ' while Dispose still runs.
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from inside the Catch still runs Finally before the exception leaves, so
            ' the connection is released and a failed insert's code and stamp are cleared.
            Throw Excecao
        Catch ex As System.Exception
            Excecao = New ApplicationException(
                String.Format(ML.Valor("WErroDuranteGravacaoDo"),
                                ML.Valor("TabCHAMADOSSingular")), ex)

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw Excecao
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If bInsert AndAlso Excecao IsNot Nothing Then obj._CodChamado = Nothing : obj._Tstamp = Nothing
            If Not bExternalTrans Then
                DBControl.ReleaseDBConnection(Conn)
            End If
        End Try

        ' Reached with an error only through the Exit Try path for zero updated rows; the two
        ' Catch blocks have already thrown their own.
        If Not Excecao Is Nothing Then
            Throw Excecao
        End If
    End Sub

#End Region

#Region " Remove "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Remove um objeto do banco de dados.
    ''' </summary>
    ''' <param name="obj">Objeto a ser removido.</param>
    ''' <param name="Trans">Transaçao.</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub Remove(ByRef obj As BOChamado, _
                ByVal Optional Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim Excecao As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            Conn = Trans.Connection
        End If

        Try
            ' The DELETE runs in the method's own transaction when none is passed. obj._CodChamado
            ' must have a value; otherwise .Value throws inside the Try and the caller sees
            ' WErroDuranteRemocaoDo.
            If Not bExternalTrans Then Trans = Conn.BeginTransaction

            Using oCmd As New SqlCommand
                oCmd.Connection = Conn
                oCmd.Transaction = Trans

                With oCmd

                    sb = New StringBuilder

                    sb.Append("DELETE FROM CHAMADOS ")
                    sb.Append("WHERE	COD_CHAMADO = @COD_CHAMADO ")
                    .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)

                    .CommandText = sb.ToString

                    ' The affected-row count is not checked, so removing a code that no longer
                    ' exists completes without an error. Only CHAMADOS is touched here.
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' The error number compared with SQL_POSSUI_DEPENDENCIAS selects the WErroDependenciaM
            ' message; any other SQL error becomes WErroDuranteRemocaoDo.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                Excecao = New ApplicationException( _
                    String.Format(ML.Valor("WErroDependenciaM"), _
                        ML.Valor("TabCHAMADOSSingular")), ex)
            Else
                Excecao = New ApplicationException( _
                    String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                        ML.Valor("TabCHAMADOSSingular")), ex)
            End If

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As System.Exception
            Excecao = New ApplicationException( _
                String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                    ML.Valor("TabCHAMADOSSingular")), ex)

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Unlike Salva, errors are not thrown inside the Catch blocks; they are kept so that this
        ' release runs first, and thrown just after.
        If Not bExternalTrans Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not Excecao Is Nothing Then
            Throw Excecao
        End If
    End Sub

#End Region

#Region " CarregaDT "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Cria um DataTable com os Chamados endereçados no Filtro passado 
    ''' </summary>
    ''' <param name="Filtro">Filtro com os dados que serao exibidos</param>
    ''' <param name="nMaxReg">Numero maximo de registros</param>
    ''' <param name="Trans">Transacao</param>
    ''' <param name="UseDB">Indica em qual Banco de Dados sera executado o comando</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function CarregaDT(ByVal Filtro As FiltroChamado, _
            Optional ByVal nMaxReg As Integer = 0, _
            Optional ByVal Trans As Object = Nothing, _
            Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable

        Dim Conn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim Excecao As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim odt As New DataTable

        ' UseDB picks the database only when no transaction is given; with one, the transaction's
        ' connection decides it.
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT	")
                ' DISTINCT is added only together with TOP, so nMaxReg = 0 returns every matching
                ' row, repeats from the joins included. Example: nMaxReg = 100 starts the query
                ' with 'SELECT DISTINCT TOP 100  P.COD_CHAMADO'.
                If nMaxReg > 0 Then
                    sb.AppendFormat(" DISTINCT TOP {0} ", nMaxReg.ToString())
                End If
                sb.Append(" P.COD_CHAMADO, ")
                sb.Append("P.HORA_INICIO, ")
                sb.Append("P.SITUACAO, ")
                sb.Append("P.MOTIVO, ")
                ' The requester column joins the registered name and the typed text: S.NOME
                ' 'Central' with SOLICITANTE 'abc' gives 'Central - abc', no registered requester
                ' gives 'abc', and neither gives an empty string, because NULL + ' - ' is NULL and
                ' ISNULL turns it into ''.
                sb.Append("ISNULL(S.NOME + ' - ', '') + ISNULL(P.SOLICITANTE, '') AS SOLICITANTE, ")
                sb.Append("P.ENDERECO, ")
                sb.Append("P.NUMERAL, ")
                sb.Append("P.REFERENCIA, ")
                sb.Append("C.NOME AS CIDADE, ")
                sb.Append("B.NOME AS BAIRRO, ")
                sb.Append("P.DESCRICAO, ")
                ' The patient columns and the P2 join below use the same five tests as the patient
                ' group in MontaFiltros, so with any of them set MontaFiltros finds 'PACIENTES P2'
                ' and filters on the join rather than a subselect. The INNER JOIN then yields one
                ' row per matching patient of a call.
                If Not (Filtro.CodCliente = String.Empty) Or _
                   Not (Filtro.CpfCnpj = String.Empty) Or _
                   Not (Filtro.PacienteNome = String.Empty) Or _
                   Not (Filtro.PacienteSexo = String.Empty) Or _
                   Filtro.PacienteIdade.HasValue Then
                    sb.Append("P2.NOME AS PACIENTE, ")
                    sb.Append("ISNULL(P2.COD_CLIENTE, P2.COD_PACIENTE) AS COD_CLIENTE, ")
                    sb.Append("P2.CPF_CNPJ, ")
                    sb.Append("P2.IDADE, ")
                    sb.Append("P2.SEXO, ")
                End If
                sb.Append("P.TELEFONE ")
                If (Filtro.ClienteIdentificado.HasValue AndAlso Filtro.ClienteIdentificado.Value) Then
                    sb.Append(", TC.NOME AS 'Tipo Cliente' ")
                End If
                ' Shows the user's person name, falling back to the USUARIOS login when no PESSOAS
                ' row is linked.
                sb.Append(", ISNULL(P1.NOME, U.LOGIN) AS NOME ")
                ' READPAST skips rows locked by other sessions instead of waiting, so rows being
                ' written at that moment can be left out. The INNER JOIN to USUARIOS keeps only
                ' calls whose COD_USUARIO has a user row.
                sb.Append("FROM	CHAMADOS P WITH(READPAST) ")
                sb.Append("     INNER JOIN USUARIOS U       ON P.COD_USUARIO = U.COD_USUARIO ")
                sb.Append("     LEFT OUTER JOIN PESSOAS P1       ON U.COD_PESSOA = P1.COD_PESSOA ")
                If Not (Filtro.CodCliente = String.Empty) Or _
                   Not (Filtro.CpfCnpj = String.Empty) Or _
                   Not (Filtro.PacienteNome = String.Empty) Or _
                   Not (Filtro.PacienteSexo = String.Empty) Or _
                   Filtro.PacienteIdade.HasValue Then
                    sb.Append("     INNER JOIN PACIENTES P2     ON P2.COD_CHAMADO = P.COD_CHAMADO ")
                End If
                If (Filtro.ClienteIdentificado.HasValue AndAlso Filtro.ClienteIdentificado.Value) Then
                    ' P3 and TIPOS_CLIENTES are joined only when ClienteIdentificado is True,
                    ' matching the 'Tipo Cliente' column above and the P3 filters in MontaFiltros;
                    ' these inner joins drop calls with no patient of a listed client type.
                    sb.Append("     INNER JOIN PACIENTES P3      ON P3.COD_CHAMADO = P.COD_CHAMADO ")
                    sb.Append("     INNER JOIN TIPOS_CLIENTES TC ON TC.COD_TIPO_CL = P3.TIPO_CLIENTE ")
                End If
                sb.Append("     LEFT OUTER JOIN PESSOAS_SERVICOS PS ON P1.COD_PESSOA = PS.COD_PESSOA ")
                ' LOCAIS L is the origin place (P.COD_ORIGEM), and CIDADE and BAIRRO come from it
                ' rather than from the call's own COD_BAIRRO. MontaFiltros finds the aliases L, B
                ' and C in this text and filters on them directly.
                sb.Append("     LEFT OUTER JOIN LOCAIS L ON L.COD_LOCAL = P.COD_ORIGEM ")
                sb.Append("     LEFT OUTER JOIN BAIRROS B   ON B.COD_BAIRRO = L.COD_BAIRRO ")
                sb.Append("     LEFT OUTER JOIN CIDADES C   ON B.COD_CIDADE = C.COD_CIDADE ")
                'Filtro.SolicitanteNome =Adaptação para que os historicos de Lígações com campo Solicitante Preenchido sejam também visualizados no ConsultaComunicacao.
                'mas recupere o Nome do Solicitante imputado no Cadastro de Solicitantes
                sb.Append("     LEFT OUTER JOIN SOLICITANTES S WITH(READPAST)   ON P.COD_SOLICITANTE = S.COD_SOLICITANTE ")
                ' Filters are appended after every join, so the alias tests in MontaFiltros see
                ' all of them; bWhere starts False because this SELECT has no WHERE yet.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                'No caso do IVR, verifica se deve retornar os itens na ordem inversa (ou seja, do ultimo para o primeiro)
                If (Not (Filtro.OrdemReversa Is Nothing)) AndAlso (Filtro.OrdemReversa.Value) Then
                    sb.Append("ORDER BY 1 desc ")
                Else
                    ' ORDER BY uses column positions: 1 is COD_CHAMADO, 2 is HORA_INICIO and 3 is
                    ' SITUACAO, so the default sorts by situation and then start time. Inserting a
                    ' column before these in the SELECT list would change the sort.
                    sb.Append("ORDER BY 3,2 ")
                End If
                oCmd.CommandText = sb.ToString
                oCmd.Connection = Conn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                odt = New DataTable
                ' Fill uses the command's connection; a connection that is already open is left
                ' open, so the release below still applies.
                Dim oDA As New SqlDataAdapter(oCmd)
                oDA.Fill(odt)
                oDA.Dispose()
            End Using
        Catch ex As System.Exception
            Excecao = New ApplicationException(
                String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHAMADOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not Excecao Is Nothing Then
            Throw Excecao
        End If

        Return odt
    End Function

#End Region

#Region " CarregaArray "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Cria uma array de objetos de acordo com um filtro.
    ''' </summary>
    ''' <param name="Filtro">Indica Filtros do SqlCommand.</param>
    ''' <param name="nMaxReg">Numero maximo de registros.</param>
    ''' <param name="Trans">Transaçao.</param>
    ''' <param name="UseDB">Indica em qual Banco de Dados sera executado o comando</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function CarregaArray(ByVal Filtro As FiltroChamado, _
                Optional ByVal nMaxReg As Integer = 0, _
                Optional ByVal Trans As Object = Nothing, _
                Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOChamado()
        Dim Conn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim Excecao As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim Lista As ArrayList

        Lista = New ArrayList()

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect)
                If nMaxReg <> 0 Then
                    ' TOP goes in at character 7, right after 'SELECT' and its tab: nMaxReg = 50
                    ' turns 'SELECT<tab>CICLICO' into 'SELECT<tab> TOP 50 CICLICO'.
                    sb.Insert(7, String.Format(" TOP {0} ", nMaxReg.ToString()))
                End If
                ' This query joins nothing beyond CHAMADOS P, so filters that test the SQL for a
                ' joined alias take their subselect forms here.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = Conn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader()
                While oDR.Read()
                    ' Each row gets a fresh BOChamado filled by CarregaDR. An error part-way
                    ' discards the partial list and is rethrown after the connection is released.
                    Dim obj As New BOChamado
                    CarregaDR(oDR, obj)
                    Lista.Add(obj)
                End While
                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As System.Exception
            DBControl.FechaDataReader(oDR)
            Excecao = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHAMADOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not Excecao Is Nothing Then
            Throw Excecao
        End If

        ' ToArray with the element type gives a typed BOChamado array; when no row matches the
        ' result is an empty array, not Nothing.
        Return CType(Lista.ToArray(GetType(BOChamado)), BOChamado())
    End Function
#End Region

#Region " CarregaArrayCodigos "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Cria uma array de objetos de acordo com um filtro.
    ''' </summary>
    ''' <param name="Filtro">Indica Filtros do SqlCommand.</param>
    ''' <param name="nMaxReg">Numero maximo de registros.</param>
    ''' <param name="Trans">Transaçao.</param>
    ''' <param name="UseDB">Indica em qual Banco de Dados sera executado o comando</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function CarregaArrayCodigos(ByVal Filtro As FiltroChamado,
                Optional ByVal nMaxReg As Integer = 0,
                Optional ByVal Trans As Object = Nothing,
                Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Integer()

        Dim Conn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim Excecao As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim Lista As ArrayList

        Lista = New ArrayList()

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT COD_CHAMADO FROM CHAMADOS P ")
                If nMaxReg > 0 Then
                    ' TOP is added before MontaFiltros runs. Replace changes every 'SELECT' in the
                    ' builder, and at this point the outer SELECT is the only one, while filter
                    ' subselects added later would also contain the word.
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                ' No joins are present, so alias tests in MontaFiltros fall back to their
                ' subselects on P.
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = Conn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader()
                While oDR.Read()
                    ' Column 0 is COD_CHAMADO; the values are boxed into the ArrayList and turned
                    ' into an Integer array by ToArray.
                    Lista.Add(oDR(0))
                End While
                oDR.Close()
                oDR = Nothing

            End Using

        Catch ex As System.Exception
            DBControl.FechaDataReader(oDR)
            Excecao = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHAMADOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not Excecao Is Nothing Then
            Throw Excecao
        End If

        Return CType(Lista.ToArray(GetType(Integer)), Integer())
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Cria uma array de objetos de acordo com um filtro.
    ''' </summary>
    ''' <param name="Chaves">Indica as Chaves do SqlCommand.</param>
    ''' <param name="nMaxReg">Numero maximo de registros.</param>
    ''' <param name="Trans">Transaçao.</param>
    ''' <param name="UseDB">Indica em qual Banco de Dados sera executado o comando</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function CarregaArrayCodigos(
               ByVal Chaves As List(Of Integer),
               Optional ByVal nMaxReg As Integer = 0,
               Optional ByVal Trans As Object = Nothing,
               Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Integer()


        Dim Conn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim Excecao As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim Lista As ArrayList

        Lista = New ArrayList()

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT COD_CHAMADO FROM CHAMADOS P ")
                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If
                ' A Nothing or empty key list adds no WHERE, so every code is returned, limited
                ' only by TOP when nMaxReg is positive. Keys that match no row are simply absent
                ' from the result.
                If (Not Chaves Is Nothing) AndAlso (Chaves.Count > 0) Then
                    sb.Append(" WHERE COD_CHAMADO IN ( ")
                    Dim sChaves As New StringBuilder
                    For Each Chave As Integer In Chaves
                        sChaves.Append(String.Format("{0}, ", Chave))
                    Next
                    Dim stChaves As String = sChaves.ToString
                    ' Each key is written as Integer text followed by ', ', so the last two
                    ' characters are the trailing separator: keys 4 and 9 build '4, 9, ', which
                    ' becomes '4, 9'.
                    stChaves = stChaves.Substring(0, stChaves.Length - 2) 'retira a ultima virgula
                    sb.Append(stChaves)
                    sb.Append(" ) ")
                End If

                oCmd.CommandText = sb.ToString
                oCmd.Connection = Conn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader()
                While oDR.Read()
                    Lista.Add(oDR(0))
                End While
                oDR.Close()
                oDR = Nothing

            End Using

        Catch ex As System.Exception
            DBControl.FechaDataReader(oDR)
            Excecao = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHAMADOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not Excecao Is Nothing Then
            Throw Excecao
        End If

        Return CType(Lista.ToArray(GetType(Integer)), Integer())
    End Function

#End Region

#Region " UpdateTS "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Atualiza um Chamado no banco de dados
    ''' </summary>
    ''' <param name="CodChamado">Codigo do Chamado.</param>
    ''' <param name="Trans">Transaçao.</param>
    ''' -----------------------------------------------------------------------------
    Public Overloads Shared Function UpdateTS(ByVal CodChamado As Integer, _
            ByVal Optional Trans As Object = Nothing) As Boolean
        Dim Conn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim Excecao As ApplicationException = Nothing
        Dim bRetorno As Boolean = False
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                ' The no-transaction path connects to Producao; this method has no database
                ' parameter.
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            Conn = Trans.Connection
        End If

        Try

            If Not bExternalTrans Then Trans = Conn.BeginTransaction

            Using oCmd As New SqlCommand
                oCmd.Connection = Conn
                oCmd.Transaction = Trans

                sb = New StringBuilder

                With oCmd

                    'Update
                    sb.Append("UPDATE CHAMADOS SET ")
                    ' Assigning MOTIVO to itself keeps the data unchanged while still performing
                    ' an UPDATE of that one row. ExecuteNonQuery then reports 1 when the code
                    ' exists and 0 when it does not.
                    sb.Append("	MOTIVO = MOTIVO ")
                    sb.Append("	WHERE COD_CHAMADO = @CodChamado ")
                    .Parameters.AddWithValue("@CodChamado", CodChamado)

                    .CommandText = sb.ToString

                    ' Zero rows means no call has this code: the WDadoAlteradoM error is kept, the
                    ' method's own transaction rolled back, and the error thrown after Finally has
                    ' released the connection.
                    If .ExecuteNonQuery = 0 Then
                        Excecao = New ApplicationException( _
                            String.Format(ML.Valor("WDadoAlteradoM"), _
                                ML.Valor("TabCHAMADOSSingular")))
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    Else
                        ' True is returned only after the row was updated; every failure path
                        ' throws, so a caller never receives False.
                        bRetorno = True
                    End If

                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                Excecao = New ApplicationException( _
                    String.Format(ML.Valor("WErroJaCadastradoM"), _
                        ML.Valor("TabCHAMADOSSingular"), _
                        String.Empty), ex)
            Else
                Excecao = New ApplicationException( _
                    String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                        ML.Valor("TabCHAMADOSSingular")), ex)
            End If

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw Excecao

        Catch ex As System.Exception
            Excecao = New ApplicationException( _
                String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                    ML.Valor("TabCHAMADOSSingular")), ex)

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw Excecao
        Finally
            If Not bExternalTrans Then
                DBControl.ReleaseDBConnection(Conn)
            End If
        End Try

        If Not Excecao Is Nothing Then
            Throw Excecao
        End If

        Return bRetorno
    End Function

#End Region

#Region "Funções de carga para a Árvore de Cota da Central de Chamados"

    ''' <summary>
    ''' Carrega os nodos FILHOS de um nodo PAI 
    ''' </summary>
    ''' <param name="oNodoPai">TreeNode</param>
    ''' <param name="CodPai">Data do nodo pai</param>
    ''' <param name="Nivel">Nível do nodo (Ano = 1, Mês = 2 e Dia = 3)</param>
    ''' <remarks></remarks>
    Public Shared Sub CarregaNodoDatas(ByVal oNodoPai As Object, _
                                       ByVal CodPai As Date, _
                                       ByVal Nivel As Integer?)
        Dim Conn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim Excecao As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing

        ''''preenche o nodo
        Static DataMinima As Date? = Nothing
        ' These two Static locals keep their values for the life of the process and are shared by
        ' every caller, so the MIN/MAX query runs only until both dates have been read once. Later
        ' calls reuse them and do not see rows added to CHAMADOS afterwards.
        Static DataMaxima As Date? = Nothing
        Dim DataCorrente As Date = Nothing

        Try
            ' Reads from the DataWarehouse database; the connection is opened before Nivel is
            ' checked.
            Conn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSSingular")), ex)
        End Try

        If Not Nivel.HasValue Then
            Throw New Exception(String.Format("{0}, Nível do Nodo não informado. ", ML.Valor("TabCHAMADOSSingular")))
        End If

        Try

            If Not DataMinima.HasValue Or Not DataMaxima.HasValue Then
                Using oCmd As New SqlCommand
                    'Obtem os valores minimos e maximos
                    sb = New StringBuilder
                    sb.Append(" SELECT MIN(HORA_INICIO) AS DATA_INICIAL, MAX(HORA_INICIO) AS DATA_FINAL FROM CHAMADOS	")
                    oCmd.CommandText = sb.ToString
                    oCmd.Connection = Conn
                    oDR = oCmd.ExecuteReader()
                    Try
                        While oDR.Read
                            DataMinima = BOMisc.TruncaDia(oDR("DATA_INICIAL"))
                            DataMaxima = BOMisc.TruncaDia(oDR("DATA_FINAL"))
                        End While
                    Catch ex As System.Exception
                        ' A failure while reading the row is recorded with the no-calls message
                        ' and execution goes on with whatever dates are cached. If a later step
                        ' throws, the outer Catch replaces that error with
                        ' WErroDuranteCargaListaF.
                        Excecao = New ApplicationException(String.Format(ML.Valor("Não foram encontrados Chamados. Contate o suporte."), ML.Valor("TabCHAMADOSSingular")), ex)
                    End Try
                    oDR.Close()
                    oDR = Nothing
                End Using
            End If

            ' The parent's children are cleared first, including the '...' placeholder it received
            ' when it was created, so expanding a node twice rebuilds its children instead of
            ' duplicating them.
            oNodoPai.Nodes.Clear()
            'cria os nodos conforme o periodo de tempo
            Select Case Nivel.Value
                Case 1 'Cria os anos
                    DataCorrente = DataMinima.Value
                    Do Until DataCorrente > DataMaxima.Value
                        ' oNodoPai is late-bound, so any object with a TreeNode-style Nodes
                        ' collection works. Nodes.Add(key, text) uses the date's ToString as key
                        ' and shows only the year.
                        Dim oNodo As TreeNode = oNodoPai.Nodes.Add(DataCorrente.ToString, DataCorrente.ToString("yyyy"))
                        oNodo.Tag = DataCorrente.Year.ToString()
                        oNodo.Name = DataCorrente.ToString
                        ' Each year node gets the placeholder child so it shows as expandable; a
                        ' later call with Nivel = 2 on that node clears it and adds the months.
                        oNodo.Nodes.Add("...") 'Provoca o surgimento do botao Expandir ou Contrair
                        'avança para o próximo ano
                        DataCorrente = DataCorrente.AddYears(1)
                        ' After a year node is added, the date moves to 1 January of the next
                        ' year, so only the first year can start mid-year. Example: a minimum in
                        ' March of year Y and a maximum in July of year Y+2 give nodes Y, Y+1 and
                        ' Y+2.
                        DataCorrente = CDate(String.Format("01/01/{0}", DataCorrente.Year))

                    Loop
                Case 2 'Cria os meses
                    DataCorrente = CodPai
                    DataCorrente = CDate(String.Format("01/01/{0}", DataCorrente.Year))
                    ' Months run from January of CodPai's year until the year changes or the
                    ' maximum is passed. A month is added when its first day is not before the
                    ' minimum, or when it is the minimum's month: with a minimum on 15 March,
                    ' March is kept though its 1st is earlier, while January and February are
                    ' skipped.
                    Do While DataCorrente.Year = CodPai.Year And DataCorrente <= DataMaxima.Value
                        'Checa se o ano é o primeiro e só cria os meses a partir do mes da data mínima
                        If DataCorrente >= DataMinima.Value Or DataCorrente.Month = DataMinima.Value.Month Then
                            Dim oNodo As TreeNode = oNodoPai.Nodes.Add(DataCorrente.ToString, DataCorrente.ToString("MMM/yyyy"))
                            oNodo.Tag = String.Format("{0}/{1}", DataCorrente.Month.ToString, DataCorrente.Year.ToString)
                            oNodo.Name = DataCorrente.ToString
                            oNodo.Nodes.Add("...") 'Provoca o surgimento do botao Expandir ou Contrair
                        End If
                        'avança para o próximo mes
                        DataCorrente = DataCorrente.AddMonths(1)
                        DataCorrente = CDate(String.Format("01/{0}/{1}", DataCorrente.Month, DataCorrente.Year))
                    Loop
                Case 3 'Cria os dias
                    ' Days run from the first of CodPai's month while the month stays the same and
                    ' the maximum is not passed; days before the minimum are skipped, so the first
                    ' and last months can be partial. Day nodes get no placeholder child, so they
                    ' are leaves.
                    DataCorrente = CodPai
                    DataCorrente = CDate(String.Format("01/{0}/{1}", DataCorrente.Month, DataCorrente.Year))
                    Do While DataCorrente.Month = CodPai.Month And DataCorrente <= DataMaxima.Value
                        Dim oNodo As TreeNode
                        'Checa se os mes é o primeiro e só cria os dias a partir do mes da data mínima
                        If DataCorrente >= DataMinima.Value Then
                            ' The text is the day number followed by the weekday name in the
                            ' current culture, and Tag holds day/month/year without zero padding,
                            ' for example 5/3 and the year.
                            oNodo = oNodoPai.Nodes.Add(DataCorrente.ToString, String.Format("{0} {1}", DataCorrente.Day.ToString, DataCorrente.ToString("dddd")))
                            oNodo.Tag = String.Format("{0}/{1}/{2}", DataCorrente.Day.ToString, DataCorrente.Month.ToString, DataCorrente.Year.ToString)
                            oNodo.Name = DataCorrente.ToString
                        End If
                        'avança para o próximo dia
                        DataCorrente = DataCorrente.AddDays(1)
                    Loop
            End Select
        Catch ex As System.Exception
            DBControl.FechaDataReader(oDR)
            Excecao = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabCHAMADOSSingular")), ex)
        End Try

        DBControl.ReleaseDBConnection(Conn)

        If Not Excecao Is Nothing Then
            Throw Excecao
        End If
    End Sub


    ''' <summary>
    '''  Carrega os nodos FILHOS das HORAS 
    ''' </summary>
    ''' <param name="oNodoPai"></param>
    ''' <param name="Nivel"></param>
    ''' <remarks></remarks>
    Public Shared Sub CarregaNodoHoras(ByVal oNodoPai As Object, _
                                       ByVal Nivel As Integer?, _
                                       Optional ByVal ComSubnivel As Boolean = True)
        Dim Excecao As ApplicationException = Nothing
        Dim TNode As TreeNode

        Dim HoraMinima As Integer = 0
        Dim HoraMaxima As Integer = 23
        Dim i As Integer = 0

        If Not Nivel.HasValue Then
            Throw New Exception(String.Format("{0}, Nível do Nodo não informado. ", ML.Valor("TabCHAMADOSSingular")))
        End If

        'preenche o nodo
        Try
            ' Level 1 adds 24 nodes, hours 0 through 23, each with the hour as text, Tag and Name;
            ' any other Nivel clears the parent and adds nothing. No database is involved here.
            oNodoPai.Nodes.Clear()
            'cria os nodos conforme o periodo de tempo
            Select Case Nivel.Value

                Case 1 'Cria as horas
                    i = HoraMinima
                    Do Until i > HoraMaxima
                        TNode = oNodoPai.Nodes.Add(i.ToString)
                        TNode.Tag = i.ToString
                        TNode.Name = i.ToString
                        ' With ComSubnivel False the hour nodes get no '...' child and show as
                        ' leaves.
                        If ComSubnivel = True Then TNode.Nodes.Add("...")
                        i = i + 1
                    Loop

            End Select

        Catch ex As System.Exception
            Excecao = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabCHAMADOSSingular")), ex)
        End Try

        If Not Excecao Is Nothing Then
            Throw Excecao
        End If
    End Sub

    ''' <summary>
    ''' Carrega a data mínima e máxima dentro da tabela de Chamados
    ''' </summary>
    ''' <param name="DataMin">Data Mínima (primeira data na tabela de Chamados)</param>
    ''' <param name="DataMax">Data Máxima (ultima data na tabela de Chamados)</param>
    ''' <remarks></remarks>
    Public Shared Sub CarregaDataMinMax(ByRef DataMin As Date, ByRef DataMax As Date)
        Dim Conn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim Excecao As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing

        Try
            Conn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
        Catch ex As System.Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSSingular")), ex)
        End Try

        Try
            Using oCmd As New SqlCommand
                'Obtem os valores minimos e maximos
                sb = New StringBuilder
                sb.Append(" SELECT MIN(HORA_INICIO) AS DATA_INICIAL, MAX(HORA_INICIO) AS DATA_FINAL FROM CHAMADOS	")
                oCmd.CommandText = sb.ToString
                oCmd.Connection = Conn
                oDR = oCmd.ExecuteReader()
                Try
                    While oDR.Read
                        ' Dates are copied as stored, time of day included, unlike
                        ' CarregaNodoDatas and CarregaDatas, which pass them through
                        ' BOMisc.TruncaDia. On an empty table MIN and MAX return NULL, the cast
                        ' from DBNull to Date fails, and the inner Catch records the no-calls
                        ' error while DataMin and DataMax keep the caller's values.
                        DataMin = CType(oDR("DATA_INICIAL"), Date)
                        DataMax = CType(oDR("DATA_FINAL"), Date)
                    End While
                Catch ex As System.Exception
                    Excecao = New ApplicationException(String.Format(ML.Valor("Não foram encontrados Chamados. Contate o suporte."), ML.Valor("TabCHAMADOSSingular")), ex)
                End Try
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As System.Exception
            DBControl.FechaDataReader(oDR)
            Excecao = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabCHAMADOSSingular")), ex)
        End Try

        DBControl.ReleaseDBConnection(Conn)

        If Not Excecao Is Nothing Then
            Throw Excecao
        End If
    End Sub

    ''' <summary>
    ''' Carrega a data mínima e máxima dentro da tabela de Chamados
    ''' </summary>
    ''' <returns>Dicionário(Key "I" = DataMinima, Key "F" = DataMaxima)</returns>
    ''' <remarks></remarks>
    Public Shared Function CarregaDatas(Optional ByVal UseDB As eDatabases = eDatabases.DataWarehouse) As Dictionary(Of String, Date)
        Dim Conn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim Excecao As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim DataMin As Date = Nothing
        Dim DataMax As Date = Nothing
        ' Stays Nothing unless the aggregate row is read. A MIN/MAX query without GROUP BY returns
        ' one row, so a dictionary is normally built, holding 'I' for the first and 'F' for the
        ' last HORA_INICIO, each truncated by BOMisc.TruncaDia.
        Dim retorno As Dictionary(Of String, Date) = Nothing 'Ret(I = Data Inicial | F = Data Final)

        Try
            Conn = DBControl.GetDBConnection(UseDB)
        Catch ex As System.Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSSingular")), ex)
        End Try

        Try
            Using oCmd As New SqlCommand
                'Obtem os valores minimos e maximos
                sb = New StringBuilder
                sb.Append(" SELECT MIN(HORA_INICIO) AS DATA_INICIAL, MAX(HORA_INICIO) AS DATA_FINAL FROM CHAMADOS	")
                oCmd.CommandText = sb.ToString
                oCmd.Connection = Conn
                oDR = oCmd.ExecuteReader()
                Try
                    While oDR.Read
                        ' A new dictionary is created for each row read, so Add never meets a key
                        ' that is already present.
                        retorno = New Dictionary(Of String, Date)
                        DataMin = BOMisc.TruncaDia(oDR("DATA_INICIAL"))
                        DataMax = BOMisc.TruncaDia(oDR("DATA_FINAL"))
                        retorno.Add("I", DataMin)
                        retorno.Add("F", DataMax)
                    End While
                Catch ex As System.Exception
                    Excecao = New ApplicationException(String.Format(ML.Valor("Não foram encontrados Chamados. Contate o suporte."), ML.Valor("TabCHAMADOSSingular")), ex)
                End Try
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As System.Exception
            DBControl.FechaDataReader(oDR)
            Excecao = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabCHAMADOSSingular")), ex)
        End Try

        DBControl.ReleaseDBConnection(Conn)

        If Not Excecao Is Nothing Then
            Throw Excecao
        End If

        Return retorno
    End Function

#End Region

    Public Shared Function RetornaEquipesEmMissaoVinculadosAoChamado(ByVal CodChamado As Integer, _
                                                                     Optional ByVal Trans As Object = Nothing) As String
        Dim Conn As SqlConnection = Nothing
        Dim RetDR As SqlDataReader = Nothing
        Dim sb As StringBuilder = Nothing
        Dim Excecao As ApplicationException = Nothing

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("RetornaEquipesEmMissaoVinculadosAoChamado")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                ''''''SQL '''''''
                sb = New StringBuilder
                ' Lists the teams linked to a call through PACIENTES, DECISOES and EVENTOS,
                ' leaving out events whose EVENTO is 7 and calls whose situacao is 5; inner joins
                ' drop any link with no matching row.
                sb.Append("select eq.Nome as equipe, p.nome as paciente, e.evento ")
                sb.Append("from Chamados c ")
                sb.Append("inner join pacientes p on p.COD_CHAMADO = c.cod_chamado ")
                sb.Append("inner join decisoes d on d.COD_PACIENTE = p.cod_paciente ")
                sb.Append("inner join EVENTOS e on e.COD_DECISAO = d.COD_DECISAO and e.EVENTO <> 7 ")
                sb.Append("inner join EQUIPES eq on eq.COD_EVENTO = e.COD_EVENTO ")
                sb.Append("where c.situacao <> 5 ")
                sb.Append(" and c.cod_chamado = @COD_CHAMADO ")

                oCmd.CommandText = sb.ToString()

                ''''''parametros''''''
                oCmd.Parameters.AddWithValue("@COD_CHAMADO", CodChamado)
                ''''''''''''''''''''''''
                oCmd.Connection = Conn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                RetDR = oCmd.ExecuteReader()

                ' A second builder collects the result, one line per team row ending in
                ' Environment.NewLine, so a call with no matching rows yields an empty string.
                sb = New StringBuilder
                While RetDR.Read()
                    ' The event number is converted by parsing its text into eEventos and then
                    ' turned into display text by BOEventos.Valor2Texto. A value Enum.Parse cannot
                    ' read, such as an empty one, throws and surfaces as the WErroDuranteCargaDo
                    ' error.
                    sb.Append(String.Format("Equipe: {0}, Paciente: {1}, Evento: {2}{3}", RetDR("equipe"), RetDR("paciente"), BOEventos.Valor2Texto(CType([Enum].Parse(GetType(eEventos), RetDR("evento").ToString), eEventos)), Environment.NewLine))
                End While
                RetDR.Close()
                RetDR = Nothing
            End Using
        Catch ex As System.Exception
            DBControl.FechaDataReader(RetDR)
            Excecao = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("RetornaEquipesEmMissaoVinculadosAoChamado")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not Excecao Is Nothing Then
            Throw Excecao
        End If

        Return sb.ToString()
    End Function



#Region " ConsultaChamadoDT ( para rotinas Ocorrencias ) "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Cria um DataTable com os Chamados encontrados usando o Filtro passado
    ''' </summary>
    ''' <param name="Filtro">Filtro com os dados que serao exibidos</param>
    ''' <param name="Opcoes">Todos os Parâmetros referentes a Banco de Dados </param>
    ''' <param name="MaxReg">Numero máximo de registros a serem exibidos</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function ConsultaChamadoDT(ByVal Filtro As FiltroChamado, _
                                        ByVal Opcoes As BOOpcoes, _
                                        Optional ByVal MaxReg As Integer = 0) As DataTable
        Dim sb As StringBuilder
        Dim Excecao As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim odt As DataTable = New DataTable

        ' Connection handling is delegated to Opcoes: InicializaConnection runs before the query,
        ' ExecutaDataAdapter runs it and returns the table, ExceptionInConsulta turns an error
        ' into the exception to throw, and FinalizaConnection(False) is called after the query
        ' whether it failed or not.
        Opcoes.InicializaConnection(ML.Valor("TabCHAMADOSSingular"), eGenero.Masculino)
        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT	")
                If MaxReg > 0 Then
                    sb.AppendFormat("DISTINCT TOP {0} ", MaxReg.ToString())
                End If
                sb.Append(" P.COD_CHAMADO, ")
                sb.Append("P.HORA_INICIO, ")
                sb.Append("P.SITUACAO, ")
                sb.Append("P.MOTIVO, ")
                sb.Append("ISNULL(S.NOME + ' - ', '') + ISNULL(P.SOLICITANTE, '') AS SOLICITANTE, ")
                sb.Append("P.ENDERECO, ")
                sb.Append("P.NUMERAL, ")
                sb.Append("P.REFERENCIA, ")
                sb.Append("C.NOME AS CIDADE, ")
                sb.Append("B.NOME AS BAIRRO, ")
                sb.Append("P.DESCRICAO, ")
                If Not (Filtro.CodCliente = String.Empty) Or _
                   Not (Filtro.CpfCnpj = String.Empty) Or _
                   Not (Filtro.PacienteNome = String.Empty) Or _
                   Not (Filtro.PacienteSexo = String.Empty) Or _
                   Filtro.PacienteIdade.HasValue Then
                    sb.Append("P2.NOME AS PACIENTE, ")
                    sb.Append("ISNULL(P2.COD_CLIENTE, P2.COD_PACIENTE) AS COD_CLIENTE, ")
                    sb.Append("P2.CPF_CNPJ, ")
                    sb.Append("P2.IDADE, ")
                    sb.Append("P2.SEXO, ")
                End If
                sb.Append("P.TELEFONE ")
                If (Filtro.ClienteIdentificado.HasValue AndAlso Filtro.ClienteIdentificado.Value) Then
                    sb.Append(", TC.NOME AS 'Tipo Cliente' ")
                End If
                sb.Append(",ISNULL(P1.NOME, U.LOGIN) AS NOME ")

                ' Each hospital column is a correlated subquery from the call's destination or
                ' origin place (LOCAIS) to HOSPITAIS; ISNULL turns a place with no hospital, or no
                ' place at all, into ''.
                sb.Append(", ISNULL((SELECT H.NOME FROM HOSPITAIS H WITH (NOLOCK) INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_HOSPITAL = H.COD_HOSPITAL WHERE L.COD_LOCAL = P.COD_DESTINO),'') AS 'Hospital Destino' ")
                sb.Append(", ISNULL((SELECT H.NOME FROM HOSPITAIS H WITH (NOLOCK) INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_HOSPITAL = H.COD_HOSPITAL WHERE L.COD_LOCAL = P.COD_ORIGEM),'') AS 'Hospital Origem' ")
                ' L.COD_BAIRRO is the origin place's code from the LOCAIS join below, NULL when
                ' the call has no origin place. The extra columns come after NOME, so positions 1
                ' to 3 are the same as in CarregaDT.
                sb.Append(", L.COD_BAIRRO ")
                sb.Append("FROM	CHAMADOS P WITH(READPAST) ")
                sb.Append("     INNER JOIN USUARIOS U       ON P.COD_USUARIO = U.COD_USUARIO ")
                sb.Append("     LEFT OUTER JOIN PESSOAS P1       ON U.COD_PESSOA = P1.COD_PESSOA ")
                If Not (Filtro.CodCliente = String.Empty) Or _
                   Not (Filtro.CpfCnpj = String.Empty) Or _
                   Not (Filtro.PacienteNome = String.Empty) Or _
                   Not (Filtro.PacienteSexo = String.Empty) Or _
                   Filtro.PacienteIdade.HasValue Then
                    sb.Append("     INNER JOIN PACIENTES P2     ON P2.COD_CHAMADO = P.COD_CHAMADO ")
                End If
                If (Filtro.ClienteIdentificado.HasValue AndAlso Filtro.ClienteIdentificado.Value) Then
                    sb.Append("     INNER JOIN PACIENTES P3      ON P3.COD_CHAMADO = P.COD_CHAMADO ")
                    sb.Append("     INNER JOIN TIPOS_CLIENTES TC ON TC.COD_TIPO_CL = P3.TIPO_CLIENTE ")
                End If
                sb.Append("     LEFT OUTER JOIN PESSOAS_SERVICOS PS ON P1.COD_PESSOA = PS.COD_PESSOA ")
                sb.Append("     LEFT OUTER JOIN LOCAIS L ON L.COD_LOCAL = P.COD_ORIGEM ")
                sb.Append("     LEFT OUTER JOIN BAIRROS B   ON B.COD_BAIRRO = L.COD_BAIRRO ")
                sb.Append("     LEFT OUTER JOIN CIDADES C   ON B.COD_CIDADE = C.COD_CIDADE ")
                'Filtro.SolicitanteNome =Adaptação para que os historicos de Lígações com campo Solicitante Preenchido sejam também visualizados no ConsultaComunicacao.
                'mas recupere o Nome do Solicitante imputado no Cadastro de Solicitantes
                sb.Append("     LEFT OUTER JOIN SOLICITANTES S WITH(READPAST)   ON P.COD_SOLICITANTE = S.COD_SOLICITANTE ")
                ' As in CarregaDT, the filters follow all joins so their alias tests find L, B, C,
                ' P1, P2, P3 and S. ORDER BY 3,2 then sorts by SITUACAO and HORA_INICIO, or by
                ' COD_CHAMADO descending when OrdemReversa is True.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                'No caso do IVR, verifica se deve retornar os itens na ordem inversa (ou seja, do ultimo para o primeiro)
                If (Not (Filtro.OrdemReversa Is Nothing)) AndAlso (Filtro.OrdemReversa.Value) Then
                    sb.Append("ORDER BY 1 desc ")
                Else
                    sb.Append("ORDER BY 3,2 ")
                End If
                odt = Opcoes.ExecutaDataAdapter(oCmd, sb.ToString)
            End Using
        Catch ex As System.Exception
            Excecao = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        ' Runs after the Try whatever its outcome, so Opcoes can close what InicializaConnection
        ' opened before a stored error is thrown.
        Opcoes.FinalizaConnection(False)

        If Not Excecao Is Nothing Then
            Throw Excecao
        End If

        Return odt
    End Function

#End Region

End Class
