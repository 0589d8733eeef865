Namespace Enumeradores
''' <summary>
''' Same numbers as eImagemVideo's Imagem and ImagemVideo, but with no zero member.
''' </summary>
Public Enum eTipoMidia As Integer
    Imagem = 1
    ImagemVideo = 2
End Enum
End Namespace
