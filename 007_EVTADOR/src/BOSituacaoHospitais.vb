Imports TeldeRex

''' <summary>
''' Maps each eSituacaoHospitais member to its translated text through ML.Valor,
''' with the key "eSituacaoHospitais_" followed by the member name.
''' </summary>
Public Class BOSituacaoHospitais

    ''' <summary>
    ''' A value outside the listed members returns an empty string rather than throwing.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Valor As eSituacaoHospitais) As String
        Select Case Valor
            Case eSituacaoHospitais.NaoAvaliado
                Return ML.Valor("eSituacaoHospitais_NaoAvaliado")
            Case eSituacaoHospitais.Operacional
                Return ML.Valor("eSituacaoHospitais_Operacional")
            Case eSituacaoHospitais.ForaDeAcao
                Return ML.Valor("eSituacaoHospitais_ForaDeAcao")
            Case Else
                Return String.Empty
        End Select
    End Function

End Class
