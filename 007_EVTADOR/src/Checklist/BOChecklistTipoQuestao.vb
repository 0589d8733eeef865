' Turns question-type enum values into localized labels and fills a list control with one item per
' enum value. Each item's text is the label from Valor2Texto and its value is the enum value as a
' string.
Option Explicit On

Namespace Checklist
    Public Class BOChecklistTipoQuestao
        Private Shared Function CriaListItem(tipo As eChecklistTipoQuestao) As SyleNia.ListItem
            ' CStr on an enum value gives its underlying number as text, so the item value is
            ' numeric rather than the member name.
            Return New SyleNia.ListItem(Valor2Texto(tipo), CStr(tipo))
        End Function

        Public Shared Sub CarregaLista(ByRef oList As Object)
            ' Items are cleared first, so calling this again on the same control does not
            ' duplicate entries; the control is reached late-bound through Object.
            oList.Items.Clear()

            For Each tipo As eChecklistTipoQuestao In GetType(eChecklistTipoQuestao).GetEnumValues()
                oList.Items.Add(CriaListItem(tipo))
            Next
        End Sub

        Public Shared Function Valor2Texto(Valor As eChecklistTipoQuestao) As String
            Select Case Valor
                Case eChecklistTipoQuestao.Texto
                    Return TeldeRex.ML.Valor("eChecklistTipoQuestao_Texto")
                Case eChecklistTipoQuestao.Numero
                    Return TeldeRex.ML.Valor("eChecklistTipoQuestao_Numero")
                Case eChecklistTipoQuestao.Data
                    Return TeldeRex.ML.Valor("eChecklistTipoQuestao_Data")
                Case eChecklistTipoQuestao.SelecaoSimples
                    Return TeldeRex.ML.Valor("eChecklistTipoQuestao_SelecaoSimples")
                Case eChecklistTipoQuestao.SelecaoMultipla
                    Return TeldeRex.ML.Valor("eChecklistTipoQuestao_SelecaoMultipla")
                Case eChecklistTipoQuestao.TextoLongo
                    Return TeldeRex.ML.Valor("eChecklistTipoQuestao_TextoLongo")
                Case eChecklistTipoQuestao.Midia
                    Return TeldeRex.ML.Valor("eChecklistTipoQuestao_Midia")
                ' Any enum value without a Case here gets an empty label in the list.
                Case Else
                    Return String.Empty
            End Select
        End Function
    End Class

End Namespace
