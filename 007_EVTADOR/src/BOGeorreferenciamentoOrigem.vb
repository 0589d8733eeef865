' Converts the five eGeorreferenciamentoOrigem values to fixed display labels and back, and fills
' a list control with those label and value pairs. CarregaLista, Valor2Texto and Texto2Valor each
' repeat the same five literal strings, so a label edited in one place must be edited in all three
' or a round trip no longer matches.
Imports SyleNia

Public Class BOGeorreferenciamentoOrigem

    ''' <summary>
    ''' oList is late-bound and must expose an Items collection with Clear and Add; clearing first
    ''' keeps repeated calls from duplicating entries.
    ''' </summary>
    Public Shared Sub CarregaLista(ByRef oList As Object)
        oList.Items.Clear()

        oList.Items.Add(New ListItem("Somente Veículo", eGeorreferenciamentoOrigem.Veiculo))
        oList.Items.Add(New ListItem("Somente Equipe", eGeorreferenciamentoOrigem.Equipe))
        oList.Items.Add(New ListItem("Preferência Veículo", eGeorreferenciamentoOrigem.PreferenciaVeiculo))
        oList.Items.Add(New ListItem("Preferência Equipe", eGeorreferenciamentoOrigem.PreferenciaEquipe))
        oList.Items.Add(New ListItem("Utilizar Ambos", eGeorreferenciamentoOrigem.Concorrentes))
    End Sub

    Public Shared Function Valor2Texto(ByVal Valor As eGeorreferenciamentoOrigem) As String
        Select Case Valor
            Case eGeorreferenciamentoOrigem.Veiculo
                Return "Somente Veículo"

            Case eGeorreferenciamentoOrigem.Equipe
                Return "Somente Equipe"

            Case eGeorreferenciamentoOrigem.PreferenciaVeiculo
                Return "Preferência Veículo"

            Case eGeorreferenciamentoOrigem.PreferenciaEquipe
                Return "Preferência Equipe"

            Case eGeorreferenciamentoOrigem.Concorrentes
                Return "Utilizar Ambos"

        End Select

        ' Any value outside the five cases yields an empty string.
        Return String.Empty
    End Function

    Public Shared Function Texto2Valor(ByVal Valor As String) As eGeorreferenciamentoOrigem
        ' An unmatched label reaches End Function without a Return, so the enum's zero value comes
        ' back.
        Select Case Valor
            Case "Somente Veículo"
                Return eGeorreferenciamentoOrigem.Veiculo

            Case "Somente Equipe"
                Return eGeorreferenciamentoOrigem.Equipe

            Case "Preferência Veículo"
                Return eGeorreferenciamentoOrigem.PreferenciaVeiculo

            Case "Preferência Equipe"
                Return eGeorreferenciamentoOrigem.PreferenciaEquipe

            Case "Utilizar Ambos"
                Return eGeorreferenciamentoOrigem.Concorrentes

        End Select
    End Function

End Class
