Imports System.Data.SqlClient

''' <summary>
''' Holds only public fields; each Integer? field can be Nothing, apart from zero.
''' </summary>
Public Class FiltroFatoCausador
    Public CodFato As Integer?
    Public CodFatoI As Integer?
    Public CodFatoF As Integer?
    Public Nome As String
    Public Fluxo As Integer?
    Public CodTS As Integer?
    Public Gravidade As Integer?
    Public CodTipoTransporte As Integer?
    Public CodTipoTransporteI As Integer?
    Public CodTipoTransporteF As Integer?
    Public CodMotivoTransporte As Integer?
    Public CodMotivoTransporteI As Integer?
    Public CodMotivoTransporteF As Integer?
End Class
