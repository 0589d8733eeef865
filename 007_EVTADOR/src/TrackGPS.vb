Imports System.Drawing.Drawing2D
Imports System.Xml.Serialization
Imports SAPHPBO

''' <summary>Este objeto representa o formato de ponto GPS que usamos, possui apenas Latitude e Longitude</summary>
Public Class PGPS

    ''' <summary>Latitude</summary>
    Public lat As Double
    ''' <summary>Longitude</summary>
    Public lng As Double

End Class

''' <summary>Informações sobre uma cor (no formato ARGB: Alpha, Red, Green, Blue)</summary>
Public Class CorInfo

    ''' <summary>Alpha (inteiro de byte, de 0 até 255, onde 0 é transparente e 255 é opaco)</summary>
    Public A As Integer
    ''' <summary>Vermelho (inteiro de byte, de 0 até 255)</summary>
    Public R As Integer
    ''' <summary>Verde (inteiro de byte, de 0 até 255)</summary>
    Public G As Integer
    ''' <summary>Azul (inteiro de byte, de 0 até 255)</summary>
    Public B As Integer

End Class

''' <summary>Informações sobre uma caneta</summary>
Public Class CanetaInfo

    ''' <summary>Cor da caneta</summary>
    Public cor As New CorInfo
    ''' <summary>Largura da Caneta em pontos</summary>
    Public largura As Integer
    ''' <summary>Estilo da Caneta</summary>
    Public estilo As DashStyle

End Class

''' <summary>Informações sobre um pincel</summary>
Public Class PincelInfo

    ''' <summary>Cor da broxa/textura</summary>
    Public cor As New CorInfo
    ''' <summary>Não farei esta broxa neste momento, nunca usei isso ainda</summary>
    Public broxa
    ''' <summary>Não farei esta broxa neste momento, nunca usei isso ainda</summary>
    Public textura

End Class
