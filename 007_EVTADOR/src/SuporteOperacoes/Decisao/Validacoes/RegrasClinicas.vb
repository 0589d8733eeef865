' Validates a decision record through rule classes that share one shape. AplicaRegra stores the
' working data in _dados and runs the class's checks in a fixed order. It stops at the first check
' that returns a message and wraps that message in a one-item list, or returns Nothing when every
' check passes. Checks compare nullable fields with lifted comparisons, so a missing decision,
' decision type or call reason usually lets a check pass. RegrasDiagnostico first picks which
' diagnosis code is expected and then checks for it.
Imports SAPHPBO.Enumeradores
Imports TeldeRex

Namespace SuporteOperacoes.Decisao.Validacoes
Partial Public Class RegrasPrescricoes
    Implements IRegraValidacaoDecisao

    Private _dados As RegistroDecisaoDadosTrabalho

    Public Property Ordem As Integer Implements IRegraValidacaoDecisao.Ordem

    ''' <summary>
    ''' Only AvaliaViabilidade runs here, and its message, if any, is the whole result.
    ''' </summary>
    Public Function AplicaRegra(dados As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoDecisao.AplicaRegra
        Dim result As List(Of RegraMensagemValidacao)
        Dim retorno As RegraMensagemValidacao

        _dados = dados

        retorno = AvaliaViabilidade()

        If Not retorno Is Nothing Then
            result = New List(Of RegraMensagemValidacao) From {retorno}
        Else
            result = Nothing
        End If

        Return result

    End Function

End Class

''' <summary>
''' Checks the local incident code in three steps: whether it is allowed, whether it is required,
''' and whether saving should ask to cancel a mission. The first message found is returned.
''' </summary>
Public Class RegrasIncidenteLocal
    Implements IRegraValidacaoDecisao

    Private _dados As RegistroDecisaoDadosTrabalho

    Public Property Ordem As Integer Implements IRegraValidacaoDecisao.Ordem

    Public Function AplicaRegra(dados As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoDecisao.AplicaRegra
        Dim result As List(Of RegraMensagemValidacao)
        Dim retorno As RegraMensagemValidacao

        _dados = dados

        retorno = AvaliaPertinencia()

        ' Each later step runs only when the earlier ones returned Nothing, so at most one message
        ' comes back.
        If retorno Is Nothing Then
            retorno = AvaliaObrigatoriedade()
        End If

        If retorno Is Nothing Then
            retorno = AvaliaCancelamento()
        End If

        If Not retorno Is Nothing Then
            result = New List(Of RegraMensagemValidacao) From {retorno}
        Else
            result = Nothing
        End If

        Return result

    End Function

    Private Function AvaliaPertinencia() As RegraMensagemValidacao
        Dim result As RegraMensagemValidacao
        Dim invalido As Boolean?

        'Tipo de decisao
        invalido = _dados.Decisao.TipoDecisao = eTipoDecisao.Primeira

        ' A first decision that carries a local incident code gets a message, and other types
        ' pass. A Nothing type makes invalido Nothing, which the inner test excludes, so it passes
        ' too.
        If (invalido Is Nothing OrElse invalido) Then
            If _dados.Decisao.CodIncidenteLocal IsNot Nothing AndAlso invalido IsNot Nothing Then 'Valido=False
                result = New RegraMensagemValidacao With {
                    .Escopo = "Decisao.CodIncidenteLocal",
                    .Mensagem = "Tipo de decisão não permite incidente local!"
                }
            End If
        End If

        Return result
    End Function

    Private Function AvaliaObrigatoriedade() As RegraMensagemValidacao
        Dim result As RegraMensagemValidacao
        Dim inconsistente, ehSocorro, ehPermanecerParado As Boolean?

        ' The local incident is required when the type is Solicitar and the decision is
        ' PermanecerParado.
        ehSocorro = _dados.Decisao.TipoDecisao = eTipoDecisao.Primeira
        ehPermanecerParado = _dados.Decisao.Decisao = eDecisoes.PermanecerParado

        ' Nullable AndAlso is True only when both flags are True. False on either side gives
        ' False, and otherwise the result is Nothing, which the inner test lets through without a
        ' message.
        inconsistente = ehSocorro AndAlso ehPermanecerParado

        If (inconsistente Is Nothing OrElse inconsistente) Then
            If _dados.Decisao.CodIncidenteLocal Is Nothing AndAlso inconsistente IsNot Nothing Then '=True
                result = New RegraMensagemValidacao With {
                    .Escopo = "Decisao.CodIncidenteLocal",
                    .Mensagem = ML.Valor("frmChDecisao.msg.022")
                }
            End If
        End If

        Return result
    End Function

    Private Function AvaliaCancelamento() As RegraMensagemValidacao
        Dim ehSocorro, temLOcalDeIncidente, baseDeConduta, naoLiberado, foiEnviado As Boolean?
        Dim result As RegraMensagemValidacao

        ' This step runs only while _dados.Respondido reports the CancelamentoDeMissao
        ' confirmation as unanswered; once it is answered, the step returns Nothing.
        If Not _dados.Respondido(eConfirmacoesDecisao.CancelamentoDeMissao) Then
            ' Each step below is combined with AndAlso on the previous one, so a False step skips
            ' the reads on its right of IncidenteLocal, Paciente and Equipe.
            ehSocorro = _dados.Decisao.TipoDecisao = eTipoDecisao.Primeira
            'Se existir local de incidente cadastrado
            temLOcalDeIncidente = ehSocorro AndAlso _dados.Decisao.CodIncidenteLocal IsNot Nothing
            'Se a conduta do local de incidente for de Base
            baseDeConduta = temLOcalDeIncidente AndAlso _dados.IncidenteLocal.TipoConduta = eIncidenteLocais.Base
            'Se o status do paciente não for Liberado
            naoLiberado = baseDeConduta AndAlso _dados.Paciente.Situacao <> eSituacaoPaciente.Liberado
            'Se foi designada equipe e se equipe for ambulancia
            foiEnviado = naoLiberado AndAlso Not (_dados.Decisao.CodEquipe IsNot Nothing AndAlso _dados.Equipe.TipoEquipe.Ambulatorial.GetValueOrDefault(False))

            ' foiEnviado is True when every earlier flag held and there is either no CodEquipe or
            ' a team whose Ambulatorial is not True, where a missing value counts as False. If
            ' treats a Nothing flag as False. For example, a first decision with a Base-conduct
            ' local incident, a patient not Liberado and no team raises the confirmation.
            If foiEnviado Then
                ' Unlike the field messages, this one carries a confirmation code and the
                ' Cancelavel type under the general "Validacao" scope. It therefore asks the user
                ' to confirm rather than naming a field.
                result = New RegraMensagemValidacao() With {
                    .Escopo = "Validacao",
                    .CodigoConfirmacao = eConfirmacoesDecisao.CancelamentoDeMissao,
                    .TipoConfirmacao = eTipoConfirmacao.Cancelavel,
                    .Mensagem = ML.Valor("frmChDecisao.msg.012")
                }
            End If
        End If

        Return result


    End Function

End Class

Public Class RegrasTransporte
    Implements IRegraValidacaoDecisao

    Private _dados As RegistroDecisaoDadosTrabalho

    Public Property Ordem As Integer Implements IRegraValidacaoDecisao.Ordem

    Public Function AplicaRegra(dados As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoDecisao.AplicaRegra
        Dim result As List(Of RegraMensagemValidacao)
        Dim retorno As RegraMensagemValidacao

        _dados = dados

        retorno = AvaliaObrigatorios()

        If Not retorno Is Nothing Then
            result = New List(Of RegraMensagemValidacao) From {retorno}
        Else
            result = Nothing
        End If

        Return result

    End Function

    Private Function AvaliaObrigatorios() As RegraMensagemValidacao
        Dim result As RegraMensagemValidacao

        ' Applies only to a Transporte call whose decision is Solicitar or Agendar. The Nothing
        ' check before CType keeps a missing decision from being converted. A Nothing
        ' MotivoChamado makes the whole test False or Nothing, and If treats both as False.
        If _dados.MotivoChamado = eMotivo.Transporte AndAlso (Not _dados.Decisao.Decisao Is Nothing AndAlso {eDecisoes.Solicitar, eDecisoes.Agendar}.Contains(CType(_dados.Decisao.Decisao, eDecisoes))) Then
            ' The transport reason is checked before the transport type, so when both are missing
            ' the message points at CodMotivoTransporte. Both cases share message key 026.
            If _dados.Decisao.CodMotivoTransporte Is Nothing Then
                result = New RegraMensagemValidacao With {
                    .Escopo = "Decisao.CodMotivoTransporte",
                    .Mensagem = ML.Valor("frmChDecisao.msg.026")
                }
            ElseIf _dados.Decisao.CodTptran Is Nothing Then
                result = New RegraMensagemValidacao With {
                    .Escopo = "Decisao.CodTptran",
                    .Mensagem = ML.Valor("frmChDecisao.msg.026")
                }
            End If
        End If

        Return result
    End Function

End Class

Partial Public Class RegrasQuestionario
    Implements IRegraValidacaoDecisao

    Private _dados As RegistroDecisaoDadosTrabalho

    Public Property Ordem As Integer Implements IRegraValidacaoDecisao.Ordem

    Public Function AplicaRegra(dados As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoDecisao.AplicaRegra
        Dim result As List(Of RegraMensagemValidacao)
        Dim retorno As RegraMensagemValidacao

        _dados = dados

        ' Only the requirement check runs here.
        retorno = AvaliaObrigatoriedade()

        If retorno IsNot Nothing Then
            result = New List(Of RegraMensagemValidacao) From {retorno}
        Else
            result = Nothing
        End If

        Return result
    End Function

End Class

Public Class RegrasOrigem
    Implements IRegraValidacaoDecisao

    Private _dados As RegistroDecisaoDadosTrabalho

    Public Property Ordem As Integer Implements IRegraValidacaoDecisao.Ordem

    Public Function AplicaRegra(dados As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoDecisao.AplicaRegra
        Dim result As List(Of RegraMensagemValidacao)
        Dim retorno As RegraMensagemValidacao

        _dados = dados

        retorno = AvaliaOrigem()

        If Not retorno Is Nothing Then
            result = New List(Of RegraMensagemValidacao) From {retorno}
        Else
            result = Nothing
        End If

        Return result

    End Function

    Private Function AvaliaOrigem() As RegraMensagemValidacao
        Dim result As RegraMensagemValidacao
        Dim semEnderecoNemReferencia, ehTransporte, temHospital, pedidoSocorro, partindoDeLocal As Boolean?

        ehTransporte = _dados.MotivoChamado = eMotivo.Transporte
        pedidoSocorro = _dados.Decisao.Decisao = eDecisoes.Solicitar

        ' Both flags must be True; a missing call reason or decision yields Nothing, and the check
        ' is skipped.
        If ehTransporte AndAlso pedidoSocorro Then
            If _dados.Chamado.CodOrigem Is Nothing Then
                ' A missing origin and an unusable origin share message key 028 and the scope
                ' Chamado.CodOrigem, so the user sees the same message for both.
                result = New RegraMensagemValidacao With {
                    .Escopo = "Chamado.CodOrigem",
                    .Mensagem = ML.Valor("frmChDecisao.msg.028")
                }
            Else

                ' Origem is read only once CodOrigem is set. It passes with a hospital, or with a
                ' non-blank address or reference.
                temHospital = _dados.Origem.CodHospital IsNot Nothing
                semEnderecoNemReferencia = String.IsNullOrWhiteSpace(_dados.Origem.Endereco) AndAlso String.IsNullOrWhiteSpace(_dados.Origem.Referencia)
                ' A hospital origin always passes. Otherwise the origin fails only when both
                ' address and reference are blank. For example, no hospital, an Endereco of only
                ' spaces and a Nothing Referencia give a message, while a non-blank Referencia
                ' alone passes.
                partindoDeLocal = Not temHospital AndAlso semEnderecoNemReferencia

                If partindoDeLocal Then
                    result = New RegraMensagemValidacao With {
                    .Escopo = "Chamado.CodOrigem",
                    .Mensagem = ML.Valor("frmChDecisao.msg.028")
                    }
                End If
            End If
        End If

        Return result
    End Function

End Class

Public Class RegrasIncidente
    Implements IRegraValidacaoDecisao

    Private _dados As RegistroDecisaoDadosTrabalho

    Public Property Ordem As Integer Implements IRegraValidacaoDecisao.Ordem

    Public Function AplicaRegra(dados As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoDecisao.AplicaRegra
        Dim result As List(Of RegraMensagemValidacao)
        Dim retorno As RegraMensagemValidacao

        _dados = dados

        retorno = AvaliaObrigatoriedade()

        If retorno IsNot Nothing Then
            result = New List(Of RegraMensagemValidacao) From {retorno}
        Else
            result = Nothing
        End If

        Return result
    End Function

    Private Function AvaliaObrigatoriedade() As RegraMensagemValidacao
        Dim result As RegraMensagemValidacao
        Dim inconsistente, ehSocorro, ehInformado As Boolean?

        ehSocorro = _dados.Decisao.TipoDecisao = eTipoDecisao.Primeira
        ehInformado = _dados.Decisao.Decisao = eDecisoes.Informação

        ' CodIncidente is required only when the decision is both a first decision and Informação.
        ' False on either side gives no message, and Nothing from a missing value is excluded by
        ' the inner test.
        inconsistente = ehSocorro AndAlso ehInformado

        If (inconsistente Is Nothing OrElse inconsistente) Then
            If _dados.Decisao.CodIncidente Is Nothing AndAlso inconsistente IsNot Nothing Then '=True
                result = New RegraMensagemValidacao With {
                    .Escopo = "Decisao.CodIncidente",
                    .Mensagem = ML.Valor("frmChDecisao.msg.007")
                }
            End If
        End If

        Return result
    End Function

End Class

Partial Public Class RegrasDiagnostico
    Implements IRegraValidacaoDecisao
#Region "Variáveis privadas"

    Private _dados As RegistroDecisaoDadosTrabalho
    ''' <summary>
    ''' DefineTipoDiagnostico sets this field on every AplicaRegra call and AvaliaDiagnostico reads
    ''' it, so the two must run in that order.
    ''' </summary>
    Private _tipoDiagnostico As eTipoDiagnostico

#End Region

#Region "Tipos enumerados"

    ''' <summary>
    ''' Which diagnosis code the record must carry: a CID10 code or a rescue-type code.
    ''' </summary>
    Private Enum eTipoDiagnostico
        Cid10 = 1
        TipoSocorro = 2
    End Enum

