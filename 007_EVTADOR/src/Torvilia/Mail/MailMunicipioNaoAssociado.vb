' Builds the subject and body of an e-mail reporting that the IBGE municipality code in Referencia
' has no link to a registered city. Assunto is formatted on each read; Corpo is built on its first
' read and cached in _corpo.
Imports System.Text


Namespace Torvilia.Mail
    Public Class MailMunicipioNaoAssociado
        Implements ITorviliaIncidenteMail

        Private _corpo As String
        Private ReadOnly Incidente As BOTorviliaIncidente

        Sub New(incidente As BOTorviliaIncidente)
            Me.Incidente = incidente
        End Sub

        Public ReadOnly Property Assunto As String Implements ITorviliaIncidenteMail.Assunto
            Get
                Return String.Format("SAPH - Município não associado - {0}", Incidente.Referencia)
            End Get
        End Property

        Public ReadOnly Property Corpo As String Implements ITorviliaIncidenteMail.Corpo
            Get
                ' Once built, the body is non-blank, so the StringBuilder work runs only on the
                ' first read.
                If String.IsNullOrWhiteSpace(_corpo) Then
                    Dim sb As New StringBuilder
                    sb.AppendFormat("O município código IBGE {0}", Incidente.Referencia)
                    sb.AppendLine(" não possui um vínculo com uma cidade cadastrada no SAPH.")
                    sb.AppendLine("")
                    sb.AppendLine("Por favor vincule este município através da janela de Associação Municípios Correios e Cidades SAPH disponível no SAPH Cliente, Menu Cadastros -> TORVILIA -> Municípios TORVILIA.")
                    sb.AppendLine("")
                    _corpo = sb.ToString
                End If
                Return _corpo
            End Get
        End Property
    End Class
End Namespace
