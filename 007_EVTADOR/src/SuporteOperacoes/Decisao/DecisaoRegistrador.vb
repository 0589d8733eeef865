' Registers a decision by running a fixed pipeline of steps against one shared
' RegistroDecisaoDadosTrabalho. The constructor stores that record and builds two step lists.
' RegistraDecisao runs the main list in Ordem order, collects the messages the steps return, and
' stops once any message is not informational. ComplementaDecisao runs the follow-up list to the
' end regardless of its messages. Every step receives the same record object, so anything one step
' changes is visible to the steps after it.
Namespace SuporteOperacoes.Decisao
    Public Class DecisaoRegistrador
        'Etapas
        Dim _etapas As List(Of IEtapaDecisao)
        ''' <summary>
        ''' This is sorted independently of _etapas, so its Ordem values can repeat those of the
        ''' main list.
        ''' </summary>
        Dim _etapasPosteriores As List(Of IEtapaDecisao)
        Dim _registro As RegistroDecisaoDadosTrabalho

        '-------------------------------------------------------------------
        Sub New(ByVal registro As RegistroDecisaoDadosTrabalho)
            _registro = registro
            ' Each instance gets its own step objects, so the step state of one registrador is
            ' separate from any other.
            InicializaEtapas()
        End Sub

        '-------------------------------------------------------------------
        Private Sub InicializaEtapas()
            ' Execution order comes from Ordem, not from list position. The gaps of 10 let a new
            ' step go between two others, for example 45 between 40 and 50, without renumbering.
            _etapas = New List(Of IEtapaDecisao) From {
                New SuporteOperacoes.Decisao.Etapas.EtapaSalvaBoletim With {.Ordem = 10},
                New SuporteOperacoes.Decisao.Etapas.EtapaSalvaPacienteProntuario With {.Ordem = 20},
                New SuporteOperacoes.Decisao.Etapas.EtapaMudancaMotivo With {.Ordem = 30},
                New SuporteOperacoes.Decisao.Etapas.EtapaInverteLocais With {.Ordem = 40},
                New SuporteOperacoes.Decisao.Etapas.EtapaSalvaDestino With {.Ordem = 50},
                New SuporteOperacoes.Decisao.Etapas.EtapaLiberaEquipeSemDespacho With {.Ordem = 60},
                New SuporteOperacoes.Decisao.Etapas.EtapaSalvaDecisao With {.Ordem = 70},
                New SuporteOperacoes.Decisao.Etapas.EtapaIncrementaContadorHospital With {.Ordem = 80},
                New SuporteOperacoes.Decisao.Etapas.EtapaRetornoRealizado With {.Ordem = 90},
                New SuporteOperacoes.Decisao.Etapas.EtapaEfeitosDecisao With {.Ordem = 100},
                New SuporteOperacoes.Decisao.Etapas.EtapaVerificaFimMissao With {.Ordem = 110},
                New SuporteOperacoes.Decisao.Etapas.EtapaEncerramentoChamado With {.Ordem = 120},
                New SuporteOperacoes.Decisao.Etapas.EtapaCriaEventosEquipe With {.Ordem = 130},
                New SuporteOperacoes.Decisao.Etapas.EtapaPacienteAmbulatorial With {.Ordem = 140},
                New SuporteOperacoes.Decisao.Etapas.EtapaAtualizaInfoEquipes With {.Ordem = 150},
                New SuporteOperacoes.Decisao.Etapas.EtapaSalvaCondutas With {.Ordem = 160},
                New SuporteOperacoes.Decisao.Etapas.EtapaSalvaPrescricoes With {.Ordem = 170},
                New SuporteOperacoes.Decisao.Etapas.EtapaAcionaTerceirizada With {.Ordem = 180},
                New SuporteOperacoes.Decisao.Etapas.EtapaObservacaoDespachoRapido With {.Ordem = 190},
                New SuporteOperacoes.Decisao.Etapas.EtapaEncaminhamentoTorvilia With {.Ordem = 200},
                New SuporteOperacoes.Decisao.Etapas.EtapaRegistraAcessos With {.Ordem = 210},
                New SuporteOperacoes.Decisao.Etapas.EtapaAtualizaAndamento With {.Ordem = 220}
            }
            _etapasPosteriores = New List(Of IEtapaDecisao) From {
                New SuporteOperacoes.Decisao.Etapas.DisparaNotificaoPCR With {.Ordem = 10},
                New SuporteOperacoes.Decisao.Etapas.DisparaNotificoesEventos With {.Ordem = 20},
                New SuporteOperacoes.Decisao.Etapas.RemoveSolicitacaoPrioridade With {.Ordem = 30}
            }
        End Sub

        '-------------------------------------------------------------------
        Friend Function RegistraDecisao() As List(Of RegraMensagemValidacao)
            Dim resultado As New List(Of RegraMensagemValidacao)
            ' OrderBy is stable, so steps with equal Ordem would keep their list position.
            For Each etapa As IEtapaDecisao In _etapas.OrderBy(Function(x) x.Ordem)
                Dim mensagens = etapa.Executa(_registro)
                ' A step returns Nothing when it has nothing to report.
                If mensagens IsNot Nothing Then
                    resultado.AddRange(mensagens)
                    'Parar o processamento, se encontrado erro crítico
                    If Not SemMensagemCritica(resultado) Then
                        Exit For
                    End If
                End If
            Next

            Return resultado
        End Function

        '-------------------------------------------------------------------
        Friend Function ComplementaDecisao() As List(Of RegraMensagemValidacao)
            Dim resultado As New List(Of RegraMensagemValidacao)
            ' There is no early exit here. Each follow-up step runs even after an earlier one has
            ' reported a critical message.
            For Each etapa As IEtapaDecisao In _etapasPosteriores.OrderBy(Function(x) x.Ordem)
                Dim mensagens = etapa.Executa(_registro)
                If mensagens IsNot Nothing Then
                    resultado.AddRange(mensagens)
                End If
            Next

            Return resultado
        End Function

        '-------------------------------------------------------------------
        Friend Function SemMensagemCritica(mensagens As List(Of RegraMensagemValidacao)) As Boolean
            ' A message counts as critical when its TipoConfirmacao is anything other than
            ' Informacao. An empty list returns True.
            Return Not mensagens.Exists(Function(x) x.TipoConfirmacao <> eTipoConfirmacao.Informacao)
        End Function
    End Class
End Namespace
