-- Jet 4.0 schema of SolidAuditTS.dat, the database the service opens beside its program
-- (DataLayer). The columns are the ones DataLayer, Logger, the Remoting reports and the error
-- reports to the master server read and write. Run each statement on an empty Jet database
-- through the Jet OLE DB provider (see README).

CREATE TABLE [Connection] (
    Id COUNTER CONSTRAINT PK_Connection PRIMARY KEY,
    StartDate DATETIME,
    EndDate DATETIME,
    ClientIpAddress TEXT(15),
    WinStationName TEXT(50),
    Username TEXT(100),
    ComputerName TEXT(50),
    ColorDepth TEXT(50),
    ScreenResolution TEXT(50),
    EncryptionLevel TEXT(50),
    ClientType TEXT(50),
    ClientBuildNumber TEXT(50),
    ClientDirectory TEXT(50),
    SessionID LONG,
    ConnectTime DATETIME,
    DisconnectTime DATETIME,
    LoginTime DATETIME,
    LastInputTime DATETIME,
    SourceIpAddress TEXT(15),
    SourcePort LONG,
    WarningCode LONG
);

CREATE TABLE [ConnectionEvents] (
    Id_Connection LONG NOT NULL,
    Id_EventIndex LONG NOT NULL,
    EventDatetime DATETIME,
    EventID LONG,
    Description TEXT(255),
    CONSTRAINT PK_ConnectionEvents PRIMARY KEY (Id_Connection, Id_EventIndex)
);

CREATE TABLE [ErrorLog] (
    Id COUNTER CONSTRAINT PK_ErrorLog PRIMARY KEY,
    Id_ProductSubType LONG,
    Id_ErrorType LONG,
    [DateTime] DATETIME,
    [Number] LONG,
    Description TEXT(255),
    ErrorProcedure TEXT(50),
    ErrorSource TEXT(50),
    AppVersion TEXT(50),
    CPU TEXT(100),
    Memory LONG,
    OS TEXT(100),
    IPAddress TEXT(15),
    InternetExplorer TEXT(80),
    MachineName TEXT(50),
    Username TEXT(50),
    Comments MEMO,
    ReportedToMaster BIT
);
