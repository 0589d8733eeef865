''' <summary>
''' Holds optional criteria for conduct/rescue-type records: exact values and I/F lower and upper
''' bounds for three integer codes, plus an Ativo flag.
''' </summary>
Public Class FiltroCondutaTipoSocorro
	Public CodConduta As System.Nullable (Of System.Int32)
	Public CodCondutaI As System.Nullable (Of System.Int32)
    Public CodCondutaF As System.Nullable(Of System.Int32)
    Public CodCts As System.Nullable (Of System.Int32)
	Public CodCtsI As System.Nullable (Of System.Int32)
	Public CodCtsF As System.Nullable (Of System.Int32)
	Public CodTs As System.Nullable (Of System.Int32)
	Public CodTsI As System.Nullable (Of System.Int32)
    Public CodTsF As System.Nullable(Of System.Int32)
    Public Ativo As System.Nullable (Of System.Boolean)
End Class
