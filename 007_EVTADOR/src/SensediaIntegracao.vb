Imports DaldarenSensedia.Modelo.V1
Imports DaldarenSensedia.Operacoes.V1

''' <summary>
''' Wrapper para integração com APIs Sensedia.
''' Encapsula as chamadas de SensediaManager, fornecendo uma interface mais amigável
''' e tratando erros de forma apropriada.
''' </summary>
Public Class SensediaIntegracao
    ''' <summary>
    ''' Classe interna para mapear dados de bandeiras cadastradas
    ''' </summary>
    Private Class BandeiraInfo
        Public Property CodBand As Integer
        Public Property Nome As String
        Public Property Posicao As Integer?
    End Class
    ''' <summary>
    ''' Classe interna para armazenar regras de ativação de bandeiras
    ''' </summary>
    Private Class RegraAtivacao
        Public Property Condicao As Func(Of Boolean)
        Public Property Termos As String()

        Public Sub New(novaCondicao As Func(Of Boolean), novosTermos As String())
            Me.Condicao = novaCondicao
            Me.Termos = novosTermos
        End Sub
    End Class

    Private Shared _operacoesSensedia As Operacoes

    ''' <summary>
    ''' Propriedade interna para acessar a instância de Operacoes do Sensedia
    ''' com cache e lazy initialization
    ''' </summary>
    Private Shared ReadOnly Property OperacoesSensedia As Operacoes
        Get
            ' Creation is lazy and the instance is shared by all callers. If creation throws,
            ' the field stays Nothing, so the next access tries again.
            If _operacoesSensedia Is Nothing Then
                Try
                    _operacoesSensedia = DaldarenSensedia.SensediaManager.CriaOperacoesSensedia()
                Catch appEx As ApplicationException
                    ' Re-lançamos a ApplicationException original sem processamento adicional
                    Throw appEx
                Catch ex As Exception
                    ' Failures that are not ApplicationException are wrapped here, so callers
                    ' only ever see ApplicationException.
                    Throw New ApplicationException($"Erro inesperado ao inicializar integração com API Sensedia: {ex.Message}", ex)
                End Try
            End If
            Return _operacoesSensedia
        End Get
    End Property

    ''' <summary>
    ''' Lista beneficiários usando o SensediaManager com tratamento de erros
    ''' </summary>
    ''' <param name="opcoes">Opções de pesquisa de beneficiário</param>
    ''' <returns>Coleção de beneficiários encontrados como BOCliente</returns>
    ''' <exception cref="ApplicationException">Erro ao acessar APIs Sensedia</exception>
    Public Shared Function ListarBeneficiarios(opcoes As OpcoesPesquisaBeneficiario) As IEnumerable(Of BOCliente)
        Try
            ' The lazy property is read inside this Try, so an initialization failure is
            ' wrapped a second time by the outer handler.
            Dim beneficiariosSensedia = OperacoesSensedia.ListarBeneficiarios(opcoes)

            ' Converter de Beneficiario (Sensedia) para BOCliente
            Dim resultado = New List(Of BOCliente)()
            For Each beneficiarioSensedia As Beneficiario In beneficiariosSensedia
                ' Se houver múltiplas carteiras, gerar um registro para cada cliente
                Dim todasCarteiras As String = If(beneficiarioSensedia.carteiras, String.Empty)
                If Not String.IsNullOrWhiteSpace(todasCarteiras) Then
                    ' The separator is exactly comma plus space. "123, 456" yields two
                    ' clients, but "123,456" stays one entry.
                    Dim carteiras As String() = todasCarteiras.Split(New String() {", "}, StringSplitOptions.RemoveEmptyEntries)
                    For Each carteira As String In carteiras
                        Dim itemCarteira As String = carteira.Trim()
                        ' If every entry is blank, for example carteiras = ", ", the
                        ' beneficiary produces no record and the no-wallet fallback is not
                        ' used.
                        If Not String.IsNullOrWhiteSpace(itemCarteira) Then
                            Dim clienteConvertido As New BOCliente()
                            clienteConvertido.Nome = beneficiarioSensedia.nome
                            clienteConvertido.CpfCnpj = beneficiarioSensedia.cpf
                            clienteConvertido.CodCliente = itemCarteira
                            ' Same meaning as in ConverterBeneficiarioParaBOCliente: 1 =
                            ' Beneficiário.
                            clienteConvertido.CodTipoCl = 1
                            resultado.Add(clienteConvertido)
                        End If
                    Next
                Else
                    ' Sem carteira, adicionar o beneficiário assim mesmo
                    Dim clienteConvertido = ConverterBeneficiarioParaBOCliente(beneficiarioSensedia)
                    resultado.Add(clienteConvertido)
                End If
            Next

            Return resultado
        Catch ex As Exception
            ' Any failure, including one during conversion, discards the partial list. Nothing
            ' is returned.
            Throw New ApplicationException("Erro ao listar beneficiários da API Sensedia.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Obtém detalhes de um beneficiário usando o SensediaManager.
    ''' Busca apenas dados da API Sensedia: dados básicos, endereços e contatos.
    ''' </summary>
    ''' <param name="cpf">CPF do beneficiário</param>
    ''' <param name="carteira">Número da carteira (opcional)</param>
    ''' <returns>Detalhes completos do beneficiário</returns>
    ''' <exception cref="ApplicationException">Erro ao acessar APIs Sensedia</exception>
    Public Shared Function DetalhesBeneficiario(cpf As String, Optional carteira As String = Nothing) As DetalhesBeneficiarioCompleto
        Try
            ' When carteira is omitted, it is passed on as Nothing.
            Dim beneficiarioDetalhes As BeneficiarioDetalhes = OperacoesSensedia.DetalhesBeneficiario(cpf, carteira)

            ' Criar objeto completo com dados da Sensedia
            Dim resultado = New DetalhesBeneficiarioCompleto()

            ' 1. Dados do Cliente (BOCliente)
            resultado.Cliente = ConverterBeneficiarioDetalhesParaBOCliente(beneficiarioDetalhes)

            ' 2. Endereços (List(Of BOEndereco))
            resultado.Enderecos = New List(Of BOEndereco)()
            ' 3. Telefones (List(Of BOTelefone)) - de contatos Sensedia
            resultado.Telefones = New List(Of BOTelefone)()

            ' A missing or empty source list leaves an empty list, never Nothing.
            If beneficiarioDetalhes.enderecos IsNot Nothing AndAlso beneficiarioDetalhes.enderecos.Any() Then
                For Each endSensedia As Endereco In beneficiarioDetalhes.enderecos
                    Dim enderecoConvertido As BOEndereco = ConverterParaBOEndereco(endSensedia)
                    ' Nothing entries in the source are skipped.
                    If enderecoConvertido IsNot Nothing Then
                        resultado.Enderecos.Add(enderecoConvertido)
                    End If
                Next
            End If

            If beneficiarioDetalhes.contatos IsNot Nothing AndAlso beneficiarioDetalhes.contatos.Any() Then
                Dim telefones As List(Of BOTelefone) = ConverterParaBOTelefones(beneficiarioDetalhes.contatos)
                If telefones IsNot Nothing AndAlso telefones.Any() Then
                    resultado.Telefones.AddRange(telefones)
                End If
            End If

            Return resultado

        Catch ex As Exception
            Throw New ApplicationException($"Erro ao obter detalhes do beneficiário {cpf} da API Sensedia.", ex)
        End Try
    End Function

    ''' <summary>
    ''' The initializers guarantee that a new instance never has Nothing in its properties.
    ''' </summary>
    Public Class DetalhesBeneficiarioCompleto
        Public Property Cliente As BOCliente = New BOCliente()
        Public Property Enderecos As List(Of BOEndereco) = New List(Of BOEndereco)()
        Public Property Telefones As List(Of BOTelefone) = New List(Of BOTelefone)()
    End Class

    ''' <summary>
    ''' Converte Beneficiario (Sensedia) para BOCliente (SAP-HP)
    ''' </summary>
    Private Shared Function ConverterBeneficiarioParaBOCliente(beneficiarioSensedia As Beneficiario) As BOCliente
        Return New BOCliente() With {
            .Nome = beneficiarioSensedia.nome,
            .CpfCnpj = beneficiarioSensedia.cpf,
            .CodCliente = If(beneficiarioSensedia.carteiras, String.Empty),
            .CodTipoCl = 1 ' 1 = Beneficiário
        }
    End Function

    ''' <summary>
    ''' Converte BeneficiarioDetalhes (Sensedia) para BOCliente (SAP-HP).
    ''' </summary>
    Private Shared Function ConverterBeneficiarioDetalhesParaBOCliente(detalhes As BeneficiarioDetalhes) As BOCliente
        Dim cliente As New BOCliente()
        cliente.Nome = detalhes.nome
        cliente.CpfCnpj = detalhes.cd_cpf
        If Not String.IsNullOrWhiteSpace(detalhes.lg_sexo) Then
            ' Only the first letter is kept, in upper case. "masculino" becomes "M".
            cliente.Sexo = detalhes.lg_sexo.Substring(0, 1).ToUpper()
        End If
        cliente.FiliacaoMae = If(detalhes?.nm_mae, String.Empty)
        cliente.DataNasc = detalhes.dt_nascimento

        cliente.CodTipoCl = 1 ' 1 = Beneficiário

        ' Gerar bandeiras
        cliente.Bandeiras = GerarBandeiras(detalhes)

        ' Only the first plan's wallet is used. CodCliente is empty when there is no plan or
        ' no wallet number.
        cliente.CodCliente = If(detalhes.planos?.FirstOrDefault()?.carteiras?.numero, String.Empty)

        Return cliente
    End Function

    ''' <summary>
    ''' Gera string de bandeiras.
    ''' Monta string de 10 dígitos onde cada posição representa uma bandeira,
    ''' conforme a posição cadastrada no banco de dados.
    ''' </summary>
    Private Shared Function GerarBandeiras(detalhes As BeneficiarioDetalhes) As String
        ' Inicializar array com zeros para 10 posições
        Dim bandeiras(9) As Char
        ' Every position starts as "0", so the result is always exactly 10 characters long.
        For i As Integer = 0 To bandeiras.Length - 1
            bandeiras(i) = "0"c
        Next

        ' Carregar bandeiras cadastradas no sistema (CAD_BANDEIRAS)
        Dim bandeirasCadastradas As List(Of BandeiraInfo) = CarregarBandeirasCadastradas()

        ' Define as regras de ativação de bandeiras usando expressões lambda
        Dim regras As New List(Of RegraAtivacao) From {
            New RegraAtivacao(Function() detalhes?.modulos?.sos = True, {"sos unimed"}),
            New RegraAtivacao(Function() detalhes?.modulos?.area_protegida = True, {"área protegida"}),
            New RegraAtivacao(Function() detalhes?.modulos?.familiar_medico = True, {"dependente de cooperado"}),
            New RegraAtivacao(Function() If(detalhes?.cooperado?.nr_registro, 0) > 0, {"cooperado"})
        }

        ' Aplica todas as regras de ativação
        For Each regra As RegraAtivacao In regras
            ' The rules are evaluated independently, and several can set flags. A missing
            ' cooperado counts as no registration number, so its rule is False.
            If regra.Condicao.Invoke() Then
                MarcarBandeira(bandeiras, bandeirasCadastradas, regra.Termos)
            End If
        Next

        ' Marcar bandeiras dos planos
        If detalhes.planos IsNot Nothing Then
            For Each planoItem As Plano In detalhes.planos
                ' Plans without a wallet number never set a flag.
                If planoItem.carteiras IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(planoItem.carteiras.numero) Then
                    ' The lowercased plan type must equal the whole lowercased flag name.
                    Dim nomePlano = If(planoItem.tipo_plano IsNot Nothing, planoItem.tipo_plano.ToLower(), "")
                    If Not String.IsNullOrEmpty(nomePlano) Then
                        MarcarBandeiraPorNome(bandeiras, bandeirasCadastradas, nomePlano)
                    End If
                End If
            Next
        End If

        ' With positions 1 and 4 active, the result is "1001000000".
        Return New String(bandeiras)
    End Function
    ''' <summary>
    ''' Marca uma bandeira no array baseado em termos de descrição
    ''' </summary>
    Private Shared Sub MarcarBandeira(bandeiras() As Char, bandeirasCadastradas As List(Of BandeiraInfo), termos As String())
        ' Procura a bandeira na tabela CAD_BANDEIRAS que contém um dos termos
        Dim bandeira As BandeiraInfo = bandeirasCadastradas.FirstOrDefault(Function(b)
                                                                               ' Flags with no name are ignored. If several flags
                                                                               ' share a name, the first one in the dictionary's
                                                                               ' enumeration order wins.
                                                                               If b.Nome Is Nothing Then Return False
                                                                               Dim nomeBandeiraLower = b.Nome.ToLower()
                                                                               ' The match is whole-name equality after
                                                                               ' lowercasing, not substring containment. The terms
                                                                               ' are already lowercase.
                                                                               Return termos.Any(Function(termo) nomeBandeiraLower = termo)
                                                                           End Function)
        ' Marca a bandeira usando o método auxiliar
        AtivarBandeira(bandeiras, bandeira)
    End Sub

    ''' <summary>
    ''' Marca uma bandeira no array baseado no nome/tipo do plano
    ''' </summary>
    Private Shared Sub MarcarBandeiraPorNome(bandeiras() As Char, bandeirasCadastradas As List(Of BandeiraInfo), nomePlano As String)
        ' Procura na tabela CAD_BANDEIRAS a bandeira com nome igual ao tipo de plano
        Dim bandeira As BandeiraInfo = bandeirasCadastradas.FirstOrDefault(Function(b)
                                                                               If b.Nome Is Nothing Then Return False
                                                                               Return b.Nome.ToLower() = nomePlano
                                                                           End Function)
        ' Marca a bandeira usando o método auxiliar
        AtivarBandeira(bandeiras, bandeira)
    End Sub

    ''' <summary>
    ''' Ativa uma bandeira no array baseado na posição da bandeira
    ''' </summary>
    Private Shared Sub AtivarBandeira(bandeiras() As Char, bandeira As BandeiraInfo)
        ' Marca a bandeira usando a posição definida no banco de dados
        If bandeira Is Nothing OrElse Not bandeira.Posicao.HasValue Then Exit Sub

        ' The position comes from the flag table, which is 1-based. Position 3 sets index 2.
        Dim pos As Integer = bandeira.Posicao.Value
        ' Valida posição entre 1 e 10
        If pos < 1 OrElse pos > 10 Then Exit Sub

        ' Marca a posição (converte 1-10 para índices 0-9)
        bandeiras(pos - 1) = "1"c
    End Sub

    ''' <summary>
    ''' Carrega bandeiras cadastradas no sistema da tabela CAD_BANDEIRAS
    ''' </summary>
    Private Shared Function CarregarBandeirasCadastradas() As List(Of BandeiraInfo)
        Dim resultado As New List(Of BandeiraInfo)()

        Try
            ' When CodBand is null, it becomes 0.
            Dim dicBandeiras As Dictionary(Of Integer, BOBandeira) = BOBandeira.CarregaDicionario()
            For Each kvp As KeyValuePair(Of Integer, BOBandeira) In dicBandeiras
                Dim bandeiraCadastrada As BOBandeira = kvp.Value
                resultado.Add(New BandeiraInfo() With {
                    .CodBand = bandeiraCadastrada.CodBand.GetValueOrDefault(),
                    .Nome = bandeiraCadastrada.Nome,
                    .Posicao = bandeiraCadastrada.Posicao
                })
            Next
        Catch ex As Exception
            ' Se houver erro ao carregar bandeiras, retornar lista vazia
        End Try

        ' Any error above yields an empty list instead of an exception, so detail lookups do
        ' not fail because of the flag table.
        Return resultado
    End Function

    ''' <summary>
    ''' Converte Endereco (Sensedia) para BOEndereco (SAP-HP)
    ''' </summary>
    Private Shared Function ConverterParaBOEndereco(enderecoSensedia As Endereco) As BOEndereco
        ' A Nothing address returns Nothing, and the caller skips it.
        If enderecoSensedia Is Nothing Then Return Nothing

        ' Convertendo o Endereco da API para o formato usado no sistema
        Dim novoEndereco = New BOEndereco()
        ' Null fields become empty strings, so consumers never see Nothing.
        novoEndereco.Endereco = If(enderecoSensedia.ds_endereco, "")
        ' The street number is not split out, so it is always empty.
        novoEndereco.Numeral = ""
        novoEndereco.Complemento = If(enderecoSensedia.ds_complemento, "")
        novoEndereco.BairroStr = If(enderecoSensedia.ds_bairro, "")
        novoEndereco.CidadeStr = If(enderecoSensedia.nm_cidade, "")

        ' CEP
        novoEndereco.Cep = If(enderecoSensedia.cd_cep, "")

        ' Tipo de endereço - usamos Residencial como padrão
        novoEndereco.TipoEndereco = eTiposEnderecos.Residencial

        ' UF
        novoEndereco.UF = If(enderecoSensedia.cd_uf, "")

        Return novoEndereco
    End Function

    ''' <summary>
    ''' Converte lista de Contatos (Sensedia) para lista de BOTelefone (SAP-HP).
    ''' Separa o DDD do número e filtra apenas telefones/celulares.
    ''' </summary>
    Private Shared Function ConverterParaBOTelefones(contatos As List(Of Contato)) As List(Of BOTelefone)
        Dim telefones = New List(Of BOTelefone)()

        ' A Nothing input gives an empty list, never Nothing.
        If contatos Is Nothing Then Return telefones

        ' Filtrar apenas telefones e celulares
        Dim telefoneFiltrados = contatos.Where(Function(c) c.tp_contato IsNot Nothing AndAlso
                                                             (c.tp_contato.ToLower() = "celular" OrElse
                                                              c.tp_contato.ToLower() = "residencial"))

        ' Only "celular" and "residencial" contacts are kept, compared case-insensitively.
        ' Types such as e-mail are dropped.
        For Each contatoItem As Contato In telefoneFiltrados
            If Not String.IsNullOrWhiteSpace(contatoItem.ds_contato) Then
                Dim telefone = New BOTelefone()

                ' Separar DDD do número
                Dim numeroLimpo = contatoItem.ds_contato.Replace(" ", "").Replace("-", "").Replace("(", "").Replace(")", "")

                ' Se tiver 10 ou mais dígitos, assume que os 2 primeiros são DDD
                If numeroLimpo.Length >= 10 Then
                    ' Only spaces, hyphens and parentheses are removed, so other characters
                    ' still count toward the length. "(11) 91234-5678" becomes "11912345678",
                    ' giving DDD "11" and Numero "912345678".
                    telefone.DDD = numeroLimpo.Substring(0, 2)
                    telefone.Numero = numeroLimpo.Substring(2)
                Else
                    ' With fewer than 10 characters, the DDD is left empty. "91234-5678"
                    ' becomes Numero "912345678".
                    telefone.DDD = ""
                    telefone.Numero = numeroLimpo
                End If

                ' Determinar tipo de telefone
                telefone.TipoTelefone = If(contatoItem.tp_contato.ToLower() = "celular", eTiposTelefones.Movel, eTiposTelefones.Residencial)

                ' Entries that are whitespace only were skipped above, so each entry added
                ' here has a number.
                telefones.Add(telefone)
            End If
        Next

        Return telefones
    End Function
End Class
