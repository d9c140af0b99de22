''' <summary>
''' ManageSMSSoftware brings the SMS sample's four products (stubs/SMS/SMS.sql) into
''' the register as type 26 assets, counts licences and reports software changes per PC.
''' </summary>
Public Class SyncSoftwareTests

    ''' <summary>
    ''' Moves a product to a new ID in all three software tables. Leaving one table out would split
    ''' the product's rows between two IDs.
    ''' </summary>
    Private Sub ChangeProductId(ByVal oStandIns As StandIns, ByVal intOldID As Integer, ByVal intNewID As Integer)
        For Each strTable As String In New String() {"SoftwareProduct", "SoftwareFile", "SoftwareInventory"}
            oStandIns.Execute("UPDATE " & strTable & " SET ProductId = " & intNewID.ToString & " WHERE ProductId = " & intOldID.ToString, "SMS")
        Next
    End Sub

    <Fact>
    Public Sub InitialImportAddsEachProductOnce()
        Using oStandIns As New StandIns
            Dim oSync As ManageSMSSoftware = NewSoftwareSync(oStandIns)

            ' Run twice, the import is still expected to give each of the four products one type
            ' 26 asset. Each has its version in the display ID, its manufacturer and its locale.
            Assert.True(oSync.InitialSoftwareImportFromSMS())
            Assert.True(oSync.InitialSoftwareImportFromSMS())

            Assert.Equal(New String() { _
                "101|Microsoft Office Professional Edition 2003 (11.0.5614.0)|Microsoft Corporation|1033", _
                "102|Adobe Reader (7.0.5)|Adobe Systems, Inc.|1033", _
                "103|Mozilla Firefox (1.5.0.1)|Mozilla|1033", _
                "104|Symantec AntiVirus (10.0.2.2000)|Symantec Corporation|1033"}, _
                Rows(oStandIns, "SELECT SMSID, AssetDisplayID, (SELECT AssetManufacturer FROM tbl_IxvadorAssetManufacturer WHERE AssetManufacturerID = tbl_IxvadorAssets.AssetManufacturerID) AS Maker, LocaleID FROM tbl_IxvadorAssets WHERE AssetTypeID = 26 ORDER BY SMSID"))
        End Using
    End Sub

    <Fact>
    Public Sub SyncAddsNewProductsWithACallAndReKeysAChangedProductId()
        Using oStandIns As New StandIns
            ' Only exception 6, for a new product, has a template, so the first sync raises one
            ' call per product.
            EnableExceptions(oStandIns, 6)
            Dim oSync As ManageSMSSoftware = NewSoftwareSync(oStandIns)

            Assert.True(oSync.SynchroniseSoftware())
            Assert.Equal(New String() {"Exception 6: Adobe Reader (7.0.5)", "Exception 6: Microsoft Office Professional Edition 2003 (11.0.5614.0)", _
                                       "Exception 6: Mozilla Firefox (1.5.0.1)", "Exception 6: Symantec AntiVirus (10.0.2.2000)"}, CallSubjects(oStandIns))
            Dim strFirefox As String = Rows(oStandIns, "SELECT AssetID FROM tbl_IxvadorAssets WHERE SMSID = 103")(0)

            ' After 103 becomes 203, the sync is expected to re-key the existing asset instead of
            ' adding one, and to raise no new call.
            ChangeProductId(oStandIns, 103, 203)
            oSync.SynchroniseSoftware()

            Assert.Equal(New String() {"101", "102", "104", "203"}, Rows(oStandIns, "SELECT SMSID FROM tbl_IxvadorAssets WHERE AssetTypeID = 26 ORDER BY SMSID"))
            Assert.Equal(strFirefox, Rows(oStandIns, "SELECT AssetID FROM tbl_IxvadorAssets WHERE SMSID = 203")(0))
            Assert.Equal(4, CallSubjects(oStandIns).Length)
        End Using
    End Sub

    <Fact>
    Public Sub SyncCountsLicencesAndRaisesOverUseForProductsAndGroups()
        Using oStandIns As New StandIns
            Dim oSync As ManageSMSSoftware = NewSoftwareSync(oStandIns)
            oSync.InitialSoftwareImportFromSMS()
            EnableExceptions(oStandIns, 9)

            ' Reader and Firefox belong to a group of 3 licences; Office has 1, AntiVirus 10.
            Dim oTools As New ZenleVioSystemTools
            oTools.ConnectionString = oStandIns.ConnectionString()
            Dim oGroup As New IxvadorAssetDetails
            oGroup.ConnectionString = oStandIns.ConnectionString()
            ' A type 29 asset serves as a licence group. Products 102 and 103 become its children
            ' through AssetPID and share its 3 licences.
            oGroup.AssetID = oTools.Get_NewIxvadorAsset()
            oGroup.AssetDisplayID = "Viewers"
            oGroup.AssetTypeID = 29
            Assert.True(oGroup.SetAssetDetails())
            oStandIns.Execute("INSERT INTO tbl_IxvadorAsset_SMS_Software_Group (AssetID, Licenses, CheckLicenses) VALUES (" & oGroup.AssetID.ToString & ", 3, 1)")
            oStandIns.Execute("UPDATE tbl_IxvadorAssets SET AssetPID = " & oGroup.AssetID.ToString & " WHERE AssetTypeID = 26 AND SMSID IN (102, 103)")
            For Each strProduct As String In New String() {"101, 1, 'WINWORD.EXE, EXCEL.EXE'", "102, 0, 'AcroRd32.exe'", "103, 0, 'firefox.exe'", "104, 10, 'Rtvscan.exe'"}
                ' Each string splits into at most three parts on commas, so the quoted file list
                ' keeps its inner comma. The parts are the SMSID, the licence count, and the SQL
                ' literal of file names.
                Dim astrValues() As String = strProduct.Split(New Char() {","c}, 3)
                oStandIns.Execute("INSERT INTO tbl_IxvadorAsset_SMS_Software (AssetID, Licenses, LicenseFiles, CheckLicenses) SELECT AssetID, " & astrValues(1) & ", " & astrValues(2) & ", 1 FROM tbl_IxvadorAssets WHERE AssetTypeID = 26 AND SMSID = " & astrValues(0))
            Next
            oStandIns.Execute("INSERT INTO tbl_IxvadorAsset_SMS_Software_Noise (AssetID, NoiseFilterID) SELECT AssetID, 1 FROM tbl_IxvadorAssets WHERE AssetTypeID = 26")

            oSync.SynchroniseSoftware()

            ' Counts detected are 2 each for 101, 102 and 103, and 4 for 104. The group detects 4,
            ' that is 2 + 2 from its two members.
            Assert.Equal(New String() {"101|2", "102|2", "103|2", "104|4"}, Rows(oStandIns, "SELECT tbl_IxvadorAssets.SMSID, LicensesDetected FROM tbl_IxvadorAsset_SMS_Software INNER JOIN tbl_IxvadorAssets ON tbl_IxvadorAssets.AssetID = tbl_IxvadorAsset_SMS_Software.AssetID ORDER BY tbl_IxvadorAssets.SMSID"))
            Assert.Equal(New String() {"4"}, Rows(oStandIns, "SELECT LicensesDetected FROM tbl_IxvadorAsset_SMS_Software_Group"))
            ' Only two limits are exceeded: 101 with 1 licence and 2 detected, and the group with
            ' 3 and 4. Product 104 uses 4 of 10. Products 102 and 103, with 0 licences of their
            ' own, raise no call of their own.
            Assert.Equal(New String() {"Exception 9: Microsoft Office Professional Edition 2003 (11.0.5614.0)|Licenses Exceeded (Expected: 1 | Detected: 2)", _
                                       "Exception 9: Viewers|Licenses Exceeded (Expected: 3 | Detected: 4)"}, _
                         Rows(oStandIns, "SELECT Subject, Description FROM tbl_Calls ORDER BY Subject"))
        End Using
    End Sub

    <Fact>
    Public Sub SyncReportsSoftwareAddedAndRemovedPerPCAndFollowsAReKeyedProduct()
        Using oStandIns As New StandIns
            ' PC assets must exist first so software changes can be reported against them.
            Assert.True(NewPCSync(oStandIns).InitialPCImportFromSMS())
            Dim oSync As ManageSMSSoftware = NewSoftwareSync(oStandIns)
            oSync.SynchroniseSoftware()
            ' Every product but AntiVirus is reported when added or removed.
            oStandIns.Execute("INSERT INTO tbl_IxvadorAsset_SMS_Software_Noise (AssetID, NoiseFilterID) SELECT AssetID, 2 FROM tbl_IxvadorAssets WHERE AssetTypeID = 26 AND SMSID <> 104")
            EnableExceptions(oStandIns, 6, 7, 8)

            ' Machine 2 loses 103, machine 4 gains 102, and machine 1 loses 104. Only the first
            ' two should be reported, since 104 has no filter 2.
            oStandIns.Execute("DELETE FROM SoftwareInventory WHERE ClientId = 2 AND ProductId = 103", "SMS")
            oStandIns.Execute("INSERT INTO SoftwareInventory (ClientId, ProductId, FileId) VALUES (4, 102, 1003)", "SMS")
            oStandIns.Execute("DELETE FROM SoftwareInventory WHERE ClientId = 1 AND ProductId = 104", "SMS")
            ' Re-keying 101 in the same sync must not be reported as removal and addition on each
            ' PC that has it.
            ChangeProductId(oStandIns, 101, 201)
            oSync.SynchroniseSoftware()

            Assert.Equal(New String() {"Exception 7: PC-LAB04|The following software products have been added:<br /><br />Adobe Reader<br />", _
                                       "Exception 8: PC-ADOE01|The following software products have been removed:<br /><br />Mozilla Firefox<br />"}, _
                         Rows(oStandIns, "SELECT Subject, Description FROM tbl_Calls ORDER BY Subject"))
            ' Each of the two calls is linked to its PC asset.
            Assert.Equal("2", Rows(oStandIns, "SELECT COUNT(*) FROM tbl_CallAssets")(0))
        End Using
    End Sub

End Class
