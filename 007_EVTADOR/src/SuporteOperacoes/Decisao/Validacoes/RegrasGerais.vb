' Runs the first checks of the decision pipeline: required fields, then initialization of the
' working data, then a start-time check, returning only the first message found. Inicializa runs
' only after the decision, its type, its decision kind and its patient are confirmed present, so
' it and later rules can read them.
Imports EVTADOR.SuporteOperacoes.Enumeradores

Namespace SuporteOperacoes.Decisao.Validacoes

    Public Class RegrasGerais
        Implements IRegraValidacaoDecisao

        Private _ordem As Integer
        ''' <summary>
        ''' Order is fixed at 0: the getter returns the field, which is never assigned, and setting
        ''' any other value throws. This keeps the rule from being placed after rules that rely on
        ''' its checks.
        ''' </summary>
        Public Property Ordem As Integer Implements IRegraValidacaoDecisao.Ordem
            Get
                Return _ordem
            End Get
            Set(value As Integer)
                If value <> 0 Then Throw New ApplicationException("Esta regra necessita ser a primeira regra das validações.")
            End Set
        End Property

        Private _dados As RegistroDecisaoDadosTrabalho

        Public Function AplicaRegra(dados As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoDecisao.AplicaRegra

            _dados = dados

            Dim mensagem As RegraMensagemValidacao = Nothing

            mensagem = AvaliaObrigatorios()

            If mensagem Is Nothing Then
                ' Inicializa returns its own message on failure, and that message stops the chain
                ' before the time check.
                mensagem = _dados.Inicializa()
            End If

            If mensagem Is Nothing Then
                mensagem = ConsisteHorario()
            End If

            If mensagem IsNot Nothing Then
                Return New List(Of RegraMensagemValidacao)({mensagem})
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Fields are checked in order, so only the first missing one is reported. A null Decisao
        ''' stops the check before any of its properties is read.
        ''' </summary>
        Private Function AvaliaObrigatorios() As RegraMensagemValidacao

            If _dados.Decisao Is Nothing Then
                Return New RegraMensagemValidacao With {.Escopo = "Decisao", .Mensagem = "Propriedade Decisão não informada!"}
            ElseIf Not _dados.Decisao.TipoDecisao.HasValue Then
                Return New RegraMensagemValidacao With {.Escopo = "Decisao.TipoDecisao", .Mensagem = "Tipo de decisão não informada!"}
            ElseIf Not _dados.Decisao.Decisao.HasValue Then
                Return New RegraMensagemValidacao With {.Escopo = "Decisao.Decisao", .Mensagem = "Decisão não informada!"}
            ElseIf Not _dados.Decisao.CodPaciente.HasValue Then
                Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodPaciente", .Mensagem = "Paciente não informado!"}
            End If

            Return Nothing
        End Function

        Private Function ConsisteHorario() As RegraMensagemValidacao

            If _dados.Decisao.DatahoraInicio.HasValue Then
                ' A start equal to Agora passes; only a start strictly later than the working
                ' data's current time is rejected.
                If _dados.Agora < _dados.Decisao.DatahoraInicio.Value Then
                    Return New RegraMensagemValidacao With {.Escopo = "Decisao.DatahoraInicio", .Mensagem = "Datahora de início da decisão é maior que o momento atual!"}
                End If
            End If

            Return Nothing
        End Function

    End Class

End Namespace
