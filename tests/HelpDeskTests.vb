Imports ZenleVio

''' <summary>
''' All tests share one StandIns database; each works on its own call IDs (5001 to 5003) or only
''' reads seed rows such as queue 1.
''' </summary>
Public Class HelpDeskTests
    Implements IClassFixture(Of StandIns)

    Private ReadOnly _oStandIns As StandIns
    Private ReadOnly _strConnectionString As String

    Public Sub New(ByVal oStandIns As StandIns)
        _oStandIns = oStandIns
        _strConnectionString = oStandIns.ConnectionString()
    End Sub

    ''' <summary>
    ''' Loads a call by ID, asserting inside so a missing row fails here.
    ''' </summary>
    Private Function LoadCall(ByVal intCallID As Integer) As CallDetails
        Dim oCallDetails As New CallDetails
        oCallDetails.ConnectionString = _strConnectionString
        oCallDetails.CallID = intCallID
        Assert.True(oCallDetails.GetCallDetails())
        Return oCallDetails
    End Function

    <Fact>
    Public Sub SavesACallWithOneEscalationRowThenUpdatesIt()
        Dim oCallDetails As New CallDetails
        oCallDetails.Clear()
        oCallDetails.ConnectionString = _strConnectionString
        oCallDetails.CallID = 5001
        oCallDetails.SiteID = 1
        oCallDetails.Problem = "Printer's jammed"
        oCallDetails.Description = "Tray 2"
        oCallDetails.CallTypeID = 1
        oCallDetails.ReceivedByID = 2
        oCallDetails.QueueID = 1
        oCallDetails.UserID = 2
        oCallDetails.Key2 = 1
        oCallDetails.DueDate = New Date(2026, 12, 18, 14, 5, 0)
        oCallDetails.OpenNotificationOnLog = True
        Assert.True(oCallDetails.SetCallDetails())

        Dim oLoaded As CallDetails = LoadCall(5001)
        Assert.Equal("Printer's jammed", oLoaded.Problem)
        Assert.Equal(New Date(2026, 12, 18, 14, 5, 0), oLoaded.DueDate)
        ' DateEntered is stamped at save time, so only its date part is compared.
        Assert.Equal(Now.Date, oLoaded.DateEntered.Date)
        Assert.True(oLoaded.OpenNotificationOnLog)
        Assert.False(oLoaded.ClosedOnCall)
        ' These text fields are lookup names resolved from the IDs set above.
        Assert.Equal("Incident", oLoaded.CallType)
        Assert.Equal("Email", oLoaded.ReceivedBy)
        Assert.Equal("Service Desk", oLoaded.QueueName)
        Assert.Equal("Desktop PC", oLoaded.Key2Text)

        oLoaded.Problem = "Printer fixed"
        oLoaded.DueDate = New Date(2026, 12, 21, 9, 0, 0)
        Assert.True(oLoaded.SetCallDetails())
        Dim oUpdated As CallDetails = LoadCall(5001)
        Assert.Equal("Printer fixed", oUpdated.Problem)
        Assert.Equal(New Date(2026, 12, 21, 9, 0, 0), oUpdated.DueDate)
        Assert.Equal(1, CInt(_oStandIns.Scalar("SELECT COUNT(*) FROM tbl_Calls WHERE CallID = 5001")))
        Assert.Equal(1, CInt(_oStandIns.Scalar("SELECT COUNT(*) FROM tbl_CallEscalations WHERE CallID = 5001")))
        Assert.Equal(2, CInt(_oStandIns.Scalar("SELECT SysReplication FROM tbl_CallEscalations WHERE CallID = 5001")))

        ' Clear resets the ID to 0, text to empty and flags to False.
        oUpdated.Clear()
        Assert.Equal(0, oUpdated.CallID)
        Assert.Equal("", oUpdated.Problem)
        Assert.False(oUpdated.OpenNotificationOnLog)
    End Sub

    <Fact>
    Public Sub StoresDatesUnderACultureWithOtherSeparatorsAndDesignators()
        Dim objCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fi-FI")
        Try
            Dim oCallDetails As New CallDetails
            oCallDetails.ConnectionString = _strConnectionString
            oCallDetails.CallID = 5003
            oCallDetails.DueDate = New Date(2026, 12, 18, 14, 5, 0)
            Assert.True(oCallDetails.SetCallDetails())
            Assert.Equal(New Date(2026, 12, 18, 14, 5, 0), LoadCall(5003).DueDate)

            Dim oMailUtil As New IxvadorAssetsMailUtil
            oMailUtil.ConnectionString = _strConnectionString
            Assert.True(oMailUtil.GetCallDetails(5003))
            Dim oDateFormat As New DateFormat
            ' The mail parser renders [DUEDATE] as DateFormat's default DisplayFormat and
            ' [ESTSOLDATE] as an empty string for this call.
            Assert.Equal(oDateFormat.DisplayFormat(New Date(2026, 12, 18, 14, 5, 0)) & "|", oMailUtil.ParseIxvadorAssetsMailText("[DUEDATE]|[ESTSOLDATE]", 0, Nothing))

            Dim intTemplateID As Integer = NewTemplate(_oStandIns, "Culture", "", 0)
            ' LastUpdated is stamped when the template is saved, so it is checked against a
            ' one-minute window ending now.
            Assert.InRange(CDate(_oStandIns.Scalar("SELECT LastUpdated FROM tbl_CallTemplates WHERE TemplateID = " & intTemplateID.ToString)), Now.AddMinutes(-1), Now)

            Dim oAuditLog As New IxvadorAsset_AuditLog
            oAuditLog.ConnectionString = _strConnectionString
            Dim intAssetActionCount As Integer = oAuditLog.Update_AuditLog(5003, 0, 1, 2, "")
            Assert.InRange(CDate(_oStandIns.Scalar("SELECT ActionDate FROM tbl_IxvadorAssetAuditLog WHERE AssetActionCount = " & intAssetActionCount.ToString)), Now.AddMinutes(-1), Now)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = objCulture
        End Try
    End Sub

    <Fact>
    Public Sub InsertsATemplateReturningItsIDThenUpdatesIt()
        Dim oTemplate As New CallTemplateDetails
        oTemplate.ConnectionString = _strConnectionString
        oTemplate.TemplateName = "New PC"
        oTemplate.Problem = "PC [ASSETDISPLAYID] found"
        oTemplate.CallTypeID = 2
        oTemplate.ReceivedByID = 3
        oTemplate.QueueID = 1
        oTemplate.SkillGroupID = 1
        oTemplate.PriorityID = 2
        oTemplate.Key1 = 1
        Dim intTemplateID As Integer = oTemplate.SetCallTemplateDetails()
        Assert.True(intTemplateID > 0)

        oTemplate.TemplateName = "New SMS PC"
        Assert.Equal(intTemplateID, oTemplate.SetCallTemplateDetails())

        Dim oLoaded As New CallTemplateDetails
        oLoaded.ConnectionString = _strConnectionString
        oLoaded.TemplateID = intTemplateID
        Assert.True(oLoaded.GetCallTemplateDetails())
        Assert.Equal("New SMS PC", oLoaded.TemplateName)
        Assert.Equal("PC [ASSETDISPLAYID] found", oLoaded.Problem)
        Assert.Equal("Service Request", oLoaded.CallType)
        Assert.Equal("Automatic", oLoaded.ReceivedBy)
        Assert.Equal("Service Desk", oLoaded.QueueName)
        Assert.Equal("Desktop Support", oLoaded.SkillGroupName)
        Assert.Equal("Hardware", oLoaded.Key1Text)

        oLoaded.TemplateID = intTemplateID + 100
        Assert.False(oLoaded.GetCallTemplateDetails())
    End Sub

    <Fact>
    Public Sub RecordsAnAuditEntryMarksItReadAndCommitsAttachments()
        Dim oActionDetails As New ActionDetails
        oActionDetails.ConnectionString = _strConnectionString
        oActionDetails.URL = _oStandIns.WebServicesUrl() & "SystemService.asmx"
        oActionDetails.Timeout = 10000
        Dim intActionCount As Integer = oActionDetails.Update_AuditLog(5002, 0, 1, 20, 1, "Logged by phone", "a@acme.example", "b@acme.example", "", "", "Call logged", "<p>Body</p>", "not a date", 3725, 0, 0, 1)
        Assert.Equal(intActionCount, CInt(_oStandIns.Scalar("SELECT ActionCount FROM tbl_Counters WHERE RecID = 1")))

        ' MarkAsRead returns False for an unknown count; after the successful call IsUnread reads
        ' 0.
        Assert.True(oActionDetails.MarkAsRead(intActionCount, 3))
        Assert.False(oActionDetails.MarkAsRead(intActionCount + 100, 3))

        Dim strGUID As String = Guid.NewGuid().ToString()
        _oStandIns.Execute("INSERT INTO tbl_CallAuditAttach (UpdateGUID, FileName) VALUES ('" & strGUID & "', 'a.txt')")
        _oStandIns.Execute("INSERT INTO tbl_CallAuditAttach (UpdateGUID, FileName) VALUES ('" & strGUID & "', 'b.txt')")
        ' CommitAttachments returns how many attachment rows carry the GUID: 2 here, 0 for a GUID
        ' with none.
        Assert.Equal(2, oActionDetails.CommitAttachments(strGUID, intActionCount))
        Assert.Equal(0, oActionDetails.CommitAttachments(Guid.NewGuid().ToString(), intActionCount))

        ' Region 2 makes PerformedOn day first, which is why it is compared with a dd/MM/yyyy
        ' rendering of now.
        oActionDetails.Region = 2
        Assert.True(oActionDetails.Get_ActionDetails(intActionCount))
        Assert.Equal(5002, oActionDetails.CallID)
        Assert.Equal("Call Logged", oActionDetails.ActionName)
        Assert.Equal("01:02:05 (hh:mm:ss)", oActionDetails.ActionTime)
        Assert.Equal(0, oActionDetails.IsUnread)
        Assert.Equal("Call logged", oActionDetails.Subject)
        Assert.Equal("<p>Body</p>", oActionDetails.Message)
        Assert.Equal("System", oActionDetails.UserFirstName)
        Assert.StartsWith(Format(Now, "dd/MM/yyyy"), oActionDetails.PerformedOn)

        Assert.False(oActionDetails.Get_ActionDetails(intActionCount + 100))
    End Sub

    <Fact>
    Public Sub LoadsAQueueAndItsOpenConfirmation()
        Dim oQueueDetails As New QueueDetails
        oQueueDetails.ConnectionString = _strConnectionString
        oQueueDetails.QueueID = 1
        Assert.True(oQueueDetails.GetQueueDetails())
        Assert.Equal("Service Desk", oQueueDetails.QueueName)
        Assert.Equal("servicedesk@acme.example", oQueueDetails.PrimaryAddress)
        Assert.True(oQueueDetails.OpenConfirmationOnAutoLog)

        Dim oOpenConfirmation As New OpenConfirmation
        oOpenConfirmation.ConnectionString = _strConnectionString
        oOpenConfirmation.QueueID = 1
        Assert.True(oOpenConfirmation.SetOpenConfirmation())
        Assert.Equal("Your call has been logged", oOpenConfirmation.Subject)
        Assert.True(oOpenConfirmation.CallNumber)
        Assert.False(oOpenConfirmation.HDOperator)

        oQueueDetails.QueueID = 99
        Assert.False(oQueueDetails.GetQueueDetails())
        Assert.Equal("Service Desk", oQueueDetails.QueueName)
        oOpenConfirmation.QueueID = 99
        Assert.False(oOpenConfirmation.SetOpenConfirmation())
    End Sub

    <Fact>
    Public Sub LoadsSystemLabelsAndSwallowsErrors()
        Dim oSystemTools As New ZenleVioSystemTools
        oSystemTools.ConnectionString = _strConnectionString
        Dim hshLabels As Hashtable = oSystemTools.LoadSystemLabels()
        Assert.Equal(30, hshLabels.Count)
        Assert.Equal("Secondary Key", hshLabels("SysLabel13"))

        oSystemTools.ConnectionString = _oStandIns.ConnectionString("NoSuchDatabase")
        Assert.Equal(0, oSystemTools.LoadSystemLabels().Count)
    End Sub

    <Fact>
    Public Sub WorksOutDueDatesInWorkingOrAbsoluteMinutes()
        ' Priority 1 adds 120 working minutes: Monday 14:05 plus two hours is 16:05, inside the
        ' 17:00 close.
        Dim oSystemTools As New ZenleVioSystemTools
        oSystemTools.ConnectionString = _strConnectionString

        ' Queue 1: weekdays 08:30 to 17:00. Priority 1: 120 working minutes; 2: 600; 3: 2880 absolute.
        Assert.Equal(New Date(2026, 12, 14, 16, 5, 0), oSystemTools.Get_DueDate(1, 1, New Date(2026, 12, 14, 14, 5, 0)))
        ' Priority 2 adds 600 working minutes from Friday 16:00: 60 until 17:00, 510 for all of
        ' Monday, then the last 30 from 08:30 Tuesday, giving 09:00.
        Assert.Equal(New Date(2026, 12, 22, 9, 0, 0), oSystemTools.Get_DueDate(1, 2, New Date(2026, 12, 18, 16, 0, 0)))
        ' Priority 3 adds 2880 minutes from Thursday 10:00 and lands on Monday 10:00: two 24-hour
        ' days, Friday and Monday, with the weekend not counted.
        Assert.Equal(New Date(2026, 12, 21, 10, 0, 0), oSystemTools.Get_DueDate(1, 3, New Date(2026, 12, 17, 10, 0, 0)))

        ' No due-date row for the priority: the current time.
        Dim datBefore As Date = Now.AddSeconds(-1)
        ' The result is checked within a second either side of the call, not against the start
        ' time passed in.
        Dim datDue As Date = oSystemTools.Get_DueDate(1, 9, New Date(2026, 12, 14, 14, 5, 0))
        Assert.InRange(datDue, datBefore, Now.AddSeconds(1))
    End Sub

End Class
