' Builds the subject and body of an e-mail about a hospital and adds the hospital's name from a
' lazily loaded BOHospital. Assunto and Corpo both go through Hospital, which loads the record
' once on first use and reuses it. Corpo is cached after its first build.
Imports System.Text


Namespace Torvilia.Mail
    ''' <summary>
    ''' E-mail saying that a SAPH hospital has no link to a TORVILIA health facility or entry door.
    ''' Referencia is the hospital code.
    ''' </summary>
    Public Class MailHospitalSemCnes
        Implements ITorviliaIncidenteMail

        Private _corpo As String
        Private _hospital As BOHospital
        Private ReadOnly Incidente As BOTorviliaIncidente

        Sub New(incidente As BOTorviliaIncidente)
            Me.Incidente = incidente
        End Sub

        Private ReadOnly Property Hospital As BOHospital
            Get
                ' The new BOHospital is kept even when Integer.Parse or Carrega fails, because any
                ' exception is swallowed; later reads reuse that instance without retrying, so
                ' Assunto and Corpo always get a non-Nothing object.
                If _hospital Is Nothing Then
                    Try
                        _hospital = New BOHospital
                        _hospital.Carrega(Integer.Parse(Incidente.Referencia))
                    Catch
                    End Try

                End If
                Return _hospital
            End Get
        End Property

        Public ReadOnly Property Assunto As String Implements ITorviliaIncidenteMail.Assunto
            Get
                Return String.Format("SAPH - Hospital sem Estabelecimento de Saúde associado - {0} {1}", Incidente.Referencia, Hospital.Nome)
            End Get
        End Property

        Public ReadOnly Property Corpo As String Implements ITorviliaIncidenteMail.Corpo
            Get

                If String.IsNullOrWhiteSpace(_corpo) Then
                    Dim sb As New StringBuilder
                    sb.AppendFormat("O hospital código {0}", Incidente.Referencia)
                    ' The name clause is added only when Nome has text; otherwise the sentence
                    ' carries only the hospital code.
                    If Not String.IsNullOrWhiteSpace(Hospital.Nome) Then sb.AppendFormat(", {0},", Hospital.Nome)
                    sb.AppendLine(" não possui um vínculo com um estabelecimento de saúde e/ou Porta de Entrada cadastrado no TORVILIA.")
                    sb.AppendLine("")
                    sb.AppendLine("Por favor vincule este hospital através da janela de Associação Hospitals e Estabelecimentos de Saúde, disponível no SAPH Cliente, Menu Cadastros -> TORVILIA -> Estabelecimentos de Saúde TORVILIA.")
                    sb.AppendLine("")
                    _corpo = sb.ToString
                End If
                Return _corpo
            End Get
        End Property
    End Class
End Namespace
