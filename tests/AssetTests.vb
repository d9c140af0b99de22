Imports ZenleVio

''' <summary>
''' The StandIns instance, and so its database, is shared by every test here, which is why each test
''' keeps to its own asset IDs; a reused ID would let one test's rows change another test's counts.
''' </summary>
Public Class AssetTests
    Implements IClassFixture(Of StandIns)

    Private ReadOnly _oStandIns As StandIns
    Private ReadOnly _strConnectionString As String

    Public Sub New(ByVal oStandIns As StandIns)
        _oStandIns = oStandIns
        _strConnectionString = oStandIns.ConnectionString()
    End Sub

    ''' <summary>
    ''' Builds an unsaved asset whose display ID and serial number come from the ID, so 7001 gives
    ''' "PC-7001" and "SN-7001"; type 21 and manufacturer 1 are seed lookup IDs that the first test
    ''' resolves to names.
    ''' </summary>
    Private Function NewAsset(ByVal intAssetID As Integer) As IxvadorAssetDetails
        Dim oAsset As New IxvadorAssetDetails
        oAsset.ConnectionString = _strConnectionString
        oAsset.AssetID = intAssetID
        oAsset.AssetDisplayID = "PC-" & intAssetID.ToString
        oAsset.AssetTypeID = 21
        oAsset.AssetStatusID = 1
        oAsset.AssetManufacturerID = 1
        oAsset.SerialNumber = "SN-" & intAssetID.ToString
        oAsset.IsComputer = True
        oAsset.PurchasePrice = 799.5D
        oAsset.PurchaseDate = New Date(2026, 3, 2)
        oAsset.Notes = "Bob's desk"
        Return oAsset
    End Function

    ''' <summary>
    ''' Fills a fresh object from the database by ID alone; the assert sits inside the helper, so a
    ''' missing row fails the calling test at the load rather than at a later field check.
    ''' </summary>
    Private Function LoadAsset(ByVal intAssetID As Integer) As IxvadorAssetDetails
        Dim oAsset As New IxvadorAssetDetails
        oAsset.ConnectionString = _strConnectionString
        oAsset.AssetID = intAssetID
        Assert.True(oAsset.GetAssetDetails())
        Return oAsset
    End Function

    ''' <summary>
    ''' No row for 7001 exists before the first SetAssetDetails, so it inserts; the second call, on
    ''' the reloaded object, must update in place, which the COUNT(*) of 1 confirms.
    ''' </summary>
    <Fact>
    Public Sub InsertsUpdatesAndLooksUpAnAsset()
        Dim oAsset As IxvadorAssetDetails = NewAsset(7001)
        Assert.True(oAsset.SetAssetDetails())

        Dim oLoaded As IxvadorAssetDetails = LoadAsset(7001)
        Assert.Equal("PC-7001", oLoaded.AssetDisplayID)
        Assert.Equal("Bob's desk", oLoaded.Notes)
        Assert.Equal(799.5D, oLoaded.PurchasePrice)
        Assert.Equal(New Date(2026, 3, 2), oLoaded.PurchaseDate)
        Assert.True(oLoaded.IsComputer)

        oLoaded.AssetStatusID = 2
        oLoaded.Model = "OptiPlex"
        Assert.True(oLoaded.SetAssetDetails())
        Assert.True(oLoaded.SetSMSID(42))
        Dim oUpdated As IxvadorAssetDetails = LoadAsset(7001)
        Assert.Equal(2, oUpdated.AssetStatusID)
        Assert.Equal("OptiPlex", oUpdated.Model)
        Assert.Equal(42, oUpdated.SMSID)
        Assert.Equal(1, CInt(_oStandIns.Scalar("SELECT COUNT(*) FROM tbl_IxvadorAssets WHERE AssetID = 7001")))

        ' Asset 7999 is never inserted, so a load and an SMSID write on it both report False
        ' instead of throwing.
        Dim oMissing As New IxvadorAssetDetails
        oMissing.ConnectionString = _strConnectionString
        oMissing.AssetID = 7999
        Assert.False(oMissing.GetAssetDetails())
        Assert.False(oMissing.SetSMSID(1))

        ' Lookups take an ID and need only the connection string; ID 0 yields "Unassigned" rather
        ' than an empty string.
        Assert.Equal("Desktop PC", oAsset.GetAssetType(21))
        Assert.Equal("Dell Inc.", oAsset.GetAssetManufacturer(1))
        Assert.Equal("Assigned", oAsset.GetAssetStatus(2))
        Assert.Equal("Northwind Computers Ltd", oAsset.GetSupplier(1))
        Assert.Equal("Greenfield Recycling", oAsset.GetSoldTo(1))
        Assert.Equal("Return to base", oAsset.GetWarrantyType(1))
        Assert.Equal("Unassigned", oAsset.GetAssetType(0))
    End Sub

    ''' <summary>
    ''' Removing a link sets Removed to true instead of deleting the row, and adding the same asset
    ''' again clears that flag; the count of 1 shows the re-add reused the row. Each call returns
    ''' the rows affected, so removing from call 6002, which has no link, gives 0.
    ''' </summary>
    <Fact>
    Public Sub LinksUnlinksAndRelinksAnAssetToACall()
        Dim oAsset As IxvadorAssetDetails = NewAsset(7002)
        Assert.True(oAsset.SetAssetDetails())

        Assert.Equal(1, oAsset.AddAssetToCall(6001, 7002, 1))
        Assert.Equal(1, oAsset.RemoveAssetFromCall(6001, 7002, 1))
        Assert.True(CBool(_oStandIns.Scalar("SELECT Removed FROM tbl_CallAssets WHERE CallID = 6001 AND AssetID = 7002")))
        Assert.Equal(1, oAsset.AddAssetToCall(6001, 7002, 3))
        Assert.False(CBool(_oStandIns.Scalar("SELECT Removed FROM tbl_CallAssets WHERE CallID = 6001 AND AssetID = 7002")))
        Assert.Equal(1, CInt(_oStandIns.Scalar("SELECT COUNT(*) FROM tbl_CallAssets WHERE CallID = 6001")))

        Assert.Equal(0, oAsset.RemoveAssetFromCall(6002, 7002, 1))
    End Sub

    ''' <summary>
    ''' Old and new copies differ in three groups (display ID, status and warranty), and one audit
    ''' row is expected for each, with consecutive AssetActionCount values in that order.
    ''' </summary>
    <Fact>
    Public Sub WritesAnAuditEntryPerChangedGroup()
        Dim oOld As IxvadorAssetDetails = NewAsset(7003)
        Dim oNew As IxvadorAssetDetails = NewAsset(7003)
        oNew.AssetDisplayID = "PC-<7003>"
        oNew.AssetStatusID = 4
        oOld.WarrantyTypeID = 1
        oNew.WarrantyTypeID = 2
        Dim oAuditLog As New IxvadorAsset_AuditLog
        oAuditLog.ConnectionString = _strConnectionString
        Dim oSystemTools As New ZenleVioSystemTools
        oSystemTools.ConnectionString = _strConnectionString

        oNew.GenerateAuditLogs(oOld, oNew, oAuditLog, 1, 2, oSystemTools.LoadSystemLabels())

        Assert.Equal(3, CInt(_oStandIns.Scalar("SELECT COUNT(*) FROM tbl_IxvadorAssetAuditLog WHERE AssetID = 7003")))
        Dim intFirst As Integer = CInt(_oStandIns.Scalar("SELECT MIN(AssetActionCount) FROM tbl_IxvadorAssetAuditLog WHERE AssetID = 7003"))
        Assert.True(oAuditLog.Get_AuditLogDetails(intFirst))
        Assert.Equal("Asset Display ID Changed", oAuditLog.ActionName)
        ' The angle brackets in the new display ID come back as &lt; and &gt;, so values are
        ' HTML-encoded before going into the description.
        Assert.Equal("Asset Display ID changed from<br><br>PC-7003<br><br>to<br><br>PC-&lt;7003&gt;", oAuditLog.Description)
        Assert.Equal("Helen", oAuditLog.LoggedByFirstName)
        Assert.True(oAuditLog.Get_AuditLogDetails(intFirst + 1))
        Assert.Equal("Asset Status Changed", oAuditLog.ActionName)
        Assert.Equal("Asset Status changed from<br><br>Ready for assignment<br><br>to<br><br>Retired", oAuditLog.Description)
        Assert.True(oAuditLog.Get_AuditLogDetails(intFirst + 2))
        Assert.StartsWith("Asset Warranty Details changed from<br><br>Warranty Type: Return to base<br>", oAuditLog.Description)
        Assert.Contains("<br><br><br>to<br><br>Warranty Type: On-site, next business day<br>Under Warranty: False<br>", oAuditLog.Description)

        ' Passing the same object as old and new finds no change, so nothing is written even with
        ' an empty label table, and the count stays at 3.
        oNew.GenerateAuditLogs(oNew, oNew, oAuditLog, 1, 2, New Hashtable)
        Assert.Equal(3, CInt(_oStandIns.Scalar("SELECT COUNT(*) FROM tbl_IxvadorAssetAuditLog WHERE AssetID = 7003")))
        Assert.False(oAuditLog.Get_AuditLogDetails(intFirst + 100))
        ' An unknown action ID 999 still stores a row and returns its count, but the loaded
        ' ActionName is empty.
        Assert.True(oAuditLog.Get_AuditLogDetails(oAuditLog.Update_AuditLog(7003, 0, 999, 2, "Unknown action")))
        Assert.Equal("", oAuditLog.ActionName)
    End Sub

    ''' <summary>
    ''' A new asset reads sync state 0; each save with False moves it to 1, 2, then 1, and the last
    ''' user is stored as given, backslash and apostrophe included. Saving with True and an empty
    ''' user gives 1.
    ''' </summary>
    <Fact>
    Public Sub CyclesSyncStateAndKeepsTheLastUser()
        Assert.True(NewAsset(7004).SetAssetDetails())
        Dim oSystemTools As New ZenleVioSystemTools
        Dim strLastUser As String = ""
        Dim intSyncState As Integer = -1

        oSystemTools.Get_SyncStateAndLastUser(_strConnectionString, 7004, strLastUser, intSyncState)
        Assert.Equal(0, intSyncState)
        Dim intStates As New List(Of Integer)
        For intRun As Integer = 1 To 3
            Assert.True(oSystemTools.Set_SyncStateAndLastUser(_strConnectionString, 7004, "ACME\o'neil", False))
            oSystemTools.Get_SyncStateAndLastUser(_strConnectionString, 7004, strLastUser, intSyncState)
            intStates.Add(intSyncState)
        Next
        Assert.Equal(New Integer() {1, 2, 1}, intStates.ToArray())
        Assert.Equal("ACME\o'neil", strLastUser)

        Assert.True(oSystemTools.Set_SyncStateAndLastUser(_strConnectionString, 7004, "", True))
        oSystemTools.Get_SyncStateAndLastUser(_strConnectionString, 7004, strLastUser, intSyncState)
        Assert.Equal(1, intSyncState)

        ' For asset 7998, which has no row, Set returns False and Get overwrites both outputs,
        ' replacing the previous user and state with an empty string and 0.
        Assert.False(oSystemTools.Set_SyncStateAndLastUser(_strConnectionString, 7998, "x", False))
        oSystemTools.Get_SyncStateAndLastUser(_strConnectionString, 7998, strLastUser, intSyncState)
        Assert.Equal(0, intSyncState)
        Assert.Equal("", strLastUser)
    End Sub

End Class
