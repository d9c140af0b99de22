''' <summary>
''' ZenleVioSystemTools.LogCallByTemplate logs a call for an asset from a template, with its
''' audit entries. Queue 1 of the seed rows sends open confirmations and assignment alerts.
''' </summary>
Public Class CallLoggingTests

    ''' <summary>
    ''' The tools object is pointed at SystemService.asmx under the StandIns web services address
    ''' with a 10-second timeout, besides holding the database connection string.
    ''' </summary>
    Private Function NewTools(ByVal oStandIns As StandIns) As ZenleVioSystemTools
        Dim oTools As New ZenleVioSystemTools
        oTools.ConnectionString = oStandIns.ConnectionString()
        oTools.URL = oStandIns.WebServicesUrl() & "SystemService.asmx"
        oTools.Timeout = 10000
        Return oTools
    End Function

    ''' <summary>
    ''' Takes a fresh ID from Get_NewIxvadorAsset and saves the asset, whose display ID and serial
    ''' number are what the template tokens [ASSETDISPLAYID] and [ASSETSERIALNUMBER] are expected to
    ''' turn into.
    ''' </summary>
    Private Function NewAsset(ByVal oStandIns As StandIns) As IxvadorAssetDetails
        Dim oAsset As New IxvadorAssetDetails
        oAsset.ConnectionString = oStandIns.ConnectionString()
        oAsset.AssetID = NewTools(oStandIns).Get_NewIxvadorAsset()
        oAsset.AssetDisplayID = "PC-TEST01"
        oAsset.SerialNumber = "SN-4711"
        oAsset.AssetTypeID = 24
        oAsset.AssetStatusID = 1
        Assert.True(oAsset.SetAssetDetails())
        Return oAsset
    End Function

    <Fact>
    Public Sub LogsACallWithItsAuditEntriesAndParsedMails()
        ' The test builds and disposes its own StandIns, and the first logged call is expected to
        ' get ID 1001.
        Using oStandIns As New StandIns
            Dim intTemplateID As Integer = NewTemplate(oStandIns, "Check [ASSETDISPLAYID]", "Serial [ASSETSERIALNUMBER]: [SYSTEMMESSAGE]", 2)

            Dim intCallID As Integer = NewTools(oStandIns).LogCallByTemplate(intTemplateID, NewAsset(oStandIns), "Memory changed")

            Assert.Equal(1001, intCallID)
            ' Subject and description have their tokens replaced and [SYSTEMMESSAGE] takes the
            ' third argument; the template's user 2 is why a third audit row, action 25, follows
            ' 20 and 21.
            Assert.Equal("Check PC-TEST01|Serial SN-4711: Memory changed|1|3|1|1|1|1|2|True", _
                Rows(oStandIns, "SELECT Subject, Description, CallType, ReceivedBy, QueueID, PriorityID, Key1, Key2, UserID, OpenNotificationOnLog FROM tbl_Calls WHERE CallID = 1001")(0))
            Dim datDueDate As Date = CDate(oStandIns.Scalar("SELECT DueDate FROM tbl_Calls WHERE CallID = 1001"))

            Dim astrAudit() As String = Rows(oStandIns, "SELECT ActionID, Subject, Notes FROM tbl_CallAudit WHERE CallID = 1001 ORDER BY ActionCount")
            Assert.Equal(3, astrAudit.Length)
            Assert.StartsWith("20||", astrAudit(0))
            Assert.Equal("21|Your call has been logged [Ticket #1001]|<p>Call 1001 has been logged for PC-TEST01: Check PC-TEST01</p><p>ACME Service Desk, ext. 4000</p>", astrAudit(1))
            ' The due date is read back from the call row and formatted month first, so the
            ' expected text holds whatever due date was worked out.
            Assert.Equal("25|Call assigned to you [Ticket #1001]|<p>Call 1001 (Check PC-TEST01) has been assigned to you. Due: " & Format(datDueDate, "MM/dd/yyyy h:mm:ss tt") & "</p><p>ACME Service Desk, ext. 4000</p>", astrAudit(2))

            Dim strLogged As String = CStr(oStandIns.Scalar("SELECT Description FROM tbl_CallAudit WHERE CallID = 1001 AND ActionID = 20"))
            Assert.StartsWith("Call ID: 1001" & vbNewLine, strLogged)
            Assert.Contains(vbNewLine & "Primary Key: Hardware" & vbNewLine & "Secondary Key: Desktop PC" & vbNewLine & "Tertiary Key: Inventory change" & vbNewLine, strLogged)
            Assert.Contains(vbNewLine & "Assigned To: Helen Carter" & vbNewLine, strLogged)
            Assert.Equal("Call open confirmation", oStandIns.Scalar("SELECT Description FROM tbl_CallAudit WHERE CallID = 1001 AND ActionID = 21"))
        End Using
    End Sub

    <Fact>
    Public Sub SendsNoAssignmentAlertWithoutAUserAndLogsNothingForAnUnknownTemplate()
        Using oStandIns As New StandIns
            Dim oTools As ZenleVioSystemTools = NewTools(oStandIns)
            Dim oAsset As IxvadorAssetDetails = NewAsset(oStandIns)

            Dim intCallID As Integer = oTools.LogCallByTemplate(NewTemplate(oStandIns, "Unassigned", "", 0), oAsset, "")
            Assert.Equal(New String() {"20", "21"}, Rows(oStandIns, "SELECT ActionID FROM tbl_CallAudit WHERE CallID = " & intCallID.ToString & " ORDER BY ActionCount"))

            Assert.Equal(0, oTools.LogCallByTemplate(999, oAsset, ""))
            Assert.Equal(New String() {"Unassigned"}, CallSubjects(oStandIns))
            Assert.Equal("2", Rows(oStandIns, "SELECT COUNT(*) FROM tbl_CallAudit")(0))
        End Using
    End Sub

End Class
