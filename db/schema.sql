-- CalbeNor main (HR) database schema: tables the program uses but does not create itself in Mainserver.CreateTable.

CREATE TABLE ZFM_Machine (
    MachID numeric(18, 0) IDENTITY(1,1) NOT NULL PRIMARY KEY,
    MachName nvarchar(100) NULL,
    SN nvarchar(50) NULL,
    SN_Code nvarchar(500) NULL,
    Last_Time datetime NULL,
    ATTLOGStamp nvarchar(50) NULL,
    OPERLOGStamp nvarchar(50) NULL,
    PHOTOStamp nvarchar(50) NULL,
    USERINFOStamp nvarchar(50) NULL,
    BIODATAStamp nvarchar(50) NULL,
    DeviceType nvarchar(50) NULL,
    isNotFaceRegconize bit NULL DEFAULT (0),
    chkNewFW bit NULL DEFAULT (1),
    inbio bit NULL DEFAULT (0),
    chkNotUploadPhoto bit NULL DEFAULT (0),
    FPVersion nvarchar(10) NULL,
    FWVersion nvarchar(100) NULL,
    DeviceName nvarchar(100) NULL,
    IPAddress nvarchar(50) NULL,
    TransactionCount int NULL,
    UserCount int NULL,
    FPCount int NULL,
    FaceCount int NULL,
    PvCount int NULL,
    MaxFingerCount int NULL,
    MaxFaceCount int NULL,
    MaxFvCount int NULL,
    MaxPvCount int NULL,
    MainTime nvarchar(50) NULL,
    FlashSize nvarchar(50) NULL,
    FreeFlashSize nvarchar(50) NULL,
    Language nvarchar(50) NULL,
    UID nvarchar(200) NULL
)
GO

CREATE TABLE ZFM_ConfigServer (
    id numeric(18, 0) NOT NULL PRIMARY KEY,
    Path_server nvarchar(255) NULL,
    Ck_TigerDB bit NULL DEFAULT (0),
    Ck_LineNotifyImage bit NULL DEFAULT (0),
    UseTemp bit NULL DEFAULT (0),
    SendLang nvarchar(10) NULL
)
GO

CREATE TABLE ZFM_Case (
    Tcase int NULL
)
GO

CREATE TABLE ZFP_ExportFormat (
    ExportID numeric(18, 0) NOT NULL PRIMARY KEY,
    FormatText nvarchar(50) NULL
)
GO

CREATE TABLE ZFM_Cmb1 (
    Cmb1ID numeric(18, 0) NOT NULL PRIMARY KEY,
    Cmb1NameT nvarchar(255) NULL
)
GO

CREATE TABLE ZFM_Cmb2 (
    Cmb2ID numeric(18, 0) NOT NULL PRIMARY KEY,
    Cmb2NameT nvarchar(255) NULL
)
GO

CREATE TABLE ZFM_Position (
    PositionID numeric(18, 0) NOT NULL PRIMARY KEY,
    PositionNameT nvarchar(255) NULL
)
GO

CREATE TABLE ZFP_Person (
    PersonID numeric(18, 0) NOT NULL PRIMARY KEY,
    PersonCode nvarchar(50) NULL,
    PersonCardID numeric(18, 0) NULL,
    FnameT nvarchar(100) NULL,
    LnameT nvarchar(100) NULL,
    FnameE nvarchar(100) NULL,
    LnameE nvarchar(100) NULL,
    privilege_ nvarchar(10) NULL,
    pass_Word nvarchar(50) NULL,
    CardProx nvarchar(50) NULL,
    group_ nvarchar(10) NULL,
    TZ nvarchar(50) NULL,
    Cmb1ID numeric(18, 0) NULL,
    Cmb2ID numeric(18, 0) NULL,
    PositionID numeric(18, 0) NULL,
    UID nvarchar(200) NULL,
    BioPhotoPath nvarchar(255) NULL,
    CommitTimeBioPhoto datetime NULL,
    UserPicPath nvarchar(255) NULL,
    CommitTimeUserPic datetime NULL
)
GO

