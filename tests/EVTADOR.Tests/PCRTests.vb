Imports EVTADOR.PCR

''' <summary>
''' Volunteer CPR alerts: the volunteers, the keys of their devices and the aid types that call them.
''' </summary>
Public Class PCRTests

    ''' <summary>
    ''' Saves an active volunteer with phone, council and e-mail filled in, the starting point for
    ''' NovaChave.
    ''' </summary>
    Private Shared Function NovoVoluntario(sNome As String) As BOPCRVoluntario
        Dim oVoluntario As New BOPCRVoluntario With {.Nome = sNome, .DataNascimento = New Date(1980, 5, 9), .CelularDDD = "11", .CelularNumero = "912345678",
            .Conselho = "COREN", .NumeroConselho = "5959", .Email = "pcr@example.org", .Ativo = True}
        oVoluntario.Salva()
        Return oVoluntario
    End Function

    ''' <summary>
    ''' Lists every device row of the volunteer, registered, waiting or unregistered.
    ''' </summary>
    Private Shared Function Dispositivos(oVoluntario As BOPCRVoluntario) As List(Of BOPCRDispositivo)
        Return BOPCRDispositivo.CarregaList(New FiltroPCRDispositivo With {.CodPCRVoluntario = oVoluntario.CodPCRVoluntario})
    End Function

    <Fact>
    Public Sub NovaChaveRegistraODispositivoEUmaNovaChaveODesregistra()
        Banco.Inicializa()
        ' DefineParametro returns an undo action; calling it in Finally puts the broker tag back
        ' even when an assertion fails.
        Dim oDesfaz = DefineParametro(eParametros.PCRBrokerTag, eTiposValorParametro.Texto, "SP")
        Try
            Dim oVoluntario As BOPCRVoluntario = NovoVoluntario("Voluntário PCR")
            ' A first key unregisters nothing, so NovaChave returns an empty list, and it leaves
            ' one waiting device row.
            Assert.Empty(oVoluntario.NovaChave())
            Dim oDispositivo As BOPCRDispositivo = Dispositivos(oVoluntario).Single()
            ' The key is the broker tag "SP" followed by four digits or capital letters, and the
            ' device has no registration date yet.
            Assert.Matches("^SP[0-9A-Z]{4}$", oDispositivo.Chave)
            Assert.False(oDispositivo.DataRegistro.HasValue)

            ' A fresh GUID keeps the installation unique, so BuscaDispositivoRegistrado can only
            ' find this device.
            Dim sInstalacao As String = "inst-pcr-" & Guid.NewGuid().ToString("N")
            Dim oRegistrado As BOPCRVoluntario = BOPCRVoluntario.RegistraDispositivo(oDispositivo.Chave, sInstalacao)
            Assert.Equal(oVoluntario.CodPCRVoluntario, oRegistrado.CodPCRVoluntario)
            Assert.Equal(oDispositivo.CodPCRDispositivo, BOPCRDispositivo.BuscaDispositivoRegistrado(sInstalacao).CodPCRDispositivo)
            ' A key already registered is refused unless the registration may be repeated.
            Assert.Null(BOPCRVoluntario.RegistraDispositivo(oDispositivo.Chave, sInstalacao & "-2"))
            ' Repeated, the device moves to the new installation.
            Assert.NotNull(BOPCRVoluntario.RegistraDispositivo(oDispositivo.Chave, sInstalacao & "-2", True))
            Assert.Equal(oDispositivo.CodPCRDispositivo, BOPCRDispositivo.BuscaDispositivoRegistrado(sInstalacao & "-2").CodPCRDispositivo)

            ' A new key unregisters the registered device, returns it, and waits on a new row.
            Assert.Equal(New List(Of Integer) From {oDispositivo.CodPCRDispositivo.Value}, oVoluntario.NovaChave())
            Assert.Null(BOPCRDispositivo.BuscaDispositivoRegistrado(sInstalacao & "-2"))
            Dim lDispositivos = Dispositivos(oVoluntario)
            ' The old row stays, with an unregistration date, next to one new row whose key
            ' differs from the old key.
            Assert.Equal(2, lDispositivos.Count)
            Assert.NotEqual(oDispositivo.Chave, lDispositivos.Single(Function(d) Not d.DataDesregistro.HasValue).Chave)
        Finally
            oDesfaz()
        End Try
    End Sub

    <Fact>
    Public Sub ChaveSemTagDoBrokerOuVoluntarioInativoERecusada()
        Banco.Inicializa()
        Dim oVoluntario As BOPCRVoluntario = NovoVoluntario("Voluntário PCR inativo")
        ' With the tag "SPX", NovaChave throws an ApplicationException whose inner exception says
        ' the broker tag is not configured.
        Dim oDesfaz = DefineParametro(eParametros.PCRBrokerTag, eTiposValorParametro.Texto, "SPX")
        Try
            Dim ex = Assert.Throws(Of ApplicationException)(Function() oVoluntario.NovaChave())
            Assert.Equal("Parâmetro TAG do broker não configurado. Contate o administrador do sistema.", ex.InnerException.Message)

            ' The undo returned by this second call is not kept; only oDesfaz runs in Finally.
            DefineParametro(eParametros.PCRBrokerTag, eTiposValorParametro.Texto, "RJ")
            oVoluntario.NovaChave()
            Dim sChave As String = Dispositivos(oVoluntario).Single().Chave
            ' The volunteer is deactivated and saved after its key was issued, so that key still
            ' exists when registration is tried.
            oVoluntario.Ativo = False
            oVoluntario.Salva()
            ex = Assert.Throws(Of ApplicationException)(Function() oVoluntario.NovaChave())
            Assert.Equal("Voluntário inativo!", ex.InnerException.Message)
            ' An inactive volunteer's key registers nothing.
            Assert.Null(BOPCRVoluntario.RegistraDispositivo(sChave, "inst-pcr-inativo"))
            Assert.Null(BOPCRDispositivo.BuscaDispositivoRegistrado("inst-pcr-inativo"))
        Finally
            oDesfaz()
        End Try
    End Sub

    <Fact>
    Public Sub TiposDeSocorroDoPCRVemDaListaDoParametro()
        Banco.Inicializa()
        ' The parameter holds aid type codes separated by commas.
        Dim oDesfaz = DefineParametro(eParametros.PCRTiposSocorro, eTiposValorParametro.Texto, "12,59")
        Try
            Assert.True(BOPCR.EhTipoSocorroPCR(59))
            Assert.False(BOPCR.EhTipoSocorroPCR(5))
        Finally
            oDesfaz()
        End Try
        ' Without the parameter's row no aid type is one of the PCR's.
        Assert.False(BOPCR.EhTipoSocorroPCR(59))
        ' PCRUtilizar is not set: no decision offers to alert the volunteers.
        Assert.False(BOPCR.UtilizarPCR)
        ' A first decision for aid type 59 does not call the volunteers.
        Assert.False(BOPCR.VerificaPCR(New BODecisao With {.TipoDecisao = eTipoDecisao.Primeira, .CodTs = 59}, Nothing))
    End Sub

End Class
