''' <summary>
''' Contract for a place on the map that says whether a GPS coordinate lies inside it, what kind of
''' place it is, and takes GPS info.
''' </summary>
Public Interface IGeo
    Function Dentro(ByVal ponto As BOGPSCoordenada) As Boolean
    ReadOnly Property EhHospital As Boolean
    ReadOnly Property EhBase As Boolean
    ReadOnly Property EhRegiao As Boolean

    ReadOnly Property Cod As System.Nullable(Of Integer)
    Property CodHospital As System.Nullable(Of Integer)

    ReadOnly Property GeoReferenciado As Boolean

    Sub SetInfoGPS(ByVal info As BOInfoGPS)
End Interface
