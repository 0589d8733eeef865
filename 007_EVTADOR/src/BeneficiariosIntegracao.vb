' Looks up beneficiaries from one of three sources, chosen again on every call. Simulated data
' wins whenever BOSAPHInteroperacao.ModoSimulado is set; otherwise BOSAPHInteroperacao.Recurso
' selects the Oracle tables (DBClienteOLEDB and related classes) or the Sensedia API
' (SensediaIntegracao), and any other value yields an empty list or Nothing. The three public
' entry points list matches as ListItems, search by telephone returning full details, and load
' details for one key. On the Sensedia path, listings fill a shared CodCliente-to-BOCliente cache
' that the details lookup and ObterCpfPorCarteira read to turn a list item's value back into a
' CPF. The DataTable helpers then reshape a ResultadoPesquisa for grids.
Imports EVTADOR.SensediaIntegracao
Imports SyleNia
Imports TeldeRex

Public Class BeneficiariosIntegracao

    ''' <summary>
    ''' Shared by every caller of this class. It maps CodCliente to the member last returned by the
    ''' Sensedia API, and nothing clears it. Every access is made under SyncLock on this dictionary.
    ''' </summary>
    Private Shared _cacheBeneficiarios As New Dictionary(Of String, BOCliente)

    ''' <summary>
    ''' Oracle and any unrecognised resource report CodCliente, and only Sensedia reports CPF; the
    ''' value ignores ModoSimulado, and SimularDetalhesBeneficiario reads it to decide which field
    ''' of a simulated member to match.
    ''' </summary>
    Public Shared ReadOnly Property TipoChave As eTipoChave
        Get
            Select Case BOSAPHInteroperacao.Recurso
                Case eSAPHRecursos.UsaBeneficiarioORACLE
                    Return eTipoChave.CodCliente
                Case eSAPHRecursos.UsaSensedia
                    Return eTipoChave.CPF
                Case Else
                    Return eTipoChave.CodCliente
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The simulation check comes before the resource switch, so simulated data is returned even
    ''' when a real resource is configured; an unknown resource returns an empty list instead of
    ''' raising.
    ''' </summary>
    Public Shared Function PesquisarBeneficiarios(filtro As FiltroPesquisaBeneficiario) As List(Of ListItem)
        If BOSAPHInteroperacao.ModoSimulado Then
            Return SimularPesquisaBeneficiarios(filtro)
        Else
            Select Case BOSAPHInteroperacao.Recurso
                Case eSAPHRecursos.UsaBeneficiarioORACLE
                    Return PesquisarBeneficiariosOracle(filtro)
                Case eSAPHRecursos.UsaSensedia
                    Return ListarSensedia(filtro)
                Case Else
                    Return New List(Of ListItem)
            End Select
        End If
    End Function

    ''' <summary>
    ''' Dispatches like PesquisarBeneficiarios. On the Sensedia path the record limit is fixed at
    ''' 100, and the Oracle path has no record limit argument.
    ''' </summary>
    Public Shared Function PesquisarBeneficiariosComDetalhes(telefone As String) As List(Of ResultadoPesquisa)
        If BOSAPHInteroperacao.ModoSimulado Then
            Return SimularPesquisaBeneficiariosComDetalhes(telefone)
        Else
            Select Case BOSAPHInteroperacao.Recurso
                Case eSAPHRecursos.UsaBeneficiarioORACLE
                    Return PesquisarBeneficiariosComDetalhesOracle(telefone)
                Case eSAPHRecursos.UsaSensedia
                    Return ListarSensediaComDetalhes(telefone)
                Case Else
                    Return New List(Of ResultadoPesquisa)
            End Select
        End If
    End Function

    ''' <summary>
    ''' What chave means depends on the source: Oracle uses it as CodCliente, Sensedia resolves it
    ''' through the cache or treats it as a CPF, and simulation matches it by TipoChave; an unknown
    ''' resource returns Nothing.
    ''' </summary>
    Public Shared Function ObterDetalhesBeneficiario(chave As String) As ResultadoPesquisa
        If BOSAPHInteroperacao.ModoSimulado Then
            Return SimularDetalhesBeneficiario(chave)
        Else
            Select Case BOSAPHInteroperacao.Recurso
                Case eSAPHRecursos.UsaBeneficiarioORACLE
                    Return ObterDetalhesBeneficiarioOracle(chave)
                Case eSAPHRecursos.UsaSensedia
                    Return ObterDetalhesPorCpfSensedia(chave)
                Case Else
                    Return Nothing
            End Select
        End If
    End Function

    ''' <summary>
    ''' Everything, including the missing-criterion error raised by CriarOpcoesPesquisa, runs inside
    ''' the Try, so callers always get an ApplicationException whose inner exception holds the
    ''' original message. Telefone is sent as an empty string because this search is by carteira,
    ''' name or CPF.
    ''' </summary>
    Private Shared Function ListarSensedia(filtro As FiltroPesquisaBeneficiario) As List(Of ListItem)
        Try
            ' Entries from earlier searches are kept, so list items already shown to another
            ' caller still resolve to a CPF.
            Dim opcoes = CriarOpcoesPesquisa(
                matricula:=filtro.Matricula,
                nome:=filtro.Nome,
                telefone:=String.Empty,
                cpf:=filtro.Cpf,
                maxRegistros:=filtro.MaxRegistros)

            Dim lista As New List(Of ListItem)
            For Each beneficiario In SensediaIntegracao.ListarBeneficiarios(opcoes)
                ' A member with no CodCliente is stored under the empty key, which several such
                ' members share; their list items carry the CPF, so none is read back from it.
                Dim cod = If(beneficiario.CodCliente, String.Empty)
                ' This entry lets ObterDetalhesPorCpfSensedia and ObterCpfPorCarteira turn the
                ' list item's value (CodCliente) back into the CPF. Without a CodCliente the value
                ' is the CPF itself.
                SyncLock _cacheBeneficiarios
                    _cacheBeneficiarios(cod) = beneficiario
                End SyncLock
                ' Example: CodCliente "ABC" gives text "Nome (ABC)" with value "ABC"; a member
                ' without CodCliente gives text "Nome ()" with its CpfCnpj as value.
                lista.Add(New ListItem($"{beneficiario.Nome} ({cod})", If(String.IsNullOrEmpty(cod), beneficiario.CpfCnpj, cod)))
            Next
            Return lista
        Catch ex As Exception
            Throw New ApplicationException("Erro ao pesquisar beneficiários na API Sensedia.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Like ListarSensedia, this does not clear the cache, so entries from earlier searches
    ''' remain.
    ''' </summary>
    Private Shared Function ListarSensediaComDetalhes(telefone As String) As List(Of ResultadoPesquisa)
        Try
            ' Only the telephone is set here, so an empty telefone leaves just what
            ' TemCriterioPesquisa judges, and the resulting error is wrapped by the Catch below.
            Dim opcoes = CriarOpcoesPesquisa(
                matricula:=Nothing,
                nome:=Nothing,
                telefone:=telefone,
                cpf:=Nothing,
                maxRegistros:=100)

            Dim lista As New List(Of ResultadoPesquisa)
            For Each beneficiario In SensediaIntegracao.ListarBeneficiarios(opcoes)
                Dim cod = If(beneficiario.CodCliente, String.Empty)
                SyncLock _cacheBeneficiarios
                    _cacheBeneficiarios(cod) = beneficiario
                End SyncLock
                ' Each listed member costs one more API call, so N matches mean N+1 requests;
                ' members whose details come back Nothing are dropped, so the result can be
                ' shorter than the listing. The cache write just above is what lets this call map
                ' cod back to a CPF.
                Dim detalhes = ObterDetalhesPorCpfSensedia(If(String.IsNullOrEmpty(cod), beneficiario.CpfCnpj, cod))
                If detalhes IsNot Nothing Then lista.Add(detalhes)
            Next
            Return lista
        Catch ex As Exception
            ' Failures from ObterDetalhesPorCpfSensedia are already ApplicationExceptions and get
            ' wrapped a second time here.
            Throw New ApplicationException("Erro ao pesquisar beneficiários com detalhes na API Sensedia.", ex)
        End Try
    End Function

    ''' <summary>
    ''' incluir_carteira is always True and fetch_size takes the caller's limit unchanged.
    ''' Validation happens here, before any request is sent.
    ''' </summary>
    Private Shared Function CriarOpcoesPesquisa(matricula As String, nome As String, telefone As String, cpf As String, maxRegistros As Integer) As Global.DaldarenSensedia.Modelo.V1.OpcoesPesquisaBeneficiario
        Dim opcoes As New Global.DaldarenSensedia.Modelo.V1.OpcoesPesquisaBeneficiario With {
            .carteira = matricula,
            .nome = nome,
            .telefone = telefone,
            .cpf = cpf,
            .incluir_carteira = True,
            .fetch_size = maxRegistros
        }
        If Not opcoes.TemCriterioPesquisa Then
            Throw New ApplicationException("Por favor, informe pelo menos um critério de pesquisa (matrícula, nome ou telefone).")
        End If
        Return opcoes
    End Function

    ''' <summary>
    ''' Example: if "ABC" was cached with CpfCnpj "X", the API is asked for ("X", "ABC"); on a cache
    ''' miss it is asked for ("ABC", empty), treating the key itself as the CPF.
    ''' </summary>
    Private Shared Function ObterDetalhesPorCpfSensedia(chave As String) As ResultadoPesquisa
        Try
            Dim cpf = chave
            Dim cod = String.Empty
            SyncLock _cacheBeneficiarios
                If _cacheBeneficiarios.ContainsKey(chave) Then
                    Dim cachedClient = _cacheBeneficiarios(chave)
                    cpf = cachedClient.CpfCnpj
                    cod = If(cachedClient.CodCliente, String.Empty)
                End If
            End SyncLock

            ' The lock covers only the dictionary read, so other threads are not held up for the
            ' length of this API call.
            Dim detalhes = SensediaIntegracao.DetalhesBeneficiario(cpf, cod)
            If detalhes IsNot Nothing Then
                ' Restore the original CodCliente if we used tha cache
                If Not String.IsNullOrWhiteSpace(cod) Then detalhes.Cliente.CodCliente = cod

                ' The address and telephone lists from the API are passed on as they are, so they
                ' can be Nothing; the DataTable helpers check for that.
                Return New ResultadoPesquisa With {
                    .Cliente = detalhes.Cliente,
                    .Enderecos = detalhes.Enderecos,
                    .Telefones = detalhes.Telefones
                }
            End If
            Return Nothing
        Catch ex As Exception
            Throw New ApplicationException("Erro ao obter detalhes do beneficiário na API Sensedia.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Enderecos and Telefones start as empty lists so the simulated data can Add to them directly;
    ''' the Oracle and Sensedia paths may replace them with other lists.
    ''' </summary>
    Public Class ResultadoPesquisa
        Public Property Cliente As BOCliente
        Public Property Enderecos As New List(Of BOEndereco)
        Public Property Telefones As New List(Of BOTelefone)
    End Class

    ''' <summary>
    ''' The Oracle path reads every field; Sensedia uses only Matricula, Nome, Cpf and MaxRegistros;
    ''' simulation uses Nome, Cpf and Matricula and ignores the limit and the birth-date options.
    ''' </summary>
    Public Class FiltroPesquisaBeneficiario
        Public Property Matricula As String
        Public Property Nome As String
        Public Property Cpf As String
        Public Property AtivosSelecionados As Boolean?
        Public Property DataNasc As Date?
        Public Property PesquisaPeloDia As Boolean
        Public Property PesquisaPeloMes As Boolean
        Public Property PesquisaPeloAno As Boolean
        Public Property MinimoCodCliente As Integer
        Public Property MaxRegistros As Integer
    End Class

    Private Shared Function PesquisarBeneficiariosOracle(filtro As FiltroPesquisaBeneficiario) As List(Of ListItem)
        Dim clienteOLEDBFiltro As New FiltroClienteOLEDB

        If Not String.IsNullOrWhiteSpace(filtro.Nome) Then
            ' Example: "joao silva" becomes "JOAO%SILVA%", with uppercase letters and each space
            ' turned into % so words may be separated by other text.
            clienteOLEDBFiltro.Nome = $"{filtro.Nome.ToUpper.Replace(" ", "%")}%"
        End If

        ' Passed through even when Nothing or empty; how an empty value is treated is left to
        ' DBClienteOLEDB.
        clienteOLEDBFiltro.CpfCnpj = filtro.Cpf

        If Not String.IsNullOrWhiteSpace(filtro.Matricula) Then
            ' Deve obrigatóriamente informar a quantidade mínima de caracteres quando pesquisar pela Matrícula
            If filtro.MinimoCodCliente > 0 AndAlso filtro.Matricula.Length < filtro.MinimoCodCliente Then
                ' Checked only when MinimoCodCliente is above zero. With a minimum of 5, "123"
                ' raises the localised message and "12345" becomes the pattern "12345%" with
                ' UseLike on.
                Throw New ApplicationException(String.Format(ML.Valor("frmClientes.msg.002"), filtro.MinimoCodCliente))
            Else
                clienteOLEDBFiltro.CodCliente = $"{filtro.Matricula}%"
                clienteOLEDBFiltro.UseLike = True
            End If
        End If

        clienteOLEDBFiltro.Ativos = filtro.AtivosSelecionados

        ' The day, month and year flags are copied only together with a date, so they have no
        ' effect without DataNasc.
        If filtro.DataNasc.HasValue Then
            clienteOLEDBFiltro.DataNasc = filtro.DataNasc
            clienteOLEDBFiltro.PesquisaPeloDiaNascimento = filtro.PesquisaPeloDia
            clienteOLEDBFiltro.PesquisaPeloMesNascimento = filtro.PesquisaPeloMes
            clienteOLEDBFiltro.PesquisaPeloAnoNascimento = filtro.PesquisaPeloAno
        End If

        Return DBClienteOLEDB.CarregaList(clienteOLEDBFiltro, filtro.MaxRegistros)
    End Function

    Private Shared Function PesquisarBeneficiariosComDetalhesOracle(telefone As String) As List(Of ResultadoPesquisa)
        Dim filtro As New FiltroClienteOLEDB With {.Telefone = telefone}
        ' Each BODadosBeneficiario row becomes one ResultadoPesquisa, holding at most one address
        ' and one telephone.
        Dim dadosBeneficiarios As List(Of BODadosBeneficiario) = DBClienteOLEDB.CarregaPorFiltroTelefone(filtro)

        Return dadosBeneficiarios.Select(Function(d)
                                             Dim detalhes As New ResultadoPesquisa With {.Cliente = d.Cliente}
                                             If d.Endereco IsNot Nothing Then
                                                 detalhes.Enderecos = New List(Of BOEndereco) From {d.Endereco}
                                             End If
                                             ' Telefone1 is always labelled Principal whatever it
                                             ' is. SeparaDDDeTelefone splits it, and its first
                                             ' item goes to DDD and its second to Numero.
                                             If Not String.IsNullOrWhiteSpace(d.Telefone1) Then
                                                 detalhes.Telefones = New List(Of BOTelefone) From {
                                                 New BOTelefone With {.TipoTelefone = eTiposTelefones.Principal}
                                             }
                                                 Dim dddNumero = BOTelefone.SeparaDDDeTelefone(d.Telefone1)
                                                 detalhes.Telefones(0).DDD = dddNumero.Item1
                                                 detalhes.Telefones(0).Numero = dddNumero.Item2
                                             End If
                                             Return detalhes
                                         End Function).ToList
    End Function

    ''' <summary>
    ''' Returns Nothing when Carrega finds no client; otherwise every address and telephone stored
    ''' for that CodCliente is loaded in two further queries.
    ''' </summary>
    Private Shared Function ObterDetalhesBeneficiarioOracle(codCliente As String) As ResultadoPesquisa
        Dim detalhes As New ResultadoPesquisa
        Dim cliente As New BOClienteOLEDB

        If Not DBClienteOLEDB.Carrega(cliente, codCliente) Then
            Return Nothing
        End If

        detalhes.Cliente = cliente.ConverteParaBOCliente

        detalhes.Enderecos = DBEnderecoOLEDB.CarregaList(New FiltroEnderecoOLEDB With {.CodCliente = codCliente}, 0)
        detalhes.Telefones = DBTelefoneOLEDB.CarregaLista(New FiltroTelefoneOLEDB With {.CodCliente = codCliente}, 0)

        Return detalhes
    End Function

    ''' <summary>
    ''' Answers only from entries written by Sensedia listings earlier in this process; the Oracle
    ''' and simulated paths never fill the cache, and a blank or unknown carteira returns an empty
    ''' string, with no API call.
    ''' </summary>
    Public Shared Function ObterCpfPorCarteira(carteira As String) As String
        If String.IsNullOrWhiteSpace(carteira) Then Return String.Empty
        SyncLock _cacheBeneficiarios
            If _cacheBeneficiarios.ContainsKey(carteira) Then
                Return _cacheBeneficiarios(carteira).CpfCnpj
            End If
        End SyncLock
        Return String.Empty
    End Function

