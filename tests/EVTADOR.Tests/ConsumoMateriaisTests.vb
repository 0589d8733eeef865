''' <summary>
''' Material used on a patient, the closing of a call's consumption (by hand and the automatic
''' check at the call's end) and the checklist of a stock.
''' </summary>
Public Class ConsumoMateriaisTests

    ''' <summary>A prescription of Quantidade of the material for the patient, as a decision stores it.</summary>
    Private Shared Function Prescreve(CodPaciente As Integer, Material As BOMaterialTipo, Quantidade As Decimal) As BOPrescricao
        ' Each prescription gets its own procedure type, named after the patient, so several calls
        ' in one test do not repeat a name.
        Dim tipo As New BOProcedimentoTipo With {.Nome = "Consumo Medicação " & CodPaciente, .Ativo = True}
        tipo.Salva()
        Dim procedimento As New BOPrescricaoProcedimento With {.CodPaciente = CodPaciente, .CodProcedimentoTipo = tipo.CodProcedimentoTipo}
        procedimento.Salva()
        ' Quantidade is fixed at 1 and QuantidadePrescrita carries the amount asked for. In the
        ' automatic check, a consumption of 3 closes against a prescription built here with 3.
        Dim prescricao As New BOPrescricao With {.CodPrescricaoProcedimento = procedimento.CodPrescricaoProcedimento, .CodMt = Material.CodMt,
            .CodUm = Material.CodUm, .CodUmPrescricao = Material.CodUm, .Quantidade = 1D, .QuantidadePrescrita = Quantidade}
        prescricao.Salva()
        Return prescricao
    End Function

    ''' <summary>
    ''' Quantidade is nullable so that a row can carry NaoUtilizado instead. Salva refuses a row
    ''' that has neither.
    ''' </summary>
    Private Shared Function Consumo(CodPaciente As Integer, Prescricao As BOPrescricao, Quantidade As Decimal?) As BOMaterialConsumo
        Return New BOMaterialConsumo With {.CodPaciente = CodPaciente, .CodMt = Prescricao.CodMt, .CodUm = Prescricao.CodUm, .Quantidade = Quantidade,
            .CodPrescricao = Prescricao.CodPrescricao, .CodPrescricaoProcedimento = Prescricao.CodPrescricaoProcedimento, .DatahoraRegistro = Now}
    End Function

    <Fact>
    Public Sub ConsumoDoChamadoFechaComChecklistDoEstoque()
        Banco.Inicializa()
        Dim ml = MateriaisTests.NovaUnidade("Consumo Mililitro", "ml")
        Dim soro = MateriaisTests.NovoMaterial("Consumo Soro fisiológico", ml.CodUm)
        Dim prescricao = Prescreve(29001, soro, 500D)
        Dim justificativa As New BOJustificativaChecagemPrescricao With {.Nome = "Consumo Conferido", .Ativo = True}
        justificativa.Salva()

        ' Stores the closing and both consumption rows in one call. The two 250 rows must add up
        ' to the 500 prescribed.
        BOFechamentoConsumo.RegistraFechamentoChamado(
            New BOFechamentoConsumo With {.CodPaciente = 29001, .CodJCP = justificativa.CodJcp, .CodUsuarioChecagem = 1, .DataChecagem = Now},
            New List(Of BOMaterialConsumo) From {Consumo(29001, prescricao, 250D), Consumo(29001, prescricao, 250D)})
        Dim fechamento As New BOFechamentoConsumo
        Assert.True(fechamento.CarregaAK1(29001))
        Assert.Equal(justificativa.CodJcp, fechamento.CodJCP)
        Assert.Equal(500D, BOMaterialConsumo.CarregaArray(New FiltroMaterialConsumo With {.CodPaciente = 29001}).Sum(Function(c) c.Quantidade.Value))
        ' Existe matches on the material alone, without the patient.
        Assert.True(BOMaterialConsumo.Existe(New FiltroMaterialConsumo With {.CodMt = soro.CodMt}))

        ' The ambulance's stock is checked: one line per material, all or nothing.
        Dim estoque = MateriaisTests.NovoEstoque("Consumo USA 02")
        Dim item As New BOMaterialEstoque With {.CodEstoque = estoque.CodEstoque, .CodMt = soro.CodMt, .CodUm = ml.CodUm, .EstoqueMinimo = 2D, .TipoChecklist = 1, .Ativo = True}
        item.Salva()
        Dim checklist As New BOChecklist With {.CodEstoque = estoque.CodEstoque, .CodUsuario = 1, .Datahora = Now}
        ' SalveAll gives the checklist its CodChecklist, which is then used to read its lines
        ' back.
        BOMaterialChecklist.SalveAll(checklist, New List(Of BOMaterialChecklist) From {
            New BOMaterialChecklist With {.CodMaterialEstoque = item.CodMaterialEstoque, .Conforme = False, .EstoqueObservado = 1D}})
        Dim linha = BOMaterialChecklist.CarregaArray(New FiltroMaterialChecklist With {.CodChecklist = checklist.CodChecklist}).Single
        Assert.False(linha.Conforme.Value)
        Assert.Equal(1D, linha.EstoqueObservado.Value)
    End Sub

    <Fact>
    Public Sub FechamentoAutomaticoSoQuandoConsumoBateComPrescricao()
        Banco.Inicializa()
        Dim un = MateriaisTests.NovaUnidade("Consumo Unidade", "un")
        Dim gaze = MateriaisTests.NovoMaterial("Consumo Gaze", un.CodUm)
        ' Three patients each get a prescription of 3 units of the same material.
        Dim prescricoes = {Prescreve(29002, gaze, 3D), Prescreve(29003, gaze, 3D), Prescreve(29004, gaze, 3D)}
        ' 29002 used all that was prescribed, 29003 only part of it, 29004 part and the rest marked unused.
        Call Consumo(29002, prescricoes(0), 3D).Salva()
        Call Consumo(29003, prescricoes(1), 2D).Salva()
        Call Consumo(29004, prescricoes(2), 2D).Salva()
        ' Patient 29004 has 2 used plus a row with no quantity marked NaoUtilizado. Patient 29003
        ' has only 2 used, so only 29004 is expected to close besides 29002.
        Dim naoUsado = Consumo(29004, prescricoes(2), Nothing)
        naoUsado.NaoUtilizado = True
        naoUsado.Salva()

        Dim Trans = DBControl.CriaTransacao(eDatabases.Producao)
        ' The check runs inside the caller's transaction and takes patients that carry only their
        ' code. Results are read after FinalizaTransacao(Trans, True).
        BOConferenciaConsumoMateriais.ChecagemAutomaticaConsumo(Trans, {29002, 29003, 29004}.Select(Function(c) New BOPaciente With {.CodPaciente = c}).ToList)
        DBControl.FinalizaTransacao(Trans, True)
        Dim fechamento As New BOFechamentoConsumo
        Assert.True(fechamento.CarregaAK1(29002))
        ' An automatic closing is expected to store -1 in both the justification and the checking
        ' user.
        Assert.Equal({-1, -1}, {fechamento.CodJCP.Value, fechamento.CodUsuarioChecagem.Value})
        Assert.False(New BOFechamentoConsumo().CarregaAK1(29003))
        Assert.True(New BOFechamentoConsumo().CarregaAK1(29004))
        ' The supervisor's list: 29003's prescription is still open.
        Dim abertos = BOConsultaFechamentoConsumo.Consulta(New FiltroConsultaFechamentoConsumo With {.ListaCodPaciente = New List(Of Integer) From {29002, 29003}})
        ' Only rows with a prescription are kept. 29003 has no closing, so its CodJCP interpolates
        ' as empty text, giving "29003 ". OrderBy sorts the strings to compare them in a fixed
        ' order.
        Assert.Equal({"29002 -1", "29003 "}, abertos.Where(Function(f) f.PossuiPrescricao).Select(Function(f) $"{f.CodPaciente} {f.CodJCP}").OrderBy(Function(t) t))

        ' With neither a quantity nor NaoUtilizado, Salva throws this exact message.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() Consumo(29003, prescricoes(1), Nothing).Salva())
        Assert.Equal("É necessário informar uma quantidade ou a marca de 'não utilizado'.", ex.Message)
    End Sub

    <Fact>
    Public Sub FechamentoSemPrescricaoEntraNaListaDoPaciente()
        Banco.Inicializa()
        Dim justificativa As New BOJustificativaChecagemPrescricao With {.Nome = "Consumo Sem Prescrição", .Ativo = True}
        justificativa.Salva()
        ' An empty consumption list still registers the closing.
        BOFechamentoConsumo.RegistraFechamentoChamado(
            New BOFechamentoConsumo With {.CodPaciente = 29005, .CodJCP = justificativa.CodJcp, .CodUsuarioChecagem = 1, .DataChecagem = Now},
            New List(Of BOMaterialConsumo))

        Dim fechado = BOConsultaFechamentoConsumo.Consulta(New FiltroConsultaFechamentoConsumo With {.ListaCodPaciente = New List(Of Integer) From {29005}}).Single()
        ' With no prescription, the closing is listed with PossuiPrescricao False but keeps its
        ' justification.
        Assert.False(fechado.PossuiPrescricao)
        Assert.Equal(justificativa.CodJcp, fechado.CodJCP)
    End Sub

End Class
