' Builds the subject and body of an e-mail reporting that a CNES health facility has no linked
' hospital. Referencia may carry a door id after a hyphen, which Corpo splits out to name it
' separately; the body is built on first read and cached in _corpo.
Imports System.Text


Namespace Torvilia.Mail
    Public Class MailCnesNaoAssociado
        Implements ITorviliaIncidenteMail

        Private _corpo As String
        Private ReadOnly Incidente As BOTorviliaIncidente

        Sub New(incidente As BOTorviliaIncidente)
            Me.Incidente = incidente
        End Sub

        Public ReadOnly Property Assunto As String Implements ITorviliaIncidenteMail.Assunto
            Get
                Return String.Format("SAPH - Cnes sem hospital associado - {0}", Incidente.Referencia)
            End Get
        End Property

        Public ReadOnly Property Corpo As String Implements ITorviliaIncidenteMail.Corpo
            Get

                If String.IsNullOrWhiteSpace(_corpo) Then
                    Dim referencia, cnes As String
                    ' Splits at the first hyphen: "123-45" gives cnes "123" and referencia "45",
                    ' and "123-4-5" gives referencia "4-5". Without a hyphen the whole value is
                    ' the CNES code and no door is named.
                    If Incidente.Referencia.Contains("-") Then
                        cnes = Incidente.Referencia.Substring(0, Incidente.Referencia.IndexOf("-"))
                        referencia = Incidente.Referencia.Substring(Incidente.Referencia.IndexOf("-") + 1)
                    Else
                        cnes = Incidente.Referencia
                        referencia = String.Empty
                    End If
                    Dim sb As New StringBuilder
                    sb.AppendFormat("O estabelecimento de saúde cnes {0}", cnes)
                    ' The door clause is left out when nothing follows the hyphen, for example
                    ' "123-", so the sentence then names only the CNES code.
                    If Not String.IsNullOrEmpty(referencia) Then sb.AppendFormat(", porta Id {0},", referencia)
                    sb.AppendLine(" não possui vínculo com um hospital cadastrado desta instalação do SAPH.")
                    sb.AppendLine("")
                    sb.AppendLine("Por favor vincule um hospital através da janela de Associação Hospitais e Estabelecimentos de Saúde, disponível no SAPH Cliente, Menu Cadastros -> TORVILIA -> Estabelecimentos de Saúde TORVILIA.")
                    sb.AppendLine("")
                    _corpo = sb.ToString
                End If
                Return _corpo
            End Get
        End Property
    End Class
End Namespace
