''' <summary>
''' Shared style settings that every ILayOut control reads when its AjustaLayOut runs. Changing a
''' field restyles nothing by itself. A control picks up the new value only on its next AjustaLayOut
''' call.
''' </summary>
Public Class Estilo

    ''' <summary>
    ''' Visits one level of a control collection and calls AjustaLayOut on each ILayOut member.
    ''' Those controls call back here with their own Controls, so the whole ILayOut subtree gets
    ''' styled. Children of a control that is not ILayOut are never reached. A Nothing collection
    ''' does nothing.
    ''' </summary>
    Public Shared Sub AjustaLayout(controls As Control.ControlCollection)
        If controls IsNot Nothing Then
            For Each obj As Object In controls
                If TypeOf (obj) Is ILayOut Then
                    ' The call is late-bound on Object, so this line compiles only with Option
                    ' Strict off.
                    obj.AjustaLayOut()
                End If
            Next
        End If
    End Sub


    Public Shared cNodoCIDSistemaCruz As Color = Color.Blue
    Public Shared cNodoCIDNormal As Color = Color.Black


    ''' <summary>Cor de fundo dos botôes</summary>
    Public Shared cButtonFundo As Color = Color.PaleTurquoise
    ''' <summary>Cor de fundo do botão caso algum elemento esteja criticado</summary>
    Public Shared cButtonAlarme As Color = Color.Orange
    ''' <summary>Cor do texto dos botões</summary>
    Public Shared cButtonTexto As Color = Color.Black
    ''' <summary>Indica o negrito dos textos</summary>
    Public Shared bButtonBold As Boolean = False
    ''' <summary>Indica o italico dos textos</summary>
    Public Shared bButtonItalic As Boolean = False

    ''' <summary>Cor do texto dos CheckBox e RadioButton</summary>
    Public Shared cCheckTexto As Color = Color.Black
    ''' <summary>Indica o negrito dos CheckBox e RadioButton</summary>
    Public Shared bCheckBold As Boolean = True
    ''' <summary>Indica o italico dos CheckBox e RadioButton</summary>
    Public Shared bCheckItalic As Boolean = True

    ''' <summary>Cor de fundo dos combos</summary>
    Public Shared cComboFundo As Color = Color.White
    ''' <summary>Cor do texto dos Combos</summary>
    Public Shared cComboTexto As Color = Color.Black
    ''' <summary>Indica o negrito dos Combos</summary>
    Public Shared bComboBold As Boolean = False
    ''' <summary>Indica o italico dos Combos</summary>
    Public Shared bComboItalic As Boolean = False

    ''' <summary>Cor de fundo das celulas dos DataGrid</summary>
    Public Shared cDataGridFundo As Color = Color.White
    ''' <summary>Cor do texto das celulas do DataGrid</summary>
    Public Shared cDataGridTexto As Color = Color.Black

    Public Shared cFormFundo As Color = Color.WhiteSmoke

    Public Shared cLabelTexto As Color = Color.Black
    Public Shared cLabelPanel As Color = Color.Black
    ''' <summary>Indica se os Labels são em negrito</summary>
    Public Shared bLabelBold As Boolean = False
    ''' <summary>Indica se os Labels são em italico</summary>
    Public Shared bLabelItalic As Boolean = True


    Public Shared cLabelInfoTexto As Color = Color.Black
    ''' <summary>Indica se os Labels são em negrito</summary>
    Public Shared bLabelInfoBold As Boolean = False
    ''' <summary>Indica se os Labels são em italico</summary>
    Public Shared bLabelInfoItalic As Boolean = False

    Public Shared cLabelTitleTexto As Color = Color.Black
    Public Shared cLabelTitlePanel As Color = Color.Black
    ''' <summary>Indica se os Labels titulos são em negrito</summary>
    Public Shared bLabelTitleBold As Boolean = True
    ''' <summary>Indica se os Labels titulos são em italico</summary>
    Public Shared bLabelTitleItalic As Boolean = False

    ''' <summary>Cor de fundo das listas</summary>
    Public Shared cListFundo As Color = Color.White
    ''' <summary>Cor do texto das listas</summary>
    Public Shared cListTexto As Color = Color.Black
    ''' <summary>Indica se as listas são em negrito</summary>
    Public Shared bListBold As Boolean = False
    ''' <summary>Indica se as listas são em italico</summary>
    Public Shared bListItalic As Boolean = False
    ''' <summary>Cor de fundo dos ListView</summary>
    Public Shared cListViewFundo As Color = Color.White
    ''' <summary>Cor do texto dos ListView</summary>
    Public Shared cListViewTexto As Color = Color.Black
    ''' <summary>Indica se os ListView são em negrito</summary>
    Public Shared bListViewBold As Boolean = False
    ''' <summary>Indica se os ListView são em italico</summary>
    Public Shared bListViewItalic As Boolean = False

    ''' <summary>Cor de fundo dos pains</summary>
    Public Shared cPanelFundo As Color = Color.PaleTurquoise

    ''' <summary>Cor do texto dos CheckBox e RadioButton</summary>
    Public Shared cRadioTexto As Color = Color.Black
    ''' <summary>Indica o negrito dos RadioButton</summary>
    Public Shared bRadioBold As Boolean = False
    ''' <summary>Indica o italico dos RadioButton</summary>
    Public Shared bRadioItalic As Boolean = False

    ''' <summary>Cor de fundo das TabPages</summary>
    Public Shared cTabPageFundo As Color = Color.WhiteSmoke
    ''' <summary>Cor do texto das TabPages</summary>
    Public Shared cTabPageTexto As Color = Color.Black
    ''' <summary>Indica se as TabPages são em negrito</summary>
    Public Shared bTabPageBold As Boolean = False
    ''' <summary>Indica se as TabPages são em italico</summary>
    Public Shared bTabPageItalic As Boolean = False

    ''' <summary>Cor de fundo das caixas de edição Text</summary>
    Public Shared cTextFundo As Color = Color.White
    ''' <summary>Cor de fundo das caixas de edição Text ReadOnly</summary>
    Public Shared cTextFundoRO As Color = Color.LightGray
    ''' <summary>Cor do texto das caixas de edição Text</summary>
    Public Shared cTextTexto As Color = Color.Black
    ''' <summary>Indica o negrito dos Text</summary>
    Public Shared bTextBold As Boolean = False
    ''' <summary>Indica o italico dos Text</summary>
    Public Shared bTextItalic As Boolean = False

    ''' <summary>Cor de fundo dos Trees</summary>
    Public Shared cTreeFundo As Color = Color.White
    ''' <summary>Cor do texto dos Trees</summary>
    Public Shared cTreeTexto As Color = Color.Black
    ''' <summary>Indica o negrito dos Trees</summary>
    Public Shared bTreeBold As Boolean = False
    ''' <summary>Indica o italico dos Trees</summary>
    Public Shared bTreeItalic As Boolean = False

    ''' <summary>Fonte padrão do projeto</summary>
    Public Shared sFont As String = "Verdana"
    ''' <summary>Tamanho da fonte</summary>
    Public Shared FontSize As Single = 8.75!

End Class
