Imports SyleNia

''' <summary>
''' Maps eTipoQuestao members to localized labels, using the TeldeRex key "eTipoQuestao_" followed by
''' the member name.
''' </summary>
Public Class BOTipoQuestao

#Region " III - Métodos Públicos "

    ''' <summary>
    ''' oList is late bound and must expose Items with Clear and Add. Existing items are removed
    ''' first, and the Add order is the display order.
    ''' </summary>
    Public Shared Sub CarregaLista(ByRef oList As Object)
        oList.Items.Clear()
        oList.Items.Add(New ListItem(TeldeRex.ML.Valor("eTipoQuestao_Texto"), eTipoQuestao.Texto))
        oList.Items.Add(New ListItem(TeldeRex.ML.Valor("eTipoQuestao_Inteiro"), eTipoQuestao.Inteiro))
        oList.Items.Add(New ListItem(TeldeRex.ML.Valor("eTipoQuestao_Decimal"), eTipoQuestao.Decimal))
        oList.Items.Add(New ListItem(TeldeRex.ML.Valor("eTipoQuestao_Bit"), eTipoQuestao.Bit))
        oList.Items.Add(New ListItem(TeldeRex.ML.Valor("eTipoQuestao_Radio"), eTipoQuestao.Radio))
        oList.Items.Add(New ListItem(TeldeRex.ML.Valor("eTipoQuestao_Combo"), eTipoQuestao.Combo))
        oList.Items.Add(New ListItem(TeldeRex.ML.Valor("eTipoQuestao_SelecaoMultipla"), eTipoQuestao.SelecaoMultipla))
        oList.Items.Add(New ListItem(TeldeRex.ML.Valor("eTipoQuestao_TextoLongo"), eTipoQuestao.TextoLongo))
        oList.Items.Add(New ListItem(TeldeRex.ML.Valor("eTipoQuestao_BitDetalhado"), eTipoQuestao.BitDetalhado))
    End Sub

    ''' <summary>
    ''' A value not listed here returns String.Empty.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Valor As eTipoQuestao) As String
        Select Case Valor
            Case eTipoQuestao.Texto : Return TeldeRex.ML.Valor("eTipoQuestao_Texto")
            Case eTipoQuestao.Inteiro : Return TeldeRex.ML.Valor("eTipoQuestao_Inteiro")
            Case eTipoQuestao.Decimal : Return TeldeRex.ML.Valor("eTipoQuestao_Decimal")
            Case eTipoQuestao.Bit : Return TeldeRex.ML.Valor("eTipoQuestao_Bit")
            Case eTipoQuestao.Radio : Return TeldeRex.ML.Valor("eTipoQuestao_Radio")
            Case eTipoQuestao.Combo : Return TeldeRex.ML.Valor("eTipoQuestao_Combo")
            Case eTipoQuestao.SelecaoMultipla : Return TeldeRex.ML.Valor("eTipoQuestao_SelecaoMultipla")
            Case eTipoQuestao.TextoLongo : Return TeldeRex.ML.Valor("eTipoQuestao_TextoLongo")
            Case eTipoQuestao.BitDetalhado : Return TeldeRex.ML.Valor("eTipoQuestao_BitDetalhado")
            Case Else : Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Matches against labels in the current TeldeRex language, so a label from another language does
    ''' not match. Cases are tried in order and the first match wins. Text that matches no label
    ''' leaves the function without a Return, so the result is the eTipoQuestao value 0.
    ''' </summary>
    Public Shared Function Texto2Valor(ByVal Valor As String) As eTipoQuestao
        Select Case Valor
            Case TeldeRex.ML.Valor("eTipoQuestao_Texto") : Return eTipoQuestao.Texto
            Case TeldeRex.ML.Valor("eTipoQuestao_Inteiro") : Return eTipoQuestao.Inteiro
            Case TeldeRex.ML.Valor("eTipoQuestao_Decimal") : Return eTipoQuestao.Decimal
            Case TeldeRex.ML.Valor("eTipoQuestao_Bit") : Return eTipoQuestao.Bit
            Case TeldeRex.ML.Valor("eTipoQuestao_Radio") : Return eTipoQuestao.Radio
            Case TeldeRex.ML.Valor("eTipoQuestao_Combo") : Return eTipoQuestao.Combo
            Case TeldeRex.ML.Valor("eTipoQuestao_SelecaoMultipla") : Return eTipoQuestao.SelecaoMultipla
            Case TeldeRex.ML.Valor("eTipoQuestao_TextoLongo") : Return eTipoQuestao.TextoLongo
            Case TeldeRex.ML.Valor("eTipoQuestao_BitDetalhado") : Return eTipoQuestao.BitDetalhado
        End Select
    End Function

#End Region

End Class
