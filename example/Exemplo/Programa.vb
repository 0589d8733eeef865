''' <summary>
''' The host's part of the front end, and no more: connects to the databases of the registry setting
''' (BOUtil.InicializaBancos) and shows a SyleNia form listing the neighbourhoods of the database.
''' </summary>
Module Programa

    Sub Main()
        Application.EnableVisualStyles()
        BOUtil.InicializaBancos()

        Dim oForm As New TForm With {.Text = "Bairros", .Width = 400, .Height = 300}
        Dim oLista As New TListBox With {.Dock = DockStyle.Fill}
        oForm.Controls.Add(oLista)
        BOBairro.CarregaListaAK1(oLista, New FiltroBairro With {.Ativo = True})
        Application.Run(oForm)
    End Sub

End Module
