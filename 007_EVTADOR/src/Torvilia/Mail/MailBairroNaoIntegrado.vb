' Builds the subject and body of a notice for an incident whose Referencia holds a neighbourhood
' code with no link in the Correios API data. The code is parsed from Referencia, and the BOBairro
' is loaded once and read by both texts.
Namespace Torvilia.Mail
Public Class MailBairroNaoIntegrado
    Implements ITorviliaIncidenteMail
    Private _corpo As String
    Private _bairro As BOBairro
    Private ReadOnly _incidente As BOTorviliaIncidente

    Public Sub New(incidente As BOTorviliaIncidente)
        _incidente = incidente
    End Sub

    ''' <summary>
    ''' _bairro is assigned before Integer.Parse runs. If Referencia is not numeric or Carrega
    ''' throws, the exception is swallowed, the unloaded object stays cached, and no later read
    ''' retries the load.
    ''' </summary>
    Private ReadOnly Property Bairro() As BOBairro
        Get
            If _bairro Is Nothing Then
                Try
                    _bairro = New BOBairro
                    _bairro.Carrega(Integer.Parse(_incidente.Referencia))
                Catch
                End Try
            End If
            Return _bairro
        End Get
    End Property

    Public ReadOnly Property Assunto As String Implements ITorviliaIncidenteMail.Assunto
        Get
            Return $"SAPH - Bairro não integrado - {_incidente.Referencia} {Bairro.Nome}"
        End Get
    End Property

    Public ReadOnly Property Corpo As String Implements ITorviliaIncidenteMail.Corpo
        Get
            ' The body is built once and cached. With Referencia "15" and Nome "Centro" it reads
            ' "O bairro código 15, nome Centro, não possui um vínculo…". With a blank Nome the
            ' name clause is dropped.
            If String.IsNullOrWhiteSpace(_corpo) Then
                Dim sb As New Text.StringBuilder
                sb.AppendFormat("O bairro código {0}", _incidente.Referencia)
                If Not String.IsNullOrWhiteSpace(Bairro.Nome) Then
                    sb.AppendFormat(", nome {0},", Bairro.Nome)
                End If
                sb.AppendLine(" não possui um vínculo com um Bairro cadastrado na API dos Correios.")
                sb.AppendLine("")
                sb.AppendLine("Por favor vincule este bairro através da janela de Associação Bairros Correios e Bairros SAPH disponível no SAPH Cliente, Menu Cadastros -> TORVILIA -> Bairros TORVILIA.")

                sb.AppendLine("")
                _corpo = sb.ToString()
            End If
            Return _corpo
        End Get
    End Property
    
End Class
End Namespace
