' Gathers the data needed to record one decision about a patient and answers questions about it by
' comparing it with the other decisions of the same call. The constructor copies the request data
' and the injected collaborators. Inicializa then loads the patient, call, origin, team and local
' incident, all through the caller's Transacao. The comparison methods read the call's other
' decisions through Decisoes. Call order matters: Decisoes needs Chamado and EhApoio needs
' IncidenteLocal, so both only work after Inicializa has succeeded. Several results are cached in
' Static locals, which VB keeps per instance, so each object reflects the database as it was on
' first access.
Imports EVTADOR.SuporteOperacoes.DAO
Namespace SuporteOperacoes.Decisao
    Public Class RegistroDecisaoDadosTrabalho
#Region "Propriedades Públicas da classe"
        Public ReadOnly Property Decisao As BODecisao
            Get
                Return _Decisao
            End Get
        End Property

        ''' <summary>
        ''' The only property with a public setter. EhDestinoDiferente reads it, and when it is
        ''' Nothing that check returns False.
        ''' </summary>
        Public Property Destino As BOLocal

        Public ReadOnly Property MotivoChamado As Nullable(Of eMotivo)

        Public ReadOnly Property Pactuacao As RedeAssistencial.Modelo.Pactuacao.V1.PactuacaoDetalhe

        Public ReadOnly Property Estacao As String

        ''' <summary>
        ''' Declared without a type, so it is Object. It is passed unchanged to every Carrega call
        ''' and to the Decisoes query, so every read here joins the caller's transaction.
        ''' </summary>
        Public ReadOnly Property Transacao

        Public ReadOnly Property Condutas As List(Of Integer)

        Public ReadOnly Property Prescricoes As List(Of PrescricaoProcedimentoDescritor)

        ''' <summary>
        ''' Keyed by confirmation type. Item1 is the answer that RespostaConfirmacao returns; Item2
        ''' is not read in this class.
        ''' </summary>
        Public ReadOnly Property Confirmacoes As Dictionary(Of eConfirmacoesDecisao, Tuple(Of Boolean, String))

        ''' <summary>
        ''' A public read-only field rather than a property, assigned once in the constructor.
        ''' </summary>
        Public ReadOnly CodEventoSelecao As Integer?

        ''' <summary>
        ''' Starts as an empty list and is not filled by the constructor.
        ''' </summary>
        Public ReadOnly Property Acessos As New List(Of BOAcesso)
        Public ReadOnly Property OperacoesTerceirizadas As IOperacoesTerceirizadas
        Public ReadOnly Property PCRNotificador As PCR.IPCRNotificador
        Public ReadOnly Property BoletimControlador As IBoletimControlador
        Public ReadOnly Property ProntuarioControlador As IProntuarioControlador
        Public ReadOnly Property Solicitante As ISolicitanteEventos

        Private _fabricaEventos As BOEvento.FabricaDeEventos
        ''' <summary>
        ''' Created on first read; later reads return that same instance.
        ''' </summary>
        Public ReadOnly Property FabricaEventos As BOEvento.FabricaDeEventos
            Get
                If _fabricaEventos Is Nothing Then
                    _fabricaEventos = New BOEvento.FabricaDeEventos
                End If
                Return _fabricaEventos
            End Get
        End Property

        ''' <summary>
        ''' IncidenteLocal, Origem, Chamado, Paciente and Equipe stay Nothing until Inicializa (or a
        ''' direct call to CarregaEquipe) fills them.
        ''' </summary>
        Public ReadOnly Property IncidenteLocal As BOIncidenteLocal
        Public ReadOnly Property Origem As BOLocal

        Public ReadOnly Property Chamado As BOChamado
        Public ReadOnly Property Paciente As BOPaciente
        Public ReadOnly Property Equipe As BOEquipe
        ''' <summary>
        ''' Captured once at construction, so every check on this object uses the same timestamp.
        ''' </summary>
        Public ReadOnly Property Agora As Date

        Public ReadOnly Property Decisoes As List(Of BODecisao)
            Get
                ' The Static local lives once per object. The list is queried on first read and
                ' then reused, so decisions written later are not seen by this instance.
                Static listaDecisoes As List(Of BODecisao) = Nothing
                If listaDecisoes Is Nothing Then
                    ' Dereferences Chamado, so this must run after Inicializa has loaded the call.
                    ' The query targets the Producao database inside Transacao.
                    listaDecisoes = BODecisao.CarregaArray(New FiltroDecisao With {.CodChamado = Chamado.CodChamado}, 0, Transacao, eDatabases.Producao).ToList
                    If Decisao.CodDecisao.HasValue Then
                        ' Drops the decision being recorded so that the list holds only the other
                        ' decisions. For example, a call with decisions 7, 8 and 9 and a current
                        ' code of 9 leaves 7 and 8. A new decision with no code removes nothing.
                        listaDecisoes.RemoveAll(Function(x) x.CodDecisao = Decisao.CodDecisao)
                    End If
                End If
                Return listaDecisoes
            End Get
        End Property

