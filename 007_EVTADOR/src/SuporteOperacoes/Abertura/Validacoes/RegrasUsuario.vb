' Validates the user recorded on a call being opened. Calls with a negative user code, or from a
' user that BOUsuario.EhUnidadeDeSaude accepts, skip every check. Otherwise AvaliaServico loads
' the user into _usuario, and AvaliaRegiao and AvaliaDireitos read that loaded user, so this order
' must be kept. The first failure stops the chain and comes back as a one-item list; a full pass
' returns Nothing.
Imports EVTADOR.SuporteOperacoes.Abertura

Namespace SuporteOperacoes.Abertura.Validacoes
''' <summary>
''' Implementa as regras sobre Usuário durante a abertura de chamados.
''' </summary>
Public Class RegrasUsuario
    Implements IRegraValidacaoAbertura

    Public Property Ordem As Integer Implements IRegraValidacaoAbertura.Ordem

    Private _info As ChamadoAberturaDados
    ''' <summary>
    ''' Set by AvaliaServico. The later checks run only when AvaliaServico returned Nothing, which
    ''' means the user was loaded and has a CodPessoa.
    ''' </summary>
    Private _usuario As BOUsuario

    Public Function AplicaRegra(info As ChamadoAberturaDados, Optional trans As Object = Nothing) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoAbertura.AplicaRegra
        InicializaVars(info)
        ' Returning Nothing means no message. For example, CodUsuario -1 ends validation before
        ' any lookup.
        Dim retorno As List(Of RegraMensagemValidacao) = Nothing

        ' Chamados criados pelo sistema não são validados.
        If (_info.Chamado.CodUsuario < 0) OrElse
           BOUsuario.EhUnidadeDeSaude(_info.Chamado.CodUsuario) Then Return retorno

        Dim msg As RegraMensagemValidacao

        msg = AvaliaServico()
        If msg Is Nothing Then msg = AvaliaRegiao()
        If msg Is Nothing Then msg = AvaliaDireitos()

        If msg IsNot Nothing Then retorno = New List(Of RegraMensagemValidacao) From {msg}

        Return retorno
    End Function

#Region " Métodos Auxiliares "

    ''' <summary>
    ''' Clearing _usuario keeps a user from an earlier call from being reused.
    ''' </summary>
    Private Sub InicializaVars(info As ChamadoAberturaDados)
        _info = info
        _usuario = Nothing
    End Sub

    ''' <summary>
    ''' Checks, in order, that a user is given, exists, is linked to a person, and is enabled for
    ''' the call's service through a person-service record.
    ''' </summary>
    Private Function AvaliaServico() As RegraMensagemValidacao
        ' Usuário é obrigatório.
        If Not _info.Chamado.CodUsuario.HasValue Then Return New RegraMensagemValidacao With {
            .Escopo = "Chamado.CodUsuario",
            .Mensagem = "Usuário do chamado não informado!"
        }

        ' O usuário deve estar associado a uma pessoa.
        _usuario = New BOUsuario
        If Not _usuario.Carrega(_info.Chamado.CodUsuario, Nothing) Then Return New RegraMensagemValidacao With {
            .Escopo = "Chamado.CodUsuario",
            .Mensagem = String.Format("Usuário '{0}' não encontrado!", _info.Chamado.CodUsuario)
        }

        If Not _usuario.CodPessoa.HasValue Then Return New RegraMensagemValidacao With {
            .Escopo = "Chamado.CodUsuario",
            .Mensagem = "Usuário não está associado a uma pessoa!"
        }

        ' Avalia se o usuario está autorizado a abrir chamados para o servico.
        Dim pess As New BOPessoaServico
        ' A person-service record that cannot be loaded for this person and CodServico means the
        ' user is not enabled for the service.
        If Not pess.CarregaAK1(_usuario.CodPessoa, _info.Chamado.CodServico, Nothing) Then Return New RegraMensagemValidacao With {
            .Escopo = "Chamado.CodUsuario",
            .Mensagem = "Usuário não está habilitado para abertura de solicitações no serviço selecionado."
        }

        Return Nothing
    End Function

    ''' <summary>
    ''' Users with the VerTodasRegioes right skip the region check, as do motives other than Socorro
    ''' and SocorroMultiplo.
    ''' </summary>
    Private Function AvaliaRegiao() As RegraMensagemValidacao
        ' Se o chamado for de socorro deve-se verificar se o usuário possui acesso
        ' à região de origem do chamado.
        If {eMotivo.Socorro, eMotivo.SocorroMultiplo}.Contains(CType(_info.Chamado.Motivo.Value, eMotivo)) AndAlso Not _usuario.PossuiDireito(eDireitos.VerTodasRegioes) Then

            Dim pr = New BOPessoaRegiao

            ' Requires Origem and its CodBairro to be set. A Nothing in either throws here instead
            ' of returning a message.
            Dim regiao As Integer? = BORegiao.RetornaRegiao(_info.Origem.CodBairro.Value, "")
            ' Fails both when the neighbourhood resolves to no region and when the person has no
            ' link to that region.
            If Not regiao.HasValue OrElse Not pr.CarregaAK1(_usuario.CodPessoa, regiao, Nothing) Then Return New RegraMensagemValidacao With {
                .Escopo = "Chamado.CodUsuario",
                .Mensagem = "Usuário não possui acesso à região de origem da solicitação!"
            }
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Each listed motive needs its own opening right. Motives not in the table need none and pass.
    ''' For example, a Transporte call from a user without AberturaChamadoTransporte returns the
    ''' Transporte message.
    ''' </summary>
    Private Function AvaliaDireitos() As RegraMensagemValidacao
        ' Verifica se o usuario possui o direito adequado a abertura do chamado.
        Dim dic = New Dictionary(Of Integer, (eDireitos, String)) From {
            {eMotivo.Socorro,         (eDireitos.AberturaChamadoSocorro,         "Usuário não possui direito para abrir chamados de Socorro")},
            {eMotivo.SocorroMultiplo, (eDireitos.AberturaChamadoSocorroMultiplo, "Usuário não possui direito para abrir chamados de Socorro Múltiplo")},
            {eMotivo.Transporte,      (eDireitos.AberturaChamadoTransporte,      "Usuário não possui direito para abrir chamados de Transporte")},
            {eMotivo.OutrosEventos,   (eDireitos.AberturaChamadoEvento,          "Usuário não possui direito para abrir chamados de Outros Eventos")}}

        Dim dir As (eDireitos, String)
        ' The table is keyed by Integer, so Motivo.Value is looked up as its numeric value, and
        ' Motivo must not be Nothing.
        If dic.TryGetValue(_info.Chamado.Motivo.Value, dir) AndAlso Not _usuario.PossuiDireito(dir.Item1) Then Return New RegraMensagemValidacao With {
                .Escopo = "Chamado.CodUsuario",
                .Mensagem = dir.Item2
            }

        Return Nothing
    End Function

#End Region

End Class
End Namespace
