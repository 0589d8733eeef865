Public Class FiltroMaterialConsumo
#Region "Declarações"
    Public CodMc As Nullable(Of Integer)
    Public CodMt As Nullable(Of Integer)
    Public CodUm As Nullable(Of Integer)
    Public Quantidade As Nullable(Of Decimal)
    Public QuantidadeI As Nullable(Of Decimal)
    Public QuantidadeF As Nullable(Of Decimal)
    Public CodUsuario As Nullable(Of Integer)
    Public CodEquipe As Nullable(Of Integer)
    Public CodFabricante As Nullable(Of Integer)
    Public CodPrescricao As Nullable(Of Integer)
    Public CodPrescricaoProcedimento As Nullable(Of Integer)
    Public CodPaciente As Nullable(Of Integer)
    ''' <summary>
    ''' Lote and Uid are Strings, and Nothing is their unset state.
    ''' </summary>
    Public Lote As String
    ''' <summary>
    ''' DataValidade and DatahoraRegistro form separate Date groups, so one can be set while the
    ''' other stays Nothing.
    ''' </summary>
    Public DataValidade As Nullable(Of Date)
    Public DataValidadeI As Nullable(Of Date)
    Public DataValidadeF As Nullable(Of Date)
    Public DatahoraRegistro As Nullable(Of Date)
    Public DatahoraRegistroI As Nullable(Of Date)
    Public DatahoraRegistroF As Nullable(Of Date)
    ''' <summary>
    ''' NaoUtilizado is three-state: Nothing, True or False.
    ''' </summary>
    Public NaoUtilizado As Nullable(Of Boolean)
    Public Timestamp As Nullable(Of Integer)
    Public Uid As String
#End Region
End Class
