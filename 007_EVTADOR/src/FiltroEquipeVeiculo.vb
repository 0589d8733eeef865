Imports System.Data.SqlClient

Public Class FiltroEquipeVeiculo
    Public CodEquipe As Integer?
    Public CodEquipeI As Integer?
    Public CodEquipeF As Integer?
    Public CodEv As Integer?
    Public CodEvI As Integer?
    Public CodEvF As Integer?
    Public CodUsuario As Integer?
    Public CodUsuarioI As Integer?
    Public CodUsuarioF As Integer?
    Public CodVeiculo As Integer?
    Public CodVeiculoI As Integer?
    Public CodVeiculoF As Integer?
    Public Datahora As Date?
    Public DatahoraI As Date?
    Public DatahoraF As Date?
    ''' <summary>
    ''' There is no DatahoraFim field. DatahoraFimNula is a nullable Boolean, and the Datahora
    ''' triple is the only date criterion here.
    ''' </summary>
    Public DatahoraFimNula As Nullable(Of Boolean)
End Class
