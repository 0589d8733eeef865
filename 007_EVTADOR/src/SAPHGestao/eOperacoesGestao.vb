' Management operations numbered from 1; zero, the default, names no member.
Namespace SAPHGestao
    Public Enum eOperacoesGestao
        LoginSucesso = 1
        LoginFalha = 2
    End Enum
End Namespace
