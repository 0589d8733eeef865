Imports SAPHPBO.Enumeradores
Imports SAPHPBO.Enumeradores.BoletimAPH

''' <summary>
''' Clinical assessments of the mobile patient care report: question groups and questions,
''' an assessment with its answers, the "new assessment" flag and the questionnaire list.
''' </summary>
Public Class AvaliacoesTests

    ''' <summary>
    ''' Saves an active question that shows its label and prints on the report. The object is
    ''' returned, so callers can read its CodQuestao or change it and call Salva again.
    ''' </summary>
    Private Shared Function NovaQuestao(CodGrupo As Integer, Nome As String, Ordem As Integer, Tipo As eQuestaoTipo, Obrigatorio As Boolean) As BOQuestao
        Dim q As New BOQuestao With {.CodQuestaoGrupo = CodGrupo, .Nome = Nome, .Ordem = Ordem, .Tipo = Tipo, .Ativo = True,
            .ExibirLabel = True, .ImprimeBoletim = True, .Obrigatorio = Obrigatorio}
        q.Salva()
        Return q
    End Function

    ''' <summary>
    ''' Every group gets Ordem 1, so each test passes its own group name. The order-clash message in
    ''' QuestaoRespondidaNaoMudaEOrdemNaoRepeteNoGrupo includes that name.
    ''' </summary>
    Private Shared Function NovoGrupo(Nome As String) As BOQuestaoGrupo
        Dim g As New BOQuestaoGrupo With {.Nome = Nome, .Ordem = 1, .Ativo = True}
        g.Salva()
        Return g
    End Function

    ''' <summary>
    ''' Records an initial assessment with two answers and checks what was stored. It then follows
    ''' the new-assessment flag through read and re-raise, and shows that a second initial
    ''' assessment for the patient is refused.
    ''' </summary>
    <Fact>
    Public Sub GravaAvaliacaoComRespostasEMarcaNovaAvaliacao()
        Banco.Inicializa()
        Dim grupo = NovoGrupo("Avaliacoes Exame físico")
        NovaQuestao(grupo.CodQuestaoGrupo.Value, "Pulso", 1, eQuestaoTipo.Inteiro, True)
        NovaQuestao(grupo.CodQuestaoGrupo.Value, "Observação", 2, eQuestaoTipo.Texto, False)
        ' GravaAvaliacao validates the answers against this list. Ordering by Ordem puts Pulso at
        ' index 0 and Observação at index 1, and the answer items below rely on that.
        Dim questoes = BOQuestao.CarregaArray(New FiltroQuestao With {.CodQuestaoGrupo = grupo.CodQuestaoGrupo, .Ativo = True}).OrderBy(Function(q) q.Ordem).ToList
        Assert.Equal({"Pulso", "Observação"}, questoes.Select(Function(q) q.Nome))

        Dim avaliacao As New BOAvaliacao With {.CodPaciente = 25001, .CodUsuario = 1, .Tipo = eAvaliacaoTipo.Inicial}
        ' Pulso is mandatory and is answered with 0. The stored text "0" shows that a zero integer
        ' counts as filled in.
        BOAvaliacao.GravaAvaliacao(avaliacao, questoes, New List(Of BOAvaliacaoItem) From {
            New BOAvaliacaoItem With {.CodQuestao = questoes(0).CodQuestao, .ValorInt = 0},
            New BOAvaliacaoItem With {.CodQuestao = questoes(1).CodQuestao, .ValorTexto = "consciente"}})
        BOAvaliacaoNova.NovaAvaliacao(2501, 25001)

        Dim gravada As New BOAvaliacao
        ' Carrega returns False when no row has the key. CodAvaliacao was filled in by
        ' GravaAvaliacao on the object passed to it.
        Assert.True(gravada.Carrega(avaliacao.CodAvaliacao.Value))
        ' Tipo is compared as an Integer, hence the CInt of the enum value.
        Assert.Equal(CInt(eAvaliacaoTipo.Inicial), gravada.Tipo)
        Assert.True(gravada.Datahora.HasValue)
        ' Ordering by CodQuestao relies on Pulso, saved first, having the lower code, so the items
        ' line up with {"0", "consciente"}.
        Dim itens = BOAvaliacaoItem.CarregaArray(New FiltroAvaliacaoItem With {.CodAvaliacao = avaliacao.CodAvaliacao}).OrderBy(Function(i) i.CodQuestao).ToList
        ' RespostaTexto needs the item's own question to render the answer, so the question is
        ' found by matching CodQuestao.
        Assert.Equal({"0", "consciente"}, itens.Select(Function(i) i.RespostaTexto(questoes.First(Function(q) q.CodQuestao = i.CodQuestao))))

        ' The regulator reads the new assessment; another one raises the flag again.
        Dim nova As New BOAvaliacaoNova
        Assert.True(nova.CarregaAK1(25001))
        ' GetValueOrDefault(False) treats a Lido of Nothing as unread.
        Assert.False(nova.Lido.GetValueOrDefault(False))
        BOAvaliacaoNova.AvaliacaoLida(25001)
        ' AndAlso keeps Lido.Value from being read when CarregaAK1 finds no row.
        Assert.True(nova.CarregaAK1(25001) AndAlso nova.Lido.Value)
        BOAvaliacaoNova.NovaAvaliacao(2501, 25001)
        Assert.True(nova.CarregaAK1(25001) AndAlso Not nova.Lido.Value)

        ' Only one assessment of a type per patient.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() BOAvaliacao.GravaAvaliacao(
            New BOAvaliacao With {.CodPaciente = 25001, .CodUsuario = 1, .Tipo = eAvaliacaoTipo.Inicial}, questoes,
            New List(Of BOAvaliacaoItem) From {New BOAvaliacaoItem With {.CodQuestao = questoes(0).CodQuestao, .ValorInt = 1}}))
        ' Same patient and type as the first assessment; only the message tells which rule refused
        ' it.
        Assert.Equal("Já existe uma avaliação deste tipo para este paciente!", ex.Message)
    End Sub

    ''' <summary>
    ''' Checks GravaAvaliacao's refusals in turn: a mandatory answer left empty, an answer to a
    ''' question outside the list, a diastolic value not below the systolic one, and any record
    ''' after a responsibility term. Two vital-sign records succeed in between.
    ''' </summary>
    <Fact>
    Public Sub GravaAvaliacaoRecusaRespostasInvalidasEPacienteComTermo()
        Banco.Inicializa()
        Dim grupo = NovoGrupo("Avaliacoes Regras")
        Dim pulso = NovaQuestao(grupo.CodQuestaoGrupo.Value, "Pulso", 1, eQuestaoTipo.Inteiro, True)
        Dim questoes As New List(Of BOQuestao) From {pulso}
        ' Grava captures the variable questoes, not its value. Reassigning questoes below
        ' therefore changes the questions that later calls validate against.
        Dim Grava = Sub(CodPaciente As Integer, Tipo As eAvaliacaoTipo, Itens As List(Of BOAvaliacaoItem))
                        BOAvaliacao.GravaAvaliacao(New BOAvaliacao With {.CodPaciente = CodPaciente, .CodUsuario = 1, .Tipo = Tipo}, questoes, Itens)
                    End Sub

        ' The item names Pulso but sets no ValorInt, so the mandatory question counts as
        ' unanswered.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() Grava(25002, eAvaliacaoTipo.Inicial, New List(Of BOAvaliacaoItem) From {New BOAvaliacaoItem With {.CodQuestao = pulso.CodQuestao}}))
        Assert.Equal("Há respostas obrigatórias não preenchidas!", ex.Message)
        ' Adding 1000 gives a code outside questoes. ValorInt is set, and the message shows the
        ' foreign-question rule is the one reported.
        ex = Assert.Throws(Of ApplicationException)(Sub() Grava(25002, eAvaliacaoTipo.Inicial, New List(Of BOAvaliacaoItem) From {New BOAvaliacaoItem With {.CodQuestao = pulso.CodQuestao + 1000, .ValorInt = 1}}))
        Assert.Equal("Há respostas para questões que não pertencem a esta avaliação!", ex.Message)

        ' Vital signs: the diastolic pressure (question -2) must stay below the systolic one (-1).
        Dim pressao = Function(Pad As Integer, Pas As Integer) New List(Of BOAvaliacaoItem) From {
            New BOAvaliacaoItem With {.CodQuestao = -2, .ValorInt = Pad}, New BOAvaliacaoItem With {.CodQuestao = -1, .ValorInt = Pas}}
        ' These two questions are never saved and neither is Obrigatorio. Only their codes and
        ' names matter; the names appear in the pressure message.
        questoes = New List(Of BOQuestao) From {New BOQuestao With {.CodQuestao = -2, .Nome = "PAD"}, New BOQuestao With {.CodQuestao = -1, .Nome = "PAS"}}
        ' 90 against 90 is refused, so the diastolic value must be strictly lower.
        ex = Assert.Throws(Of ApplicationException)(Sub() Grava(25002, eAvaliacaoTipo.SinaisVitais, pressao(90, 90)))
        Assert.Equal("PAD deve ser menor que PAS.", ex.Message)
        ' Vital signs repeat for a patient.
        Grava(25002, eAvaliacaoTipo.SinaisVitais, pressao(80, 120))
        ' At another time of the server's clock: two within a datetime's precision (1/300 s) would be one AK1_AVALIACOES key.
        Threading.Thread.Sleep(10)
        ' 70/110 passes the pressure rule. The sleep above gives this record its own key.
        Grava(25002, eAvaliacaoTipo.SinaisVitais, pressao(70, 110))
        ' Two rows, not three: the refused 90/90 attempt stored nothing.
        Assert.Equal(2, BOAvaliacao.CarregaArray(New FiltroAvaliacao With {.CodPaciente = 25002}).Length)

        ' Once the patient signed a responsibility term, nothing more is recorded.
        Dim termo As New BOTermoPaciente With {.CodPaciente = 25002, .CodTermoBoletim = 1, .Datahora = Now}
        termo.Salva()
        ' 80/120 was accepted before the term was saved, so the term alone causes this refusal.
        ex = Assert.Throws(Of ApplicationException)(Sub() Grava(25002, eAvaliacaoTipo.SinaisVitais, pressao(80, 120)))
        Assert.Equal("Já existe um termo de responsabilidade registrado para este paciente!", ex.Message)
    End Sub

    ''' <summary>
    ''' Shows that Ordem must not repeat within a group, and that once an answer uses a question its
    ''' name no longer changes while its other fields still save.
    ''' </summary>
    <Fact>
    Public Sub QuestaoRespondidaNaoMudaEOrdemNaoRepeteNoGrupo()
        Banco.Inicializa()
        Dim grupo = NovoGrupo("Avaliacoes Questões")
        Dim pulso = NovaQuestao(grupo.CodQuestaoGrupo.Value, "Pulso", 1, eQuestaoTipo.Inteiro, False)
        ' Same group and Ordem 1 as Pulso; the exception comes from Salva inside NovaQuestao.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() NovaQuestao(grupo.CodQuestaoGrupo.Value, "Ritmo", 1, eQuestaoTipo.Texto, False))
        ' The expected message is the localized template formatted with the clashing order and the
        ' group name.
        Assert.Equal(String.Format(ML.Valor("frmQuestoes.msg.001"), 1, "Avaliacoes Questões"), ex.Message)

        ' Before it is answered a question may be renamed; afterwards only its other settings change.
        pulso.Carrega(pulso.CodQuestao.Value)
        ' No answer refers to Pulso yet, so this rename saves.
        pulso.Nome = "Pulso radial"
        pulso.Salva()
        ' This assessment gives Pulso its first answer, which freezes its name.
        BOAvaliacao.GravaAvaliacao(New BOAvaliacao With {.CodPaciente = 25003, .CodUsuario = 1, .Tipo = eAvaliacaoTipo.Final},
            New List(Of BOQuestao) From {pulso}, New List(Of BOAvaliacaoItem) From {New BOAvaliacaoItem With {.CodQuestao = pulso.CodQuestao, .ValorInt = 1}})
        pulso.Carrega(pulso.CodQuestao.Value)
        pulso.Nome = "Pulso carotídeo"
        ex = Assert.Throws(Of ApplicationException)(Sub() pulso.Salva())
        Assert.Equal(ML.Valor("frmQuestoes.msg.002"), ex.Message)
        ' Reloading discards the refused rename held in memory, so the next Salva changes only
        ' Ordem.
        pulso.Carrega(pulso.CodQuestao.Value)
        pulso.Ordem = 3
        pulso.Salva()
        ' Order 3 is free in the group, and the name is still the one saved before the answer.
        Assert.True(pulso.Carrega(pulso.CodQuestao.Value) AndAlso pulso.Ordem = 3 AndAlso pulso.Nome = "Pulso radial")
    End Sub

    ''' <summary>
    ''' Both teams have a type-1 decision on patient 25101. The call with 25101 as its second
    ''' argument returns one row for team 25101, while the call with 25102 returns none.
    ''' </summary>
    <Fact>
    Public Sub ObrigatoriedadeLeSoAEquipeEOChamadoPedidos()
        Banco.Inicializa()
        ' Two teams decided on patient 25101 of call 25101.
        For Each sSql In {"INSERT INTO PACIENTES (COD_PACIENTE, COD_CHAMADO, NOME) VALUES (25101, 25101, 'Avaliacoes Paciente')",
                          "INSERT INTO DECISOES (COD_PACIENTE, COD_EQUIPE, TIPO_DECISAO, DECISAO) VALUES (25101, 25101, 1, 1)",
                          "INSERT INTO DECISOES (COD_PACIENTE, COD_EQUIPE, TIPO_DECISAO, DECISAO) VALUES (25101, 25102, 1, 1)"}
            ' The rows go in as raw SQL, without going through the business objects.
            DBControl.ExecuteSQL(sSql)
        Next
        Assert.Equal(25101, Assert.Single(BOObrigatoriedadeAvaliacaoTipo.EquipeDeveResponderObrigatoriedade(25101, 25101, 25101)).CodEquipe)
        Assert.Empty(BOObrigatoriedadeAvaliacaoTipo.EquipeDeveResponderObrigatoriedade(25101, 25102, 25101))
    End Sub

    <Fact>
    Public Sub ListaDeQuestionariosVemDoCache()
        Banco.Inicializa()
        ' Tipo 25 is used by no other questionnaire in this file, so the filter below yields only
        ' this one.
        Dim questionario As New BOQuestionario With {.Nome = "Avaliacoes Vias aéreas", .Tipo = 25, .Ordem = 1, .Ativo = True}
        questionario.Salva()
        Dim lista As New SyleNia.TComboBox
        ' Each list item shows the questionnaire's Nome and carries its CodQuestionario as Value,
        ' as the two asserts check.
        BOQuestionario.CarregaListaAK1Cache(lista, New FiltroQuestionario With {.Tipo = 25})
        Assert.Equal({"Avaliacoes Vias aéreas"}, lista.Items.Cast(Of SyleNia.ListItem).Select(Function(i) i.ToString))
        Assert.Equal(questionario.CodQuestionario.ToString, CType(lista.Items(0), SyleNia.ListItem).Value.ToString)
    End Sub

    ''' <summary>
    ''' A second Salva on the same object stores the change. Reading through a fresh object shows
    ''' Ordem 2 reached the database, not just the instance.
    ''' </summary>
    <Fact>
    Public Sub QuestionarioSalvoDeNovoGuardaAAlteracao()
        Banco.Inicializa()
        Dim questionario As New BOQuestionario With {.Nome = "Avaliacoes Circulação", .Tipo = 26, .Ordem = 1, .Ativo = True}
        questionario.Salva()
        questionario.Ordem = 2
        questionario.Salva()
        Dim lido As New BOQuestionario
        Assert.True(lido.Carrega(questionario.CodQuestionario.Value))
        Assert.Equal(2, lido.Ordem)
    End Sub

End Class
