''' <summary>
''' Holds one row that links a vehicle code to a GPS identifier over an optional date range, and
''' delegates every database operation to DBGPSIDVeiculo together with an optional transaction
''' object. The instance loaders Carrega, CarregaAK1 and CarregaAK2 fill this object by surrogate
''' key, GPS identifier or vehicle code. The shared loaders return lists, arrays or a DataTable,
''' either from a filter or from a vehicle code plus dates. GPSId is limited to 30 characters here,
''' and Remove checks the vehicle code and Tstamp before the delete is forwarded.
''' </summary>
Public Class BOGPSIDVeiculo
	''' <summary>
	''' Database selector behind CurrentDB; every new instance starts on eDatabases.Producao.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
	Protected Friend _CodGpsIdVeiculo As Integer?
	Protected Friend _CodVeiculo As Integer?
	Protected Friend _Tstamp As Integer?
	Protected Friend _GPSId As String
    Protected Friend _DataInicio As DateTime?
    Protected Friend _DataFim As DateTime?
    Public Property CurrentDB As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Public Property CodGpsIdVeiculo As Integer?
        Get
            Return _CodGpsIdVeiculo
        End Get
        Set(ByVal value As Integer?)
            _CodGpsIdVeiculo = value
        End Set
    End Property

    Public Property CodVeiculo As Integer?
        Get
            Return _CodVeiculo
        End Get
        Set(ByVal value As Integer?)
            _CodVeiculo = value
        End Set
    End Property

    Public Property Tstamp As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As Integer?)
            _Tstamp = value
        End Set
    End Property

    Public Property GPSId As String
        Get
            Return _GPSId
        End Get
        Set(ByVal value As String)
            ' Values longer than 30 characters are refused, not shortened. For example, a
            ' 31-character identifier throws an ApplicationException built from the localized
            ' format text with the label, the limit "30" and the value, and _GPSId stays as it
            ' was.
            If value.Length > 30 Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmEquipesColGPS"), "30", value))
            End If
            _GPSId = value
        End Set
    End Property

    Public Property DataInicio As DateTime?
        Get
            Return _DataInicio
        End Get
        Set(ByVal value As DateTime?)
            _DataInicio = value
        End Set
    End Property

    Public Property DataFim As DateTime?
        Get
            Return _DataFim
        End Get
        Set(ByVal value As DateTime?)
            _DataFim = value
        End Set
    End Property

    ''' <summary>
    ''' Clears every field except the database choice. GPSId ends as an empty string, not Nothing,
    ''' so its Length is 0 after a reset.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _DataInicio = Nothing
        _DataFim = Nothing
        _CodVeiculo = Nothing
        _Tstamp = Nothing
        _CodGpsIdVeiculo = Nothing
        _GPSId = String.Empty
    End Sub
    ''' <summary>
    ''' Fills this instance from the row with the given surrogate key and returns the DB layer's
    ''' Boolean result.
    ''' </summary>
    Public Function Carrega(ByVal CodGpsIdVeiculo As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBGPSIDVeiculo.Carrega(Me, CodGpsIdVeiculo, Trans)
    End Function

    ''' <summary>
    ''' Fills this instance by GPS identifier through DBGPSIDVeiculo.CarregaAK1.
    ''' </summary>
    Public Function CarregaAK1(ByVal GPSID As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBGPSIDVeiculo.CarregaAK1(Me, GPSID, Trans)
    End Function

    ''' <summary>
    ''' Fills this instance by vehicle code through DBGPSIDVeiculo.CarregaAK2.
    ''' </summary>
    Public Function CarregaAK2(ByVal CodVeiculo As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBGPSIDVeiculo.CarregaAK2(Me, CodVeiculo, Trans)
    End Function

    ''' <summary>
    ''' Forwards to the exception-list loader with Nothing as the exception list; the record limit
    ''' defaults to 0 when omitted.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroGPSIDVeiculo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBGPSIDVeiculo.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroGPSIDVeiculo, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBGPSIDVeiculo.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroGPSIDVeiculo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOGPSIDVeiculo()
        Return DBGPSIDVeiculo.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Selects by vehicle code and optional start and end dates, each of which may be Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal CodVeiculo As Integer, ByVal dtInicio As DateTime?, ByVal dtFim As DateTime?, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOGPSIDVeiculo()
        Return DBGPSIDVeiculo.CarregaArray(CodVeiculo, dtInicio, dtFim, nMaxReg, Trans)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroGPSIDVeiculo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBGPSIDVeiculo.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

    Public Shared Function CarregaLista(ByVal CodVeiculo As Integer, ByVal dtInicio As DateTime?, ByVal dtFim As DateTime?, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As List(Of BOGPSIDVeiculo)
        ' Builds a new List and appends the array returned by the date-window CarregaArray with
        ' AddRange, so the list keeps the array's order.
        Dim RetVal As New List(Of BOGPSIDVeiculo)
        RetVal.AddRange(CarregaArray(CodVeiculo, dtInicio, dtFim, nMaxReg, Trans))
        Return RetVal
    End Function

    ''' <summary>
    ''' No validation happens here; DBGPSIDVeiculo.Salva decides whether to insert or update.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        DBGPSIDVeiculo.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Both the vehicle code and Tstamp must be set. Either check failing raises an
        ' ApplicationException formatted with "GPS_ID_VEICULOS", and DBGPSIDVeiculo.Remove is then
        ' never called.
        If _CodVeiculo Is Nothing Then
            Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), "GPS_ID_VEICULOS"))
        End If
        If _Tstamp Is Nothing Then
            Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), "GPS_ID_VEICULOS"))
        End If
        DBGPSIDVeiculo.Remove(Me, Trans)
    End Sub

End Class
