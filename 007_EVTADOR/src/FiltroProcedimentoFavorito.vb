''' <summary>
''' Search filter for BOProcedimentoFavorito.CarregaArray.
''' </summary>
Public Class FiltroProcedimentoFavorito
    ''' <summary>
    ''' Each field starts as Nothing, which stays distinct from 0, so a caller sets only the ones it
    ''' needs.
    ''' </summary>
    Public CodProcedimentoFavorito As Integer?
    Public CodProcedimentoFavoritoI As Integer?
    Public CodProcedimentoFavoritoF As Integer?
    Public CodProtocoloProcedimento As Integer?
    Public CodProtocoloProcedimentoI As Integer?
    Public CodProtocoloProcedimentoF As Integer?
    Public CodUsuario As Integer?
    Public CodUsuarioI As Integer?
    Public CodUsuarioF As Integer?
    ''' <summary>
    ''' Three states: Nothing, True or False.
    ''' </summary>
    Public Favorito As Boolean?
End Class
