''' <summary>
''' E22: GPS readings of the tracking vendor (GPS database) and its gateway tables (AutotrackIntegra).
''' </summary>
Public Class GPSTests

    Friend Shared Sub Leitura(GpsId As String, GpsDh As Date)
        Dim oDado As New BOGPSDado With {.GpsId = GpsId, .GpsDh = GpsDh, .GpsLat = -8.05F, .GpsLong = -34.9F, .GpsVel = 40}
        oDado.Salva()
    End Sub

    <Fact>
    Public Sub GPSIDsComLeituraRecente()
        Banco.Inicializa()
        ' A fix 3 minutes old for A, one 2 hours old for B, then a late reading of A 30 minutes old.
        Dim Agora = Now
        Leitura("E22-GPS-A", Agora.AddMinutes(-3))
        Leitura("E22-GPS-B", Agora.AddHours(-2))
        Leitura("E22-GPS-A", Agora.AddMinutes(-30))

        Dim Recentes = BOGpsUltLeitura.CarregaGPSIDComDadosRecentes(10).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("gps_id"))).ToList
        Assert.Contains("E22-GPS-A", Recentes)
        Assert.DoesNotContain("E22-GPS-B", Recentes)
        ' The late, older reading is stored but does not become A's last reading.
        Dim oUltima As New BOGpsUltLeitura
        Assert.True(oUltima.CarregaAK1("E22-GPS-A"))
        Assert.Equal(Agora.AddMinutes(-3), oUltima.GpsDado.GpsDh.Value, TimeSpan.FromSeconds(1))
        Assert.Equal(2, BOGPSDado.CarregaArray(New FiltroGPSDado With {.GpsId = "E22-GPS-A"}).Length)

        ' The trackers of teams and vehicles with a fix within 10 minutes either side of now.
        EquipesTests.NovaEquipe("E22 Equipe", GPSId:="E22-GPS-A")
        EquipesTests.NovoVeiculo("E22A001", "E22-GPS-B")
        Dim Rastreados = BOGpsUltLeitura.BuscaGPSIDSEquipesVeiculos(10, Nothing)
        Assert.Contains("E22-GPS-A", Rastreados)
        Assert.DoesNotContain("E22-GPS-B", Rastreados)
    End Sub

    <Fact>
    Public Sub ComandoEMensagemParaOTerminalFicamNasTabelasDoFornecedor()
        Banco.Inicializa()
        Dim oComando As New BOGPSComando With {.GpsId = "E22-GPS-C", .Comando = "POSICAO", .Horario = Now}
        oComando.Salva()
        Dim oLido As New BOGPSComando
        Assert.True(oLido.Carrega(oComando.CodGC.Value))
        Assert.Equal("POSICAO", oLido.Comando)

        ' A message without text is refused; with it, the gateway's table gets a new message number.
        Dim oMensagem As New BOForwardmessage With {.IifwdAccountnumber = 1, .IifwdMctaddress = 2201, .IifwdMsgstatus = 0, .IifwdTimesent = Now}
        Assert.Throws(Of ApplicationException)(Sub() oMensagem.Salva())
        oMensagem.IifwdText = "E22 Dirija-se à base"
        oMensagem.Salva()
        Dim oLida As New BOForwardmessage
        Assert.True(oLida.Carrega(oMensagem.IifwdMsgnumber.Value))
        Assert.Equal(2201, oLida.IifwdMctaddress)
        Assert.Equal("E22 Dirija-se à base", oLida.IifwdText)
    End Sub

End Class
