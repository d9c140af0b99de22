-- Stand-in for the SMS (Systems Management Server) inventory database: the SMS tables the library and the DTS packages read, with a small inventory.
-- Run against the SMS database. Batches are separated by GO lines.
-- Four PCs (MachineID 1 to 4) and four software products (ProductId 101 to 104) installed across
-- them. The last logged-on users match stubs/WebServices/employees.xml (ACME\jsmith, ACME\adoe,
-- ACME\bwilson); PC 4 has nobody logged on. Memory is in KB.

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

CREATE TABLE dbo.System_Enclosure_DATA (
    MachineID INT NOT NULL,
    InstanceKey INT,
    Tag00 NVARCHAR(64),
    SerialNumber00 NVARCHAR(100),
    Manufacturer00 NVARCHAR(100),
    ChassisTypes00 NVARCHAR(50)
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

CREATE TABLE dbo.PC_Memory_DATA (
    MachineID INT NOT NULL,
    InstanceKey INT,
    TotalPhysicalMemory0 INT,
    TotalVirtualMemory0 INT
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
CREATE TABLE dbo.SoftwareInventory (
    ClientId INT NOT NULL,
    ProductId INT NOT NULL,
    FileId INT
)
GO

CREATE TABLE dbo.SoftwareFile (
    FileId INT NOT NULL,
    ProductId INT,
    FileName NVARCHAR(255),
    FileVersion NVARCHAR(50),
    FileSize INT
)
GO

INSERT INTO dbo.Computer_System_DATA (MachineID, InstanceKey, Name0, Domain0, Manufacturer00, Model0, UserName0, SystemType0) VALUES (1, 1, 'PC-JSMITH01', 'ACME', 'Dell Inc.', 'OptiPlex GX620', 'ACME\jsmith', 'X86-based PC');
INSERT INTO dbo.Computer_System_DATA (MachineID, InstanceKey, Name0, Domain0, Manufacturer00, Model0, UserName0, SystemType0) VALUES (2, 1, 'PC-ADOE01', 'ACME', 'Hewlett-Packard', 'HP Compaq dc7600', 'ACME\adoe', 'X86-based PC');
INSERT INTO dbo.Computer_System_DATA (MachineID, InstanceKey, Name0, Domain0, Manufacturer00, Model0, UserName0, SystemType0) VALUES (3, 1, 'LT-BWILSON', 'ACME', 'IBM', 'ThinkPad T43', 'ACME\bwilson', 'X86-based PC');
INSERT INTO dbo.Computer_System_DATA (MachineID, InstanceKey, Name0, Domain0, Manufacturer00, Model0, UserName0, SystemType0) VALUES (4, 1, 'PC-LAB04', 'ACME', 'Dell Inc.', 'OptiPlex GX280', NULL, 'X86-based PC');
GO

INSERT INTO dbo.System_Enclosure_DATA (MachineID, InstanceKey, Tag00, SerialNumber00, Manufacturer00, ChassisTypes00) VALUES (1, 1, 'System Enclosure 0', 'DL7X2K1', 'Dell Inc.', '6');
INSERT INTO dbo.System_Enclosure_DATA (MachineID, InstanceKey, Tag00, SerialNumber00, Manufacturer00, ChassisTypes00) VALUES (2, 1, 'System Enclosure 0', 'CZC5301ABC', 'Hewlett-Packard', '6');
INSERT INTO dbo.System_Enclosure_DATA (MachineID, InstanceKey, Tag00, SerialNumber00, Manufacturer00, ChassisTypes00) VALUES (3, 1, 'System Enclosure 0', 'L3AB123', 'IBM', '10');
INSERT INTO dbo.System_Enclosure_DATA (MachineID, InstanceKey, Tag00, SerialNumber00, Manufacturer00, ChassisTypes00) VALUES (4, 1, 'System Enclosure 0', 'DL4H9Z3', 'Dell Inc.', '6');
GO

-- PC 2 also has a disabled adapter, which the synchronisation ignores (IPEnabled00 = 0).
INSERT INTO dbo.Network_DATA (MachineID, InstanceKey, Description0, IPAddress0, IPSubnet0, MACAddress0, IPEnabled00) VALUES (1, 1, 'Broadcom NetXtreme 57xx Gigabit Controller', '10.0.0.11', '255.255.255.0', '00:14:22:0A:11:01', 1);
INSERT INTO dbo.Network_DATA (MachineID, InstanceKey, Description0, IPAddress0, IPSubnet0, MACAddress0, IPEnabled00) VALUES (2, 1, 'Broadcom NetXtreme Gigabit Ethernet', '10.0.0.12', '255.255.255.0', '00:16:35:0B:12:01', 1);
INSERT INTO dbo.Network_DATA (MachineID, InstanceKey, Description0, IPAddress0, IPSubnet0, MACAddress0, IPEnabled00) VALUES (2, 2, '1394 Net Adapter', '0.0.0.0', NULL, '00:16:35:0B:12:02', 0);
INSERT INTO dbo.Network_DATA (MachineID, InstanceKey, Description0, IPAddress0, IPSubnet0, MACAddress0, IPEnabled00) VALUES (3, 1, 'Intel(R) PRO/Wireless 2200BG', '10.0.1.20', '255.255.255.0', '00:0E:35:0C:20:01', 1);
INSERT INTO dbo.Network_DATA (MachineID, InstanceKey, Description0, IPAddress0, IPSubnet0, MACAddress0, IPEnabled00) VALUES (4, 1, 'Intel(R) PRO/100 VE Network Connection', '10.0.0.40', '255.255.255.0', '00:0D:56:0D:40:01', 1);
GO

INSERT INTO dbo.PC_Memory_DATA (MachineID, InstanceKey, TotalPhysicalMemory0, TotalVirtualMemory0) VALUES (1, 1, 523764, 1796988);
INSERT INTO dbo.PC_Memory_DATA (MachineID, InstanceKey, TotalPhysicalMemory0, TotalVirtualMemory0) VALUES (2, 1, 1048048, 2518724);
INSERT INTO dbo.PC_Memory_DATA (MachineID, InstanceKey, TotalPhysicalMemory0, TotalVirtualMemory0) VALUES (3, 1, 1031716, 2502392);
INSERT INTO dbo.PC_Memory_DATA (MachineID, InstanceKey, TotalPhysicalMemory0, TotalVirtualMemory0) VALUES (4, 1, 261616, 894788);
GO

INSERT INTO dbo.SoftwareProduct (ProductId, CompanyName, ProductName, ProductVersion, ProductLanguage) VALUES (101, 'Microsoft Corporation', 'Microsoft Office Professional Edition 2003', '11.0.5614.0', 1033);
INSERT INTO dbo.SoftwareProduct (ProductId, CompanyName, ProductName, ProductVersion, ProductLanguage) VALUES (102, 'Adobe Systems, Inc.', 'Adobe Reader', '7.0.5', 1033);
INSERT INTO dbo.SoftwareProduct (ProductId, CompanyName, ProductName, ProductVersion, ProductLanguage) VALUES (103, 'Mozilla', 'Mozilla Firefox', '1.5.0.1', 1033);
INSERT INTO dbo.SoftwareProduct (ProductId, CompanyName, ProductName, ProductVersion, ProductLanguage) VALUES (104, 'Symantec Corporation', 'Symantec AntiVirus', '10.0.2.2000', 1033);
GO

INSERT INTO dbo.SoftwareFile (FileId, ProductId, FileName, FileVersion, FileSize) VALUES (1001, 101, 'WINWORD.EXE', '11.0.5604.0', 12047688);
INSERT INTO dbo.SoftwareFile (FileId, ProductId, FileName, FileVersion, FileSize) VALUES (1002, 101, 'EXCEL.EXE', '11.0.5612.0', 10128704);
INSERT INTO dbo.SoftwareFile (FileId, ProductId, FileName, FileVersion, FileSize) VALUES (1003, 102, 'AcroRd32.exe', '7.0.5.2005', 2814464);
INSERT INTO dbo.SoftwareFile (FileId, ProductId, FileName, FileVersion, FileSize) VALUES (1004, 103, 'firefox.exe', '1.8.20060.11112', 7168000);
INSERT INTO dbo.SoftwareFile (FileId, ProductId, FileName, FileVersion, FileSize) VALUES (1005, 104, 'Rtvscan.exe', '10.0.2.2000', 1773176);
GO

-- Office on PCs 1 and 2 (Word on both, Excel on PC 1), Reader on 1 and 3, Firefox on 2 and 3,
-- AntiVirus on all four.
INSERT INTO dbo.SoftwareInventory (ClientId, ProductId, FileId) VALUES (1, 101, 1001);
INSERT INTO dbo.SoftwareInventory (ClientId, ProductId, FileId) VALUES (1, 101, 1002);
INSERT INTO dbo.SoftwareInventory (ClientId, ProductId, FileId) VALUES (1, 102, 1003);
INSERT INTO dbo.SoftwareInventory (ClientId, ProductId, FileId) VALUES (1, 104, 1005);
INSERT INTO dbo.SoftwareInventory (ClientId, ProductId, FileId) VALUES (2, 101, 1001);
INSERT INTO dbo.SoftwareInventory (ClientId, ProductId, FileId) VALUES (2, 103, 1004);
INSERT INTO dbo.SoftwareInventory (ClientId, ProductId, FileId) VALUES (2, 104, 1005);
INSERT INTO dbo.SoftwareInventory (ClientId, ProductId, FileId) VALUES (3, 102, 1003);
INSERT INTO dbo.SoftwareInventory (ClientId, ProductId, FileId) VALUES (3, 103, 1004);
INSERT INTO dbo.SoftwareInventory (ClientId, ProductId, FileId) VALUES (3, 104, 1005);
INSERT INTO dbo.SoftwareInventory (ClientId, ProductId, FileId) VALUES (4, 104, 1005);
GO
