Imports Xunit

Public Class OutrosControlesTests

    <Fact>
    Public Sub THelpButton_SoApareceQuandoAPaginaExisteNaPastaHELPDoExecutavel()
        Dim pasta As String = IO.Path.Combine(IO.Path.GetDirectoryName(Application.ExecutablePath), "HELP")
        Dim criouPasta As Boolean = Not IO.Directory.Exists(pasta)
        ' A random file name guarantees this page does not exist before the test writes it, so
        ' only the file created here can make the button appear.
        Dim pagina As String = IO.Path.GetRandomFileName() & ".htm"
        ' This button points at a page that is never written, so it serves as the hidden case.
        Dim ausente As New THelpButton With {.HelpPage = "ausente.htm"}
        Dim presente As New THelpButton With {.HelpPage = pagina}
        ' The folder and page are written after the buttons are built but before the form is
        ' shown, so visibility is judged against files already on disk.
        IO.Directory.CreateDirectory(pasta)
        IO.File.WriteAllText(IO.Path.Combine(pasta, pagina), "<html></html>")
        Try
            Janela.Executa(
                Sub(form)
                    Assert.False(ausente.Visible)
                    Assert.True(presente.Visible)
                    Assert.Equal("Ajuda", presente.Text)
                    Assert.Equal(Estilo.cButtonFundo, presente.BackColor)
                End Sub, ausente, presente)
        Finally
            IO.File.Delete(IO.Path.Combine(pasta, pagina))
            ' The folder is removed only when this test created it, leaving an existing HELP
            ' folder alone.
            If criouPasta Then IO.Directory.Delete(pasta)
        End Try
    End Sub

    <Fact>
    Public Sub TPictureWait_MostraAFiguraDeEsperaAjustada()
        Dim espera As New TPictureWait
        Janela.Executa(
            Sub(form)
                Assert.NotNull(espera.Image)
                Assert.Equal(PictureBoxSizeMode.Zoom, espera.SizeMode)
            End Sub, espera)
    End Sub

    <Fact>
    Public Sub DateTimePickerToolStripItem_RepassaFormatoEValorEAvisaAMudancaComElePropio()
        Dim barra As New ToolStrip
        Dim data As New DateTimePickerToolStripItem With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy"}
        barra.Items.Add(data)
        Dim remetente As Object = Nothing
        ' The handler keeps the sender so the test can check that the event passes the item
        ' itself.
        AddHandler data.ValueChanged, Sub(s, e) remetente = s
        Janela.Executa(
            Sub(form)
                data.Value = New Date(2024, 3, 7)
                Assert.Same(data, remetente)
                ' Only the date part is compared, so any time portion in Value does not affect the
                ' result.
                Assert.Equal(New Date(2024, 3, 7), data.Value.Date)
                Assert.Equal(DateTimePickerFormat.Custom, data.Format)
                Assert.Equal("dd/MM/yyyy", data.CustomFormat)
            End Sub, barra)
    End Sub

End Class
