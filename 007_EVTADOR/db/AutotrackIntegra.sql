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

-- Replies of the vehicles' terminals, written by the tracking vendor's gateway.
CREATE TABLE ReturnMessage_IIRTN (
    IIRTN_AccountNumber int NOT NULL,
    IIRTN_GRMN int NOT NULL,
    IIRTN_MctAddres int NOT NULL,
    IIRTN_BinaryDatatype int NULL,
    IIRTN_ExternalSensorAlarm int NULL,
    IIRTN_Landmark varchar(255) NULL,
    IIRTN_MacroNumber int NULL,
    IIRTN_MacroVersion int NULL,
    IIRTN_MessageTime datetime NULL,
    IIRTN_MsgPriority int NULL,
    IIRTN_MsgSubtype int NULL,
    IIRTN_MsgTag varchar(50) NULL,
    IIRTN_PositionTime datetime NULL,
    IIRTN_ReplyGFMN int NULL,
    IIRTN_Text varchar(4000) NULL,
    IIRTN_VehicleIgnition int NULL,
    PRIMARY KEY (IIRTN_AccountNumber, IIRTN_GRMN, IIRTN_MctAddres)
)
GO
