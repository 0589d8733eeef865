Imports System.IO
Imports System.Xml.Serialization
Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' XML form of BOInfoGPS. Pen and Brush are stored as CanetaInfo and PincelInfo, and public fields
''' let XmlSerializer write them.
''' </summary>
<Serializable>
Public Class PontosGPS
    Public raio As Integer
    Public pontos As List(Of PGPS)
    Public marcador As PGPS
    Public caneta As CanetaInfo
    Public pincel As PincelInfo

    Public Sub New()
        pontos = New List(Of PGPS)
    End Sub

    Public Function ToInfoGPS() As EVTADOR.BOInfoGPS

        Dim oInfoGPS As EVTADOR.BOInfoGPS
        oInfoGPS = New EVTADOR.BOInfoGPS

        oInfoGPS.raio = Me.raio

        oInfoGPS.pontos = New List(Of EVTADOR.BOGPSCoordenada)
        Dim oGps As EVTADOR.BOGPSCoordenada
        For Each p As PGPS In Me.pontos
            oGps = New EVTADOR.BOGPSCoordenada With {.GpsLat = p.lat, .GpsLong = p.lng}
            oInfoGPS.pontos.Add(oGps)
        Next

        If Not Me.marcador Is Nothing Then
            oGps = New EVTADOR.BOGPSCoordenada With {.GpsLat = Me.marcador.lat, .GpsLong = Me.marcador.lng}
            oInfoGPS.Marcador = oGps
        ElseIf oInfoGPS.pontos.Count > 0 Then
            ' With no saved marker, the first point becomes the marker; with no points either,
            ' there is no marker.
            oInfoGPS.Marcador = oInfoGPS.pontos(0)
        End If

        If Not Me.caneta Is Nothing Then
            ' The pen keeps the stored alpha, as CanetaInfo stores it.
            Dim c As Color = Color.FromArgb(Me.caneta.cor.A, Me.caneta.cor.R, Me.caneta.cor.G, Me.caneta.cor.B)
            Dim o As Pen
            o = New System.Drawing.Pen(c, Me.caneta.largura)
            o.DashStyle = Me.caneta.estilo
            oInfoGPS.caneta = o
        End If

        If Not Me.pincel Is Nothing Then

            Dim o As SolidBrush
            ' The brush keeps the stored alpha, so fills can be translucent.
            o = New SolidBrush(Color.FromArgb(Me.pincel.cor.A, Me.pincel.cor.R, Me.pincel.cor.G, Me.pincel.cor.B))
            oInfoGPS.pincel = o
        End If

        Return oInfoGPS
    End Function


End Class

