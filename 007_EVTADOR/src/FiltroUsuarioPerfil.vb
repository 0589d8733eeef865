''' <summary>
''' Plain holder of four optional integer criteria, each Nothing until set.
''' </summary>
Public Class FiltroUsuarioPerfil
    Public CodUsuario As Nullable(Of Integer)
    Public CodUsuarioPerfil As Nullable(Of Integer)
    Public CodPerfil As Nullable(Of Integer)
    Public TipoDireito As Nullable(Of Integer)
End Class
