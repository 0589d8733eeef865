''' <summary>
''' Hospitals, their specialties and regions, the rankings that suggest a destination and the
''' availability board.
''' </summary>
Public Class HospitaisTests

    ''' <summary>
    ''' Appends the first eight hex characters of a fresh GUID to the name, so repeated runs against
    ''' the same database do not collide on hospital names. Salva fills CodHospital, which every
    ''' caller reads afterwards to link specialties and regions.
    ''' </summary>
    Private Shared Function NovoHospital(sNome As String, nCodBairro As Integer) As BOHospital
        Dim oHospital As New BOHospital With {.Nome = sNome & " " & Guid.NewGuid.ToString("N").Substring(0, 8), .TipoHospital = 1, .Endereco = "Av. Hospitais", .Numeral = "9", .CodBairro = nCodBairro, .Ativo = True}
        oHospital.Salva()
        Return oHospital
    End Function

    ''' <summary>
    ''' Uses the same GUID suffix for specialty names. Salva assigns CodEspecialidade, which the
    ''' aid-type and hospital links below depend on.
    ''' </summary>
    Private Shared Function NovaEspecialidade(sNome As String) As BOEspecialidade
        Dim oEspecialidade As New BOEspecialidade With {.Nome = sNome & " " & Guid.NewGuid.ToString("N").Substring(0, 8)}
        oEspecialidade.Salva()
        Return oEspecialidade
    End Function

    <Fact>
    Public Sub RankingDosHospitaisParaUmTipoDeSocorro()
        ' Each fact starts the database itself, so it can run alone or in any order.
        Banco.Inicializa()
        Dim oBairro = NovoBairro("Bairro Hospitais")
        ' The region gets its own non-default central (Padrao False), so the ranking query is tied
        ' only to rows built here.
        Dim oCentral As New BOCentral With {.Nome = "Central Hospitais " & Guid.NewGuid.ToString("N").Substring(0, 8), .Padrao = False, .Ativo = True}
        oCentral.Salva()
        Dim oRegiao As New BORegiao With {.CodCentral = oCentral.CodCentral, .Nome = "Região Hospitais"}
        oRegiao.Salva()
        Dim oTS As New BOTipoSocorro With {.Descricao = "Dor torácica Hospitais " & Guid.NewGuid.ToString("N").Substring(0, 8), .SelecionarRegLocal = True, .SelecionarRegTelefone = True, .VisualizarRegLocal = True, .VisualizarRegTelefone = True}
        oTS.Salva()
        ' Both specialties are linked to the aid type. A hospital offering both scores 2, and one
        ' offering only cardiology scores 1.
        Dim oCardiologia = NovaEspecialidade("Cardiologia Hospitais"), oHemodinamica = NovaEspecialidade("Hemodinâmica Hospitais")
        For Each oEspecialidade In {oCardiologia, oHemodinamica}
            Call New BOEspecialidadeSocorro With {.CodEspecialidade = oEspecialidade.CodEspecialidade, .CodTs = oTS.CodTs}.Salva()
        Next

        ' All three hospitals share one neighbourhood. Only the region links further down tell
        ' oForaDaRegiao apart from the other two.
        Dim oGeral = NovoHospital("Hospital Geral Hospitais", oBairro.CodBairro.Value)
        Dim oCoracao = NovoHospital("Hospital do Coração Hospitais", oBairro.CodBairro.Value)
        Dim oForaDaRegiao = NovoHospital("Hospital Fora Hospitais", oBairro.CodBairro.Value)
        ' Geral gets only cardiology, while Coração gets both specialties of the aid type.
        Call New BOHospitalEspecialidade With {.CodHospital = oGeral.CodHospital, .CodEspecialidade = oCardiologia.CodEspecialidade, .Eh24hs = True}.Salva()
        For Each oEspecialidade In {oCardiologia, oHemodinamica}
            Call New BOHospitalEspecialidade With {.CodHospital = oCoracao.CodHospital, .CodEspecialidade = oEspecialidade.CodEspecialidade, .Eh24hs = True}.Salva()
        Next
        ' Only Geral and Coração join the region, so a region-filtered ranking must leave
        ' oForaDaRegiao out.
        For Each oHospital In {oGeral, oCoracao}
            Call New BOHospitalRegiao With {.CodHospital = oHospital.CodHospital, .CodRegiao = oRegiao.CodRegiao, .Referencia = False}.Salva()
        Next

        ' Hospitals of the region, most specialties for the aid type first.
        Dim dt As DataTable = BOHospital.CarregaDTRankingTipoSocorro(oTS.CodTs, Nothing, oRegiao.CodRegiao, Nothing)
        ' Coração matches 2 specialties of the aid type and Geral matches 1, and Fora is outside
        ' the region. The result is exactly Coração then Geral.
        Assert.Equal({oCoracao.Nome, oGeral.Nome}, dt.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("NOME"))).ToArray())
        ' RANKING of the top row is Coração's count of matching specialties, 2.
        Assert.Equal(2, CInt(dt.Rows(0)("RANKING")))
        ' The BAIRRO column carries the neighbourhood's name, not its code.
        Assert.Equal(oBairro.Nome, dt.Rows(0)("BAIRRO"))

        ' The most used hospital comes first, numbered, ahead of the alphabetical list.
        BOHospital.IncrementaUso(oForaDaRegiao.CodHospital.Value)
        ' Two increments for Fora against one for Geral make Fora the most used hospital in the
        ' city.
        BOHospital.IncrementaUso(oForaDaRegiao.CodHospital.Value)
        BOHospital.IncrementaUso(oGeral.CodHospital.Value)
        Using oLista As New ListBox
            ' The filter is by city only, not region, so Fora is listed even though it has no
            ' region link.
            BOHospital.CarregaListaRankingAK1(oLista, New FiltroHospital With {.CodCidade = oBairro.CodCidade}, 1)
            Dim itens = oLista.Items.Cast(Of SyleNia.ListItem)().ToList()
            ' Four entries are expected: the numbered top entry plus the three hospitals built
            ' here in the alphabetical list.
            Assert.Equal(4, itens.Count)
            ' The numbered entry's text is a space, the rank padded to two digits, a space, then
            ' the name. Its value is the hospital code as a string.
            Assert.Equal(" 01 " & oForaDaRegiao.Nome, itens(0).Text)
            Assert.Equal(CStr(oForaDaRegiao.CodHospital), itens(0).Value)
        End Using
        Dim oCarregado As New BOHospital
        oCarregado.Carrega(oForaDaRegiao.CodHospital.Value)
        ' The stored Contador equals the number of IncrementaUso calls for Fora, 2.
        Assert.Equal(2, oCarregado.Contador)
    End Sub

    <Fact>
    Public Sub QuadroDeDisponibilidadeDoHospital()
        Banco.Inicializa()
        Dim oHospital = NovoHospital("Hospital Quadro Hospitais", NovoBairro("Bairro Hospitais").CodBairro.Value)
        ' The equipment and the specialty created here are what the availability details below
        ' point at by code.
        Dim oEquipamento As New BOEquipamentoHospital With {.CodHospital = oHospital.CodHospital, .Nome = "Tomógrafo"}
        oEquipamento.Salva()
        Dim oHospEspecialidade As New BOHospitalEspecialidade With {.CodHospital = oHospital.CodHospital, .CodEspecialidade = NovaEspecialidade("Neurologia Hospitais").CodEspecialidade, .Eh24hs = False}
        oHospEspecialidade.Salva()

        ' Validity and restriction go only with situation 2 (out of action).
        Dim oErrada As New BOInfoHospital With {.CodHospital = oHospital.CodHospital, .CodResponsavel = 1, .DataHora = Now, .Situacao = 1, .Restricao = "Sem tomógrafo"}
        ' Situação 1 with a Restrição is refused with an ApplicationException, even with empty
        ' equipment and specialty arrays.
        Assert.Throws(Of ApplicationException)(Sub() oErrada.SalvaInfo({}, {}))

        ' Situação 2 with a Validade four hours ahead and a Restrição is accepted.
        Dim oInfo As New BOInfoHospital With {.CodHospital = oHospital.CodHospital, .CodResponsavel = 1, .DataHora = Now, .Situacao = 2, .Validade = Now.AddHours(4), .Restricao = "Sem tomógrafo"}
        ' SalvaInfo takes the equipment states first, then the specialty states. The details name
        ' only their parent rows (CodEqHosp, CodHospEspecialidade), never the info record.
        oInfo.SalvaInfo({New BOInfoHospitalEquipamento With {.CodEqHosp = oEquipamento.CodEqHosp, .Situacao = 0}},
                        {New BOInfoHospitalEspecialidade With {.CodHospEspecialidade = oHospEspecialidade.CodHospEspecialidade, .Situacao = 1, .Leitos = 3, .VagaEmergencia = 1}})

        Dim oCarregado As New BOHospital
        oCarregado.Carrega(oHospital.CodHospital.Value)
        ' After SalvaInfo, the hospital row points at the new info record, so a fresh Carrega
        ' exposes oInfo's code.
        Assert.Equal(oInfo.CodInfoHospital, oCarregado.CodInfoHospital)
        Dim oEquipamentoInfo As New BOInfoHospitalEquipamento
        ' CarregaUltimo finds the equipment's latest state. Its CodResponsavel of 1 was never set
        ' on the detail, so it comes from the info header.
        Assert.True(oEquipamentoInfo.CarregaUltimo(oEquipamento.CodEqHosp.Value))
        Assert.Equal(1, oEquipamentoInfo.CodResponsavel)
        ' The table is read directly to confirm the specialty detail stored Leitos 3.
        Assert.Equal(3, DBControl.CarregaDT(String.Format("SELECT LEITOS FROM INFO_HOSPITAIS_ESPECIALIDADE WHERE COD_HOSP_ESPECIALIDADE = {0}", oHospEspecialidade.CodHospEspecialidade), Nothing).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub RegiaoDoHospitalPassaAReferenciaSemRecarregar()
        Banco.Inicializa()
        Dim oRegiao As New BORegiao With {.CodCentral = 1, .Nome = "Região Ref Hospitais"}
        oRegiao.Salva()
        Dim oHospitalRegiao As New BOHospitalRegiao With {.CodHospital = NovoHospital("Hospital Ref Hospitais", NovoBairro("Bairro Ref Hospitais").CodBairro.Value).CodHospital, .CodRegiao = oRegiao.CodRegiao, .Referencia = False}
        oHospitalRegiao.Salva()
        ' The same instance is saved a second time without reloading, so the second Salva works
        ' from the code the first one set.
        oHospitalRegiao.Referencia = True
        oHospitalRegiao.Salva()
        Dim oLida As New BOHospitalRegiao
        ' Reading into a fresh object shows the Referencia change reached the database.
        Assert.True(oLida.Carrega(oHospitalRegiao.CodHosptailRegiao.Value))
        Assert.True(oLida.Referencia.Value)
    End Sub

End Class
