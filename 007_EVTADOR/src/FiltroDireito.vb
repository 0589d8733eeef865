Imports System.Data.SqlClient

''' <summary>
''' Holds only public fields; each Integer? field can be Nothing, apart from zero.
''' </summary>
Public Class FiltroDireito
    Public CodDireito As Integer?
    Public CodDireitoI As Integer?
    Public CodDireitoF As Integer?
    Public Nome As String
    Public TipoDireito As Integer?
End Class
