-- SellaVex database schema (T-SQL): every table and column the program in src/ uses.
-- Plain types: bit for flags, datetime for dates, nvarchar/int/float/varbinary otherwise;
-- photos are stored as file names. IDENTITY only where the code inserts without a key.
-- A DEFAULT is given where a NULL would throw in the program or make a filter skip the row.
-- No seed rows. ZFP_ExportFormat ExportID=4 and ZFM_Case have a default in the code when their
-- row is missing; the row ZFM_ConfigServer id=1 must be inserted (README), since the EHome ports
-- and addresses come only from it.

-------------------------------------------------------------------------------
-- Devices
-------------------------------------------------------------------------------
CREATE TABLE ZFM_Machine (
    MachID           int IDENTITY(1,1) NOT NULL PRIMARY KEY, -- insert leaves it out (C_MachineEHome.vb:102)
    MachName         nvarchar(100) NULL,
    SN               nvarchar(50)  NULL,      -- lookup key for EHome devices (C_MachineEHome.vb:48)
    SN_Code          nvarchar(100) NULL,      -- registration code, checked by HexEncrypt
    IPAddress        nvarchar(100) NULL,      -- EHome: device ID; SDK devices: IP (C_Machine.vb:26)
    IPAddress2       nvarchar(50)  NULL,      -- real IP (HTTP relog); written by C_Info.Save_LastTime
    Port             int           NULL,      -- read as text, then UInt16.TryParse (C_Machine.vb:31,105)
    UserName         nvarchar(50)  NULL,
    PWD              nvarchar(50)  NULL,
    chkCard          bit NOT NULL DEFAULT 0,
    chkFinger        bit NOT NULL DEFAULT 0,
    DeviceType       nvarchar(10)  NULL,      -- 'att' (insert default) or 'acc'
    TypeRelog        int           NULL DEFAULT 1,
    Remark           nvarchar(255) NULL,
    UID              nvarchar(100) NULL,      -- LINE Notify token for the device ("where UID <> ''")
    Last_Time        datetime      NULL,      -- set to getdate() by many UPDATEs
    UserCount        int           NULL,      -- C_Info.Save_LastTime writes numeric text via @Value
    FaceCount        int           NULL,      -- same
    TransactionCount int           NULL,      -- same; C_XML.vb:162 writes a float param
    FWVersion        nvarchar(100) NULL       -- 'V1.0 build xxx 2020-01-01'
);

-------------------------------------------------------------------------------
-- Command queue (rows are inserted by something outside this program)
-------------------------------------------------------------------------------
CREATE TABLE ZFP_CommanManchine (
    Cmd_ID       int IDENTITY(1,1) NOT NULL PRIMARY KEY,   -- ORDER BY Cmd_ID, WHERE Cmd_ID=<n>
    MachID       int           NOT NULL,
    CmdName      nvarchar(50)  NULL,          -- 'relog','senduser','getuser',... (C_LoadComman.vb:185-260)
    CmdContent   nvarchar(500) NULL,          -- 'senduser=<card>', 'relog=<start>,<end>', 'allsenduser'
    CmdTransTime datetime      NULL,          -- NULL = pending; set to getdate() when taken
    CmdOverTime  datetime      NULL,
    CmdReturn    int           NULL,
    statusDel    bit NOT NULL DEFAULT 0       -- every "pending" filter but C_LoadComman's has statusDel=0
);

CREATE TABLE ZFP_TmpRelog (                   -- retry counter for relog commands
    Cmd_ID int NOT NULL PRIMARY KEY,          -- inserted explicitly (C_Relog.vb:696); also compared with '<text>'
    no_    int NULL
);

-------------------------------------------------------------------------------
-- People
-------------------------------------------------------------------------------
CREATE TABLE ZFP_Person (
    PersonID           int NOT NULL PRIMARY KEY, -- NOT identity: inserted explicitly, either max+1
                                                 -- (C_GetPerson.vb:773-792) or Val(card id)
                                                 -- (C_getUserMachineToDB.vb:263)
    PersonCode         nvarchar(50)  NULL,
    PersonCardID       nvarchar(50)  NOT NULL,   -- employee number; join key everywhere
    FnameE             nvarchar(100) NULL,
    LnameE             nvarchar(100) NULL,       -- via 'Lname{0}' with SendLang='E' (C_LineAPINotifyPlus.vb:411)
    FnameT             nvarchar(100) NULL,
    LnameT             nvarchar(100) NULL,
    pass_Word          nvarchar(50)  NULL,
    Cmb1ID             int NULL,                 -- department; join to ZFM_Cmb1
    Cmb2ID             int NULL,
    PositionID         int NULL,
    StartDate          datetime NULL,
    EndDate            datetime NULL,
    CardProx           nvarchar(50)  NULL DEFAULT '', -- DBNull breaks C_DelFace.vb:31 / C_DeleteUser.vb:60,149
    privilege_         int NULL,                 -- 14 = local UI right, else 0
    UID                nvarchar(100) NULL,       -- personal LINE token
    BioPhotoPath       nvarchar(255) NULL,       -- '/pers/biophoto/<id>.jpg'
    CommitTimeBioPhoto datetime NULL
);

