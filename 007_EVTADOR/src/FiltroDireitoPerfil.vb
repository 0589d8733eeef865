Imports System.Data.SqlClient

''' <summary>
''' CodUsuario and TipoDireito are single values only. The three Cod triples each start as Nothing.
''' </summary>
Public Class FiltroDireitoPerfil
    Public CodDireito As Integer?
    Public CodDireitoI As Integer?
    Public CodDireitoF As Integer?
    Public CodDp As Integer?
    Public CodDpI As Integer?
    Public CodDpF As Integer?

    Public CodPerfil As Integer?
    Public CodPerfilI As Integer?
    Public CodPerfilF As Integer?
    Public CodUsuario As Integer?
    Public TipoDireito As Integer?
End Class
