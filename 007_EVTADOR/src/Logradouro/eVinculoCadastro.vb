' Registration link modes with explicit codes: Desativado 0, SAPH 1, Torvilia 2.
Namespace Logradouro

    Public Enum eVinculoCadastro
        Desativado = 0
        SAPH = 1
        Torvilia = 2
    End Enum

End Namespace