CREATE TABLE ZFP_Person_Machine (
    PersonCardID nvarchar(50) NOT NULL,
    MachID       int          NOT NULL,
    -- The key is implied: C_GetPerson.vb:760 inserts the link again for every existing
    -- person and ignores the error, and the joins would return duplicate people without it.
    PRIMARY KEY (PersonCardID, MachID)
);

CREATE TABLE ZFP_BioTemplate (                -- fingerprints
    PersonCardID  nvarchar(50)   NOT NULL,
    TemplateNo    int            NOT NULL,    -- finger id (byte); written as text, compared with '<n>'
    TemplateIndex int            NULL,        -- only in one SELECT list (C_sendFinger.vb:57)
    Template      varbinary(max) NULL,        -- Byte(): "VB" param in (C_getFinger.vb:137), Byte() out (C_sendFinger.vb:67)
    BioType       int            NULL         -- literal 1
);

CREATE TABLE ZFM_Cmb1 (                       -- department, with group LINE token
    Cmb1ID int NOT NULL PRIMARY KEY,
    UID    nvarchar(100) NULL
);

-------------------------------------------------------------------------------
-- Access levels, doors, schedules
-------------------------------------------------------------------------------
CREATE TABLE ZFP_Level (
    LevelID    int NOT NULL PRIMARY KEY,
    TimeZoneID int NULL
);
CREATE TABLE ZFP_Level_Door (
    LevelID int NOT NULL,
    DoorID  int NOT NULL
);
CREATE TABLE ZFP_Level_Person (
    LevelID      int          NOT NULL,
    PersonCardID nvarchar(50) NOT NULL
);
CREATE TABLE ZFP_Door (
    DoorID int NOT NULL PRIMARY KEY,
    MachID int NULL
);

CREATE TABLE ZFM_TimeZone (                   -- weekly plan: 7 days x 3 segments, 'HH:mm' text
    TimeZoneID         int NOT NULL PRIMARY KEY,
    chkUseHolidayType2 bit NOT NULL DEFAULT 0, -- compared "= True" (C_AccessControl.vb:133)
    monday_start1    nvarchar(5) NULL DEFAULT '00:00', monday_end1    nvarchar(5) NULL DEFAULT '00:00',
    monday_start2    nvarchar(5) NULL DEFAULT '00:00', monday_end2    nvarchar(5) NULL DEFAULT '00:00',
    monday_start3    nvarchar(5) NULL DEFAULT '00:00', monday_end3    nvarchar(5) NULL DEFAULT '00:00',
    tuesday_start1   nvarchar(5) NULL DEFAULT '00:00', tuesday_end1   nvarchar(5) NULL DEFAULT '00:00',
    tuesday_start2   nvarchar(5) NULL DEFAULT '00:00', tuesday_end2   nvarchar(5) NULL DEFAULT '00:00',
    tuesday_start3   nvarchar(5) NULL DEFAULT '00:00', tuesday_end3   nvarchar(5) NULL DEFAULT '00:00',
    wednesday_start1 nvarchar(5) NULL DEFAULT '00:00', wednesday_end1 nvarchar(5) NULL DEFAULT '00:00',
    wednesday_start2 nvarchar(5) NULL DEFAULT '00:00', wednesday_end2 nvarchar(5) NULL DEFAULT '00:00',
    wednesday_start3 nvarchar(5) NULL DEFAULT '00:00', wednesday_end3 nvarchar(5) NULL DEFAULT '00:00',
    thursday_start1  nvarchar(5) NULL DEFAULT '00:00', thursday_end1  nvarchar(5) NULL DEFAULT '00:00',
    thursday_start2  nvarchar(5) NULL DEFAULT '00:00', thursday_end2  nvarchar(5) NULL DEFAULT '00:00',
    thursday_start3  nvarchar(5) NULL DEFAULT '00:00', thursday_end3  nvarchar(5) NULL DEFAULT '00:00',
    friday_start1    nvarchar(5) NULL DEFAULT '00:00', friday_end1    nvarchar(5) NULL DEFAULT '00:00',
    friday_start2    nvarchar(5) NULL DEFAULT '00:00', friday_end2    nvarchar(5) NULL DEFAULT '00:00',
    friday_start3    nvarchar(5) NULL DEFAULT '00:00', friday_end3    nvarchar(5) NULL DEFAULT '00:00',
    saturday_start1  nvarchar(5) NULL DEFAULT '00:00', saturday_end1  nvarchar(5) NULL DEFAULT '00:00',
    saturday_start2  nvarchar(5) NULL DEFAULT '00:00', saturday_end2  nvarchar(5) NULL DEFAULT '00:00',
    saturday_start3  nvarchar(5) NULL DEFAULT '00:00', saturday_end3  nvarchar(5) NULL DEFAULT '00:00',
    sunday_start1    nvarchar(5) NULL DEFAULT '00:00', sunday_end1    nvarchar(5) NULL DEFAULT '00:00',
    sunday_start2    nvarchar(5) NULL DEFAULT '00:00', sunday_end2    nvarchar(5) NULL DEFAULT '00:00',
    sunday_start3    nvarchar(5) NULL DEFAULT '00:00', sunday_end3    nvarchar(5) NULL DEFAULT '00:00'
);

