' Converts the four alert-fence statuses (Aberto, Finalizado, Encerrado, Anomalia) to and from
' display text, using one ML.Valor key per status. CarregaLista fills a list for selection,
' Valor2Texto turns a status into its text, and Texto2Valor reverses that lookup, so all three
' must keep the same four keys in step.
Imports TeldeRex
Imports SyleNia

Public Class BOAlertasCercaStatus

    ''' <summary>
    ''' oList is late-bound, so any object with Items.Clear and Items.Add works; each item's value
    ''' is the enum's integer rendered as a string.
    ''' </summary>
    Public Shared Sub CarregaLista(ByRef oList As Object)

        oList.Items.Clear()
        oList.Items.Add(New ListItem(ML.Valor("eAlertasCercaStatus_Aberto"), CType(CInt(eAlertaCercaStatus.Aberto), String)))
        oList.Items.Add(New ListItem(ML.Valor("eAlertasCercaStatus_Finalizado"), CType(CInt(eAlertaCercaStatus.Finalizado), String)))
        oList.Items.Add(New ListItem(ML.Valor("eAlertasCercaStatus_Encerrado"), CType(CInt(eAlertaCercaStatus.Encerrado), String)))
        oList.Items.Add(New ListItem(ML.Valor("eAlertasCercaStatus_Anomalia"), CType(CInt(eAlertaCercaStatus.Anomalia), String)))

    End Sub

    Public Shared Function Valor2Texto(ByVal Valor As eAlertaCercaStatus) As String
        Select Case Valor

            Case eAlertaCercaStatus.Aberto
                Return ML.Valor("eAlertasCercaStatus_Aberto")

            Case eAlertaCercaStatus.Finalizado
                Return ML.Valor("eAlertasCercaStatus_Finalizado")

            Case eAlertaCercaStatus.Encerrado
                Return ML.Valor("eAlertasCercaStatus_Encerrado")

            Case eAlertaCercaStatus.Anomalia
                Return ML.Valor("eAlertasCercaStatus_Anomalia")

            ' A numeric value outside the four members yields an empty string rather than an
            ' error.
            Case Else
                Return String.Empty
        End Select
    End Function

    Public Shared Function Texto2Valor(ByVal Valor As String) As eAlertaCercaStatus
        Select Case Valor

            Case TeldeRex.ML.Valor("eAlertasCercaStatus_Aberto")
                Return eAlertaCercaStatus.Aberto

            Case TeldeRex.ML.Valor("eAlertasCercaStatus_Finalizado")
                Return eAlertaCercaStatus.Finalizado

            Case TeldeRex.ML.Valor("eAlertasCercaStatus_Encerrado")
                Return eAlertaCercaStatus.Encerrado

            Case TeldeRex.ML.Valor("eAlertasCercaStatus_Anomalia")
                Return eAlertaCercaStatus.Anomalia

            ' Unmatched text, including the empty string from Valor2Texto's fallback, comes back
            ' as Aberto.
            Case Else
                Return eAlertaCercaStatus.Aberto
        End Select
    End Function
End Class
