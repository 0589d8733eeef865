Imports TeldeRex


''' <summary>
''' Business object for one FORWARDMESSAGE_IIFWD row, loaded and removed by IifwdMsgnumber. It has
''' no related-object caching.
''' </summary>
Public Class BOForwardmessage

#Region "Declarações de variáveis locais"
    ''' <summary>
    ''' Unlike BOFechamento, the default is AutotrackIntegra. Set CurrentDB to use another database.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.AutotrackIntegra


''' <summary>
''' Every numeric and date column is Nullable so that an unset value shows as HasValue = False,
''' which is exactly what Salva and Remove test; a plain Int32 would default to 0 and could never
''' fail those checks.
''' </summary>
Protected Friend _IifwdAccountnumber As Nullable(Of Int32)
Protected Friend _IifwdBinarydatatype As Nullable(Of Int32)
Protected Friend _IifwdConfirmstatus As Nullable(Of Int32)
Protected Friend _IifwdExternalsensoralarm As Nullable(Of Int32)
Protected Friend _IifwdGfmn As Nullable(Of Int32)
''' <summary>
''' Starts as Nothing until ZeraObjeto runs. The IifwdLandmark setter reads Value.Length, so
''' assigning Nothing through the property throws a NullReferenceException before the length rule is
''' reached.
''' </summary>
Protected Friend _IifwdLandmark As String
Protected Friend _IifwdMacrogroupaddress As Nullable(Of Int32)
Protected Friend _IifwdMacronumber As Nullable(Of Int32)
Protected Friend _IifwdMacroversion As Nullable(Of Int32)
Protected Friend _IifwdMctaddress As Nullable(Of Int32)
''' <summary>
''' Key field. Remove refuses to run while this has no value, but Salva never checks it, so a new
''' row can be saved with it unset.
''' </summary>
Protected Friend _IifwdMsgnumber As Nullable(Of Int32)
Protected Friend _IifwdMsgpriority As Nullable(Of Int32)
Protected Friend _IifwdMsgstatus As Nullable(Of Int32)
Protected Friend _IifwdMsgsubtype As Nullable(Of Int32)
Protected Friend _IifwdReceiptgrmn As Nullable(Of Int32)
Protected Friend _IifwdReceiptstatus As Nullable(Of Int32)
Protected Friend _IifwdReturnreceipt As Nullable(Of Int32)
''' <summary>
''' Required by Salva and capped at 4000 characters by its setter. Like the landmark, it can only be
''' cleared to empty through ZeraObjeto or by assigning String.Empty, since assigning Nothing
''' through the property throws.
''' </summary>
Protected Friend _IifwdText As String
''' <summary>
''' None of the four timestamp fields is validated anywhere in this class, so each may stay Nothing
''' through Salva.
''' </summary>
Protected Friend _IifwdTimeconfirm As Nullable(Of DateTime)
Protected Friend _IifwdTimeposition As Nullable(Of DateTime)
Protected Friend _IifwdTimereceipt As Nullable(Of DateTime)
Protected Friend _IifwdTimesent As Nullable(Of DateTime)
Protected Friend _IifwdVehicleignition As Nullable(Of Int32)


#End Region

#Region "Propriedades usadas para acessar os dados da Tabela FORWARDMESSAGE_IIFWD"

    ''' <summary>
    ''' Both accessors work on _DefaultDB itself, so setting CurrentDB overwrites the default for
    ''' this instance, and any eDatabases value is accepted without a check.
    ''' </summary>
    Public Property CurrentDB As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts Nothing without complaint. The missing account number is only caught later, when
    ''' Salva runs.
    ''' </summary>
    Public Property IifwdAccountnumber As Nullable(Of Int32)
        Get
            Return _IifwdAccountnumber
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _IifwdAccountnumber = Value
        End Set
    End Property
    Public Property IifwdBinarydatatype As Nullable(Of Int32)
        Get
            Return _IifwdBinarydatatype
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _IifwdBinarydatatype = Value
        End Set
    End Property
    Public Property IifwdConfirmstatus As Nullable(Of Int32)
        Get
            Return _IifwdConfirmstatus
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _IifwdConfirmstatus = Value
        End Set
    End Property
    Public Property IifwdExternalsensoralarm As Nullable(Of Int32)
        Get
            Return _IifwdExternalsensoralarm
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _IifwdExternalsensoralarm = Value
        End Set
    End Property
    Public Property IifwdGfmn As Nullable(Of Int32)
        Get
            Return _IifwdGfmn
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _IifwdGfmn = Value
        End Set
    End Property
    Public Property IifwdLandmark As String
        Get
            Return _IifwdLandmark
        End Get
        Set(ByVal Value As String)

            ' Over-long values are rejected before anything is stored. A 256-character value
            ' throws and the previous value stays. The message carries the column label, the limit
            ' and the rejected text.
            If Value.Length > 255 Then
                ' The limit is passed as the literal "255", separate from the comparison above, so
                ' changing the limit means editing both places or the message will quote the wrong
                ' number.
                Throw new ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"),ML.Valor("frmForwardmessagesColIIFWD_Landmark"),"255",Value))
            End If

            _IifwdLandmark = Value
        End Set
    End Property
    Public Property IifwdMacrogroupaddress As Nullable(Of Int32)
        Get
            Return _IifwdMacrogroupaddress
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _IifwdMacrogroupaddress = Value
        End Set
    End Property
    Public Property IifwdMacronumber As Nullable(Of Int32)
        Get
            Return _IifwdMacronumber
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _IifwdMacronumber = Value
        End Set
    End Property
    Public Property IifwdMacroversion As Nullable(Of Int32)
        Get
            Return _IifwdMacroversion
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _IifwdMacroversion = Value
        End Set
    End Property
    ''' <summary>
    ''' Like IifwdAccountnumber, the setter accepts Nothing, and Salva is what rejects a missing MCT
    ''' address.
    ''' </summary>
    Public Property IifwdMctaddress As Nullable(Of Int32)
        Get
            Return _IifwdMctaddress
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _IifwdMctaddress = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting this to Nothing makes a later Remove throw. Any value, including 0 or a negative
    ''' number, counts as present because only HasValue is tested.
    ''' </summary>
    Public Property IifwdMsgnumber As Nullable(Of Int32)
        Get
            Return _IifwdMsgnumber
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _IifwdMsgnumber = Value
        End Set
    End Property
    Public Property IifwdMsgpriority As Nullable(Of Int32)
        Get
            Return _IifwdMsgpriority
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _IifwdMsgpriority = Value
        End Set
    End Property
    ''' <summary>
    ''' Another pass-through setter, and the third field Salva requires.
    ''' </summary>
    Public Property IifwdMsgstatus As Nullable(Of Int32)
        Get
            Return _IifwdMsgstatus
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _IifwdMsgstatus = Value
        End Set
    End Property
    Public Property IifwdMsgsubtype As Nullable(Of Int32)
        Get
            Return _IifwdMsgsubtype
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _IifwdMsgsubtype = Value
        End Set
    End Property
    Public Property IifwdReceiptgrmn As Nullable(Of Int32)
        Get
            Return _IifwdReceiptgrmn
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _IifwdReceiptgrmn = Value
        End Set
    End Property
    Public Property IifwdReceiptstatus As Nullable(Of Int32)
        Get
            Return _IifwdReceiptstatus
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _IifwdReceiptstatus = Value
        End Set
    End Property
    Public Property IifwdReturnreceipt As Nullable(Of Int32)
        Get
            Return _IifwdReturnreceipt
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _IifwdReturnreceipt = Value
        End Set
    End Property
    Public Property IifwdText As String
        Get
            Return _IifwdText
        End Get
        Set(ByVal Value As String)

            ' Same rule with a limit of 4000. A 4000-character value is accepted, while 4001
            ' characters throw and leave the field unchanged.
            If Value.Length > 4000 Then
                ' As with the landmark, the literal "4000" in the message must be kept in step
                ' with the comparison above.
                Throw new ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"),ML.Valor("frmForwardmessagesColIIFWD_Text"),"4000",Value))
            End If

            _IifwdText = Value
        End Set
    End Property
    Public Property IifwdTimeconfirm As Nullable(Of DateTime)
        Get
            Return _IifwdTimeconfirm
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _IifwdTimeconfirm = Value
        End Set
    End Property
    Public Property IifwdTimeposition As Nullable(Of DateTime)
        Get
            Return _IifwdTimeposition
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _IifwdTimeposition = Value
        End Set
    End Property
    Public Property IifwdTimereceipt As Nullable(Of DateTime)
        Get
            Return _IifwdTimereceipt
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _IifwdTimereceipt = Value
        End Set
    End Property
    Public Property IifwdTimesent As Nullable(Of DateTime)
        Get
            Return _IifwdTimesent
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _IifwdTimesent = Value
        End Set
    End Property
    Public Property IifwdVehicleignition As Nullable(Of Int32)
        Get
            Return _IifwdVehicleignition
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _IifwdVehicleignition = Value
        End Set
    End Property


