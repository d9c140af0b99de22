''' <summary>
''' A caller's part, against the stand-ins of stubs/start.sh: sets up a queue's hours, a template
''' and an enabled exception, logs a call from the template for an asset, then runs one PC
''' synchronisation on the sample SMS inventory.
''' Usage: Example.exe [SQL server, e.g. 127.0.0.1,1433] [sa password] [web services base URL]
''' </summary>
Module Program

    ''' <summary>
    ''' Each argument is optional by position: a missing server, password or base URL falls back to
    ''' the default on its line, so passing only a server keeps the default password and URL.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim strServer As String = If(args.Length > 0, args(0), "127.0.0.1,1433")
        Dim strPassword As String = If(args.Length > 1, args(1), "ZenleVio-Pa55")
        Dim strWebServices As String = If(args.Length > 2, args(2), "http://127.0.0.1:8080/")
        ' Both connection strings log in as sa on the same server and differ only in catalog:
        ' IxvadorAssets for templates, assets and calls, SMS for the synchronisation's
        ' SMSConnectionString.
        Dim strConnectionString As String = "Data Source=" & strServer & ";Initial Catalog=IxvadorAssets;User ID=sa;Password=" & strPassword
        Dim strSMSConnectionString As String = "Data Source=" & strServer & ";Initial Catalog=SMS;User ID=sa;Password=" & strPassword

        ' A queue open weekdays 08:00 to 18:00.
        SqlHelper.ExecuteNonQuery(strConnectionString, CommandType.Text, _
            "UPDATE tbl_Queues SET StartHour = @StartHour, StartMin = 0, EndHour = @EndHour, EndMin = 0, OnlyWeekdays = 1 WHERE QueueID = 1", _
            New SqlParameter("@StartHour", 8), New SqlParameter("@EndHour", 18))

        ' A template for calls raised on an asset.
        Dim oTemplate As New ZenleVio.CallTemplateDetails
        oTemplate.ConnectionString = strConnectionString
        oTemplate.TemplateName = "New PC"
        ' The bracketed words are saved as written; the Problem printed for the logged call below
        ' shows what they became.
        oTemplate.Problem = "New PC [ASSETDISPLAYID] found"
        oTemplate.Description = "Serial [ASSETSERIALNUMBER]: [SYSTEMMESSAGE]"
        oTemplate.CallTypeID = 1
        oTemplate.ReceivedByID = 3
        oTemplate.QueueID = 1
        oTemplate.PriorityID = 1
        oTemplate.UserID = 2
        ' The returned number is used as the template's ID by both the exception update and
        ' LogCallByTemplate, so the template must be saved before either.
        Dim intTemplateID As Integer = oTemplate.SetCallTemplateDetails()

        ' Exception 1 (a new SMS PC) raises a call from that template.
        SqlHelper.ExecuteNonQuery(strConnectionString, CommandType.Text, _
            "UPDATE tbl_IxvadorAsset_Exceptions SET TemplateID = @TemplateID, Status = 1 WHERE AssetExceptionID = 1", _
            New SqlParameter("@TemplateID", intTemplateID))

        Dim oSystemTools As New ZenleVio.ZenleVioSystemTools
        oSystemTools.ConnectionString = strConnectionString
        oSystemTools.URL = strWebServices & "SystemService.asmx"
        oSystemTools.Timeout = 10000
        oSystemTools.SiteID = 1

        Dim oAsset As New ZenleVio.IxvadorAssetDetails
        oAsset.ConnectionString = strConnectionString
        oAsset.AssetID = oSystemTools.Get_NewIxvadorAsset()
        ' The display ID appends the new AssetID (AssetID 7 gives "PC-DEMO7"), so repeated runs
        ' create distinct display IDs.
        oAsset.AssetDisplayID = "PC-DEMO" & oAsset.AssetID.ToString
        oAsset.SerialNumber = "SN-DEMO"
        oAsset.AssetTypeID = 21
        oAsset.SetAssetDetails()

        ' LogCallByTemplate returns the new call's ID; a fresh CallDetails is loaded by that ID to
        ' read back the problem text and due date.
        Dim intCallID As Integer = oSystemTools.LogCallByTemplate(intTemplateID, oAsset, "Logged by the example")
        Dim oCallDetails As New ZenleVio.CallDetails
        oCallDetails.ConnectionString = strConnectionString
        oCallDetails.CallID = intCallID
        oCallDetails.GetCallDetails()
        Console.WriteLine("Call " & intCallID.ToString & ": " & oCallDetails.Problem & ", due " & Format(oCallDetails.DueDate, "yyyy-MM-dd HH:mm"))

        ' One ActionDetails object is reused: each Get_ActionDetails call, given an audit row's
        ' ActionCount, reloads its ActionName and Subject, so each row is printed before the next
        ' load.
        Dim oActionDetails As New ZenleVio.ActionDetails
        oActionDetails.ConnectionString = strConnectionString
        Dim objActions As DataSet = SqlHelper.ExecuteDataset(strConnectionString, CommandType.Text, _
            "SELECT ActionCount FROM tbl_CallAudit WHERE CallID = @CallID ORDER BY ActionCount", New SqlParameter("@CallID", intCallID))
        For Each objRow As DataRow In objActions.Tables(0).Rows
            oActionDetails.Get_ActionDetails(CInt(objRow("ActionCount")))
            Console.WriteLine("  audit " & objRow("ActionCount").ToString & ": " & oActionDetails.ActionName & " " & oActionDetails.Subject)
        Next

        ' The synchronisation gets both databases, the same sa credentials for DTS and two
        ' web-service URLs, and writes its log to a file in the temp folder.
        Dim oSync As New ZenleVio.ManageSMSPCData
        oSync.IxvadorAssetsConnectionString = strConnectionString
        oSync.SMSConnectionString = strSMSConnectionString
        oSync.DTSServer = strServer
        oSync.DTSUsername = "sa"
        oSync.DTSPassword = strPassword
        oSync.URL = strWebServices & "SystemService.asmx"
        oSync.EmployeeDataURL = strWebServices & "EmployeeData.asmx"
        oSync.Timeout = 10000
        oSync.DebugLogFileName = IO.Path.Combine(IO.Path.GetTempPath(), "zenlevio-example-sync.log")
        oSync.SynchronisePCs()

        Console.WriteLine("Synchronised PCs:")
        Dim objAssets As DataSet = SqlHelper.ExecuteDataset(strConnectionString, CommandType.Text, _
            "SELECT AssetID, AssetDisplayID, SerialNumber, FirstName, Surname FROM tbl_IxvadorAssets WHERE SMSID > @SMSID ORDER BY AssetID", New SqlParameter("@SMSID", 0))
        For Each objRow As DataRow In objAssets.Tables(0).Rows
            Console.WriteLine("  asset " & objRow("AssetID").ToString & ": " & objRow("AssetDisplayID").ToString & " (serial " & objRow("SerialNumber").ToString & ") " & objRow("FirstName").ToString & " " & objRow("Surname").ToString)
        Next
        ' Every call with an ID above the example's own call is counted, so this relies on later
        ' calls getting higher IDs and also counts calls logged by others meanwhile.
        Console.WriteLine("Calls raised by the synchronisation: " & CStr(SqlHelper.ExecuteDataset(strConnectionString, CommandType.Text, _
            "SELECT COUNT(*) FROM tbl_Calls WHERE CallID > @CallID", New SqlParameter("@CallID", intCallID)).Tables(0).Rows(0)(0)))
    End Sub

End Module
