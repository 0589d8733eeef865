''' <summary>
''' Holds optional criteria for decision/conduct records: an exact value and I/F lower and upper
''' bounds for each of three integer codes.
''' </summary>
Public Class FiltroDecisaoConduta
	Public CodConduta As System.Nullable (Of System.Int32)
	Public CodCondutaI As System.Nullable (Of System.Int32)
    Public CodCondutaF As System.Nullable(Of System.Int32)
    Public CodDc As System.Nullable (Of System.Int32)
	Public CodDcI As System.Nullable (Of System.Int32)
	Public CodDcF As System.Nullable (Of System.Int32)
	Public CodDecisao As System.Nullable (Of System.Int32)
	Public CodDecisaoI As System.Nullable (Of System.Int32)
	Public CodDecisaoF As System.Nullable (Of System.Int32)
End Class
