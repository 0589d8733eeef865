''' <summary>
''' People (staff) found by their registration number (CPF), their professional role and regions.
''' </summary>
Public Class PessoasTests

    ''' <summary>
    ''' Creates, saves and returns an active-member professional role, so callers can read its CodFp
    ''' once it is saved; each test passes its own names so roles from different tests stay apart.
    ''' </summary>
    Private Shared Function NovaFuncao(sNome As String, sNomeCurto As String) As BOFuncaoProfissional
        Dim oFuncao As New BOFuncaoProfissional With {.Nome = sNome, .NomeCurto = sNomeCurto, .Integrante = True}
        oFuncao.Salva()
        Return oFuncao
    End Function

    <Fact>
    Public Sub PessoaPeloCpfComFuncaoERegioes()
        Banco.Inicializa()
        Dim oFuncao = NovaFuncao("Pessoas Médico regulador", "PessoasMR")
        ' The role is found again by its short name alone through the filter, and it must be the
        ' same record just saved.
        Assert.Equal(oFuncao.CodFp, BOFuncaoProfissional.RetornaFuncaoProfissional(New FiltroFuncaoProfissional With {.NomeCurto = "PessoasMR"}).CodFp)

        Dim oPessoa As New BOPessoa With {.Nome = "Pessoas Carla", .CodFP = oFuncao.CodFp, .CodCentral = 1, .NumRegistro = "12345678900", .Ativo = True}
        oPessoa.Salva(Nothing)
        Dim oLida As New BOPessoa
        ' CarregaAK2 loads a person by registration number and returns True when a row matches.
        Assert.True(oLida.CarregaAK2("12345678900"))
        Assert.Equal("Pessoas Carla", oLida.Nome)
        ' The grid name is the first word of the full name ("Pessoas Carla" gives "Pessoas"), and
        ' a person with no name yields the literal text "NULL" rather than an empty string.
        Assert.Equal("Pessoas", oLida.NomePessoaParaGrid)
        Assert.Equal("NULL", New BOPessoa().NomePessoaParaGrid)
        Assert.Equal("PessoasMR", oLida.FuncaoProfissional.NomeCurto)

        Dim oPessoas As New ListBox
        oPessoas.Items.Add(New SyleNia.ListItem(oPessoa.Nome, oPessoa.CodPessoa.ToString))
        ' Each list item's Value carries a person's code as text, and SalvaListaCodRegiao links
        ' every listed person to region 3201; reading by person then gives exactly that one
        ' region.
        BOPessoaRegiao.SalvaListaCodRegiao(oPessoas, 3201)
        Assert.Equal({3201}, BOPessoaRegiao.CarregaListaFKCodPessoa(oPessoa.CodPessoa.Value).ToArray)
        Dim oLista As New ListBox
        ' The reverse lookup by region fills the list box with items whose Value is the person's
        ' code.
        BOPessoaRegiao.CarregaListaFKCodRegiao(oLista, 3201, True, Nothing)
        Assert.Equal(oPessoa.CodPessoa.ToString, CType(oLista.Items(0), SyleNia.ListItem).Value)
    End Sub

    <Fact>
    Public Sub NumeroDeRegistroEGuardadoComoNumero()
        Banco.Inicializa()
        Dim oPessoa As New BOPessoa With {.Nome = "Pessoas Davi", .CodFP = NovaFuncao("Pessoas Condutor", "PessoasCD").CodFp, .CodCentral = 1, .NumRegistro = "Pessoas-1", .Ativo = True}
        ' "Pessoas-1" is not numeric, so the save is refused with the localized invalid-value
        ' message built from the registration column's localized label.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() oPessoa.Salva(Nothing))
        Assert.Equal(String.Format(ML.Valor("WCampoValorInvalido"), ML.Valor("frmPessoasColNUM_REGISTRO")), ex.Message)
        ' The spaces and leading zeros are dropped on save: " 0032000 " is kept as the number
        ' 32000, so loading by "32000" finds the person.
        oPessoa.NumRegistro = " 0032000 "
        oPessoa.Salva(Nothing)
        Assert.True(New BOPessoa().CarregaAK2("32000"))
    End Sub

    <Fact>
    Public Sub FuncaoObrigatoriaContinuaObrigatoriaAoSalvar()
        Banco.Inicializa()
        Dim oFuncao = NovaFuncao("Pessoas Enfermeiro", "PessoasEN")
        ' The mandatory flag is set straight in FUNCOES_PROFISSIONAIS with a parameterized
        ' command, so the next load of the role sees it.
        DBControl.ExecuteNonQuery("UPDATE FUNCOES_PROFISSIONAIS SET OBRIGATORIO = 1 WHERE COD_FP = @COD_FP", New List(Of DBControl.Parametro) From {New DBControl.Parametro("@COD_FP", oFuncao.CodFp)})
        Dim oLida As New BOFuncaoProfissional
        oLida.Carrega(oFuncao.CodFp.Value)
        ' Saving a loaded mandatory role must keep the flag: after reloading, Remove still refuses
        ' with the mandatory-role message.
        oLida.Salva()
        oLida.Carrega(oFuncao.CodFp.Value)
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() oLida.Remove())
        Assert.Equal("Esta função é obrigatória no sistema e não pode ser alterada", ex.Message)
    End Sub

    <Fact>
    Public Sub FuncaoSalvaDeNovoSemRecarregar()
        Banco.Inicializa()
        Dim oFuncao = NovaFuncao("Pessoas Técnico", "PessoasTE")
        oFuncao.Nome = "Pessoas Técnico de enfermagem"
        ' Two saves on the same object without reloading must both update the one row, so the
        ' reloaded short name is the last one set.
        oFuncao.Salva()
        oFuncao.NomeCurto = "PessoasTN"
        oFuncao.Salva()
        Dim oLida As New BOFuncaoProfissional
        oLida.Carrega(oFuncao.CodFp.Value)
        Assert.Equal("PessoasTN", oLida.NomeCurto)
    End Sub

    <Fact>
    Public Sub PessoaForaDoServicoApareceNaLista()
        Banco.Inicializa()
        Dim oPessoa As New BOPessoa With {.Nome = "Pessoas Elisa", .CodFP = NovaFuncao("Pessoas Socorrista", "PessoasSC").CodFp, .CodCentral = 1, .NumRegistro = "98765432100", .Ativo = True}
        oPessoa.Salva(Nothing)
        Dim oLista As New ListBox
        ' The new person has no link to service 3202, yet the listing called with False still
        ' includes them; items are matched by their Value against the person's code as text.
        BOPessoaServico.CarregaListaFKCodServico(oLista, 3202, False, Nothing)
        Assert.Contains(oPessoa.CodPessoa.ToString, oLista.Items.Cast(Of SyleNia.ListItem).Select(Function(i) i.Value))
    End Sub

End Class
