Imports EVTADOR.Logradouro

''' <summary>
''' The postal street tables (CORREIOS_LOCALIDADES, CORREIOS_LOGRADOUROS) emptied for an import and searched by
''' town and term. The import itself reads an Access file through Windows' ODBC Access driver, which this machine
''' can't have: the rows an import leaves are written here directly.
''' </summary>
Public Class LogradourosTests

    <Fact>
    Public Sub PesquisaPorCidadeETermo()
        Banco.Inicializa()
        Dim importador As New ImportadorCorreios("dne.mdb")
        importador.PreparaImportacao()
        Try
            Localidade(1001, "SP", Nothing, 3509502, "Campinas")
            Localidade(1002, "SP", 1001, 3509502, "Barão Geraldo")
            Localidade(2001, "SP", Nothing, 3550308, "São Paulo")
            Logradouro(1, "SP", 1001, 3509502, 10, "Centro", "Barão de Jaguara", "Rua")
            Logradouro(2, "SP", 1001, 3509502, 11, "Guanabara", "Barão de Itapura", "Avenida")
            Logradouro(3, "SP", 1002, 3509502, 12, "Cidade Universitária", "Barão Geraldo de Rezende", "Avenida")
            Logradouro(4, "SP", 2001, 3550308, 20, "Bela Vista", "Barão de Jaguara", "Rua")
            Logradouro(5, "SP", 1001, 3509502, 10, "Centro", "Ré", "Travessa")
            Logradouro(6, "SP", 1001, 3509502, 10, "Centro", "Réveillon", "Praça")

            ' By the locality's name: words in order, anything between them, any case.
            Assert.Equal({"Rua Barão de Jaguara - Centro"}, PesquisaLogradouros.Pesquisa("SP", "Campinas", "barão jag").Select(Function(x) x.ToString()))
            ' By the municipality's code: its districts too, the shorter names first.
            Dim municipio = PesquisaLogradouros.Pesquisa("SP", 3509502, "Bar")
            Assert.Equal({"Barão de Itapura", "Barão de Jaguara", "Barão Geraldo de Rezende"}, municipio.Select(Function(x) x.Logradouro))
            Assert.Equal(12, municipio(2).Bairro)
            Assert.Equal(2, PesquisaLogradouros.Pesquisa("SP", "Campinas", "Bar").Count)
            ' Fewer than three letters: the whole name only.
            Assert.Equal({"Travessa Ré - Centro"}, PesquisaLogradouros.Pesquisa("SP", "Campinas", "Ré").Select(Function(x) x.ToString()))
        Finally
            importador.PreparaImportacao()
        End Try
        Assert.Empty(PesquisaLogradouros.Pesquisa("SP", 3509502, "Barão"))
    End Sub

    Private Shared Sub Localidade(codigo As Integer, uf As String, sub_ As Integer?, municipio As Integer, nome As String)
        Executa("INSERT INTO CORREIOS_LOCALIDADES (LOC_NU, UFE_SG, LOC_NU_SUB, MUN_NU, LOC_NO, LOC_IN_TIPO_LOC) VALUES (@LOC_NU, @UFE_SG, @LOC_NU_SUB, @MUN_NU, @LOC_NO, 'M')",
                {"@LOC_NU", codigo}, {"@UFE_SG", uf}, {"@LOC_NU_SUB", If(sub_, CObj(DBNull.Value))}, {"@MUN_NU", municipio}, {"@LOC_NO", nome})
    End Sub

    Private Shared Sub Logradouro(codigo As Integer, uf As String, localidade As Integer, municipio As Integer, bairro As Integer, nomeBairro As String, nome As String, tipo As String)
        Executa("INSERT INTO CORREIOS_LOGRADOUROS (LOG_NU, UFE_SG, LOC_NU, MUN_NU, BAI_NU, BAI_NO, LOG_NO, TLO_TX) VALUES (@LOG_NU, @UFE_SG, @LOC_NU, @MUN_NU, @BAI_NU, @BAI_NO, @LOG_NO, @TLO_TX)",
                {"@LOG_NU", codigo}, {"@UFE_SG", uf}, {"@LOC_NU", localidade}, {"@MUN_NU", municipio}, {"@BAI_NU", bairro}, {"@BAI_NO", nomeBairro}, {"@LOG_NO", nome}, {"@TLO_TX", tipo})
    End Sub

    Private Shared Sub Executa(sql As String, ParamArray valores As Object()())
        DBControl.ExecuteNonQuery(sql, valores.Select(Function(v) New DBControl.Parametro(CStr(v(0)), v(1))).ToList())
    End Sub

End Class
