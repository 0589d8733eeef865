''' <summary>
''' The address registry, from the country down to the address and the reference point.
''' </summary>
Public Class EnderecosTests

    <Fact>
    Public Sub CadastroDeEnderecosSalvaCarregaListaERemove()
        Banco.Inicializa()
        ' Each level is saved before the next because the child takes the code that Salva gave its
        ' parent: CodPais, then CodEstado, CodCidade and CodBairro.
        Dim oPais As New BOPais With {.Nome = "País Enderecos", .Ativo = True}
        oPais.Salva()
        Dim oEstado As New BOEstado With {.CodPais = oPais.CodPais, .Nome = "Estado Enderecos", .Uf = "E4", .Ativo = True}
        oEstado.Salva()
        Dim oCidade As New BOCidade With {.CodEstado = oEstado.CodEstado, .Nome = "Recife Enderecos", .Ativo = True}
        oCidade.Salva()
        Dim oBairro As New BOBairro With {.CodCidade = oCidade.CodCidade, .Nome = "Boa Viagem", .Ativo = True}
        oBairro.Salva()
        Dim oLogradouro As New BOLogradouro With {.Nome = "Aguiar Enderecos", .Tipo = "Avenida", .Titulos = "Conselheiro"}
        oLogradouro.Salva()
        Dim oReferencia As New BOReferencia With {.Nome = "Praça Enderecos", .Endereco = "Av. Boa Viagem", .Numeral = "10", .CodCidade = oCidade.CodCidade, .CodBairro = oBairro.CodBairro}
        oReferencia.Salva()
        Dim oEndereco As New BOEndereco With {.CodCliente = "Enderecos", .TipoEndereco = eTiposEnderecos.Residencial, .Endereco = "Rua Enderecos", .CodBairro = oBairro.CodBairro}
        oEndereco.Salva()

        Dim oLido As New BOBairro
        ' The neighbourhood's alternate key is its city plus its name. The loaded copy carries
        ' Tstamp, which Salva compares with the stored one, as the second test shows.
        Assert.True(oLido.CarregaAK1(oCidade.CodCidade, "Boa Viagem"))
        Assert.Equal(oBairro.CodBairro, oLido.CodBairro)
        Assert.True(oLido.Tstamp.HasValue)
        ' Carrega by code also fills the linked Cidade object, whose name is checked next.
        Assert.True(oLido.Carrega(oBairro.CodBairro.Value))
        Assert.Equal("Recife Enderecos", oLido.Cidade.Nome)
        Dim oPaisLido As New BOPais
        Assert.True(oPaisLido.CarregaAK1("País Enderecos"))
        Dim oEstadoLido As New BOEstado
        ' AK2 of the state is its two-character Uf, not its name.
        Assert.True(oEstadoLido.CarregaAK2("E4"))
        Dim oCidadeLida As New BOCidade
        Assert.True(oCidadeLida.CarregaAK1(oEstado.CodEstado.Value, "Recife Enderecos"))
        Dim oLograLido As New BOLogradouro
        Assert.True(oLograLido.CarregaAK1("Aguiar Enderecos", "Avenida", "Conselheiro"))
        Dim oRefLida As New BOReferencia
        Assert.True(oRefLida.CarregaAK1(oCidade.CodCidade.Value, "Praça Enderecos"))
        Dim oEndLido As New BOEndereco
        Assert.True(oEndLido.Carrega(oEndereco.CodEnd.Value))
        Assert.Equal("Boa Viagem", oEndLido.Bairro.Nome)

        ' The same ListBox is refilled by each CarregaListaAK1 call, so its items are replaced
        ' each time and each count of 1 belongs to that call's filter alone. In a plain ListBox
        ' the neighbourhood shows as "city\neighbourhood" text. In a TListBox each item is a
        ' ListItem whose Value is the code.
        Using oLista As New ListBox, oTLista As New SyleNia.TListBox
            BOBairro.CarregaListaAK1(oLista, New FiltroBairro With {.Ativo = True, .CodEstado = oEstado.CodEstado})
            Assert.Equal("Recife Enderecos\Boa Viagem", oLista.Items(0).ToString())
            BOBairro.CarregaListaAK1(oTLista, New FiltroBairro With {.CodCidade = oCidade.CodCidade})
            Assert.Equal(oBairro.CodBairro.ToString(), CType(oTLista.Items(0), SyleNia.ListItem).Value)
            BOPais.CarregaListaAK1(oLista, New FiltroPais With {.Nome = "País Enderecos"})
            Assert.Equal(1, oLista.Items.Count)
            BOEstado.CarregaListaAK1(oLista, New FiltroEstado With {.CodPais = oPais.CodPais})
            Assert.Equal(1, oLista.Items.Count)
            BOCidade.CarregaListaAK1(oLista, New FiltroCidade With {.CodEstado = oEstado.CodEstado})
            Assert.Equal(1, oLista.Items.Count)
            BOLogradouro.CarregaListaAK1(oLista, New FiltroLogradouro With {.Nome = "Aguiar Enderecos"})
            Assert.Equal(1, oLista.Items.Count)
            BOReferencia.CarregaListaAK1(oLista, New FiltroReferencia With {.CodCidade = oCidade.CodCidade})
            Assert.Equal(1, oLista.Items.Count)
            BOEndereco.CarregaListaAK1(oLista, New FiltroEndereco With {.CodCliente = "Enderecos"})
            Assert.Equal(1, oLista.Items.Count)
        End Using

        Dim sHistorico As String = "SELECT NOME FROM BAIRROS WHERE COD_BAIRRO = " & oBairro.CodBairro.Value
        Assert.Equal("Boa Viagem", DBControl.CarregaDT(sHistorico, Nothing, eDatabases.DataWarehouse).Rows(0)(0))

        ' Rows are removed in the reverse of the save order, each row before the one it points to:
        ' address, reference, street, neighbourhood, city, state, country.
        oEndLido.Remove()
        oRefLida.Remove()
        oLograLido.Remove()
        oLido.Remove()
        oCidadeLida.Remove()
        oEstadoLido.Remove()
        oPaisLido.Remove()
        Assert.Equal(0, DBControl.CarregaDT(sHistorico, Nothing, eDatabases.DataWarehouse).Rows.Count)
        ' Carrega returns False once the code is no longer stored.
        Assert.False(New BOBairro().Carrega(oBairro.CodBairro.Value))
    End Sub

    <Fact>
    Public Sub SalvaRecusaTstampAntigoENomeRepetidoNaCidade()
        Banco.Inicializa()
        Dim oPais As New BOPais With {.Nome = "País Enderecos Pina", .Ativo = True}
        oPais.Salva()
        Dim oEstado As New BOEstado With {.CodPais = oPais.CodPais, .Nome = "Estado Enderecos Pina", .Uf = "P4", .Ativo = True}
        oEstado.Salva()
        Dim oCidade As New BOCidade With {.CodEstado = oEstado.CodEstado, .Nome = "Recife Enderecos Pina", .Ativo = True}
        oCidade.Salva()
        Dim oBairro As New BOBairro With {.CodCidade = oCidade.CodCidade, .Nome = "Pina Enderecos", .Ativo = True}
        oBairro.Salva()
        ' Both copies are read from the same stored row, so both start with the same Tstamp.
        Dim oPrimeiro As New BOBairro, oSegundo As New BOBairro
        oPrimeiro.Carrega(oBairro.CodBairro.Value)
        oSegundo.Carrega(oBairro.CodBairro.Value)
        oPrimeiro.Nome = "Pina Enderecos Norte"
        oPrimeiro.Salva()
        ' The second copy was read before the first was saved: its TSTAMP no longer matches.
        oSegundo.Nome = "Pina Enderecos Sul"
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() oSegundo.Salva())
        Assert.Equal(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabBAIRROSSingular")), ex.Message)
        Dim sHistorico As String = "SELECT NOME FROM BAIRROS WHERE COD_BAIRRO = " & oBairro.CodBairro.Value
        Assert.Equal("Pina Enderecos Norte", DBControl.CarregaDT(sHistorico, Nothing, eDatabases.DataWarehouse).Rows(0)(0))

        ' The same name again in the same city breaks AK1_BAIRROS.
        Dim oRepetido As New BOBairro With {.CodCidade = oBairro.CodCidade, .Nome = "Pina Enderecos Norte", .Ativo = True}
        ' The duplicate name in the same city is refused with a message built from the name and
        ' the city's name. No CodBairro is assigned to the refused object.
        ex = Assert.Throws(Of ApplicationException)(Sub() oRepetido.Salva())
        Assert.Equal(String.Format(ML.Valor("wRegistroJaCadastradoBairro"), "Pina Enderecos Norte", "Recife Enderecos Pina"), ex.Message)
        Assert.False(oRepetido.CodBairro.HasValue)
    End Sub

    ''' <summary>A street saved without titles is found again by its name, type and empty titles.</summary>
    <Fact>
    Public Sub LogradouroSemTitulosEncontradoPelaChaveAlternativa()
        Banco.Inicializa()
        Dim oLogradouro As New BOLogradouro With {.Nome = "Sem Titulos Enderecos", .Tipo = "Rua", .Titulos = ""}
        oLogradouro.Salva()
        Dim oLido As New BOLogradouro
        Assert.True(oLido.CarregaAK1("Sem Titulos Enderecos", "Rua", ""))
        Assert.Equal(oLogradouro.CodLogra, oLido.CodLogra)
    End Sub

End Class
