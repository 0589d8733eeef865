' Produces the subject and body of a notice for an incident whose Referencia is a city code with
' no linked municipality in the Correios API data. The city is loaded once through the Cidade
' property and feeds both texts.
Namespace Torvilia.Mail
Public Class MailCidadeNaoIntegrada
    Implements ITorviliaIncidenteMail
    Private _corpo As String
    Private _cidade As BOCidade
    Private ReadOnly _incidente As BOTorviliaIncidente

    Public Sub New(incidente As BOTorviliaIncidente)
        _incidente = incidente
    End Sub

    ''' <summary>
    ''' The new BOCidade is cached before Integer.Parse runs. A parse or load failure is swallowed,
    ''' and the unloaded object is kept for every later read.
    ''' </summary>
    Private ReadOnly Property Cidade() As BOCidade
        Get
            If _cidade Is Nothing Then
                Try
                    _cidade = New BOCidade
                    _cidade.Carrega(Integer.Parse(_incidente.Referencia))
                Catch
                End Try
            End If
            Return _cidade
        End Get
    End Property

    Public ReadOnly Property Assunto As String Implements ITorviliaIncidenteMail.Assunto
        Get
            Return $"SAPH - Cidade não integrada - {_incidente.Referencia} {Cidade.Nome}"
        End Get
    End Property

    Public ReadOnly Property Corpo As String Implements ITorviliaIncidenteMail.Corpo
        Get
            ' The body is built on first read and cached. Nome and Estado.Uf appear only when Nome
            ' is non-blank. For example, Referencia "42", Nome "Campinas" and Uf "SP" give "A
            ' cidade código 42, nome Campinas/SP, não possui um vínculo…". Estado.Uf is read here,
            ' outside the property's Try.
            If String.IsNullOrWhiteSpace(_corpo) Then
                Dim sb As New Text.StringBuilder
                sb.AppendFormat("A cidade código {0}", _incidente.Referencia)
                If Not String.IsNullOrWhiteSpace(Cidade.Nome) Then
                    sb.AppendFormat(", nome {0}/{1},", Cidade.Nome, Cidade.Estado.Uf)
                End If
                sb.AppendLine(" não possui um vínculo com um município cadastrado na API dos Correios.")
                sb.AppendLine("")
                sb.AppendLine("Por favor vincule este cidade através da janela de Associação Municípios Correios e Cidades SAPH, disponível no SAPH Cliente, Menu Cadastros -> TORVILIA -> Municípios TORVILIA.")

                sb.AppendLine("")
                _corpo = sb.ToString()
            End If
            Return _corpo
        End Get
    End Property
    
End Class
End Namespace
