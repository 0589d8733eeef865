''' <summary>
''' GPS readings of the tracking vendor (GPS database) and its gateway tables (AutotrackIntegra).
''' </summary>
Public Class GPSTests

    ''' <summary>
    ''' Every reading gets the same coordinates and a speed of 40, so tests differ only by tracker
    ''' id and time. The speed check in the last-readings test depends on that 40.
    ''' </summary>
    Friend Shared Sub Leitura(GpsId As String, GpsDh As Date)
        Dim oDado As New BOGPSDado With {.GpsId = GpsId, .GpsDh = GpsDh, .GpsLat = -8.05F, .GpsLong = -34.9F, .GpsVel = 40}
        oDado.Salva()
    End Sub

    <Fact>
    Public Sub GPSIDsComLeituraRecente()
        Banco.Inicializa()
        ' A fix 3 minutes old for A, one 2 hours old for B, then a late reading of A 30 minutes old.
        Dim Agora = Now
        Leitura("Rastreio-GPS-A", Agora.AddMinutes(-3))
        Leitura("Rastreio-GPS-B", Agora.AddHours(-2))
        ' This reading is saved after the newer one on purpose. If it were saved first, the
        ' last-reading check below could not show that a late, older reading leaves the last
        ' reading alone.
        Leitura("Rastreio-GPS-A", Agora.AddMinutes(-30))

        ' With 10 as the argument, tracker A's reading (3 minutes old) qualifies and B's (120
        ' minutes old) does not. The result rows are read through their gps_id column.
        Dim Recentes = BOGpsUltLeitura.CarregaGPSIDComDadosRecentes(10).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("gps_id"))).ToList
        Assert.Contains("Rastreio-GPS-A", Recentes)
        Assert.DoesNotContain("Rastreio-GPS-B", Recentes)
        ' The late, older reading is stored but does not become A's last reading.
        Dim oUltima As New BOGpsUltLeitura
        Assert.True(oUltima.CarregaAK1("Rastreio-GPS-A"))
        ' The stored time is compared with a one-second tolerance rather than exactly.
        Assert.Equal(Agora.AddMinutes(-3), oUltima.GpsDado.GpsDh.Value, TimeSpan.FromSeconds(1))
        ' Both readings of A are in the reading table, the late one included, while the
        ' last-reading record still points at the 3-minute one.
        Assert.Equal(2, BOGPSDado.CarregaArray(New FiltroGPSDado With {.GpsId = "Rastreio-GPS-A"}).Length)

        ' The trackers of teams and vehicles with a fix within 10 minutes either side of now.
        EquipesTests.NovaEquipe("Rastreio Equipe", GPSId:="Rastreio-GPS-A")
        ' The vehicle carries tracker B, so the next search has one team tracker and one vehicle
        ' tracker as candidates. Only the team's tracker has a recent enough reading.
        EquipesTests.NovoVeiculo("RASTA001", "Rastreio-GPS-B")
        ' The window argument is 10 again and the second argument is Nothing. A appears through
        ' the team and B is left out through its age.
        Dim Rastreados = BOGpsUltLeitura.BuscaGPSIDSEquipesVeiculos(10, Nothing)
        Assert.Contains("Rastreio-GPS-A", Rastreados)
        Assert.DoesNotContain("Rastreio-GPS-B", Rastreados)
    End Sub

    <Fact>
    Public Sub GruposDeRastreadorRestringemOPeriodoDoFiltro()
        Banco.Inicializa()
        ' The day starts two days back at midnight, away from the now-based readings of the other
        ' tests.
        Dim T = Today.AddDays(-2)
        Leitura("Grupo-GPS-A", T)
        Leitura("Grupo-GPS-A", T.AddHours(5))
        Leitura("Grupo-GPS-B", T.AddHours(6))
        ' The period keeps the first three hours; the groups keep tracker A, and tracker B from hour 4 on.
        Dim oFiltro As New FiltroGPSDado With {.GpsDhI = T.AddMinutes(-1), .GpsDhF = T.AddHours(3), .ListaclsGPSID = New List(Of FiltroGPSDado.clsFiltroGPS) From {
            New FiltroGPSDado.clsFiltroGPS With {.GpsId = "Grupo-GPS-A"}, New FiltroGPSDado.clsFiltroGPS With {.GpsId = "Grupo-GPS-B", .GpsInicio = T.AddHours(4)}}}
        ' Trace: the readings are A at 0h, A at 5h and B at 6h. The period from -1 minute to 3h
        ' drops A at 5h and B at 6h. B's group start at 4h would drop B anyway. Only A at 0h
        ' remains.
        Assert.Equal({T}, BOGPSDado.CarregaArray(oFiltro).Select(Function(d) d.GpsDh.Value).ToArray)
    End Sub

    <Fact>
    Public Sub ComandosMensagensERespostasDoTerminalNasTabelasDoFornecedor()
        Banco.Inicializa()
        ' Salva fills CodGC, which is the key used to read the command back.
        Dim oComando As New BOGPSComando With {.GpsId = "Rastreio-GPS-C", .Comando = "POSICAO", .Horario = Now}
        oComando.Salva()
        Dim oLido As New BOGPSComando
        Assert.True(oLido.Carrega(oComando.CodGC.Value))
        Assert.Equal("POSICAO", oLido.Comando)

        ' A message without text is refused; with it, the gateway's table gets a new message number.
        Dim oMensagem As New BOForwardmessage With {.IifwdAccountnumber = 1, .IifwdMctaddress = 2201, .IifwdMsgstatus = 0, .IifwdTimesent = Now}
        ' Salva throws while IifwdText is unset. The same object is then completed and saved, so
        ' the refused attempt stored nothing that blocks it.
        Assert.Throws(Of ApplicationException)(Sub() oMensagem.Salva())
        oMensagem.IifwdText = "Rastreio Dirija-se à base"
        oMensagem.Salva()
        Dim oLida As New BOForwardmessage
        ' IifwdMsgnumber is filled by the save and is the key for reading the message back.
        Assert.True(oLida.Carrega(oMensagem.IifwdMsgnumber.Value))
        Assert.Equal(2201, oLida.IifwdMctaddress)
        Assert.Equal("Rastreio Dirija-se à base", oLida.IifwdText)

        ' The terminal's replies, as the gateway writes them: the time of the account's latest one.
        Assert.Equal(New Date(1900, 1, 1), DBReturnMessage.UltimoHorario(2202))
        For Each Grmn In {1, 2}
            ' The rows go in through raw SQL on the AutotrackIntegra database, as the gateway
            ' would write them. The GRMN value also picks the day of the message time, so GRMN 2
            ' is the later one.
            DBControl.ExecuteSQL($"INSERT INTO ReturnMessage_IIRTN (IIRTN_AccountNumber, IIRTN_GRMN, IIRTN_MctAddres, IIRTN_MessageTime, IIRTN_Text) VALUES (2202, {Grmn}, 2201, '2024-05-0{Grmn} 10:00:00', 'Rastreio Ciente')", eDatabases.AutotrackIntegra)
        Next
        ' The latest time is the GRMN 2 row's, not the last-inserted or the highest-numbered key
        ' by chance.
        Assert.Equal(New Date(2024, 5, 2, 10, 0, 0), DBReturnMessage.UltimoHorario(2202))
        Dim oResposta As New BOReturnmessage
        ' A reply is keyed by account, GRMN and terminal address together.
        Assert.True(oResposta.Carrega(2202, 1, 2201))
        Assert.Equal("Rastreio Ciente", oResposta.IirtnText)
    End Sub

    <Fact>
    Public Sub HistoricoDaEquipeComLeiturasNoMesmoHorario()
        Banco.Inicializa()
        Dim oEquipe = EquipesTests.NovaEquipe("Historico Equipe GPS", GPSId:="Historico-GPS-EQ")
        ' A parked tracker resends its last fix, so many readings share one time.
        Dim T = Now.AddMinutes(5)
        For i = 1 To 20
            ' All twenty readings have the identical tracker and time.
            Leitura("Historico-GPS-EQ", T)
        Next
        ' The window is one minute either side of T, so it holds exactly the twenty identical
        ' readings.
        Dim aLeituras = BOGPSDado.CarregaListaHistoricoEquipeGPSIDs(oEquipe.CodEquipe.Value, T.AddMinutes(-1), T.AddMinutes(1))
        ' All twenty come back; equal times do not collapse them into one.
        Assert.Equal(20, aLeituras.Count)
    End Sub

    ''' <summary>A team event as the migration leaves it in the data warehouse.</summary>
    Private Shared Function EventoNoDW(CodEquipe As Integer?, Datahora As Date) As BOEvento
        ' The event is saved once normally. It is then saved again with CurrentDB switched to
        ' DataWarehouse and SaveAs set, which puts it where the processor reads events. The
        ' returned object is left pointing at the warehouse.
        Dim oEvento As New BOEvento With {.CodEquipe = CodEquipe, .CodUsuario = 5001, .Datahora = Datahora, .Evento = SAPHPBO.Enumeradores.eEventos.NoLocal}
        oEvento.Salva()
        oEvento.CurrentDB = eDatabases.DataWarehouse
        oEvento.SaveAs = True
        oEvento.Salva()
        Return oEvento
    End Function

    <Fact>
    Public Sub EventoRecebeAsLeiturasMaisProximasDaEquipeEDoVeiculo()
        Banco.Inicializa()
        Dim oVeiculo = EquipesTests.NovoVeiculo("EVENTOA001", "Evento-GPS-VE")
        Dim oEquipe = EquipesTests.NovaEquipe("Evento Equipe GPS", oVeiculo.CodVeiculo, "Evento-GPS-EQ")
        oEquipe.Salva(New BOLogInfo(5001, eOperacoes.EquipeTrocaVeiculo), Nothing)
        Dim T = Now.AddMinutes(5)
        ' Team readings are at -1 minute, +30 seconds and +3 minutes from the event. Their
        ' distances are 60, 30 and 180 seconds, so the +30 second reading is the nearest. The
        ' vehicle has only the +2 minute reading.
        Leitura("Evento-GPS-EQ", T.AddMinutes(-1))
        Leitura("Evento-GPS-EQ", T.AddSeconds(30))
        Leitura("Evento-GPS-EQ", T.AddMinutes(3))
        Leitura("Evento-GPS-VE", T.AddMinutes(2))
        Dim oEvento = EventoNoDW(oEquipe.CodEquipe, T)
        ' DefineParametro returns an undo action. The Finally runs it so the margin is restored
        ' even when processing throws.
        Dim oDesfaz = DefineParametro(eParametros.EventoGPSMargem, eTiposValorParametro.Inteiro, 5)
        Try
            Dim oProcessador As New ProcessadorEventoGPS
            ' The slice from T-2 to T+2 minutes contains the event time T.
            oProcessador.ProcessaPeriodo(T.AddMinutes(-2), T.AddMinutes(2))
            ' A second pass over the same slice adds nothing.
            oProcessador.ProcessaPeriodo(T.AddMinutes(-2), T.AddMinutes(2))
        Finally
            oDesfaz()
        End Try
        ' Single proves both that a record was made and that the second pass added none.
        Dim oEventoGPS = BOEventoGPS.CarregaList(New FiltroEventoGPS With {.CodEvento = oEvento.CodEvento}).Single
        Assert.Equal("Evento-GPS-EQ", oEventoGPS.GpsIdEquipe)
        ' The team reading chosen is the nearest one, not the first or the last.
        Assert.Equal(T.AddSeconds(30), oEventoGPS.DatahoraEquipe.Value, TimeSpan.FromSeconds(1))
        Assert.Equal("Evento-GPS-VE", oEventoGPS.GpsIdVeiculo)
        Assert.Equal(T.AddMinutes(2), oEventoGPS.DatahoraVeiculo.Value, TimeSpan.FromSeconds(1))
    End Sub

    <Fact>
    Public Sub ProcessaPercorreOPeriodoConfiguradoEmSegundoPlano()
        Banco.Inicializa()
        ' The configured window is hours 1001 to 999 before the current hour; the event has no fix.
        Dim Hora = Now.Date.AddHours(Now.Hour)
        Dim oEquipe = EquipesTests.NovaEquipe("Evento Equipe Antiga")
        ' At 999.5 hours back, the event lies between the window's start (1001 hours back) and end
        ' (999 hours back).
        Dim oEvento = EventoNoDW(oEquipe.CodEquipe, Hora.AddHours(-999.5))
        ' Margin 5, processing interval 30, window start 1001 and end 999 are set together. Each
        ' setting returns its own undo action, collected for the Finally.
        Dim aDesfaz = {DefineParametro(eParametros.EventoGPSMargem, eTiposValorParametro.Inteiro, 5), DefineParametro(eParametros.EventoGPSIntervaloProcessamento, eTiposValorParametro.Inteiro, 30),
                      DefineParametro(eParametros.EventoGPSPeriodoInicio, eTiposValorParametro.Inteiro, 1001), DefineParametro(eParametros.EventoGPSPeriodoFim, eTiposValorParametro.Inteiro, 999)}
        Dim aRegistros As New List(Of BOEventoGPS)
        Try
            Dim oProcessador As New ProcessadorEventoGPS
            ' Processa returns while the work goes on in the background, hence the polling below.
            oProcessador.Processa()
            Dim Limite = Now.AddSeconds(20)
            ' The loop polls every 200 ms for up to 20 seconds and stops as soon as a record for
            ' the event exists.
            While aRegistros.Count = 0 AndAlso Now < Limite
                Threading.Thread.Sleep(200)
                aRegistros = BOEventoGPS.CarregaList(New FiltroEventoGPS With {.CodEvento = oEvento.CodEvento})
            End While
            ' Parar is set so the background loop stops before the parameters are undone.
            oProcessador.Parar = True
        Finally
            For Each oDesfaz In aDesfaz
                oDesfaz()
            Next
        End Try
        ' The event has no reading near it, yet it still gets a record. The team tracker is an
        ' empty string and the time has no value.
        Assert.Equal("", aRegistros.Single.GpsIdEquipe)
        Assert.Null(aRegistros.Single.DatahoraEquipe)
    End Sub

    <Fact>
    Public Sub EventoGPSGuardaOsMilissegundosDaLeitura()
        Banco.Inicializa()
        ' T carries 500 milliseconds.
        Dim T = New Date(2031, 5, 6, 10, 20, 30, 500)
        Dim oEvento = EventoNoDW(EquipesTests.NovaEquipe("Evento Equipe Ms").CodEquipe, T)
        Dim oEventoGPS As New BOEventoGPS With {.CodEvento = oEvento.CodEvento, .DatahoraEquipe = T, .GpsIdEquipe = "Evento-GPS-MS", .DatahoraVeiculo = T.AddSeconds(1)}
        oEventoGPS.Salva()
        Dim oLido = BOEventoGPS.CarregaList(New FiltroEventoGPS With {.CodEvento = oEvento.CodEvento}).Single
        ' The comparison is exact, with no tolerance, so the milliseconds must survive the save
        ' and load.
        Assert.Equal(T, oLido.DatahoraEquipe.Value)
        Assert.Equal(T.AddSeconds(1), oLido.DatahoraVeiculo.Value)
    End Sub

    <Fact>
    Public Sub UltimasLeiturasDeCadaRastreadorComVelocidade()
        Banco.Inicializa()
        ' Three readings one minute apart, starting two hours before today's midnight.
        Dim T = Today.AddHours(-2)
        For nMinuto = 0 To 2
            Leitura("Rastreio-GPS-C", T.AddMinutes(nMinuto))
        Next
        ' An empty filter with 2 as the argument; the other trackers' rows are filtered out
        ' afterwards.
        Dim aUltimas = BOGPSDado.CarregaArrayCache(New FiltroGPSDado, 2).Where(Function(d) d.GpsId = "Rastreio-GPS-C").ToArray
        ' Only the two newest readings of C come back, newest first: minutes 2 and 1.
        Assert.Equal({T.AddMinutes(2), T.AddMinutes(1)}, aUltimas.Select(Function(d) d.GpsDh.Value).ToArray)
        Assert.Equal(40.0F, aUltimas(0).GpsVel.Value)
    End Sub

    <Fact>
    Public Sub RespostaAlteradaERemovidaSemTocarAsOutrasDaConta()
        Banco.Inicializa()
        For Each Grmn In {1, 2}
            ' These rows are inserted with no message time.
            DBControl.ExecuteSQL($"INSERT INTO ReturnMessage_IIRTN (IIRTN_AccountNumber, IIRTN_GRMN, IIRTN_MctAddres, IIRTN_Text) VALUES (2203, {Grmn}, 2201, 'Resposta {Grmn}')", eDatabases.AutotrackIntegra)
        Next
        Dim oPrimeira As New BOReturnmessage
        Assert.True(oPrimeira.Carrega(2203, 1, 2201))
        oPrimeira.IirtnText = "Resposta lida"
        ' Salva changes only the loaded row; the second reply of the same account keeps its text.
        oPrimeira.Salva()
        Dim oSegunda As New BOReturnmessage
        Assert.True(oSegunda.Carrega(2203, 2, 2201))
        Assert.Equal("Resposta 2", oSegunda.IirtnText)

        ' Remove deletes by the full key, so the other GRMN of account 2203 stays.
        oPrimeira.Remove()
        Assert.False(New BOReturnmessage().Carrega(2203, 1, 2201))
        Assert.True(New BOReturnmessage().Carrega(2203, 2, 2201))
    End Sub

End Class
