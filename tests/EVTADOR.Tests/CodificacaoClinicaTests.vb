''' <summary>
''' Clinical coding: the CID-10 tree, aid types, conducts and call classifications.
''' </summary>
Public Class CodificacaoClinicaTests

    Private Shared Function NovoCid(sCodigo As String, sDescricao As String, nCodPai As Integer?) As BOCid10
        ' Saves a CID-10 entry under the given parent, or at the top when nCodPai is Nothing. It
        ' returns the entry with its generated CodCid10, which child entries pass as CodPai.
        Dim oCid As New BOCid10 With {.Codigo = sCodigo, .Descricao = sDescricao, .CodPai = nCodPai, .SistemaCruz = " ",
            .SelecionarRegLocal = True, .SelecionarRegTelefone = True, .SelecionarTransporte = True,
            .VisualizarRegLocal = True, .VisualizarRegTelefone = True, .VisualizarTransporte = True}
        oCid.Salva()
        Return oCid
    End Function

    <Fact>
    Public Sub ArvoreCidFiltradaPorInfarto()
        Banco.Inicializa()
        ' The tree is chapter › group › infarction › anterior wall. Hypertension is a second child
        ' of the chapter, and only the infarction entries contain "infarto".
        Dim oCapitulo = NovoCid("IXE10", "Doenças do aparelho circulatório", Nothing)
        Dim oGrupo = NovoCid("I20E10", "Doenças isquêmicas do coração", oCapitulo.CodCid10)
        Dim oInfarto = NovoCid("I21E10", "Infarto agudo do miocárdio", oGrupo.CodCid10)
        Dim oParede = NovoCid("I21.0E10", "INFARTO agudo transmural da parede anterior", oInfarto.CodCid10)
        NovoCid("I10E10", "Hipertensão essencial", oCapitulo.CodCid10)

        Dim oCid As New BOCid10
        ' AtualizaCache takes the search as a LIKE pattern with its own % wildcards. The tree
        ' loads below then read from this cache.
        oCid.AtualizaCache("%infarto%")
        Using oArvore As New TreeView
            Dim oRaiz = oArvore.Nodes.Add("CID-10")
            ' Each level shows only what matched or leads to a match, with "..." where there is more.
            oCid.CarregaNodoAK1Cache(oRaiz, New FiltroCid10 With {.CodPaiNull = 1})
            Dim oNodoCapitulo = oRaiz.Nodes(CStr(oCapitulo.CodCid10))
            ' Node text is code, " - ", description, with a trailing space. Nodes are keyed by
            ' CodCid10 as a string, so they can be looked up by it.
            Assert.Equal("IXE10 - Doenças do aparelho circulatório ", oNodoCapitulo.Text)
            ' An unexpanded level holds one "..." placeholder child until its children are loaded.
            Assert.Equal("...", Assert.Single(oNodoCapitulo.Nodes.Cast(Of TreeNode)()).Text)
            ' Loading the chapter's children replaces the placeholder. The hypertension entry
            ' neither matches nor leads to a match, so only the group remains.
            oCid.CarregaNodoAK1Cache(oNodoCapitulo, New FiltroCid10 With {.CodPai = oCapitulo.CodCid10})
            Assert.Equal(oGrupo.CodCid10, Assert.Single(oNodoCapitulo.Nodes.Cast(Of TreeNode)()).Tag)
            Dim oNodoGrupo = oNodoCapitulo.Nodes(0)
            oCid.CarregaNodoAK1Cache(oNodoGrupo, New FiltroCid10 With {.CodPai = oGrupo.CodCid10})
            Dim oNodoInfarto = Assert.Single(oNodoGrupo.Nodes.Cast(Of TreeNode)())
            Assert.Equal("I21E10 - Infarto agudo do miocárdio ", oNodoInfarto.Text)
            oCid.CarregaNodoAK1Cache(oNodoInfarto, New FiltroCid10 With {.CodPai = oInfarto.CodCid10})
            Assert.Equal(oParede.CodCid10, Assert.Single(oNodoInfarto.Nodes.Cast(Of TreeNode)()).Tag)
        End Using
    End Sub

    <Fact>
    Public Sub CondutasDosTiposDeSocorro()
        Banco.Inicializa()
        ' Eight hex characters of a new GUID keep the names distinct from those of earlier runs in
        ' the same database.
        Dim sUnico = Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim oPai As New BOTipoSocorro With {.Descricao = "Clínico Codificacao " & sUnico, .SelecionarRegLocal = True, .SelecionarRegTelefone = True, .VisualizarRegLocal = True, .VisualizarRegTelefone = True}
        oPai.Salva()
        Dim oFilhos = {"Dor torácica Codificacao ", "Dispneia Codificacao "}.Select(Function(s)
                                                                     Dim oTS As New BOTipoSocorro With {.Descricao = s & sUnico, .CodPai = oPai.CodTs, .SelecionarRegLocal = True, .SelecionarRegTelefone = False, .VisualizarRegLocal = True, .VisualizarRegTelefone = True}
                                                                     oTS.Salva()
                                                                     Return oTS
                                                                 End Function).ToList()
        ' The query checks directly in the DataWarehouse database that the child was stored with
        ' its parent's code.
        Assert.Equal(oFilhos(0).Descricao, DBControl.CarregaDT(String.Format("SELECT DESCRICAO FROM TIPOS_SOCORRO WHERE COD_TS = {0} AND COD_PAI = {1}", oFilhos(0).CodTs, oPai.CodTs), Nothing, eDatabases.DataWarehouse).Rows(0)(0))

        Dim oConduta As New BOConduta With {.Nome = "Protocolo SCA Codificacao " & sUnico, .UrlHelp = "http://127.0.0.1/sca", .Ativo = True}
        oConduta.Salva()
        Using oLista As New ListBox
            ' The list of the conduct's aid types is replaced by what the control holds.
            For Each oTS In oFilhos
                oLista.Items.Add(New SyleNia.ListItem(oTS.Descricao, CStr(oTS.CodTs)))
            Next
            ' The first call links both aid types.
            BOCondutaTipoSocorro.SalvaListaCodConduta(oLista, oConduta.CodConduta)
            oLista.Items.RemoveAt(0)
            ' After the first item is removed, the second call leaves only the second aid type
            ' linked. The saved list replaces the stored links rather than adding to them.
            BOCondutaTipoSocorro.SalvaListaCodConduta(oLista, oConduta.CodConduta)
        End Using
        Dim ligacoes = BOCondutaTipoSocorro.CarregaArray(New FiltroCondutaTipoSocorro With {.CodConduta = oConduta.CodConduta})
        Assert.Equal(oFilhos(1).CodTs, Assert.Single(ligacoes).CodTs)
        ' The conduct is checked directly in the DataWarehouse database.
        Assert.Equal(oConduta.Nome, DBControl.CarregaDT(String.Format("SELECT NOME FROM CONDUTAS WHERE COD_CONDUTA = {0}", oConduta.CodConduta), Nothing, eDatabases.DataWarehouse).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ClassificacoesDoChamado()
        Banco.Inicializa()
        Dim sUnico = Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim oaClassificacoes = {"Trote Codificacao ", "Orientação Codificacao ", "Engano Codificacao "}.Select(Function(s)
                                                                                       Dim oClassificacao As New BOClassificacao With {.Nome = s & sUnico}
                                                                                       oClassificacao.Salva()
                                                                                       Return oClassificacao
                                                                                   End Function).ToList()
        Using oLista As New ListBox
            For Each oClassificacao In oaClassificacoes.Take(2)
                oLista.Items.Add(New SyleNia.ListItem(oClassificacao.Nome, CStr(oClassificacao.CodClassificacao)))
            Next
            ' Only the first two classifications are linked to call 97010.
            BOClassificacaoChamado.SalvaListaCodChamado(oLista, 97010)
        End Using
        Using oLista As New ListBox
            ' With True the list holds exactly the two classifications linked to the call. Both
            ' sides are sorted because the load order is not asserted.
            BOClassificacaoChamado.CarregaListaFKCodChamado(oLista, 97010, True, Nothing)
            Assert.Equal(oaClassificacoes.Take(2).Select(Function(c) c.Nome).OrderBy(Function(s) s), oLista.Items.Cast(Of SyleNia.ListItem)().Select(Function(i) i.Text).OrderBy(Function(s) s))
            ' With False the list includes the third, unlinked classification.
            BOClassificacaoChamado.CarregaListaFKCodChamado(oLista, 97010, False, Nothing)
            Assert.Contains(oaClassificacoes(2).Nome, oLista.Items.Cast(Of SyleNia.ListItem)().Select(Function(i) i.Text))
        End Using

        Dim oOcorrencia As New BOClassificacaoOcorrencia With {.Nome = "Ocorrência Codificacao " & sUnico, .Ativo = True}
        oOcorrencia.Salva()
        ' CarregaList filtered on Ativo True includes the occurrence classification just saved.
        Assert.Contains(oOcorrencia.Nome, BOClassificacaoOcorrencia.CarregaList(New FiltroClassificacaoOcorrencia With {.Ativo = True}).Select(Function(c) c.Nome))
    End Sub

    <Fact>
    Public Sub ListaDeCondutasEmCacheSegueOsCodigosPedidos()
        Banco.Inicializa()
        Dim sUnico = Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim oCondutas = {"Protocolo AVC Codificacao ", "Protocolo Sepse Codificacao "}.Select(Function(s)
                                                                                       Dim oConduta As New BOConduta With {.Nome = s & sUnico, .UrlHelp = "http://127.0.0.1/protocolo", .Ativo = True}
                                                                                       oConduta.Salva()
                                                                                       Return oConduta
                                                                                   End Function).ToList()
        Using oLista As New ListBox
            ' Each list of codes gets its own cached list.
            For Each oConduta In oCondutas
                ' Each call asks for one code and the list ends up with exactly one item. So each
                ' call replaces the list's items rather than appending, even though the same
                ' ListBox is reused.
                BOConduta.CarregaListaAK1Cache(oLista, New FiltroConduta With {.sListaCodConduta = CStr(oConduta.CodConduta)})
                Assert.Equal(CStr(oConduta.CodConduta), Assert.Single(oLista.Items.Cast(Of SyleNia.ListItem)()).Value)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ListaDeCidsSemFiltro()
        Banco.Inicializa()
        Dim oCid = NovoCid("J11E10", "Influenza por vírus não identificado", Nothing)
        Using oLista As New ListBox
            ' With no filter arguments the list includes the CID saved above.
            BOCid10.CarregaListaAK1ExcecaoListBox(oLista, Nothing, Nothing)
            Assert.Contains(oCid.Descricao, oLista.Items.Cast(Of SyleNia.ListItem)().Select(Function(i) i.Text))
        End Using
    End Sub

    <Fact>
    Public Sub ChamadosDaClassificacao()
        Banco.Inicializa()
        Dim oClassificacao As New BOClassificacao With {.Nome = "Regulação Codificacao " & Guid.NewGuid.ToString("N").Substring(0, 8)}
        oClassificacao.Salva()
        Using oLista As New ListBox
            For Each nChamado In {97020, 97021}
                ' Each item carries the call number as both text and value.
                oLista.Items.Add(New SyleNia.ListItem(CStr(nChamado), CStr(nChamado)))
            Next
            ' The calls linked to the classification become those of the list.
            BOClassificacaoChamado.SalvaListaCodClassificacao(oLista, oClassificacao.CodClassificacao)
        End Using
        Using oLista As New ListBox
            BOClassificacaoChamado.CarregaListaAK1(oLista, New FiltroClassificacaoChamado With {.CodClassificacao = oClassificacao.CodClassificacao})
            ' The loaded items read call number, " - ", classification code, in the order 97020
            ' then 97021.
            Assert.Equal({"97020 - " & oClassificacao.CodClassificacao, "97021 - " & oClassificacao.CodClassificacao}, oLista.Items.Cast(Of SyleNia.ListItem)().Select(Function(i) i.Text))
        End Using
    End Sub

    <Fact>
    Public Sub DecisoesDaCondutaSalvasPelaListaDoMesmoTamanho()
        Banco.Inicializa()
        Dim sUnico = Guid.NewGuid.ToString("N").Substring(0, 8)
        For n = 1 To 3
            ' Three decisions with the same description are inserted straight into DECISOES. They
            ' are read back ordered by COD_DECISAO, so aDecisoes(0) < (1) < (2).
            DBControl.ExecuteSQL(String.Format("INSERT INTO DECISOES (DECISAO, DESCRICAO) VALUES (1, 'Conduta {0}')", sUnico))
        Next
        Dim aDecisoes = DBControl.CarregaDT(String.Format("SELECT COD_DECISAO FROM DECISOES WHERE DESCRICAO = 'Conduta {0}' ORDER BY COD_DECISAO", sUnico), Nothing).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToList()
        Dim oConduta As New BOConduta With {.Nome = "Protocolo Decisoes " & sUnico, .UrlHelp = "http://127.0.0.1/dec", .Ativo = True}
        oConduta.Salva()
        ' The second list is as long as the first, and its highest decision is below the stored one.
        For Each aLista In {({aDecisoes(0), aDecisoes(2)}), ({aDecisoes(0), aDecisoes(1)})}
            Using oLista As New ListBox
                For Each nDecisao In aLista
                    oLista.Items.Add(New SyleNia.ListItem(CStr(nDecisao), CStr(nDecisao)))
                Next
                BODecisaoConduta.SalvaListaCodConduta(oLista, oConduta.CodConduta)
            End Using
        Next
        Dim ligacoes = BODecisaoConduta.CarregaArray(New FiltroDecisaoConduta With {.CodConduta = oConduta.CodConduta})
        Assert.Equal({aDecisoes(0), aDecisoes(1)}, ligacoes.Select(Function(l) l.CodDecisao.Value).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub BuscaCidComPercentualNoMeioDoTexto()
        Banco.Inicializa()
        ' The description contains a literal percent sign between "19" and "da".
        Dim oQueimadura = NovoCid("T31.1E10", "Queimaduras envolvendo de 10 a 19% da superfície corporal", Nothing)
        Dim oCid As New BOCid10
        ' The term typed with its percent sign, between the search's own wildcards.
        oCid.AtualizaCache("%10 a 19% da%")
        Using oArvore As New TreeView
            Dim oRaiz = oArvore.Nodes.Add("CID-10")
            oCid.CarregaNodoAK1Cache(oRaiz, New FiltroCid10 With {.CodPaiNull = 1})
            ' Only the burn code matches the pattern, and it has no parent, so it is the single
            ' top-level node.
            Assert.Equal(oQueimadura.CodCid10, Assert.Single(oRaiz.Nodes.Cast(Of TreeNode)()).Tag)
        End Using
    End Sub

End Class
