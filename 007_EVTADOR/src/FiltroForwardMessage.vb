''' <summary>
''' The class name differs in case from the file name. Visual Basic ignores case, so
''' FiltroForwardMessage and FiltroForwardmessage name the same type.
''' </summary>
Public Class FiltroForwardmessage
    Public IifwdAccountnumber As Integer?
    Public IifwdAccountnumberI As Integer?
    Public IifwdAccountnumberF As Integer?
    Public IifwdBinarydatatype As Integer?
    Public IifwdBinarydatatypeI As Integer?
    Public IifwdBinarydatatypeF As Integer?
    Public IifwdConfirmstatus As Integer?
    Public IifwdConfirmstatusI As Integer?
    Public IifwdConfirmstatusF As Integer?
    Public IifwdExternalsensoralarm As Integer?
    Public IifwdExternalsensoralarmI As Integer?
    Public IifwdExternalsensoralarmF As Integer?
    Public IifwdGfmn As Integer?
    Public IifwdGfmnI As Integer?
    Public IifwdGfmnF As Integer?
    Public IifwdLandmark As String
    Public IifwdMacrogroupaddress As Integer?
    Public IifwdMacrogroupaddressI As Integer?
    Public IifwdMacrogroupaddressF As Integer?
    Public IifwdMacronumber As Integer?
    Public IifwdMacronumberI As Integer?
    Public IifwdMacronumberF As Integer?
    Public IifwdMacroversion As Integer?
    Public IifwdMacroversionI As Integer?
    Public IifwdMacroversionF As Integer?
    Public IifwdMctaddress As Integer?
    Public IifwdMctaddressI As Integer?
    Public IifwdMctaddressF As Integer?
    ''' <summary>
    ''' IifwdMsgnumber, IifwdMsgpriority, IifwdMsgstatus and IifwdMsgsubtype keep the same Integer?
    ''' triple shape, so a new criterion of this kind means adding all three fields together.
    ''' </summary>
    Public IifwdMsgnumber As Integer?
    Public IifwdMsgnumberI As Integer?
    Public IifwdMsgnumberF As Integer?
    Public IifwdMsgpriority As Integer?
    Public IifwdMsgpriorityI As Integer?
    Public IifwdMsgpriorityF As Integer?
    Public IifwdMsgstatus As Integer?
    Public IifwdMsgstatusI As Integer?
    Public IifwdMsgstatusF As Integer?
    Public IifwdMsgsubtype As Integer?
    Public IifwdMsgsubtypeI As Integer?
    Public IifwdMsgsubtypeF As Integer?
    Public IifwdReceiptgrmn As Integer?
    Public IifwdReceiptgrmnI As Integer?
    Public IifwdReceiptgrmnF As Integer?
    Public IifwdReceiptstatus As Integer?
    Public IifwdReceiptstatusI As Integer?
    Public IifwdReceiptstatusF As Integer?
    Public IifwdReturnreceipt As Integer?
    Public IifwdReturnreceiptI As Integer?
    Public IifwdReturnreceiptF As Integer?
    Public IifwdText As String
    ''' <summary>
    ''' Date? carries a time of day as well as a date, so these criteria hold full instants rather
    ''' than calendar days.
    ''' </summary>
    Public IifwdTimeconfirm As Date?
    ''' <summary>
    ''' Four Date? triples appear here: Timeconfirm, Timeposition, Timereceipt and Timesent. Date
    ''' values compare down to the tick, so two values on the same day but at different times are
    ''' not equal.
    ''' </summary>
    Public IifwdTimeconfirmI As Date?
    Public IifwdTimeconfirmF As Date?
    Public IifwdTimeposition As Date?
    Public IifwdTimepositionI As Date?
    Public IifwdTimepositionF As Date?
    Public IifwdTimereceipt As Date?
    Public IifwdTimereceiptI As Date?
    Public IifwdTimereceiptF As Date?
    Public IifwdTimesent As Date?
    Public IifwdTimesentI As Date?
    Public IifwdTimesentF As Date?
    ''' <summary>
    ''' IifwdVehicleignition is an Integer? rather than a Boolean?, so it can hold any integer, not
    ''' just two states.
    ''' </summary>
    Public IifwdVehicleignition As Integer?
    Public IifwdVehicleignitionI As Integer?
    Public IifwdVehicleignitionF As Integer?
End Class
