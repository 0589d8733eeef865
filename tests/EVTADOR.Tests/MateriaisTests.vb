''' <summary>
''' The material catalogue (units, presentations, manufacturers, active principles, material
''' types with their composition and supplies) and the stocks that hold them.
''' </summary>
Public Class MateriaisTests

    ''' <summary>
    ''' Saves an active unit of type 1 with factor 1 and returns it, so callers get the CodUm that
    ''' materials, compositions and stocks point at.
    ''' </summary>
    Friend Shared Function NovaUnidade(Nome As String, Simbolo As String) As BOUnidadeMetrica
        Dim um As New BOUnidadeMetrica With {.Nome = Nome, .Simbolo = Simbolo, .Tipo = 1, .Fator = 1D, .Ativo = True}
        um.Salva()
        Return um
    End Function

    ''' <summary>
    ''' Saves an active material type of type 1 and quantity 1 whose stock unit and prescription
    ''' unit are both the given CodUm; passing Nothing leaves both units empty.
    ''' </summary>
    Friend Shared Function NovoMaterial(Nome As String, CodUm As Integer?) As BOMaterialTipo
        Dim mt As New BOMaterialTipo With {.Nome = Nome, .Tipo = 1, .CodUm = CodUm, .CodUmPrescricao = CodUm, .Qtd = 1D, .Ativo = True}
        mt.Salva()
        Return mt
    End Function

    ''' <summary>
    ''' Saves an active stock of type 1 and returns it with its CodEstoque filled in.
    ''' </summary>
    Friend Shared Function NovoEstoque(Nome As String) As BOEstoque
        Dim estoque As New BOEstoque With {.Nome = Nome, .Tipo = 1, .Ativo = True}
        estoque.Salva()
        Return estoque
    End Function

    <Fact>
    Public Sub CatalogoDeMateriaisEEstoque()
        Banco.Inicializa()
        Dim ml = NovaUnidade("Materiais Mililitro", "ml")
        Dim ampola As New BOApresentacao With {.Nome = "Materiais Ampola", .Ativo = True}
        ampola.Salva()
        Dim principio As New BOMaterialTipoPrimario With {.Nome = "Materiais Dipirona", .Tipo = 1, .Ativo = True}
        principio.Salva()
        ' CodPadrao makes the salt a child of the plain active principle, which is why
        ' CarregaFilhos on the principle lists it.
        Dim sal As New BOMaterialTipoPrimario With {.Nome = "Materiais Dipirona sódica", .Tipo = 1, .Ativo = True, .CodPadrao = principio.CodMtp}
        sal.Salva()

        ' Name, presentation, unit and quantity 2 are the four values CarregaAK1 looks this
        ' material up by further down.
        Dim dipirona As New BOMaterialTipo With {.Nome = "Materiais Dipirona 1g", .Tipo = 1, .CodApresentacao = ampola.CodApresentacao, .CodUm = ml.CodUm, .CodUmPrescricao = ml.CodUm, .Qtd = 2D, .Ativo = True}
        dipirona.Salva()
        Call New BOMaterialTipoComposicao With {.CodMt = dipirona.CodMt, .CodMtp = sal.CodMtp, .CodUm = ml.CodUm, .Quantidade = 2D}.Salva()
        Dim seringa = NovoMaterial("Materiais Seringa 5ml", ml.CodUm)
        ' The syringe becomes a supply of the dipirona; the insumo lookup below reads it back
        ' through MaterialTipoInsumo.
        Call New BOMaterialInsumo With {.CodMt = dipirona.CodMt, .CodMtInsumo = seringa.CodMt, .CodUm = ml.CodUm, .Quantidade = 1D}.Salva()
        Dim fabricante As New BOFabricante With {.Nome = "Materiais Laboratório", .Ativo = True}
        fabricante.Salva()
        Call New BOMaterialFabricante With {.CodMt = dipirona.CodMt, .CodFabricante = fabricante.CodFabricante, .Codigo = "Materiais-0001"}.Salva()

        Dim lista As New ListBox
        ' The list box is filled with the children of the principle; each item's ToString is the
        ' child's name.
        BOMaterialTipoPrimario.CarregaFilhos(lista, principio.CodMtp)
        Assert.Equal({"Materiais Dipirona sódica"}, lista.Items.Cast(Of Object).Select(Function(i) i.ToString))
        Dim carregado As New BOMaterialTipo
        ' CarregaAK1 answers True only when a row matches all four values, and loads that row into
        ' the object.
        Assert.True(carregado.CarregaAK1("Materiais Dipirona 1g", ampola.CodApresentacao, ml.CodUm, 2D))
        Assert.Equal(dipirona.CodMt, carregado.CodMt)
        Assert.Equal(seringa.CodMt, BOMaterialInsumo.CarregaArray(New FiltroMaterialInsumo With {.CodMt = dipirona.CodMt}).Single.MaterialTipoInsumo.CodMt)

        ' The ambulance's stock of it, as the stock screen lists it.
        Dim estoque = NovoEstoque("Materiais USA 01")
        Call New BOMaterialEstoque With {.CodEstoque = estoque.CodEstoque, .CodMt = dipirona.CodMt, .CodUm = ml.CodUm, .EstoqueMinimo = 4D, .EstoqueMaximo = 10D, .TipoChecklist = 1, .Ativo = True}.Salva()
        ' The stock screen's table joins the material's name and shows the unit as name and
        ' symbol, for example "Materiais Mililitro (ml)"; one stock row gives exactly one table
        ' row.
        Dim linha = BOMaterialEstoque.CarregaDTExcecao(New FiltroMaterialEstoque With {.CodEstoque = estoque.CodEstoque}).Rows.Cast(Of DataRow).Single
        Assert.Equal({"Materiais Dipirona 1g", "Materiais Mililitro (ml)"}, {linha("NOME"), linha("UNIDADE")})
        Assert.Equal(4D, CDec(linha("ESTOQUE_MINIMO")))

        ' The billing catalogue of materials lives in the DataWarehouse.
        Dim material As New BOMaterial With {.Descricao = "Materiais Kit de imobilização"}
        material.Salva()
        ' The Descricao filter takes a LIKE pattern, so "Materiais Kit%" matches the description
        ' saved just above.
        Assert.Equal(material.CodMaterial, BOMaterial.CarregaArray(New FiltroMaterial With {.Descricao = "Materiais Kit%"}).Single.CodMaterial)
    End Sub

    <Fact>
    Public Sub MaterialEmUsoNaoSaiECodigoDoFabricanteNaoRepete()
        Banco.Inicializa()
        Dim un = NovaUnidade("Materiais Unidade", "un")
        Dim luva = NovoMaterial("Materiais Luva", un.CodUm)
        Dim gaze = NovoMaterial("Materiais Gaze", un.CodUm)
        ' Before anything refers to it, a material is not in use; MaterialEmUso is given Nothing
        ' here.
        Assert.False(luva.MaterialEmUso(Nothing))
        Dim tipo As New BOProcedimentoTipo With {.Nome = "Materiais Curativo", .Ativo = True}
        tipo.Salva()
        Dim protocolo As New BOProtocoloProcedimento With {.CodProcedimentoTipo = tipo.CodProcedimentoTipo}
        protocolo.Salva()
        ' A protocol prescription that names the glove is enough to make MaterialEmUso answer
        ' True.
        Call New BOProtocoloPrescricao With {.CodProtocoloProcedimento = protocolo.CodProtocoloProcedimento, .CodMt = luva.CodMt, .CodUm = un.CodUm, .CodUmPrescricao = un.CodUm, .Quantidade = 1D}.Salva()
        Assert.True(luva.MaterialEmUso(Nothing))
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() luva.Remove())
        Assert.Equal("Este material não pode ser removido pois já faz parte de um procedimento, prescrição ou consumo.", ex.Message)
        ' The gauze, never referred to, is reloaded by its code and removed; a fresh Carrega of
        ' that code then finds nothing.
        gaze.Carrega(gaze.CodMt.Value)
        gaze.Remove()
        Assert.False(New BOMaterialTipo().Carrega(gaze.CodMt.Value))

        Dim fabricante As New BOFabricante With {.Nome = "Materiais Fábrica", .Ativo = True}
        fabricante.Salva()
        Call New BOMaterialFabricante With {.CodMt = luva.CodMt, .CodFabricante = fabricante.CodFabricante, .Codigo = "Materiais-0002"}.Salva()
        Dim outra = NovoMaterial("Materiais Luva estéril", un.CodUm)
        ' The same manufacturer code for a second material of the same manufacturer is refused,
        ' and the message names the material and manufacturer that already hold it and ends with a
        ' line break.
        ex = Assert.Throws(Of ApplicationException)(Sub() Call New BOMaterialFabricante With {.CodMt = outra.CodMt, .CodFabricante = fabricante.CodFabricante, .Codigo = "Materiais-0002"}.Salva())
        Assert.Equal("Este código já está cadastrado para o material Materiais Luva do fabricante Materiais Fábrica." & Environment.NewLine, ex.Message)
    End Sub

    <Fact>
    Public Sub UnidadeSalvaDuasVezesGuardaASegundaAlteracao()
        Banco.Inicializa()
        Dim um = NovaUnidade("Materiais Litro", "l")
        ' Two saves on one object: the reread unit must keep the factor of the first save and the
        ' symbol of the second.
        um.Fator = 1000D
        um.Salva()
        um.Simbolo = "L"
        um.Salva()
        Dim relida As New BOUnidadeMetrica
        Assert.True(relida.Carrega(um.CodUm.Value))
        Assert.Equal(1000D, relida.Fator.Value)
        Assert.Equal("L", relida.Simbolo)
    End Sub

End Class
