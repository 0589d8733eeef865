Namespace Enumeradores

    Partial Class BoletimAPH
        Partial Public Class ImpressaoBoletim

            ''' <summary>
            ''' Only two person types here. Their numbers and labels match the first two of
            ''' TermoResponsabilidade.eTipoPessoa, but the two enums are distinct types.
            ''' </summary>
            Public Enum eTipoPessoa As Integer
                Paciente = 1
                ResponsavelPaciente = 2
            End Enum

            ''' <summary>
            ''' Any value other than 1 or 2 falls back to "Paciente".
            ''' </summary>
            Public Overloads Shared Function EnumToString(enumValue As eTipoPessoa) As String
                Select Case enumValue
                    Case eTipoPessoa.Paciente
                        Return "Paciente"
                    Case eTipoPessoa.ResponsavelPaciente
                        Return "Responsável Paciente"
                    Case Else
                        Return "Paciente"
                End Select
            End Function

            ''' <summary>
            ''' Matching is exact and case-sensitive, so other labels, including Testemunha, return
            ''' Paciente.
            ''' </summary>
            Public Overloads Shared Function StringToEnum(stringValue As String) As eTipoPessoa
                Select Case stringValue
                    Case "Paciente"
                        Return eTipoPessoa.Paciente
                    Case "Responsável Paciente"
                        Return eTipoPessoa.ResponsavelPaciente
                    Case Else
                        Return eTipoPessoa.Paciente
                End Select
            End Function
        End Class
    End Class
End Namespace
