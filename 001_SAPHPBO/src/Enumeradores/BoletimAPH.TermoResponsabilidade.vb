Namespace Enumeradores

    Partial Class BoletimAPH
        Partial Public Class TermoResponsabilidade

            ''' <summary>
            ''' Values 1–5 are explicit, so converting to and from integers does not depend on
            ''' declaration order.
            ''' </summary>
            Public Enum eTipoPessoa As Integer
                Paciente = 1
                ResponsavelPaciente = 2
                ResponsavelEquipe = 3
                ResponsavelUnidadeDeSaude = 4
                Testemunha = 5
            End Enum

            ''' <summary>
            ''' Maps each type to its Portuguese label. Any value outside 1–5 falls back to
            ''' "Paciente", so unknown numbers still get a label.
            ''' </summary>
            Public Overloads Shared Function EnumToString(enumValue As eTipoPessoa) As String
                Select Case enumValue
                    Case eTipoPessoa.Paciente
                        Return "Paciente"
                    Case eTipoPessoa.ResponsavelPaciente
                        Return "Responsável Paciente"
                    Case eTipoPessoa.ResponsavelEquipe
                        Return "Responsável Equipe"
                    Case eTipoPessoa.ResponsavelUnidadeDeSaude
                        Return "Responsável Unidade de Saúde"
                    Case eTipoPessoa.Testemunha
                        Return "Testemunha"
                    Case Else
                        Return "Paciente"
                End Select
            End Function

            ''' <summary>
            ''' Reverses EnumToString with exact, case- and accent-sensitive matching. Null,
            ''' differently cased or padded text becomes Paciente. Each label produced by
            ''' EnumToString maps back to its own member.
            ''' </summary>
            Public Overloads Shared Function StringToEnum(stringValue As String) As eTipoPessoa
                Select Case stringValue
                    Case "Paciente"
                        Return eTipoPessoa.Paciente
                    Case "Responsável Paciente"
                        Return eTipoPessoa.ResponsavelPaciente
                    Case "Responsável Equipe"
                        Return eTipoPessoa.ResponsavelEquipe
                    Case "Responsável Unidade de Saúde"
                        Return eTipoPessoa.ResponsavelUnidadeDeSaude
                    Case "Testemunha"
                        Return eTipoPessoa.Testemunha
                    Case Else
                        Return eTipoPessoa.Paciente
                End Select
            End Function
        End Class
    End Class
End Namespace
