' Applies the state changes that follow from the decision's value. Executa branches on
' registro.Decisao.Decisao to one of four handlers; any other value, such as RegulacaoConcluida or
' MantemRegulacao, changes nothing. Each handler sets the call's or patient's status, saves it and
' reloads it within registro.Transacao, so later steps see stored state. A handler's exception is
' logged and returned under that handler's scope name, and the outer Catch only sees errors raised
' before dispatch. Nothing means success.
Imports System.Collections.Generic
Imports System.Linq
Imports EVTADOR.SuporteOperacoes.Decisao.Etapas
Imports SAPHPBO.Enumeradores

Namespace SuporteOperacoes.Decisao.Etapas
    Public Class EtapaEfeitosDecisao
        Implements IEtapaDecisao

        Public Property Ordem As Integer Implements IEtapaDecisao.Ordem

        Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
            Try
                Dim [decision] As eDecisoes = registro.Decisao.Decisao

                Select Case [decision]
                    Case eDecisoes.IntervencaoNecessariaEPossivel
                        Return RegistraDecisaoIntervencaoNecessariaEPossivel(registro)
                    Case eDecisoes.IntervencaoNecessariaESemMeios
                        Return RegistraDecisaoIntervencaoNecessariaESemMeios(registro)
                    Case eDecisoes.IntervencaoNaoPertinente
                        Return RegistraDecisaoIntervencaoNaoPertinente(registro)
                    Case eDecisoes.SemDadosParaDecidir
                        Return RegistraDecisaoSemDadosParaDecidir(registro)
                End Select

                Return Nothing
            Catch ex As Exception
                Call BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)

                Return New List(Of RegraMensagemValidacao) From {
                    New RegraMensagemValidacao With {.Escopo = "EfeitosDecisao", .Mensagem = ex.Message}
                }
            End Try
        End Function

        ''' <summary>
        ''' Marks a mission in progress. It stamps the chosen local with registro.Agora, reloads
        ''' whichever of Origem or Destino holds that local, then sets the call to Missao and the
        ''' patient to Atendimento.
        ''' </summary>
        Private Shared Function RegistraDecisaoIntervencaoNecessariaEPossivel(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao)
            Try
                Dim oLocalDestino As New BOLocal

                oLocalDestino.Carrega(registro.Decisao.CodLocal, registro.Transacao, Nothing)
                oLocalDestino.Datahora = registro.Agora
                oLocalDestino.Salva(registro.Transacao, False)

                ' A local whose code matches Origem reloads Origem; every other code reloads
                ' Destino.
                If oLocalDestino.CodLocal = registro.Origem.CodLocal Then
                    registro.Origem.Carrega(registro.Origem.CodLocal, registro.Transacao, Nothing)
                Else
                    registro.Destino.Carrega(registro.Destino.CodLocal, registro.Transacao, Nothing)
                End If

                registro.Chamado.Situacao = eSituacaoChamado.Missao
                registro.Paciente.Situacao = eSituacaoPaciente.Atendimento
                ' Each entity is saved and then reloaded, so fields filled on save are visible to
                ' later steps.
                registro.Chamado.Salva(registro.Transacao)
                registro.Chamado.Carrega(registro.Chamado.CodChamado, registro.Transacao, Nothing)
                registro.Paciente.Salva(registro.Transacao)
                registro.Paciente.Carrega(registro.Paciente.CodPaciente, registro.Transacao)
            Catch ex As Exception
                Call BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)

                Return New List(Of RegraMensagemValidacao) From {
                    New RegraMensagemValidacao With {.Escopo = "IntervencaoNecessariaEPossivel", .Mensagem = ex.Message}
                }
            End Try

            Return Nothing
        End Function

        Private Shared Function RegistraDecisaoIntervencaoNecessariaESemMeios(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao)
            Try
                ' Transport calls are checked against their own limit parameter, and all other
                ' calls use the no-resources limit.
                Dim parametro As eParametros = IIf(registro.Chamado.Motivo = eMotivo.Transporte, eParametros.LimiteF7Transporte, eParametros.LimiteDecisaoSemRecursos)
                ' The +1 counts the decision being registered along with this patient's earlier
                ' no-means decisions.
                Dim decisoesSemMeios As Integer = registro.Decisoes.Where(Function(x) x.CodPaciente = registro.Paciente.CodPaciente AndAlso x.Decisao = eDecisoes.IntervencaoNecessariaESemMeios).Count + 1

                ' If the parameter is missing, the limit is 1, so the first decision already
                ' finalizes the patient. With a limit of 3, counts 1 and 2 leave the call
                ' Aguardando and count 3 finalizes the patient.
                If decisoesSemMeios < If(BOParametro.ExtraiValorInt(parametro, Nothing, Nothing), 1) Then
                    registro.Chamado.Situacao = eSituacaoChamado.Aguardando
                    registro.Chamado.Salva(registro.Transacao)
                    registro.Chamado.Carrega(registro.Chamado.CodChamado, registro.Transacao, Nothing)
                Else
                    registro.Paciente.Situacao = eSituacaoPaciente.Finalizado
                    registro.Paciente.Salva(registro.Transacao)
                    registro.Paciente.Carrega(registro.Paciente.CodPaciente, registro.Transacao)
                End If
            Catch ex As Exception
                Call BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)

                Return New List(Of RegraMensagemValidacao) From {
                    New RegraMensagemValidacao With {.Escopo = "IntervencaoNecessariaESemMeios", .Mensagem = ex.Message}
                }
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Finalizes the patient only; the call is closed later by EtapaEncerramentoChamado, which
        ''' checks for Finalizado.
        ''' </summary>
        Private Shared Function RegistraDecisaoIntervencaoNaoPertinente(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao)
            Try
                registro.Paciente.Situacao = eSituacaoPaciente.Finalizado
                registro.Paciente.Salva(registro.Transacao)
                registro.Paciente.Carrega(registro.Paciente.CodPaciente, registro.Transacao)
            Catch ex As Exception
                Call BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)

                Return New List(Of RegraMensagemValidacao) From {
                    New RegraMensagemValidacao With {.Escopo = "IntervencaoNaoPertinente", .Mensagem = ex.Message}
                }
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Handled the same way as a non-pertinent intervention: the patient is finalized and the
        ''' call is left for the closing step.
        ''' </summary>
        Private Shared Function RegistraDecisaoSemDadosParaDecidir(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao)
            Try
                registro.Paciente.Situacao = eSituacaoPaciente.Finalizado
                registro.Paciente.Salva(registro.Transacao)
                registro.Paciente.Carrega(registro.Paciente.CodPaciente, registro.Transacao)
            Catch ex As Exception
                Call BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)

                Return New List(Of RegraMensagemValidacao) From {
                    New RegraMensagemValidacao With {.Escopo = "SemDadosParaDecidir", .Mensagem = ex.Message}
                }
            End Try

            Return Nothing
        End Function
    End Class
End Namespace
