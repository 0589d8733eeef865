Public Class FiltroTipoVeiculoTipoEquipe
    Public CodTipoVeiculo As Nullable(Of Integer)
    Public CodTipoVeiculoI As Nullable(Of Integer)
    Public CodTipoVeiculoF As Nullable(Of Integer)

    Public CodTipoVeiculoTipoEquipe As Nullable(Of Integer)
    Public CodTipoVeiculoTipoEquipeI As Nullable(Of Integer)
    Public CodTipoVeiculoTipoEquipeF As Nullable(Of Integer)

    Public CodTipoEquipe As Nullable(Of Integer)
    Public CodTipoEquipeI As Nullable(Of Integer)
    Public CodTipoEquipeF As Nullable(Of Integer)
End Class
