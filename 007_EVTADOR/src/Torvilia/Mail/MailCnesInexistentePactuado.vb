' Builds the subject and body of an e-mail reporting that the CNES code in Referencia is cited by
' an agreement but missing from the CNES register of health facilities. Assunto is formatted on
' each read; Corpo is built once and cached.
Imports System.Text

Namespace Torvilia.Mail
    Public Class MailCnesInexistentePactuado
        Implements ITorviliaIncidenteMail

        Private _corpo As String
        Private _bairro As BOBairro
        Private ReadOnly Incidente As BOTorviliaIncidente

        Sub New(incidente As BOTorviliaIncidente)
            Me.Incidente = incidente
        End Sub

        Public ReadOnly Property Assunto As String Implements ITorviliaIncidenteMail.Assunto
            Get
                Return String.Format("SAPH - CNES Inexistente pactuado - {0}", Incidente.Referencia)
            End Get
        End Property

        Public ReadOnly Property Corpo As String Implements ITorviliaIncidenteMail.Corpo
            Get
                ' The body is built only on the first read; later reads return the cached string
                ' even if Referencia has changed since.
                If String.IsNullOrWhiteSpace(_corpo) Then
                    Dim sb As New StringBuilder
                    sb.AppendFormat("O CNES código {0}", Incidente.Referencia)
                    sb.AppendLine(" aparece como referência por conta de um pacto, porém o mesmo não existe no cadastro de Estabelecimentos de Saúde do CNES.")
                    sb.AppendLine("")
                    sb.AppendLine("Por favor revise o pacto no sistema TORVILIA e caso o CNES esteja correto avalie a base de dados da API do CNES.")
                    sb.AppendLine("")
                    _corpo = sb.ToString
                End If
                Return _corpo
            End Get
        End Property
    End Class
End Namespace
