-- Database DataWarehouse (eDatabases.DataWarehouse): history copies of the catalogue tables, which
-- the DB classes write as <UserDW>.dbo.TABLE (or SAPH_Historico.<UserDW>.dbo.TABLE over a linked
-- server), so the DW connection's user names this database. Keys are copied from Producao.

CREATE TABLE PAISES (
    COD_PAIS int NOT NULL PRIMARY KEY,
    NOME varchar(40) NULL,
    ATIVO bit NULL
)
GO

CREATE TABLE ESTADOS (
    COD_ESTADO int NOT NULL PRIMARY KEY,
    COD_PAIS int NULL,
    NOME varchar(40) NULL,
    UF varchar(2) NULL,
    ATIVO bit NULL
)
GO

CREATE TABLE CIDADES (
    COD_CIDADE int NOT NULL PRIMARY KEY,
    COD_ESTADO int NULL,
    NOME varchar(50) NULL,
    ATIVO bit NULL
)
GO

CREATE TABLE BAIRROS (
    COD_BAIRRO int NOT NULL PRIMARY KEY,
    COD_CIDADE int NULL,
    NOME varchar(50) NULL,
    ATIVO bit NULL
)
GO

CREATE TABLE CENTRAIS (
    COD_CENTRAL int NOT NULL PRIMARY KEY,
    NOME varchar(60) NULL,
    RAZAO_SOCIAL varchar(100) NULL,
    CNPJ varchar(25) NULL,
    IE varchar(25) NULL,
    ENDERECO varchar(100) NULL,
    NUMERAL varchar(10) NULL,
    COD_BAIRRO int NULL,
    TELEFONE varchar(11) NULL,
    LOGOTIPO image NULL,
    PADRAO bit NULL,
    ATIVO bit NULL,
    CNES varchar(7) NULL,
    INFO_GPS varchar(max) NULL
)
GO

CREATE TABLE REGIOES_LOCAIS (
    COD_REGIAO_LOCAL int NOT NULL PRIMARY KEY,
    COD_REGIAO int NULL,
    COD_BAIRRO int NULL
)
GO

CREATE TABLE TIPOS_EQUIPES (
    COD_TIPO_EQUIPE int NOT NULL PRIMARY KEY,
    NOME varchar(50) NULL,
    AMBULATORIAL bit NULL,
    APOIO bit NULL,
    ATIVO bit NULL,
    MEDICALIZADA bit NULL,
    PCNES varchar(10) NULL
)
GO

CREATE TABLE VEICULOS (
    COD_VEICULO int NOT NULL PRIMARY KEY,
    ANO int NULL,
    COD_CENTRAL int NULL,
    COD_CIDADE int NULL,
    COD_TIPO_VEICULO int NULL,
    MARCA varchar(30) NULL,
    MODELO varchar(30) NULL,
    PLACA varchar(10) NULL,
    TIPO varchar(30) NULL,
    GPS_ID varchar(100) NULL,
    GPS_IP varchar(30) NULL,
    ATIVO bit NULL,
    ODOMETRO int NULL,
    LIMITE_ODOMETRO int NULL
)
GO

CREATE TABLE EQUIPES (
    COD_EQUIPE int NOT NULL PRIMARY KEY,
    CELLPHONE varchar(15) NULL,
    COD_BASE int NULL,
    COD_CENTRAL int NULL,
    COD_TIPO_EQUIPE int NULL,
    COD_VEICULO int NULL,
    COD_SERVICO_APOIO int NULL,
    FCM_REGISTRATION_ID varchar(500) NULL,
    GCM_REGISTRATION_ID varchar(500) NULL,
    MISSION_ID int NULL,
    NOME varchar(20) NULL,
    SITUACAO int NULL,
    URL varchar(200) NULL,
    GPS_ID varchar(100) NULL,
    GPS_IP varchar(30) NULL,
    CNES varchar(12) NULL,
    SAPHMOVEL_SISTEMA int NULL
)
GO

CREATE TABLE AMBULANCIAS (
    COD_AMB int NOT NULL PRIMARY KEY,
    COD_CIDADE int NULL,
    NOME varchar(50) NULL,
    TELEFONE varchar(12) NULL,
    ATIVO bit NULL
)
GO

CREATE TABLE TRANSPORTES_AEREOS (
    COD_TRANSP_AEREO int NOT NULL PRIMARY KEY,
    NOME varchar(55) NULL,
    TELEFONE varchar(12) NULL,
    ATIVO bit NULL
)
GO

CREATE TABLE EVENTOS (
    COD_EVENTO int NOT NULL PRIMARY KEY,
    COD_DECISAO int NULL,
    COD_EQUIPE int NULL,
    COD_USUARIO int NULL,
    COMBUSTIVEL money NULL,
    CONFIRMADO datetime NULL,
    DATAHORA datetime NULL,
    DESCRICAO varchar(500) NULL,
    ERRO_RECEBIDO int NULL,
    EVENTO int NULL,
    ODOMETRO int NULL,
    ORIGEM_EVENTO int NULL,
    DATAHORA_BANCO datetime NULL,
    DATAHORA_ENVIO_SMARTPHONE datetime NULL,
    METODO_ENVIO_SMARTPHONE int NULL,
    SUCESSO_ENVIO_SMARTPHONE bit NULL,
    DATAHORA_RECEBIMENTO_SMARTPHONE datetime NULL,
    SITUACAO_EQUIPE int NULL,
    TSTAMP timestamp NOT NULL
)
GO

-- The team's and the vehicle's GPS fix nearest to each event (ProcessadorEventoGPS).
CREATE TABLE EVENTOS_GPS (
    COD_EVENTO_GPS int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COD_EVENTO int NOT NULL,
    DATAHORA_EQUIPE datetime NULL,
    GPS_ID_EQUIPE varchar(100) NULL,
    GPS_LAT_EQUIPE real NULL,
    GPS_LONG_EQUIPE real NULL,
    DATAHORA_VEICULO datetime NULL,
    GPS_ID_VEICULO varchar(100) NULL,
    GPS_LAT_VEICULO real NULL,
    GPS_LONG_VEICULO real NULL,
    CONSTRAINT AK1_EVENTOS_GPS UNIQUE (COD_EVENTO)
)
GO
