' Turns eTipoDireito values into localized texts through ML.Valor and back, maps each one to an
' eDireitos write right, and fills a list control with one item per enum member.
Imports TeldeRex

Public Class BOTiposDireitos
    ''' <summary>
    ''' oList is late-bound, so it only needs an Items collection with Clear and add. Each item
    ''' holds the localized text and the member's number as a string; a member Valor2Texto does not
    ''' map still gets an item, with empty text.
    ''' </summary>
    Shared Sub CarregaLista(ByRef oList As Object)
        oList.Items.Clear()
        For Each it As Integer In [Enum].GetValues(GetType(eTipoDireito))
            Dim op As eTipoDireito
            op = CType(it, eTipoDireito)
            oList.Items.add(New SyleNia.ListItem(Valor2Texto(op), CType(it, String)))
        Next
    End Sub

    Public Shared Function Valor2Texto(ByVal Valor As eTipoDireito) As String
        Select Case Valor
            Case eTipoDireito.Geral
                Return ML.Valor("eTipoDireito_Geral")
            Case eTipoDireito.Gestao
                Return ML.Valor("eTipoDireito_Gestao")
            Case Else
                Return String.Empty
        End Select
    End Function

    Shared Function DireitoAssociado(Valor As eTipoDireito) As eDireitos
        Select Case Valor
            Case eTipoDireito.Geral
                Return eDireitos.CadastroPerfisEscrita
            Case eTipoDireito.Gestao
                Return eDireitos.SAPHGestaoPerfisEscrita
            ' Returning Nothing from a function typed as an enum gives that enum's zero-valued
            ' member.
            Case Else
                'nada
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' The Case texts are read from ML.Valor on each call, so matching uses the current
    ''' translations. Text that matches neither falls out of the Select, and the function then
    ''' returns eTipoDireito's default zero value.
    ''' </summary>
    Public Shared Function Texto2Valor(ByVal Valor As String) As eTipoDireito
        Select Case Valor
            Case ML.Valor("eTipoDireito_Geral")
                Return eTipoDireito.Geral
            Case ML.Valor("eTipoDireito_Gestao")
                Return eTipoDireito.Gestao

        End Select
    End Function
End Class
