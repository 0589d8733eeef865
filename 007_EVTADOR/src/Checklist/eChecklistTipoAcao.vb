' Checklist action codes; Solucionado, value 0, is the sole member.
Namespace Checklist

    Public Enum eChecklistTipoAcao
        Solucionado = 0
    End Enum

End Namespace
