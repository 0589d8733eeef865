''' <summary>
''' Users, profiles, rights, logged-in users and the access audit.
''' </summary>
Public Class UsuariosTests

    ' A user with a profile that holds the right; the password is given in plain text, as the screen does.
    Private Shared Function NovoUsuario(sLogin As String, sSenha As String, direito As eDireitos) As BOUsuario
        ' Each user gets a profile of its own, named after the login. The right is granted to the
        ' profile, and the user receives it through membership.
        Dim oPerfil As New BOPerfil With {.Nome = "Perfil " & sLogin, .TipoDireito = eTipoDireito.Geral}
        oPerfil.Salva()
        Call New BODireitoPerfil With {.CodDireito = direito, .CodPerfil = oPerfil.CodPerfil}.Salva()
        Dim oUsuario As New BOUsuario With {.Ativo = True, .CodPessoa = 31, .Login = sLogin, .Senha = sSenha}
        oUsuario.Salva()
        Call New BOUsuarioPerfil With {.CodUsuario = oUsuario.CodUsuario, .CodPerfil = oPerfil.CodPerfil}.Salva()
        Return oUsuario
    End Function

    ' What the web service receives: the password encrypted with the lower-cased login.
    Private Shared Function Cifra(sLogin As String, sSenha As String) As String
        ' The login is lower-cased first, so Usuarios.Entra is encrypted as usuarios.entra.
        Return Configuracao.Cifra(sLogin.ToLower, sSenha)
    End Function

    <Fact>
    Public Sub UsuarioComDireitoEntraMarcaSessaoERegistraAcesso()
        Banco.Inicializa()
        Dim oNovo = NovoUsuario("Usuarios.Entra", "usuarios-segredo", eDireitos.ConsultaChamadosViaWebService)

        ' Returns the user when login, password and right all match. A later test shows each
        ' failure gives Nothing.
        Dim oUsuario = BOUsuario.ValidaConsultaChamadosWebServiceSAPHUS("Usuarios.Entra", Cifra("Usuarios.Entra", "usuarios-segredo"))
        Assert.Equal(oNovo.CodUsuario, oUsuario.CodUsuario)
        ' ValidaSenha takes the plain password and checks it against the stored one.
        Assert.True(oUsuario.ValidaSenha("usuarios-segredo"))
        ' Rights come back as integer codes, so the enum is cast before Contains.
        Assert.Contains(CInt(eDireitos.ConsultaChamadosViaWebService), oUsuario.CarregaDireitos(eTipoDireito.Geral))
        Assert.Equal("Perfil Usuarios.Entra", oUsuario.Perfis(eTipoDireito.Geral).Single().Nome)

        ' The session row is kept one per user; it expires 30 seconds after the last mark.
        BOUsuarioLogado.MarcaUsuarioLogado(oUsuario.CodUsuario.Value)
        ' The second mark updates the existing row instead of adding a new one.
        BOUsuarioLogado.MarcaUsuarioLogado(oUsuario.CodUsuario.Value)
        Dim oSessoes = BOUsuarioLogado.CarregaArray(New FiltroUsuarioLogado With {.CodUsuario = oUsuario.CodUsuario})
        Assert.Single(oSessoes)
        ' The limit is inclusive: 30 seconds after the mark the session is still valid, and at 31
        ' it has expired.
        Assert.False(oSessoes(0).Expirou(oSessoes(0).Datahora.Value.AddSeconds(30)))
        Assert.True(oSessoes(0).Expirou(oSessoes(0).Datahora.Value.AddSeconds(31)))

        ' Two logins and one logoff at the station leave the user logged in there once.
        For Each operacao In {eOperacaoAcesso.Login, eOperacaoAcesso.Login, eOperacaoAcesso.Logoff}
            ' The operation's name is used as the access description.
            BOAcesso.RegistraAcesso(oUsuario.CodUsuario.Value, Now, "Usuarios-ESTACAO", operacao.ToString, operacao, Nothing, Nothing)
        Next
        ' One row per user at the station, with DIFF as logins minus logoffs: 2 - 1 = 1.
        Dim dt = BOAcesso.DiferencaLogin(New FiltroAcesso With {.Estacao = "Usuarios-ESTACAO"})
        Assert.Equal(oUsuario.CodUsuario.Value, CInt(dt.Rows.Cast(Of DataRow).Single()("COD_USUARIO")))
        Assert.Equal(1, CInt(dt.Rows(0)("DIFF")))
        ' All three accesses are kept, the logoff included.
        Assert.Equal(3, BOAcesso.CarregaArray(New FiltroAcesso With {.CodUsuario = oUsuario.CodUsuario}).Length)
    End Sub

    <Fact>
    Public Sub AcessosSaoFiltradosPeloNomeDaPessoaDoUsuario()
        Banco.Inicializa()
        DBControl.ExecuteSQL("INSERT INTO PESSOAS (NOME, ATIVO) VALUES ('Usuarios Pessoa Acesso', 1)")
        ' The new person's code is read back by its unique name.
        Dim nCodPessoa As Integer = CInt(DBControl.CarregaDT("SELECT COD_PESSOA FROM PESSOAS WHERE NOME = 'Usuarios Pessoa Acesso'", Nothing).Rows(0)(0))
        Dim oUsuario As New BOUsuario With {.Ativo = True, .CodPessoa = nCodPessoa, .Login = "Usuarios.Nome", .Senha = "usuarios-segredo"}
        oUsuario.Salva()
        BOAcesso.RegistraAcesso(oUsuario.CodUsuario.Value, Now, "Usuarios-NOME", "Login", eOperacaoAcesso.Login, Nothing, Nothing)

        ' The array reads ACESSOS alone and the table joins the person; both find the entry by the name.
        Dim oAcessos = BOAcesso.CarregaArray(New FiltroAcesso With {.NomeUsuario = "Usuarios Pessoa%"})
        Assert.Equal(oUsuario.CodUsuario, oAcessos.Single().CodUsuario)
        Assert.Equal(1, BOAcesso.CarregaDT(New FiltroAcesso With {.NomeUsuario = "Usuarios Pessoa%"}).Rows.Count)
    End Sub

    <Fact>
    Public Sub WebServiceRecusaSenhaErradaSenhaPadraoInativoESemDireito()
        Banco.Inicializa()
        NovoUsuario("Usuarios.Padrao", "123456", eDireitos.ConsultaChamadosViaWebService)
        NovoUsuario("Usuarios.SemDireito", "usuarios-segredo", eDireitos.CadastroUsuariosLeitura)
        NovoUsuario("Usuarios.Inativo", "usuarios-segredo", eDireitos.ConsultaChamadosViaWebService)
        Dim oInativo As New BOUsuario
        ' Loaded by login and saved as inactive. Its password was set when it was created.
        oInativo.CarregaAK1("Usuarios.Inativo")
        oInativo.Ativo = False
        oInativo.Salva()

        ' The cases fail for: a wrong password (on the inactive user), the default password 123456
        ' even when correct, an inactive user, a missing right, and an unknown login. All give
        ' Nothing and none throws.
        Assert.Null(BOUsuario.ValidaConsultaChamadosWebServiceSAPHUS("Usuarios.Inativo", Cifra("Usuarios.Inativo", "outra")))
        Assert.Null(BOUsuario.ValidaConsultaChamadosWebServiceSAPHUS("Usuarios.Padrao", Cifra("Usuarios.Padrao", "123456")))
        Assert.Null(BOUsuario.ValidaConsultaChamadosWebServiceSAPHUS("Usuarios.Inativo", Cifra("Usuarios.Inativo", "usuarios-segredo")))
        Assert.Null(BOUsuario.ValidaConsultaChamadosWebServiceSAPHUS("Usuarios.SemDireito", Cifra("Usuarios.SemDireito", "usuarios-segredo")))
        Assert.Null(BOUsuario.ValidaConsultaChamadosWebServiceSAPHUS("Usuarios.Ninguem", Cifra("Usuarios.Ninguem", "usuarios-segredo")))
    End Sub

    <Fact>
    Public Sub VisualizadorDeEncaminhamentosPrecisaDeUmHospital()
        Banco.Inicializa()
        Dim oUsuario = NovoUsuario("Usuarios.Hospital", "usuarios-segredo", eDireitos.VisualizarEncaminhamentos)
        Dim sSenha = Cifra("Usuarios.Hospital", "usuarios-segredo")
        ' With no hospital tied to the user, the viewer refuses. The debug variant gives the
        ' reason as a code before the semicolon, 8 here.
        Assert.Null(BOUsuario.ValidaUsuarioViewer("Usuarios.Hospital", sSenha))
        Assert.StartsWith("8;", BOUsuario.ValidaUsuarioViewerDebug("Usuarios.Hospital", sSenha))

        ' The health unit's own login: its hospital names the user.
        DBControl.ExecuteSQL(String.Format("INSERT INTO HOSPITAIS (NOME, COD_USUARIO, ATIVO) VALUES ('Usuarios Hospital', {0}, 1)", oUsuario.CodUsuario))
        Assert.Equal(oUsuario.CodUsuario, BOUsuario.ValidaUsuarioViewer("Usuarios.Hospital", sSenha).CodUsuario)
        ' 2 is success and 4 is a wrong password.
        Assert.StartsWith("2;", BOUsuario.ValidaUsuarioViewerDebug("Usuarios.Hospital", sSenha))
        Assert.StartsWith("4;", BOUsuario.ValidaUsuarioViewerDebug("Usuarios.Hospital", Cifra("Usuarios.Hospital", "outra")))
    End Sub

    <Fact>
    Public Sub UsuarioCarregadoESalvoDeNovoGuardaASenha()
        Banco.Inicializa()
        NovoUsuario("Usuarios.Resalva", "usuarios-segredo", eDireitos.CadastroUsuariosLeitura)
        Dim oUsuario As New BOUsuario
        Assert.True(oUsuario.CarregaAK1("Usuarios.Resalva"))
        oUsuario.Ativo = False
        ' Saving a loaded user must keep the stored password as it is, not encrypt it again.
        oUsuario.Salva()

        Dim oLido As New BOUsuario
        Assert.True(oLido.Carrega(oUsuario.CodUsuario.Value))
        Assert.True(oLido.ValidaSenha("usuarios-segredo"))
        ' A new password given in plain text is encrypted again.
        Assert.False(oLido.Ativo)
        oLido.Senha = "usuarios-nova"
        oLido.Salva()
        Assert.True(oLido.CarregaAK1("Usuarios.Resalva"))
        Assert.True(oLido.ValidaSenha("usuarios-nova"))
    End Sub

    <Fact>
    Public Sub DiferencaLoginContaCadaUsuarioComSeusProprioAcessos()
        Banco.Inicializa()
        ' Users logged in by other tests are counted first, so only this test's rise is checked.
        Dim nAntes = BOAcesso.UsuariosLogados()
        Dim oUm = NovoUsuario("Usuarios.Um", "usuarios", eDireitos.CadastroUsuariosLeitura)
        Dim oDois = NovoUsuario("Usuarios.Dois", "usuarios", eDireitos.CadastroUsuariosLeitura)
        For Each operacao In {eOperacaoAcesso.Login, eOperacaoAcesso.Login, eOperacaoAcesso.Login, eOperacaoAcesso.Logoff}
            BOAcesso.RegistraAcesso(oUm.CodUsuario.Value, Now, "Usuarios-DUAS", operacao.ToString, operacao, Nothing, Nothing)
        Next
        For Each operacao In {eOperacaoAcesso.Login, eOperacaoAcesso.Logoff}
            BOAcesso.RegistraAcesso(oDois.CodUsuario.Value, Now, "Usuarios-DUAS", operacao.ToString, operacao, Nothing, Nothing)
        Next
        ' The third user is created after the others' accesses, so its single login is its only
        ' access.
        Dim oTres = NovoUsuario("Usuarios.Tres", "usuarios", eDireitos.CadastroUsuariosLeitura)
        BOAcesso.RegistraAcesso(oTres.CodUsuario.Value, Now, "Usuarios-DUAS", "Login", eOperacaoAcesso.Login, Nothing, Nothing)

        ' The first user has more logins than logoffs, by two; the third never logged off.
        Dim dt = BOAcesso.DiferencaLogin(New FiltroAcesso With {.Estacao = "Usuarios-DUAS"})
        Dim oDiferencas = dt.Rows.Cast(Of DataRow).ToDictionary(Function(r) CInt(r("COD_USUARIO")), Function(r) CInt(r("DIFF")))
        ' The second user's login and logoff cancel out, so that user has no row. Only surplus
        ' logins appear.
        Assert.Equal(New Dictionary(Of Integer, Integer) From {{oUm.CodUsuario.Value, 2}, {oTres.CodUsuario.Value, 1}}, oDiferencas)
        ' The rise of 3 is the first user's 2 plus the third user's 1, so the count sums surplus
        ' logins rather than counting distinct users.
        Assert.Equal(nAntes + 3, BOAcesso.UsuariosLogados())
    End Sub

End Class
