''' <summary>
''' Return message of a vehicle terminal (ReturnMessage_IIRTN), keyed by account number, GRMN and
''' MCT address. CurrentDB tells DBReturnmessage which database Carrega, Salva and Remove use.
''' </summary>
Public Class BOReturnmessage

    ''' <summary>
    ''' Each new instance starts on AutotrackIntegra, while BOTipoCliente and BOTipoEquipe start on
    ''' Producao. The value lives on this object alone and is not shared between instances.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.AutotrackIntegra

    ''' <summary>
    ''' All fields are Protected Friend, so code in the same assembly or in a derived class can read
    ''' and write them directly without going through the property setters below.
    ''' </summary>
    Protected Friend _IirtnAccountnumber As Integer?
    Protected Friend _IirtnBinarydatatype As Integer?
    Protected Friend _IirtnExternalsensoralarm As Integer?
    ''' <summary>
    ''' A nullable key holds Nothing until a value is set, and Nothing is distinct from zero.
    ''' </summary>
    Protected Friend _IirtnGrmn As Integer?
    ''' <summary>
    ''' String fields have no nullable wrapper and start as Nothing rather than as an empty string.
    ''' String.IsNullOrEmpty covers both cases.
    ''' </summary>
    Protected Friend _IirtnLandmark As String
    Protected Friend _IirtnMacronumber As Integer?
    Protected Friend _IirtnMacroversion As Integer?
    Protected Friend _IirtnMctaddres As Integer?
    ''' <summary>
    ''' Messagetime and Positiontime are separate nullable dates, so either one can be Nothing while
    ''' the other holds a value.
    ''' </summary>
    Protected Friend _IirtnMessagetime As Date?
    Protected Friend _IirtnMsgpriority As Integer?
    Protected Friend _IirtnMsgsubtype As Integer?
    Protected Friend _IirtnMsgtag As String
    Protected Friend _IirtnPositiontime As Date?
    Protected Friend _IirtnReplygfmn As Integer?
    Protected Friend _IirtnText As String
    Protected Friend _IirtnVehicleignition As Integer?

#Region "Propriedades"

    ''' <summary>
    ''' Reading and writing go straight to _DefaultDB. Changing it does nothing by itself and only
    ''' matters when Carrega, Salva or Remove next hands Me over.
    ''' </summary>
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property

    ''' <summary>
    ''' This property and the ones below store and return the value exactly as given, with no
    ''' validation. Nothing, negative numbers and empty strings are all kept unchanged.
    ''' </summary>
    Public Property IirtnAccountnumber() As Integer?
        Get
            Return _IirtnAccountnumber
        End Get
        Set(ByVal Value As Integer?)
            _IirtnAccountnumber = Value
        End Set
    End Property

    Public Property IirtnBinarydatatype() As Integer?
        Get
            Return _IirtnBinarydatatype
        End Get
        Set(ByVal Value As Integer?)
            _IirtnBinarydatatype = Value
        End Set
    End Property

    Public Property IirtnExternalsensoralarm() As Integer?
        Get
            Return _IirtnExternalsensoralarm
        End Get
        Set(ByVal Value As Integer?)
            _IirtnExternalsensoralarm = Value
        End Set
    End Property

    Public Property IirtnGrmn() As Integer?
        Get
            Return _IirtnGrmn
        End Get
        Set(ByVal Value As Integer?)
            _IirtnGrmn = Value
        End Set
    End Property

    Public Property IirtnLandmark() As String
        Get
            Return _IirtnLandmark
        End Get
        Set(ByVal Value As String)
            _IirtnLandmark = Value
        End Set
    End Property

    Public Property IirtnMacronumber() As Integer?
        Get
            Return _IirtnMacronumber
        End Get
        Set(ByVal Value As Integer?)
            _IirtnMacronumber = Value
        End Set
    End Property

    Public Property IirtnMacroversion() As Integer?
        Get
            Return _IirtnMacroversion
        End Get
        Set(ByVal Value As Integer?)
            _IirtnMacroversion = Value
        End Set
    End Property

    Public Property IirtnMctaddres() As Integer?
        Get
            Return _IirtnMctaddres
        End Get
        Set(ByVal Value As Integer?)
            _IirtnMctaddres = Value
        End Set
    End Property

    Public Property IirtnMessagetime() As Date?
        Get
            Return _IirtnMessagetime
        End Get
        Set(ByVal Value As Date?)
            _IirtnMessagetime = Value
        End Set
    End Property

    Public Property IirtnMsgpriority() As Integer?
        Get
            Return _IirtnMsgpriority
        End Get
        Set(ByVal Value As Integer?)
            _IirtnMsgpriority = Value
        End Set
    End Property

    Public Property IirtnMsgsubtype() As Integer?
        Get
            Return _IirtnMsgsubtype
        End Get
        Set(ByVal Value As Integer?)
            _IirtnMsgsubtype = Value
        End Set
    End Property

    Public Property IirtnMsgtag() As String
        Get
            Return _IirtnMsgtag
        End Get
        Set(ByVal Value As String)
            _IirtnMsgtag = Value
        End Set
    End Property

    Public Property IirtnPositiontime() As Date?
        Get
            Return _IirtnPositiontime
        End Get
        Set(ByVal Value As Date?)
            _IirtnPositiontime = Value
        End Set
    End Property

    Public Property IirtnReplygfmn() As Integer?
        Get
            Return _IirtnReplygfmn
        End Get
        Set(ByVal Value As Integer?)
            _IirtnReplygfmn = Value
        End Set
    End Property

    Public Property IirtnText() As String
        Get
            Return _IirtnText
        End Get
        Set(ByVal Value As String)
            _IirtnText = Value
        End Set
    End Property

    Public Property IirtnVehicleignition() As Integer?
        Get
            Return _IirtnVehicleignition
        End Get
        Set(ByVal Value As Integer?)
            _IirtnVehicleignition = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The three keys come from the arguments, not from this object's key properties. They are
    ''' non-nullable Integers, so a caller holding Integer? values must unwrap them first. The
    ''' Boolean result is whatever DBReturnmessage.Carrega returns.
    ''' </summary>
    Public Function Carrega(ByVal IirtnAccountnumber As Integer, ByVal IirtnGrmn As Integer, ByVal IirtnMctaddres As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBReturnmessage.Carrega(Me, IirtnAccountnumber, IirtnGrmn, IirtnMctaddres, Trans)
    End Function

    ''' <summary>
    ''' The whole object is passed, so DBReturnmessage.Salva receives the fields as they stand at
    ''' this moment, Nothing values included. Trans is handed on unchanged and defaults to Nothing.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        DBReturnmessage.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Only Me and Trans are passed, so the row can be identified only from this object's account
    ''' number, GRMN and MCT address fields.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        DBReturnmessage.Remove(Me, Trans)
    End Sub

End Class
