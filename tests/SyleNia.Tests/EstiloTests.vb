Imports Xunit

Public Class EstiloTests

    <Fact>
    Public Sub TForm_AoCarregar_AplicaEstiloEmTodaArvoreDeControles()
        Dim painel As New TPanel
        Dim marcador As New TCheckBox
        ' The checkbox reaches the window only through the panel, so its style shows the form
        ' reaches nested controls.
        painel.Controls.Add(marcador)
        Dim titulo As New TLabel With {.TipoLayout = eLabelLayout.Title}
        Dim rotulo As New TLabel
        Dim botao As New TButton
        Dim leitura As New TTextBox With {.ReadOnly = True}
        Dim livre As New TTreeView With {.AutoEstilo = False, .BackColor = Color.Red}
        Dim grade As New TDataGridView
        Dim lista As New TListView
        Janela.Executa(
            Sub(form)
                ' The test sets none of these values, so each comes from the style applied when
                ' the form loads.
                Assert.Equal(Estilo.cFormFundo, form.BackColor)
                Assert.Equal(Estilo.cPanelFundo, painel.BackColor)
                ' Checkboxes get bold italic, title labels bold and other labels italic.
                Assert.Equal(FontStyle.Bold Or FontStyle.Italic, marcador.Font.Style)
                Assert.Equal(FontStyle.Bold, titulo.Font.Style)
                Assert.Equal(FontStyle.Italic, rotulo.Font.Style)
                Assert.Equal(Estilo.cButtonFundo, botao.BackColor)
                Assert.Equal(Estilo.FontSize, botao.Font.Size)
                Assert.Equal(Estilo.sFont, botao.Font.OriginalFontName)
                Assert.Equal(Estilo.cTextFundoRO, leitura.BackColor)
                ' Switching ReadOnly off swaps the background at once, so the style follows the
                ' property after load too.
                leitura.ReadOnly = False
                Assert.Equal(Estilo.cTextFundo, leitura.BackColor)
                ' AutoEstilo False keeps the color set in code.
                Assert.Equal(Color.Red, livre.BackColor)
                Assert.Equal(Estilo.cDataGridFundo, grade.BackColor)
                Assert.Equal(Estilo.cListViewFundo, lista.BackColor)
            End Sub, painel, titulo, rotulo, botao, leitura, livre, grade, lista)
    End Sub

    <Fact>
    Public Sub Token_MostraTextoDoML_TokenVazioSoTrocaOTextoDoFormEDoMenu()
        Dim rotulo As New TLabel With {.Text = "antes"}
        Dim botao As New TButton
        Dim marcador As New TCheckBox
        Dim radio As New TRadioButton
        ' The tab page gets its text though only its TabControl is passed to the window.
        Dim abas As New TabControl
        Dim aba As New TTabPage
        abas.TabPages.Add(aba)
        Dim menu As New TMenuItem With {.Text = "antes"}
        Janela.Executa(
            Sub(form)
                ' Tokens are looked up in the language file Janela writes: WJanela and WAjuda map
                ' to the texts asserted here.
                form.Token = "WJanela"
                Assert.Equal("Janela de teste", form.Text)
                ' An empty token leaves a label's text as it was, but clears a menu item's text.
                rotulo.Token = ""
                Assert.Equal("antes", rotulo.Text)
                rotulo.Token = "WJanela"
                Assert.Equal("Janela de teste", rotulo.Text)
                botao.Token = "WAjuda"
                marcador.Token = "WAjuda"
                ' A token missing from the file shows as its name in brackets.
                radio.Token = "Inexistente"
                aba.Token = "WJanela"
                Assert.Equal("Ajuda", botao.Text)
                Assert.Equal("Ajuda", marcador.Text)
                Assert.Equal("[Inexistente]", radio.Text)
                Assert.Equal("Janela de teste", aba.Text)
                menu.Token = "WAjuda"
                Assert.Equal("Ajuda", menu.Text)
                menu.Token = ""
                Assert.Equal("", menu.Text)
                ' A Nothing token also clears the form's caption.
                form.Token = Nothing
                Assert.Equal("", form.Text)
            End Sub, rotulo, botao, marcador, radio, abas)
    End Sub

End Class
