-- Database AutotrackIntegra (eDatabases.AutotrackIntegra): its tables come with the jobs that use them.

-- Messages to the vehicles' terminals, picked up by the tracking vendor's gateway.
CREATE TABLE ForwardMessage_IIFWD (
    IIFWD_MsgNumber int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IIFWD_AccountNumber int NOT NULL,
    IIFWD_BinaryDatatype int NULL,
    IIFWD_ConfirmStatus int NULL,
    IIFWD_ExternalSensorAlarm int NULL,
    IIFWD_GFMN int NULL,
    IIFWD_Landmark varchar(255) NULL,
    IIFWD_MacroGroupAddress int NULL,
    IIFWD_MacroNumber int NULL,
    IIFWD_MacroVersion int NULL,
    IIFWD_MctAddress int NOT NULL,
    IIFWD_MsgPriority int NULL,
    IIFWD_MsgStatus int NOT NULL,
    IIFWD_MsgSubtype int NULL,
    IIFWD_ReceiptGRMN int NULL,
    IIFWD_ReceiptStatus int NULL,
    IIFWD_ReturnReceipt int NULL,
    IIFWD_Text varchar(4000) NOT NULL,
    IIFWD_TimeConfirm datetime NULL,
    IIFWD_TimePosition datetime NULL,
    IIFWD_TimeReceipt datetime NULL,
    IIFWD_TimeSent datetime NULL,
    IIFWD_VehicleIgnition int NULL
)
GO
