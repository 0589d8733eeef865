Namespace Enumeradores

    Partial Class BoletimAPH
        ''' <summary>
        ''' Three explicit levels, 0 to 2, for an evaluation type's requirement.
        ''' </summary>
        Public Enum eObrigatoriedadeAvaliacaoTipo As Integer
            Ignorar = 0
            Avisar = 1
            Obrigar = 2
        End Enum
    End Class
End Namespace
