Imports Xunit

''' <summary>TTextBox and TRichTextBox: each case runs on both, under pt-BR.</summary>
Public Class CaixaDeTextoTests

    Private Shared Function Caixa(tipo As Type, dado As eDataType, formato As eFormat, texto As String) As Control
        ' Creating by type and setting through Object lets one helper build either class, since
        ' members are resolved by name at run time.
        Dim nova As Object = Activator.CreateInstance(tipo)
        nova.TipoDado = dado
        nova.Formato = formato
        nova.Text = texto
        Return nova
    End Function

    <Theory>
    <InlineData(GetType(TTextBox))>
    <InlineData(GetType(TRichTextBox))>
    Public Sub Validacao_ReescreveNoFormatoPadrao_EPegaValorDevolveOValorTipado(tipo As Type)
        Dim dinheiro As Object = Caixa(tipo, eDataType.DTDouble, eFormat.Dinheiro, "12,5")
        Dim inteiroDinheiro As Object = Caixa(tipo, eDataType.DTInteger, eFormat.Dinheiro, "1234")
        Dim longoDinheiro As Object = Caixa(tipo, eDataType.DTLong, eFormat.Dinheiro, "R$ 5000000000")
        Dim arredondado As Object = Caixa(tipo, eDataType.DTDouble, eFormat.Inteiro, "2,5")
        Dim data As Object = Caixa(tipo, eDataType.DTDate, eFormat.Data, "07/03/2024 10:30")
        Dim hora As Object = Caixa(tipo, eDataType.DTDate, eFormat.Hora, "14:35:50")
        Dim dataHora As Object = Caixa(tipo, eDataType.DTDate, eFormat.DataHora, "7/3/2024 9:05:59")
        Dim vazio As Object = Caixa(tipo, eDataType.DTInteger, eFormat.Numero, "")
        Dim texto As Object = Caixa(tipo, eDataType.DTString, eFormat.Texto, "")
        Janela.Executa(
            Sub(form)
                ' Validation rewrites each box's text; every text assertion below depends on
                ' ValidateChildren having run first.
                Assert.True(form.ValidateChildren())
                ' The pt-BR input 12,5 becomes currency with two decimals, and PegaValor gives the
                ' number.
                Assert.Equal("R$ 12,50", dinheiro.Text)
                Assert.Equal(12.5, dinheiro.PegaValor("Valor"))
                Assert.Equal("R$ 1.234,00", inteiroDinheiro.Text)
                Assert.Equal(1234, inteiroDinheiro.PegaValor("Valor"))
                ' Five billion is beyond Integer, hence DTLong; the R$ typed in the input is
                ' accepted.
                Assert.Equal("R$ 5.000.000.000,00", longoDinheiro.Text)
                Assert.Equal(5000000000L, longoDinheiro.PegaValor("Valor"))
                ' Integer format shows 2,5 as 2, so a half is not rounded up.
                Assert.Equal("2", arredondado.Text)
                ' Date format drops the 10:30 from both text and value.
                Assert.Equal("07/03/2024", data.Text)
                Assert.Equal(New Date(2024, 3, 7), data.PegaValor("Data"))
                Assert.Equal("14:35", hora.Text)
                ' Hour format keeps hours and minutes only, on the zero date.
                Assert.Equal(New Date(0).AddHours(14).AddMinutes(35), hora.PegaValor("Hora"))
                ' Seconds are dropped, not rounded: 9:05:59 shows as 09:05, padded to two digits.
                Assert.Equal("07/03/2024 09:05", dataHora.Text)
                ' An empty numeric box yields Nothing while an empty string box yields empty text.
                Assert.Null(vazio.PegaValor("Vazio"))
                Assert.Equal("", texto.PegaValor("Texto"))
            End Sub, dinheiro, inteiroDinheiro, longoDinheiro, arredondado, data, hora, dataHora, vazio, texto)
    End Sub

    <Theory>
    <InlineData(GetType(TTextBox))>
    <InlineData(GetType(TRichTextBox))>
    Public Sub Validacao_ValorNegativoEmDinheiro_ValidaDeNovoEPegaValorDevolveONegativo(tipo As Type)
        Dim dinheiro As Object = Caixa(tipo, eDataType.DTDouble, eFormat.Dinheiro, "-12,5")
        Dim inteiroDinheiro As Object = Caixa(tipo, eDataType.DTInteger, eFormat.Dinheiro, "-1234")
        Janela.Executa(
            Sub(form)
                Assert.True(form.ValidateChildren())
                Assert.Equal("-R$ 12,50", dinheiro.Text)
                Assert.Equal("-R$ 1.234,00", inteiroDinheiro.Text)
                ' The formatted negative text must itself be accepted when validated again.
                Assert.True(form.ValidateChildren())
                Assert.Equal(-12.5, dinheiro.PegaValor("Valor", False))
                Assert.Equal(-1234, inteiroDinheiro.PegaValor("Valor", False))
            End Sub, dinheiro, inteiroDinheiro)
    End Sub

    <Theory>
    <InlineData(GetType(TTextBox))>
    <InlineData(GetType(TRichTextBox))>
    Public Sub Validacao_TextoInvalido_CancelaComMensagemEPegaValorDevolveNothing(tipo As Type)
        Dim data As Object = Caixa(tipo, eDataType.DTDate, eFormat.Data, "abc")
        Janela.Executa(
            Sub(form)
                Dim antes As Integer = Janela.Mensagens
                ' Invalid text cancels validation and opens exactly one message box, which
                ' Janela's timer closes and counts; the typed text stays and no value is returned.
                Assert.False(form.ValidateChildren())
                Assert.Equal(antes + 1, Janela.Mensagens)
                Assert.Equal("abc", data.Text)
                Assert.Null(data.PegaValor("Data", False))
            End Sub, data)
    End Sub

End Class
