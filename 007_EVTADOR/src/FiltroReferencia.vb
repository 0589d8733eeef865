''' <summary>
''' Holds optional location and reference criteria as public fields with no logic, each Nothing
''' until set.
''' </summary>
Public Class FiltroReferencia
    Public CodPais As Nullable(Of Integer)
    Public CodEstado As Nullable(Of Integer)
    Public CodCidade As Nullable(Of Integer)
    Public CodBairro As Nullable(Of Integer)
    Public CodReferencia As Nullable(Of Integer)


    Public Endereco As String
    Public Nome As String
    Public Numeral As String

    ''' <summary>
    ''' Integer timestamp, the same type as the Timestamp field that FiltroAndamento receives from
    ''' maxTS.
    ''' </summary>
    Public Timestamp As Nullable(Of Integer)

    Public InfoGPS As Nullable(Of Boolean)

    Public Ativo As Nullable(Of Boolean)
End Class