#End Region

#Region "Propriedades devido a interface"

    Public Property Ordem As Integer Implements IRegraValidacaoDecisao.Ordem

#End Region

    Public Function AplicaRegra(dados As RegistroDecisaoDadosTrabalho) As System.Collections.Generic.List(Of RegraMensagemValidacao) Implements IRegraValidacaoDecisao.AplicaRegra
        Dim result As List(Of RegraMensagemValidacao)
        Dim retorno As RegraMensagemValidacao

        _dados = dados


        ' DefineTipoDiagnostico always returns Nothing, so AvaliaDiagnostico always runs after it.
        retorno = DefineTipoDiagnostico()
        If (retorno Is Nothing) Then
            retorno = AvaliaDiagnostico()
        End If

        If Not retorno Is Nothing Then
            result = New List(Of RegraMensagemValidacao) From {retorno}
        Else
            result = Nothing
        End If

        Return result

    End Function

    Private Function DefineTipoDiagnostico() As RegraMensagemValidacao
        Dim parametro As eParametros
        Dim codTipoDecisao As Integer?
        Dim ehTransportes As Boolean?

        ' REGRA PARA TRANSPORTES
        ' Caso seja transportes necessariamente é tipos de socorro
        ehTransportes = (_dados.MotivoChamado = eMotivo.Transporte)
        ' A Nothing call reason is treated as not transport and falls through to the decision-type
        ' branch.
        If ehTransportes Then
            parametro = eParametros.DiagTransportes
        Else
            codTipoDecisao = _dados.Decisao.TipoDecisao
            ' A missing decision type counts as a first decision, so a Nothing TipoDecisao reads
            ' DiagPrimeiraDecisao.
            If codTipoDecisao.GetValueOrDefault(eTipoDecisao.Primeira) = eTipoDecisao.Primeira Then
                parametro = eParametros.DiagPrimeiraDecisao
            Else
                parametro = eParametros.DiagDemaisSocorros
            End If
        End If

        ' The chosen parameter decides the mode: True selects the rescue-type code, while False or
        ' no value selects CID10.
        If BOParametro.ExtraiValorBoolean(parametro, Nothing, Nothing).GetValueOrDefault(False) Then
            _tipoDiagnostico = eTipoDiagnostico.TipoSocorro
        Else
            _tipoDiagnostico = eTipoDiagnostico.Cid10
        End If

        Return Nothing
    End Function

    Private Function AvaliaDiagnostico() As RegraMensagemValidacao
        Dim result As RegraMensagemValidacao

        If _tipoDiagnostico = eTipoDiagnostico.Cid10 Then
            ' In CID10 mode, a missing CodTs or an OutrosEventos call asks for CodCid10 unless
            ' DispensaDiagnostico waives it, and a CodTs on any other call is rejected. If CodTs
            ' is set and MotivoChamado is Nothing, the OrElse yields Nothing and the rejection
            ' branch runs.
            If (_dados.Decisao.CodTs Is Nothing) OrElse _dados.MotivoChamado = eMotivo.OutrosEventos Then
                ' AndAlso calls DispensaDiagnostico only when CodCid10 is absent.
                If _dados.Decisao.CodCid10 Is Nothing AndAlso Not Me.DispensaDiagnostico() Then
                    result = New RegraMensagemValidacao With {
                        .Escopo = "Decisao.CodCid10",
                        .Mensagem = "CID10 não informada!"
                    }
                End If
            Else
                result = New RegraMensagemValidacao With {
                    .Escopo = "Decisao.CodTs",
                    .Mensagem = "Diagnóstico não necessita de tipo de socorro!"
                }
            End If
        ElseIf _tipoDiagnostico = eTipoDiagnostico.TipoSocorro Then
            ' Mirrors the CID10 branch with the two codes swapped. For example, a CodCid10 on a
            ' call that is not OutrosEventos gives the message that CID10 is not needed, even when
            ' CodTs is also present.
            If (_dados.Decisao.CodCid10 Is Nothing) OrElse _dados.MotivoChamado = eMotivo.OutrosEventos Then
                If _dados.Decisao.CodTs Is Nothing AndAlso Not Me.DispensaDiagnostico() Then
                    result = New RegraMensagemValidacao With {
                        .Escopo = "Decisao.CodTS",
                        .Mensagem = "Tipo de Socorro não informado!"
                    }
                End If
            Else
                result = New RegraMensagemValidacao With {
                    .Escopo = "Decisao.CodCid10",
                    .Mensagem = "Diagnóstico não necessita de CID10!"
                }
            End If
        End If

        Return result
    End Function

End Class
End Namespace