#End Region

#Region "Métodos para zerar o objeto e carregá-lo a partir do banco"

    ''' <summary>
    ''' Strings are reset to String.Empty and every other field to Nothing. Because Salva treats an
    ''' empty IifwdText as missing, a cleared object cannot be saved until text is set.
    ''' </summary>
    Protected Sub ZeraObjeto()
        ' Assigns the fields directly and so bypasses the setters. For a Nullable, Nothing clears
        ' HasValue, so after this call Salva fails first on the account number and Remove fails on
        ' the missing message number.
        _IifwdAccountnumber = Nothing
        _IifwdBinarydatatype = Nothing
        _IifwdConfirmstatus = Nothing
        _IifwdExternalsensoralarm = Nothing
        _IifwdGfmn = Nothing
        ' String.Empty rather than Nothing keeps later calls such as IifwdLandmark.Length from
        ' throwing on a reset object.
        _IifwdLandmark = String.Empty
        _IifwdMacrogroupaddress = Nothing
        _IifwdMacronumber = Nothing
        _IifwdMacroversion = Nothing
        _IifwdMctaddress = Nothing
        _IifwdMsgnumber = Nothing
        _IifwdMsgpriority = Nothing
        _IifwdMsgstatus = Nothing
        _IifwdMsgsubtype = Nothing
        _IifwdReceiptgrmn = Nothing
        _IifwdReceiptstatus = Nothing
        _IifwdReturnreceipt = Nothing
        ' Salva still rejects this value, because its text check compares against String.Empty.
        _IifwdText = String.Empty
        _IifwdTimeconfirm = Nothing
        _IifwdTimeposition = Nothing
        _IifwdTimereceipt = Nothing
        _IifwdTimesent = Nothing
        _IifwdVehicleignition = Nothing
    End Sub

    ''' <summary>
    ''' Loads by IifwdMsgnumber, the same field Remove requires.
    ''' </summary>
    Public Function Carrega( _
               ByVal IifwdMsgnumber As Int32 _
               , Optional ByVal Trans As Object = Nothing _
        ) As Boolean

        ' Passes this instance, the key and the optional transaction unchanged to
        ' DBForwardmessage.Carrega and returns its Boolean as is. Nothing here resets the object
        ' first or reads the result.
        Return (DBForwardmessage.Carrega(Me, IifwdMsgnumber, Trans))
   End Function

#End Region

#Region "Métodos para salvar e remover o objeto no banco"

    ''' <summary>
    ''' Four fields are required, checked in this order, and the first one missing is the one
    ''' reported. IifwdMsgnumber and the timestamp fields are not checked here.
    ''' </summary>
    Public Sub Salva( _
               Optional ByVal Trans As Object = Nothing _
               )

        ' The first check to fail stops the method. For example, an object with only text and
        ' status set reports the account number and never reaches the MCT address check.
        If Not Me._IifwdAccountnumber.HasValue Then
            Throw new ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"),ML.Valor("frmForwardmessagesColIIFWD_AccountNumber")))
        End If
        ' Reached only when an account number is present. A value of 0 passes, since only HasValue
        ' is tested.
        If Not Me._IifwdMctaddress.HasValue Then
            Throw new ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"),ML.Valor("frmForwardmessagesColIIFWD_MctAddress")))
        End If
        ' The status is checked for presence only, and no range of values is enforced here.
        If Not Me._IifwdMsgstatus.HasValue Then
            Throw new ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"),ML.Valor("frmForwardmessagesColIIFWD_MsgStatus")))
        End If
        ' VB's = on strings treats Nothing as equal to String.Empty, so this rejects both unset
        ' and empty text. Text made only of spaces passes.
        If Me._IifwdText = String.Empty Then
            Throw new ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"),ML.Valor("frmForwardmessagesColIIFWD_Text")))
        End If


        ' Called only after all four required fields pass. The optional transaction is forwarded
        ' as given, with Nothing when the caller supplied none.
        DBForwardmessage.Salva(Me, Trans)

    End Sub

    ''' <summary>
    ''' Only IifwdMsgnumber is checked. Unlike BOFechamento, there is no Tstamp requirement before
    ''' DBForwardmessage.Remove is called.
    ''' </summary>
    Public Sub Remove( _
               Optional ByVal Trans As Object = Nothing _
               )

        ' This check stands for "not saved yet", but it only sees whether the key field is set. An
        ' object whose key was assigned by hand passes, even if no row was ever stored.
        If Not Me._IifwdMsgnumber.HasValue Then
            ' ToLower follows the current culture, so the casing of the table label inside the
            ' message can vary with the thread's culture.
            Throw new ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"),ML.Valor("TabForwardMessage_IIFWDSingular").ToLower))
        End If

        ' Reached only when IifwdMsgnumber has a value. This instance and the optional transaction
        ' are passed unchanged to DBForwardmessage.Remove, and this class does not clear its
        ' fields afterwards.
        DBForwardmessage.Remove(Me, Trans)

    End Sub


#End Region

End Class
