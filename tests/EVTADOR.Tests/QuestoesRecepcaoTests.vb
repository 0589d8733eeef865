Imports eExibirNoChamado = EVTADOR.BOQuestoesRecepcao.eExibirNoChamado
Imports eExibirNoChamadoMotivo = EVTADOR.BOQuestoesRecepcao.eExibirNoChamadoMotivo

''' <summary>
''' The call-taker's questionnaire: which questions a call shows for its reason and service, and
''' the answers stored with the call.
''' </summary>
Public Class QuestoesRecepcaoTests

    ''' <summary>
    ''' Creates and saves a question with order 1; Motivos is the semicolon-separated display
    ''' setting, and Ativo False saves it inactive.
    ''' </summary>
    Private Shared Function NovaQuestao(Nome As String, Motivos As String, Optional Ativo As Boolean = True) As BOQuestoesRecepcao
        Dim q As New BOQuestoesRecepcao With {.Nome = Nome, .Ordem = 1, .MotivosChExibir = Motivos, .Ativo = Ativo}
        q.Salva()
        Return q
    End Function

    ''' <summary>
    ''' Creates and saves an active answer with order 1 and weight 1 for the given question.
    ''' </summary>
    Private Shared Function NovaResposta(Questao As BOQuestoesRecepcao, Nome As String) As BORespostasRecepcao
        Dim r As New BORespostasRecepcao With {.CodQuestaoRecepcao = Questao.CodQuestaoRecepcao, .Nome = Nome, .Ordem = 1, .Peso = 1, .Ativo = True}
        r.Salva()
        Return r
    End Function

    <Fact>
    Public Sub QuestionarioDoChamadoSegueMotivoEServicoERespostasFicamNoChamado()
        Banco.Inicializa()
        ' Reason 1 makes the fever question mandatory; the bleeding one is shown only for service 2601.
        Dim febre = NovaQuestao("Recepcao Tem febre?", "1;2;0")
        Dim sangramento = NovaQuestao("Recepcao Sangramento?", "1;1;1")
        NovaQuestao("Recepcao Só no motivo 0", "1;0;0")
        NovaQuestao("Recepcao Inativa", "2;2;2", False)
        ' Keys are service codes and values are the enum's numbers as text: 2601 shows the
        ' bleeding question, 2602 leaves it undefined.
        BOQuestoesRecepcaoServicosApoio.AtualizaQuestoesRecepcaoServicoDeApoio(sangramento.CodQuestaoRecepcao.Value,
            New Specialized.NameValueCollection From {{"2601", CStr(eExibirNoChamado.Sim)}, {"2602", CStr(eExibirNoChamado.Indefinido)}})

        ' Loads the questions for eExibirNoChamadoMotivo.Sim and the given service, keeps this
        ' test's questions by name prefix, marks mandatory ones with "*", and sorts by name so the
        ' order of loading does not matter.
        Dim Questionario = Function(CodServico As Integer) BOQuestoesRecepcao.CarregaArrayCustom(eExibirNoChamadoMotivo.Sim, "", CodServico, False) _
            .Where(Function(i) i.questao.Nome.StartsWith("Recepcao ")).Select(Function(i) i.questao.Nome & If(i.obrigatoria, "*", "")).OrderBy(Function(n) n)
        Assert.Equal({"Recepcao Sangramento?", "Recepcao Tem febre?*"}, Questionario(2601))
        ' With the undefined link, bleeding is left out for 2602, while fever is mandatory for
        ' both services through its own setting.
        Assert.Equal({"Recepcao Tem febre?*"}, Questionario(2602))
        ' The links are replaced as a whole.
        BOQuestoesRecepcaoServicosApoio.AtualizaQuestoesRecepcaoServicoDeApoio(sangramento.CodQuestaoRecepcao.Value,
            New Specialized.NameValueCollection From {{"2602", CStr(eExibirNoChamado.Obrigatorio)}})
        ' The new collection leaves out 2601, so bleeding disappears there, and its Obrigatorio
        ' link makes it mandatory for 2602.
        Assert.Equal({"Recepcao Tem febre?*"}, Questionario(2601))
        Assert.Equal({"Recepcao Sangramento?*", "Recepcao Tem febre?*"}, Questionario(2602))

        Dim sim = NovaResposta(febre, "Sim")
        Dim nao = NovaResposta(sangramento, "Não")
        ' Stores both answers with call 2601 on the Producao database.
        BORespostasQuestoesRecepcao.SalvaRespostasChamado({
            New BORespostasQuestoesRecepcao With {.CodQuestaoRecepcao = febre.CodQuestaoRecepcao, .CodRespostaRecepcao = sim.CodRespostaRecepcao},
            New BORespostasQuestoesRecepcao With {.CodQuestaoRecepcao = sangramento.CodQuestaoRecepcao, .CodRespostaRecepcao = nao.CodRespostaRecepcao}},
            2601, eDatabases.Producao)
        Dim respostas = BORespostasQuestoesRecepcao.CarregaArray(New FiltroRespostasQuestoesRecepcao With {.CodChamado = 2601})
        ' Names are sorted before comparing, so the order of storage does not matter.
        Assert.Equal({"Não", "Sim"}, respostas.Select(Function(r) r.RespostaRecepcao.Nome).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub RespostasDoChamadoGravamTodasOuNenhuma()
        Banco.Inicializa()
        Dim questao = NovaQuestao("Respostas Respira?", "1;1;1")
        Dim sim = NovaResposta(questao, "Sim")
        ' An empty answer array with no call fails with a plain Exception, since Assert.Throws
        ' requires that exact type, and carries the call-required message.
        Dim ex = Assert.Throws(Of Exception)(Sub() BORespostasQuestoesRecepcao.SalvaRespostasChamado({}, Nothing, eDatabases.Producao))
        Assert.Equal("Respostas à questões devem estar vinculadas à um Chamado!", ex.Message)

        ' The second answer names no stored answer: the first one goes back too.
        Assert.ThrowsAny(Of Exception)(Sub() BORespostasQuestoesRecepcao.SalvaRespostasChamado({
            New BORespostasQuestoesRecepcao With {.CodQuestaoRecepcao = questao.CodQuestaoRecepcao, .CodRespostaRecepcao = sim.CodRespostaRecepcao},
            New BORespostasQuestoesRecepcao With {.CodQuestaoRecepcao = questao.CodQuestaoRecepcao, .CodRespostaRecepcao = -1}}, 2602, eDatabases.Producao))
        ' After the failure nothing is stored for call 2602, not even the first, valid answer.
        Assert.Empty(BORespostasQuestoesRecepcao.CarregaArray(New FiltroRespostasQuestoesRecepcao With {.CodChamado = 2602}))
    End Sub

    <Fact>
    Public Sub RespostaCopiadaParaOHistoricoMantemOCodigo()
        Banco.Inicializa()
        Dim questao = NovaQuestao("Copia Consciente?", "1;1;1")
        ' As the migration copies a row: the answer keeps its code in the DataWarehouse.
        Dim r As New BORespostasRecepcao With {.CodRespostaRecepcao = 390001, .CodQuestaoRecepcao = questao.CodQuestaoRecepcao, .Nome = "Copia Sim",
            .Ordem = 1, .Peso = 1, .Ativo = True, .CurrentDB = eDatabases.DataWarehouse, .SaveAs = True}
        ' With CurrentDB set to DataWarehouse and SaveAs True, the answer is written with the code
        ' it was given, 390001.
        r.Salva()
        ' A direct query on the DataWarehouse reads the first column of the first row to confirm
        ' the stored name.
        Assert.Equal("Copia Sim", DBControl.CarregaDT("SELECT NOME FROM RESPOSTAS_RECEPCAO WHERE COD_RESPOSTA_RECEPCAO = 390001", Nothing, eDatabases.DataWarehouse).Rows(0)(0))
    End Sub

End Class
