Imports Xunit

Public Class PainelFiltroTests

    <Fact>
    Public Sub TButtonPanelFiltro_ExpandeERecolhe_ValorEscondidoDaCorDeAlarme()
        ' A height of 40 is the collapsed area; controls placed below it count as hidden filter
        ' fields.
        Dim painel As New TPanel With {.Height = 40, .Width = 300}
        Dim botao As New TButtonPanelFiltro With {.Text = "+", .Name = "pbFiltro"}
        Dim atualizar As New TButton With {.Name = "pbAtualizar", .Left = 100}
        ' The text box and check box start below the 40-pixel area and hidden; the check box ends
        ' at 90+20=110, and the expanded height checked later is 120.
        Dim texto As New TTextBox With {.Top = 50, .Height = 20, .Visible = False}
        Dim marcador As New TCheckBox With {.Top = 90, .Height = 20, .Visible = False}
        painel.Controls.AddRange({botao, atualizar, texto, marcador})
        Janela.Executa(
            Sub(form)
                Assert.True(botao.Visible)
                botao.PerformClick()
                Assert.Equal("-", botao.Text)
                Assert.True(texto.Visible AndAlso marcador.Visible)
                Assert.Equal(120, painel.Height)

                ' Text is typed while expanded so that collapsing hides a filled field, which
                ' should turn the button to the alarm colour.
                texto.Text = "filtro"
                botao.PerformClick()
                Assert.Equal("+", botao.Text)
                Assert.False(texto.Visible OrElse marcador.Visible)
                Assert.Equal(40, painel.Height)
                Assert.Equal(Estilo.cButtonAlarme, botao.BackColor)

                texto.Text = ""
                ' Calling AjustaStatus again updates the colour from the hidden fields: an empty
                ' text box gives the normal colour, then a ticked check box gives alarm.
                botao.AjustaStatus()
                Assert.Equal(Estilo.cButtonFundo, botao.BackColor)
                marcador.Checked = True
                botao.AjustaStatus()
                Assert.Equal(Estilo.cButtonAlarme, botao.BackColor)
            End Sub, painel)
    End Sub

    <Fact>
    Public Sub TButtonPanelFiltro_NadaAbaixoDaAreaRecolhida_BotaoSome()
        ' No control sits below the 40-pixel area here, so the filter button has nothing to expand
        ' and should hide.
        Dim painel As New TPanel With {.Height = 40}
        Dim botao As New TButtonPanelFiltro With {.Text = "+"}
        painel.Controls.AddRange({botao, New TButton With {.Name = "pbAtualizar", .Left = 100}})
        Janela.Executa(Sub(form) Assert.False(botao.Visible), painel)
    End Sub

End Class
