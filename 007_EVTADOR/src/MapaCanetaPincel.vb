' Holds a Pen and SolidBrush pair and converts it to and from nine semicolon-separated numbers:
' the pen's A, R, G, B and width, then the brush's A, R, G, B. ToString writes the same order the
' text constructor reads, so its output can be parsed back. A shared helper copies a cached pair,
' chosen by parameter, onto a BOInfoGPS.
Imports System.Drawing

Public Class MapaCanetaPincel
    Public Caneta As System.Drawing.Pen
    Public Pincel As System.Drawing.SolidBrush
    Public Sub New(ByVal caneta As Pen, ByVal pincel As SolidBrush)
        Me.Caneta = caneta
        Me.Pincel = pincel
    End Sub
    Public Sub New(ByVal texto As String)
        Try
            Dim ValoresDecimais() As String = texto.Split(";"c)
            ' Example: "255;0;0;255;2;128;0;255;0" gives an opaque blue pen 2 wide and a
            ' half-transparent green brush.
            If ValoresDecimais.Length <> 9 Then
                Throw New ApplicationException("São esperados nove números separados por ponto e vírgula!")
            End If
            Me.Caneta = New Pen(Color.FromArgb(CInt(ValoresDecimais(0)), CInt(ValoresDecimais(1)), CInt(ValoresDecimais(2)), CInt(ValoresDecimais(3))), CSng(ValoresDecimais(4)))
            Me.Pincel = New SolidBrush(Color.FromArgb(CInt(ValoresDecimais(5)), CInt(ValoresDecimais(6)), CInt(ValoresDecimais(7)), CInt(ValoresDecimais(8))))
        Catch ex As Exception
            Throw New ApplicationException("Formato de caneta e pincel inválido!", ex)
        End Try
    End Sub
    Public Overrides Function ToString() As String
        Return String.Format("{0};{1};{2};{3};{4};{5};{6};{7};{8}", Me.Caneta.Color.A.ToString(), Me.Caneta.Color.R.ToString(), Me.Caneta.Color.G.ToString(), Me.Caneta.Color.B.ToString(), Me.Caneta.Width.ToString(), Me.Pincel.Color.A.ToString(), Me.Pincel.Color.R.ToString(), Me.Pincel.Color.G.ToString(), Me.Pincel.Color.B.ToString())
    End Function
    Public Shared Function AtualizaInfoGPSParametro(ByVal info As BOInfoGPS, ByVal parametro As eParametros) As BOInfoGPS
        Dim Visual As MapaCanetaPincel
        ' Mapa
        Visual = BOParametro.CacheValorMapaCanetaPincel(parametro, Nothing)
        ' The passed object is changed in place and that same instance is returned.
        info.caneta = Visual.Caneta
        info.pincel = Visual.Pincel
        Return info
    End Function
End Class
