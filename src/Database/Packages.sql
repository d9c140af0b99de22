-- The steps of the DTS packages the library runs (ZenleVioSystemTools.ExecuteDTSPackage), kept in
-- msdb as the DTS stand-in (stubs/DTS) reads them: the rows of a package by PackageName, in StepNo
-- order, each StepSQL run as one batch on a connection to msdb. Table names in a step are therefore
-- three-part (IxvadorAssets.dbo.X, SMS.dbo.Y). Each step is a single statement.
-- Run against the msdb database. Batches are separated by GO lines.

CREATE TABLE dbo.dts_PackageSteps (
    PackageName NVARCHAR(100),
    StepNo INT,
    StepName NVARCHAR(100),
    StepSQL NTEXT
)
GO

-- SynchronisePCs, before comparing: SMS's PC tables into the *_TMP tables (the new snapshot).
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('PC_Data_SMS_To_IxvadorAssets', 1, 'Clear Computer_System_TMP', 'DELETE FROM IxvadorAssets.dbo.Computer_System_TMP');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('PC_Data_SMS_To_IxvadorAssets', 2, 'Copy SMS.Computer_System_DATA to Computer_System_TMP', 'INSERT INTO IxvadorAssets.dbo.Computer_System_TMP (MachineID, InstanceKey, Name0, Domain0, Manufacturer00, Model0, UserName0, SystemType0) SELECT MachineID, InstanceKey, Name0, Domain0, Manufacturer00, Model0, UserName0, SystemType0 FROM SMS.dbo.Computer_System_DATA');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('PC_Data_SMS_To_IxvadorAssets', 3, 'Clear System_Enclosure_TMP', 'DELETE FROM IxvadorAssets.dbo.System_Enclosure_TMP');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('PC_Data_SMS_To_IxvadorAssets', 4, 'Copy SMS.System_Enclosure_DATA to System_Enclosure_TMP', 'INSERT INTO IxvadorAssets.dbo.System_Enclosure_TMP (MachineID, InstanceKey, Tag00, SerialNumber00, Manufacturer00, ChassisTypes00) SELECT MachineID, InstanceKey, Tag00, SerialNumber00, Manufacturer00, ChassisTypes00 FROM SMS.dbo.System_Enclosure_DATA');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('PC_Data_SMS_To_IxvadorAssets', 5, 'Clear Network_TMP', 'DELETE FROM IxvadorAssets.dbo.Network_TMP');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('PC_Data_SMS_To_IxvadorAssets', 6, 'Copy SMS.Network_DATA to Network_TMP', 'INSERT INTO IxvadorAssets.dbo.Network_TMP (MachineID, InstanceKey, Description0, IPAddress0, IPSubnet0, MACAddress0, IPEnabled00) SELECT MachineID, InstanceKey, Description0, IPAddress0, IPSubnet0, MACAddress0, IPEnabled00 FROM SMS.dbo.Network_DATA');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('PC_Data_SMS_To_IxvadorAssets', 7, 'Clear PC_Memory_TMP', 'DELETE FROM IxvadorAssets.dbo.PC_Memory_TMP');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('PC_Data_SMS_To_IxvadorAssets', 8, 'Copy SMS.PC_Memory_DATA to PC_Memory_TMP', 'INSERT INTO IxvadorAssets.dbo.PC_Memory_TMP (MachineID, InstanceKey, TotalPhysicalMemory0, TotalVirtualMemory0) SELECT MachineID, InstanceKey, TotalPhysicalMemory0, TotalVirtualMemory0 FROM SMS.dbo.PC_Memory_DATA');
GO

-- SynchronisePCs, after comparing: the *_TMP tables become the committed *_DATA tables (the previous snapshot of the next run).
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('Commit_PC_Data_SMS_To_IxvadorAssets', 1, 'Clear Computer_System_DATA', 'DELETE FROM IxvadorAssets.dbo.Computer_System_DATA');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('Commit_PC_Data_SMS_To_IxvadorAssets', 2, 'Copy IxvadorAssets.Computer_System_TMP to Computer_System_DATA', 'INSERT INTO IxvadorAssets.dbo.Computer_System_DATA (MachineID, InstanceKey, Name0, Domain0, Manufacturer00, Model0, UserName0, SystemType0) SELECT MachineID, InstanceKey, Name0, Domain0, Manufacturer00, Model0, UserName0, SystemType0 FROM IxvadorAssets.dbo.Computer_System_TMP');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('Commit_PC_Data_SMS_To_IxvadorAssets', 3, 'Clear System_Enclosure_DATA', 'DELETE FROM IxvadorAssets.dbo.System_Enclosure_DATA');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('Commit_PC_Data_SMS_To_IxvadorAssets', 4, 'Copy IxvadorAssets.System_Enclosure_TMP to System_Enclosure_DATA', 'INSERT INTO IxvadorAssets.dbo.System_Enclosure_DATA (MachineID, InstanceKey, Tag00, SerialNumber00, Manufacturer00, ChassisTypes00) SELECT MachineID, InstanceKey, Tag00, SerialNumber00, Manufacturer00, ChassisTypes00 FROM IxvadorAssets.dbo.System_Enclosure_TMP');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('Commit_PC_Data_SMS_To_IxvadorAssets', 5, 'Clear Network_DATA', 'DELETE FROM IxvadorAssets.dbo.Network_DATA');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('Commit_PC_Data_SMS_To_IxvadorAssets', 6, 'Copy IxvadorAssets.Network_TMP to Network_DATA', 'INSERT INTO IxvadorAssets.dbo.Network_DATA (MachineID, InstanceKey, Description0, IPAddress0, IPSubnet0, MACAddress0, IPEnabled00) SELECT MachineID, InstanceKey, Description0, IPAddress0, IPSubnet0, MACAddress0, IPEnabled00 FROM IxvadorAssets.dbo.Network_TMP');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('Commit_PC_Data_SMS_To_IxvadorAssets', 7, 'Clear PC_Memory_DATA', 'DELETE FROM IxvadorAssets.dbo.PC_Memory_DATA');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('Commit_PC_Data_SMS_To_IxvadorAssets', 8, 'Copy IxvadorAssets.PC_Memory_TMP to PC_Memory_DATA', 'INSERT INTO IxvadorAssets.dbo.PC_Memory_DATA (MachineID, InstanceKey, TotalPhysicalMemory0, TotalVirtualMemory0) SELECT MachineID, InstanceKey, TotalPhysicalMemory0, TotalVirtualMemory0 FROM IxvadorAssets.dbo.PC_Memory_TMP');
GO

