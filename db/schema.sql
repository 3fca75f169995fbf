-- Database of the secMng toolset (001 secMngService, 002 secMngServiceUI, 003 ixteNia):
-- run this script in the main application's database (the Initial Catalog of SQL_Connect).
-- PC: the computers; AdminQueue: the steps of each computer's update queue (rows with
-- PcID = -(PC.ID + 1000000) and ActionID -1 hold the version of the main application in Info1);
-- Param: stored settings and requests (ID 11 LockOnStartup, 1000000 + PcID shut-down request).

CREATE TABLE PC (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PC_Name nvarchar(255) NOT NULL,
    IPaddress nvarchar(50) NULL
);

CREATE TABLE AdminQueue (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ExecOrder int NULL,
    ActionID int NULL,
    TypeID int NULL,
    CmdText nvarchar(1000) NULL,
    PcID int NULL,
    StatusID int NULL,
    RequesterID int NULL,
    ExpirationDate datetime NULL,
    CreationDate datetime NULL,
    LastUpdateDate datetime NULL,
    WaitOnCompletion bit NULL,
    CmdArguments nvarchar(1000) NULL,
    ExecutePath nvarchar(1000) NULL,
    SourcePath nvarchar(1000) NULL,
    UserName nvarchar(255) NULL,
    UserPassword nvarchar(255) NULL,
    SourceIP nvarchar(255) NULL,
    SourcePort nvarchar(50) NULL,
    ShortInfo nvarchar(max) NULL,
    Info nvarchar(max) NULL,
    Info1 nvarchar(1000) NULL,
    Info2 nvarchar(max) NULL,
    Info3 nvarchar(1000) NULL,
    GraceMinutes int NULL,
    RetryCount int NULL,
    RestartBeforeExecute bit NULL,
    AutoLogin bit NULL,
    RunOnStartup bit NULL,
    RunWithUI bit NULL,
    FileNotInDir bit NULL,
    WinP nvarchar(255) NULL,
    WinU nvarchar(255) NULL,
    WinDomainName nvarchar(255) NULL
);

CREATE TABLE Param (
    ID int NOT NULL PRIMARY KEY,
    Descr nvarchar(255) NULL,
    Value nvarchar(1000) NULL
);
