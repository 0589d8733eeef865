''' <summary>
''' The staff roster. A shift (BOTurno) gives a roster entry (BOEscala) of a generation; people are
''' checked (PodeAlocar) and saved to it in bulk; a leave (BOAfastamento) takes a person off it.
''' </summary>
Public Class EscalasTests

    Private Shared Function Pessoa(nCod As Integer) As BOPessoa
        ' Only the code is set; PodeAlocar below works with nothing else loaded for the person,
        ' apart from the EscalasAlocadas filled in one test.
        Return New BOPessoa With {.CodPessoa = nCod}
    End Function

    ' The roster of the generation as the screen reads it back.
    Private Shared Function EscalaRelida(nCodGeracao As Integer) As BOEscala
        Dim oGeracao As New BOEscalaGeracao
        oGeracao.Carrega(nCodGeracao)
        ' The generation is loaded first and handed to CarregaArray, and Single asserts that the
        ' generation holds exactly one roster entry.
        Return BOEscala.CarregaArray(New FiltroEscala With {.CodGeracao = nCodGeracao}, oGeracao).Single()
    End Function

    <Fact>
    Public Sub EscalaAlocaPessoasAteEncherENaoAlocaQuemEstaAfastado()
        Banco.Inicializa()
        ' A 12-hour shift at base 3301 for two people.
        Dim oTurno As New BOTurno(BOEscalaGeracao.LatestEscala) With {.LotacaoCodBase = 3301, .CodCentral = 1, .CodFp = 33, .Ativo = True, .QtdProf = 2,
            .TipoTurno = BOTurno.enumTipoTurno.Turno_Horas_Corridos, .DuracaoTurno = 12, .TempoDescanso = 36}
        oTurno.Salva()

        ' The generation stands for a month, given as its first day.
        Dim oGeracao As New BOEscalaGeracao With {.AnoMes = #5/1/2031#, .CodUsuarioResponsavel = 33, .Descricao = "Escalas maio"}
        oGeracao.Salva()
        ' Chave joins the turn code with the year, month, day and hour of HorarioInicio, matching
        ' the start time set on the entry.
        Dim oEscala As New BOEscala(oGeracao) With {.Chave = String.Format("{0},2031,05,10,08", oTurno.CodTurno), .CodTurno = oTurno.CodTurno,
            .HorarioInicio = #5/10/2031 8:00:00 AM#, .LotacaoCodBase = 3301, .TipoLotacao = 0}
        BOEscala.BulkSave({oEscala}, oGeracao.CodEscalasGeracao.Value)

        Dim oUm = Pessoa(330001), oDois = Pessoa(330002), oTres = Pessoa(330003)
        ' Before any allocation, the first person can be placed.
        Assert.Equal(ResultadoTesteDeAlocacao.PodeAlocar, oEscala.PodeAlocar(oUm, oEscala))
        ' Two allocations fill the shift's QtdProf of 2 and are saved in bulk for the generation.
        BOEscalaAlocacao.BulkSave({New BOEscalaAlocacao(oUm, oEscala, "Escalas", 0), New BOEscalaAlocacao(oDois, oEscala, "Escalas", 0)},
                                  oGeracao.CodEscalasGeracao.Value)

        ' A leave from the day before, for three days, takes the second person off the shift.
        Call New BOAfastamento With {.CodAfastamentoTipo = 1, .CodCentral = 1, .CodPessoa = 330002, .DataInicio = #5/9/2031#, .DiasAfastamento = 3}.Salva()

        Dim oRelida As BOEscala = EscalaRelida(oGeracao.CodEscalasGeracao.Value)
        ' Alocacoes is keyed by person code. The leave was saved after the allocations, yet after
        ' the reread only 330001 remains.
        Assert.Equal({330001}, oRelida.Alocacoes.Keys)
        ' DuracaoReal equals the 12 hours of DuracaoTurno.
        Assert.Equal(12, oRelida.DuracaoReal)
        Assert.Equal(ResultadoTesteDeAlocacao.ElaJaEstáNessaEscala, oRelida.PodeAlocar(Pessoa(330001), oRelida))
        Assert.Equal(ResultadoTesteDeAlocacao.PessoaAfastada, oRelida.PodeAlocar(Pessoa(330002), oRelida))
        Assert.Equal(ResultadoTesteDeAlocacao.PodeAlocar, oRelida.PodeAlocar(oTres, oRelida))

        ' With the third person in, the shift is full.
        oRelida.Alocacoes.Add(330003, New BOEscalaAlocacao(oTres, oRelida, "Escalas", 0))
        ' One person kept plus one added makes 2, equal to QtdProf, so any further person gets
        ' EstamosCheios.
        Assert.Equal(ResultadoTesteDeAlocacao.EstamosCheios, oRelida.PodeAlocar(Pessoa(330004), oRelida))
    End Sub

    <Fact>
    Public Sub TurnoEAfastamentoRepetidosSaoRecusados()
        Banco.Inicializa()
        Dim oTurno As New BOTurno(BOEscalaGeracao.LatestEscala) With {.LotacaoCodBase = 3302, .CodCentral = 1, .CodFp = 33, .Ativo = True, .QtdProf = 1,
            .TipoTurno = BOTurno.enumTipoTurno.Turno_Horas_Corridos, .DuracaoTurno = 24, .TempoDescanso = 72}
        oTurno.Salva()
        ' The second shift repeats base, central, function, type, duration and rest and differs
        ' only in QtdProf, which does not stop the refusal.
        Dim ex = Assert.Throws(Of ApplicationException)(
            Sub() Call New BOTurno(BOEscalaGeracao.LatestEscala) With {.LotacaoCodBase = 3302, .CodCentral = 1, .CodFp = 33, .Ativo = True, .QtdProf = 3,
                .TipoTurno = BOTurno.enumTipoTurno.Turno_Horas_Corridos, .DuracaoTurno = 24, .TempoDescanso = 72}.Salva())
        Assert.Equal("Já existe um cadastro de turno com os dados informados", ex.Message)

        ' A leave that overlaps another leave of the same person is refused.
        Dim oTipo As New BOAfastamentoTipo With {.Ativo = True, .CodCentral = 1, .Motivo = "Escalas Férias"}
        oTipo.Salva()
        DBControl.ExecuteSQL("INSERT INTO PESSOAS (NOME, COD_FP, ATIVO) VALUES ('Escalas Pessoa', 33, 1)")
        ' The person is written by SQL and found by name, so that name must appear only once in
        ' PESSOAS for Rows(0) to be this person.
        Dim nCodPessoa As Integer = CInt(DBControl.CarregaDT("SELECT COD_PESSOA FROM PESSOAS WHERE NOME = 'Escalas Pessoa'", Nothing).Rows(0)(0))
        Call New BOAfastamento With {.CodAfastamentoTipo = oTipo.CodAfastamentoTipo, .CodCentral = 1, .CodPessoa = nCodPessoa, .DataInicio = #6/1/2031#, .DiasAfastamento = 10}.Salva()
        ' The second leave starts four days into the first one's ten days and lies wholly inside
        ' it.
        ex = Assert.Throws(Of ApplicationException)(
            Sub() Call New BOAfastamento With {.CodAfastamentoTipo = oTipo.CodAfastamentoTipo, .CodCentral = 1, .CodPessoa = nCodPessoa, .DataInicio = #6/5/2031#, .DiasAfastamento = 2}.Salva())
        Assert.StartsWith("Já existe um cadastro de afastamento", ex.Message)

        ' A shift of weekdays is held only on its days.
        Dim oDiaUtil As New BOTurno(BOEscalaGeracao.LatestEscala) With {.Segunda = True, .Sexta = True}
        ' Only Segunda and Sexta are set; the day that passes is a Monday and the day that fails
        ' is a Saturday.
        Assert.True(oDiaUtil.DiaDaSemanaSuportado(#5/12/2031#))
        Assert.False(oDiaUtil.DiaDaSemanaSuportado(#5/10/2031#))
    End Sub

    <Fact>
    Public Sub TurnoQueComecaAntesEAvancaSobreOutroDaPessoaNaoEAlocado()
        Banco.Inicializa()
        Dim oTurno As New BOTurno(BOEscalaGeracao.LatestEscala) With {.LotacaoCodBase = 3303, .CodCentral = 1, .CodFp = 33, .Ativo = True, .QtdProf = 2,
            .TipoTurno = BOTurno.enumTipoTurno.Turno_Horas_Corridos, .DuracaoTurno = 12, .TempoDescanso = 36}
        oTurno.Salva()
        Dim oGeracao As New BOEscalaGeracao With {.AnoMes = #7/1/2031#, .CodUsuarioResponsavel = 33, .Descricao = "Escalas julho"}
        oGeracao.Salva()
        Dim oDia As New BOEscala(oGeracao) With {.Chave = String.Format("{0},2031,07,10,08", oTurno.CodTurno), .CodTurno = oTurno.CodTurno,
            .HorarioInicio = #7/10/2031 8:00:00 AM#, .LotacaoCodBase = 3303, .TipoLotacao = 0}
        Dim oMadrugada As New BOEscala(oGeracao) With {.Chave = String.Format("{0},2031,07,10,02", oTurno.CodTurno), .CodTurno = oTurno.CodTurno,
            .HorarioInicio = #7/10/2031 2:00:00 AM#, .LotacaoCodBase = 3303, .TipoLotacao = 0}

        ' Someone on the 08:00 shift can't also take the one from 02:00 to 14:00.
        Dim oPessoa = Pessoa(330005)
        ' EscalasAlocadas is keyed by Chave. Neither entry is saved, so PodeAlocar judges the
        ' overlap from the person's list in memory alone.
        oPessoa.EscalasAlocadas.Add(oDia.Chave, oDia)
        Assert.Equal(ResultadoTesteDeAlocacao.ElaJaEstaAlocadaNesseHorarioEmOutraEscala, oMadrugada.PodeAlocar(oPessoa, oMadrugada))
    End Sub

    <Fact>
    Public Sub TurnoDeDiasSemNenhumDiaDaSemanaNaoESalvo()
        Banco.Inicializa()
        ' A Turno_Horario_Dia shift with no weekday flag set is refused on Salva.
        Assert.Throws(Of ApplicationException)(
            Sub() Call New BOTurno(BOEscalaGeracao.LatestEscala) With {.LotacaoCodBase = 3304, .CodCentral = 1, .CodFp = 33, .Ativo = True, .QtdProf = 1,
                .TipoTurno = BOTurno.enumTipoTurno.Turno_Horario_Dia, .CodTurnosHorarios = 1}.Salva())
    End Sub

    <Fact>
    Public Sub AfastamentosDaPessoaSaoListadosEOQueEnvolveOutroERecusado()
        Banco.Inicializa()
        Dim oTipo As New BOAfastamentoTipo With {.Ativo = True, .CodCentral = 1, .Motivo = "Escalas Licença"}
        oTipo.Salva()
        DBControl.ExecuteSQL("INSERT INTO PESSOAS (NOME, COD_FP, ATIVO) VALUES ('Escalas Licenciada', 33, 1)")
        Dim nCodPessoa As Integer = CInt(DBControl.CarregaDT("SELECT COD_PESSOA FROM PESSOAS WHERE NOME = 'Escalas Licenciada'", Nothing).Rows(0)(0))
        Call New BOAfastamento With {.CodAfastamentoTipo = oTipo.CodAfastamentoTipo, .CodCentral = 1, .CodPessoa = nCodPessoa, .DataInicio = #8/10/2031#, .DiasAfastamento = 2}.Salva()

        Dim aDaPessoa = BOAfastamento.CarregaArray(New FiltroAfastamento With {.CodPessoa = nCodPessoa})
        ' One leave was saved, so the filter by person returns exactly that one, with its start
        ' date read back.
        Assert.Equal(#8/10/2031#, aDaPessoa.Single().DataInicio.Value)

        ' A leave from 8/5 to 8/15 takes in the one from 8/10 to 8/12.
        Dim ex = Assert.Throws(Of ApplicationException)(
            Sub() Call New BOAfastamento With {.CodAfastamentoTipo = oTipo.CodAfastamentoTipo, .CodCentral = 1, .CodPessoa = nCodPessoa, .DataInicio = #8/5/2031#, .DiasAfastamento = 10}.Salva())
        Assert.StartsWith("Já existe um cadastro de afastamento", ex.Message)
    End Sub

    <Fact>
    Public Sub TurnosListadosPelaFuncao()
        Banco.Inicializa()
        ' The function's NOME_CURTO, SOC, is what opens the listed text.
        Dim CodFP = EncaminhamentosTests.Insere("FUNCOES_PROFISSIONAIS", "COD_FP", "NOME, NOME_CURTO", "'Escalas Socorrista', 'SOC'")
        Dim oCentral As New BOCentral With {.Nome = "Central Escalas", .Padrao = False, .Ativo = True}
        oCentral.Salva()
        ' The roster text takes the central from LotacaoCodCentral, the hours from DuracaoTurno
        ' and TempoDescanso, and the trailing text from Observacoes.
        Call New BOTurno(BOEscalaGeracao.LatestEscala) With {.LotacaoCodCentral = oCentral.CodCentral, .CodCentral = 1, .CodFp = CodFP, .Ativo = True, .QtdProf = 1,
            .TipoTurno = BOTurno.enumTipoTurno.Turno_Horas_Corridos, .DuracaoTurno = 6, .TempoDescanso = 18, .Observacoes = "Noite"}.Salva()
        Dim oLista As New ListBox
        BOTurno.CarregaFiltro(oLista, New FiltroTurno With {.CodFp = CodFP})
        Assert.Equal("SOC, Central Escalas(1), 6hrs/18hrs, Noite", Assert.Single(oLista.Items.Cast(Of SyleNia.ListItem)).Text)
    End Sub

End Class
