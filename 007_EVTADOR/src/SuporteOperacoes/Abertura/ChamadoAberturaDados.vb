' Carries everything gathered while a call is being opened: the call record itself, the origin,
' destination and patient, the decision, billing, app data, observations, answers, a message,
' vital signs and an opening id. The validation rules read this object. TransfereDadosChamado
' copies selected values from the patient, the origin and the decision into Chamado so the call
' record reflects them. Each copy is skipped when Chamado or its source is Nothing. The
' destination is never copied.
Imports EVTADOR.APP192

Namespace SuporteOperacoes.Abertura
Public Class ChamadoAberturaDados

    Public Property Chamado As BOChamado
    Public Property ChamadoGtLoc As BOChamadoGtLoc

    Public Property Origem As BOLocal
    Public Property Destino As BOLocal
    Public Property Paciente As BOPaciente
    Public Property Decisao As BODecisao
    Public Property Faturamento As BOFaturamento
    Public Property DadosApp As IDadosAppAcionamento
    Public Property Observacoes As List(Of BOObservacao)
    Public Property Respostas As List(Of BORespostasQuestoesRecepcao)

    Public Property Mensagem As BOConversaMensagem

    Public Property SinaisVitais As List(Of BOAvaliacaoItem)

    Public Property IdAbertura As Guid?

    ''' <summary>
    ''' Leaves every property Nothing, so callers must fill at least Chamado before the rule classes
    ''' run, because they dereference Chamado without checking it.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(chamado As BOChamado, origem As BOLocal, destino As BOLocal, paciente As BOPaciente)
        Me.Chamado = chamado
        Me.Origem = origem
        Me.Destino = destino
        Me.Paciente = paciente
    End Sub

    ''' <summary>
    ''' The three helpers write separate fields of Chamado, so their order does not change the
    ''' result. Each helper is a no-op when its source object is Nothing.
    ''' </summary>
    Public Sub TransfereDadosChamado()
        TransfereDadosLocalChamado()
        TransfereDadosPacienteChamado()
        TransfereDadosDecisaoChamado()
    End Sub

    Private Sub TransfereDadosPacienteChamado()
        If Me.Chamado IsNot Nothing AndAlso Me.Paciente IsNot Nothing Then
            Me.Chamado.CodCliente = Me.Paciente.CodCliente
            Me.Chamado.Idade = Me.Paciente.Idade
            Me.Chamado.Meses = Me.Paciente.Meses
            ' The patient's Nome goes into the call's Paciente field, which is text, not the
            ' BOPaciente object.
            Me.Chamado.Paciente = Me.Paciente.Nome
            Me.Chamado.NomeCliente = Me.Paciente.NomeCliente
            Me.Chamado.Sexo = Me.Paciente.Sexo
            Me.Chamado.TipoCliente = Me.Paciente.TipoCliente
        End If
    End Sub

    Private Sub TransfereDadosLocalChamado()
        ' Only the origin's address fields are copied; Destino is not read anywhere in this class.
        If Me.Chamado IsNot Nothing AndAlso Me.Origem IsNot Nothing Then
            Me.Chamado.Endereco = Me.Origem.Endereco
            Me.Chamado.CodBairro = Me.Origem.CodBairro
            Me.Chamado.Numeral = Me.Origem.Numeral
            Me.Chamado.Referencia = Me.Origem.Referencia
        End If
    End Sub

    Private Sub TransfereDadosDecisaoChamado()
        If Me.Chamado IsNot Nothing AndAlso Me.Decisao IsNot Nothing Then
            Me.Chamado.Gravidade = Me.Decisao.Gravidade
        End If
    End Sub

End Class
End Namespace
