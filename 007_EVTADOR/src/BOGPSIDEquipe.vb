''' <summary>
''' Holds one row that links a team code to a GPS identifier over an optional start and end date.
''' All loading, saving and removal go to the shared DBGPSIDEquipe layer, which receives this object
''' and an optional transaction object. Instance loaders fill this object by surrogate key, by GPS
''' identifier or by team code. Shared loaders return a list, an array or a DataTable, selected
''' either by a filter or by a team code with an optional date window. The GPSId setter caps its
''' length at 100 characters, and Remove needs the team code and Tstamp to be set before it forwards
''' the delete.
''' </summary>
Public Class BOGPSIDEquipe
    ''' <summary>
    ''' Database this row is read from and written to, exposed through CurrentDB; every new instance
    ''' starts on eDatabases.Producao.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _CodGpsIdEquipe As Integer?
    Protected Friend _CodEquipe As Integer?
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

    Public Property CodGpsIdEquipe As Integer?
        Get
            Return _CodGpsIdEquipe
        End Get
        Set(ByVal value As Integer?)
            _CodGpsIdEquipe = value
        End Set
    End Property

    Public Property CodEquipe As Integer?
        Get
            Return _CodEquipe
        End Get
        Set(ByVal value As Integer?)
            _CodEquipe = value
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
            ' Rejects rather than truncates. A 101-character value throws an ApplicationException
            ' whose message is built from the localized format text, the column label, the limit
            ' "100" and the value itself, and the field keeps its previous content.
            If value.Length > 100 Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmEquipesColGPS"), "100", value))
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
    ''' Resets every field except the database choice. GPSId becomes an empty string rather than
    ''' Nothing, so reading it after a reset gives Length 0.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _DataInicio = Nothing
        _DataFim = Nothing
        _CodEquipe = Nothing
        _Tstamp = Nothing
        _CodGpsIdEquipe = Nothing
        _GPSId = String.Empty
    End Sub
    ''' <summary>
    ''' Fills this instance from the row with the given surrogate key; the Boolean is whatever
    ''' DBGPSIDEquipe.Carrega reports.
    ''' </summary>
    Public Function Carrega(ByVal CodGpsIdEquipe As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBGPSIDEquipe.Carrega(Me, CodGpsIdEquipe, Trans)
    End Function

    ''' <summary>
    ''' Alternate lookup that fills this instance by GPS identifier instead of by surrogate key.
    ''' </summary>
    Public Function CarregaAK1(ByVal GPSID As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBGPSIDEquipe.CarregaAK1(Me, GPSID, Trans)
    End Function

    ''' <summary>
    ''' Alternate lookup that fills this instance by team code.
    ''' </summary>
    Public Function CarregaAK2(ByVal CodEquipe As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBGPSIDEquipe.CarregaAK2(Me, CodEquipe, Trans)
    End Function

    ''' <summary>
    ''' Reuses the exception-list loader, passing Nothing as the exception list; nMaxReg is
    ''' forwarded unchanged and is 0 when omitted.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroGPSIDEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBGPSIDEquipe.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroGPSIDEquipe, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBGPSIDEquipe.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroGPSIDEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOGPSIDEquipe()
        Return DBGPSIDEquipe.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Overload that selects by team code within an optional date window; either date may be
    ''' Nothing and is passed through as is.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal CodEquipe As Integer, ByVal dtInicio As DateTime?, ByVal dtFim As DateTime?, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOGPSIDEquipe()
        Return DBGPSIDEquipe.CarregaArray(CodEquipe, dtInicio, dtFim, nMaxReg, Trans)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroGPSIDEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBGPSIDEquipe.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Runs the same query as the date-window CarregaArray and converts the resulting array to a
    ''' List with LINQ ToList.
    ''' </summary>
    Public Shared Function CarregaLista(ByVal CodEquipe As Integer, ByVal dtInicio As DateTime?, ByVal dtFim As DateTime?, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As List(Of BOGPSIDEquipe)
        Return CarregaArray(CodEquipe, dtInicio, dtFim, nMaxReg, Trans).ToList
    End Function

    ''' <summary>
    ''' Insert and update are both decided by DBGPSIDEquipe.Salva; no field is checked here before
    ''' the call.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        DBGPSIDEquipe.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Proceeds only when both the team code and Tstamp hold values. If either is Nothing, it
        ' raises an ApplicationException formatted with the table name "GPS_ID_EquipeS" and sends
        ' nothing to the DB layer.
        If _CodEquipe Is Nothing Then
            Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), "GPS_ID_EquipeS"))
        End If
        If _Tstamp Is Nothing Then
            Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), "GPS_ID_EquipeS"))
        End If
        DBGPSIDEquipe.Remove(Me, Trans)
    End Sub

End Class
