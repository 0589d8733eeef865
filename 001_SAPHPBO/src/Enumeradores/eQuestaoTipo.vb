Namespace Enumeradores

    Partial Class BoletimAPH
        ''' <summary>
        ''' Answer types numbered 1 to 9. Decimal is bracketed because it is a Visual Basic keyword.
        ''' </summary>
        Public Enum eQuestaoTipo As Integer
            Texto = 1
            Inteiro = 2
            [Decimal] = 3
            Bit = 4
            Radio = 5
            Combo = 6
            SelecaoMultipla = 7
            TextoLongo = 8
            BitDetalhado = 9
        End Enum
    End Class
End Namespace
