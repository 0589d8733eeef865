' Represents one map shape of a region: the CodRM key, the owning CodRegiao, a Tstamp and a
' BOInfoGPS geometry. It implements IGeo as a region (EhRegiao true, neither hospital nor base),
' so callers can test points with Dentro alongside other geographic objects. The Regiao property
' lazily loads and caches the owning BORegiao, reloading when CodRegiao changes, and
' SalvaMapasRegiao replaces all shapes of a region inside one transaction.
Imports TeldeRex

Public Class BORegiaoMapa
    Implements EVTADOR.IGeo

    ''' <summary>
    ''' Used as the Database of the BORegiao built by Regiao; CurrentDB reads and writes it.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    Public Property CurrentDB As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Protected Friend _CodRegiao As Nullable(Of Int32)
    Public Property CodRegiao As Nullable(Of Int32)
        Get
            Return _CodRegiao
        End Get
        Set(value As Nullable(Of Int32))
            _CodRegiao = value
        End Set
    End Property

    Protected Friend _refCodRegiao As EVTADOR.BORegiao
    Public ReadOnly Property Regiao As EVTADOR.BORegiao
        Get
            ' A reload happens when nothing is cached, when CodRegiao is unset, when the cached
            ' region has no code, or when the codes differ: with cached region 5 and CodRegiao now
            ' 7, region 7 is loaded into the same object. When the codes match, the cached object
            ' is returned without touching the database.
            Dim Carrega As Boolean = False

            If _refCodRegiao Is Nothing Then
                _refCodRegiao = New EVTADOR.BORegiao
                _refCodRegiao.Database = _DefaultDB
                Carrega = True
            End If

            If Not Carrega And Not _CodRegiao.HasValue Then Carrega = True

            If Not Carrega And Not _refCodRegiao.CodRegiao.HasValue Then Carrega = True

            If Not Carrega Then
                If _refCodRegiao.CodRegiao.Value <> _CodRegiao.Value Then Carrega = True
            End If

            If Carrega Then
                ' With no CodRegiao, an empty BORegiao replaces any cached one, so a cleared code
                ' never returns the previous region.
                If Not _CodRegiao.HasValue Then
                    _refCodRegiao = New EVTADOR.BORegiao
                    _refCodRegiao.Database = _DefaultDB
                Else
                    _refCodRegiao.Database = _DefaultDB
                    _refCodRegiao.Carrega(_CodRegiao.Value, Nothing)
                End If
            End If

            Return _refCodRegiao
        End Get
    End Property

    Protected Friend _CodRM As Nullable(Of Int32)
    Public Property CodRM As Nullable(Of Int32)
        Get
            Return _CodRM
        End Get
        Set(value As Nullable(Of Int32))
            _CodRM = value
        End Set
    End Property

    Protected Friend _Tstamp As Nullable(Of Int32)
    Public Property Tstamp As Nullable(Of Int32)
        Get
            Return _Tstamp
        End Get
        Set(value As Nullable(Of Int32))
            _Tstamp = value
        End Set
    End Property

    ''' <summary>
    ''' Set only through SetInfoGPS; GeoReferenciado, Dentro and Salva all read it.
    ''' </summary>
    Protected Friend _InfoGPS As BOInfoGPS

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
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The IGeo code of a map shape is its own CodRM, not the region's code.
    ''' </summary>
    Public ReadOnly Property Cod As Integer? Implements IGeo.Cod
        Get
            Return CodRM
        End Get
    End Property

    ''' <summary>
    ''' The getter always returns Nothing and the setter discards its value.
    ''' </summary>
    Public Property CodHospital As Integer? Implements IGeo.CodHospital
        Get
            Return Nothing
        End Get
        Set(value As Integer?)
        End Set
    End Property

    Public ReadOnly Property GeoReferenciado As Boolean Implements IGeo.GeoReferenciado
        Get
            ' True only when a geometry is present and it has a Marcador.
            Return _InfoGPS IsNot Nothing AndAlso _InfoGPS.Marcador IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property InfoGPS As BOInfoGPS
        Get
            Return _InfoGPS
        End Get
    End Property

    Sub SetInfoGPS(ByVal info As BOInfoGPS) Implements IGeo.SetInfoGPS
        _InfoGPS = info
    End Sub


    Protected Sub ZeraObjeto()
        _CodRM = Nothing
        _refCodRegiao = Nothing
        _CodRegiao = Nothing
        _InfoGPS = Nothing
        _Tstamp = Nothing
    End Sub

    Public Function Carrega(ByVal CodRM As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        ' The result is assigned to the function name, then the cache is dropped so the next
        ' Regiao read loads the region matching the CodRegiao just loaded.
        Carrega = DBRegiaoMapa.Carrega(Me, CodRM, Trans)
        _refCodRegiao = Nothing
    End Function


    Public Shared Function CarregaArray(ByVal Filtro As FiltroRegiaoMapa, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BORegiaoMapa()
        Return DBRegiaoMapa.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Requires CodRegiao and a geometry whose Valido is true; CodRM and Tstamp are not required
    ''' here.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)

        If _CodRegiao Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmRegioesMapasColCOD_REGIAO")))
        End If

        If _InfoGPS Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmRegioesMapasColINFO_GPS")))
        End If

        If _InfoGPS IsNot Nothing Then
            If Not _InfoGPS.Valido Then
                Throw New ApplicationException(ML.Valor("WGeorreferenciaInvalida"))
            End If
        End If


        DBRegiaoMapa.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If _CodRM Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabREGIOES_MAPASSingular").ToLower))
        If _Tstamp Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabREGIOES_MAPASSingular").ToLower))
        DBRegiaoMapa.Remove(Me, Trans)
    End Sub

    Public Function Dentro(ponto As BOGPSCoordenada) As Boolean Implements IGeo.Dentro
        ' Without a geometry, no point counts as inside.
        If InfoGPS IsNot Nothing Then Return InfoGPS.Dentro(ponto)
        Return False
    End Function

#Region " Cadastro - Regiões "

    ''' <summary>
    ''' Existing rows for CodRegiao are removed first, then one new BORegiaoMapa per entry is
    ''' validated and saved, all in one transaction on Producao. FinalizaTransacao gets True only
    ''' after every save succeeds; any exception, including a Salva validation error on one shape,
    ''' leads to FinalizaTransacao with False and is rethrown. An empty list removes the rows and
    ''' saves none.
    ''' </summary>
    Public Shared Sub SalvaMapasRegiao(CodRegiao As Int32, lista As List(Of BOInfoGPS))
        Dim trans As Object = Nothing

        Try
            trans = DBControl.CriaTransacao(eDatabases.Producao)
            DBRegiaoMapa.RemoveRegiao(CodRegiao, trans)

            For Each info As BOInfoGPS In lista
                Dim regiao As New BORegiaoMapa With {
                    .CodRegiao = CodRegiao
                }
                regiao.SetInfoGPS(info)
                regiao.Salva(trans)
            Next

            DBControl.FinalizaTransacao(trans, True)
        Catch ex As Exception
            DBControl.FinalizaTransacao(trans, False)
            Throw
        End Try
    End Sub

#End Region

End Class