CREATE TABLE ZFP_Person_Machine (
    PersonCardID numeric(18, 0) NOT NULL,
    MachID numeric(18, 0) NOT NULL,
    CONSTRAINT PK_ZFP_Person_Machine PRIMARY KEY CLUSTERED (PersonCardID, MachID)
)
GO

CREATE TABLE ZFP_TimeInOut (
    PersonCardID numeric(18, 0) NOT NULL,
    MachID numeric(18, 0) NOT NULL,
    TimeInout datetime NOT NULL,
    InOutMode nvarchar(10) NULL,
    ID_TimeInout numeric(18, 0) IDENTITY(1,1) NOT NULL,
    VerifyMode numeric(18, 0) NULL,
    WorkCode nvarchar(50) NULL,
    CommitTime datetime NULL DEFAULT (getdate()),
    CONSTRAINT PK_ZFP_TimeInOut PRIMARY KEY CLUSTERED (PersonCardID, MachID, TimeInout)
)
GO

CREATE TABLE ZFP_OpLogManchine (
    MachID numeric(18, 0) NOT NULL,
    OPTime datetime NOT NULL,
    OptypeID numeric(18, 0) NOT NULL,
    Opt_ID numeric(18, 0) IDENTITY(1,1) NOT NULL,
    CommitTime datetime NULL DEFAULT (getdate()),
    CONSTRAINT PK_ZFP_OpLogManchine PRIMARY KEY CLUSTERED (MachID, OPTime, OptypeID)
)
GO

CREATE TABLE ZFP_BioTemplate (
    PersonCardID numeric(18, 0) NOT NULL,
    TemplateNo int NULL,
    BioType int NULL,
    TemplateIndex int NULL,
    ValidFlag int NULL,
    IsDuress int NULL,
    MajorVer int NULL,
    MinorVer int NULL,
    DataFormat int NULL,
    Template nvarchar(max) NULL
)
GO

CREATE TABLE ZFP_PersonFace (
    PersonCardID numeric(18, 0) NOT NULL,
    FID int NULL,
    Template nvarchar(max) NULL,
    Size_ int NULL,
    Valid_ int NULL
)
GO

CREATE TABLE ZFP_EnrollBio (
    PersonCardID numeric(18, 0) NULL,
    MachID numeric(18, 0) NULL,
    Remark nvarchar(50) NULL,
    CommitTime datetime NULL DEFAULT (getdate())
)
GO

CREATE TABLE ZFP_ShowPhoto (
    SN nvarchar(50) NULL,
    DateI datetime NULL,
    PersonCardID numeric(18, 0) NULL,
    PathFile nvarchar(255) NULL
)
GO

CREATE TABLE ZFP_CommanManchine (
    Cmd_ID numeric(18, 0) IDENTITY(1,1) NOT NULL PRIMARY KEY,
    MachID numeric(18, 0) NULL,
    CmdContent nvarchar(max) NULL,
    CmdCommitTime datetime NULL DEFAULT (getdate()),
    CmdTransTime datetime NULL,
    CmdOverTime datetime NULL,
    CmdReturn int NULL,
    User_id numeric(18, 0) NULL
)
GO

CREATE TABLE ZFP_Door (
    MachID numeric(18, 0) NOT NULL,
    DoorNo numeric(18, 0) NOT NULL,
    LockOpenDuration int NULL,
    Sensor_delay int NULL,
    VerifyMode int NULL,
    DoorActiveTimeZone int NULL,
    DoorPassageModeTimeZone int NULL,
    DoorSensorType int NULL,
    CONSTRAINT PK_ZFP_Door PRIMARY KEY CLUSTERED (MachID, DoorNo)
)
GO

INSERT INTO ZFM_ConfigServer (id, Path_server, Ck_TigerDB, Ck_LineNotifyImage, UseTemp, SendLang)
VALUES (1, '/tmp/calbenor/photo', 0, 0, 0, 'E')
GO

INSERT INTO ZFM_Case (Tcase) VALUES (1)
GO

INSERT INTO ZFP_ExportFormat (ExportID, FormatText) VALUES (4, '00000')
GO
