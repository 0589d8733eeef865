' Builds the subject and body of an e-mail reporting that the Correios neighborhood code in
' Referencia has no link to a registered neighborhood. Assunto is formatted on each read; Corpo is
' built on its first read and cached in _corpo.
Imports System.Text


Namespace Torvilia.Mail
    Public Class MailBairroCorreiosNaoAssociado
        Implements ITorviliaIncidenteMail

        Private _corpo As String
        Private ReadOnly Incidente As BOTorviliaIncidente

        Sub New(incidente As BOTorviliaIncidente)
            Me.Incidente = incidente
        End Sub

        Public ReadOnly Property Assunto As String Implements ITorviliaIncidenteMail.Assunto
            Get
                Return String.Format("SAPH - Bairro Correios não associado - {0}", Incidente.Referencia)
            End Get
        End Property

        Public ReadOnly Property Corpo As String Implements ITorviliaIncidenteMail.Corpo
            Get
                ' The built text is never blank, so every later read returns the cached body;
                ' Referencia is read only during that first build.
                If String.IsNullOrWhiteSpace(_corpo) Then
                    Dim sb As New StringBuilder
                    sb.AppendFormat("O bairro dos Correios código {0}", Incidente.Referencia)
                    sb.AppendLine(" não possui um vínculo com um bairro cadastrado no SAPH.")
                    sb.AppendLine("")
                    sb.AppendLine("Por favor vincule este bairro através da janela de Associação Bairros Correios e Bairros SAPH disponível no SAPH Cliente, Menu Cadastros -> TORVILIA -> Bairros TORVILIA.")
                    sb.AppendLine("")
                    _corpo = sb.ToString
                End If
                Return _corpo
            End Get
        End Property
    End Class
End Namespace