#End Region
#Region "Propriedades privadas da classe"
        Private _Decisao As BODecisao
#End Region
#Region "Construtor"
        Public Sub New(dados As RegistroDecisaoDados, dependencias As BODecisao.InjetorDependencias, transacao As Object)
            _Decisao = dados.Decisao
            _MotivoChamado = dados.MotivoChamado
            Destino = dados.Destino
            _Transacao = transacao
            _Confirmacoes = dados.Confirmacoes
            _Condutas = dados.Condutas
            CodEventoSelecao = dados.CodEventoSelecao
            _Prescricoes = dados.Prescricoes
            _Pactuacao = dados.Pactuacao
            _Agora = BOMisc.DataHoraAtual
            _Estacao = dados.Estacao
            _PCRNotificador = dependencias.PCRNotificador
            _BoletimControlador = dependencias.BoletimControlador
            _ProntuarioControlador = dependencias.ProntuarioControlador
            _Solicitante = dependencias.Solicitante
            _OperacoesTerceirizadas = dependencias.OperacoesTerceirizadas
        End Sub

        ''' <summary>
        ''' Loads in dependency order: the call needs Paciente.CodChamado and the origin needs
        ''' Chamado.CodOrigem. The returned message comes from the first load that fails, and a
        ''' failure there stops the remaining loads.
        ''' </summary>
        Public Function Inicializa() As RegraMensagemValidacao
            Dim retorno As RegraMensagemValidacao

            ' PACIENTE
            retorno = CarregaPaciente()
            If retorno Is Nothing Then
                ' CHAMADO
                retorno = CarregaChamado()
            End If
            If retorno Is Nothing Then
                ' ORIGEM
                retorno = CarregaOrigem()
            End If
            If retorno Is Nothing Then
                ' EQUIPE
                retorno = CarregaEquipe()
            End If
            If retorno Is Nothing Then
                ' INCIDENTE LOCAL
                retorno = CarregaIncidenteLocal()
            End If
            Return retorno

        End Function

        Public Function RespostaConfirmacao(confirmacao As eConfirmacoesDecisao) As Nullable(Of Boolean)
            ' Returns Item1 when the key exists. It returns Nothing when the dictionary is Nothing
            ' or the key is absent, so callers can tell "not answered" apart from "answered
            ' False".
            Return If(Confirmacoes?.ContainsKey(confirmacao), CType(Confirmacoes(confirmacao).Item1, Boolean?), Nothing)
        End Function

        Public Function Respondido(confirmacao As eConfirmacoesDecisao) As Boolean
            ' True only when the dictionary exists and holds the key; the answer value itself is
            ' ignored.
            Return If(Confirmacoes?.ContainsKey(confirmacao), True, False)
        End Function

        Public Function EhDespacho() As Boolean
            Dim retorno As Nullable(Of Boolean)
            retorno = Decisao.Decisao = SAPHPBO.Enumeradores.eDecisoes.Despacho

            ' A decision counts as a dispatch either directly as Despacho or as an Apoio that
            ' EhApoio accepts.
            If retorno Then Return True
            If EhApoio() Then Return True

            Return retorno
        End Function

        Public Function EhApoio() As Boolean
            Dim apoio As Nullable(Of Boolean) = (Decisao.Decisao = SAPHPBO.Enumeradores.eDecisoes.Apoio)

            ' Só é tratado como apoio se houver incidente local
            apoio = apoio AndAlso Decisao.CodIncidenteLocal.HasValue

            ' Caso seja deslocamento-paciente e apoio é verdadeiro
            Dim incidenteEhDesloca As Nullable(Of Boolean)

            ' IncidenteLocal must already be loaded by Inicializa. When apoio is False, AndAlso
            ' skips the right side, so the incident is not read.
            incidenteEhDesloca = apoio AndAlso IncidenteLocal.TipoConduta = eIncidenteLocais.DeslocamentoPaciente
            Return incidenteEhDesloca
        End Function

        Public Function EhEquipeDiferente() As Boolean
            ' Picks the most recent other decision for the same team by Datahora. Decisions
            ' without a team never match.
            Dim decisaoAnteriorEquipe As BODecisao = Decisoes.Where(Function(x) If(x.CodEquipe.HasValue, x.CodEquipe = Decisao.CodEquipe, False)).OrderByDescending(Function(x) (x.Datahora)).FirstOrDefault
            Dim origemAnteriorEhIncidente As Nullable(Of Boolean) = decisaoAnteriorEquipe?.CodIncidenteLocal.HasValue

            ' If the team's last decision pointed at a local incident of type
            ' DeslocamentoPaciente, it counts as a different team (support to a patient transfer),
            ' whatever the remaining checks would say.
            If origemAnteriorEhIncidente Then
                ' Apoio ao Deslocamento
                Dim tipoCondutaIncidente As Nullable(Of Integer) = decisaoAnteriorEquipe?.IncidenteLocal?.TipoConduta
                If tipoCondutaIncidente = eIncidenteLocais.DeslocamentoPaciente AndAlso origemAnteriorEhIncidente Then
                    ' apoio 
                    Return True
                End If
            End If

            ' Não existe decisão para a mesma equipe
            If Not Decisoes.Exists(Function(x) If(x.CodEquipe.HasValue, x.CodEquipe = Decisao.CodEquipe, False)) Then
                ' Não é evento de missão
                If Not BOEventos.EhEventoDeMissao(Equipe.Evento.Evento) Then
                    ' For example, when no other decision of the call uses this team's code and
                    ' the team's event is not a mission event, the result is True.
                    Return True
                End If
            End If
            ' Otherwise False: the team already appears in another decision of the call, or its
            ' event is a mission event.
            Return False
        End Function

        Public Function DecisaoAnteriorPaciente() As BODecisao
            ' jaCalculado is per instance and is set even when nothing is found, so the lookup
            ' runs once. A later change to Decisao.CodEquipe is not picked up.
            Static jaCalculado As Boolean = False
            Static decisaoPaciente As BODecisao = Nothing

            If Not jaCalculado Then
                If _Decisao.CodEquipe.HasValue Then
                    ' Filters by patient only, not by team. It skips TrasnferidoApoioRegulacao
                    ' decisions and takes the latest by Datahora.
                    decisaoPaciente = Decisoes.Where(Function(x) x.CodPaciente = Decisao.CodPaciente AndAlso x.Decisao <> SAPHPBO.Enumeradores.eDecisoes.TrasnferidoApoioRegulacao).OrderByDescending(Function(x) x.Datahora).FirstOrDefault
                End If

                jaCalculado = True
            End If

            Return decisaoPaciente
        End Function

        Public Function DecisaoTipo2Anterior() As BODecisao
            Static jaCalculado As Boolean = False
            Static decisaoTipo2 As BODecisao = Nothing

            If Not jaCalculado Then
                If _Decisao.CodEquipe.HasValue Then
                    ' Latest decision of type Segunda for the same patient and the same team.
                    ' EhDestinoDiferente compares against this result.
                    decisaoTipo2 = Decisoes _
                        .Where(Function(x) x.CodPaciente = Decisao.CodPaciente AndAlso
                                    x.CodEquipe.HasValue AndAlso
                                    x.CodEquipe = Decisao.CodEquipe AndAlso
                                    x.TipoDecisao = eTipoDecisao.Segunda).OrderByDescending(Function(x) x.Datahora).FirstOrDefault
                End If

                jaCalculado = True
            End If

            Return decisaoTipo2
        End Function

        Public Function DecisaoAnterior() As BODecisao
            ' Unlike the two methods above, there is no computed flag. The lookup repeats on every
            ' call while the decision has a team. Without a team, the call returns whatever the
            ' previous call stored, which is Nothing on the first call.
            Static decisaoAnteriorEncontrada As BODecisao = Nothing
            If _Decisao.CodEquipe.HasValue Then
                ' Same patient and same team, any decision type, latest by Datahora.
                decisaoAnteriorEncontrada = Decisoes.Where(Function(x) x.CodPaciente = Decisao.CodPaciente AndAlso x.CodEquipe.HasValue AndAlso x.CodEquipe = Decisao.CodEquipe).OrderByDescending(Function(x) x.Datahora).FirstOrDefault
            End If

            Return decisaoAnteriorEncontrada
        End Function

        Public Function EhDestinoDiferente() As Boolean

            Dim ehTransferencia As Nullable(Of Boolean) = Decisao.TipoDecisao = eTipoDecisao.Segunda
            ' Only second-type decisions that have a destination are compared; every other case
            ' returns False.
            If ehTransferencia AndAlso (Not Destino Is Nothing) Then
                Dim decisaoAnteriorTipo2 As BODecisao = DecisaoTipo2Anterior()

                ' A first second-type decision for this patient and team has nothing to differ
                ' from, so it yields False.
                If Not decisaoAnteriorTipo2 Is Nothing Then
                    ' A change of hospital alone is enough to return True.
                    If BOMisc.Mudou(decisaoAnteriorTipo2.CodHospitalDestino, Decisao.CodHospitalDestino) Then
                        ' Destino com codHospital diferente
                        Return True
                    Else
                        '  Novo ou Local ou Endereço diferente
                        If BOMisc.Mudou(decisaoAnteriorTipo2.CodLocal, Destino.CodLocal) Then
                            ' Address fields are compared only when CodLocal changed, as judged by
                            ' BOMisc.Mudou. For example, a previous CodLocal of 10 and a new one
                            ' of 12 with the same bairro, street and number gives False.
                            If BOMisc.Mudou(decisaoAnteriorTipo2.Local.CodBairro, Destino.CodBairro) Then
                                Return True
                            End If
                            If BOMisc.Mudou(decisaoAnteriorTipo2.Local.Endereco, Destino.Endereco) Then
                                Return True
                            End If
                            If BOMisc.Mudou(decisaoAnteriorTipo2.Local.Numeral, Destino.Numeral) Then
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
            Return False
        End Function

        Public Function CarregaEquipe() As RegraMensagemValidacao
            ' Public, unlike the other loaders. A decision without a team clears Equipe and
            ' returns Nothing, which is not an error.
            If Decisao.CodEquipe.HasValue Then
                _equipe = New BOEquipe
                Try
                    ' A record that is not found and an exception produce different messages under
                    ' the same Escopo.
                    If Not _equipe.Carrega(Decisao.CodEquipe, Transacao) Then
                        Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodEquipe", .Mensagem = "Equipe da decisão não encontrada!"}
                    End If
                Catch ex As Exception
                    ' On an exception the reference is cleared, so Equipe is not left holding a
                    ' partly loaded object.
                    _equipe = Nothing
                    Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodEquipe", .Mensagem = "Problema ao recuperar as informações da equipe!"}
                End Try
            Else
                _equipe = Nothing
            End If
            Return Nothing
        End Function
        Private Function CarregaIncidenteLocal() As RegraMensagemValidacao
            Try
                ' A decision without an incident code leaves IncidenteLocal as it was and returns
                ' no error.
                If Decisao.CodIncidenteLocal.HasValue Then
                    _incidenteLocal = New BOIncidenteLocal
                    If Not _incidenteLocal.Carrega(Decisao.CodIncidenteLocal, Transacao) Then
                        Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodIncidenteLocal", .Mensagem = "Incidente local não encontrado!"}
                    End If
                End If
            Catch ex As Exception
                _incidenteLocal = Nothing
                Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodIncidenteLocal", .Mensagem = "Problema ao recuperar as informações do incidente local!"}
            End Try
            Return Nothing
        End Function

        Private Function CarregaOrigem() As RegraMensagemValidacao
            Try
                _origem = New BOLocal
                ' Escopo names the path of the value that led to the failed load, so the caller
                ' can tie the message to that field.
                If Not _origem.Carrega(Chamado.CodOrigem, Transacao) Then
                    Return New RegraMensagemValidacao With {.Escopo = "Decisao.Paciente.Chamado.CodOrigem", .Mensagem = "Origem do chamado não encontrada!"}
                End If
            Catch ex As Exception
                _origem = Nothing
                Return New RegraMensagemValidacao With {.Escopo = "Decisao.Paciente.Chamado.CodOrigem", .Mensagem = "Problema ao recuperar as informações da origem do chamado!"}
            End Try
            Return Nothing
        End Function

        Private Function CarregaChamado() As RegraMensagemValidacao
            Try
                _chamado = New BOChamado
                If Not _chamado.Carrega(Paciente.CodChamado, Transacao) Then
                    Return New RegraMensagemValidacao With {.Escopo = "Decisao.Paciente.CodChamado", .Mensagem = "Chamado da decisão não encontrado!"}
                End If
            Catch ex As Exception
                _chamado = Nothing
                Return New RegraMensagemValidacao With {.Escopo = "Decisao.Paciente.CodChamado", .Mensagem = "Problema ao recuperar as informações do chamado!"}
            End Try
            Return Nothing
        End Function

        Private Function CarregaPaciente() As RegraMensagemValidacao
            _paciente = New BOPaciente
            Try
                If Not _paciente.Carrega(Decisao.CodPaciente, Transacao) Then
                    Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodPaciente", .Mensagem = "Paciente da decisão não encontrado!"}
                End If
            Catch ex As Exception
                _paciente = Nothing
                Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodPaciente", .Mensagem = "Problema ao recuperar as informações do paciente!"}
            End Try
            Return Nothing
        End Function
#End Region
    End Class
End Namespace
