' Read-only subject and body an incident mail implementation must provide.
Namespace Torvilia.Mail
    Public Interface ITorviliaIncidenteMail
        ReadOnly Property Assunto As String
        ReadOnly Property Corpo As String
    End Interface
End Namespace
