-- Database TEL (eDatabases.TEL): its tables come with the jobs that use them.

-- Queue history of the SOS desk and of the management app (SOSGestao.BOSOSFilaHistorico,
-- SAPHGestao.BOSAPHGestaoFilaHistorico); the management module counts as installed when its table is here.
CREATE TABLE SOS_FILAS_HISTORICO (
    COD_SOS_FILA_HISTORICO int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    FILA int NULL,
    INTERVALO int NULL,
    DATAHORA datetime NULL,
    MEDIA decimal(18,2) NULL
)
GO

CREATE TABLE SAPH_GESTAO_FILAS_HISTORICO (
    COD_SAPH_GESTAO_FILA_HISTORICO int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    FILA int NULL,
    INTERVALO int NULL,
    DATAHORA datetime NULL,
    MEDIA decimal(18,2) NULL
)
GO
