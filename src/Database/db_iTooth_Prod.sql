-- db_iTooth_Prod: users and their audit log, tariffs, networks, batches, practices and members.
CREATE TABLE Users (
    id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name nvarchar(50) NOT NULL,
    pwd nvarchar(100) NULL,
    UserGuid nvarchar(40) NULL,
    Status int NOT NULL DEFAULT 0,
    dbServer nvarchar(50) NULL,
    NewPwd bit NOT NULL DEFAULT 1
);
GO
CREATE TABLE SecLog (
    id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Sys nvarchar(50) NULL,
    LoggedUser nvarchar(50) NULL,
    NetworkUser nvarchar(100) NULL,
    UserMachine nvarchar(50) NULL,
    LogDate datetime NULL,
    Action nvarchar(255) NULL
);
GO
CREATE TABLE tblSchemeTable (
    id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    tSchemeCode nvarchar(10) NOT NULL,
    tOption nvarchar(50) NULL
);
GO
CREATE TABLE listTariff (
    id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    tTariffCode nvarchar(10) NOT NULL,
    tTariffDesc nvarchar(255) NULL,
    nTariffUnit decimal(18,2) NULL,
    dActiveDate datetime NOT NULL,
    dInActiveDate datetime NOT NULL,
    tTariffFeeStructure nvarchar(20) NULL,
    tTafiffPriceStructure nvarchar(20) NULL,
    FK_id_Dicipline int NOT NULL,
    nTariffNHRPLAmt decimal(18,2) NOT NULL DEFAULT 0,
    fUnits nvarchar(5) NOT NULL DEFAULT '',
    fMOD nvarchar(5) NULL,
    fHOSP nvarchar(5) NULL,
    fTooth nvarchar(5) NOT NULL DEFAULT '',
    fGender nvarchar(5) NULL,
    fAge nvarchar(5) NULL,
    fPAY nvarchar(5) NULL,
    fSensitive nvarchar(5) NULL,
    fCharge nvarchar(5) NOT NULL DEFAULT '',
    tSchemeCode nvarchar(10) NOT NULL
);
GO
CREATE TABLE lstNetworkDr (
    id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    nPracNo nvarchar(20) NOT NULL,
    fk_tblNetwork int NOT NULL,
    JoinDate datetime NOT NULL,
    NetworkStatus nvarchar(20) NULL,
    ResignDate datetime NULL
);
GO
CREATE TABLE tblBatchSummary (
    id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    tBatchNo nvarchar(20) NOT NULL,
    dBatchReceive datetime NULL
);
GO
