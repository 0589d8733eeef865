''' <summary>
''' Every field is nullable, so each criterion can be left as Nothing independently of the others.
''' </summary>
Public Class FiltroMaterialTipoPrimarioRemocao
    Public CodMtp As Integer?
    Public CodMtpI As Integer?
    Public CodMtpF As Integer?
    Public Datahora As DateTime?
    Public DatahoraI As DateTime?
    Public DatahoraF As DateTime?
    Public Timestamp As Integer?
End Class
