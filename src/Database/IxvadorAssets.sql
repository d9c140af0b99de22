-- The Ixvador Assets database (IxvadorAssets): the help desk's and the asset register's tables,
-- the copies of the SMS inventory that the synchronisations compare (*_TMP filled by the copy
-- packages, *_DATA and SoftwareProduct/SoftwareInventory filled by the commit packages), the two
-- numbering procedures, and the rows a job needs before it can run.
-- Run against the IxvadorAssets database. Batches are separated by GO lines.
-- Keys the code writes itself (AssetID, CallID, ActionCount, AssetActionCount) are plain INT;
-- IDENTITY is used only where the code inserts without the key and reads it back via @@IDENTITY
-- (TemplateID, AssetManufacturerID) or never names the key at all.

-- Numbering ------------------------------------------------------------------------------------

-- One row, RecID = 1. Each column holds the last number issued: CallID, ActionCount and
-- CallActionID by the SystemService (or the legacy fallback in ZenleVioSystemTools), AssetID and
-- AssetActionCount by the two procedures below.
CREATE TABLE dbo.tbl_Counters (
    RecID INT NOT NULL PRIMARY KEY,
    CallID INT,
    ActionCount INT,
    CallActionID INT,
    AssetID INT,
    AssetActionCount INT
)
GO

CREATE PROCEDURE sp_GetNextIxvadorAssetID @AssetID INT OUTPUT AS
UPDATE tbl_Counters SET AssetID = AssetID + 1 WHERE RecID = 1
SELECT @AssetID = AssetID FROM tbl_Counters WHERE RecID = 1
GO

CREATE PROCEDURE sp_GetNextIxvadorAssetActionCount @AssetActionCount INT OUTPUT AS
UPDATE tbl_Counters SET AssetActionCount = AssetActionCount + 1 WHERE RecID = 1
SELECT @AssetActionCount = AssetActionCount FROM tbl_Counters WHERE RecID = 1
GO

-- System labels: SystemLabel is the key LoadSystemLabels maps to CustomLabel.
CREATE TABLE dbo.tbl_SystemLabels (
    SystemLabel NVARCHAR(50) NOT NULL PRIMARY KEY,
    CustomLabel NVARCHAR(100)
)
GO

-- Help desk: users and look-ups ------------------------------------------------------------------

CREATE TABLE dbo.tbl_Users (
    UserID INT NOT NULL PRIMARY KEY,
    FirstName NVARCHAR(50),
    LastName NVARCHAR(50),
    Email NVARCHAR(255)
)
GO

CREATE TABLE dbo.tbl_CallType (
    CallTypeID INT NOT NULL PRIMARY KEY,
    CallTypeTitle NVARCHAR(100)
)
GO

CREATE TABLE dbo.tbl_ReceivedBy (
    ReceivedByID INT NOT NULL PRIMARY KEY,
    ReceivedByTitle NVARCHAR(100)
)
GO

CREATE TABLE dbo.tbl_CallStatus (
    CallStatusID INT NOT NULL PRIMARY KEY,
    CallStatusTitle NVARCHAR(100)
)
GO

CREATE TABLE dbo.tbl_SolutionTypes (
    SolutionTypeID INT NOT NULL PRIMARY KEY,
    SolutionTypeText NVARCHAR(100)
)
GO

