' Declares an empty class in the Checklist namespace, with no fields, properties or methods.
Namespace Checklist
    Public Class BOIndicacoesChecklist

    End Class
End Namespace
