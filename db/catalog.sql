-- The backup catalog (backup.mdb, or the SQL Server catalog database): the tables and columns the code reads and writes.
-- Yes/No columns are integers holding -1 and 0, as Jet keeps them; dates are kept as 'yyyy-MM-dd HH:mm:ss'.

CREATE TABLE SetNames (
    ID INTEGER PRIMARY KEY,
    Name VARCHAR(50),
    BUType INTEGER,
    AutoSelect INTEGER DEFAULT 0,
    SQLInstance VARCHAR(255),
    SQLUser VARCHAR(255),
    SQLPass VARCHAR(255)
);

CREATE TABLE Schedule (
    SetNameID INTEGER,
    Frequency INTEGER,
    SetDate DATETIME,
    StartTime DATETIME,
    ServerTime DATETIME,
    Window INTEGER,
    Every INTEGER,
    First INTEGER,
    Second INTEGER,
    Third INTEGER,
    Fourth INTEGER,
    Fifth INTEGER,
    Sun INTEGER,
    Mon INTEGER,
    Tue INTEGER,
    Wed INTEGER,
    Thu INTEGER,
    Fri INTEGER,
    Sat INTEGER,
    StoreMethod INTEGER,
    Permanent INTEGER,
    PurgeDays INTEGER,
    SizeLimit INTEGER,
    SetsOnServer INTEGER,
    CompLevel INTEGER,
    EncryptMethod INTEGER,
    PatchNumber INTEGER,
    PatchThreshold INTEGER,
    UseTaskScheduler INTEGER,
    WindowsUserName VARCHAR(255),
    WindowsPassword VARCHAR(255),
    SchedulerFlags VARCHAR(255),
    FileSelection INTEGER,
    PurgeDeleted INTEGER,
    PatchMode INTEGER,
    Shutdown INTEGER,
    NETReady VARCHAR(50),
    BackupLocation VARCHAR(255),
    Purge VARCHAR(100)
);

CREATE TABLE BackupSet (
    ID INTEGER PRIMARY KEY,
    SetNameID INTEGER,
    FilePath TEXT,
    FileName TEXT,
    FileExt VARCHAR(255),
    Type INTEGER,
    Status INTEGER,
    Permanent VARCHAR(1),
    Temp_Status INTEGER,
    NTFSFileName TEXT
);

CREATE TABLE BackupAudit (
    ID INTEGER PRIMARY KEY,
    SetNameID INTEGER,
    StartTimeStamp DATETIME,
    DateStamp DATETIME,
    Status INTEGER,
    Transferred INTEGER,
    TransferredBytes DOUBLE
);

CREATE TABLE Catalog (
    ID INTEGER PRIMARY KEY,
    DateStamp DATETIME,
    SetNameID INTEGER,
    Extension VARCHAR(255),
    File TEXT,
    Restore INTEGER DEFAULT 0,
    Status INTEGER,
    Attributes TEXT,
    Filename TEXT,
    StoreMethod INTEGER,
    StoreName VARCHAR(255),
    LongPathID INTEGER,
    OrigSize DOUBLE,
    PrepSize DOUBLE,
    TrfResult INTEGER,
    PrepResult INTEGER,
    Patch INTEGER,
    FullPFolder TEXT,
    SubFolder VARCHAR(255),
    EncryptMethod INTEGER,
    Plugin VARCHAR(255),
    ModifiedDate DATETIME,
    PatchName VARCHAR(255),
    DependentFolder VARCHAR(255),
    LPathID INTEGER,
    PartialPurge VARCHAR(1),
    BackupLocation VARCHAR(255),
    [Delete] INTEGER DEFAULT 0
);

CREATE TABLE LongPaths (
    PathID INTEGER PRIMARY KEY,
    LongPath TEXT
);

CREATE TABLE LongPaths256 (
    LPathID INTEGER PRIMARY KEY,
    SourceFolder TEXT NOT NULL,
    SourceFile TEXT NOT NULL,
    DestFolder TEXT NOT NULL,
    DestFile TEXT NOT NULL
);

CREATE TABLE Preferences (
    TempPath VARCHAR(255) DEFAULT '',
    PatchRefPath VARCHAR(255) DEFAULT '',
    FTPLogin VARCHAR(255) DEFAULT '',
    FTPPassword VARCHAR(255) DEFAULT '',
    Authentication VARCHAR(255) DEFAULT '',
    FTPPort VARCHAR(10) DEFAULT '',
    ServerURL VARCHAR(255) DEFAULT '',
    OverridePW VARCHAR(255) DEFAULT '',
    HowHeard VARCHAR(255) DEFAULT ''
);

INSERT INTO Preferences DEFAULT VALUES;

CREATE TABLE Patch (
    ID INTEGER PRIMARY KEY,
    SetNameID INTEGER,
    CatalogID INTEGER,
    FileName TEXT,
    BasePatchName VARCHAR(255),
    PatchStatus INTEGER DEFAULT 0
);

CREATE VIEW FullCatalog AS
SELECT Catalog.ID, Catalog.DateStamp, Catalog.SetNameID, Catalog.Extension, Catalog.File, Catalog.Restore,
       Catalog.[Delete], Catalog.Status, Catalog.Attributes, Catalog.Filename, Catalog.StoreMethod, Catalog.StoreName,
       Catalog.LongPathID, Catalog.OrigSize, Catalog.PrepSize, Catalog.TrfResult, Catalog.PrepResult, Catalog.Patch,
       Catalog.FullPFolder, LongPaths.LongPath, ifnull(LongPaths.LongPath, Catalog.Filename) AS OrigName,
       SetNames.Name AS SetName, Catalog.SubFolder, Catalog.EncryptMethod, Catalog.Plugin, Catalog.ModifiedDate,
       Catalog.PatchName, Catalog.DependentFolder, Catalog.BackupLocation, Catalog.LPathID
FROM Catalog
INNER JOIN SetNames ON SetNames.ID = Catalog.SetNameID
LEFT JOIN LongPaths ON LongPaths.PathID = Catalog.LongPathID;
