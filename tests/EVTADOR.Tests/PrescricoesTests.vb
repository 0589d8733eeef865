''' <summary>
''' Care protocols (procedure types, protocol procedures and their prescriptions), a patient's
''' prescription made from a protocol under a decision, and the tablet's "new prescription" and read flags.
''' </summary>
Public Class PrescricoesTests

    ''' <summary>
    ''' Builds a whole protocol: an active procedure type, a protocol procedure with observation
    ''' text, and one prescription item for material 27001 with quantity 500 and suggested quantity
    ''' 250; returns the protocol whose key the item points to.
    ''' </summary>
    Private Shared Function NovoProtocolo(Nome As String) As BOProtocoloProcedimento
        Dim tipo As New BOProcedimentoTipo With {.Nome = Nome, .Ativo = True}
        tipo.Salva()
        Dim protocolo As New BOProtocoloProcedimento With {.CodProcedimentoTipo = tipo.CodProcedimentoTipo, .Observacoes = "Soro fisiológico"}
        protocolo.Salva()
        Dim item As New BOProtocoloPrescricao With {.CodProtocoloProcedimento = protocolo.CodProtocoloProcedimento, .CodMt = 27001,
            .CodUm = 1, .CodUmPrescricao = 1, .Quantidade = 500D, .QuantidadeSugerida = 250D}
        item.Salva()
        Return protocolo
    End Function

    ''' <summary>The prescription of a protocol, as the decision's step builds it.</summary>
    Private Shared Function Descritor(protocolo As BOProtocoloProcedimento) As PrescricaoProcedimentoDescritor
        ' Loads the protocol's items by its key, then pairs a procedure built from the protocol
        ' with one prescription built from each item.
        Dim itens = BOProtocoloPrescricao.CarregaArray(New FiltroProtocoloPrescricao With {.CodProtocoloProcedimento = protocolo.CodProtocoloProcedimento})
        Return New PrescricaoProcedimentoDescritor(New BOPrescricaoProcedimento(protocolo), itens.Select(Function(i) New BOPrescricao(i)).ToList)
    End Function

    <Fact>
    Public Sub PrescricaoDeProtocoloChegaAoTabletEFicaLida()
        Banco.Inicializa()
        Dim descr = Descritor(NovoProtocolo("Prescricoes Acesso venoso"))
        ' The descriptor saves inside a transaction on the MAT database, which is committed (True)
        ' only after Salva has returned True.
        Dim Trans = DBControl.CriaTransacao(eDatabases.MAT)
        ' The decision supplies decision 2701 and patient 27001, and the saved procedure carries
        ' both, as checked below.
        Assert.True(descr.Salva(New BODecisao With {.CodDecisao = 2701, .CodPaciente = 27001}, Trans))
        DBControl.FinalizaTransacao(Trans, True)
        ' Raises the tablet's new-prescription flag for decision 2701 and patient 27001.
        BOPrescricoesNovas.NovaPrecricao(2701, 27001)

        Dim procedimento = BOPrescricaoProcedimento.CarregaArray(New FiltroPrescricaoProcedimento With {.CodPaciente = 27001}).Single
        Assert.Equal("Soro fisiológico", procedimento.Observacoes)
        Assert.Equal(2701, procedimento.CodDecisao)
        Dim prescricao = BOPrescricao.CarregaArray(New FiltroPrescricao With {.CodPrescricaoProcedimento = procedimento.CodPrescricaoProcedimento}).Single
        ' The item's suggested quantity 250 becomes the prescribed quantity, while its quantity
        ' 500 stays the quantity.
        Assert.Equal({27001D, 250D, 500D}, {prescricao.CodMt.Value, prescricao.QuantidadePrescrita.Value, prescricao.Quantidade.Value})
        Assert.True(BOPrescricao.Existe(New FiltroPrescricao With {.CodMt = 27001}))

        Dim nova As New BOPrescricoesNovas
        ' The flag loads by patient and starts unread; PrescricaoLida then marks it read.
        Assert.True(nova.CarregaAK1(27001) AndAlso Not nova.Lido)
        BOPrescricoesNovas.PrescricaoLida(27001)
        Assert.True(nova.CarregaAK1(27001) AndAlso nova.Lido)
        ' A fixed time down to the second lets the reloaded value be compared exactly after
        ' UpdateLido writes it.
        Dim lido = New Date(2024, 3, 5, 14, 7, 9)
        procedimento.Lido = lido
        procedimento.UpdateLido()
        Assert.True(procedimento.Carrega(procedimento.CodPrescricaoProcedimento.Value) AndAlso procedimento.Lido = lido)
    End Sub

    <Fact>
    Public Sub PrescricaoIncompletaNaoPrendeOProcedimento()
        Banco.Inicializa()
        Dim descr = Descritor(NovoProtocolo("Prescricoes Curativo"))
        ' A key of 99 given by the caller and a missing quantity on the first item make the save
        ' fail.
        descr.Procedimento.CodPrescricaoProcedimento = 99
        descr.Prescricoes(0).Quantidade = Nothing
        Dim Trans = DBControl.CriaTransacao(eDatabases.MAT)
        ' A failing save returns False instead of throwing, and the caller then rolls the
        ' transaction back with False.
        Assert.False(descr.Salva(New BODecisao With {.CodDecisao = 2702, .CodPaciente = 27002}, Trans))
        DBControl.FinalizaTransacao(Trans, False)
        ' The caller's key comes back and the rollback leaves nothing for the patient.
        Assert.Equal(99, descr.Procedimento.CodPrescricaoProcedimento)
        Assert.Empty(BOPrescricaoProcedimento.CarregaArray(New FiltroPrescricaoProcedimento With {.CodPaciente = 27002}))
        ' Saving that item on its own names the missing field in the required-field message.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() descr.Prescricoes(0).Salva())
        Assert.Equal("Quantidade: Campo obrigatório não preenchido.", ex.Message)
    End Sub

    <Fact>
    Public Sub ProcedimentoDeFaturamentoVemDoDataWarehouseSemRepetir()
        Banco.Inicializa()
        Dim procedimento As New BOProcedimento With {.Descricao = "Prescricoes Remoção simples"}
        procedimento.Salva()
        ' Searching by the description returns the key of the procedure just saved.
        Assert.Equal(procedimento.CodProcedimento, BOProcedimento.CarregaArray(New FiltroProcedimento With {.Descricao = "Prescricoes Remoção simples"}).Single.CodProcedimento)
        ' A second procedure with the same description is refused; only the start of the duplicate
        ' message is checked.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() Call New BOProcedimento With {.Descricao = "Prescricoes Remoção simples"}.Salva())
        Assert.StartsWith("Este procedimento já está cadastrado no sistema.", ex.Message)
    End Sub

    <Fact>
    Public Sub ProcedimentoSalvoDeNovoGuardaAAlteracao()
        Banco.Inicializa()
        Dim tipo As New BOProcedimentoTipo With {.Nome = "Prescricoes Sondagem", .Ativo = True}
        tipo.Salva()
        Dim procedimento As New BOPrescricaoProcedimento With {.CodPaciente = 27003, .CodProcedimentoTipo = tipo.CodProcedimentoTipo, .Observacoes = "Sonda"}
        procedimento.Salva()
        procedimento.Observacoes = "Sonda vesical"
        ' The second save updates the same row, so a single procedure comes back for the patient,
        ' holding the latest observations.
        procedimento.Salva()
        Assert.Equal("Sonda vesical", BOPrescricaoProcedimento.CarregaArray(New FiltroPrescricaoProcedimento With {.CodPaciente = 27003}).Single.Observacoes)
    End Sub

End Class
