''' <summary>
''' Every field is nullable, so each criterion can be left as Nothing independently of the others.
''' </summary>
Public Class FiltroProtocoloProcedimentoRemocao
    Public CodProtocoloProcedimento As Integer?
    Public CodProtocoloProcedimentoI As Integer?
    Public CodProtocoloProcedimentoF As Integer?
    Public Datahora As DateTime?
    Public DatahoraI As DateTime?
    Public DatahoraF As DateTime?
    Public Timestamp As Integer?
End Class
