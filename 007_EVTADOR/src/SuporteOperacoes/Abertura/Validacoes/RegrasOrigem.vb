
' Validates the origin of a call being opened. AplicaRegra runs its checks in a fixed order and
' stops at the first one that produces a message. It returns a one-item list, or Nothing when
' every check passes. AvaliaBairro loads the origin neighbourhood into _bairro, and AvaliaCidade
' reuses it, so AvaliaBairro must run first. The last check depends on a cached system parameter
' that requires the origin address to be confirmed before the call moves on.
Namespace SuporteOperacoes.Abertura.Validacoes
''' <summary>
''' Implementa as regras sobre Bairro durante a abertura de chamados.
''' </summary>
Public Class RegrasOrigem
    Implements IRegraValidacaoAbertura

    Public Property Ordem As Integer Implements IRegraValidacaoAbertura.Ordem

    ''' <summary>
    ''' Both fields are overwritten on every AplicaRegra call, so an instance only holds the state
    ''' of the latest validation.
    ''' </summary>
    Private _info As ChamadoAberturaDados

    Private _bairro As BOBairro

    ''' <summary>
    ''' Read through the parameter cache on every access. An unset parameter counts as False, so no
    ''' confirmation is required.
    ''' </summary>
    Private ReadOnly Property ConfirmacaoEnderecoRecepcao As Boolean
        Get
            Return BOParametro.CacheValorBit(eParametros.ChamadosConfirmacaoEnderecoRecepcao, Nothing).GetValueOrDefault(False)
        End Get
    End Property

    Public Function AplicaRegra(info As ChamadoAberturaDados, Optional trans As Object = Nothing) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoAbertura.AplicaRegra
        InicializaVars(info)
        Dim retorno As List(Of RegraMensagemValidacao) = Nothing
        Dim msg As RegraMensagemValidacao

        msg = AvaliaBairro()
        If msg Is Nothing Then msg = AvaliaCidade()
        If msg Is Nothing Then msg = AvaliaEndereco()
        If msg Is Nothing Then msg = AvaliaHospital()
        If msg Is Nothing Then msg = AvaliaAgendamento()

        If msg Is Nothing Then msg = AvaliaRemocaoTerrestre()
        If msg Is Nothing Then msg = AvaliaRemocaoAerea()

        If msg Is Nothing Then msg = AvaliaConfirmacaoEndereco()

        ' A pass is reported as Nothing, not as an empty list.
        If msg IsNot Nothing Then retorno = New List(Of RegraMensagemValidacao) From {msg}

        Return retorno
    End Function

#Region "Metodos Auxiliares"

    ''' <summary>
    ''' Clearing _bairro keeps a neighbourhood loaded by an earlier call from feeding the active,
    ''' region and city checks when this origin has no CodBairro.
    ''' </summary>
    Private Sub InicializaVars(info As ChamadoAberturaDados)
        _bairro = Nothing
        _info = info
    End Sub

    Private Function AvaliaBairro() As RegraMensagemValidacao
        ' A missing neighbourhood is an error only for Socorro, SocorroMultiplo and Transporte.
        ' Other motives continue with _bairro left Nothing, which turns off the remaining
        ' neighbourhood checks and AvaliaCidade.
        If Not _info.Origem?.CodBairro.HasValue Then
            ' Requires Chamado.Motivo to have a value; .Value throws otherwise.
            If {eMotivo.Socorro, eMotivo.SocorroMultiplo, eMotivo.Transporte}.Contains(CType(_info.Chamado.Motivo.Value, eMotivo)) Then
                Return New RegraMensagemValidacao With {
                    .Escopo = "Origem.CodBairro",
                    .Mensagem = "Bairro do local de origem não especificado."
                }
            End If
        Else
            ' The loaded record stays in _bairro for the active and region checks below and for
            ' AvaliaCidade.
            _bairro = New BOBairro
            If Not _bairro.Carrega(_info.Origem?.CodBairro, Nothing) Then Return New RegraMensagemValidacao With {
                .Escopo = "Origem.CodBairro",
                .Mensagem = String.Format("Bairro de origem {0} não encontrado.", _info.Origem?.CodBairro)
                }
        End If

        ' Avalia se o bairro de origem está ativo.
        If _bairro IsNot Nothing AndAlso Not _bairro.Ativo.GetValueOrDefault(False) Then Return New RegraMensagemValidacao With {
            .Escopo = "Origem.CodBairro",
            .Mensagem = String.Format("Bairro de origem '{0}' não está ativo.", _bairro.Nome)
        }

        ' Verifica se o bairro está vinculado a uma região.
        If _bairro IsNot Nothing AndAlso {eMotivo.Socorro, eMotivo.SocorroMultiplo}.Contains(CType(_info.Chamado.Motivo.Value, eMotivo)) Then
            ' Only emptiness of the returned list matters. A neighbourhood with no region link
            ' fails Socorro and SocorroMultiplo calls, while Transporte calls skip this lookup.
            Dim regioesLocais As List(Of BORegiaoLocal) = BORegiaoLocal.CarregaLista(New FiltroRegiaoLocal With {.CodBairro = _bairro.CodBairro}, 1, Nothing)
            If regioesLocais.Count = 0 Then Return New RegraMensagemValidacao With {
                .Escopo = "Origem.CodBairro",
                .Mensagem = String.Format("Bairro {0} não está associado a uma região.", _bairro.Nome)
            }
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Relies on _bairro from AvaliaBairro and reads _bairro.Cidade directly. This runs only after
    ''' the neighbourhood itself was found and active.
    ''' </summary>
    Private Function AvaliaCidade() As RegraMensagemValidacao
        ' Avalia se a cidade do bairro de origem está ativa.
        If _bairro IsNot Nothing AndAlso Not _bairro.Cidade.Ativo.GetValueOrDefault(False) Then Return New RegraMensagemValidacao With {
            .Escopo = "Origem.CodBairro",
            .Mensagem = String.Format("Cidade de origem '{0}' não está ativa.", _bairro.Cidade.Nome)
        }
        Return Nothing
    End Function

    ''' <summary>
    ''' Passes when Origem is Nothing, or when at least one of Endereco and Referencia has non-blank
    ''' text. For example, Endereco "" with Referencia "   " fails, but Endereco "" with Referencia
    ''' "Praça" passes.
    ''' </summary>
    Private Function AvaliaEndereco() As RegraMensagemValidacao
        ' Avalia se ha pelo menos um endereco
        If _info.Origem IsNot Nothing AndAlso String.IsNullOrWhiteSpace(_info.Origem.Endereco) AndAlso String.IsNullOrWhiteSpace(_info.Origem.Referencia) Then
            Return New RegraMensagemValidacao With {
                    .Escopo = "Origem.Endereco",
                    .Mensagem = "Um endereço ou uma referência devem ser informados para definir a origem."
                }
        End If
        Return Nothing
    End Function

    Private Function AvaliaHospital() As RegraMensagemValidacao
        ' Avalia se o Hospital de origem está apto para a solicitação apresentada.
        If _info.Origem?.CodHospital IsNot Nothing Then

            Dim hospital = New BOHospital
            ' A hospital that cannot be found always fails. The inactive check that follows is
            ' skipped when Situacao is Nothing or AltaHospitalar.
            If Not hospital.Carrega(_info.Origem.CodHospital, Nothing) Then Return New RegraMensagemValidacao With {
                .Escopo = "Origem.CodHospital",
                .Mensagem = String.Format("Hospital de origem {0} não encontrado.", _info.Origem?.CodHospital)
            }

            ' Apenas avalia se o hospital está ativo se NÃO for uma alta,
            ' já que em altas hospitalares configuram-se os hospitais de alta.
            If _info.Chamado.Situacao IsNot Nothing AndAlso _info.Chamado.Situacao <> eSituacaoChamado.AltaHospitalar AndAlso Not hospital.Ativo.GetValueOrDefault(False) Then Return New RegraMensagemValidacao With {
                .Escopo = "Origem.CodHospital",
                .Mensagem = String.Format("Hospital de origem '{0}' está inativo.", hospital.Nome)
            }

        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Only applies when the origin carries a scheduled time.
    ''' </summary>
    Private Function AvaliaAgendamento() As RegraMensagemValidacao
        ' Agendamentos são permitidos apenas em chamados de transporte e apenas para uma data/hora futura.
        If _info.Origem IsNot Nothing AndAlso _info.Origem.DatahoraPrevista IsNot Nothing Then
            ' With a Nothing Motivo the nullable comparison yields Nothing, which the If treats as
            ' false, so no message is produced.
            If _info.Chamado.Motivo <> eMotivo.Transporte Then Return New RegraMensagemValidacao With {
                    .Escopo = "Origem.DatahoraPrevista",
                    .Mensagem = "Agendamentos são permitidos somente em chamados de transporte."
                }

            ' The comparison is strictly earlier-than, so a scheduled time equal to the current
            ' time returned by BOMisc.DataHoraAtual passes.
            If _info.Origem.DatahoraPrevista < BOMisc.DataHoraAtual(Nothing, Nothing) Then Return New RegraMensagemValidacao With {
                    .Escopo = "Origem.DatahoraPrevista",
                    .Mensagem = "Data e hora prevista para o transporte não podem ser anteriores à data e hora atuais."
                }
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Air transport needs both a company and an aircraft setup, and the company is checked first.
    ''' AplicaRegra calls this after the ground check, even though it is declared before it.
    ''' </summary>
    Private Function AvaliaRemocaoAerea() As RegraMensagemValidacao
        If _info.Origem IsNot Nothing AndAlso _info.Origem.UtilizarAerea.GetValueOrDefault(False) Then
            If Not _info.Origem.CodTranspAereo.HasValue Then Return New RegraMensagemValidacao With {
                    .Escopo = "Origem.CodTranspAereo",
                    .Mensagem = "Empresa de transporte áereo não informada na origem."
                }
            If Not _info.Origem.CodSetup.HasValue Then Return New RegraMensagemValidacao With {
                    .Escopo = "Origem.CodSetup",
                    .Mensagem = "Setup da aeronave não informado na origem."
                }
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' A Nothing UtilizarEquipe counts as not using a ground team, so CodAmb is then not required.
    ''' </summary>
    Private Function AvaliaRemocaoTerrestre() As RegraMensagemValidacao
        If _info.Origem IsNot Nothing AndAlso _info.Origem.UtilizarEquipe.GetValueOrDefault(False) Then
            If Not _info.Origem.CodAmb.HasValue Then Return New RegraMensagemValidacao With {
                    .Escopo = "Origem.CodAmb",
                    .Mensagem = "Empresa de remoção terrestre não informada na origem."
                }
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Reads _info.Origem without a null check, unlike the earlier origin rules, so Origem must be
    ''' set. This check is reached only when every other origin check passed.
    ''' </summary>
    Private Function AvaliaConfirmacaoEndereco() As RegraMensagemValidacao
        Dim temFonteEndereco As Boolean = (_info.Origem.FonteEndereco IsNot Nothing)
        Dim endConfirmado As Boolean = _info.Origem.EnderecoConfirmado.GetValueOrDefault(False)
        ' Calls whose situation is Regulacao or Interrompido are exempt from the confirmation
        ' requirement below.
        Dim finalChamado As Boolean = (_info.Chamado.Situacao.HasValue AndAlso (_info.Chamado.Situacao = eSituacaoChamado.Regulacao OrElse _info.Chamado.Situacao = eSituacaoChamado.Interrompido))
        ' Without an address source, EnderecoConfirmado must stay Nothing; even an explicit False
        ' is rejected.
        If temFonteEndereco = False Then
            'Valida campo confirmado
            If _info.Origem.EnderecoConfirmado IsNot Nothing Then
                Return New RegraMensagemValidacao With {
                    .Escopo = "Origem.EnderecoConfirmado",
                    .Mensagem = $"Endereço confirmado não pode ter valor sem uma fonte de endereço"
                }
            End If
        End If

        ' Example: with the parameter on, FonteEndereco set, EnderecoConfirmado Nothing or False,
        ' and Situacao neither Regulacao nor Interrompido, the call is rejected. The same data
        ' with Situacao = Regulacao passes.
        If (ConfirmacaoEnderecoRecepcao AndAlso temFonteEndereco AndAlso Not endConfirmado AndAlso Not finalChamado) Then
            Return New RegraMensagemValidacao With {
                    .Escopo = "Origem.EnderecoConfirmado",
                    .Mensagem = $"Necessário verificar o endereço e marcar a opção de ""CONFIRMA"" para Encaminhar para Regulação"
                }
        End If

        Return Nothing
    End Function

#End Region

End Class
End Namespace
