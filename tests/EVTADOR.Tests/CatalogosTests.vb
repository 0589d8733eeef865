''' <summary>
''' The dispatch catalogues (transport reasons and types, causing facts) and the enum lists.
''' </summary>
Public Class CatalogosTests

    <Fact>
    Public Sub GravidadeDaTextoEMotivoDeTransporteEntraNaLista()
        Banco.Inicializa()
        ' Valor2Texto(3) gives the localized Media text, and Texto2Valor maps that text back to
        ' eGravidades.Media.
        Assert.Equal(ML.Valor("eGravidades_Media"), BOGravidades.Valor2Texto(3))
        Assert.Equal(eGravidades.Media, BOGravidades.Texto2Valor(ML.Valor("eGravidades_Media")))
        Dim oLista As New ListBox
        BOGravidades.CarregaLista(oLista)
        ' CarregaLista fills the list box with six severity items.
        Assert.Equal(6, oLista.Items.Count)

        Dim oMotivo As New BOMotivoTransporte With {.Nome = "Catalogos Alta a pedido", .Ativo = True}
        oMotivo.Salva()
        ' The % in the name filter matches every reason whose name starts with Catalogos Alta.
        ' Item 0 carries the name as Text and the code as Value.
        BOMotivoTransporte.CarregaListaAK1Cache(oLista, New FiltroMotivoTransporte With {.Nome = "Catalogos Alta%"})
        Assert.Equal("Catalogos Alta a pedido", CType(oLista.Items(0), SyleNia.ListItem).Text)
        Assert.Equal(oMotivo.CodMotran.ToString, CType(oLista.Items(0), SyleNia.ListItem).Value)
        ' The history copy in the DataWarehouse carries the same key.
        Assert.Equal("Catalogos Alta a pedido", DBControl.CarregaDT("SELECT NOME FROM MOTIVOS_TRANSPORTE WHERE COD_MOTRAN = " & oMotivo.CodMotran, Nothing, eDatabases.DataWarehouse).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub MotivoEmUsoPorFatoCausadorNaoPodeSerDesativado()
        Banco.Inicializa()
        Dim oMotivo As New BOMotivoTransporte With {.Nome = "Catalogos Remoção", .Ativo = True}
        oMotivo.Salva()
        Dim oTipo As New BOTipoTransporte With {.Nome = "Catalogos Aeromédico", .Ativo = True}
        oTipo.Salva()
        Dim oFato As New BOFatoCausador With {.Nome = "Catalogos Queda de moto", .CodMotivoTransporte = oMotivo.CodMotran, .CodTipoTransporte = oTipo.CodTptran}
        oFato.Salva()

        Dim oNomes As New AutoCompleteStringCollection
        ' The filter by reason code returns the causing facts of that reason, and their names fill
        ' the completion collection.
        BOFatoCausador.CarregaStringCollectionAK1(oNomes, New FiltroFatoCausador With {.CodMotivoTransporte = oMotivo.CodMotran})
        Assert.Equal({"Catalogos Queda de moto"}, oNomes.Cast(Of String).ToArray)

        ' As the screen does: the reason is loaded (with its TSTAMP) before it is changed.
        Assert.True(oMotivo.Carrega(oMotivo.CodMotran))
        oMotivo.Ativo = False
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() oMotivo.Salva())
        ' Deactivating a reason that a causing fact still uses raises the dependency message,
        ' built from the reason's localized singular label.
        Assert.Equal(String.Format(ML.Valor("WErroInativoDependencia"), ML.Valor("MotivoTransporteSingular")), ex.Message)

        ' Without the fact, the reason is deactivated.
        oFato.Remove()
        ' The same loaded object is saved again once the fact is gone. The reload below shows that
        ' Ativo False was stored.
        oMotivo.Salva()
        Dim oLido As New BOMotivoTransporte
        Assert.True(oLido.CarregaAK1("Catalogos Remoção"))
        Assert.False(oLido.Ativo)
    End Sub

End Class