CREATE TABLE ZFM_Holiday (
    HolidayID   int NOT NULL PRIMARY KEY,
    HolidayType int NULL,                     -- holiday group number (1 or 2)
    StartDate   datetime NULL,
    EndDate     datetime NULL,
    time_start1 nvarchar(5) NULL DEFAULT '00:00', time_end1 nvarchar(5) NULL DEFAULT '00:00',
    time_start2 nvarchar(5) NULL DEFAULT '00:00', time_end2 nvarchar(5) NULL DEFAULT '00:00',
    time_start3 nvarchar(5) NULL DEFAULT '00:00', time_end3 nvarchar(5) NULL DEFAULT '00:00'
);

-------------------------------------------------------------------------------
-- Logs written by the program (insert only; none has a key the code uses)
-------------------------------------------------------------------------------
CREATE TABLE ZFP_TimeInOut (                  -- attendance punches
    PersonCardID nvarchar(50)  NOT NULL,
    MachID       int           NOT NULL,
    TimeInout    datetime      NOT NULL,      -- seconds zeroed unless UseSecound
    InOutMode    int           NULL,          -- '0'..'6' sent as text
    VerifyMode   int           NULL,
    WorkCode     nvarchar(100) NULL,          -- event name, e.g. 'FACE_VERIFY_PASS'
    Temperature  nvarchar(20)  NULL           -- always sent as text ('', '36.55', '0')
);

CREATE TABLE ZFP_Evenlog (                    -- every device event
    MachID       int           NOT NULL,
    TimeInout    datetime      NOT NULL,
    LogName      nvarchar(100) NULL,
    PersonCardID nvarchar(50)  NULL
);

CREATE TABLE ZFP_ShowPhoto (
    SN           nvarchar(50)  NULL,
    DateI        datetime      NULL,
    PersonCardID nvarchar(50)  NULL,
    PathFile     nvarchar(255) NULL,          -- file name only, not image bytes
    MachID       int           NULL
);

CREATE TABLE ZFM_Temperature (
    MachID         int           NOT NULL,
    TimeInout      datetime      NOT NULL,
    LogName        nvarchar(100) NULL,
    PersonCardID   nvarchar(50)  NULL,
    Temperature    nvarchar(20)  NULL,        -- text: '36.5' etc.
    TemperaturePic nvarchar(255) NULL,        -- file name, not bytes
    Mask           nvarchar(20)  NULL         -- 'With Mask' / 'Without Mask' / 'unknown' / 'Unknow Behavior '
);

-------------------------------------------------------------------------------
-- Settings read once per database (C_DataBase.CheckDataBase)
-------------------------------------------------------------------------------
CREATE TABLE ZFM_ConfigServer (
    id                 int NOT NULL PRIMARY KEY, -- row id=1 is read
    Path_server        nvarchar(255) NULL,       -- photo root; \pers\biophoto, \pers\userpic are created under it
    Ck_TigerDB         bit NOT NULL DEFAULT 0,   -- "= True"; a NULL throws and skips the rest
    SendLang           nvarchar(2)   NULL DEFAULT 'E', -- picks FnameE/LnameE or FnameT/LnameT
    chkLinePerson      bit NOT NULL DEFAULT 0,
    chkLineCmb         bit NOT NULL DEFAULT 0,
    chkLineMach        bit NOT NULL DEFAULT 0,
    chkUnRegisPerson   bit NOT NULL DEFAULT 0,
    TempOver           nvarchar(10)  NULL DEFAULT '', -- put into a String, later Val(); a NULL resets chkUnRegisPerson
    Ck_LineNotifyImage bit NOT NULL DEFAULT 0,
    IP_server          nvarchar(100) NULL,       -- EHome: address the server listens on / tells devices (Mainserver.getIPfromDB)
    Port_server        int           NULL,       -- EHome CMS (registration) port
    IP_Cloud           nvarchar(100) NULL,       -- public address given to devices
    EhomeKey           nvarchar(100) NULL,       -- EHome key
    HttpPort           int           NULL        -- port of the HTTP trigger listener (Client_Tcp)
);

CREATE TABLE ZFP_ExportFormat (
    ExportID   int NOT NULL PRIMARY KEY,      -- row ExportID=4 is read
    FormatText nvarchar(50) NULL              -- e.g. '00000': its length sets the card-id zero padding
);

CREATE TABLE ZFM_Case (
    Tcase int NULL                            -- 'select top 1 *', Val() -> Ck_Case
);
