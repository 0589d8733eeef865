' Checks that the decision's user is set, exists, is active and holds the RegularChamadoEqMovel
' right. It stops at the first failure and returns at most one message, or Nothing when every
' check passes.
Imports EVTADOR.SuporteOperacoes.Enumeradores

Namespace SuporteOperacoes.Decisao.Validacoes

    Public Class RegrasUsuario
        Implements IRegraValidacaoDecisao

        Public Property Ordem As Integer Implements IRegraValidacaoDecisao.Ordem

        Private _dados As RegistroDecisaoDadosTrabalho
        ''' <summary>
        ''' Set by AvaliaUsuario when it loads the user, and cleared at the start of each call.
        ''' </summary>
        Private _usuario As BOUsuario

        Public Function AplicaRegra(dados As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoDecisao.AplicaRegra

            _dados = dados
            _usuario = Nothing

            Dim mensagem As RegraMensagemValidacao = Nothing

            mensagem = AvaliaUsuario()

            If mensagem Is Nothing Then
                ' Runs only when AvaliaUsuario returned Nothing, which guarantees that CodUsuario
                ' has a value for the .Value reads in AvaliaDireitos.
                mensagem = AvaliaDireitos()
            End If

            If mensagem IsNot Nothing Then
                Return New List(Of RegraMensagemValidacao)({mensagem})
            End If

            Return Nothing
        End Function

        Private Function AvaliaUsuario() As RegraMensagemValidacao

            If Not _dados.Decisao.CodUsuario.HasValue Then
                Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodUsuario", .Mensagem = "Usuário da decisão não informado!"}
            Else
                _usuario = New BOUsuario()
                ' The user is loaded inside the working data's transaction. A null Ativo counts as
                ' inactive.
                If Not _usuario.Carrega(_dados.Decisao.CodUsuario.Value, _dados.Transacao) Then
                    Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodUsuario", .Mensagem = "Usuário da decisão não existe!"}
                ElseIf Not _usuario.Ativo.GetValueOrDefault(False) Then
                    Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodUsuario", .Mensagem = "Usuário da decisão está inativo!"}
                End If
            End If

            Return Nothing
        End Function

        Private Function AvaliaDireitos() As RegraMensagemValidacao

            ' User codes of zero or below pass without the right being checked. A positive code
            ' that lacks RegularChamadoEqMovel is rejected.
            If _dados.Decisao.CodUsuario.Value > 0 Then
                If Not BOUsuario.PossuiDireito(_dados.Decisao.CodUsuario.Value, eDireitos.RegularChamadoEqMovel, Nothing) Then
                    Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodUsuario", .Mensagem = "Usuário não possui as permissões necessárias!"}
                End If
            End If

            Return Nothing
        End Function

    End Class

End Namespace
