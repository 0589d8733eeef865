Imports System.Data.SqlClient

''' <summary>
''' This filter holds only code triples and no Strings. CodCid10 and CodTs use the same names as in
''' FiltroDecisao.
''' </summary>
Public Class FiltroEspecialidadeSocorro
    Public CodCid10 As Integer?
    Public CodCid10I As Integer?
    Public CodCid10F As Integer?
    Public CodEspSocorro As Integer?
    Public CodEspSocorroI As Integer?
    Public CodEspSocorroF As Integer?
    Public CodEspecialidade As Integer?
    Public CodEspecialidadeI As Integer?
    Public CodEspecialidadeF As Integer?
    Public CodTs As Integer?
    Public CodTsI As Integer?
    Public CodTsF As Integer?
End Class