-- SynchroniseSoftware, before comparing: SMS's software tables into the *_TMP tables.
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('Software_Data_SMS_To_IxvadorAssets', 1, 'Clear SoftwareProduct_TMP', 'DELETE FROM IxvadorAssets.dbo.SoftwareProduct_TMP');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('Software_Data_SMS_To_IxvadorAssets', 2, 'Copy SMS.SoftwareProduct to SoftwareProduct_TMP', 'INSERT INTO IxvadorAssets.dbo.SoftwareProduct_TMP (ProductId, CompanyName, ProductName, ProductVersion, ProductLanguage) SELECT ProductId, CompanyName, ProductName, ProductVersion, ProductLanguage FROM SMS.dbo.SoftwareProduct');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('Software_Data_SMS_To_IxvadorAssets', 3, 'Clear SoftwareInventory_TMP', 'DELETE FROM IxvadorAssets.dbo.SoftwareInventory_TMP');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('Software_Data_SMS_To_IxvadorAssets', 4, 'Copy SMS.SoftwareInventory to SoftwareInventory_TMP', 'INSERT INTO IxvadorAssets.dbo.SoftwareInventory_TMP (ClientId, ProductId, FileId) SELECT ClientId, ProductId, FileId FROM SMS.dbo.SoftwareInventory');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('Software_Data_SMS_To_IxvadorAssets', 5, 'Clear SoftwareFile_TMP', 'DELETE FROM IxvadorAssets.dbo.SoftwareFile_TMP');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('Software_Data_SMS_To_IxvadorAssets', 6, 'Copy SMS.SoftwareFile to SoftwareFile_TMP', 'INSERT INTO IxvadorAssets.dbo.SoftwareFile_TMP (FileId, ProductId, FileName, FileVersion, FileSize) SELECT FileId, ProductId, FileName, FileVersion, FileSize FROM SMS.dbo.SoftwareFile');
GO

-- SynchroniseSoftware, after the added/removed comparison: the *_TMP product and inventory become the committed SoftwareProduct and SoftwareInventory.
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('Commit_Software_Data_SMS_To_IxvadorAssets', 1, 'Clear SoftwareProduct', 'DELETE FROM IxvadorAssets.dbo.SoftwareProduct');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('Commit_Software_Data_SMS_To_IxvadorAssets', 2, 'Copy IxvadorAssets.SoftwareProduct_TMP to SoftwareProduct', 'INSERT INTO IxvadorAssets.dbo.SoftwareProduct (ProductId, CompanyName, ProductName, ProductVersion, ProductLanguage) SELECT ProductId, CompanyName, ProductName, ProductVersion, ProductLanguage FROM IxvadorAssets.dbo.SoftwareProduct_TMP');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('Commit_Software_Data_SMS_To_IxvadorAssets', 3, 'Clear SoftwareInventory', 'DELETE FROM IxvadorAssets.dbo.SoftwareInventory');
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('Commit_Software_Data_SMS_To_IxvadorAssets', 4, 'Copy IxvadorAssets.SoftwareInventory_TMP to SoftwareInventory', 'INSERT INTO IxvadorAssets.dbo.SoftwareInventory (ClientId, ProductId, FileId) SELECT ClientId, ProductId, FileId FROM IxvadorAssets.dbo.SoftwareInventory_TMP');
GO

-- ZenleVioSystemTools.CreateBackup: a full backup to IxvadorAssets.bak in the server's data folder.
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('IxvadorAssets_Backup', 1, 'Back up IxvadorAssets', 'BACKUP DATABASE IxvadorAssets TO DISK = ''IxvadorAssets.bak''');
GO

-- ZenleVioSystemTools.RestoreBackup: restores IxvadorAssets from that backup.
INSERT INTO dbo.dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('IxvadorAssets_Restore', 1, 'Restore IxvadorAssets', 'RESTORE DATABASE IxvadorAssets FROM DISK = ''IxvadorAssets.bak''');
GO
