Imports SAPHPBO.Enumeradores

''' <summary>
''' A call opened through BOChamado.AbreChamado and its validation pipeline, the patient's
''' reservation (BOChamadoTicket) and the call's notes (BOObservacao).
''' </summary>
Public Class ChamadosTests

    ''' <summary>
    ''' One AbreChamado call writes the call, its origin, its patient, its note and a board row.
    ''' </summary>
    <Fact>
    Public Sub AbreChamadoGravaChamadoOrigemPacienteObservacaoEAndamento()
        Banco.Inicializa()
        ' The operator has only the right to open rescue calls, which is enough for this opening.
        Dim c = CenarioOperacao.Novo("Chamados", eDireitos.AberturaChamadoSocorro)
        Dim dados = c.DadosSocorro("Maria Chamados", "Queda da própria altura")
        dados.Observacoes = New List(Of BOObservacao) From {New BOObservacao With {.CodUsuario = c.Usuario.CodUsuario, .Obs = "Vizinho ligou"}}

        Dim resposta = BOChamado.AbreChamado(dados)

        Assert.True(resposta.Sucesso, CenarioOperacao.Texto(resposta.Mensagens))
        Dim chamado As New BOChamado
        Assert.True(chamado.Carrega(resposta.CodChamado.Value))
        ' A call opened with no decision starts in the Aguardando situation.
        Assert.Equal(CInt(eSituacaoChamado.Aguardando), chamado.Situacao)
        Assert.Equal("Maria Chamados", chamado.Paciente)
        Dim origem As New BOLocal
        Assert.True(origem.Carrega(chamado.CodOrigem.Value))
        Assert.Equal(chamado.CodChamado, origem.CodChamado)
        Assert.Equal("Rua da Aurora", origem.Endereco)
        Dim paciente = BOPaciente.CarregaArray(New FiltroPaciente With {.CodChamado = chamado.CodChamado}).Single()
        Assert.Equal(CInt(eSituacaoPaciente.Aberto), paciente.Situacao)
        Assert.Equal("Vizinho ligou", BOObservacao.CarregaArray(New FiltroObservacao With {.CodChamado = chamado.CodChamado}).Single().Obs)
        Dim andamento As New BOAndamento
        Assert.True(andamento.CarregaAK1(chamado.CodChamado))
        ' The board row takes the region the scenario linked to the neighbourhood, and the
        ' neighbourhood's name, which is the prefix followed by " Bairro".
        Assert.Equal(c.Regiao.CodRegiao, andamento.CodRegiao)
        Assert.Equal("Chamados Bairro", andamento.Bairro)
    End Sub

    ''' <summary>The dispatch board lists one row per open call of the regions and reasons asked for.</summary>
    <Fact>
    Public Sub QuadroDeAndamentoTemUmaLinhaPorChamadoAbertoDaRegiao()
        Banco.Inicializa()
        Dim c = CenarioOperacao.Novo("Quadro", eDireitos.AberturaChamadoSocorro)
        ' A second scenario with its own region. Its call must not reach the first region's board.
        Dim outra = CenarioOperacao.Novo("ForaDoQuadro", eDireitos.AberturaChamadoSocorro)
        Dim codigos As New List(Of Integer)
        For Each paciente In {"Pedro Quadro", "Paula Quadro"}
            codigos.Add(BOChamado.AbreChamado(c.DadosSocorro(paciente, "Falta de ar")).CodChamado.Value)
        Next
        Assert.True(BOChamado.AbreChamado(outra.DadosSocorro("Outro ForaDoQuadro", "Falta de ar")).Sucesso)

        ' MotivosAndamento is a comma list of reason values. ListaRegioes restricts the board to
        ' the first scenario's region.
        Dim filtro As New FiltroAndamento With {.MotivosAndamento = "0,1", .ListaRegioes = New List(Of Integer) From {c.Regiao.CodRegiao.Value}}
        Dim quadro = BOAndamento.CarregaDT(filtro)

        ' The board's codes, sorted ascending, equal the two codes in the order they were opened.
        ' This also shows the other region's call is absent.
        Assert.Equal(codigos, quadro.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("COD_CHAMADO"))).OrderBy(Function(x) x))
        Dim linha = quadro.Rows(0)
        Assert.Equal("Quadro Serviço", linha("SERVICO"))
        ' TARM carries the operator's person name, built as the prefix followed by " Operador".
        Assert.Equal("Quadro Operador", linha("TARM"))
        Assert.Equal(BOSituacaoChamado.Valor2Texto(eSituacaoChamado.Aguardando), linha("SITUACAO_STR"))
        ' Transport calls are another board.
        filtro.MotivosAndamento = "2"
        Assert.Equal(0, BOAndamento.CarregaDT(filtro).Rows.Count)
    End Sub

    ''' <summary>Showing the scheduled calls without choosing a reason lists the open calls of the region.</summary>
    <Fact>
    Public Sub QuadroComAgendadosSemMotivoListaOsChamadosDaRegiao()
        Banco.Inicializa()
        Dim c = CenarioOperacao.Novo("Agendados", eDireitos.AberturaChamadoSocorro)
        Dim codigo = BOChamado.AbreChamado(c.DadosSocorro("Lia Agendados", "Falta de ar")).CodChamado.Value

        ' ExibirAgendados is set with no MotivosAndamento at all, and the region's one open call
        ' is still listed.
        Dim quadro = BOAndamento.CarregaDT(New FiltroAndamento With {.ExibirAgendados = True, .ListaRegioes = New List(Of Integer) From {c.Regiao.CodRegiao.Value}})

        Assert.Equal(codigo, CInt(quadro.Rows.Cast(Of DataRow).Single()("COD_CHAMADO")))
    End Sub

    ''' <summary>The board's refresh after a stamp, with no reason chosen, reads the open calls changed since then.</summary>
    <Fact>
    Public Sub AtualizacaoDoQuadroSemMotivoLeOsChamadosAlterados()
        Banco.Inicializa()
        Dim c = CenarioOperacao.Novo("Atualizacao", eDireitos.AberturaChamadoSocorro)
        Dim codigo = BOChamado.AbreChamado(c.DadosSocorro("Rui Atualizacao", "Falta de ar")).CodChamado.Value
        ' The join on 1 = 0 never matches, so it adds an R alias whose columns are null without
        ' dropping or repeating any call row.
        Dim sb As New Text.StringBuilder("SELECT P.COD_CHAMADO FROM CHAMADOS P LEFT JOIN REGIOES R ON 1 = 0 ")
        Using conexao = DBControl.GetDBConnection(eDatabases.Producao), oCmd As New SqlCommand(String.Empty, conexao)
            ' Stamp 0 covers every change, and the empty reason list means no reason is chosen.
            ' Monta appends to sb and adds parameters to oCmd, so CommandText is set only
            ' afterwards.
            FiltroDoQuadro.Monta(New FiltroChamado With {.Timestamp = 0, .MotivosAndamento = ""}, sb, oCmd)
            oCmd.CommandText = sb.ToString
            Dim codigos As New List(Of Integer)
            Using oDR = oCmd.ExecuteReader()
                While oDR.Read()
                    codigos.Add(oDR.GetInt32(0))
                End While
            End Using
            Assert.Contains(codigo, codigos)
        End Using
    End Sub

    ''' <summary>
    ''' A derived class of DBChamado, used here only to call its shared MontaFiltrosAndamento.
    ''' </summary>
    Private Class FiltroDoQuadro
        Inherits DBChamado
        Shared Sub Monta(Filtro As FiltroChamado, sb As Text.StringBuilder, oCmd As SqlCommand)
            MontaFiltrosAndamento(Filtro, sb, oCmd, False)
        End Sub
    End Class

    <Fact>
    Public Sub RegraRecusadaDevolveSucessoFalsoComSuaMensagem()
        Banco.Inicializa()
        ' An operator without the right to open rescue calls.
        Dim c = CenarioOperacao.Novo("AberturaNegada")
        Dim dados = c.DadosSocorro("João AberturaNegada", "Dor no peito")

        Dim resposta = BOChamado.AbreChamado(dados)

        Assert.False(resposta.Sucesso)
        ' A refused opening returns no code in the response and leaves the call object without one
        ' too.
        Assert.Null(resposta.CodChamado)
        Assert.Equal("Usuário não possui direito para abrir chamados de Socorro", resposta.Mensagens.Single().Mensagem)
        Assert.Null(dados.Chamado.CodChamado)

        ' The rules run in their order: a neighbourhood outside every region stops at the origin's
        ' rule, before the user's.
        Dim bairro As New BOBairro With {.CodCidade = c.Bairro.CodCidade, .Nome = "AberturaNegada Sem região", .Ativo = True}
        bairro.Salva()
        ' Only the origin's neighbourhood changes, and the same data object is submitted again.
        dados.Origem.CodBairro = bairro.CodBairro
        resposta = BOChamado.AbreChamado(dados)
        ' Escopo names the refused field by its path from the opening data.
        Assert.Equal("Origem.CodBairro", resposta.Mensagens.Single().Escopo)
        Assert.Equal("Bairro AberturaNegada Sem região não está associado a uma região.", resposta.Mensagens.Single().Mensagem)
    End Sub

    <Fact>
    Public Sub EtapaQueFalhaDesfazOQueAAberturaJaGravou()
        Banco.Inicializa()
        Dim c = CenarioOperacao.Novo("EtapaFalha", eDireitos.AberturaChamadoSocorro)
        Dim dados = c.DadosSocorro("Ana EtapaFalha", "Convulsão")
        ' A note without text passes the rules and fails when saved, after the call, its origin and
        ' its patient were written.
        dados.Observacoes = New List(Of BOObservacao) From {New BOObservacao With {.CodUsuario = c.Usuario.CodUsuario}}

        Dim resposta = BOChamado.AbreChamado(dados)

        Assert.False(resposta.Sucesso)
        Assert.Equal("Observacoes", resposta.Mensagens.Single().Escopo)
        ' The call received a code during the opening. After the note failed, the call, its origin
        ' and its patient can no longer be loaded or listed.
        Assert.True(dados.Chamado.CodChamado.HasValue)
        Assert.False(New BOChamado().Carrega(dados.Chamado.CodChamado.Value))
        Assert.False(New BOLocal().Carrega(dados.Origem.CodLocal.Value))
        Assert.Empty(BOPaciente.CarregaArray(New FiltroPaciente With {.CodChamado = dados.Chamado.CodChamado}))
    End Sub

    <Fact>
    Public Sub ReservaDoPacienteBarraOutroOperadorAteSerLiberada()
        Banco.Inicializa()
        Dim c = CenarioOperacao.Novo("Reserva", eDireitos.AberturaChamadoSocorro)
        Dim resposta = BOChamado.AbreChamado(c.DadosSocorro("Rui Reserva", "Desmaio"))
        Assert.True(resposta.Sucesso, CenarioOperacao.Texto(resposta.Mensagens))
        Dim codChamado = resposta.CodChamado.Value
        Dim codPaciente = BOPaciente.CarregaArray(New FiltroPaciente With {.CodChamado = codChamado}).Single().CodPaciente.Value
        Dim outro = CenarioOperacao.Novo("Barrado")

        ' The first reservation, for the owner, passes Nothing as the previous reservation.
        Dim reserva = BOChamadoTicket.ReservaChamado(codChamado, codPaciente, New BOChamadoTicket.Reserva With {.CodUsuario = c.Usuario.CodUsuario.Value}, Nothing)
        Assert.Equal(c.Usuario.CodUsuario.Value, BOChamadoTicket.ExisteReservaChamado(codChamado, codPaciente).CodUsuario)

        ' Another operator is refused while the 30 seconds last; the owner renews with the time he got.
        Dim ex = Assert.Throws(Of ApplicationException)(Function() BOChamadoTicket.ReservaChamado(codChamado, codPaciente, New BOChamadoTicket.Reserva With {.CodUsuario = outro.Usuario.CodUsuario.Value}, Nothing))
        Assert.StartsWith("Este paciente está em reserva pelo usuário Reserva Operador", ex.Message)
        ' Releasing by an operator other than the owner raises too.
        Assert.Throws(Of ApplicationException)(Sub() BOChamadoTicket.LiberaReserva(codChamado, New BOChamadoTicket.Reserva With {.CodUsuario = outro.Usuario.CodUsuario.Value, .CodPaciente = codPaciente}))
        ' The owner renews by passing the reservation he received as both the new and the previous
        ' one.
        reserva = BOChamadoTicket.ReservaChamado(codChamado, codPaciente, reserva, reserva)

        ' After the owner releases, no reservation exists and the other operator obtains one in
        ' his own name.
        BOChamadoTicket.LiberaReserva(codChamado, reserva)
        Assert.Null(BOChamadoTicket.ExisteReservaChamado(codChamado, codPaciente))
        Assert.Equal(outro.Usuario.CodUsuario.Value, BOChamadoTicket.ReservaChamado(codChamado, codPaciente, New BOChamadoTicket.Reserva With {.CodUsuario = outro.Usuario.CodUsuario.Value}, Nothing).CodUsuario)
    End Sub

    <Fact>
    Public Sub NotaSemTextoEhRecusadaAoSalvar()
        Banco.Inicializa()
        Dim nota As New BOObservacao With {.CodChamado = 1, .CodUsuario = 1, .Datahora = Now}

        Dim ex = Assert.Throws(Of ApplicationException)(Sub() nota.SalvaObs())

        ' The note has no Obs, so the message is the required-field template filled with the notes
        ' column's label.
        Assert.Equal(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmObservacoesColOBS")), ex.Message)
    End Sub

    ''' <summary>A note corrected twice after it was written: each save takes the row's new stamp.</summary>
    <Fact>
    Public Sub ObservacaoCorrigidaDuasVezes()
        Banco.Inicializa()
        Dim c = CenarioOperacao.Novo("ObsCorrigida", eDireitos.AberturaChamadoSocorro)
        Dim resposta = BOChamado.AbreChamado(c.DadosSocorro("Luiza Observacao", "Febre alta"))
        Assert.True(resposta.Sucesso, CenarioOperacao.Texto(resposta.Mensagens))
        Dim oObs As New BOObservacao With {.CodChamado = resposta.CodChamado, .CodUsuario = c.Usuario.CodUsuario, .Datahora = Now, .Obs = "Primeira"}
        ' Three saves in a row on one object, with no reload between them. The reload below shows
        ' the third text.
        oObs.Salva()
        oObs.Obs = "Corrigida"
        oObs.Salva()
        oObs.Obs = "Corrigida de novo"
        oObs.Salva()
        Dim oLida As New BOObservacao
        Assert.True(oLida.Carrega(oObs.CodObs.Value))
        Assert.Equal("Corrigida de novo", oLida.Obs)
    End Sub

    ''' <summary>A call loaded once and saved twice: each save takes the row's new stamp.</summary>
    <Fact>
    Public Sub ChamadoSalvoDuasVezesSemRecarregar()
        Banco.Inicializa()
        Dim c = CenarioOperacao.Novo("ChamadoDuasVezes", eDireitos.AberturaChamadoSocorro)
        Dim resposta = BOChamado.AbreChamado(c.DadosSocorro("Rita Chamado", "Tontura"))
        Assert.True(resposta.Sucesso, CenarioOperacao.Texto(resposta.Mensagens))
        Dim oChamado As New BOChamado
        ' Carrega here takes the response's nullable code as it is.
        Assert.True(oChamado.Carrega(resposta.CodChamado))
        oChamado.Descricao = "Tontura forte"
        oChamado.Salva()
        oChamado.Descricao = "Tontura e queda"
        oChamado.Salva()
        Dim oLido As New BOChamado
        Assert.True(oLido.Carrega(resposta.CodChamado))
        Assert.Equal("Tontura e queda", oLido.Descricao)
    End Sub

    ''' <summary>A call copied with SaveAs before it has a code is inserted under a new code.</summary>
    <Fact>
    Public Sub ChamadoCopiadoSemCodigoGanhaCodigoNovo()
        Banco.Inicializa()
        Dim c = CenarioOperacao.Novo("ChamadoCopia", eDireitos.AberturaChamadoSocorro)
        Dim resposta = BOChamado.AbreChamado(c.DadosSocorro("Caio Chamado", "Tontura"))
        Assert.True(resposta.Sucesso, CenarioOperacao.Texto(resposta.Mensagens))
        Dim oCopia As New BOChamado
        Assert.True(oCopia.Carrega(resposta.CodChamado))
        ' Clearing the code and setting SaveAs makes Salva insert a new row. The copy keeps the
        ' loaded description, as the reload shows.
        oCopia.CodChamado = Nothing
        oCopia.SaveAs = True
        oCopia.Salva()
        Assert.NotEqual(resposta.CodChamado, oCopia.CodChamado)
        Dim oLido As New BOChamado
        Assert.True(oLido.Carrega(oCopia.CodChamado))
        Assert.Equal("Tontura", oLido.Descricao)
    End Sub

End Class
