' Holds one team row with its codes, name, status, type name, current event and the GPS
' identifiers of the team and its vehicle. CarregaList passes the filter and database, Producao by
' default, straight to DBGestaoEquipe.CarregaList.
Imports SAPHPBO.Enumeradores

Namespace SOSGestao
    Public Class BOGestaoEquipe
        Public Property CodEquipe As Integer?
        Public Property CodTipoEquipe As Integer?
        Public Property Nome As String
        Public Property Situacao As String
        Public Property TipoEquipe As String
        Public Property Evento As eEventos
        Public Property GPSID As String
        Public Property GPSIDVeiculo As String

        Public Shared Function CarregaList(filtro As FiltroGestaoEquipe, Optional database As eDatabases = eDatabases.Producao) As List(Of BOGestaoEquipe)
            Return DBGestaoEquipe.CarregaList(filtro, database)
        End Function
    End Class
End Namespace
