Public Class FiltroUsuarioLogado

    Public CodUsuarioLogado As Nullable(Of Integer)
    Public CodUsuarioLogadoI As Nullable(Of Integer)
    Public CodUsuarioLogadoF As Nullable(Of Integer)

    Public CodUsuario As Nullable(Of Integer)
    Public CodUsuarioI As Nullable(Of Integer)
    Public CodUsuarioF As Nullable(Of Integer)

    Public Datahora As Nullable(Of Date)
    Public DatahoraI As Nullable(Of Date)
    Public DatahoraF As Nullable(Of Date)

    Public Timestamp As Nullable(Of Integer)

End Class
