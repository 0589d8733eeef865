Public Class FiltroFechamentoConsumo
#Region "Declarações"
    Public CodFechamentoConsumo As Nullable(Of Integer)
    Public CodUsuarioChecagem As Nullable(Of Integer)
    Public CodJCP As Nullable(Of Integer)
    Public CodPaciente As Nullable(Of Integer)
    Public DataChecagem As Nullable(Of Date)
    Public DataChecagemI As Nullable(Of Date)
    Public DataChecagemF As Nullable(Of Date)
    Public Timestamp As Nullable(Of Integer)
#End Region
End Class
