' Carries one position history row: account number, external sensor alarm, ignition, landmark,
' IiposMctname, IiposMctaddress and position time. Loading by record id or by IiposMctaddress,
' saving and removal are passed to DBPositionhistory with an optional transaction. The object
' defaults to the AutotrackIntegra database. The two text setters and the required-field checks in
' Salva are the only validation done here.
Imports SAPHPBO.Objetos
Imports TeldeRex

Public Class BOPositionhistory

    ''' <summary>
    ''' The default database is AutotrackIntegra, unlike the Producao default of the other business
    ''' objects; CurrentDB can change it.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.AutotrackIntegra
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Protected Friend _IiposAccountnumber As Int32?
    Public Property IiposAccountnumber() As Int32?
        Get
            Return _IiposAccountnumber
        End Get
        Set(ByVal value As Int32?)
            _IiposAccountnumber = value
        End Set
    End Property

    Protected Friend _IiposExternalsensoralarm As Int32?
    Public Property IiposExternalsensoralarm() As Int32?
        Get
            Return _IiposExternalsensoralarm
        End Get
        Set(ByVal value As Int32?)
            _IiposExternalsensoralarm = value
        End Set
    End Property

    ''' <summary>
    ''' Record key; Carrega looks a row up by it and Remove requires it.
    ''' </summary>
    Protected Friend _IiposId As Int32?
    Public Property IiposId() As Int32?
        Get
            Return _IiposId
        End Get
        Set(ByVal value As Int32?)
            _IiposId = value
        End Set
    End Property

    Protected Friend _IiposLandmark As String
    Public Property IiposLandmark() As String
        Get
            Return _IiposLandmark
        End Get
        Set(ByVal value As String)
            ' Strings up to 255 characters are accepted, and 256 or more are rejected with the
            ' column name, limit and value. A Nothing value is accepted as an empty optional
            ' value.
            If value IsNot Nothing AndAlso value.Length > 255 Then
            Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmPositionhistoryColIIPOS_Landmark"), "255", value))
            End If
            _IiposLandmark = value
        End Set
    End Property

    ''' <summary>
    ''' Also the lookup value for CarregaUltima, and one of the two fields Salva requires.
    ''' </summary>
    Protected Friend _IiposMctaddress As Int32?
    Public Property IiposMctaddress() As Int32?
        Get
            Return _IiposMctaddress
        End Get
        Set(ByVal value As Int32?)
            _IiposMctaddress = value
        End Set
    End Property

    Protected Friend _IiposMctname As String
    Public Property IiposMctname() As String
        Get
            Return _IiposMctname
        End Get
        Set(ByVal value As String)
            ' Same 255-character limit as IiposLandmark, with Nothing accepted the same way.
            If value IsNot Nothing AndAlso value.Length > 255 Then
            Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmPositionhistoryColIIPOS_MctName"), "255", value))
            End If
            _IiposMctname = value
        End Set
    End Property

    Protected Friend _IiposTimeposition As DateTime?
    Public Property IiposTimeposition() As DateTime?
        Get
            Return _IiposTimeposition
        End Get
        Set(ByVal value As DateTime?)
            _IiposTimeposition = value
        End Set
    End Property

    Protected Friend _IiposVehicleignition As Int32?
    Public Property IiposVehicleignition() As Int32?
        Get
            Return _IiposVehicleignition
        End Get
        Set(ByVal value As Int32?)
            _IiposVehicleignition = value
        End Set
    End Property


    ''' <summary>
    ''' Resets numeric and date fields to Nothing but the two strings to String.Empty, so a reset
    ''' object differs from one whose strings were set to Nothing.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _IiposAccountnumber = Nothing
        _IiposExternalsensoralarm = Nothing
        _IiposId = Nothing
        _IiposLandmark = String.Empty
        _IiposMctaddress = Nothing
        _IiposMctname = String.Empty
        _IiposTimeposition = Nothing
        _IiposVehicleignition = Nothing
    End Sub

    Public Function Carrega(ByVal IiposId As Int32,
Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBPositionhistory.Carrega(Me, IiposId, Trans)
    End Function
    
    ''' <summary>
    ''' Loads through the data layer using IiposMctaddress instead of the record id; which row is
    ''' chosen for that address is decided in DBPositionhistory.
    ''' </summary>
    Public Function CarregaUltima(ByVal IiposMctaddress As Int32,
Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBPositionhistory.CarregaUltima(Me, IiposMctaddress, Trans)
    End Function
    

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' IiposAccountnumber and IiposMctaddress are the only required fields; IiposId is not
        ' checked, so a record without an id still reaches the data layer.
        If _IiposAccountnumber Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmPositionhistoryColIIPOS_AccountNumber")))
        End If
        If _IiposMctaddress Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmPositionhistoryColIIPOS_MctAddress")))
        End If
    DBPositionhistory.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' A record can be removed only once IiposId is set; the localized not-yet-saved message
        ' names the table.
        If _IiposId Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabPositionHistory_IIPOSSingular").ToLower))
        End If
        DBPositionhistory.Remove(Me, Trans)
    End Sub


End Class
