''' <summary>
''' Carries a set of optional codes, age values, GPS data and enum choices as public fields, with no
''' logic; every value-type field is Nullable, so "not set" stays distinct from zero.
''' </summary>
Public Class InfoDecisao

    Public CodTS As System.Nullable(Of Integer)
    Public CodCid10 As System.Nullable(Of Integer)
    Public CodBairro As System.Nullable(Of Integer)
    Public CodCidade As System.Nullable(Of Integer)
    Public CodEstado As System.Nullable(Of Integer)
    ''' <summary>
    ''' Age is held in two separate fields, and nothing here links IdadeMeses to IdadeAnos or limits
    ''' its range.
    ''' </summary>
    Public IdadeAnos As System.Nullable(Of Integer)
    Public IdadeMeses As System.Nullable(Of Integer)
    Public InfoGPS As BOInfoGPS
    Public LocalTipoSocorro As System.Nullable(Of eLocalTipoSocorro)
    Public LocalCid As System.Nullable(Of eLocalCID)
    Public Gravidade As System.Nullable(Of eGravidades)
    Public Motivo As System.Nullable(Of eMotivo)

End Class
