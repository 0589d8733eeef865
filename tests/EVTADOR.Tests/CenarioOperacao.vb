Imports SAPHPBO.Enumeradores

''' <summary>
''' What the dispatch tests (calls, decisions, events, teams in the field) stand on, made through the
''' project's own BO classes under a prefix of the test's own: a neighbourhood of an active city linked
''' to a region, a support service open to every call reason, and an operator with the rights that
''' opening and regulating a call ask for.
''' </summary>
Public Class CenarioOperacao

    Public Bairro As BOBairro
    Public Regiao As BORegiao
    Public Servico As BOServicoApoio
    Public Usuario As BOUsuario

    Public Shared Function Novo(prefixo As String, ParamArray direitos As eDireitos()) As CenarioOperacao
        Dim c As New CenarioOperacao
        Dim pais As New BOPais With {.Nome = prefixo & " País", .Ativo = True}
        pais.Salva()
        Dim estado As New BOEstado With {.CodPais = pais.CodPais, .Nome = prefixo & " Estado", .UF = "PE", .Ativo = True}
        estado.Salva()
        Dim cidade As New BOCidade With {.CodEstado = estado.CodEstado, .Nome = prefixo & " Cidade", .Ativo = True}
        cidade.Salva()
        c.Bairro = New BOBairro With {.CodCidade = cidade.CodCidade, .Nome = prefixo & " Bairro", .Ativo = True}
        c.Bairro.Salva()

        Dim central As New BOCentral
        If Not central.CarregaPadrao() Then
            central = New BOCentral With {.Nome = "Central padrão", .Padrao = True, .Ativo = True}
            central.Salva()
        End If
        c.Regiao = New BORegiao With {.CodCentral = central.CodCentral, .Nome = prefixo & " Região"}
        c.Regiao.Salva()
        Dim regiaoLocal As New BORegiaoLocal With {.CodRegiao = c.Regiao.CodRegiao, .CodBairro = c.Bairro.CodBairro}
        regiaoLocal.Salva()

        ' One eServicoFluxo a call reason (eMotivo 0 to 3): every one allowed.
        c.Servico = New BOServicoApoio With {.Nome = prefixo & " Serviço", .Ativo = True, .MotivosChPermitidos = "1,1,1,1", .CodBairro = c.Bairro.CodBairro, .Endereco = "Rua do Serviço", .Numeral = "1", .Telefone = "8130000000"}
        c.Servico.Salva()

        ' The person behind the operator (the staff registry and its roster rules are not this area's).
        Dim pessoa As New BOPessoa
        Using oCmd As New SqlCommand("INSERT INTO PESSOAS (NOME, COD_CENTRAL, ATIVO) VALUES (@NOME, @COD_CENTRAL, 1) SELECT @@IDENTITY", DBControl.GetDBConnection(eDatabases.Producao))
            oCmd.Parameters.AddWithValue("@NOME", prefixo & " Operador")
            oCmd.Parameters.AddWithValue("@COD_CENTRAL", central.CodCentral.Value)
            pessoa.CodPessoa = CInt(oCmd.ExecuteScalar())
            DBControl.ReleaseDBConnection(oCmd.Connection)
        End Using
        c.Usuario = New BOUsuario With {.CodPessoa = pessoa.CodPessoa, .Login = prefixo.ToLower & ".operador", .Ativo = True}
        c.Usuario.Salva()
        Dim pessoaServico As New BOPessoaServico With {.CodPessoa = pessoa.CodPessoa, .CodServico = c.Servico.CodServico}
        pessoaServico.Salva()
        Dim pessoaRegiao As New BOPessoaRegiao With {.CodPessoa = pessoa.CodPessoa, .CodRegiao = c.Regiao.CodRegiao}
        pessoaRegiao.Salva()

        Dim perfil As New BOPerfil With {.Nome = prefixo & " Perfil", .TipoDireito = 1}
        perfil.Salva()
        For Each direito In direitos
            Dim direitoPerfil As New BODireitoPerfil With {.CodPerfil = perfil.CodPerfil, .CodDireito = direito}
            direitoPerfil.Salva()
        Next
        Dim usuarioPerfil As New BOUsuarioPerfil With {.CodUsuario = c.Usuario.CodUsuario, .CodPerfil = perfil.CodPerfil}
        usuarioPerfil.Salva()
        Return c
    End Function

    ''' <summary>The opening data of a rescue call at the neighbourhood, with one patient, as the call-taker's screen fills it.</summary>
    Public Function DadosSocorro(paciente As String, descricao As String) As SuporteOperacoes.Abertura.ChamadoAberturaDados
        Dim dados As New SuporteOperacoes.Abertura.ChamadoAberturaDados(
            New BOChamado With {.Motivo = eMotivo.Socorro, .MotivoRegistrado = eMotivo.Socorro, .CodUsuario = Usuario.CodUsuario, .CodServico = Servico.CodServico,
                                .Descricao = descricao, .Telefone = "8133334444", .SolicitanteNome = "Vizinho", .Relacao = eRelacaoChamados.Proprio},
            New BOLocal With {.CodBairro = Bairro.CodBairro, .Endereco = "Rua da Aurora", .Numeral = "10", .Referencia = "Em frente à praça"},
            Nothing,
            New BOPaciente With {.Nome = paciente, .Sexo = "F", .Idade = 70, .IdentIgnorada = False, .TipoCliente = eTipoCliente.Paciente})
        dados.TransfereDadosChamado()
        Return dados
    End Function

End Class
