' Represents one answer line of a satisfaction survey for a chamado and a question. Consulta takes
' the raw rows from DBSOSConsultaSatisfacaoItem and keeps, for each chamado, only the rows
' belonging to the first patient seen for that chamado. For each kept row it stamps the database,
' the question name and the motivo text. Ordena groups rows by chamado and then by question order.
Imports System.Collections.Generic

Namespace SOSDaldaren

    Public Class BOSOSConsultaSatisfacaoItem

        Public Property CodChamado As Integer
        Public CodPaciente As Nullable(Of Integer)
        Public Property NomePaciente As String
        Public Motivo As Integer
        Public Property MotivoStr As String
        Public CodSatisfacaoQuestao As Nullable(Of Integer)
        Public Property NomeQuestao As String
        Public CodSatisfacaoResposta As Nullable(Of Integer)
        Public CodSatisfacaoRespostaItem As Nullable(Of Integer)
        Public Property Valor As Nullable(Of Integer)
        Public CurrentDB As eDatabases

        Public Shared Function Consulta(filtro As FiltroSOSConsultaPesquisaSatisfacao, Optional maxReg As Nullable(Of Integer) = Nothing, Optional ByVal useDB As eDatabases = eDatabases.Producao) As List(Of BOSOSConsultaSatisfacaoItem)
            Dim preResult As List(Of BOSOSConsultaSatisfacaoItem) = DBSOSConsultaSatisfacaoItem.Consulta(filtro, maxReg, useDB)
            Dim result As New List(Of BOSOSConsultaSatisfacaoItem)
            Dim questoes As New Dictionary(Of Integer, BOSOSSatisfacaoQuestao)
            For Each questao As BOSOSSatisfacaoQuestao In BOSOSSatisfacaoQuestao.CarregaList(Nothing, 0, Nothing, eDatabases.Producao)
                questoes.Add(questao.CodSatisfacaoQuestao.Value, questao)
            Next
            ' Maps each chamado to the first patient kept for it. This map drives the filter
            ' below.
            Dim pacientes As New Dictionary(Of Integer, Integer)
            For Each item As BOSOSConsultaSatisfacaoItem In preResult
                ' Comparing an Integer with a Nullable yields Nothing when CodPaciente is empty,
                ' and GetValueOrDefault turns that into False, so such rows are skipped too.
                ' Example rows (chamado 10, patient 3), (10, 4), (10, 3): the first and third are
                ' kept and the second is dropped.
                If pacientes.ContainsKey(item.CodChamado) AndAlso Not (pacientes(item.CodChamado) = item.CodPaciente).GetValueOrDefault() Then
                    Continue For
                End If
                item.CurrentDB = useDB
                If item.CodSatisfacaoQuestao.HasValue AndAlso questoes.ContainsKey(item.CodSatisfacaoQuestao.Value) Then
                    item.NomeQuestao = questoes(item.CodSatisfacaoQuestao.Value).Nome
                End If
                ' Motivo is stored as a plain Integer and is converted to eMotivo before BOMotivo
                ' produces its text.
                item.MotivoStr = BOMotivo.Valor2Texto(CType(item.Motivo, eMotivo))
                result.Add(item)
                If Not pacientes.ContainsKey(item.CodChamado) Then
                    ' The first row kept for a chamado must carry a patient; reading .Value on an
                    ' empty CodPaciente throws here.
                    pacientes.Add(item.CodChamado, item.CodPaciente.Value)
                End If
            Next
            Return result
        End Function

        Public Shared Function Ordena(lista As List(Of BOSOSConsultaSatisfacaoItem)) As List(Of BOSOSConsultaSatisfacaoItem)
            Dim questoes As New Dictionary(Of Integer, BOSOSSatisfacaoQuestao)
            For Each questao As BOSOSSatisfacaoQuestao In BOSOSSatisfacaoQuestao.CarregaList(Nothing, 0, Nothing, eDatabases.Producao)
                questoes.Add(questao.CodSatisfacaoQuestao.Value, questao)
            Next
            ' Sorts by CodChamado first and then by the question's catalog Ordem. Unknown
            ' questions, or questions without an Ordem, sort as 1.
            Return (From x As BOSOSConsultaSatisfacaoItem In lista Order By x.CodChamado, If(x.CodSatisfacaoQuestao.HasValue AndAlso questoes.ContainsKey(x.CodSatisfacaoQuestao.Value), questoes(x.CodSatisfacaoQuestao.Value).Ordem.GetValueOrDefault(1), 1)).ToList
        End Function

    End Class

End Namespace
