''' <summary>
''' MontaFiltros adds one WHERE condition for each field that has a value.
''' </summary>
Public Class FiltroRegiaoMapa
       Public CodRegiao As Integer?
       Public CodRM As Integer?
	Public Timestamp As Integer?
End Class
