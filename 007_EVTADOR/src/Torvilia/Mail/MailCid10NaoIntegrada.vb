' Produces the subject and body of an ITorviliaIncidenteMail for an incident whose Referencia is
' the numeric key of a CID10 entry. Both texts read the entry from the Cid10 property, which is
' fetched at most once per instance.
Namespace Torvilia.Mail
''' <summary>
''' E-mail notice for an incident whose reference is a CID10 record with no TORVILIA link.
''' </summary>
Public Class MailCid10NaoIntegrada
    Implements ITorviliaIncidenteMail
    Private _corpo As String
    Private _cid10 As BOCid10
    Private ReadOnly _incidente As BOTorviliaIncidente

    Public Sub New(incidente As BOTorviliaIncidente)
        _incidente = incidente
    End Sub

    ''' <summary>
    ''' The object is cached before parsing. A non-numeric Referencia or a failing Carrega leaves an
    ''' unloaded BOCid10 in place, the exception is swallowed and the load is never retried. The
    ''' Boolean that Carrega returns is ignored.
    ''' </summary>
    Private ReadOnly Property Cid10() As BOCid10
        Get
            If _cid10 Is Nothing Then
                Try
                    _cid10 = New BOCid10
                    _cid10.Carrega(Integer.Parse(_incidente.Referencia))
                Catch
                End Try
            End If
            Return _cid10
        End Get
    End Property

    Public ReadOnly Property Assunto As String Implements ITorviliaIncidenteMail.Assunto
        Get
            ' The subject shows the loaded Codigo, not the description. After a failed load it
            ' carries whatever Codigo the unloaded object holds.
            Return $"SAPH - Cid10 não integrada - {_incidente.Referencia} {Cid10.Codigo}"
        End Get
    End Property

    Public ReadOnly Property Corpo As String Implements ITorviliaIncidenteMail.Corpo
        Get
            ' The body is cached after the first build. Code and description are added only when
            ' Codigo is non-blank. For example, Referencia "7" with Codigo C and Descricao D gives
            ' "A CID10 código 7, C - D, não possui vínculo…".
            If String.IsNullOrWhiteSpace(_corpo) Then
                Dim sb As New Text.StringBuilder
                sb.AppendFormat("A CID10 código {0}", _incidente.Referencia)
                If Not String.IsNullOrWhiteSpace(Cid10.Codigo) Then
                    sb.AppendFormat(", {0} - {1},", Cid10.Codigo, Cid10.Descricao)
                End If
                sb.AppendLine(" não possui vínculo com qualquer especialidade, habilitação ou grupo de habilitação do TORVILIA.")
                sb.AppendLine("")
                sb.AppendLine("Por favor vincule esta cid10 através da janela de Integração TORVILIA - Tipo de Socorro/CID10, disponível no SAPH Cliente, Menu Cadastros -> TORVILIA -> Integração TORVILIA - Tipo de Socorro/CID10.")
                sb.AppendLine("")
                _corpo = sb.ToString()
            End If
            Return _corpo
        End Get
    End Property
End Class
End Namespace
