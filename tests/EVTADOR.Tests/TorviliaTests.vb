Imports SAPHPBO.Enumeradores
Imports System.Reflection
Imports EVTADOR.Torvilia
Imports RedeAssistencial.Modelo.Pactuacao.V1
Imports RedeAssistencial.Modelo.Referencia.V1

''' <summary>
''' The regional health network (Torvilia): referrals and team restrictions marked from decisions and events,
''' restrictions sent to the network's API, the reference-hospital search and the code maps and incidents, against
''' the /rede and /cnes parts of the HTTP stand-in (API settings in Producao.sql's PARAMETROS).
''' </summary>
Public Class TorviliaTests

    ' Establishments of the stand-in's data: 0000101 with two entry doors, 0000102 without.
    Private Const Cnes101 As String = "0000101", Cnes102 As String = "0000102"
    Private Shared ReadOnly PortaAdulto As New Guid("00000008-0000-0000-0000-000000000001")
    Private Shared ReadOnly PortaPediatrica As New Guid("00000008-0000-0000-0000-000000000002")

    <Fact>
    Public Sub PesquisaDeReferenciasComHospitaisAssociados()
        Banco.Inicializa()
        ' Two new hospitals: one for the establishment as a whole and one for its adult door.
        Dim hospital = NovoHospital("Torvilia São Lucas"), porta = NovoHospital("Torvilia São Lucas Adulto")
        ' A link without IdESPortaEntrada ties the hospital to the whole establishment. The link
        ' with it ties the other hospital to that door only.
        Dim vinculos = {New BOTorviliaES With {.CodHospital = hospital, .Cnes = Cnes101},
                        New BOTorviliaES With {.CodHospital = porta, .Cnes = Cnes101, .IdESPortaEntrada = PortaAdulto}}
        ' The Finally removes only links that got a code, so a failure before or during saving
        ' leaves no rows behind for other tests.
        Try
            For Each v In vinculos
                v.Salva()
            Next
            Dim pesquisa As New PesquisaReferencias
            pesquisa.Pesquisa(New OpcoesPesquisaReferenciaPaciente With {.Uf = "PE"})

            ' One row for the establishment and one for its linked door; the unlinked door and 0000102 give none.
            Dim linhas = pesquisa.ResultadoExibicao
            ' Rows come in order: the establishment first, then the door.
            Assert.Equal({hospital, porta}, linhas.Select(Function(x) x.Hospital.CodHospital.Value))
            ' A door row's name is the establishment's name and the door's name, joined by a
            ' hyphen.
            Assert.Equal("Hospital São Lucas do Norte-Emergência Adulto", linhas(1).EstabelecimentoSaudeComPorta)
            Assert.Equal("Alta complexidade cardiovascular", linhas(0).Habilitacao)
            Assert.Equal("Operacional", linhas(0).Situacao)
            Assert.Equal("12 Km", linhas(0).DistanciaKm)
            Assert.Equal("Recife", linhas(0).Municipio)
            Assert.Equal(-8.0476, linhas(0).Latitude, 6)
            Assert.Equal(-34.877, linhas(0).Longitude, 6)

            ' What has no hospital of its own is registered as an incident, with its e-mail text.
            Dim semHospital As New BOTorviliaIncidente
            ' Incidents are found by type, today's date and the reference, which here is the bare
            ' CNES.
            Assert.True(semHospital.CarregaAK1(BOTorviliaIncidente.eTipoIncidente.CnesNaoAssociado, Date.Today, Cnes102))
            Assert.Equal("SAPH - Cnes sem hospital associado - " & Cnes102, semHospital.Mail().Assunto)
            ' The unlinked pediatric door gets an incident of its own, referenced as the CNES, a
            ' hyphen and the door GUID.
            Assert.True(New BOTorviliaIncidente().CarregaAK1(BOTorviliaIncidente.eTipoIncidente.CnesNaoAssociado, Date.Today, $"{Cnes101}-{PortaPediatrica}"))

            ' A CNES the registry doesn't know: Nothing, and its incident.
            Assert.Null(pesquisa("9999999"))
            Assert.True(New BOTorviliaIncidente().CarregaAK1(BOTorviliaIncidente.eTipoIncidente.CnesInexistentePacutado, Date.Today, "9999999"))
        Finally
            For Each v In vinculos.Where(Function(x) x.CodTorviliaES.HasValue)
                v.Remove()
            Next
        End Try
    End Sub

    <Fact>
    Public Sub DecisaoMarcaOEncaminhamentoDoPaciente()
        Banco.Inicializa()
        ' DefineParametro turns the referral switch on and returns the action that restores it,
        ' which runs in the Finally.
        Dim desfaz = DefineParametro(eParametros.TorviliaEncaminhamentosUtilizar, eTiposValorParametro.Bit, True)
        Dim hospital = NovoHospital("Torvilia Destino"), semVinculo = NovoHospital("Torvilia Sem vínculo")
        Dim es As New BOTorviliaES With {.CodHospital = hospital, .Cnes = Cnes101}
        es.Salva()
        Try
            ' A random nine-digit patient code keeps this referral apart from others. The referral
            ' is looked up by this code as text.
            Dim paciente As New BOPaciente With {.CodPaciente = New Random().Next(100000000, 999999999)}
            ' The destination is a new place row that points at the hospital, so the decision
            ' reaches the hospital through this place.
            Dim chamado As New BOChamado With {.Motivo = eMotivo.Socorro, .CodDestino = NovoLocal(hospital)}
            ' The agreement is for 0000101, the same establishment as the destination's, so its id
            ' is kept.
            Dim detalhe As New PactuacaoDetalhe With {.Cnes = Cnes101, .IdHabilitacao = Guid.NewGuid()}

            ' Regulated decision 6 to a hospital with an establishment: update, with the agreement chosen for it.
            ControleEncaminhamento.AvaliaDecisao(New BODecisao With {.CodDecisao = 61, .TipoDecisao = eTipoDecisao.Segunda, .Decisao = eDecisoes.RemocaoNecessariaEPossivel}, paciente, chamado, detalhe, Nothing)
            Dim enc = Encaminhamento(paciente)
            Assert.Equal(1, enc.Acao)
            Assert.Equal(Cnes101, enc.Cnes)
            Assert.Equal(hospital, enc.CodHospital)
            Assert.Equal(61, enc.CodDecisao)
            Assert.Equal(detalhe.IdHabilitacao, enc.IdHabilitacao)

            ' An agreement of another establishment is not kept.
            ControleEncaminhamento.AvaliaDecisao(New BODecisao With {.CodDecisao = 62, .TipoDecisao = eTipoDecisao.Segunda, .Decisao = eDecisoes.RemocaoNecessariaEPossivel}, paciente, chamado,
                                                 New PactuacaoDetalhe With {.Cnes = Cnes102, .IdHabilitacao = Guid.NewGuid()}, Nothing)
            ' The destination is still the 0000101 hospital, so the id from the 0000102 agreement
            ' is cleared rather than stored.
            Assert.Null(Encaminhamento(paciente).IdHabilitacao)

            ' A new destination with an establishment of its own moves the referral there.
            Dim outro = NovoHospital("Torvilia Outro destino")
            Dim esOutro As New BOTorviliaES With {.CodHospital = outro, .Cnes = Cnes102}
            ' The link exists only while the decision is evaluated. The referral still shows
            ' 0000102 after the link is removed, so the CNES is stored on the referral and not
            ' read again.
            esOutro.Salva()
            chamado.CodDestino = NovoLocal(outro)
            ControleEncaminhamento.AvaliaDecisao(New BODecisao With {.CodDecisao = 62, .TipoDecisao = eTipoDecisao.Segunda, .Decisao = eDecisoes.RemocaoNecessariaEPossivel}, paciente, chamado, Nothing, Nothing)
            esOutro.Remove()
            Assert.Equal(Cnes102, Encaminhamento(paciente).Cnes)

            ' A destination whose hospital has no establishment removes the referral, and it stays removed.
            chamado.CodDestino = NovoLocal(semVinculo)
            ControleEncaminhamento.AvaliaDecisao(New BODecisao With {.CodDecisao = 63, .TipoDecisao = eTipoDecisao.Segunda, .Decisao = eDecisoes.RemocaoNecessariaEPossivel}, paciente, chamado, Nothing, Nothing)
            ' Acao 2 marks the referral as removed.
            Assert.Equal(2, Encaminhamento(paciente).Acao)
            ' Updating the referral from the patient's code alone does not bring it back.
            ControleEncaminhamento.AtualizaEncaminhamentoSeHouver(paciente.CodPaciente.Value, Nothing)
            Assert.Equal(2, Encaminhamento(paciente).Acao)

            ' Decisions that don't regulate leave it as it is.
            Dim registro = Encaminhamento(paciente).HorarioRegistro
            ' A first-type decision does not regulate.
            ControleEncaminhamento.AvaliaDecisao(New BODecisao With {.CodDecisao = 64, .TipoDecisao = eTipoDecisao.Primeira, .Decisao = eDecisoes.RemocaoNecessariaEPossivel}, paciente, chamado, Nothing, Nothing)
            Assert.Equal(registro, Encaminhamento(paciente).HorarioRegistro)
            ' The code ends at 62: neither the removal by 63 nor decision 64 left its code on the
            ' referral.
            Assert.Equal(62, Encaminhamento(paciente).CodDecisao)
        Finally
            es.Remove()
            desfaz()
            ' The switch's cached value is cleared too, or later tests would still see the switch
            ' on.
            EsqueceChave("_torviliaEncaminhamentosUtilizar")
        End Try
    End Sub

    <Fact>
    Public Sub RestricaoDaEquipeBloqueadaVaiParaARede()
        Banco.Inicializa()
        ' The restriction switch is on for this test only. The Finally restores it and clears its
        ' cached value.
        Dim desfaz = DefineParametro(eParametros.TorviliaRestricoesUtilizar, eTiposValorParametro.Bit, True)
        Try
            ' A random seven-digit CNES, which the network copy is later checked against.
            Dim cnes = CStr(New Random().Next(1000000, 9999999))
            Dim usuario = NovoUsuario()
            Dim codEquipe = NovaEquipe(cnes)
            Dim bloqueio As New BOEvento With {.CodEquipe = codEquipe, .CodUsuario = usuario, .Datahora = New Date(2024, 5, 10, 10, 0, 0), .Evento = eEventos.Ocorrencia, .Descricao = "Viatura em manutenção"}
            bloqueio.Salva()

            ' Available (1) to blocked (2): an open restriction to send.
            Dim equipe As New BOEquipe
            equipe.Carrega(codEquipe)
            ' Only the object changes here. The team's row still holds SITUACAO 1 from NovaEquipe.
            equipe.Situacao = 2
            ControleRestricao.AvaliaEvento(equipe, bloqueio, Nothing)
            ' Exactly one restriction exists for the team. It is open (Acao 1) and tied to the
            ' blocking event.
            Dim r = Restricoes(codEquipe).Single()
            Assert.Equal(1, r.Acao)
            Assert.Equal(bloqueio.CodEvento, r.CodEvento)

            ' The calling program sends it and keeps the network's id.
            Dim operacoes = TorviliaManager.CriaOperacoesRestricao()
            ' The local row is turned into the network's model. Inserting it sets restricao.Id,
            ' which is used to read it back.
            Dim restricao = ControleRestricao.CriaRestricaoTorvilia(r)
            operacoes.InsereRestricao(restricao)
            Dim naRede = operacoes.CarregaRestricao(restricao.Id.Value)
            Assert.Equal(cnes, naRede.Cnes)
            Assert.Equal("Viatura em manutenção", naRede.Justificativa)
            ' The creator's name is the user's login, which NovoUsuario sets to torvilia- plus the
            ' user's code.
            Assert.Equal("torvilia-" & usuario, naRede.NomeUsuarioCriacao)
            ' The expected end, 14:00, is four hours after the event's 10:00.
            Assert.Equal(New Date(2024, 5, 10, 14, 0, 0), naRede.PrevisaoFim.Value)
            Assert.Equal(2, naRede.NivelRestricao)

            ' Blocked back to available: the restriction is closed by that event and removed by hand in the network.
            ExecutaSql("UPDATE EQUIPES SET SITUACAO = 2 WHERE COD_EQUIPE = " & codEquipe)
            Dim liberacao As New BOEvento With {.CodEquipe = codEquipe, .CodUsuario = usuario, .Datahora = New Date(2024, 5, 10, 11, 0, 0), .Evento = eEventos.Disponivel}
            liberacao.Salva()
            equipe.Situacao = 1
            ControleRestricao.AvaliaEvento(equipe, liberacao, Nothing)
            r = Restricoes(codEquipe).Single()
            ' The same row is kept and marked removed (Acao 2), with the release event recorded as
            ' the removal.
            Assert.Equal(2, r.Acao)
            Assert.Equal(liberacao.CodEvento, r.CodEventoRemocao)
            ' AjustaRemocaoRestricaoTorvilia fills the network copy's removal fields from the
            ' local row before it is updated there. The manual-removal reason comes out as "Equipe
            ' operacional".
            ControleRestricao.AjustaRemocaoRestricaoTorvilia(r, naRede)
            operacoes.AtualizaRestricao(naRede)
            Assert.Equal("Equipe operacional", operacoes.CarregaRestricao(restricao.Id.Value).JustificativaRemocaoManual)

            ' A team without a valid CNES is not sent.
            Assert.Equal("Equipe com CNES nulo ou inválido.", Assert.Throws(Of ApplicationException)(Function() ControleRestricao.CriaRestricaoTorvilia(New BOTorviliaRestricao With {.CodEquipe = NovaEquipe(Nothing), .CodEvento = bloqueio.CodEvento})).Message)
        Finally
            desfaz()
            EsqueceChave("_torviliaRestricoesUtilizar")
        End Try
    End Sub

    <Fact>
    Public Sub MapasDeCodigosDoSAPHParaARede()
        Banco.Inicializa()
        ' Random codes keep these map rows apart from others. The postal locality is the city code
        ' plus one.
        Dim cidade As Integer = New Random().Next(100000000, 999999999)
        Dim municipio As New BOTorviliaMunicipio With {.CodCidade = cidade, .CodLocalidade = cidade + 1, .Municipio = 2611606, .Sinonimo = False}
        ' Two procedures share the same reason and differ only in whether the team is medicalized.
        Dim avancado As New BOTorviliaProcedimento With {.Motivo = cidade, .Procedimento = "0301030103", .EquipeMedicalizada = True}
        Dim basico As New BOTorviliaProcedimento With {.Motivo = cidade, .Procedimento = "0301030170", .EquipeMedicalizada = False}
        municipio.Salva()
        avancado.Salva()
        basico.Salva()
        Try
            ' A town by its city and by the postal locality; a procedure by the call's reason and the team's kind.
            Dim lido As New BOTorviliaMunicipio
            Assert.True(lido.CarregaAK1(cidade))
            Assert.Equal(2611606, lido.Municipio)
            Assert.True(New BOTorviliaMunicipio().CarregaAK2(cidade + 1))
            Dim procedimento As New BOTorviliaProcedimento
            ' The same object is reloaded by AK1 with the other flag, and its procedure changes
            ' with it.
            Assert.True(procedimento.CarregaAK1(cidade, True))
            Assert.Equal("0301030103", procedimento.Procedimento)
            Assert.True(procedimento.CarregaAK1(cidade, False))
            Assert.Equal("0301030170", procedimento.Procedimento)
        Finally
            municipio.Remove()
            avancado.Remove()
            basico.Remove()
        End Try
        ' After Remove, the town no longer loads.
        Assert.False(New BOTorviliaMunicipio().CarregaAK1(cidade))
    End Sub

    <Fact>
    Public Sub IncidenteContaAsOcorrenciasDoDia()
        Banco.Inicializa()
        ' A unique reference limits the count to this test's two registrations.
        Dim referencia = "Torvilia-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        BOTorviliaIncidente.RegistraIncidente(BOTorviliaIncidente.eTipoIncidente.MunicipioNaoAssociado, referencia, "primeira")
        ' A second incident of the same type and reference on the same day adds to the first. The
        ' count becomes 2, and the observation keeps the first one's text.
        Dim incidente = BOTorviliaIncidente.RegistraIncidente(BOTorviliaIncidente.eTipoIncidente.MunicipioNaoAssociado, referencia, "segunda")
        Assert.Equal(2, incidente.Ocorrencias)
        Assert.Equal("primeira", incidente.Observacoes)
        Assert.Contains(referencia, incidente.Mail().Assunto)
        ' An incident with no type cannot build its e-mail and throws.
        Assert.Equal("Incidente não tipificado!", Assert.Throws(Of ApplicationException)(Function() New BOTorviliaIncidente().Mail()).Message)
    End Sub

    ''' <summary>The switches of TorviliaManager keep what they read for the process: this test's value goes with it.</summary>
    Private Shared Sub EsqueceChave(campo As String)
        ' Reflection reaches the private shared field and sets it to Nothing. A misspelled name
        ' makes GetField return Nothing, and SetValue then throws a NullReferenceException.
        GetType(TorviliaManager).GetField(campo, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Fails the test when the patient has no referral. The key is the patient code as text.
    ''' </summary>
    Private Shared Function Encaminhamento(paciente As BOPaciente) As BOTorviliaEncaminhamento
        Dim enc As New BOTorviliaEncaminhamento
        Assert.True(enc.CarregaAK1(paciente.CodPaciente.Value.ToString()))
        Return enc
    End Function

    Private Shared Function Restricoes(equipe As Integer) As BOTorviliaRestricao()
        Return BOTorviliaRestricao.CarregaArray(New FiltroTorviliaRestricao With {.CodEquipe = equipe})
    End Function

    Private Shared Function NovoHospital(nome As String) As Integer
        ' The INSERT and SELECT @@IDENTITY run as one batch, so ExecuteScalar returns the new
        ' row's code, which CInt converts.
        Return CInt(ExecutaSql("INSERT INTO HOSPITAIS (NOME, ATIVO) VALUES (@P, 1) SELECT @@IDENTITY", nome))
    End Function

    Private Shared Function NovoLocal(hospital As Integer) As Integer
        Return CInt(ExecutaSql("INSERT INTO LOCAIS (COD_HOSPITAL) VALUES (@P) SELECT @@IDENTITY", hospital))
    End Function

    Private Shared Function NovoUsuario() As Integer
        ' The login starts as a GUID so it is unique. Once the code is known, it is renamed to
        ' torvilia- plus that code, which is the name the restriction test expects.
        Dim codigo = CInt(ExecutaSql("INSERT INTO USUARIOS (LOGIN, ATIVO) VALUES (@P, 1) SELECT @@IDENTITY", Guid.NewGuid().ToString("N")))
        ExecutaSql("UPDATE USUARIOS SET LOGIN = @P WHERE COD_USUARIO = " & codigo, "torvilia-" & codigo)
        Return codigo
    End Function

    Private Shared Function NovaEquipe(cnes As String) As Integer
        ' A name of its own: EQUIPES_AK1 keeps team names unique.
        Dim codigo = CInt(ExecutaSql("INSERT INTO EQUIPES (NOME, COD_TIPO_EQUIPE, COD_CENTRAL, COD_BASE, SITUACAO, MISSION_ID) VALUES (@P, 1, 1, 1, 1, 0) SELECT @@IDENTITY", "Torvilia " & Guid.NewGuid().ToString("N")))
        If cnes IsNot Nothing Then ExecutaSql("UPDATE EQUIPES SET CNES = @P WHERE COD_EQUIPE = " & codigo, cnes)
        Return codigo
    End Function

    Private Shared Function ExecutaSql(sql As String, Optional valor As Object = Nothing) As Object
        Using conexao = DBControl.GetDBConnection(eDatabases.Producao), cmd As New SqlCommand(sql, conexao)
            If valor IsNot Nothing Then cmd.Parameters.AddWithValue("@P", valor)
            Return cmd.ExecuteScalar()
        End Using
    End Function

End Class
