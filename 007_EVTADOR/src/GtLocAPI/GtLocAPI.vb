' Looks up a phone's location through a remote client library and maps the answer into the
' application's own response type. The five private properties each read one stored parameter,
' which must be present and non-empty, and Operacoes combines them into credentials and a service
' URI to build a shared OperacoesGtLoc the first time it is needed. LocalizacaoTelefone is the
' only entry point. It goes through that shared instance, turns every failure into a logged error
' plus an error response, and clears the instance so the next call rebuilds it from the current
' parameters.
Imports GtLocAPIClient.Operacoes.V1
Imports GtLocAPIClient.Utils.IDServerConfig
Imports GtLocAPIClient.VO.V1

Namespace GtLocAPI

    Public Class GtLocAPI

#Region "Operações"

        'Objeto de operações da GtLocAPI
        Private Shared _operacoes As OperacoesGtLoc

        '---------------------------------------------------
        Private Shared ReadOnly Property GtLocAPIIdentityServerURI As String
            Get
                Dim bo As New BOParametro
                ' All five parameter properties work the same way: each access creates a new
                ' BOParametro and reads one key. A failed load and an empty value both throw
                ' ApplicationException with a message naming the missing setting.
                If (bo.CarregaAK1(eParametros.SAPHGtLocApiIdServerURI) AndAlso Not String.IsNullOrEmpty(bo.ValorString)) Then
                    Return bo.ValorString
                Else
                    Throw New ApplicationException("URI do Identity Server da GtLocAPI não configurado.")
                End If
            End Get
        End Property

        '---------------------------------------------------
        Private Shared ReadOnly Property GtLocAPICliente As String
            Get
                Dim bo As New BOParametro
                If (bo.CarregaAK1(eParametros.SAPHGtLocApiCliente) AndAlso Not String.IsNullOrEmpty(bo.ValorString)) Then
                    Return bo.ValorString
                Else
                    Throw New ApplicationException("Cliente da GtLocAPI não configurado.")
                End If
            End Get
        End Property

        '---------------------------------------------------
        Private Shared ReadOnly Property GtLocAPISenhaCliente As String
            Get
                Dim bo As New BOParametro
                If (bo.CarregaAK1(eParametros.SAPHGtLocApiSenhaCliente) AndAlso Not String.IsNullOrEmpty(bo.ValorString)) Then
                    Dim crpt As New Cryptography With {
                        .SetPassword = "SENHA_CRIPTOGRAFIA_AQUI"
                    }
                    Try
                        ' The stored value is encrypted, so it is decrypted before use. Any
                        ' decryption failure is reported with the same "not configured" message as
                        ' a missing value, and the original exception is dropped.
                        Return crpt.DecryptString(bo.ValorString)
                    Catch ex As Exception
                        Throw New ApplicationException("Senha do cliente da GtLocAPI não configurada.")
                    End Try
                Else
                    Throw New ApplicationException("Senha do cliente da GtLocAPI não configurada.")
                End If
            End Get
        End Property

        '---------------------------------------------------
        Private Shared ReadOnly Property GtLocAPIEscopo As String
            Get
                Dim bo As New BOParametro
                If (bo.CarregaAK1(eParametros.SAPHGtLocApiEscopo) AndAlso Not String.IsNullOrEmpty(bo.ValorString)) Then
                    Return bo.ValorString
                Else
                    Throw New ApplicationException("Escopo da GtLocAPI não configurado.")
                End If
            End Get
        End Property

        '---------------------------------------------------
        Private Shared ReadOnly Property GtLocAPIURI As String
            Get
                Dim bo As New BOParametro
                If (bo.CarregaAK1(eParametros.SAPHGtLocApiURI) AndAlso Not String.IsNullOrEmpty(bo.ValorString)) Then
                    Return bo.ValorString
                Else
                    Throw New ApplicationException("URI da GtLocAPI não configurado.")
                End If
            End Get
        End Property

        '---------------------------------------------------
        'Configura as operações
        Private Shared Function Operacoes() As OperacoesGtLoc
            Try
                If _operacoes Is Nothing Then
                    ' The arguments are evaluated in order, so the first missing parameter throws.
                    ' Because the assignment comes after construction, a failure leaves _operacoes
                    ' as Nothing and the next call tries again.
                    Dim credenciais As New CredenciaisCliente(GtLocAPIIdentityServerURI, GtLocAPICliente, GtLocAPISenhaCliente, GtLocAPIEscopo)
                    _operacoes = New OperacoesGtLoc(credenciais, GtLocAPIURI)
                End If

                Return _operacoes
            Catch ex As Exception
                ' Any build failure is wrapped with the original as InnerException. That includes
                ' a missing parameter or an exception from the client constructors.
                Throw New ApplicationException("Erro ao configurar as operações de parâmetro da GtLocAPI.", ex)
            End Try
        End Function

#End Region

#Region "Métodos"

        '---------------------------------------------------
        'Busca a localização de um telefone
        Friend Shared Async Function LocalizacaoTelefone(telefone As String) As Task(Of GtLocResposta)
            Try
                ' This can fail because the client cannot be built, the remote call fails, or the
                ' result is Nothing, which makes CriaResposta throw. All of these land in the
                ' Catch below.
                Dim resultado As GtLocRespostaVO = Await Operacoes().LocalizacaoTelefones(New GtLocEntradaVO With {.Telefone = telefone})
                Return Await CriaResposta(resultado)
            Catch ex As Exception
                ' Dropping the cached client makes the next call re-read all parameters and create
                ' new credentials.
                _operacoes = Nothing
                BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.SAPHGtLocApi_RespostaErro)
                ' The method never propagates an exception. Callers must check Erro on the
                ' returned object, because Id, Latitude and the other fields stay unset here.
                Return New GtLocResposta With {.Erro = "Resposta da GtLocAPI inválida ou desconhecida!"}
            End Try
        End Function

#End Region

        '---------------------------------------------------
        'Cria a resposta
        Private Shared Async Function CriaResposta(resp As GtLocRespostaVO) As Task(Of GtLocResposta)
            ' Copies the six fields one to one. The method has no Await, so it finishes
            ' synchronously inside an already completed task.
            Return New GtLocResposta With {
                .Id = resp.Id,
                .Telefone = resp.Telefone,
                .Datahora = resp.Datahora,
                .Latitude = resp.Latitude,
                .Longitude = resp.Longitude,
                .Raio = resp.Raio
            }
        End Function

    End Class

End Namespace