-- Skill groups (a call's GroupID).
CREATE TABLE dbo.tbl_Groups (
    GroupID INT NOT NULL PRIMARY KEY,
    GroupName NVARCHAR(100)
)
GO

-- Call classification keys: a call's Key1, Key2 and Key3.
CREATE TABLE dbo.tbl_PrimaryKeys (
    PrimaryKeyID INT NOT NULL PRIMARY KEY,
    PrimaryKey NVARCHAR(100)
)
GO

CREATE TABLE dbo.tbl_SecondaryKeys (
    SecondaryKeyID INT NOT NULL PRIMARY KEY,
    SecondaryKey NVARCHAR(100)
)
GO

CREATE TABLE dbo.tbl_TertiaryKeys (
    TertiaryKeyID INT NOT NULL PRIMARY KEY,
    TertiaryKey NVARCHAR(100)
)
GO

-- Call audit action names (tbl_CallAudit.ActionID).
CREATE TABLE dbo.tbl_CallActions (
    ActionID INT NOT NULL PRIMARY KEY,
    ActionName NVARCHAR(100)
)
GO

-- Help desk: queues ------------------------------------------------------------------------------

-- A queue's mail settings (QueueDetails.GetQueueDetails) and its working hours
-- (ZenleVioSystemTools.Get_DueDate). The *Subject/*Message pairs are mail texts with [TAG]s.
CREATE TABLE dbo.tbl_Queues (
    QueueID INT NOT NULL PRIMARY KEY,
    QueueName NVARCHAR(100),
    QueueDesc NVARCHAR(255),
    PrimaryDisplayName NVARCHAR(100),
    PrimaryAddress NVARCHAR(255),
    SecondaryDisplayName NVARCHAR(100),
    SecondaryAddress NVARCHAR(255),
    PriorityStart INT,
    QueueStatus BIT,
    OpenConfirmationOnAutoLog BIT,
    QueueSignature NTEXT,
    QWSubject NVARCHAR(255),
    QWMessage NTEXT,
    GWSubject NVARCHAR(255),
    GWMessage NTEXT,
    CWSubject NVARCHAR(255),
    CWMessage NTEXT,
    DDSubject NVARCHAR(255),
    DDMessage NTEXT,
    DDAlert INT,
    ESDSubject NVARCHAR(255),
    ESDMessage NTEXT,
    ESDAlert INT,
    CAASubject NVARCHAR(255),
    CAAMessage NTEXT,
    ESubject NVARCHAR(255),
    EMessage NTEXT,
    ANSubject NVARCHAR(255),
    ANMessage NTEXT,
    AENSubject NVARCHAR(255),
    AENMessage NTEXT,
    StartHour INT,
    StartMin INT,
    EndHour INT,
    EndMin INT,
    OnlyWeekdays BIT
)
GO

-- Minutes allowed per queue and priority; AbsoluteMins 1 = calendar minutes, 0 = working minutes.
CREATE TABLE dbo.tbl_QueueDueDates (
    QueueID INT NOT NULL,
    PriorityID INT NOT NULL,
    NumMins INT,
    AbsoluteMins BIT
)
GO

-- A queue's open-confirmation mail; the BIT columns say which call details it shows.
CREATE TABLE dbo.tbl_OpenConfirmation (
    QueueID INT NOT NULL PRIMARY KEY,
    Subject NVARCHAR(255),
    Message NTEXT,
    CallNumber BIT,
    TimeLogged BIT,
    HDOperator BIT,
    Problem BIT,
    Description BIT,
    HDQueue BIT,
    HDSkillGroup BIT,
    HDUser BIT,
    Priority BIT
)
GO

-- Help desk: calls -------------------------------------------------------------------------------

-- CallID comes from the numbering service. CallType and ReceivedBy hold IDs (tbl_CallType,
-- tbl_ReceivedBy); Subject is the call's problem text.
CREATE TABLE dbo.tbl_Calls (
    CallID INT NOT NULL PRIMARY KEY,
    CallPID INT,
    SiteID INT,
    SysReplication INT,
    HDUserID INT,
    DateEntered DATETIME,
    LastUpdated DATETIME,
    Closed DATETIME,
    PerformedOn DATETIME,
    DateStarted DATETIME,
    ResUserID INT,
    ElapsedTime INT,
    CallType INT,
    ReceivedBy INT,
    CallStatusID INT,
    Subject NVARCHAR(255),
    Description NTEXT,
    HotNewsID INT,
    SolutionTypeID INT,
    Solution NTEXT,
    PriorityID INT,
    Key1 INT,
    Key2 INT,
    Key3 INT,
    DueDate DATETIME,
    EstSolDate DATETIME,
    QueueID INT,
    GroupID INT,
    UserID INT,
    Notification INT,
    EmailNotification BIT,
    ClosedOnCall BIT,
    DueDateNotification BIT,
    EstSolDateNotification BIT,
    OpenNotificationOnLog BIT,
    CloseNotificationOnLog BIT,
    CallLocked INT,
    CompanyName NVARCHAR(100),
    CompanyID INT,
    ContactID INT,
    FirstName NVARCHAR(50),
    LastName NVARCHAR(50),
    Email NVARCHAR(255),
    Username NVARCHAR(100),
    Phone NVARCHAR(50),
    Division NVARCHAR(100),
    Department NVARCHAR(100),
    Location NVARCHAR(100),
    Computer NVARCHAR(100),
    ReqCompanyName NVARCHAR(100),
    ReqCompanyID INT,
    ReqContactID INT,
    ReqFirstName NVARCHAR(50),
    ReqLastName NVARCHAR(50),
    ReqEmail NVARCHAR(255),
    ReqUsername NVARCHAR(100),
    ReqPhone NVARCHAR(50),
    ReqDivision NVARCHAR(100),
    ReqDepartment NVARCHAR(100),
    ReqLocation NVARCHAR(100),
    ReqComputer NVARCHAR(100)
)
GO

-- One row per new call (CallDetails.SetCallDetails); the triggers are escalation times.
CREATE TABLE dbo.tbl_CallEscalations (
    EscalationID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CallID INT NOT NULL,
    SiteID INT,
    Trigger1 DATETIME,
    Trigger2 DATETIME,
    Trigger3 DATETIME,
    Trigger4 DATETIME,
    Trigger5 DATETIME,
    Trigger6 DATETIME,
    Trigger7 DATETIME,
    Trigger8 DATETIME,
    Trigger9 DATETIME,
    Trigger10 DATETIME,
    SysReplication INT
)
GO

-- TemplateID is read back through @@IDENTITY after the insert (CallTemplateDetails).
CREATE TABLE dbo.tbl_CallTemplates (
    TemplateID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TemplateName NVARCHAR(100),
    HDUserID INT,
    DateEntered DATETIME,
    LastUpdated DATETIME,
    CallType INT,
    ReceivedBy INT,
    CallStatusID INT,
    Subject NVARCHAR(255),
    Description NTEXT,
    SolutionTypeID INT,
    Solution NTEXT,
    PriorityID INT,
    Key1 INT,
    Key2 INT,
    Key3 INT,
    QueueID INT,
    GroupID INT,
    UserID INT,
    CompanyName NVARCHAR(100),
    CompanyID INT,
    ContactID INT,
    FirstName NVARCHAR(50),
    LastName NVARCHAR(50),
    Email NVARCHAR(255),
    Username NVARCHAR(100),
    Phone NVARCHAR(50),
    Division NVARCHAR(100),
    Department NVARCHAR(100),
    Location NVARCHAR(100),
    Computer NVARCHAR(100),
    ReqCompanyName NVARCHAR(100),
    ReqCompanyID INT,
    ReqContactID INT,
    ReqFirstName NVARCHAR(50),
    ReqLastName NVARCHAR(50),
    ReqEmail NVARCHAR(255),
    ReqUsername NVARCHAR(100),
    ReqPhone NVARCHAR(50),
    ReqDivision NVARCHAR(100),
    ReqDepartment NVARCHAR(100),
    ReqLocation NVARCHAR(100),
    ReqComputer NVARCHAR(100)
)
GO

-- Call audit entries (ActionDetails). ActionCount comes from the numbering service; TimeWorked
-- is in seconds; UserID is the help-desk user who made the entry.
CREATE TABLE dbo.tbl_CallAudit (
    ActionCount INT NOT NULL PRIMARY KEY,
    CallID INT,
    LinkID INT,
    SiteID INT,
    ActionID INT,
    ActionDate DATETIME,
    UserID INT,
    Description NTEXT,
    MailFrom NVARCHAR(255),
    MailTo NVARCHAR(1000),
    MailCc NVARCHAR(1000),
    MailBcc NVARCHAR(1000),
    Subject NVARCHAR(255),
    Notes NTEXT,
    PerformedOn DATETIME,
    TimeWorked INT,
    ResUserID INT,
    SendMail BIT,
    IsUnRead BIT,
    SysReplication INT
)
GO

-- Attachments uploaded under UpdateGUID before their audit entry exists; CommitAttachments sets
-- ActionCount.
CREATE TABLE dbo.tbl_CallAuditAttach (
    AttachID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ActionCount INT,
    UpdateGUID NVARCHAR(50),
    FileName NVARCHAR(255)
)
GO

-- Assets linked to calls; Removed = 1 flags an unlinked asset (the row is kept).
CREATE TABLE dbo.tbl_CallAssets (
    CallAssetID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CallID INT NOT NULL,
    SiteID INT,
    AssetID INT NOT NULL,
    Removed BIT,
    SysReplication INT
)
GO

-- Asset register -------------------------------------------------------------------------------

-- AssetID comes from sp_GetNextIxvadorAssetID. SMSID is the SMS MachineID of a PC (types 21,
-- 23, 24) or the SMS ProductId of a software product (type 26); LocaleID is a product's
-- language. JobTitle and the B-prefixed columns are the assigned-to person's details.
-- SyncState and LastLoggedOnUser drive the assigned-to updates (CheckAssignedTo).
CREATE TABLE dbo.tbl_IxvadorAssets (
    AssetID INT NOT NULL PRIMARY KEY,
    AssetPID INT,
    SMSID INT,
    SiteID INT,
    DateEntered DATETIME,
    LastUpdated DATETIME,
    AssetDisplayID NVARCHAR(255),
    AssetTag NVARCHAR(50),
    AssetTypeID INT,
    AssetManufacturerID INT,
    AssetStatusID INT,
    LocaleID INT,
    Quantity INT,
    SMSQuantity INT,
    SerialNumber NVARCHAR(100),
    Model NVARCHAR(100),
    Location NVARCHAR(100),
    Configuration NTEXT,
    Notes NTEXT,
    IsComputer BIT,
    ComputerName NVARCHAR(100),
    PurchaseDate DATETIME,
    PurchasePrice MONEY,
    PurchaseInvoice NVARCHAR(50),
    Supplier NVARCHAR(100),
    SupplierID INT,
    SaleDate DATETIME,
    SalePrice MONEY,
    SaleInvoice NVARCHAR(50),
    SoldTo NVARCHAR(100),
    SoldToID INT,
    CurrentValue MONEY,
    TotalServiceCost MONEY,
    TotalDepreciation MONEY,
    IsUnderWarranty BIT,
    WarrantyStartDate DATETIME,
    WarrantyExpiryDate DATETIME,
    WarrantyTypeID INT,
    WarrantyDetails NTEXT,
    IsBeingServiced BIT,
    LeasedFrom NVARCHAR(100),
    LeaseSchedule NVARCHAR(100),
    LeaseStartDate DATETIME,
    LeaseExpiryDate DATETIME,
    CompanyID INT,
    ContactID INT,
    Title NVARCHAR(50),
    FirstName NVARCHAR(50),
    MiddleName NVARCHAR(50),
    Surname NVARCHAR(50),
    KnownAs NVARCHAR(50),
    JobTitle NVARCHAR(100),
    Company NVARCHAR(100),
    BOrg1 NVARCHAR(100),
    BOrg2 NVARCHAR(100),
    BOrg3 NVARCHAR(100),
    BOrg4 NVARCHAR(100),
    BLocation NVARCHAR(100),
    BExtension NVARCHAR(20),
    BPhone NVARCHAR(50),
    BFax NVARCHAR(50),
    BMobile NVARCHAR(50),
    BEmail NVARCHAR(255),
    SysReplication INT,
    SyncState INT,
    LastLoggedOnUser NVARCHAR(100)
)
GO

-- ModuleTypeID: 1 hardware, 2 software.
CREATE TABLE dbo.tbl_IxvadorAssetTypes (
    AssetTypeID INT NOT NULL PRIMARY KEY,
    AssetType NVARCHAR(100),
    ModuleTypeID INT
)
GO

-- AssetManufacturerID is read back through @@IDENTITY after the insert (GetAssetManufacturerID).
CREATE TABLE dbo.tbl_IxvadorAssetManufacturer (
    AssetManufacturerID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AssetManufacturer NVARCHAR(255)
)
GO

CREATE TABLE dbo.tbl_IxvadorAssetStatus (
    AssetStatusID INT NOT NULL PRIMARY KEY,
    AssetStatus NVARCHAR(100)
)
GO

CREATE TABLE dbo.tbl_IxvadorAssetSupplier (
    SupplierID INT NOT NULL PRIMARY KEY,
    Supplier NVARCHAR(100)
)
GO

CREATE TABLE dbo.tbl_IxvadorAssetSoldTo (
    SoldToID INT NOT NULL PRIMARY KEY,
    SoldTo NVARCHAR(100)
)
GO

CREATE TABLE dbo.tbl_IxvadorAssetWarrantyTypes (
    WarrantyTypeID INT NOT NULL PRIMARY KEY,
    WarrantyType NVARCHAR(100)
)
GO

-- Asset audit trail (IxvadorAsset_AuditLog). AssetActionCount comes from
-- sp_GetNextIxvadorAssetActionCount; LoggedByID is a tbl_Users.UserID.
CREATE TABLE dbo.tbl_IxvadorAssetAuditLog (
    AssetActionCount INT NOT NULL PRIMARY KEY,
    AssetID INT,
    SiteID INT,
    ActionID INT,
    ActionDate DATETIME,
    LoggedByID INT,
    Description NTEXT,
    SysReplication INT
)
GO

-- Asset audit action names: the category codes GenerateAuditLogs writes.
CREATE TABLE dbo.tbl_IxvadorAssetActions (
    ActionID INT NOT NULL PRIMARY KEY,
    ActionName NVARCHAR(100)
)
GO

-- What a synchronisation reports; Status 1 with a TemplateID logs a call from that template.
CREATE TABLE dbo.tbl_IxvadorAsset_Exceptions (
    AssetExceptionID INT NOT NULL PRIMARY KEY,
    AssetException NVARCHAR(100),
    AssetExceptionDescription NVARCHAR(255),
    TemplateID INT,
    Status BIT
)
GO

-- Licence monitoring of a software product asset (type 26). LicenseFiles is a comma-separated
-- list of file names whose installs count as licences used.
CREATE TABLE dbo.tbl_IxvadorAsset_SMS_Software (
    AssetID INT NOT NULL PRIMARY KEY,
    Licenses INT,
    LicensesDetected INT,
    LicenseFiles NVARCHAR(1000),
    CheckLicenses BIT
)
GO

-- Licence totals of a software group asset (type 29), summed over its type 26 children.
CREATE TABLE dbo.tbl_IxvadorAsset_SMS_Software_Group (
    AssetID INT NOT NULL PRIMARY KEY,
    Licenses INT,
    LicensesDetected INT,
    CheckLicenses BIT
)
GO

-- Noise filter of a software product: 1 reports added/removed installs and licence over-use,
-- 2 reports added/removed installs only; no row (or any other value) reports nothing.
CREATE TABLE dbo.tbl_IxvadorAsset_SMS_Software_Noise (
    AssetID INT NOT NULL PRIMARY KEY,
    NoiseFilterID INT
)
GO

-- Copies of the SMS inventory --------------------------------------------------------------------
-- *_TMP: the snapshot just copied from SMS (packages PC_Data_SMS_To_IxvadorAssets and
-- Software_Data_SMS_To_IxvadorAssets). *_DATA, SoftwareProduct and SoftwareInventory: the
-- snapshot committed at the end of the previous run (the Commit_* packages). Same columns as
-- the SMS tables.

CREATE TABLE dbo.Computer_System_TMP (
    MachineID INT NOT NULL,
    InstanceKey INT,
    Name0 NVARCHAR(64),
    Domain0 NVARCHAR(64),
    Manufacturer00 NVARCHAR(100),
    Model0 NVARCHAR(100),
    UserName0 NVARCHAR(100),
    SystemType0 NVARCHAR(64)
)
GO

CREATE TABLE dbo.Computer_System_DATA (
    MachineID INT NOT NULL,
    InstanceKey INT,
    Name0 NVARCHAR(64),
    Domain0 NVARCHAR(64),
    Manufacturer00 NVARCHAR(100),
    Model0 NVARCHAR(100),
    UserName0 NVARCHAR(100),
    SystemType0 NVARCHAR(64)
)
GO

CREATE TABLE dbo.System_Enclosure_TMP (
    MachineID INT NOT NULL,
    InstanceKey INT,
    Tag00 NVARCHAR(64),
    SerialNumber00 NVARCHAR(100),
    Manufacturer00 NVARCHAR(100),
    ChassisTypes00 NVARCHAR(50)
)
GO

CREATE TABLE dbo.System_Enclosure_DATA (
    MachineID INT NOT NULL,
    InstanceKey INT,
    Tag00 NVARCHAR(64),
    SerialNumber00 NVARCHAR(100),
    Manufacturer00 NVARCHAR(100),
    ChassisTypes00 NVARCHAR(50)
)
GO

CREATE TABLE dbo.Network_TMP (
    MachineID INT NOT NULL,
    InstanceKey INT,
    Description0 NVARCHAR(255),
    IPAddress0 NVARCHAR(50),
    IPSubnet0 NVARCHAR(50),
    MACAddress0 NVARCHAR(20),
    IPEnabled00 INT
)
GO

CREATE TABLE dbo.Network_DATA (
    MachineID INT NOT NULL,
    InstanceKey INT,
    Description0 NVARCHAR(255),
    IPAddress0 NVARCHAR(50),
    IPSubnet0 NVARCHAR(50),
    MACAddress0 NVARCHAR(20),
    IPEnabled00 INT
)
GO

-- Memory in KB.
CREATE TABLE dbo.PC_Memory_TMP (
    MachineID INT NOT NULL,
    InstanceKey INT,
    TotalPhysicalMemory0 INT,
    TotalVirtualMemory0 INT
)
GO

CREATE TABLE dbo.PC_Memory_DATA (
    MachineID INT NOT NULL,
    InstanceKey INT,
    TotalPhysicalMemory0 INT,
    TotalVirtualMemory0 INT
)
GO

-- ProductLanguage is a Windows locale ID, e.g. 1033.
CREATE TABLE dbo.SoftwareProduct_TMP (
    ProductId INT NOT NULL,
    CompanyName NVARCHAR(255),
    ProductName NVARCHAR(255),
    ProductVersion NVARCHAR(100),
    ProductLanguage INT
)
GO

CREATE TABLE dbo.SoftwareProduct (
    ProductId INT NOT NULL,
    CompanyName NVARCHAR(255),
    ProductName NVARCHAR(255),
    ProductVersion NVARCHAR(100),
    ProductLanguage INT
)
GO

-- One row per file of a product found on a PC: ClientId is the PC's MachineID.
CREATE TABLE dbo.SoftwareInventory_TMP (
    ClientId INT NOT NULL,
    ProductId INT NOT NULL,
    FileId INT
)
GO

CREATE TABLE dbo.SoftwareInventory (
    ClientId INT NOT NULL,
    ProductId INT NOT NULL,
    FileId INT
)
GO

CREATE TABLE dbo.SoftwareFile_TMP (
    FileId INT NOT NULL,
    ProductId INT,
    FileName NVARCHAR(255),
    FileVersion NVARCHAR(50),
    FileSize INT
)
GO

-- Rows a job needs ----------------------------------------------------------------------------

INSERT INTO dbo.tbl_Counters (RecID, CallID, ActionCount, CallActionID, AssetID, AssetActionCount) VALUES (1, 1000, 1000, 1000, 1000, 1000);
GO

-- SysLabel1 is the word for a call in mail subjects ("Call open confirmation"); SysLabel2 to
-- SysLabel19 caption the call fields in the "call logged" audit entry; SysLabel28 to SysLabel30
-- caption the assigned-to Org1, Org2 and Location in the asset audit trail. SysLabel20 to
-- SysLabel27 are not read by the library; they hold the other captions of that entry.
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel1', 'Call');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel2', 'Call ID');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel3', 'Problem');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel4', 'Call Type');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel5', 'Description');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel6', 'Solution Type');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel7', 'Solution');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel8', 'Queue');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel9', 'Skill Group');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel10', 'Assigned To');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel11', 'Priority');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel12', 'Primary Key');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel13', 'Secondary Key');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel14', 'Tertiary Key');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel15', 'Division');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel16', 'Department');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel17', 'Location');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel18', 'Computer');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel19', 'Username');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel20', 'Due Date');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel21', 'Est Soln Date');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel22', 'Primary Requestor');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel23', 'Secondary Requestor');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel24', 'Company');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel25', 'First Name');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel26', 'Last Name');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel27', 'Email');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel28', 'Division');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel29', 'Department');
INSERT INTO dbo.tbl_SystemLabels (SystemLabel, CustomLabel) VALUES ('SysLabel30', 'Location');
GO

-- UserID 1 is the help-desk user the library writes for automatic entries (template HDUserID,
-- LogCallByTemplate's audit entries, UpdateAssignedTo's asset audit entry).
INSERT INTO dbo.tbl_Users (UserID, FirstName, LastName, Email) VALUES (1, 'System', 'Administrator', 'helpdesk@acme.example');
INSERT INTO dbo.tbl_Users (UserID, FirstName, LastName, Email) VALUES (2, 'Helen', 'Carter', 'helen.carter@acme.example');
GO

INSERT INTO dbo.tbl_CallType (CallTypeID, CallTypeTitle) VALUES (1, 'Incident');
INSERT INTO dbo.tbl_CallType (CallTypeID, CallTypeTitle) VALUES (2, 'Service Request');
INSERT INTO dbo.tbl_ReceivedBy (ReceivedByID, ReceivedByTitle) VALUES (1, 'Telephone');
INSERT INTO dbo.tbl_ReceivedBy (ReceivedByID, ReceivedByTitle) VALUES (2, 'Email');
INSERT INTO dbo.tbl_ReceivedBy (ReceivedByID, ReceivedByTitle) VALUES (3, 'Automatic');
-- Templates are saved with CallStatusID 1 and SolutionTypeID 1.
INSERT INTO dbo.tbl_CallStatus (CallStatusID, CallStatusTitle) VALUES (1, 'Open');
INSERT INTO dbo.tbl_CallStatus (CallStatusID, CallStatusTitle) VALUES (2, 'Closed');
INSERT INTO dbo.tbl_SolutionTypes (SolutionTypeID, SolutionTypeText) VALUES (1, 'Not yet solved');
INSERT INTO dbo.tbl_SolutionTypes (SolutionTypeID, SolutionTypeText) VALUES (2, 'Fixed');
INSERT INTO dbo.tbl_Groups (GroupID, GroupName) VALUES (1, 'Desktop Support');
INSERT INTO dbo.tbl_PrimaryKeys (PrimaryKeyID, PrimaryKey) VALUES (1, 'Hardware');
INSERT INTO dbo.tbl_PrimaryKeys (PrimaryKeyID, PrimaryKey) VALUES (2, 'Software');
INSERT INTO dbo.tbl_SecondaryKeys (SecondaryKeyID, SecondaryKey) VALUES (1, 'Desktop PC');
INSERT INTO dbo.tbl_SecondaryKeys (SecondaryKeyID, SecondaryKey) VALUES (2, 'Licensing');
INSERT INTO dbo.tbl_TertiaryKeys (TertiaryKeyID, TertiaryKey) VALUES (1, 'Inventory change');
GO

-- The audit entries LogCallByTemplate writes: 20 call logged, 21 open confirmation, 25
-- assignment alert.
INSERT INTO dbo.tbl_CallActions (ActionID, ActionName) VALUES (20, 'Call Logged');
INSERT INTO dbo.tbl_CallActions (ActionID, ActionName) VALUES (21, 'Open Confirmation');
INSERT INTO dbo.tbl_CallActions (ActionID, ActionName) VALUES (25, 'Assignment Alert');
GO

-- Queue 1: weekdays 08:30 to 17:00, open confirmations on automatically logged calls.
INSERT INTO dbo.tbl_Queues (QueueID, QueueName, QueueDesc, PrimaryDisplayName, PrimaryAddress, SecondaryDisplayName, SecondaryAddress, PriorityStart, QueueStatus, OpenConfirmationOnAutoLog, QueueSignature, CAASubject, CAAMessage, StartHour, StartMin, EndHour, EndMin, OnlyWeekdays) VALUES (1, 'Service Desk', 'First-line support', 'ACME Service Desk', 'servicedesk@acme.example', 'ACME IT', 'it@acme.example', 1, 1, 1, '<p>ACME Service Desk, ext. 4000</p>', 'Call assigned to you', '<p>Call [CALLID] ([PROBLEM]) has been assigned to you. Due: [DUEDATE]</p>', 8, 30, 17, 0, 1);
GO

INSERT INTO dbo.tbl_QueueDueDates (QueueID, PriorityID, NumMins, AbsoluteMins) VALUES (1, 1, 120, 0);
INSERT INTO dbo.tbl_QueueDueDates (QueueID, PriorityID, NumMins, AbsoluteMins) VALUES (1, 2, 600, 0);
INSERT INTO dbo.tbl_QueueDueDates (QueueID, PriorityID, NumMins, AbsoluteMins) VALUES (1, 3, 2880, 1);
GO

INSERT INTO dbo.tbl_OpenConfirmation (QueueID, Subject, Message, CallNumber, TimeLogged, HDOperator, Problem, Description, HDQueue, HDSkillGroup, HDUser, Priority) VALUES (1, 'Your call has been logged', '<p>Call [CALLID] has been logged for [ASSETDISPLAYID]: [PROBLEM]</p>', 1, 1, 0, 1, 1, 1, 0, 0, 1);
GO

-- Asset types the synchronisations use: 21, 23 and 24 are PCs found by SMS (new ones get 24),
-- 26 a software product found by SMS, 27 where PCs no longer in SMS go, 29 a software group
-- (parent of type 26 products).
INSERT INTO dbo.tbl_IxvadorAssetTypes (AssetTypeID, AssetType, ModuleTypeID) VALUES (21, 'Desktop PC', 1);
INSERT INTO dbo.tbl_IxvadorAssetTypes (AssetTypeID, AssetType, ModuleTypeID) VALUES (23, 'Laptop PC', 1);
INSERT INTO dbo.tbl_IxvadorAssetTypes (AssetTypeID, AssetType, ModuleTypeID) VALUES (24, 'SMS PC', 1);
INSERT INTO dbo.tbl_IxvadorAssetTypes (AssetTypeID, AssetType, ModuleTypeID) VALUES (26, 'SMS Software', 2);
INSERT INTO dbo.tbl_IxvadorAssetTypes (AssetTypeID, AssetType, ModuleTypeID) VALUES (27, 'Demo PC (not in SMS)', 1);
INSERT INTO dbo.tbl_IxvadorAssetTypes (AssetTypeID, AssetType, ModuleTypeID) VALUES (29, 'Software Group', 2);
GO

-- Status 1 is what new SMS PCs get.
INSERT INTO dbo.tbl_IxvadorAssetStatus (AssetStatusID, AssetStatus) VALUES (1, 'Ready for assignment');
INSERT INTO dbo.tbl_IxvadorAssetStatus (AssetStatusID, AssetStatus) VALUES (2, 'Assigned');
INSERT INTO dbo.tbl_IxvadorAssetStatus (AssetStatusID, AssetStatus) VALUES (3, 'Being repaired');
INSERT INTO dbo.tbl_IxvadorAssetStatus (AssetStatusID, AssetStatus) VALUES (4, 'Retired');
INSERT INTO dbo.tbl_IxvadorAssetManufacturer (AssetManufacturer) VALUES ('Dell Inc.');
INSERT INTO dbo.tbl_IxvadorAssetSupplier (SupplierID, Supplier) VALUES (1, 'Northwind Computers Ltd');
INSERT INTO dbo.tbl_IxvadorAssetSoldTo (SoldToID, SoldTo) VALUES (1, 'Greenfield Recycling');
INSERT INTO dbo.tbl_IxvadorAssetWarrantyTypes (WarrantyTypeID, WarrantyType) VALUES (1, 'Return to base');
INSERT INTO dbo.tbl_IxvadorAssetWarrantyTypes (WarrantyTypeID, WarrantyType) VALUES (2, 'On-site, next business day');
GO

-- The category codes of GenerateAuditLogs (13 is not written by it).
INSERT INTO dbo.tbl_IxvadorAssetActions (ActionID, ActionName) VALUES (1, 'Asset Display ID Changed');
INSERT INTO dbo.tbl_IxvadorAssetActions (ActionID, ActionName) VALUES (2, 'Asset Tag Changed');
INSERT INTO dbo.tbl_IxvadorAssetActions (ActionID, ActionName) VALUES (3, 'Asset Type Changed');
INSERT INTO dbo.tbl_IxvadorAssetActions (ActionID, ActionName) VALUES (4, 'Asset Manufacturer Changed');
INSERT INTO dbo.tbl_IxvadorAssetActions (ActionID, ActionName) VALUES (5, 'Asset Status Changed');
INSERT INTO dbo.tbl_IxvadorAssetActions (ActionID, ActionName) VALUES (6, 'Asset Quantity Changed');
INSERT INTO dbo.tbl_IxvadorAssetActions (ActionID, ActionName) VALUES (7, 'Asset SMS Quantity Changed');
INSERT INTO dbo.tbl_IxvadorAssetActions (ActionID, ActionName) VALUES (8, 'Asset Serial Number Changed');
INSERT INTO dbo.tbl_IxvadorAssetActions (ActionID, ActionName) VALUES (9, 'Asset Model Changed');
INSERT INTO dbo.tbl_IxvadorAssetActions (ActionID, ActionName) VALUES (10, 'Asset Location Changed');
INSERT INTO dbo.tbl_IxvadorAssetActions (ActionID, ActionName) VALUES (11, 'Asset Configuration Changed');
INSERT INTO dbo.tbl_IxvadorAssetActions (ActionID, ActionName) VALUES (12, 'Asset Notes Changed');
INSERT INTO dbo.tbl_IxvadorAssetActions (ActionID, ActionName) VALUES (13, 'Asset Created');
INSERT INTO dbo.tbl_IxvadorAssetActions (ActionID, ActionName) VALUES (14, 'Asset Computer Name Changed');
INSERT INTO dbo.tbl_IxvadorAssetActions (ActionID, ActionName) VALUES (15, 'Asset Purchase / Sale Details Changed');
INSERT INTO dbo.tbl_IxvadorAssetActions (ActionID, ActionName) VALUES (16, 'Asset Financial Details Changed');
INSERT INTO dbo.tbl_IxvadorAssetActions (ActionID, ActionName) VALUES (17, 'Asset Leasing Details Changed');
INSERT INTO dbo.tbl_IxvadorAssetActions (ActionID, ActionName) VALUES (18, 'Asset Warranty Details Changed');
INSERT INTO dbo.tbl_IxvadorAssetActions (ActionID, ActionName) VALUES (19, 'Asset Assigned To Changed');
GO

-- Exception codes of ManageSMSPCData (1 to 5) and ManageSMSSoftware (6 to 9). No template is
-- enabled: TemplateID 0 and Status 0, so no synchronisation logs a call until one is set.
INSERT INTO dbo.tbl_IxvadorAsset_Exceptions (AssetExceptionID, AssetException, AssetExceptionDescription, TemplateID, Status) VALUES (1, 'SMS PC New', 'A PC found by SMS is not in the register and was added', 0, 0);
INSERT INTO dbo.tbl_IxvadorAsset_Exceptions (AssetExceptionID, AssetException, AssetExceptionDescription, TemplateID, Status) VALUES (2, 'SMS PC Serial Number Match', 'A new SMS PC has the serial number of an asset that had no SMS ID; the asset was linked to it', 0, 0);
INSERT INTO dbo.tbl_IxvadorAsset_Exceptions (AssetExceptionID, AssetException, AssetExceptionDescription, TemplateID, Status) VALUES (3, 'SMS PC Removed', 'A PC is no longer in SMS; its asset was moved to type 27', 0, 0);
INSERT INTO dbo.tbl_IxvadorAsset_Exceptions (AssetExceptionID, AssetException, AssetExceptionDescription, TemplateID, Status) VALUES (4, 'SMS PC IP Address Missing', 'An IP address of a PC is missing from the latest SMS snapshot', 0, 0);
INSERT INTO dbo.tbl_IxvadorAsset_Exceptions (AssetExceptionID, AssetException, AssetExceptionDescription, TemplateID, Status) VALUES (5, 'SMS PC Memory Changed', 'The physical memory of a PC has changed', 0, 0);
INSERT INTO dbo.tbl_IxvadorAsset_Exceptions (AssetExceptionID, AssetException, AssetExceptionDescription, TemplateID, Status) VALUES (6, 'SMS Software New', 'A software product found by SMS is not in the register and was added', 0, 0);
INSERT INTO dbo.tbl_IxvadorAsset_Exceptions (AssetExceptionID, AssetException, AssetExceptionDescription, TemplateID, Status) VALUES (7, 'SMS Software Added', 'Software products were installed on a PC', 0, 0);
INSERT INTO dbo.tbl_IxvadorAsset_Exceptions (AssetExceptionID, AssetException, AssetExceptionDescription, TemplateID, Status) VALUES (8, 'SMS Software Removed', 'Software products were removed from a PC', 0, 0);
INSERT INTO dbo.tbl_IxvadorAsset_Exceptions (AssetExceptionID, AssetException, AssetExceptionDescription, TemplateID, Status) VALUES (9, 'SMS Software Usage', 'More licences are in use than were purchased', 0, 0);
GO
