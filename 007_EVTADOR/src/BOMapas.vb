' Loads a web page in a hosted WebBrowser that locates an address and reads back the coordinates
' it shows. Carrega builds the address either from a saved call record or from the street fields
' plus a neighbourhood, and navigates to the page. Browser_DocumentCompleted sets bCarregou, which
' callers must wait on before calling leCoordenadas to copy the page's latitude and longitude into
' the public fields. Browser must be assigned before any navigation, and Finaliza releases it.
Imports System.Windows.Forms

Public Class BOMapas
    Public CodChamado As Integer = 0
    Public CodBairro As Integer = 0
    Public Logradouro As String = String.Empty
    Public Numero As String = String.Empty
    Public Latitude As Double
    Public Longitude As Double
    Public bCarregou As Boolean = False

    Public WithEvents Browser As WebBrowser
    Private document As HtmlDocument

    ''' <summary>
    ''' Both branches build "street,number,city,country", escape it with Uri.EscapeDataString and
    ''' pass it as the endereco query value. If CodChamado is set but that call fails to load,
    ''' nothing is navigated and bCarregou stays False.
    ''' </summary>
    Public Sub Carrega()
        Dim oBOParametro As BOParametro = New BOParametro
        oBOParametro.CarregaAK1(eParametros.URLAplicacaoWEB, Nothing, Nothing)
        bCarregou = False
        If Me.CodChamado <> 0 Then
            Dim oBOChamado As BOChamado = New BOChamado
            If oBOChamado.Carrega(CodChamado, Nothing, Nothing) Then
                Dim strEndereco = String.Format("{0},{1},{2},{3}", oBOChamado.Endereco, oBOChamado.Numeral, oBOChamado.Bairro.Cidade.Nome, oBOChamado.Bairro.Cidade.Estado.Paises.Nome)
                Browser.Navigate(String.Format("{0}/Default.aspx?endereco={1}", oBOParametro.ValorString, Uri.EscapeDataString(strEndereco)))
            End If
        Else
            Dim oBoBairro = New BOBairro
            oBoBairro.Carrega(CodBairro, Nothing)
            Dim strEndereco = String.Format("{0},{1},{2},{3}", Logradouro, Numero, oBoBairro.Cidade.Nome, oBoBairro.Cidade.Estado.Paises.Nome)
            Browser.Navigate(String.Format("{0}/Default.aspx?endereco={1}", oBOParametro.ValorString, Uri.EscapeDataString(strEndereco)))
        End If

    End Sub
    Public Sub leCoordenadas()
        document = Browser.Document
        ' CDbl converts using the current culture. A missing element or an empty value makes this
        ' throw.
        Latitude = CDbl(document.All.Item("txtLatitude").GetAttribute("value"))
        Longitude = CDbl(document.All.Item("txtLongitude").GetAttribute("value"))
    End Sub
    Private Sub Browser_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles Browser.DocumentCompleted
        ' WebBrowser can raise this event once per frame, so the flag only says that some document
        ' finished.
        bCarregou = True
    End Sub

    Public Sub CarregaEnderecos()
        bCarregou = False
        Dim oBOParametro As BOParametro = New BOParametro
        oBOParametro.CarregaAK1(eParametros.URLAplicacaoWEB, Nothing, Nothing)
        Dim strEndereco = String.Format("{0}", oBOParametro.ValorString)
        Browser.Navigate(strEndereco)
    End Sub

    Public Sub Finaliza()
        document = Nothing
        ' After this, Browser is Nothing, so Carrega or CarregaEnderecos would fail until a new
        ' browser is assigned.
        If Browser IsNot Nothing Then Browser.Dispose()
        Browser = Nothing
    End Sub

End Class
