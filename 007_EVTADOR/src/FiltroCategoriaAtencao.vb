'---------------------------------------------------------------
'--------------------Filtro Categoria Atencao-------------------
'---------------------------------------------------------------
Public Class FiltroCategoriaAtencao
    ''' <summary>
    ''' Each field except Nome is Nullable, so it can hold Nothing as well as a value.
    ''' </summary>
    Public Ativo As Nullable(Of Boolean)
    Public CodCA As Nullable(Of Integer)
    Public CodCAI As Nullable(Of Integer)
    Public CodCAF As Nullable(Of Integer)
    ''' <summary>
    ''' Being a String, Nome can also be Nothing.
    ''' </summary>
    Public Nome As String
    Public Ordem As Nullable(Of Integer)
    Public OrdemI As Nullable(Of Integer)
    Public OrdemF As Nullable(Of Integer)
    Public Timestamp As Nullable(Of Integer)
End Class
