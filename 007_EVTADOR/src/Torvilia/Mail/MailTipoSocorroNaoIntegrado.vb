' Builds the subject and body of an e-mail about an emergency type and adds its description from a
' lazily loaded BOTipoSocorro. The record is loaded once, on first use by Assunto or Corpo, and
' then reused. The body is built once and cached in _corpo.
Imports System.Text


Namespace Torvilia.Mail
    ''' <summary>
    ''' E-mail saying that an emergency type has no link to any TORVILIA specialty, qualification or
    ''' qualification group. Referencia is the emergency type code.
    ''' </summary>
    Public Class MailTipoSocorroNaoIntegrado
        Implements ITorviliaIncidenteMail

        Private _corpo As String
        Private _tipoSocorro As BOTipoSocorro
        Private ReadOnly Incidente As BOTorviliaIncidente

        Sub New(incidente As BOTorviliaIncidente)
            Me.Incidente = incidente
        End Sub

        Private ReadOnly Property TipoSocorro As BOTipoSocorro
            Get
                ' Any exception from Integer.Parse or Carrega is swallowed and the fresh
                ' BOTipoSocorro kept, so a non-numeric Referencia still yields an object and later
                ' reads never retry the load.
                If _tipoSocorro Is Nothing Then
                    Try
                        _tipoSocorro = New BOTipoSocorro
                        _tipoSocorro.Carrega(Integer.Parse(Incidente.Referencia))
                    Catch
                    End Try

                End If
                Return _tipoSocorro
            End Get
        End Property

        Public ReadOnly Property Assunto As String Implements ITorviliaIncidenteMail.Assunto
            Get
                ' Unlike Corpo, the subject includes Descricao even when it is blank.
                Return String.Format("SAPH - TipoSocorro não integrado - {0} {1}", Incidente.Referencia, TipoSocorro.Descricao)
            End Get
        End Property

        Public ReadOnly Property Corpo As String Implements ITorviliaIncidenteMail.Corpo
            Get

                If String.IsNullOrWhiteSpace(_corpo) Then
                    Dim sb As New StringBuilder
                    sb.AppendFormat("O tipo de socorro código {0}", Incidente.Referencia)
                    ' The description clause is added only when Descricao has text; otherwise the
                    ' sentence carries only the code.
                    If Not String.IsNullOrWhiteSpace(TipoSocorro.Descricao) Then sb.AppendFormat(", {0},", TipoSocorro.Descricao)
                    sb.AppendLine(" não possui vínculo com qualquer especialidade, habilitação ou grupo de habilitação do TORVILIA.")
                    sb.AppendLine("")
                    sb.AppendLine("Por favor vincule esta tipo de socorro através da janela de Integração TORVILIA - Tipo de Socorro/CID10, disponível no SAPH Cliente, Menu Cadastros -> TORVILIA -> Integração TORVILIA - Tipo de Socorro/CID10.")
                    sb.AppendLine("")
                    _corpo = sb.ToString
                End If
                Return _corpo
            End Get
        End Property
    End Class
End Namespace
