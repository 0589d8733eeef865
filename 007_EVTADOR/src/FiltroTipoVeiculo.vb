''' <summary>
''' Each field is an optional criterion; a field left as Nothing sets no condition.
''' </summary>
Public Class FiltroTipoVeiculo
    Public CodTipoVeiculo As Nullable(Of Integer)

    ''' <summary>
    ''' CodTVTEI and CodTVTEF are separate optional criteria from CodTipoVeiculo.
    ''' </summary>
    Public CodTVTEI As Nullable(Of Integer)
    Public CodTVTEF As Nullable(Of Integer)

    Public Nome As String
End Class