#Region "Métodos Simulados"

    ''' <summary>
    ''' A new list and new objects are built on each call, so callers may change what they get
    ''' without affecting later calls.
    ''' </summary>
    Private Shared Function ObterClientesSimulados() As List(Of ResultadoPesquisa)
        Dim listaClientes As New List(Of ResultadoPesquisa)

        Dim detalhesCliente1 As New ResultadoPesquisa
        detalhesCliente1.Cliente = New BOCliente With {
            .Nome = "Cliente Simulado Teste",
            .CodCliente = "01234567890123459",
            .CpfCnpj = "00000000011",
            .DataNasc = New Date(2002, 1, 1),
            .Sexo = "M",
            .FiliacaoMae = "Mãe Simulada Teste",
            .Bandeiras = "1100000000",
            .CodTipoCl = eTipoCliente.Associado
        }
        detalhesCliente1.Enderecos.Add(New BOEndereco With {
            .BairroStr = "Petrópolis",
            .CidadeStr = "Porto Alegre",
            .Endereco = "Rua Teste",
            .Numeral = "123",
            .Complemento = "Apto 101",
            .Cep = "90000000",
            .TipoEndereco = eTiposEnderecos.Principal
        })
        detalhesCliente1.Telefones.Add(New BOTelefone With {
            .DDD = "51",
            .Numero = "999990001",
            .TipoTelefone = eTiposTelefones.Movel
        })
        listaClientes.Add(detalhesCliente1)

        Dim detalhesCliente2 As New ResultadoPesquisa
        detalhesCliente2.Cliente = New BOCliente With {
            .Nome = "Maria Simulada Teste",
            .CodCliente = "01234567890123458",
            .CpfCnpj = "00000000022",
            .DataNasc = New Date(1985, 5, 15),
            .Sexo = "F",
            .FiliacaoMae = "Ana Simulada Teste",
            .Bandeiras = "1100000000",
            .CodTipoCl = eTipoCliente.Associado
        }
        detalhesCliente2.Enderecos.Add(New BOEndereco With {
            .BairroStr = "Centro",
            .CidadeStr = "Canoas",
            .Endereco = "Avenida Principal",
            .Numeral = "456",
            .Complemento = "Sala 201",
            .Cep = "92000000",
            .TipoEndereco = eTiposEnderecos.Comercial
        })
        detalhesCliente2.Telefones.Add(New BOTelefone With {
            .DDD = "51",
            .Numero = "888888888",
            .TipoTelefone = eTiposTelefones.Principal
        })
        detalhesCliente2.Telefones.Add(New BOTelefone With {
            .DDD = "51",
            .Numero = "999990002",
            .TipoTelefone = eTiposTelefones.Movel
        })
        listaClientes.Add(detalhesCliente2)

        Dim detalhesCliente3 As New ResultadoPesquisa
        detalhesCliente3.Cliente = New BOCliente With {
            .Nome = "Pedro Simulado Teste",
            .CodCliente = "01234567890123457",
            .CpfCnpj = "00000000033",
            .DataNasc = New Date(1990, 8, 20),
            .Sexo = "M",
            .FiliacaoMae = "Lucia Simulada Teste",
            .Bandeiras = "1100000000",
            .CodTipoCl = eTipoCliente.Associado
        }
        detalhesCliente3.Enderecos.Add(New BOEndereco With {
            .BairroStr = "Boa Vista",
            .CidadeStr = "Novo Hamburgo",
            .Endereco = "Rua das Flores",
            .Numeral = "789",
            .Complemento = "",
            .Cep = "93000000",
            .TipoEndereco = eTiposEnderecos.Principal
        })
        detalhesCliente3.Telefones.Add(New BOTelefone With {
            .DDD = "51",
            .Numero = "999990003",
            .TipoTelefone = eTiposTelefones.Movel
        })
        listaClientes.Add(detalhesCliente3)

        Dim detalhesCliente4 As New ResultadoPesquisa
        detalhesCliente4.Cliente = New BOCliente With {
            .Nome = "Ana Simulada Teste",
            .CodCliente = "01234567890123456",
            .CpfCnpj = "00000000044",
            .DataNasc = New Date(1978, 12, 3),
            .Sexo = "F",
            .FiliacaoMae = "Carmen Simulada Teste",
            .Bandeiras = "1100000000",
            .CodTipoCl = eTipoCliente.Associado
        }
        detalhesCliente4.Enderecos.Add(New BOEndereco With {
            .BairroStr = "Jardim América",
            .CidadeStr = "São Leopoldo",
            .Endereco = "Rua dos Pássaros",
            .Numeral = "321",
            .Complemento = "Casa",
            .Cep = "93000000",
            .TipoEndereco = eTiposEnderecos.Principal
        })
        detalhesCliente4.Telefones.Add(New BOTelefone With {
            .DDD = "51",
            .Numero = "555555555",
            .TipoTelefone = eTiposTelefones.Principal
        })
        listaClientes.Add(detalhesCliente4)

        Return listaClientes
    End Function

    ''' <summary>
    ''' Every non-empty criterion must match: the name as a case-insensitive substring, and CPF and
    ''' CodCliente as case-sensitive substrings. No criteria returns all four. Example: Nome
    ''' "simulada" matches Maria and Ana but not the two "Simulado" entries. Values are always the
    ''' CPF.
    ''' </summary>
    Private Shared Function SimularPesquisaBeneficiarios(filtro As FiltroPesquisaBeneficiario) As List(Of ListItem)
        Dim resultados As New List(Of ListItem)
        Dim clientesSimulados = ObterClientesSimulados()

        For Each resultado In clientesSimulados
            Dim encontrado As Boolean = True

            If Not String.IsNullOrEmpty(filtro.Nome) Then
                If Not resultado.Cliente.Nome.ToUpper.Contains(filtro.Nome.ToUpper) Then
                    encontrado = False
                End If
            End If

            If Not String.IsNullOrEmpty(filtro.Cpf) Then
                If Not resultado.Cliente.CpfCnpj.Contains(filtro.Cpf) Then
                    encontrado = False
                End If
            End If

            If Not String.IsNullOrEmpty(filtro.Matricula) Then
                If Not resultado.Cliente.CodCliente.Contains(filtro.Matricula) Then
                    encontrado = False
                End If
            End If

            If encontrado Then
                resultados.Add(New ListItem($"{resultado.Cliente.Nome} ({resultado.Cliente.CpfCnpj})", resultado.Cliente.CpfCnpj))
            End If
        Next

        Return resultados
    End Function

    Private Shared Function SimularPesquisaBeneficiariosComDetalhes(telefone As String) As List(Of ResultadoPesquisa)
        Dim resultados As New List(Of ResultadoPesquisa)
        Dim clientesSimulados = ObterClientesSimulados()

        ' An empty or null telephone returns all four simulated members without filtering.
        If String.IsNullOrEmpty(telefone) Then
            Return clientesSimulados
        End If

        For Each resultado In clientesSimulados
            If resultado.Telefones IsNot Nothing Then
                For Each tel In resultado.Telefones
                    ' The number is matched both alone and with the DDD in front. Example: "51888"
                    ' matches Maria through "51888888888", and "9999000" matches the three mobile
                    ' numbers. Exit For adds each member only once.
                    If tel.Numero.Contains(telefone) OrElse
                       $"{tel.DDD}{tel.Numero}".Contains(telefone) Then
                        resultados.Add(resultado)
                        Exit For
                    End If
                Next
            End If
        Next

        Return resultados
    End Function

    Private Shared Function SimularDetalhesBeneficiario(chave As String) As ResultadoPesquisa
        Dim clientesSimulados = ObterClientesSimulados()

        For Each resultado In clientesSimulados
            If TipoChave = eTipoChave.CodCliente Then
                If resultado.Cliente.CodCliente = chave Then
                    Return resultado
                End If
            Else
                If resultado.Cliente.CpfCnpj = chave Then
                    Return resultado
                End If
            End If
        Next

        ' When nothing matches, the first simulated member is returned, so this never yields
        ' Nothing.
        Return clientesSimulados.FirstOrDefault
    End Function

