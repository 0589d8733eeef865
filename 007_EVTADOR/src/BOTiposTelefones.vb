' Supplies the fixed set of phone types for the interface. CarregaLista fills a list control with
' one item per type, and the two converters map between an eTiposTelefones value and its display
' text, using the same ML.Valor keys as the list items.
Option Explicit On

Imports TeldeRex

Public Class BOTiposTelefones

#Region "Métodos Estáticos"

    Public Shared Sub CarregaLista(ByRef oList As Object)
        oList.Items.Clear()
        ' Each item shows the text for key eTiposTelefones_<member> and carries the enum's integer
        ' value as a string, so a selected value converts back with CInt; Equipe and Hospital are
        ' listed first.
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eTiposTelefones_Equipe"), CStr(CInt(eTiposTelefones.Equipe))))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eTiposTelefones_Hospital"), CStr(CInt(eTiposTelefones.Hospital))))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eTiposTelefones_Residencial"), CStr(CInt(eTiposTelefones.Residencial))))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eTiposTelefones_Comercial"), CStr(CInt(eTiposTelefones.Comercial))))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eTiposTelefones_Movel"), CStr(CInt(eTiposTelefones.Movel))))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eTiposTelefones_Contato"), CStr(CInt(eTiposTelefones.Contato))))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eTiposTelefones_Recados"), CStr(CInt(eTiposTelefones.Recados))))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eTiposTelefones_Publico"), CStr(CInt(eTiposTelefones.Publico))))
    End Sub


    ''' <summary>
    ''' Values outside the eight listed members return an empty string.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Valor As eTiposTelefones) As String
        Select Case Valor
            Case eTiposTelefones.Residencial : Return ML.Valor("eTiposTelefones_Residencial")
            Case eTiposTelefones.Comercial : Return ML.Valor("eTiposTelefones_Comercial")
            Case eTiposTelefones.Movel : Return ML.Valor("eTiposTelefones_Movel")
            Case eTiposTelefones.Contato : Return ML.Valor("eTiposTelefones_Contato")
            Case eTiposTelefones.Recados : Return ML.Valor("eTiposTelefones_Recados")
            Case eTiposTelefones.Publico : Return ML.Valor("eTiposTelefones_Publico")
            Case eTiposTelefones.Equipe : Return ML.Valor("eTiposTelefones_Equipe")
            Case eTiposTelefones.Hospital : Return ML.Valor("eTiposTelefones_Hospital")
            Case Else : Return String.Empty
        End Select
    End Function

    Public Shared Function Texto2Valor(ByVal Valor As String) As eTiposTelefones
        ' Case expressions are evaluated in order and the first equal text wins, so if two keys
        ' return the same text, the earlier member is chosen.
        Select Case Valor
            Case ML.Valor("eTiposTelefones_Residencial") : Return eTiposTelefones.Residencial
            Case ML.Valor("eTiposTelefones_Comercial") : Return eTiposTelefones.Comercial
            Case ML.Valor("eTiposTelefones_Movel") : Return eTiposTelefones.Movel
            Case ML.Valor("eTiposTelefones_Contato") : Return eTiposTelefones.Contato
            Case ML.Valor("eTiposTelefones_Recados") : Return eTiposTelefones.Recados
            Case ML.Valor("eTiposTelefones_Publico") : Return eTiposTelefones.Publico
            Case ML.Valor("eTiposTelefones_Equipe") : Return eTiposTelefones.Equipe
            Case ML.Valor("eTiposTelefones_Hospital") : Return eTiposTelefones.Hospital
            Case Else
                ' Nothing converts to the enum's zero value, so unmatched text cannot be told
                ' apart from a member whose value is zero.
                Return Nothing
        End Select
    End Function

#End Region

End Class
