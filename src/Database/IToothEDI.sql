-- IToothEDI: the import settings of each system and the mail servers.
CREATE TABLE tblFTPDetails (
    id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Type nvarchar(20) NOT NULL,
    System nvarchar(50) NOT NULL,
    SaveFolder nvarchar(260) NULL,
    BackupFolder nvarchar(260) NULL,
    LogFolder nvarchar(260) NULL,
    Email bit NOT NULL DEFAULT 0,
    emailTo nvarchar(255) NULL,
    emailFrom nvarchar(255) NULL,
    emailCC nvarchar(255) NULL
);
GO
CREATE TABLE tblMailSettings (
    id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    tServer nvarchar(100) NOT NULL,
    tSender nvarchar(50) NOT NULL,
    tUser nvarchar(100) NULL,
    tPassword nvarchar(100) NULL
);
GO
