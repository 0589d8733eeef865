' Converts between the elocalRetorno values and their Portuguese display labels in both
' directions, and fills a list control with the five label/value pairs in a fixed order.
Imports SyleNia

Public Class BOLocalEnumRetorno
    ''' <summary>
    ''' oList is late-bound, so any object whose Items member has Clear and Add will do; existing
    ''' items are removed first, so repeated calls do not duplicate entries.
    ''' </summary>
    Public Shared Sub CarregaLista(ByRef oList As Object)
        oList.Items.Clear()
        oList.Items.Add(New ListItem("Sem Retorno", elocalRetorno.SemRetorno))
        oList.Items.Add(New ListItem("Retorno Previsto", elocalRetorno.Previsto))
        oList.Items.Add(New ListItem("Retorno Solicitado", elocalRetorno.Solicitado))
        oList.Items.Add(New ListItem("Retorno Realizado", elocalRetorno.Realizado))
        oList.Items.Add(New ListItem("Retorno Cancelado", elocalRetorno.Cancelado))
    End Sub
    Public Shared Function Valor2Texto(ByVal Valor As elocalRetorno) As String
        Select Case Valor
            Case elocalRetorno.SemRetorno : Return "Sem Retorno"
            Case elocalRetorno.Previsto : Return "Retorno Previsto"
            Case elocalRetorno.Solicitado : Return "Retorno Solicitado"
            Case elocalRetorno.Realizado : Return "Retorno Realizado"
            Case elocalRetorno.Cancelado : Return "Retorno Cancelado"
            ' Values outside the five listed return an empty string.
            Case Else : Return String.Empty
        End Select
    End Function
    Public Shared Function Texto2Valor(ByVal Valor As String) As elocalRetorno
        Select Case Valor
            Case "Sem Retorno" : Return elocalRetorno.SemRetorno
            Case "Retorno Previsto" : Return elocalRetorno.Previsto
            Case "Retorno Solicitado" : Return elocalRetorno.Solicitado
            Case "Retorno Realizado" : Return elocalRetorno.Realizado
            Case "Retorno Cancelado" : Return elocalRetorno.Cancelado
            ' Unrecognised text falls back to SemRetorno, so the text "Sem Retorno" and any
            ' unknown label give the same result.
            Case Else : Return elocalRetorno.SemRetorno
        End Select
    End Function
End Class
