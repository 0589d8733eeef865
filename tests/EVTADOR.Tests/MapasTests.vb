''' <summary>
''' Geocoding through the web map page: the daily count of geocoder searches, and BOMapas,
''' which hands the address to the page in a WinForms WebBrowser. Mono's WebBrowser has no engine
''' here, so the page is never loaded and the coordinates can't be read back (see README).
''' </summary>
Public Class MapasTests

    <Fact>
    Public Sub ContadorDePesquisasDoDia()
        Banco.Inicializa()
        Dim dHoje = BOMisc.DataHoraAtual(Nothing, Nothing).Date
        Dim oAntes As New BOGeocoderContador
        Dim bExistia = oAntes.CarregaAK1(dHoje)

        BOGeocoderContador.RegistraPesquisa()
        BOGeocoderContador.RegistraPesquisa(True)
        Dim oContador As New BOGeocoderContador
        Assert.True(oContador.CarregaAK1(dHoje))
        Assert.Equal(If(bExistia, oAntes.Pesquisas.Value, 0) + 2, oContador.Pesquisas)
        Assert.Equal(If(bExistia, oAntes.PesquisasDW.Value, 0) + 1, oContador.PesquisasDW)

        ' A given count replaces the day's count; the DW count still goes up by one.
        BOGeocoderContador.RegistraPesquisa(True, 40)
        Dim oDia = Assert.Single(BOGeocoderContador.CarregaArray(New FiltroGeocoderContador With {.Data = dHoje}))
        Assert.Equal(40, oDia.Pesquisas)
        Assert.Equal(oContador.PesquisasDW + 1, oDia.PesquisasDW)
        Assert.Throws(Of ApplicationException)(Sub() oDia.Pesquisas = -1)
    End Sub

    <Fact>
    Public Sub MapaNavegaSemErroNoMono()
        Banco.Inicializa()
        Dim oBairro = NovoBairro("Bairro Mapas")
        Dim oMapas As New BOMapas With {.CodBairro = oBairro.CodBairro.Value, .Logradouro = "Rua A", .Numero = "10", .Browser = New WebBrowser}
        oMapas.Carrega()
        ' Nothing completes the navigation on Mono, so the page never reports it was loaded.
        Assert.False(oMapas.bCarregou)
        oMapas.Finaliza()
        Assert.Null(oMapas.Browser)
    End Sub

End Class
