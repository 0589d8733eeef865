Imports Xunit

Public Class DocumentosTests

    <Fact>
    Public Sub ValidaCPF_ConfereOsDoisDigitosERecusaRepetidosETamanhoErrado()
        ' By the standard CPF rule, 529982247 weighted 10 down to 2 sums 295; 295 mod 11 is 9 and
        ' 11 - 9 gives check digit 2, and the same with weights 11 to 2 gives 5.
        Assert.True(TCPFTextBox.ValidaCPF("52998224725"))
        ' This row changes the first check digit and the next the second.
        Assert.False(TCPFTextBox.ValidaCPF("52998224715"))
        Assert.False(TCPFTextBox.ValidaCPF("52998224724"))
        ' Eleven equal digits satisfy the arithmetic yet must be refused.
        Assert.False(TCPFTextBox.ValidaCPF("11111111111"))
        Assert.False(TCPFTextBox.ValidaCPF("5299822472"))
        Assert.False(TCPFTextBox.ValidaCPF("5299822472a"))
        Assert.False(TCPFTextBox.ValidaCPF(Nothing))
    End Sub

    <Fact>
    Public Sub ValidaCNPJ_ConfereOsDoisDigitos()
        Assert.True(TCNPJTextBox.ValidaCNPJ("11222333000181"))
        ' Again one row per altered check digit; a short number and Nothing are refused too.
        Assert.False(TCNPJTextBox.ValidaCNPJ("11222333000191"))
        Assert.False(TCNPJTextBox.ValidaCNPJ("11222333000182"))
        Assert.False(TCNPJTextBox.ValidaCNPJ("1122233300018"))
        Assert.False(TCNPJTextBox.ValidaCNPJ(Nothing))
    End Sub

    <Fact>
    Public Sub CaixasNaJanela_ComMascara_MarcamDocumentoInvalidoEmVermelho()
        Dim cpf As New TCPFTextBox
        Dim cnpj As New TCNPJTextBox With {.Top = 30}
        Janela.Executa(
            Sub(form)
                Assert.Equal("999.999.999-99", cpf.Mask)
                cpf.Text = "529.982.247-25"
                ' Text set with the mask's punctuation reads back as digits only.
                Assert.Equal("52998224725", cpf.Text)
                Assert.False(cpf.Invalido)
                cpf.Text = "52998224724"
                Assert.True(cpf.Invalido)
                ' An invalid number turns the text red.
                Assert.Equal(Color.Red, cpf.ForeColor)
                Assert.Equal("99.999.999/9999-99", cnpj.Mask)
                cnpj.Text = "11.222.333/0001-81"
                Assert.False(cnpj.Invalido)
                cnpj.Text = "11222333000182"
                Assert.True(cnpj.Invalido)
                Assert.Equal(Color.Red, cnpj.ForeColor)
                cnpj.Text = ""
                ' An empty box is not marked invalid.
                Assert.False(cnpj.Invalido)
            End Sub, cpf, cnpj)
    End Sub

End Class
