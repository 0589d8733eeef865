' Fills a list control with the four eServicoFluxo options and converts between each option and
' its translated label, where ML.Valor supplies the label for a resource key. The three methods
' use the same four keys, so a label shown by CarregaLista can be turned back into its value by
' Texto2Valor.
Imports TeldeRex

''' -----------------------------------------------------------------------------
''' Class:	BOServicoFluxo
''' -----------------------------------------------------------------------------
''' <summary>
'''	Tabela de códigos de Fluxo Admissional
''' </summary>
''' -----------------------------------------------------------------------------
Public Class BOServicoFluxo
    ''' <summary>
    ''' oList is late bound and must expose an Items collection with Clear and Add. It is emptied,
    ''' then refilled in enum order, and each entry's value is the integer of its member.
    ''' </summary>
    Public Shared Sub CarregaLista(ByRef oList As Object)
        oList.Items.Clear()
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eServicoFluxo_NaoPermitido"), CInt(eServicoFluxo.NaoPermitido)))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eServicoFluxo_Permitido"), CInt(eServicoFluxo.Permitido)))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eServicoFluxo_FluxoAutomatico"), CInt(eServicoFluxo.FluxoAutomatico)))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eServicoFluxo_RegulacaoAutomatica"), CInt(eServicoFluxo.RegulacaoAutomatica)))
    End Sub
    Public Shared Function Valor2Texto(ByVal Valor As eServicoFluxo) As String
        Select Case Valor
            Case eServicoFluxo.NaoPermitido
                Return ML.Valor("eServicoFluxo_NaoPermitido")
            Case eServicoFluxo.Permitido
                Return ML.Valor("eServicoFluxo_Permitido")
            Case eServicoFluxo.FluxoAutomatico
                Return ML.Valor("eServicoFluxo_FluxoAutomatico")
            Case eServicoFluxo.RegulacaoAutomatica
                Return ML.Valor("eServicoFluxo_RegulacaoAutomatica")
            Case Else
                Return String.Empty
        End Select
    End Function
    ''' <summary>
    ''' Matches the text against the labels as translated at call time. Text that matches none of
    ''' them leaves the Select, and the function returns the enum's default value, 0.
    ''' </summary>
    Public Shared Function Texto2Valor(ByVal Valor As String) As eServicoFluxo
        Select Case Valor
            Case ML.Valor("eServicoFluxo_NaoPermitido")
                Return eServicoFluxo.NaoPermitido
            Case ML.Valor("eServicoFluxo_Permitido")
                Return eServicoFluxo.Permitido
            Case ML.Valor("eServicoFluxo_FluxoAutomatico")
                Return eServicoFluxo.FluxoAutomatico
            Case ML.Valor("eServicoFluxo_RegulacaoAutomatica")
                Return eServicoFluxo.RegulacaoAutomatica
        End Select
    End Function
End Class
