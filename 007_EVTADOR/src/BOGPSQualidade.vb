''' <summary>
''' Converts GPS quality enum values into localized text through TeldeRex.ML.Valor, using one
''' resource key per member, and builds a labelled display line from a nullable code.
''' </summary>
Public Class BOGPSQualidade

    Public Shared Function Valor2Texto(ByVal Valor As eGPSQualidade) As String
        Select Case Valor
            Case eGPSQualidade.Desconhecido : Return TeldeRex.ML.Valor("eGPSQualidade_Desconhecido")
            Case eGPSQualidade.Equipe : Return TeldeRex.ML.Valor("eGPSQualidade_Equipe")
            Case eGPSQualidade.Exato : Return TeldeRex.ML.Valor("eGPSQualidade_Exato")
            Case eGPSQualidade.Impreciso : Return TeldeRex.ML.Valor("eGPSQualidade_Impreciso")
            Case eGPSQualidade.Proximo : Return TeldeRex.ML.Valor("eGPSQualidade_Próximo")
            Case eGPSQualidade.TrueTracker : Return TeldeRex.ML.Valor("eGPSQualidade_TrueTracker")
            Case eGPSQualidade.Cadastro : Return TeldeRex.ML.Valor("eGPSQualidade_Cadastro")
            Case eGPSQualidade.AppSamu192 : Return TeldeRex.ML.Valor("eGPSQualidade_AppSAMU192")
            Case eGPSQualidade.SAPHGtLoc : Return TeldeRex.ML.Valor("eGPSQualidade_SAPHGtLoc")
            ' A value matching none of the listed members yields an empty string rather than an
            ' error.
            Case Else : Return String.Empty
        End Select
    End Function

    Public Shared Function ValorTraducao(ByVal Valor As Integer?) As String
        ' Nothing yields an empty string. Otherwise the Integer? is converted to eGPSQualidade and
        ' the result is a new line, "GPS Qualidade: " and the text. An unlisted code therefore
        ' still produces the label with nothing after it.
        If Valor IsNot Nothing Then
            Return System.Environment.NewLine & "GPS Qualidade: " & BOGPSQualidade.Valor2Texto(Valor)
        End If
        Return String.Empty
    End Function

End Class