Public Class BOInfoGPS
    Implements IGeo

    ''' <summary>
    ''' Roughly the metres in one degree of latitude; 500 m / 110574.61 ≈ 0.00452°.
    ''' </summary>
    Public Const METERTOCOORDINATESFACTOR As Double = 110574.61

#Region "Info500m"
    '''<what>Raio em metros</what>
    Public raio As Int32
    Public pontos As New List(Of BOGPSCoordenada)

    Private _marcador As BOGPSCoordenada
    ''' <summary>
    ''' Falls back to the first point when no marker is set; setting Nothing restores that fallback.
    ''' </summary>
    Public Property Marcador As BOGPSCoordenada
        Get
            If _marcador IsNot Nothing Then
                Return Me._marcador
            ElseIf pontos.Count > 0 Then
                Return pontos(0)
            Else
                Return Nothing
            End If
        End Get
        Set(value As BOGPSCoordenada)
            _marcador = value
        End Set
    End Property

    Public caneta As Pen
    Public pincel As Brush
    ''' <summary>
    ''' Determina se as informações de ponto+raio ou polígono são válidos
    ''' </summary>
    ''' <returns>Retorna verdadeiro se o local possuir marcador+raio ou se possuir 3 ou mais pontos</returns>
    Public ReadOnly Property Valido As Boolean
        Get
            ' Because Marcador falls back to the first point, a single point with raio > 0 is
            ' already valid.
            Dim bCirculo = Me.Marcador IsNot Nothing And Me.raio > 0
            Dim bPoligono = Me.pontos.Count > 2
            Return bCirculo Or bPoligono
        End Get
    End Property

#End Region

#Region "IGeo"
    Public ReadOnly Property EhHospital As Boolean Implements IGeo.EhHospital
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property EhBase As Boolean Implements IGeo.EhBase
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property EhRegiao As Boolean Implements IGeo.EhRegiao
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property Cod As Integer? Implements IGeo.Cod
        Get
            Return -1
        End Get
    End Property

    Public Property CodHospital As Integer? Implements IGeo.CodHospital
        Get
            Return Nothing
        End Get
        Set(value As Integer?)

        End Set
    End Property

    Public ReadOnly Property GeoReferenciado As Boolean Implements IGeo.GeoReferenciado
        Get
            ' True when there is an explicit marker or at least one point.
            Return (pontos IsNot Nothing AndAlso pontos.Count > 0) Or Marcador IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property InfoGPS As BOInfoGPS
        Get
            Return Me
        End Get
    End Property
#End Region

#Region "FUNÇÔES"

    ReadOnly Property ToBOGPSCoordenadas As List(Of BOGPSCoordenada)
        Get
            ' Returns new coordinate objects, so callers can change them without touching pontos.
            Return pontos.ConvertAll(Of BOGPSCoordenada)(Function(p As BOGPSCoordenada) New BOGPSCoordenada(p.GpsLat, p.GpsLong))
        End Get
    End Property

    ReadOnly Property RaioCoord As Double
        Get
            ' Radius in degrees; for example 500 m gives about 0.00452.
            Return raio / METERTOCOORDINATESFACTOR
        End Get
    End Property

    ''' <summary>
    ''' The point list, pen and brush are shared with info, not copied. _marcador is copied instead
    ''' of Marcador so the first-point fallback stays live.
    ''' </summary>
    Public Sub SetInfoGPS(info As BOInfoGPS) Implements IGeo.SetInfoGPS
        raio = info.raio
        pontos = info.pontos
        _marcador = info._marcador
        caneta = info.caneta
        pincel = info.pincel
    End Sub

    Private Shared Function ToPontosGPS(infoGPS As BOInfoGPS) As PontosGPS
        Dim pontosGPS As New PontosGPS
        pontosGPS.raio = infoGPS.raio
        For Each p As BOGPSCoordenada In infoGPS.pontos
            pontosGPS.pontos.Add(New PGPS() With {.lat = p.GpsLat, .lng = p.GpsLong})
        Next
        ' The resolved marker is written, including the first-point fallback. With neither
        ' marker nor points, Marcador is Nothing and no marker is written.
        If infoGPS.Marcador IsNot Nothing Then
            pontosGPS.marcador = New PGPS() With {.lat = infoGPS.Marcador.GpsLat, .lng = infoGPS.Marcador.GpsLong}
        End If
        If Not infoGPS.caneta Is Nothing Then
            Dim c As New CanetaInfo
            c.cor.A = infoGPS.caneta.Color.A
            c.cor.R = infoGPS.caneta.Color.R
            c.cor.G = infoGPS.caneta.Color.G
            c.cor.B = infoGPS.caneta.Color.B
            ' CInt rounds the pen width to a whole number, so 2.5 becomes 2.
            c.largura = CInt(infoGPS.caneta.Width)
            c.estilo = infoGPS.caneta.DashStyle
            pontosGPS.caneta = c
        End If

        If Not infoGPS.pincel Is Nothing Then
            Dim p As New PincelInfo
            ' The brush must be a SolidBrush; any other Brush type makes DirectCast throw
            ' InvalidCastException.
            p.cor.A = DirectCast(infoGPS.pincel, SolidBrush).Color.A
            p.cor.R = DirectCast(infoGPS.pincel, SolidBrush).Color.R
            p.cor.G = DirectCast(infoGPS.pincel, SolidBrush).Color.G
            p.cor.B = DirectCast(infoGPS.pincel, SolidBrush).Color.B
            pontosGPS.pincel = p
        End If
        Return pontosGPS
    End Function

    Public Shared Function Serialize(infoGPS As BOInfoGPS) As String
        Dim tostr As System.IO.StringWriter
        Dim serializer As System.Xml.Serialization.XmlSerializer
        Dim pontosGPS As PontosGPS = BOInfoGPS.ToPontosGPS(infoGPS)
        tostr = New System.IO.StringWriter
        serializer = New System.Xml.Serialization.XmlSerializer(pontosGPS.GetType)
        serializer.Serialize(tostr, pontosGPS)
        Dim res As String = tostr.ToString()
        tostr.Close()
        Return res
    End Function

    ''' <summary>
    ''' Malformed XML makes XmlSerializer throw InvalidOperationException. Pen alpha survives a
    ''' round trip.
    ''' </summary>
    Public Shared Function Deserialize(ByVal sInfoGPS As String) As BOInfoGPS
        Dim pontosGPS As New PontosGPS
        Dim serializer As New XmlSerializer(pontosGPS.GetType)
        Dim s As New StringReader(sInfoGPS)

        Dim infoGPS As BOInfoGPS
        pontosGPS = DirectCast(serializer.Deserialize(s), PontosGPS)
        s.Close()
        infoGPS = pontosGPS.ToInfoGPS

        Return infoGPS
    End Function

    ''' <summary>
    ''' Even-odd ray casting with longitude as x and latitude as y. Each edge that crosses to the
    ''' left of the point flips the result. j starts at the last vertex, so the closing edge is
    ''' tested too.
    ''' </summary>
    Private Function DentroPoligono(ponto As BOGPSCoordenada) As Boolean
        Dim count As Integer = pontos.Count
        Dim j As Integer = 0
        Dim oddNodes As Boolean = False
        Dim i As Integer = 0
        j = count - 1
        While i < count
            ' An edge counts only if it straddles the point's latitude; this also keeps the
            ' division below from dividing by zero, because AndAlso skips it when both latitudes
            ' are on the same side.
            If ((pontos(i).GpsLat > ponto.GpsLat) <> (pontos(j).GpsLat > ponto.GpsLat)) AndAlso
                (ponto.GpsLong < (pontos(j).GpsLong - pontos(i).GpsLong) * (ponto.GpsLat - pontos(i).GpsLat) / (pontos(j).GpsLat - pontos(i).GpsLat) + pontos(i).GpsLong) Then
                oddNodes = Not oddNodes
            End If
            j = i
            i += 1
        End While
        Return oddNodes
    End Function

    ''' <summary>
    ''' The edge is inclusive: a point exactly raio metres away is inside.
    ''' </summary>
    Private Function DentroCirculo(ponto As BOGPSCoordenada) As Boolean
        Return DistanciaEntreDoisPontosEmMetros(ponto, Marcador) <= raio
    End Function

    Public Function Dentro(ponto As BOGPSCoordenada) As Boolean Implements IGeo.Dentro
        ' With neither marker nor points, Marcador is Nothing and the result is False.
        If Marcador IsNot Nothing Then
            ' Anything farther than 2000 m from the marker is rejected before the shape test, so
            ' polygon parts beyond 2 km from the marker never count as inside.
            If DistanciaEntreDoisPontosEmMetros(Marcador, ponto) > 2000 Then
                Return False
            ElseIf pontos.Count > 2 Then
                Return DentroPoligono(ponto)
            Else
                Return DentroCirculo(ponto)
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Minimum over every edge, including the closing edge from the last vertex to the first.
    ''' </summary>
    Private Function DistanciaDeUmPontoPoligono(ponto As BOGPSCoordenada) As Double
        Dim count As Integer = pontos.Count
        Dim j As Integer = 0
        Dim i As Integer = 0
        j = count - 1
        Dim minDist As Object = Double.MaxValue
        While i < count
            Dim oReta As Reta = New Reta(pontos(i), pontos(j))
            Dim dist As Double = oReta.DistanciaPontoSegmento(ponto)
            If dist < minDist Then
                minDist = dist
            End If
            j = i
            i += 1
        End While
        Return minDist * METERTOCOORDINATESFACTOR
    End Function

    Private Function DistanciaDeUmPontoCirculo(ponto As BOGPSCoordenada) As Double
        Return DistanciaEntreDoisPontosEmMetros(Marcador, ponto)
    End Function

    ''' <summary>
    ''' <para>Calcula a distância entre um ponto qualquer e uma região deste local.</para>
    ''' <para>Caso o ponto <paramref name="ponto">informado</paramref> esteja dentro da região deste local (<see cref="Dentro">conforme visto aqui</see>), então o valor retornado é ZERO.</para>
    ''' <para>Caso seja um local caracterizado por um ponto e raio, a distância é em relação ao CENTRO do ponto de referência do local.</para>
    ''' <para>Caso seja um local caracterizado por um polígono, a distância é em relação a ARESTA mais próxima.</para>
    ''' </summary>
    ''' <param name="ponto">Ponto pelo qual se deseja calcular a distância deste local</param>
    ''' <returns>A distância em METROS do local descritivo ao ponto informado</returns>
    ''' <remarks>Este método deve ser usado com cautela quando utilizado em uma iteração em uma listagem de vários locais utilizando a distância entre o ponto e o centróide dos POLÍGONOS.</remarks>
    Public Function DistanciaDeUmPonto(ponto As BOGPSCoordenada) As Double
        ' Zero when inside; the 3-point rule picks polygon or circle, as in Dentro.
        If Dentro(ponto) Then
            Return 0
        ElseIf pontos.Count > 2 Then
            Return DistanciaDeUmPontoPoligono(ponto)
        Else
            Return DistanciaDeUmPontoCirculo(ponto)
        End If
    End Function

    Public Shared Function DistanciaEntreDoisPontosEmMetros(gps1 As BOGPSCoordenada, gps2 As BOGPSCoordenada) As Double
        Return CalculaDistanciaKm(CDec(gps1.GpsLat), CDec(gps1.GpsLong), CDec(gps2.GpsLat), CDec(gps2.GpsLong)) * 1000
    End Function

    ''' <summary>
    ''' 180 gives π.
    ''' </summary>
    Public Shared Function Radians(ByVal x As Decimal) As Decimal
        Return CDec(CDbl(x) * Math.PI / 180)
    End Function

    ''' <summary>
    ''' Haversine formula with an Earth radius of 6371 km; 0.01° of latitude gives about 1.112 km.
    ''' Differences are Decimal, and trigonometry is done in Double.
    ''' </summary>
    Public Shared Function CalculaDistanciaKm(ByVal Lat1 As Decimal, ByVal Lon1 As Decimal, ByVal Lat2 As Decimal, ByVal Lon2 As Decimal) As Decimal
        Dim dLon As Decimal = Radians(Lon2 - Lon1)
        Dim dLat As Decimal = Radians(Lat2 - Lat1)
        Dim a As Decimal = CDec(Math.Sin(CDbl(dLat / 2)) * Math.Sin(CDbl(dLat / 2)) +
                                Math.Cos(CDbl(Radians(Lat1))) * Math.Cos(CDbl(Radians(Lat2))) *
                                (Math.Sin(CDbl(dLon / 2)) * Math.Sin(CDbl(dLon / 2))))
        Return CDec(2 * Math.Atan2(Math.Sqrt(CDbl(a)), Math.Sqrt(CDbl(1 - a)))) * 6371
    End Function

    ''' <summary>
    ''' Line through two points, with longitude as x and latitude as y, in the form A·x + B·y + C =
    ''' 0. Both points satisfy it; for example x1·A + y1·B + C cancels to 0.
    ''' </summary>
    Class Reta
        Public ponto1 As BOGPSCoordenada
        Public ponto2 As BOGPSCoordenada
        Public A As Double
        Public B As Double
        Public C As Double
        Public CoefAng As Double
        Public CoefLin As Double
        Public APerp As Double
        Public BPerp As Double
        Public CPerp As Double
        Public CoefAngPerp As Double
        Public Sub New()
        End Sub
        Public Sub New(ponto1 As BOGPSCoordenada, ponto2 As BOGPSCoordenada)
            Me.ponto1 = ponto1
            Me.ponto2 = ponto2
            A = ponto1.GpsLat - ponto2.GpsLat
            B = ponto2.GpsLong - ponto1.GpsLong
            C = ponto1.GpsLong * ponto2.GpsLat - ponto2.GpsLong * ponto1.GpsLat
            If ponto2.GpsLong - ponto1.GpsLong = 0 Then
                ' A vertical edge gets an infinite slope; its perpendicular slope then becomes -0.
                CoefAng = Double.PositiveInfinity
            Else
                CoefAng = (ponto2.GpsLat - ponto1.GpsLat) / (ponto2.GpsLong - ponto1.GpsLong)
            End If
            CoefLin = ponto1.GpsLat - CoefAng * ponto1.GpsLong
            ' Perpendicular slope is -1/CoefAng, so a horizontal edge (slope 0) gives -Infinity.
            CoefAngPerp = CoefAng ^ -1 * -1
        End Sub

        ''' <summary>
        ''' Finds the foot (Cx, Cy) of the perpendicular from the point to the line. Inside the
        ''' edge's bounding box it returns the line distance in coordinate units; otherwise the
        ''' haversine distance to the nearer endpoint, converted to coordinate units.
        ''' </summary>
        Public Function DistanciaPontoSegmento(ponto As BOGPSCoordenada) As Double
            ' t is the foot's position along the edge, 0 at ponto1 and 1 at ponto2. Taken from
            ' ponto1, the foot of a horizontal or vertical edge keeps that edge's exact coordinate.
            Dim t As Double = ((ponto.GpsLong - ponto1.GpsLong) * B - (ponto.GpsLat - ponto1.GpsLat) * A) / (A ^ 2 + B ^ 2)
            Dim Cx As Double = ponto1.GpsLong + B * t
            Dim Cy As Double = ponto1.GpsLat - A * t

            ' The comparisons are inclusive, so horizontal and vertical edges can pass them.
            If Cx >= Math.Min(ponto1.GpsLong, ponto2.GpsLong) And Cx <= Math.Max(ponto1.GpsLong, ponto2.GpsLong) And
               Cy >= Math.Min(ponto1.GpsLat, ponto2.GpsLat) And Cy <= Math.Max(ponto1.GpsLat, ponto2.GpsLat) Then
                Return DistanciaPontoReta(ponto)
            Else
                Return Math.Min(DistanciaEntreDoisPontosEmMetros(ponto, ponto1), DistanciaEntreDoisPontosEmMetros(ponto, ponto2)) / METERTOCOORDINATESFACTOR
            End If
        End Function

        Private Function DistanciaPontoReta(ponto As BOGPSCoordenada) As Double
            ' Standard point-to-line distance |A·x + B·y + C| / √(A² + B²), in degrees.
            Return Math.Abs(A * ponto.GpsLong + B * ponto.GpsLat + C) / (Math.Sqrt(A ^ 2 + B ^ 2))
        End Function
    End Class
#End Region

End Class
