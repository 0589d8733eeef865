' Checklist question kinds; explicit codes 0–6 stay fixed if members are reordered.
Namespace Checklist

    Public Enum eChecklistTipoQuestao
        Texto = 0
        Numero = 1
        Data = 2
        SelecaoSimples = 3
        SelecaoMultipla = 4
        TextoLongo = 5
        Midia = 6
    End Enum

End Namespace
