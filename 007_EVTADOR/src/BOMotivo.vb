Imports TeldeRex

''' <summary>
''' Maps each eMotivo member to its translated text through ML.Valor,
''' with the key "eMotivo_" followed by the member name, and back again.
''' </summary>
Public Class BOMotivo

    ''' <summary>
    ''' A value outside the listed members returns an empty string rather than throwing.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Valor As eMotivo) As String
        Select Case Valor
            Case eMotivo.Socorro
                Return ML.Valor("eMotivo_Socorro")
            Case eMotivo.SocorroMultiplo
                Return ML.Valor("eMotivo_SocorroMultiplo")
            Case eMotivo.Transporte
                Return ML.Valor("eMotivo_Transporte")
            Case eMotivo.OutrosEventos
                Return ML.Valor("eMotivo_OutrosEventos")
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' The text is compared against the translations of the current language. Text that matches
    ''' no case returns zero, the default of eMotivo.
    ''' </summary>
    Public Shared Function Texto2Valor(ByVal Valor As String) As eMotivo
        Select Case Valor
            Case ML.Valor("eMotivo_Socorro")
                Return eMotivo.Socorro
            Case ML.Valor("eMotivo_SocorroMultiplo")
                Return eMotivo.SocorroMultiplo
            Case ML.Valor("eMotivo_Transporte")
                Return eMotivo.Transporte
            Case ML.Valor("eMotivo_OutrosEventos")
                Return eMotivo.OutrosEventos
        End Select
    End Function

End Class
