''' <summary>
''' Saves a procedure and its prescriptions under a decision. The procedure is saved first to get
''' its code, then each prescription is saved under that code, followed by one extra prescription
''' for each registered supply of the prescribed material. Every save uses the same BOOpcoes
''' carrying the caller's transaction.
''' </summary>
Public Class PrescricaoProcedimentoDescritor
    Private _Procedimento As BOPrescricaoProcedimento
    Property Procedimento As BOPrescricaoProcedimento
        Get
            Return _Procedimento
        End Get
        Set(value As BOPrescricaoProcedimento)
            _Procedimento = value
        End Set
    End Property

    Public Prescricoes As List(Of BOPrescricao)

    Sub New(Procedimento As BOPrescricaoProcedimento, Prescricoes As List(Of BOPrescricao))
        Me.Procedimento = Procedimento
        Me.Prescricoes = Prescricoes
    End Sub

    Public Function Salva(decisao As BODecisao, trans As Object) As Boolean

        Dim CodPrescricaoProcedimentoOld = Procedimento.CodPrescricaoProcedimento
        Try
            Dim Opt As New BOOpcoes With {.bTExterna = True, .Trans = trans}
            ' Clearing the code before Salva saves the procedure without its old key, under the
            ' decision's CodDecisao and CodPaciente.
            Procedimento.CodPrescricaoProcedimento = Nothing
            Procedimento.CodDecisao = decisao.CodDecisao
            Procedimento.CodPaciente = decisao.CodPaciente
            Procedimento.CodEquipe = Nothing

            Procedimento.Salva(Opt)

            For Each prescricao In Prescricoes
                prescricao.CodPrescricaoProcedimento = Procedimento.CodPrescricaoProcedimento
                prescricao.Salva(Opt)
                Dim arrayinsumo As BOMaterialInsumo() = BOMaterialInsumo.CarregaArray(New FiltroMaterialInsumo With {.CodMt = prescricao.CodMt}, Nothing, 0)

                For Each insumo In arrayinsumo

                    ' CodMtOrigem points each supply back to its material; Quantidade comes from
                    ' MaterialTipo.Qtd and QuantidadePrescrita from the supply itself.
                    Dim insumomaterial As New BOPrescricao With {.CodApresentacao = insumo.MaterialTipo.CodApresentacao, .CodMt = insumo.MaterialTipo.CodMt, .CodPrescricaoProcedimento = prescricao.CodPrescricaoProcedimento, .CodUm = insumo.MaterialTipo.CodUm, .CodUmPrescricao = insumo.CodUm, .Quantidade = insumo.MaterialTipo.Qtd, .QuantidadePrescrita = insumo.Quantidade, .CodMtOrigem = prescricao.CodMt}

                    insumomaterial.Salva(Opt)
                Next

            Next
            Return True
        Catch ex As Exception
            ' Only the procedure code is restored. Earlier saves are not undone here, and the
            ' exception is swallowed, so the caller sees only False.
            Procedimento.CodPrescricaoProcedimento = CodPrescricaoProcedimentoOld
            Return False
        End Try
    End Function
End Class
