Imports SAPHPBO.Enumeradores

''' <summary>
''' What the dispatch tests (calls, decisions, events, teams in the field) stand on, made through the
''' project's own BO classes under a prefix of the test's own: a neighbourhood of an active city linked
''' to a region, a support service open to every call reason, and an operator with the rights that
''' opening and regulating a call ask for.
''' </summary>
Public Class CenarioOperacao

    Public Bairro As BOBairro
    Public Regiao As BORegiao
    Public Servico As BOServicoApoio
    Public Usuario As BOUsuario

    Public Shared Function Novo(prefixo As String, ParamArray direitos As eDireitos()) As CenarioOperacao
        Dim c As New CenarioOperacao With {.Bairro = NovoBairro(prefixo & " Bairro")}

        Dim central As New BOCentral
        If Not central.CarregaPadrao() Then
            central = New BOCentral With {.Nome = "Central padrão", .Padrao = True, .Ativo = True}
            central.Salva()
        End If
        c.Regiao = New BORegiao With {.CodCentral = central.CodCentral, .Nome = prefixo & " Região"}
        c.Regiao.Salva()
        Dim regiaoLocal As New BORegiaoLocal With {.CodRegiao = c.Regiao.CodRegiao, .CodBairro = c.Bairro.CodBairro}
        regiaoLocal.Salva()

        ' An eServicoFluxo for each call reason (eMotivo 0 to 3): all allowed.
        c.Servico = New BOServicoApoio With {.Nome = prefixo & " Serviço", .Ativo = True, .MotivosChPermitidos = "1,1,1,1", .CodBairro = c.Bairro.CodBairro, .Endereco = "Rua do Serviço", .Numeral = "1", .Telefone = "8130000000"}
        c.Servico.Salva()

        ' The person behind the operator.
        Dim codPessoa As Integer
        Using oCmd As New SqlCommand("INSERT INTO PESSOAS (NOME, COD_CENTRAL, ATIVO) VALUES (@NOME, @COD_CENTRAL, 1) SELECT @@IDENTITY", DBControl.GetDBConnection(eDatabases.Producao))
            oCmd.Parameters.AddWithValue("@NOME", prefixo & " Operador")
            oCmd.Parameters.AddWithValue("@COD_CENTRAL", central.CodCentral.Value)
            codPessoa = CInt(oCmd.ExecuteScalar())
            DBControl.ReleaseDBConnection(oCmd.Connection)
        End Using
        c.Usuario = New BOUsuario With {.CodPessoa = codPessoa, .Login = prefixo.ToLower & ".operador", .Ativo = True}
        c.Usuario.Salva()
        Dim pessoaServico As New BOPessoaServico With {.CodPessoa = codPessoa, .CodServico = c.Servico.CodServico}
        pessoaServico.Salva()
        Dim pessoaRegiao As New BOPessoaRegiao With {.CodPessoa = codPessoa, .CodRegiao = c.Regiao.CodRegiao}
        pessoaRegiao.Salva()

        Dim perfil As New BOPerfil With {.Nome = prefixo & " Perfil", .TipoDireito = 1}
        perfil.Salva()
        For Each direito In direitos
            Dim direitoPerfil As New BODireitoPerfil With {.CodPerfil = perfil.CodPerfil, .CodDireito = direito}
            direitoPerfil.Salva()
        Next
        Dim usuarioPerfil As New BOUsuarioPerfil With {.CodUsuario = c.Usuario.CodUsuario, .CodPerfil = perfil.CodPerfil}
        usuarioPerfil.Salva()
        Return c
    End Function

    ''' <summary>
    ''' An operational team of the region with its base at the neighbourhood and its ambulance, the
    ''' crew's phone registered for pushes under fcmToken (none when empty), started (InicializacaoEquipe) as the team registry does.
    ''' </summary>
    Public Function NovaEquipe(nome As String, fcmToken As String) As BOEquipe
        Dim tipoEquipe As New BOTipoEquipe With {.Nome = nome & " USB", .Ativo = True, .Medicalizada = False, .Apoio = False, .Ambulatorial = False}
        tipoEquipe.Salva()
        Dim base As New BOBase With {.Nome = nome & " Base", .CodRegiao = Regiao.CodRegiao, .CodBairro = Bairro.CodBairro, .Endereco = "Rua da Base", .Numeral = "5", .Ativo = True}
        base.Salva()
        Dim tipoVeiculo As New BOTipoVeiculo With {.Nome = nome & " Ambulância"}
        tipoVeiculo.Salva()
        Dim veiculo As New BOVeiculo With {.Placa = nome.Replace(" ", "").ToUpper, .Tipo = "A", .CodCentral = Regiao.CodCentral, .CodTipoVeiculo = tipoVeiculo.CodTipoVeiculo, .CodCidade = Bairro.CodCidade, .Ativo = True}
        veiculo.Salva()
        Dim equipe As New BOEquipe With {.Nome = nome, .CodTipoEquipe = tipoEquipe.CodTipoEquipe, .CodCentral = Regiao.CodCentral, .CodBase = base.CodBase,
                                         .CodVeiculo = veiculo.CodVeiculo, .Situacao = eSituacaoEquipe.Operacional, .CodServicoApoio = Servico.CodServico,
                                         .GPSId = "GPS-" & nome, .FcmRegistrationId = fcmToken}
        equipe.Salva()
        ' Its first event, before any mission.
        BOEvento.InicializaEquipe(equipe.CodEquipe.Value, Usuario.CodUsuario.Value)
        equipe.Carrega(equipe.CodEquipe.Value)
        Return equipe
    End Function

    ''' <summary>
    ''' The operator picks the team (Selecionado) and opens a rescue call that sends it at once
    ''' (AbreChamado with a first decision to transport: the Deslocar event). The aid type is the
    ''' diagnosis, as PacienteExistenteSocorro asks (the caller sets it).
    ''' </summary>
    Public Function AbreChamadoComEquipe(paciente As String, equipe As BOEquipe, tipoSocorro As BOTipoSocorro) As SuporteOperacoes.Abertura.ChamadoAberturaDados
        Dim dados = DadosSocorro(paciente, "Atropelamento")
        dados.Decisao = New BODecisao With {.TipoDecisao = eTipoDecisao.Primeira, .Decisao = eDecisoes.Transportar, .CodEquipe = equipe.CodEquipe,
                                            .CodigoAcionamento = eCodigoAcionamento.Codigo1, .CodUsuario = Usuario.CodUsuario, .CodTs = tipoSocorro.CodTs,
                                            .Gravidade = 2, .Medicalizado = False}
        dados.TransfereDadosChamado()
        Assert.True(New BOEvento.FabricaDeEventos().CriaSelecionado(equipe, dados.Decisao, Usuario, eOrigensEventos.SAPHCliente))
        Dim resposta = BOChamado.AbreChamado(dados)
        Assert.True(resposta.Sucesso, Texto(resposta.Mensagens))
        Return dados
    End Function

    ''' <summary>The messages of a refused opening or decision, one text, for an assertion's message.</summary>
    Public Shared Function Texto(mensagens As IEnumerable(Of SuporteOperacoes.RegraMensagemValidacao)) As String
        Return String.Join(" | ", mensagens.Select(Function(m) m.Escopo & ": " & m.Mensagem))
    End Function

    ''' <summary>An aid type chosen on the phone, under a group of its own (team-opened calls take only such a one).</summary>
    Public Shared Function NovoTipoSocorro(nome As String) As BOTipoSocorro
        Dim grupo As New BOTipoSocorro With {.Descricao = nome & " (grupo)", .SelecionarRegLocal = False, .SelecionarRegTelefone = False, .VisualizarRegLocal = True, .VisualizarRegTelefone = True}
        grupo.Salva()
        Dim tipo As New BOTipoSocorro With {.CodPai = grupo.CodTs, .Descricao = nome, .SelecionarRegLocal = False, .SelecionarRegTelefone = True, .VisualizarRegLocal = True, .VisualizarRegTelefone = True}
        tipo.Salva()
        Return tipo
    End Function

    ''' <summary>
    ''' Points the crew-phone pushes at the FCM part of the HTTP stand-in, as README says for FcmV1: the
    ''' app under FcmHelperSAPHMovel's InstanceName, with the test service account of FcmV1.Tests. FcmV1's
    ''' Sender deletes the app after each send, so every push a test waits for needs this first.
    ''' </summary>
    Public Shared Sub CelularesNoStandIn()
        If FirebaseAdmin.FirebaseApp.GetInstance("SAPHMovel") IsNot Nothing Then Return
        AppFcmNoStandIn("SAPHMovel", ContaServicoFcm())
    End Sub

    ''' <summary>The service account of tests/FcmV1.Tests (found from the test assembly), its token_uri at the FCM part of the HTTP stand-in.</summary>
    Public Shared Function ContaServicoFcm() As String
        Dim conta = Newtonsoft.Json.Linq.JObject.Parse(IO.File.ReadAllText(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(CenarioOperacao).Assembly.Location), "..", "..", "..", "..", "FcmV1.Tests", "conta-servico.json")))
        conta("token_uri") = BaseHttp & "/fcm/token"
        Return conta.ToString()
    End Function

    ''' <summary>
    ''' The Firebase app that FcmV1's Sender finds under that name, with that credential and an HttpClientFactory
    ''' that sends https://fcm.googleapis.com/... to the stand-in's /fcm/... (FCM's host is fixed inside FirebaseAdmin).
    ''' </summary>
    Public Shared Sub AppFcmNoStandIn(nome As String, credencial As String)
        FirebaseAdmin.FirebaseApp.Create(New FirebaseAdmin.AppOptions With {
            .Credential = Google.Apis.Auth.OAuth2.GoogleCredential.FromJson(credencial),
            .HttpClientFactory = New FabricaStandIn}, nome)
    End Sub

    ''' <summary>The messages the stand-in has received so far for a device token.</summary>
    Public Shared Function MensagensRecebidas(token As String) As Newtonsoft.Json.Linq.JArray
        Using http As New Net.Http.HttpClient
            Return Newtonsoft.Json.Linq.JArray.Parse(http.GetStringAsync(BaseHttp & "/fcm/_mensagens?token=" & token).Result)
        End Using
    End Function

    ''' <summary>The messages the stand-in received for a device token, waiting up to 15 s for the first (pushes go out on a thread of their own).</summary>
    Public Shared Function MensagensDoCelular(token As String) As Newtonsoft.Json.Linq.JArray
        For i = 1 To 75
            Dim recebidas = MensagensRecebidas(token)
            If recebidas.Count > 0 Then Return recebidas
            Threading.Thread.Sleep(200)
        Next
        Return New Newtonsoft.Json.Linq.JArray
    End Function

    Private Class FabricaStandIn
        Inherits Google.Apis.Http.HttpClientFactory
        Protected Overrides Function CreateHandler(args As Google.Apis.Http.CreateHttpClientArgs) As Net.Http.HttpMessageHandler
            Return New ParaStandIn With {.InnerHandler = MyBase.CreateHandler(args)}
        End Function
    End Class

    Private Class ParaStandIn
        Inherits Net.Http.DelegatingHandler
        Protected Overrides Function SendAsync(pedido As Net.Http.HttpRequestMessage, cancelamento As Threading.CancellationToken) As Threading.Tasks.Task(Of Net.Http.HttpResponseMessage)
            pedido.RequestUri = New Uri(BaseHttp & "/fcm" & pedido.RequestUri.PathAndQuery)
            Return MyBase.SendAsync(pedido, cancelamento)
        End Function
    End Class

    ''' <summary>The opening data of a rescue call at the neighbourhood, with one patient, as the call-taker's screen fills it.</summary>
    Public Function DadosSocorro(paciente As String, descricao As String) As SuporteOperacoes.Abertura.ChamadoAberturaDados
        Dim dados As New SuporteOperacoes.Abertura.ChamadoAberturaDados(
            New BOChamado With {.Motivo = eMotivo.Socorro, .MotivoRegistrado = eMotivo.Socorro, .CodUsuario = Usuario.CodUsuario, .CodServico = Servico.CodServico,
                                .Descricao = descricao, .Telefone = "8133334444", .SolicitanteNome = "Vizinho", .Relacao = eRelacaoChamados.Proprio},
            New BOLocal With {.CodBairro = Bairro.CodBairro, .Endereco = "Rua da Aurora", .Numeral = "10", .Referencia = "Em frente à praça"},
            Nothing,
            New BOPaciente With {.Nome = paciente, .Sexo = "F", .Idade = 70, .IdentIgnorada = False, .TipoCliente = eTipoCliente.Paciente})
        dados.TransfereDadosChamado()
        Return dados
    End Function

End Class
