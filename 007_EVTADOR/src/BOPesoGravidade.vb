' Maps the weights of ePeso_Gravidade to fixed display labels and back, and fills a list control
' with those labels. The same labels are written out in CarregaLista, Valor2Texto and Texto2Valor,
' so a new or renamed weight needs the same text in all three.
Imports TeldeRex

Public Class BOPesoGravidade

    ''' <summary>
    ''' oList is late-bound: any object whose Items has Clear and Add will work. Each item's value
    ''' is the enum converted to String with CType.
    ''' </summary>
    Public Shared Sub CarregaLista(ByRef oList As Object)
        oList.Items.Clear()

        oList.Items.Add(New SyleNia.ListItem("Normal (0)", CType(ePeso_Gravidade.Normal, String)))
        oList.Items.Add(New SyleNia.ListItem(("Pequena (1)"), CType(ePeso_Gravidade.Pequena, String)))
        oList.Items.Add(New SyleNia.ListItem(("Média (3)"), CType(ePeso_Gravidade.Média, String)))
        oList.Items.Add(New SyleNia.ListItem(("Severa (4)"), CType(ePeso_Gravidade.Severa, String)))
    End Sub

    Public Shared Function Valor2Texto(ByVal Valor As ePeso_Gravidade) As String
        Select Case Valor
            Case ePeso_Gravidade.Normal
                Return "Normal (0)"
            Case ePeso_Gravidade.Pequena
                Return "Pequena (1)"
            Case ePeso_Gravidade.Média
                Return "Média (3)"
            Case ePeso_Gravidade.Severa
                Return "Severa (4)"
            ' Any value other than the four weights gives an empty label.
            Case Else
                Return String.Empty
        End Select
    End Function

    Public Shared Function Texto2Valor(ByVal Valor As String) As ePeso_Gravidade
        ' Matching is by exact text. Text that matches no label falls out of the Select, and the
        ' function returns the default zero value of ePeso_Gravidade.
        Select Case Valor
            Case "Normal (0)"
                Return ePeso_Gravidade.Normal
            Case "Pequena (1)"
                Return ePeso_Gravidade.Pequena
            Case "Média (3)"
                Return ePeso_Gravidade.Média
            Case "Severa (4)"
                Return ePeso_Gravidade.Severa
        End Select

    End Function

End Class
