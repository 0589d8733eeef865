' Runs a patient-referral search against the network service and turns each returned referral into
' display rows: one for the establishment itself and one for each entry door. A row is kept only
' when its CNES is found in the CNES API and its CNES and door pair maps to an active hospital.
' Establishment and hospital lookups are cached in dictionaries for the life of the instance,
' misses included, so a missing one is logged and recorded as an incident once per instance.
' ResultadoExibicao holds the rows after Pesquisa, sorted by distance and then by capacity time.
Namespace Torvilia
Public Class PesquisaReferencias

    ''' <summary>
    ''' This is Nothing until Pesquisa runs, and each call replaces it.
    ''' </summary>
    Public ReadOnly Property ResultadoExibicao As LinhaExibicao()
        Get
            Return _resultadoExibicao
        End Get
    End Property

    Private operacoesRede As RedeAssistencial.Operacoes.V1.OperacoesReferencia
    Private operacoesCnes As Cnes.Operacoes.V1.Operacoes

    Private _resultadoExibicao As LinhaExibicao()
    Private ResultadoRede As RedeAssistencial.Modelo.Referencia.V1.ResultadoReferenciaPacienteVO
    ''' <summary>
    ''' The key is the CNES code. A stored Nothing means the API reported the establishment as not
    ''' found.
    ''' </summary>
    Private Estabelecimentos As New Dictionary(Of String, Cnes.Modelo.V1.EstabelecimentoSaude)
    ''' <summary>
    ''' The key is the CNES and door pair, with Nothing as the door for the establishment itself. A
    ''' stored Nothing means there is no active associated hospital.
    ''' </summary>
    Private Hospitais As New Dictionary(Of Tuple(Of String, Guid?), BOHospital)

    Public Sub New()
        operacoesRede = TorviliaManager.CriaOperacoesReferencia()
        operacoesCnes = TorviliaManager.CriaOperacoesCnes()
    End Sub

    Public Sub Pesquisa(opcoes As RedeAssistencial.Modelo.Referencia.V1.OpcoesPesquisaReferenciaPaciente)
        ResultadoRede = operacoesRede.PesquisaReferenciaPaciente(opcoes)
        Dim linhas As New List(Of Torvilia.LinhaExibicao)
        ' When there are no referrals, the result is an empty array, not Nothing.
        If Not ResultadoRede.Referencias Is Nothing Then
            For Each ref In ResultadoRede.Referencias
                ' When the establishment is Nothing, the whole referral is skipped, including all
                ' of its doors.
                Dim es = Estabelecimento(ref.PactuacaoDetalhe.Cnes)
                If es IsNot Nothing Then
                    ' A row with no door is added only when the CNES itself maps to an active
                    ' hospital. The doors are checked independently of that.
                    Dim hos = Hospital(ref.PactuacaoDetalhe.Cnes, Nothing)
                    If Not hos Is Nothing Then
                        linhas.Add(New LinhaExibicao(ref, Nothing, es, hos))
                    End If
                    ' Each door is looked up under its own key, so a door can produce a row even
                    ' when the establishment row was dropped.
                    For Each p In ref.PortasEntrada
                        hos = Hospital(ref.PactuacaoDetalhe.Cnes, p.Id)
                        If Not hos Is Nothing Then
                            linhas.Add(New LinhaExibicao(ref, p, es, hos))
                        End If
                    Next
                End If
            Next
        End If

        ' A missing distance counts as 9999, so distances 5, Nothing and 20 sort as 5, 20,
        ' Nothing. Within one distance, rows with no capacity time come first, because the default
        ' comparer puts Nothing before any value.
        _resultadoExibicao = linhas.OrderBy(Function(x) x.Distancia.GetValueOrDefault(9999)).ThenBy(Function(x) x.HorarioCapacidade).ToArray
    End Sub

    ''' <summary>
    ''' This is the default property, so the instance can be indexed with a CNES directly. A Nothing
    ''' CNES fails at the dictionary lookup.
    ''' </summary>
    Default Public ReadOnly Property Estabelecimento(cnes As String) As Cnes.Modelo.V1.EstabelecimentoSaude
        Get
            Dim es As Cnes.Modelo.V1.EstabelecimentoSaude = Nothing
            If Not Estabelecimentos.ContainsKey(cnes) Then
                Try
                    es = operacoesCnes.CarregaEstabelecimentoSaude(cnes)
                    Estabelecimentos(cnes) = es
                Catch ex As Exception
                    ' Nested AggregateExceptions are unwrapped down to the innermost cause before
                    ' it is tested.
                    While TypeOf ex Is AggregateException AndAlso ex.InnerException IsNot Nothing
                        ex = ex.InnerException
                    End While
                    ' A miss is accepted only for an HttpRequestException whose message is "Not
                    ' Found" and whose inner message contains the marker. Every other failure is
                    ' rethrown and not cached, so a later call retries it.
                    If TypeOf ex Is System.Net.Http.HttpRequestException AndAlso ex.Message = "Not Found" Then
                        ' When there is no inner exception, the null-conditional gives Nothing,
                        ' which If treats as False, so the exception is rethrown.
                        If ex.InnerException?.Message.Contains("EstabelecimentoSaudeNaoEncontrado") Then
                            EventMsg($"Estabelecimento de Saúde com CNES '{cnes}' pactuado não encontrado na API do CNES",
                                     EventLogEntryType.Error, eEventID.TORVILIAPesquisaReferencias)
                            BOTorviliaIncidente.RegistraIncidente(BOTorviliaIncidente.eTipoIncidente.CnesInexistentePacutado, cnes, "")
                            Estabelecimentos(cnes) = Nothing
                            ' Exit Try skips the rethrow, and the cached Nothing is returned.
                            Exit Try
                        End If
                    End If

                    ' This rethrows the exception that was originally caught, not the unwrapped
                    ' inner one.
                    Throw
                End Try
            Else
                es = Estabelecimentos(cnes)
            End If
            Return es
        End Get
    End Property

    ''' <summary>
    ''' The cache key is a Tuple, which compares by value, so the same CNES and door pair hits the
    ''' same entry.
    ''' </summary>
    Public ReadOnly Property Hospital(cnes As String, idPortaEntrada As Guid?) As BOHospital
        Get
            Dim hos As BOHospital = Nothing
            Try
                Dim chave = New Tuple(Of String, Guid?)(cnes, idPortaEntrada)
                If Not Hospitais.ContainsKey(chave) Then
                    Dim torviliaEs = New BOTorviliaES
                    ' A mapping that is not found leaves hos as Nothing. When a mapping is found,
                    ' CodHospital is expected to hold a value.
                    If torviliaEs.CarregaAK2(cnes, idPortaEntrada, Nothing) Then
                        hos = New BOHospital
                        hos.Carrega(torviliaEs.CodHospital.Value, Nothing)
                        ' An inactive hospital, or one whose Ativo is Nothing, is treated like a
                        ' missing mapping.
                        If Not hos.Ativo.GetValueOrDefault(False) Then hos = Nothing
                    End If
                    If hos Is Nothing Then
                        If idPortaEntrada.HasValue Then
                            EventMsg($"Estabelecimento de Saúde (CNES '{cnes}' e porta '{idPortaEntrada.Value.ToString}') pactuado não está associado a um hospital do SAPH",
                                     EventLogEntryType.Error, eEventID.TORVILIAPesquisaReferencias)
                            ' The incident reference is the CNES and the door id joined by a
                            ' hyphen, so each door is recorded apart from its establishment.
                            BOTorviliaIncidente.RegistraIncidente(BOTorviliaIncidente.eTipoIncidente.CnesNaoAssociado, $"{cnes}-{idPortaEntrada.Value.ToString}", "")
                        Else
                            EventMsg($"Estabelecimento de Saúde (CNES '{cnes}') pactuado não está associado a um hospital do SAPH",
                                     EventLogEntryType.Error, eEventID.TORVILIAPesquisaReferencias)
                            BOTorviliaIncidente.RegistraIncidente(BOTorviliaIncidente.eTipoIncidente.CnesNaoAssociado, cnes, "")
                        End If
                    End If
                    ' Misses are cached as Nothing, so the logging and incident above run only
                    ' once per key.
                    Hospitais(chave) = hos
                Else
                    hos = Hospitais(chave)
                End If
            Catch ex As Exception
                ' Any failure, including the logging or incident calls, is wrapped with the
                ' original as the inner exception and is not cached.
                Throw New ApplicationException("Erro ao buscar o hospital associado ao estabelecimento de saúde.", ex)
            End Try
            Return hos
        End Get
    End Property

End Class
End Namespace
