''' <summary>
''' The patient report (boletim): its print, download and e-mail requests, the queue of reports
''' e-mailed to hospitals, and the consent terms signed for the patient.
''' </summary>
Public Class BoletimTests

    ''' <summary>
    ''' Saves a call in the Missao situation, then one patient under it. The call is saved first
    ''' because Salva fills its CodChamado, and the patient takes that code.
    ''' </summary>
    Private Shared Function NovoPaciente(sNome As String) As BOPaciente
        Dim oChamado As New BOChamado With {.CodUsuario = 1, .Descricao = "Chamado " & sNome, .HoraInicio = Now, .Motivo = 1, .MotivoRegistrado = 1, .Relacao = 1, .Situacao = eSituacaoChamado.Missao}
        oChamado.Salva()
        Dim oPaciente As New BOPaciente With {.CodChamado = oChamado.CodChamado, .Nome = sNome, .IdentIgnorada = False, .Ordem = 1, .Sexo = "M", .Situacao = 1, .TipoCliente = 1}
        oPaciente.Salva()
        Return oPaciente
    End Function

    ''' <summary>
    ''' The request asks for both an e-mail and a physical copy. It stays pending until both are
    ''' marked, and the e-mail mark is accepted only once.
    ''' </summary>
    <Fact>
    Public Sub PedidoDoBoletimMarcaEmailECopiaUmaVezSo()
        Banco.Inicializa()
        Dim oPaciente As BOPaciente = NovoPaciente("Paciente Boletim")
        ' The team that asked for the report.
        DBControl.ExecuteSQL("INSERT INTO EQUIPES (NOME, SITUACAO) VALUES ('Equipe Boletim " & oPaciente.CodPaciente.Value & "', 3)", eDatabases.Producao)
        ' The team is read back by its name. The patient code inside the name keeps it unique from
        ' one run to the next, so Rows(0) is the row just inserted.
        Dim nEquipe As Integer = CInt(DBControl.CarregaDT("SELECT COD_EQUIPE FROM EQUIPES WHERE NOME = 'Equipe Boletim " & oPaciente.CodPaciente.Value & "'", Nothing).Rows(0)(0))
        ' The signature is a short non-empty byte array, enough to pass the required-field check
        ' that the last assertion shows failing.
        Dim oPedido As New BOImpressaoBoletim With {.CodPaciente = oPaciente.CodPaciente, .CodEquipeSolicitacao = nEquipe, .Assinatura = New Byte() {137, 80, 78, 71},
            .DatahoraSolicitacao = Now, .Documento = "4040", .Responsavel = "Filha Boletim", .TipoPessoa = SAPHPBO.Enumeradores.BoletimAPH.ImpressaoBoletim.eTipoPessoa.ResponsavelPaciente, .SolicitacaoEmail = True, .SolicitacaoCopiaFisica = True,
            .SolicitacaoDownload = False, .DestinatarioEmail = "familia@boletim.example"}
        oPedido.Salva()
        Dim oLido As New BOImpressaoBoletim
        ' CarregaAK1 finds the request by its patient code and returns True when the row exists.
        ' This loaded copy supplies the CodImpressaoBoletim that the marks below need.
        Assert.True(oLido.CarregaAK1(oPaciente.CodPaciente))
        ' ComPendencia = True keeps only requests with a delivery still outstanding. The call code
        ' narrows the query to this test's single request.
        Dim oFiltro As New FiltroConsultaImpressaoBoletim With {.ListaCodChamado = New List(Of Integer) From {oPaciente.CodChamado.Value}, .ComPendencia = True}
        Dim oPendente As BOConsultaImpressaoBoletim = BOConsultaImpressaoBoletim.Consulta(oFiltro).Single()
        Assert.Equal("Paciente Boletim", oPendente.PacienteNome)
        Assert.Equal("Pendente", oPendente.Situacao)

        BOImpressaoBoletim.MarcaEmail(oLido.CodImpressaoBoletim, 1, Now)
        ' A second e-mail mark on the same request raises an ApplicationException whose message
        ' starts with the already-sent text.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() BOImpressaoBoletim.MarcaEmail(oLido.CodImpressaoBoletim, 1, Now))
        Assert.StartsWith("O email já foi enviado por", ex.Message)
        ' After the e-mail the request is still pending, because the physical copy is still owed.
        Assert.Single(BOConsultaImpressaoBoletim.Consulta(oFiltro))
        BOImpressaoBoletim.MarcaCopiaFisica(oLido.CodImpressaoBoletim, 1, Now)
        ' Once both requested deliveries are marked, the request leaves the pending query.
        Assert.Empty(BOConsultaImpressaoBoletim.Consulta(oFiltro))
        oFiltro.ComPendencia = False
        ' Without the pending restriction the same request is listed, now in the Ok situation.
        Dim oEntregue As BOConsultaImpressaoBoletim = BOConsultaImpressaoBoletim.Consulta(oFiltro).Single()
        Assert.Equal("Ok", oEntregue.Situacao)
        ' The e-mail mark kept the user code that was passed to MarcaEmail (1).
        Assert.Equal(1, oEntregue.ImpressaoBoletim.CodUsuarioEmail)

        ' A request with no signature is refused before it reaches the database.
        ex = Assert.Throws(Of ApplicationException)(Sub() Call New BOImpressaoBoletim With {.CodPaciente = oPaciente.CodPaciente}.Salva())
        ' The expected text is the localized required-field template, filled with the signature
        ' column's label.
        Assert.Equal(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmImpressoesBoletinsColASSINATURA")), ex.Message)
    End Sub

    <Fact>
    Public Sub EnvioAoHospitalContaErrosAteOMaximo()
        Banco.Inicializa()
        Dim oPaciente As BOPaciente = NovoPaciente("Paciente Boletim envio")
        ' MaximoErros is shared state, so its value is kept here and restored in Finally. Set to
        ' 2, it makes the second failure final.
        Dim nMaximo As Integer = BOBoletimEnvio.MaximoErros
        Try
            BOBoletimEnvio.MaximoErros = 2
            ' Event codes come from the patient code so they stay unique. For patient 7 they are
            ' 71 and 72, and CarregaAK1 later finds each send by its event code.
            For Each nEvento In {oPaciente.CodPaciente.Value * 10 + 1, oPaciente.CodPaciente.Value * 10 + 2}
                Call New BOBoletimEnvio With {.CodEvento = nEvento, .CodHospital = 40, .CodPaciente = oPaciente.CodPaciente, .EmailDestino = "uti@hospital.example",
                    .Erros = 0, .Horario = Now, .HorarioRegistro = Now, .Situacao = eBoletimSituacaoEnvio.AguardandoEnvio}.Salva()
            Next
            Dim oFalha As New BOBoletimEnvio
            Assert.True(oFalha.CarregaAK1(oPaciente.CodPaciente.Value * 10 + 1))
            ' First error: the count is 1, below the maximum of 2, so the send stays
            ' AguardandoEnvio.
            oFalha.RegistraErro("SMTP recusou")
            Assert.Equal(CInt(eBoletimSituacaoEnvio.AguardandoEnvio), oFalha.Situacao)
            oFalha.Carrega(oFalha.CodBoletimEnvio.Value)
            ' Second error: the count reaches 2, equal to MaximoErros, so the situation turns to
            ' Erro. Mensagem keeps only the latest text.
            oFalha.RegistraErro("SMTP recusou de novo")
            Dim oLido As New BOBoletimEnvio
            oLido.Carrega(oFalha.CodBoletimEnvio.Value)
            Assert.Equal({2, CInt(eBoletimSituacaoEnvio.Erro)}, {oLido.Erros.Value, oLido.Situacao.Value})
            Assert.Equal("SMTP recusou de novo", oLido.Mensagem)

            Dim oSucesso As New BOBoletimEnvio
            oSucesso.CarregaAK1(oPaciente.CodPaciente.Value * 10 + 2)
            ' RegistraSucesso marks only the second send. The query by patient and Enviado then
            ' returns that send alone, not the failed one.
            oSucesso.RegistraSucesso()
            Dim aEnviados = BOBoletimEnvio.CarregaArray(New FiltroBoletimEnvio With {.CodPaciente = oPaciente.CodPaciente, .Situacao = eBoletimSituacaoEnvio.Enviado})
            Assert.Equal(oSucesso.CodBoletimEnvio, aEnviados.Single().CodBoletimEnvio)
        Finally
            BOBoletimEnvio.MaximoErros = nMaximo
        End Try
    End Sub

    <Fact>
    Public Sub TermoAceitoPeloPacienteComAssinatura()
        Banco.Inicializa()
        Dim oPaciente As BOPaciente = NovoPaciente("Paciente Boletim termo")
        ' The patient code in the term's name keeps it unique from run to run.
        Dim oTermo As New BOTermoBoletim With {.Nome = "Termo Boletim " & oPaciente.CodPaciente.Value, .Texto = "Autorizo o atendimento.", .Ativo = True}
        oTermo.Salva()
        ' Other active terms may already exist, so the test only requires a non-empty result.
        Assert.NotEmpty(BOTermoBoletim.CarregaArray(New FiltroTermoBoletim With {.Ativo = True}))
        Dim oAceite As New BOTermoPaciente With {.CodPaciente = oPaciente.CodPaciente, .CodTermoBoletim = oTermo.CodTermoBoletim, .Datahora = Now}
        oAceite.Salva()
        Dim oLido As New BOTermoPaciente
        ' The acceptance is found by patient code, and it points to the term just saved.
        Assert.True(oLido.CarregaAK1(oPaciente.CodPaciente))
        Assert.Equal(oTermo.CodTermoBoletim, oLido.CodTermoBoletim)

        Call New BOTermoAssinatura With {.CodTermoPaciente = oLido.CodTermoPaciente, .TipoPessoa = 2, .Assinatura = New Byte() {1, 2, 3}, .Documento = "4040", .Responsavel = "Filha Boletim"}.Salva()
        Dim oAssinatura As New BOTermoAssinatura
        ' The signature's alternate key is the acceptance code together with the person type (2
        ' here).
        Assert.True(oAssinatura.CarregaAK1(oLido.CodTermoPaciente, 2))
        Assert.Equal(New Byte() {1, 2, 3}, oAssinatura.Assinatura)
        ' The filter by patient reaches the signature through its acceptance and finds exactly
        ' one.
        Assert.Single(BOTermoAssinatura.CarregaArray(New FiltroTermoAssinatura With {.CodPaciente = oPaciente.CodPaciente}))
        ' This signature also lacks TipoPessoa and has an empty byte array, yet the refusal
        ' message names Documento.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() Call New BOTermoAssinatura With {.CodTermoPaciente = oLido.CodTermoPaciente, .Assinatura = New Byte() {}}.Salva())
        Assert.Equal("Documento: Campo obrigatório não preenchido.", ex.Message)
    End Sub

End Class
