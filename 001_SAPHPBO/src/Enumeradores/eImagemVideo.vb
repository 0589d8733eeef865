Namespace Enumeradores
''' <summary>
''' Nenhum is zero, so a default-initialised value means no media.
''' </summary>
Public Enum eImagemVideo As Integer
    Nenhum = 0
    Imagem = 1
    ImagemVideo = 2
End Enum
End Namespace
