Imports EVTADOR.APP192

''' <summary>
''' The citizen app 192, its calls and its chat with the regulation desk.
''' </summary>
Public Class App192Tests

    Private Shared Function NovoChamado(sDescricao As String) As BOChamado
        ' Saves a call in situation Missao, started 30 minutes ago, for user 1. Each test gets its
        ' own call, so filters by CodChamado see only that test's messages.
        Dim oChamado As New BOChamado With {.CodUsuario = 1, .Descricao = sDescricao, .HoraInicio = Now.AddMinutes(-30),
            .Motivo = 1, .MotivoRegistrado = 1, .Relacao = 1, .Situacao = eSituacaoChamado.Missao}
        oChamado.Salva()
        Return oChamado
    End Function

    <Fact>
    Public Sub EncerrarChamadoDoChatEnviaAMensagemDeEncerramento()
        Banco.Inicializa()
        ' DefineParametro returns an action that restores the parameter. The Finally block runs
        ' it, so later tests see the previous closing text.
        Dim oDesfazMensagem = DefineParametro(eParametros.APP192MensagemEncerramento, eTiposValorParametro.TextoLongo, "Atendimento App192 encerrado")
        ' Stays Nothing until the credential parameter is defined, which is why the Finally block
        ' calls it through ?.Invoke.
        Dim oDesfazCredencial As Action = Nothing
        Try
            ' A new Guid in FcmRegistration keeps the messages received for this registration
            ' apart from those of other runs.
            Dim oConversa As New BOAPPConversaCompletada With {.Nome = "Cidadão App192", .Telefone1 = "81988885353", .Queixa = "Dor no peito", .FcmRegistration = "fcm-app192-" & Guid.NewGuid().ToString("N")}
            oConversa.Insere()
            Dim oChamado As BOChamado = NovoChamado("Chamado App192 chat")
            ' This BOAPPChamado row ties the call to the app conversation. The next test shows
            ' that a call without such a row closes with no message.
            Call New BOAPPChamado With {.CodChamado = oChamado.CodChamado, .CodAppConversaCompletada = oConversa.CodAPPConversaCompletada, .Identificador = "app-chat"}.Salva()
            ' Sentido 1 is an incoming message. The closing message is written with Sentido 2,
            ' which is how the assert below picks it out.
            Dim oRecebida As New BOConversaMensagem With {.CodChamado = oChamado.CodChamado, .Sentido = 1, .Mensagem = "Preciso de ajuda", .HorarioRegistro = Now, .Acao = 0, .Erros = 0}
            oRecebida.Salva()
            Assert.True(oRecebida.CodConversaMensagem.HasValue)

            ' Closing the call adds the parameter's text as an outgoing message, so the call then
            ' holds two: the received one and the closing one.
            Assert.True(oChamado.EncerraChamado())

            Dim lMensagens As List(Of BOConversaMensagem) = BOConversaMensagem.CarregaArray(New FiltroConversaMensagem With {.CodChamado = oChamado.CodChamado})
            Assert.Equal(2, lMensagens.Count)
            Dim oSaida As BOConversaMensagem = lMensagens.Single(Function(m) m.Sentido = 2)
            Assert.Equal("Atendimento App192 encerrado", oSaida.Mensagem)
            ' The closing message is saved with CodUsuarioRemetente -1 instead of a user's code.
            Assert.Equal(-1, oSaida.CodUsuarioRemetente)

            ' The calling application pushes it to the app: FCMHelperApp192 (credential from PARAMETROS, encrypted as
            ' it reads it) and 004's NotificacaoChamar192, through the Firebase app under the helper's InstanceName.
            oDesfazCredencial = DefineParametro(eParametros.APP192FCMCredencial, eTiposValorParametro.TextoLongo, Cifra("<FCM_CRYPTO_PASSWORD>", CenarioOperacao.ContaServicoFcm()))
            Dim oHelper As New FCMHelperApp192(My.Computer.Name)
            ' Registers the Firebase app under the helper's InstanceName and Credential before the
            ' notification is sent through it.
            CenarioOperacao.AppFcmNoStandIn(oHelper.InstanceName, oHelper.Credential)
            ' Enviar returns a task, and Wait blocks until the send has completed, so the received
            ' messages can be read on the next line.
            Call New FcmV1.NotificacaoChamar192(oHelper) With {.RegistrationId = oConversa.FcmRegistration, .Titulo = "192", .Corpo = oSaida.Mensagem,
                .CodConversaMensagem = oSaida.CodConversaMensagem.Value, .HorarioRegistro = oSaida.HorarioRegistro.Value, .Mensagem = oSaida.Mensagem}.Enviar().Wait()
            Dim sRecebidas As String = CenarioOperacao.MensagensRecebidas(oConversa.FcmRegistration).ToString()
            ' The received payload must carry both the closing text and the message key. The key
            ' is compared without regard to case.
            Assert.Contains("Atendimento App192 encerrado", sRecebidas)
            Assert.Contains(oSaida.CodConversaMensagem.Value.ToString(), sRecebidas, StringComparison.OrdinalIgnoreCase)
            ' HorarioEnviadaNula selects outgoing messages not yet marked as sent. The closing
            ' message is the only match until HorarioEnviada is set and saved, after which none
            ' match.
            Dim oFiltroPendentes As New FiltroConversaMensagem With {.CodChamado = oChamado.CodChamado, .Sentido = 2, .HorarioEnviadaNula = True}
            Assert.Single(BOConversaMensagem.CarregaArray(oFiltroPendentes))
            oSaida.HorarioEnviada = Now
            oSaida.Salva()
            Assert.Empty(BOConversaMensagem.CarregaArray(oFiltroPendentes))
        Finally
            ' Both restores run even when an assert fails. The credential's restore runs only if
            ' that parameter was set.
            oDesfazMensagem()
            oDesfazCredencial?.Invoke()
        End Try
    End Sub

    <Fact>
    Public Sub MensagemComCarimboAntigoERecusadaEChamadoSemChatNaoGanhaMensagem()
        Banco.Inicializa()
        Dim oChamado As BOChamado = NovoChamado("Chamado App192 carimbo")
        Dim oMensagem As New BOConversaMensagem With {.CodChamado = oChamado.CodChamado, .Sentido = 1, .Mensagem = "Oi", .HorarioRegistro = Now, .Acao = 0, .Erros = 0}
        oMensagem.Salva()
        ' Two objects over the same row. oLeitora saves first, which changes the stored TSTAMP
        ' that oCopia read on loading.
        Dim oCopia As New BOConversaMensagem, oLeitora As New BOConversaMensagem
        Assert.True(oCopia.Carrega(oMensagem.CodConversaMensagem.Value))
        oLeitora.Carrega(oMensagem.CodConversaMensagem.Value)
        oLeitora.HorarioLida = Now
        oLeitora.Salva()
        ' The copy was read before the other save: its TSTAMP no longer matches, until UpdateStamp reads it again.
        oCopia.HorarioRecebida = Now
        Assert.Throws(Of ApplicationException)(Sub() oCopia.Salva())
        ' After UpdateStamp, the same save with the new HorarioRecebida goes through without an
        ' exception.
        oCopia.UpdateStamp()
        oCopia.Salva()

        ' A call with no app chat closes without a message.
        Assert.True(oChamado.EncerraChamado())
        ' The received message is still the only one: no closing message is added for a call with
        ' no app chat.
        Assert.Single(BOConversaMensagem.CarregaArray(New FiltroConversaMensagem With {.CodChamado = oChamado.CodChamado}))
    End Sub

    <Fact>
    Public Sub LigacaoDoAppMaisRecenteFiltroEValidade()
        Banco.Inicializa()
        ' Six hex characters of a new Guid keep the key unique, so CarregaArray by key returns
        ' only this test's two calls.
        Dim sChave As String = "App" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim oPrimeira As New BOAPPLigacao With {.Chave1 = sChave, .FcmRegistration = "fcm-app192", .Identificador = "app-ligacao-1", .Nome = "Maria App192",
            .Telefone1 = "81977775353", .Telefone2 = "", .Logradouro = "Rua da Aurora", .Numero = "53", .Cidade = "Recife", .UF = "PE"}
        oPrimeira.Salva()
        Dim oSegunda As New BOAPPLigacao With {.Chave1 = sChave, .FcmRegistration = "fcm-app192", .Identificador = "app-ligacao-2", .Nome = "Maria App192",
            .Telefone1 = "81977775353", .Telefone2 = ""}
        oSegunda.Salva()
        ' Salva does not read the new key back: the calls are found by their key.
        Dim aLigacoes As BOAPPLigacao() = BOAPPLigacao.CarregaArray(New FiltroAppLigacao With {.Chave = sChave})
        Dim nPrimeira As Integer = aLigacoes.Single(Function(l) l.Identificador = "app-ligacao-1").CodAPPLigacao.Value
        Dim nSegunda As Integer = aLigacoes.Single(Function(l) l.Identificador = "app-ligacao-2").CodAPPLigacao.Value
        ' Backdating the first call's insertion by 40 minutes makes the second call the most
        ' recent. It also puts the first past the lifetime checked further down.
        DBControl.ExecuteSQL("UPDATE APP_LIGACOES SET DATAHORA_INSERCAO = DATEADD(minute, -40, GETDATE()) WHERE COD_APP_LIGACAO = " & nPrimeira, eDatabases.Producao)

        ' Both calls share the key, and the one with the later insertion time is returned.
        Assert.Equal("app-ligacao-2", BOAPPLigacao.CarregaLigacaoMaisRecente(sChave).Identificador)
        Dim oLida As New BOAPPLigacao
        Assert.True(oLida.Carrega(nPrimeira))
        ' Matches the fragment "7777" of Telefone1, "maria" against "Maria App192" regardless of
        ' case, and "aurora 53" against street plus number. A different name fails even with an
        ' empty third argument.
        Assert.True(oLida.AtendeFiltro("7777", "maria", "aurora 53"))
        Assert.False(oLida.AtendeFiltro("7777", "joão", ""))
        ' A three-letter UF is refused by the setter itself, with ApplicationException.
        Assert.Throws(Of ApplicationException)(Sub() oLida.UF = "PER")

        ' Calls older than the 30 minutes they live are removed; the recent one stays.
        BOAPPLigacao.RemoveLigacoesNaoUtilizadas()
        Assert.False(New BOAPPLigacao().Carrega(nPrimeira))
        Assert.True(New BOAPPLigacao().Carrega(nSegunda))
        ' FcmRegistration is required. Salva without it throws, and the message names the field's
        ' label.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() Call New BOAPPLigacao With {.Chave1 = "App192-x", .Identificador = "app"}.Salva())
        Assert.Equal("Fcm Registration: Campo obrigatório não preenchido.", ex.Message)
    End Sub

    <Fact>
    Public Sub ChatMontaOChamadoComOEnderecoDaCidadeEAIdade()
        Banco.Inicializa()
        ' The template parameter is JSON with default Descricao and Telefone. The asserts show
        ' that the conversation's phone and complaint replace them.
        Dim oDesfaz = DefineParametro(eParametros.APP192ChamadoModelo, eTiposValorParametro.TextoLongo, "{""Descricao"":""Modelo App192"",""Telefone"":""0000""}")
        Try
            Dim oConversa As New BOAPPConversaCompletada With {.Nome = "José App192", .Telefone1 = "81966665353", .Queixa = "Falta de ar",
                .UF = "PE", .Cidade = "RECIFE", .Bairro = "boa viagem", .Logradouro = "Av. Boa Viagem", .Numero = "5300", .Referencia = "",
                .Latitude = -8.12, .Longitude = -34.9, .Sexo = "M", .DataNascimento = Today.AddYears(-40).AddMonths(-3)}
            ' GeraDadosAbertura builds the call, origin, patient and observations from the
            ' conversation, with the given user.
            Dim oDados = MontadorChamadoChat.GeraDadosAbertura(oConversa, New BOUsuario With {.CodUsuario = 1})

            Assert.Equal("81966665353", oDados.Chamado.Telefone)
            Assert.Equal("Falta de ar", oDados.Chamado.Descricao)
            ' With Latitude and Longitude set, the origin gets GpsQualidade 7 and its marker keeps
            ' the latitude as given.
            Assert.Equal(1, oDados.Origem.CodBairro)
            Assert.Equal(7, oDados.Origem.GpsQualidade)
            Assert.Equal(-8.12, oDados.Origem.InfoGPS.Marcador.GpsLat)
            ' A birth date 40 years and 3 months back gives Idade 40 and Meses 3.
            Assert.Equal(40, oDados.Paciente.Idade)
            Assert.Equal(3, oDados.Paciente.Meses)
            ' A patient with a name is not marked IdentIgnorada.
            Assert.False(oDados.Paciente.IdentIgnorada)

            ' A city the state does not hold keeps the template's neighbourhood and no GPS point.
            oConversa.Cidade = "Olinda App192"
            ' GPSSituacao 0 is the same value the next test gets when no position is sent at all.
            Assert.Equal(0, MontadorChamadoChat.GeraDadosAbertura(oConversa, New BOUsuario With {.CodUsuario = 1}).Origem.GPSSituacao)
        Finally
            oDesfaz()
        End Try
    End Sub

    <Fact>
    Public Sub ChatSemBairroNumeroNemPosicaoAbreOChamadoNaCidade()
        Banco.Inicializa()
        Dim oDesfaz = DefineParametro(eParametros.APP192ChamadoModelo, eTiposValorParametro.TextoLongo, "{""Descricao"":""Modelo App192"",""Telefone"":""0000""}")
        Try
            ' The app leaves neighbourhood, number, reference and position empty: Recife has no "centro", so its first one.
            Dim oConversa As New BOAPPConversaCompletada With {.Nome = "Ana App192", .Telefone1 = "81955555353", .UF = "PE", .Cidade = "Recife", .Logradouro = "Rua do Sol"}
            Dim oDados = MontadorChamadoChat.GeraDadosAbertura(oConversa, New BOUsuario With {.CodUsuario = 1})

            ' Even with no neighbourhood given, the origin gets CodBairro 1.
            Assert.Equal(1, oDados.Origem.CodBairro)
            ' A missing number comes through as an empty Numeral, not Nothing.
            Assert.Equal("", oDados.Chamado.Numeral)
            ' Without coordinates, GPSSituacao stays 0.
            Assert.Equal(0, oDados.Origem.GPSSituacao)
        Finally
            oDesfaz()
        End Try
    End Sub

    <Fact>
    Public Sub ChatSemBairroNemNomeLevaAsObservacoesAoChamado()
        Banco.Inicializa()
        Dim oDesfaz = DefineParametro(eParametros.APP192ChamadoModelo, eTiposValorParametro.TextoLongo, "{""Descricao"":""Modelo App192"",""Telefone"":""0000""}")
        Try
            ' No neighbourhood and no name: the typed address and the note on the patient's name go with the call.
            Dim oConversa As New BOAPPConversaCompletada With {.Telefone1 = "81944445353", .UF = "PE", .Cidade = "Recife", .Logradouro = "Rua da Aurora"}
            Dim oDados = MontadorChamadoChat.GeraDadosAbertura(oConversa, New BOUsuario With {.CodUsuario = 1})

            ' Observacoes(0) carries the typed street, so the address observation comes before the
            ' one about the name.
            Assert.Equal(2, oDados.Observacoes.Count)
            Assert.Contains("Rua da Aurora", oDados.Observacoes(0).Obs)
        Finally
            oDesfaz()
        End Try
    End Sub

End Class