#End Region

    ''' <summary>
    ''' Public access to the first simulated member, built fresh on each call.
    ''' </summary>
    Public Shared Function ObterClienteSimulado() As ResultadoPesquisa
        Return ObterClientesSimulados().FirstOrDefault
    End Function

    ''' <summary>
    ''' Converte os endereços do resultado da pesquisa em um DataTable
    ''' </summary>
    ''' <param name="detalhes">Resultado da pesquisa de beneficiário</param>
    ''' <returns>DataTable com colunas para preenchimento de grid</returns>
    Public Shared Function ObterDataTableEnderecos(detalhes As ResultadoPesquisa) As DataTable
        ' The columns are always created, so a Nothing input or an empty address list still
        ' returns a table with the full layout for grid binding.
        Dim dt As New DataTable()

        ' Adiciona colunas para o DataTable
        dt.Columns.Add("TIPO_ENDERECO_STR", GetType(String))
        dt.Columns.Add("CIDADE", GetType(String))
        dt.Columns.Add("BAIRRO", GetType(String))
        dt.Columns.Add("CEP", GetType(String))
        dt.Columns.Add("ENDERECO", GetType(String))
        dt.Columns.Add("NUMERAL", GetType(String))
        dt.Columns.Add("COMPLEMENTO", GetType(String))
        dt.Columns.Add("DESCRICAO", GetType(String))

        ' Se temos detalhes e endereços, preenche o DataTable
        If detalhes IsNot Nothing AndAlso detalhes.Enderecos IsNot Nothing AndAlso detalhes.Enderecos.Count > 0 Then
            For Each e In detalhes.Enderecos
                Dim row As DataRow = dt.NewRow()
                With e
                    ' With no TipoEndereco the type column keeps its default DBNull instead of
                    ' text.
                    If .TipoEndereco.HasValue Then
                        row("TIPO_ENDERECO_STR") = BOTiposEnderecos.Valor2Texto(CType(.TipoEndereco.Value, eTiposEnderecos))
                    End If

                    row("CIDADE") = .CidadeStr
                    row("BAIRRO") = .BairroStr
                    row("ENDERECO") = .Endereco
                    row("NUMERAL") = .Numeral
                    row("COMPLEMENTO") = .Complemento
                    row("DESCRICAO") = .Descricao
                    row("CEP") = .Cep

                    dt.Rows.Add(row)
                End With
            Next
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Converte os telefones do resultado da pesquisa em um DataTable
    ''' </summary>
    ''' <param name="detalhes">Resultado da pesquisa de beneficiário</param>
    ''' <returns>DataTable com colunas para preenchimento de grid</returns>
    Public Shared Function ObterDataTableTelefones(detalhes As ResultadoPesquisa) As DataTable
        ' Same pattern as ObterDataTableEnderecos: the layout is fixed even when empty, and the
        ' type text is filled only when TipoTelefone has a value.
        Dim dt As New DataTable()

        ' Adiciona colunas para o DataTable
        dt.Columns.Add("DDD", GetType(String))
        dt.Columns.Add("NUMERO", GetType(String))
        dt.Columns.Add("TIPO_TELEFONE_STR", GetType(String))

        ' Se temos detalhes e telefones, preenche o DataTable
        If detalhes IsNot Nothing AndAlso detalhes.Telefones IsNot Nothing AndAlso detalhes.Telefones.Count > 0 Then
            For Each t In detalhes.Telefones
                Dim row As DataRow = dt.NewRow()
                With t
                    If .TipoTelefone.HasValue Then
                        row("TIPO_TELEFONE_STR") = BOTiposTelefones.Valor2Texto(CType(.TipoTelefone.Value, eTiposTelefones))
                    End If

                    row("DDD") = .DDD
                    row("NUMERO") = .Numero

                    dt.Rows.Add(row)
                End With
            Next
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Obtém o primeiro endereço do cliente se disponível
    ''' </summary>
    ''' <param name="detalhes">Resultado da pesquisa de beneficiário</param>
    ''' <returns>BOEndereco primeiro da lista ou Nothing</returns>
    Public Shared Function ObterPrimeiroEndereco(detalhes As ResultadoPesquisa) As BOEndereco
        ' Returns Nothing for a missing result, a missing list or an empty list; "first" follows
        ' the order the source returned.
        If detalhes Is Nothing Then Return Nothing

        Dim enderecos = detalhes.Enderecos
        If enderecos Is Nothing Then Return Nothing

        Return enderecos.FirstOrDefault
    End Function

End Class
