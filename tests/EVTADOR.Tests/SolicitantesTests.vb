''' <summary>
''' Requesters, the client types they serve, and the phone directory.
''' </summary>
Public Class SolicitantesTests

    ''' <summary>
    ''' Saves an active requester; only its name varies between calls.
    ''' </summary>
    Private Shared Function NovoSolicitante(sNome As String) As BOSolicitante
        Dim oSolicitante As New BOSolicitante With {.Nome = sNome, .CodBairro = 1, .Endereco = "Rua Solicitantes", .Numeral = "10", .Transporte = False, .Ativo = True}
        oSolicitante.Salva()
        Return oSolicitante
    End Function

    ''' <summary>
    ''' Builds the list box the Salva methods read. Each argument is read late-bound for Nome and
    ''' Codigo and becomes an item with Nome as text and Codigo as the string value.
    ''' </summary>
    Private Shared Function Lista(ParamArray aItens As Object()) As ListBox
        Dim oLista As New ListBox
        For Each oItem In aItens
            oLista.Items.Add(New SyleNia.ListItem(oItem.Nome, oItem.Codigo.ToString))
        Next
        Return oLista
    End Function

    ''' <summary>
    ''' Sorting the texts makes the assertions independent of the order the loaders fill the list
    ''' in.
    ''' </summary>
    Private Shared Function Textos(oLista As ListBox) As String()
        Return oLista.Items.Cast(Of SyleNia.ListItem).Select(Function(i) i.Text).OrderBy(Function(s) s).ToArray
    End Function

    <Fact>
    Public Sub SolicitanteAtendeTiposDeClienteETelefonesSeparamDDD()
        Banco.Inicializa()
        ' Numbers in the SAPH form (DDD + number, no separators): 10 or 11 digits carry a 2-digit DDD, 12 a 3-digit one.
        Assert.Equal(("81", "33334444"), BOTelefone.SeparaDDDeTelefone("8133334444"))
        Assert.Equal(("081", "333344445"), BOTelefone.SeparaDDDeTelefone("081333344445"))
        Assert.Equal(("", "33334444"), BOTelefone.SeparaDDDeTelefone("33334444"))

        Dim oSolicitante = NovoSolicitante("Solicitantes UPA Norte")
        Dim oTipo As New BOTipoCliente With {.Nome = "Solicitantes Convênio", .Ativo = True}
        oTipo.Salva()
        ' SalvaListaCodTipoCliente links the requester to each type in the list. Loading by the
        ' requester gives back the one type.
        BOSolicitantesTiposClientes.SalvaListaCodTipoCliente(Lista(New With {.Nome = oTipo.Nome, .Codigo = oTipo.CodTipoCl}), oSolicitante.CodSolicitante)
        Dim oLista As New ListBox
        BOSolicitantesTiposClientes.CarregaListaFKCodTiposClientes(oLista, oSolicitante.CodSolicitante, True, Nothing)
        Assert.Equal({"Solicitantes Convênio"}, Textos(oLista))
        ' The same list box is refilled. A single text afterwards shows the earlier item was
        ' replaced, not appended to.
        DBTipoCliente.CarregalistaComOuSemSolicitantes(oLista, oSolicitante.CodSolicitante, Nothing, False)
        Assert.Equal({"Solicitantes Convênio"}, Textos(oLista))

        ' A team's phones are replaced by the new list.
        For Each sNumero In {"33334444", "33335555"}
            ' Each pass saves a one-phone list for team 9120, and SalvaListaTelefones replaces the
            ' team's phones with it, so only the second number remains.
            Dim oTelefone As New BOTelefone With {.CodEquipe = 9120, .TipoTelefone = eTiposTelefones.Principal, .DDD = "81", .Numero = sNumero}
            BOTelefone.SalvaListaTelefones(BOTelefone.TipoNumero.Equipes, 9120, New List(Of BOTelefone) From {oTelefone})
        Next
        Assert.Equal({"33335555"}, BOTelefone.CarregaArray(New FiltroTelefone With {.CodEquipe = 9120}).Select(Function(t) t.Numero).ToArray)
    End Sub

    <Fact>
    Public Sub ListaDeSolicitantesDoTipoTrocaOsRetiradosEFiltraPelaChaveDaLigacao()
        Banco.Inicializa()
        Dim oTipo As New BOTipoCliente With {.Nome = "Solicitantes Particular", .Ativo = True}
        oTipo.Salva()
        Dim s1 = NovoSolicitante("Solicitantes Hospital A"), s2 = NovoSolicitante("Solicitantes Hospital B"), s3 = NovoSolicitante("Solicitantes Hospital C")
        ' The second save for the same type replaces its links: A is dropped, B kept and C added.
        BOSolicitantesTiposClientes.SalvaListaCodSolicitante(Lista(New With {.Nome = s1.Nome, .Codigo = s1.CodSolicitante}, New With {.Nome = s2.Nome, .Codigo = s2.CodSolicitante}), oTipo.CodTipoCl)
        BOSolicitantesTiposClientes.SalvaListaCodSolicitante(Lista(New With {.Nome = s2.Nome, .Codigo = s2.CodSolicitante}, New With {.Nome = s3.Nome, .Codigo = s3.CodSolicitante}), oTipo.CodTipoCl)

        Dim oLista As New ListBox
        BOSolicitantesTiposClientes.CarregaListaFKCodSolicitantes(oLista, oTipo.CodTipoCl, True, Nothing)
        Assert.Equal({"Solicitantes Hospital B", "Solicitantes Hospital C"}, Textos(oLista))

        ' The filter's CodTS range is the link's own key (COD_STC).
        Dim oLigacao As New BOSolicitantesTiposClientes
        ' CarregaAK1 finds the link by requester and type, which gives the CodStc used in the
        ' filters below.
        Assert.True(oLigacao.CarregaAK1(s3.CodSolicitante, oTipo.CodTipoCl))
        ' A CodTSI-to-CodTSF range of that single key, or CodTS set to it, narrows the list to C.
        BOSolicitantesTiposClientes.CarregaListaFKCodSolicitantes(oLista, oTipo.CodTipoCl, True, New FiltroSolicitantesTiposClientes With {.CodTSI = oLigacao.CodStc, .CodTSF = oLigacao.CodStc})
        Assert.Equal({"Solicitantes Hospital C"}, Textos(oLista))
        BOSolicitantesTiposClientes.CarregaListaFKCodSolicitantes(oLista, oTipo.CodTipoCl, True, New FiltroSolicitantesTiposClientes With {.CodTS = oLigacao.CodStc})
        Assert.Equal({"Solicitantes Hospital C"}, Textos(oLista))
    End Sub

    <Fact>
    Public Sub ListaDeExcecaoFiltraPelasLigacoesESemOsJaEscolhidos()
        Banco.Inicializa()
        Dim oTipo As New BOTipoCliente With {.Nome = "Solicitantes Filantrópico", .Ativo = True}
        oTipo.Salva()
        Dim oOutro As New BOTipoCliente With {.Nome = "Solicitantes Municipal", .Ativo = True}
        oOutro.Salva()
        Dim s1 = NovoSolicitante("Solicitantes Maternidade A"), s2 = NovoSolicitante("Solicitantes Maternidade B")
        NovoSolicitante("Solicitantes Maternidade C")
        BOSolicitantesTiposClientes.SalvaListaCodSolicitante(Lista(New With {.Nome = s1.Nome, .Codigo = s1.CodSolicitante}, New With {.Nome = s2.Nome, .Codigo = s2.CodSolicitante}), oTipo.CodTipoCl)
        ' B is linked to both types, A only to the first, and C to none.
        BOSolicitantesTiposClientes.SalvaListaCodSolicitante(Lista(New With {.Nome = s2.Nome, .Codigo = s2.CodSolicitante}), oOutro.CodTipoCl)

        ' The requesters linked to the type, less the one already chosen; C has no link.
        Dim oLista As New ListBox
        ' With the type as the filter and A in the third argument, the result is the type's
        ' requesters less A.
        DBSolicitantesTiposClientes.CarregaListaAK1Excecao(oLista, New FiltroSolicitantesTiposClientes With {.codTipoCL = oTipo.CodTipoCl}, Lista(New With {.Nome = s1.Nome, .Codigo = s1.CodSolicitante}))
        Assert.Equal({"Solicitantes Maternidade B"}, Textos(oLista))
        ' B, linked to two types, is listed once.
        DBSolicitantesTiposClientes.CarregaListaAK1Excecao(oLista, New FiltroSolicitantesTiposClientes With {.CodSolicitante = s2.CodSolicitante}, Nothing)
        Assert.Equal({"Solicitantes Maternidade B"}, Textos(oLista))
    End Sub

    <Fact>
    Public Sub LigacaoSalvaPodeTrocarDeSolicitanteESerRelidaPelaChave()
        Banco.Inicializa()
        Dim oTipo As New BOTipoCliente With {.Nome = "Solicitantes Empresa", .Ativo = True}
        oTipo.Salva()
        Dim s1 = NovoSolicitante("Solicitantes Clínica A"), s2 = NovoSolicitante("Solicitantes Clínica B")
        ' Saving again after changing CodSolicitante updates the same link rather than adding one:
        ' the type lists only B, and the link's key still loads it.
        Dim oLigacao As New BOSolicitantesTiposClientes With {.CodSolicitante = s1.CodSolicitante, .CodTipoCl = oTipo.CodTipoCl}
        oLigacao.Salva()
        oLigacao.CodSolicitante = s2.CodSolicitante
        oLigacao.Salva()
        Dim oLista As New ListBox
        BOSolicitantesTiposClientes.CarregaListaFKCodSolicitantes(oLista, oTipo.CodTipoCl, True, Nothing)
        Assert.Equal({"Solicitantes Clínica B"}, Textos(oLista))
        ' The link is found again by its own key.
        Dim oLida As New BOSolicitantesTiposClientes
        Assert.True(oLida.Carrega(oLigacao.CodStc.Value))
        Assert.Equal(s2.CodSolicitante, oLida.CodSolicitante)
    End Sub

    <Fact>
    Public Sub SolicitanteSalvoPodeSerAlteradoESalvoDeNovo()
        Banco.Inicializa()
        ' The same instance is edited and saved twice without reloading it.
        Dim oSolicitante = NovoSolicitante("Solicitantes Posto Sul")
        ' Each Salva on the already-saved instance updates its row, and reloading shows both
        ' changes kept.
        oSolicitante.Nome = "Solicitantes Posto Sul II"
        oSolicitante.Salva()
        oSolicitante.Numeral = "12"
        oSolicitante.Salva()
        Dim oLido As New BOSolicitante
        Assert.True(oLido.Carrega(oSolicitante.CodSolicitante.Value))
        Assert.Equal(("Solicitantes Posto Sul II", "12"), (oLido.Nome, oLido.Numeral))
    End Sub

End Class
