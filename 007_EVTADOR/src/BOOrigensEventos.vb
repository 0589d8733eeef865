' Maps the event-origin enum to localized display text and back, and fills a list control with
' every origin. All text comes from ML.Valor under keys of the form eOrigensEventos_<member>. The
' three methods agree only while each of them uses the same set of keys and members.
Imports TeldeRex

Public Class BOOrigensEventos

#Region "Metodos Internos" '//////////////////////////////////////////////////////////////////////

    ''' <summary>
    ''' Carrega na lista com textos de OS e cores
    ''' </summary>
    ''' <param name="oList"></param>
    ''' <remarks></remarks>
    Public Shared Sub CarregaLista(ByRef oList As Object)
        ' The list is cleared first, so repeated calls do not duplicate items, and items
        ' appear in this order. oList is late-bound and must expose an Items collection that
        ' accepts SyleNia.ListItem.
        oList.Items.Clear()
        ' Each item pairs the localized text with its enum value. A new origin must be added here,
        ' in Valor2Texto and in Texto2Valor, all under the same key.
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eOrigensEventos_SAPHCliente"), eOrigensEventos.SAPHCliente))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eOrigensEventos_SAPHMovel"), eOrigensEventos.SAPHMovel))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eOrigensEventos_CercaEletronica"), eOrigensEventos.CercaEletronica))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eOrigensEventos_PainelControle"), eOrigensEventos.PainelControle))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eOrigensEventos_SAPHDWManager"), eOrigensEventos.SAPHDWManager))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eOrigensEventos_SAPHMovelService"), eOrigensEventos.SAPHMovelService))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eOrigensEventos_SAPHMainService"), eOrigensEventos.SAPHMainService))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eOrigensEventos_SAPHChecklist"), eOrigensEventos.SAPHChecklist))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eOrigensEventos_SAPHUS"), eOrigensEventos.SAPHUS))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eOrigensEventos_Automacao"), eOrigensEventos.Automacao))
    End Sub

    ''' <summary>
    ''' Enum values not listed below, including any other number cast to the enum, return
    ''' String.Empty.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Valor As eOrigensEventos) As String
        Select Case Valor

            Case eOrigensEventos.SAPHCliente
                Return ML.Valor("eOrigensEventos_SAPHCliente")
            Case eOrigensEventos.SAPHMovel
                Return ML.Valor("eOrigensEventos_SAPHMovel")
            Case eOrigensEventos.CercaEletronica
                Return ML.Valor("eOrigensEventos_CercaEletronica")
            Case eOrigensEventos.PainelControle
                Return ML.Valor("eOrigensEventos_PainelControle")
            Case eOrigensEventos.SAPHDWManager
                Return ML.Valor("eOrigensEventos_SAPHDWManager")
            Case eOrigensEventos.SAPHMovelService
                Return ML.Valor("eOrigensEventos_SAPHMovelService")
            Case eOrigensEventos.SAPHMainService
                Return ML.Valor("eOrigensEventos_SAPHMainService")
            Case eOrigensEventos.SAPHChecklist
                Return ML.Valor("eOrigensEventos_SAPHChecklist")
            Case eOrigensEventos.SAPHUS
                Return ML.Valor("eOrigensEventos_SAPHUS")
            Case eOrigensEventos.Automacao
                Return ML.Valor("eOrigensEventos_Automacao")

        End Select

        Return String.Empty
    End Function

    Public Shared Function Texto2Valor(ByVal Valor As String) As eOrigensEventos

        ' Each Case calls ML.Valor in turn and compares the result with Valor, so the first
        ' matching key wins if two keys localize to the same text. Valor must match the current
        ' localized text exactly, not the key.
        Select Case Valor

            Case ML.Valor("eOrigensEventos_SAPHCliente")
                Return eOrigensEventos.SAPHCliente
            Case ML.Valor("eOrigensEventos_SAPHMovel")
                Return eOrigensEventos.SAPHMovel
            Case ML.Valor("eOrigensEventos_CercaEletronica")
                Return eOrigensEventos.CercaEletronica
            Case ML.Valor("eOrigensEventos_PainelControle")
                Return eOrigensEventos.PainelControle
            Case ML.Valor("eOrigensEventos_SAPHDWManager")
                Return eOrigensEventos.SAPHDWManager
            Case ML.Valor("eOrigensEventos_SAPHMovelService")
                Return eOrigensEventos.SAPHMovelService
            Case ML.Valor("eOrigensEventos_SAPHMainService")
                Return eOrigensEventos.SAPHMainService
            Case ML.Valor("eOrigensEventos_SAPHChecklist")
                Return eOrigensEventos.SAPHChecklist
            Case ML.Valor("eOrigensEventos_SAPHUS")
                Return eOrigensEventos.SAPHUS
            Case ML.Valor("eOrigensEventos_Automacao")
                Return eOrigensEventos.Automacao

        End Select

    End Function


#End Region

End Class
