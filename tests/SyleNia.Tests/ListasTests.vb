Imports Xunit

Public Class ListasTests

    Private Shared Function Itens() As ListItem()
        ' Two items share the value RJ, so searches by value meet the first one.
        Return {New ListItem("São Paulo", "SP"), New ListItem("Rio de Janeiro", "RJ"), New ListItem("Recife", "RJ")}
    End Function

    <Fact>
    Public Sub TComboBox_AchaPorValorTextoESemAcento_ValidacaoExigeItemExato_AbreAoReceberFoco()
        Dim combo As New TComboBox
        combo.Items.AddRange(Itens())
        Dim outro As New TButton With {.Top = 40}
        Janela.Executa(
            Sub(form)
                ' The duplicate RJ resolves to Rio de Janeiro, the earlier item.
                Assert.Equal("Rio de Janeiro", combo.ComboFindByValue("RJ").Text)
                Assert.Equal("RJ", combo.ComboFindByText("Recife").Value)
                ' Plain text search is exact on case and accents; the Insensitive variant ignores
                ' both.
                Assert.Null(combo.ComboFindByText("sao paulo"))
                Assert.Equal("São Paulo", combo.ComboFindByTextInsensitive("SAO PAULO").Text)
                Assert.Null(combo.ComboFindByValue("MG"))
                ' GetValues pairs value then text, in item order.
                Assert.Equal(Tuple.Create("SP", "São Paulo"), combo.GetValues()(0))
                Assert.Equal(3, combo.CriaArrayItems().Length)

                combo.Text = "Recife"
                Assert.True(form.ValidateChildren())
                Assert.Equal("Recife", combo.SelectedItem.Text)
                ' A prefix of an item's text fails validation and clears the box.
                combo.Text = "Recif"
                Assert.False(form.ValidateChildren())
                Assert.Equal("", combo.Text)

                ' Focus leaves and returns so the combo gets focus anew; the drop-down may open
                ' only once queued messages run, hence Espera pumping them for up to a second.
                outro.Focus()
                combo.Focus()
                Assert.True(Janela.Espera(Function() combo.DroppedDown))
                combo.DroppedDown = False
            End Sub, combo, outro)
    End Sub

    <Fact>
    Public Sub TListBoxETCheckedListBox_AchamPorValorETexto()
        Dim lista As New TListBox
        lista.Items.AddRange(Itens())
        Dim marcaveis As New TCheckedListBox With {.Top = 100}
        marcaveis.Items.AddRange(Itens())
        Janela.Executa(
            Sub(form)
                Assert.Equal("Rio de Janeiro", lista.ListFindByValue("RJ").Text)
                Assert.Equal("RJ", lista.ListFindByText("Recife").Value)
                Assert.Null(lista.ListFindByValue("MG"))
                Assert.Equal("Rio de Janeiro", marcaveis.ListFindByValue("RJ").Text)
                Assert.Equal("SP", marcaveis.ListFindByText("São Paulo").Value)
                ' Text search here is accent-sensitive.
                Assert.Null(marcaveis.ListFindByText("Sao Paulo"))
            End Sub, lista, marcaveis)
    End Sub

    ''' <summary>Exposes the list's DrawItem so that one item can be drawn on a bitmap.</summary>
    Private Class ListaAtiva
        Inherits TListBoxAtivo
        ''' <summary>
        ''' Draws one item with black foreground on white and returns the lowest red value of any
        ''' pixel; pixel p sits at column p Mod 200, row p \ 200, so p = 405 is (5, 2).
        ''' </summary>
        Public Function TomMaisEscuro(indice As Integer) As Integer
            Using figura As New Bitmap(200, ItemHeight), grafico As Graphics = Graphics.FromImage(figura)
                OnDrawItem(New DrawItemEventArgs(grafico, Font, New Rectangle(0, 0, 200, ItemHeight), indice, DrawItemState.None, Color.Black, Color.White))
                Return Enumerable.Range(0, 200 * ItemHeight).Min(Function(p) CInt(figura.GetPixel(p Mod 200, p \ 200).R))
            End Using
        End Function
    End Class

    <Fact>
    Public Sub TListBoxAtivo_DesenhaItemInativoEmCinza()
        Dim lista As New ListaAtiva
        lista.Items.Add(New ListItemAtivo("Ativo", "1", True))
        ' An inactive item can wrap an existing ListItem together with its flag.
        lista.Items.Add(New ListItemAtivo(New ListItem("Inativo", "2"), False))
        Janela.Executa(
            Sub(form)
                Assert.Equal(DrawMode.OwnerDrawFixed, lista.DrawMode)
                ' Black text leaves a pixel near 0; the inactive item's darkest pixel must stay in
                ' a mid-gray band.
                Assert.InRange(lista.TomMaisEscuro(0), 0, 60)
                Assert.InRange(lista.TomMaisEscuro(1), 100, 140)
            End Sub, lista)
    End Sub

    <Fact>
    Public Sub TTreeView_AchaPorNomeEmProfundidade_DescendentesPaiAntesDosFilhos()
        Dim arvore As New TTreeView
        Dim a As TreeNode = arvore.Nodes.Add("a", "A")
        a.Nodes.Add("a1", "A1").Nodes.Add("x", "primeiro")
        arvore.Nodes.Add("b", "B").Nodes.Add("x", "segundo")
        Janela.Executa(
            Sub(form)
                ' x exists under A1 and under B; primeiro wins because the search goes through A's
                ' subtree before B.
                Assert.Equal("primeiro", arvore.FindByName("x").Text)
                Assert.Equal("A1", arvore.FindByName("a1").Text)
                Assert.Null(arvore.FindByName("c"))
                ' Descendants list each parent before its children, depth first, repeated names
                ' included.
                Assert.Equal({"a", "a1", "x", "b", "x"}, TTreeView.Descendentes(arvore.Nodes).Select(Function(n) n.Name))
                ' A leaf's empty collection yields nothing.
                Assert.Empty(TTreeView.Descendentes(a.Nodes(0).Nodes(0).Nodes))
            End Sub, arvore)
    End Sub

End Class
