Imports System.IO

''' <summary>
''' ManageSMSPCData brings the SMS sample's four PCs (stubs/SMS/SMS.sql) into the
''' register, first by the initial import and then by synchronisations that raise exceptions 1 to 5.
''' </summary>
Public Class SyncPCTests

    ''' <summary>
    ''' Selects one asset's fields for an SMSID the caller appends, with the manufacturer looked up
    ''' by its ID. Rows joins them with "|", and a null becomes empty.
    ''' </summary>
    Private Const PC_SQL As String = "SELECT AssetDisplayID, SerialNumber, Model, (SELECT AssetManufacturer FROM tbl_IxvadorAssetManufacturer WHERE AssetManufacturerID = tbl_IxvadorAssets.AssetManufacturerID) AS Maker, " & _
        "FirstName, Surname, JobTitle, BFax, BEmail, LastLoggedOnUser, SyncState FROM tbl_IxvadorAssets WHERE SMSID = "

    <Fact>
    Public Sub InitialImportAddsEachPCOnceWithItsEmployee()
        Using oStandIns As New StandIns
            ' Machine 3's user is pointed at an account with no employee record.
            oStandIns.Execute("UPDATE Computer_System_DATA SET UserName0 = 'ACME\nobody' WHERE MachineID = 3", "SMS")
            Dim oSync As ManageSMSPCData = NewPCSync(oStandIns)

            ' Run twice, the import is still expected to leave exactly one asset per machine.
            Assert.True(oSync.InitialPCImportFromSMS())
            Assert.True(oSync.InitialPCImportFromSMS())

            Assert.Equal(New String() {"1|24|1", "2|24|1", "3|24|1", "4|24|1"}, Rows(oStandIns, "SELECT SMSID, AssetTypeID, AssetStatusID FROM tbl_IxvadorAssets ORDER BY SMSID"))
            Assert.Equal("PC-JSMITH01|DL7X2K1|OptiPlex GX620|Dell Inc.|John|Smith|Systems Analyst|01234 567901|john.smith@acme.example|jsmith|1", Rows(oStandIns, PC_SQL & "1")(0))
            ' Names, title, fax and e-mail stay empty because the employee lookup found nothing.
            ' The domain prefix is dropped from the logged-on user name.
            Assert.Equal("LT-BWILSON|L3AB123|ThinkPad T43|IBM||||||nobody|1", Rows(oStandIns, PC_SQL & "3")(0))
        End Using
    End Sub

    <Fact>
    Public Sub SyncAddsNewPCsAndLinksAKnownSerialWithCallsUnlessExceptionLoggingIsDisabled()
        Using oStandIns As New StandIns
            EnableExceptions(oStandIns, 1, 2, 3, 4, 5)
            ' PC 1 is already in the register, entered by hand without an SMS ID.
            Dim oTools As New ZenleVioSystemTools
            oTools.ConnectionString = oStandIns.ConnectionString()
            Dim oAsset As New IxvadorAssetDetails
            oAsset.ConnectionString = oStandIns.ConnectionString()
            ' Takes the next asset number from the counters and saves an asset under it. The asset
            ' has machine 1's serial but type 21 and no SMSID.
            oAsset.AssetID = oTools.Get_NewIxvadorAsset()
            oAsset.AssetDisplayID = "Smith desktop"
            oAsset.SerialNumber = "DL7X2K1"
            oAsset.AssetTypeID = 21
            Assert.True(oAsset.SetAssetDetails())
            Dim oSync As ManageSMSPCData = NewPCSync(oStandIns)

            ' The sync should adopt this hand-entered asset for machine 1 by serial, keeping its
            ' AssetID and setting type 24 and the machine name, and raise exception 2. The other
            ' three machines are new and raise exception 1 each.
            oSync.SynchronisePCs()
            Assert.Equal(oAsset.AssetID.ToString & "|24|PC-JSMITH01", Rows(oStandIns, "SELECT AssetID, AssetTypeID, AssetDisplayID FROM tbl_IxvadorAssets WHERE SMSID = 1")(0))
            Assert.Equal(New String() {"Exception 1: LT-BWILSON", "Exception 1: PC-ADOE01", "Exception 1: PC-LAB04", "Exception 2: PC-JSMITH01"}, CallSubjects(oStandIns))
            Assert.Equal("4", Rows(oStandIns, "SELECT COUNT(*) FROM tbl_CallAssets INNER JOIN tbl_IxvadorAssets ON tbl_IxvadorAssets.AssetID = tbl_CallAssets.AssetID WHERE Removed = 0")(0))

            ' A fifth machine and its enclosure row appear in SMS. With exception logging
            ' disabled, the next sync should register it without logging a call.
            oStandIns.Execute("INSERT INTO Computer_System_DATA (MachineID, InstanceKey, Name0, Domain0, Manufacturer00, Model0, UserName0, SystemType0) VALUES (5, 1, 'PC-NEW05', 'ACME', 'Dell Inc.', 'OptiPlex 745', 'ACME\adoe', 'X86-based PC')", "SMS")
            oStandIns.Execute("INSERT INTO System_Enclosure_DATA (MachineID, InstanceKey, Tag00, SerialNumber00, Manufacturer00, ChassisTypes00) VALUES (5, 1, 'System Enclosure 0', 'DL5N3W5', 'Dell Inc.', '6')", "SMS")
            oSync.DisableExceptionLogging = True
            oSync.SynchronisePCs()

            Assert.Equal("PC-NEW05|DL5N3W5|OptiPlex 745|Dell Inc.|Anne|Doe|Finance Officer||anne.doe@acme.example|adoe|1", Rows(oStandIns, PC_SQL & "5")(0))
            Assert.Equal(4, CallSubjects(oStandIns).Length)
        End Using
    End Sub

    <Fact>
    Public Sub SyncRelinksAReimagedPCBySerialAndMovesAVanishedPCToType27()
        Using oStandIns As New StandIns
            Dim oSync As ManageSMSPCData = NewPCSync(oStandIns)
            oSync.SynchronisePCs()
            ' The first sync registers all four machines. Machine 2's AssetID is kept to check
            ' that re-keying preserves it.
            Dim strAssetID As String = Rows(oStandIns, "SELECT AssetID FROM tbl_IxvadorAssets WHERE SMSID = 2")(0)
            ' This inventory row in the IxvadorAssets database refers to machine 2 by ClientId, to
            ' show the re-key rewrites it to 12.
            oStandIns.Execute("INSERT INTO SoftwareInventory (ClientId, ProductId, FileId) VALUES (2, 101, 1001)")
            EnableExceptions(oStandIns, 1, 2, 3, 4, 5)

            ' PC 2 is re-imaged, so SMS knows it as MachineID 12; PC 4 leaves SMS; PC 13 has PC 1's
            ' serial number while PC 1 stays in SMS.
            For Each strTable As String In New String() {"Computer_System_DATA", "System_Enclosure_DATA", "Network_DATA", "PC_Memory_DATA"}
                ' Every per-machine table must be changed so machine 2 exists only under ID 12,
                ' and machine 4 nowhere.
                oStandIns.Execute("UPDATE " & strTable & " SET MachineID = 12 WHERE MachineID = 2", "SMS")
                oStandIns.Execute("DELETE FROM " & strTable & " WHERE MachineID = 4", "SMS")
            Next
            oStandIns.Execute("INSERT INTO Computer_System_DATA (MachineID, InstanceKey, Name0, Domain0, Manufacturer00, Model0, UserName0, SystemType0) VALUES (13, 1, 'PC-NEW13', 'ACME', 'Dell Inc.', 'OptiPlex 745', 'ACME\adoe', 'X86-based PC')", "SMS")
            ' Machine 13 reports machine 1's serial while machine 1 is still present, so it must
            ' not take over machine 1's asset.
            oStandIns.Execute("INSERT INTO System_Enclosure_DATA (MachineID, InstanceKey, Tag00, SerialNumber00, Manufacturer00, ChassisTypes00) VALUES (13, 1, 'System Enclosure 0', 'DL7X2K1', 'Dell Inc.', '6')", "SMS")
            Dim strSmithAssetID As String = Rows(oStandIns, "SELECT AssetID FROM tbl_IxvadorAssets WHERE SMSID = 1")(0)
            oSync.SynchronisePCs()

            ' Expected result: 12 keeps machine 2's asset, and 4 moves to type 27 with exception
            ' 3. Machine 13 becomes a new asset with exception 1, and machine 1 is untouched.
            Assert.Equal(New String() {"1|24", "3|24", "4|27", "12|24", "13|24"}, Rows(oStandIns, "SELECT SMSID, AssetTypeID FROM tbl_IxvadorAssets ORDER BY SMSID"))
            Assert.Equal(strAssetID, Rows(oStandIns, "SELECT AssetID FROM tbl_IxvadorAssets WHERE SMSID = 12")(0))
            Assert.Equal(strSmithAssetID, Rows(oStandIns, "SELECT AssetID FROM tbl_IxvadorAssets WHERE SMSID = 1")(0))
            Assert.Equal(New String() {"12"}, Rows(oStandIns, "SELECT ClientId FROM SoftwareInventory"))
            Assert.Equal(New String() {"Exception 1: PC-NEW13", "Exception 3: PC-LAB04"}, CallSubjects(oStandIns))
        End Using
    End Sub

    <Fact>
    Public Sub SyncRaisesAMissingIPAddressAndAMemoryChange()
        Using oStandIns As New StandIns
            Dim oSync As ManageSMSPCData = NewPCSync(oStandIns)
            oSync.SynchronisePCs()
            EnableExceptions(oStandIns, 1, 2, 3, 4, 5)

            ' Machine 1's recorded address disappears, which is expected to raise exception 4 with
            ' an empty description. Machine 2 only gains an address, which raises nothing.
            oStandIns.Execute("UPDATE Network_DATA SET IPAddress0 = '10.0.0.99' WHERE MachineID = 1", "SMS")
            oStandIns.Execute("INSERT INTO Network_DATA (MachineID, InstanceKey, Description0, IPAddress0, IPSubnet0, MACAddress0, IPEnabled00) VALUES (2, 3, 'VPN Adapter', '10.8.0.2', '255.255.255.0', '00:FF:00:0B:12:03', 1)", "SMS")
            ' Memory is in KB. Going from 1031716 to 2097152 raises exception 5 with both values
            ' in the description.
            oStandIns.Execute("UPDATE PC_Memory_DATA SET TotalPhysicalMemory0 = 2097152 WHERE MachineID = 3", "SMS")
            oSync.SynchronisePCs()

            Assert.Equal(New String() {"Exception 4: PC-JSMITH01|", "Exception 5: LT-BWILSON|Memory (KB) changed from 1031716 to 2097152"}, Rows(oStandIns, "SELECT Subject, Description FROM tbl_Calls ORDER BY Subject"))
        End Using
    End Sub

    <Fact>
    Public Sub SyncChangesNothingWhenTheCopyPackageFails()
        Using oStandIns As New StandIns
            Dim oSync As ManageSMSPCData = NewPCSync(oStandIns)
            Assert.True(oSync.SynchronisePCs())
            ' A step deleting from a missing table is added as step 9 of the copy package in msdb.
            ' The package fails after its earlier steps have run.
            oStandIns.Execute("INSERT INTO dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('PC_Data_SMS_To_IxvadorAssets', 9, 'Broken step', 'DELETE FROM SMS.dbo.NoSuchTable')", "msdb")
            ' With every machine gone from the source, a sync that carried on would see all four
            ' as vanished. The failure must leave them all at type 24.
            oStandIns.Execute("DELETE FROM Computer_System_DATA", "SMS")

            Assert.False(oSync.SynchronisePCs())

            Assert.Equal(New String() {"1|24", "2|24", "3|24", "4|24"}, Rows(oStandIns, "SELECT SMSID, AssetTypeID FROM tbl_IxvadorAssets ORDER BY SMSID"))
            ' The failure is written to the debug log followed by each step's outcome, in this
            ' exact format including the double space.
            Assert.Contains(">> DTS Package Failed: PC_Data_SMS_To_IxvadorAssets" & vbCrLf & "Step [Clear Computer_System_TMP]  succeeded", File.ReadAllText(oSync.DebugLogFileName))
        End Using
    End Sub

    <Fact>
    Public Sub ForcedSyncRefreshesAssignedToFromTheEmployeeServiceWithAnAuditEntry()
        Using oStandIns As New StandIns
            Dim oSync As ManageSMSPCData = NewPCSync(oStandIns)
            oSync.SynchronisePCs()
            ' Machine 1's user becomes another employee. ForceAssignedToUpdate makes the next sync
            ' copy that employee's details at once and write one audit entry with action 19.
            oStandIns.Execute("UPDATE Computer_System_DATA SET UserName0 = 'ACME\adoe' WHERE MachineID = 1", "SMS")

            oSync.ForceAssignedToUpdate = True
            oSync.SynchronisePCs()

            Assert.Equal("PC-JSMITH01|DL7X2K1|OptiPlex GX620|Dell Inc.|Anne|Doe|Finance Officer||anne.doe@acme.example|adoe|1", Rows(oStandIns, PC_SQL & "1")(0))
            Dim astrAudit() As String = Rows(oStandIns, "SELECT AssetID, Description FROM tbl_IxvadorAssetAuditLog WHERE ActionID = 19")
            Assert.Single(astrAudit)
            ' The audit description lists the old fields, then "to", then the new ones, each
            ' separated by <br>.
            Assert.StartsWith(Rows(oStandIns, "SELECT AssetID FROM tbl_IxvadorAssets WHERE SMSID = 1")(0) & "|Asset Assigned To changed from<br><br>Title: <br>First: John<br>", astrAudit(0))
            Assert.Contains("to<br><br>Title: <br>First: Anne<br>Middle: <br>Last: Doe<br>", astrAudit(0))
        End Using
    End Sub

    <Fact>
    Public Sub RuleUpdatesAssignedToOnlyOnceTheNewUserIsSeenOnTwoSyncs()
        Using oStandIns As New StandIns
            Dim oSync As ManageSMSPCData = NewPCSync(oStandIns)
            oSync.SynchronisePCs()
            oStandIns.Execute("UPDATE Computer_System_DATA SET UserName0 = 'ACME\adoe' WHERE MachineID = 1", "SMS")
            ' The rule holds a change back. The first sync only records the new user and sets
            ' SyncState to 2, keeping the old name. The second sync seeing the same user applies
            ' the details and sets SyncState back to 1.
            oSync.AssignedToUpdateRule = True

            oSync.SynchronisePCs()
            Assert.Equal("John|adoe|2", Rows(oStandIns, "SELECT FirstName, LastLoggedOnUser, SyncState FROM tbl_IxvadorAssets WHERE SMSID = 1")(0))

            oSync.SynchronisePCs()
            Assert.Equal("Anne|adoe|1", Rows(oStandIns, "SELECT FirstName, LastLoggedOnUser, SyncState FROM tbl_IxvadorAssets WHERE SMSID = 1")(0))
        End Using
    End Sub

End Class
