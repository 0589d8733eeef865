' Holds one question's answer tallies, where V1 to V5 count answers scored 1 to 5, and derives the
' total and the weighted mean from them. Consulta takes the rows from
' DBSOSConsultaSatisfacaoConsolidado and fills in NomeQuestao from the question catalog. Ordena
' sorts rows by the catalog's Ordem.
Imports System.Collections.Generic

Namespace SOSDaldaren

    Public Class BOSOSConsultaSatisfacaoConsolidado

        Public CodSatisfacaoQuestao As Nullable(Of Integer)
        Public Property NomeQuestao As String
        Public ReadOnly Property Qtd As Integer
            Get
                Return Me.V1 + Me.V2 + Me.V3 + Me.V4 + Me.V5
            End Get
        End Property
        Public Property V1 As Integer
        Public Property V2 As Integer
        Public Property V3 As Integer
        Public Property V4 As Integer
        Public Property V5 As Integer

        Public ReadOnly Property Media As Decimal
            Get
                ' The zero check stops a division by zero when there are no answers. Example:
                ' V2=1, V4=2, V5=1 gives Qtd 4 and (2+8+5)/4 = 3.75. The Integer division yields a
                ' Double, which is rounded to two places and then converted to Decimal.
                If Me.Qtd = 0 Then Return 0D
                Return System.Math.Round((((1 * Me.V1) + (2 * Me.V2) + (3 * Me.V3) + ( _
                            (4 * Me.V4) + (5 * Me.V5))) / Me.Qtd), 2)
            End Get
        End Property

        Public Shared Function Consulta(filtro As FiltroSOSConsultaPesquisaSatisfacao, Optional maxReg As Nullable(Of Integer) = Nothing, Optional ByVal useDB As eDatabases = eDatabases.Producao) As List(Of BOSOSConsultaSatisfacaoConsolidado)
            Dim lista As List(Of BOSOSConsultaSatisfacaoConsolidado) = DBSOSConsultaSatisfacaoConsolidado.Consulta(filtro, maxReg, useDB)
            Dim questoes As New Dictionary(Of Integer, BOSOSSatisfacaoQuestao)
            ' The catalog is always read from Producao, whatever useDB is. Dictionary.Add throws
            ' if two questions share a code.
            For Each questao As BOSOSSatisfacaoQuestao In BOSOSSatisfacaoQuestao.CarregaList(Nothing, 0, Nothing, eDatabases.Producao)
                questoes.Add(questao.CodSatisfacaoQuestao.Value, questao)
            Next
            For Each item As BOSOSConsultaSatisfacaoConsolidado In lista
                ' Rows without a question code, or whose code is not in the catalog, keep whatever
                ' name they already had.
                If item.CodSatisfacaoQuestao.HasValue AndAlso questoes.ContainsKey(item.CodSatisfacaoQuestao.Value) Then
                    item.NomeQuestao = questoes(item.CodSatisfacaoQuestao.Value).Nome
                End If
            Next
            Return lista
        End Function

        Public Shared Function Ordena(lista As List(Of BOSOSConsultaSatisfacaoConsolidado)) As List(Of BOSOSConsultaSatisfacaoConsolidado)
            Dim questoes As New Dictionary(Of Integer, BOSOSSatisfacaoQuestao)
            For Each questao As BOSOSSatisfacaoQuestao In BOSOSSatisfacaoQuestao.CarregaList(Nothing, 0, Nothing, eDatabases.Producao)
                questoes.Add(questao.CodSatisfacaoQuestao.Value, questao)
            Next
            ' Rows with no catalog entry, or whose entry has no Ordem, sort as Ordem 1. LINQ's
            ' Order By is stable, so tied rows keep their incoming order. For example, Ordem 3, a
            ' missing entry and Ordem 0 come out as 0, 1, 3.
            Return (From x As BOSOSConsultaSatisfacaoConsolidado In lista Order By If(x.CodSatisfacaoQuestao.HasValue AndAlso questoes.ContainsKey(x.CodSatisfacaoQuestao.Value), questoes(x.CodSatisfacaoQuestao.Value).Ordem.GetValueOrDefault(1), 1)).ToList
        End Function

    End Class

End Namespace
