''' <summary>
''' The neighbourhood that the tests of regions, places, bases, hospitals and dispatch stand in: a new country,
''' state, city and neighbourhood saved through the address registry's own BO classes.
''' </summary>
Friend Module Geografia

    Friend Function NovoBairro(sNome As String) As BOBairro
        Dim sUnico = sNome & " " & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim oPais As New BOPais With {.Nome = "País " & sUnico, .Ativo = True}
        oPais.Salva()
        Dim oEstado As New BOEstado With {.CodPais = oPais.CodPais, .Nome = "Estado " & sUnico, .Uf = "PE", .Ativo = True}
        oEstado.Salva()
        Dim oCidade As New BOCidade With {.CodEstado = oEstado.CodEstado, .Nome = "Cidade " & sUnico, .Ativo = True}
        oCidade.Salva()
        Dim oBairro As New BOBairro With {.CodCidade = oCidade.CodCidade, .Nome = sNome, .Ativo = True}
        oBairro.Salva()
        Return oBairro
    End Function

End Module
