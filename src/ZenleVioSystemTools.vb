' Hands out new call, action and asset numbers, computes queue due dates, logs help-desk calls
' from templates, runs stored DTS backup and restore packages, and reads and advances an asset's
' SyncState. The three call counters ask the SysService client first, configured from the URL,
' credential, proxy and timeout fields, and fall back to a single UPDATE on tbl_Counters when that
' yields 0 or throws. LogCallByTemplate ties the rest together: it takes a number from
' Get_NewCall, a due date from Get_DueDate and captions from LoadSystemLabels, saves the call,
' then writes audit entries through ActionDetails. ConnectionString must be set before any
' database method runs, and SiteID and Region flow into every call it logs.
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports System.Net

''' <summary>
''' Besides its four own fields, it reads the URL, credential, proxy and timeout fields and copies
''' them onto each SysService client and ActionDetails object it creates.
''' </summary>
Public Class ZenleVioSystemTools
    Inherits WebServiceSettings

    ''' <summary>
    ''' Connection string for the counter fallback, system labels, asset IDs, due dates and call
    ''' logging; the two SyncState methods take their own connection string instead.
    ''' </summary>
    Private _strConnectionString As String
    ''' <summary>
    ''' Report left by the last ExecuteDTSPackage run: either validation messages, or one line per
    ''' step plus a package verdict. CreateBackup and RestoreBackup return it when the run fails.
    ''' </summary>
    Private _strDTSErrorMessage As String
    ''' <summary>
    ''' Written to each logged call's SiteID and passed to every audit-log entry that
    ''' LogCallByTemplate writes.
    ''' </summary>
    Private _intSiteID As Integer
    ''' <summary>
    ''' Exposed as the Region property and passed to asset-tag replacement, mail parsing and
    ''' ActionDetails.Region.
    ''' </summary>
    Private _intRegionID As Integer

#Region "Properties"
    Public Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get
        Set(ByVal Value As String)
            _strConnectionString = Value
        End Set
    End Property

    Public Property DTSErrorMessage() As String
        Get
            Return _strDTSErrorMessage
        End Get
        Set(ByVal Value As String)
            _strDTSErrorMessage = Value
        End Set
    End Property

    Public Property SiteID() As Integer
        Get
            Return _intSiteID
        End Get
        Set(ByVal Value As Integer)
            _intSiteID = Value
        End Set
    End Property

    Public Property Region() As Integer
        Get
            Return _intRegionID
        End Get
        Set(ByVal Value As Integer)
            _intRegionID = Value
        End Set
    End Property

#End Region

#Region "Increment Counters"
    ''' <summary>
    ''' Returns the next call number. The SysService result is used when it is nonzero; an exception
    ''' or a 0 falls through to the database counter, and 0 comes back only when both routes yield
    ''' nothing.
    ''' </summary>
    Public Function Get_NewCall() As Integer

        Dim blnUseProxy As Boolean = False
        Dim intID As Integer = 0
        Dim objCredentials As System.Net.NetworkCredential
        Dim objProxyCredentials As System.Net.NetworkCredential

        ' Set up reference to web service
        Dim dbs As New SysService.SystemService
        dbs.Url = _strURL

        ' Set up proxy server if required.
        If Not _strProxyURL = "" Then
            blnUseProxy = True
        End If

        objProxyCredentials = New System.Net.NetworkCredential
        objProxyCredentials.UserName = _strProxyUsername
        objProxyCredentials.Password = _strProxyPassword
        objProxyCredentials.Domain = _strProxyDomain

        Dim objProxy As New WebProxy
        If Not _strProxyURL = "" Then
            If _strProxyPort = "" Then
                objProxy.Address = New System.Uri(_strProxyURL)
            Else
                objProxy.Address = New System.Uri(_strProxyURL & ":" & _strProxyPort)
            End If
        End If
        ' Local addresses skip the proxy, and the proxy has its own credentials, separate from the
        ' service credentials set below.
        objProxy.BypassProxyOnLocal = True
        objProxy.Credentials = objProxyCredentials

        If blnUseProxy = True Then
            dbs.Proxy = objProxy
        End If

        objCredentials = New System.Net.NetworkCredential
        objCredentials.UserName = _strUsername
        objCredentials.Password = _strPassword
        objCredentials.Domain = _strDomain

        ' Service credentials and the timeout are applied whether or not a proxy is in use.
        dbs.Credentials = objCredentials
        dbs.Timeout = _intTimeout

        ' Any failure of the remote call, a timeout included, is treated like a 0 result so the
        ' database counter is tried next.
        Try
            intID = dbs.Get_NewCall
        Catch
            intID = 0
        End Try

        If intID = 0 Then
            'try legacy version
            ' One statement raises the counter and returns the number it now holds, so callers
            ' at the same time never get the same number. The column holds the last number
            ' issued: 1041 becomes 1042, and 1042 is returned.
            Dim strSQL As String = "UPDATE tbl_Counters SET CallID = CallID + 1 OUTPUT INSERTED.CallID Where RecID=1"
            Dim drdNewID As SqlDataReader

            drdNewID = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)

            ' With no RecID=1 row, nothing is updated, intID stays 0, and 0 is returned.
            If drdNewID.Read Then
                intID = CInt(drdNewID("CallID"))
            End If

            ' Closing the reader releases the connection that ExecuteReader opened for it.
            drdNewID.Close()
            drdNewID = Nothing
        End If

        dbs = Nothing
        objProxy = Nothing
        objProxyCredentials = Nothing
        objCredentials = Nothing

        Return intID

    End Function

    ''' <summary>
    ''' Same two-step path as Get_NewCall, for the action counter: the service's Get_NewActionCount
    ''' first, then the ActionCount column of the RecID=1 row in tbl_Counters, raised and read back
    ''' in one statement. Returns 0 when neither yields a number.
    ''' </summary>
    Public Function Get_NewActionCount() As Integer

        Dim blnUseProxy As Boolean = False
        Dim intID As Integer = 0
        Dim objCredentials As System.Net.NetworkCredential
        Dim objProxyCredentials As System.Net.NetworkCredential

        ' Set up reference to web service
        Dim dbs As New SysService.SystemService
        dbs.Url = _strURL

        ' Set up proxy server if required.
        If Not _strProxyURL = "" Then
            blnUseProxy = True
        End If

        objProxyCredentials = New System.Net.NetworkCredential
        objProxyCredentials.UserName = _strProxyUsername
        objProxyCredentials.Password = _strProxyPassword
        objProxyCredentials.Domain = _strProxyDomain

        Dim objProxy As New WebProxy
        If Not _strProxyURL = "" Then
            If _strProxyPort = "" Then
                objProxy.Address = New System.Uri(_strProxyURL)
            Else
                objProxy.Address = New System.Uri(_strProxyURL & ":" & _strProxyPort)
            End If
        End If
        objProxy.BypassProxyOnLocal = True
        objProxy.Credentials = objProxyCredentials

        If blnUseProxy = True Then
            dbs.Proxy = objProxy
        End If

        objCredentials = New System.Net.NetworkCredential
        objCredentials.UserName = _strUsername
        objCredentials.Password = _strPassword
        objCredentials.Domain = _strDomain

        dbs.Credentials = objCredentials
        dbs.Timeout = _intTimeout

        Try
            intID = dbs.Get_NewActionCount
        Catch
            intID = 0
        End Try

        ' A 0 from the service cannot be told apart from a failed call, so both reach this
        ' fallback.
        If intID = 0 Then
            'try legacy version
            Dim strSQL As String = "UPDATE tbl_Counters SET ActionCount = ActionCount + 1 OUTPUT INSERTED.ActionCount Where RecID=1"
            Dim drdNewID As SqlDataReader

            drdNewID = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)

            ' With no RecID=1 row the UPDATE outputs nothing, intID stays 0 and 0 is returned.
            If drdNewID.Read Then
                intID = CInt(drdNewID("ActionCount"))
            End If

            drdNewID.Close()
            drdNewID = Nothing
        End If

        dbs = Nothing
        objProxy = Nothing
        objProxyCredentials = Nothing
        objCredentials = Nothing

        Return intID

    End Function

    ''' <summary>
    ''' Same path again for the call-action counter, with the CallActionID column as the fallback.
    ''' </summary>
    Public Function Get_NewCallAction() As Integer

        Dim blnUseProxy As Boolean = False
        Dim intID As Integer = 0
        Dim objCredentials As System.Net.NetworkCredential
        Dim objProxyCredentials As System.Net.NetworkCredential

        ' Set up reference to web service
        Dim dbs As New SysService.SystemService
        dbs.Url = _strURL

        ' Set up proxy server if required.
        If Not _strProxyURL = "" Then
            blnUseProxy = True
        End If

        objProxyCredentials = New System.Net.NetworkCredential
        objProxyCredentials.UserName = _strProxyUsername
        objProxyCredentials.Password = _strProxyPassword
        objProxyCredentials.Domain = _strProxyDomain

        Dim objProxy As New WebProxy
        If Not _strProxyURL = "" Then
            If _strProxyPort = "" Then
                objProxy.Address = New System.Uri(_strProxyURL)
            Else
                objProxy.Address = New System.Uri(_strProxyURL & ":" & _strProxyPort)
            End If
        End If
        objProxy.BypassProxyOnLocal = True
        objProxy.Credentials = objProxyCredentials

        If blnUseProxy = True Then
            dbs.Proxy = objProxy
        End If

        objCredentials = New System.Net.NetworkCredential
        objCredentials.UserName = _strUsername
        objCredentials.Password = _strPassword
        objCredentials.Domain = _strDomain

        dbs.Credentials = objCredentials
        dbs.Timeout = _intTimeout

        Try
            intID = dbs.Get_NewCallAction
        Catch
            intID = 0
        End Try

        ' If the service gave 0 or threw, CallActionID is raised by one and its new value read
        ' back in the same statement: 77 becomes 78, and 78 is returned.
        If intID = 0 Then
            'try legacy version
            Dim strSQL As String = "UPDATE tbl_Counters SET CallActionID = CallActionID + 1 OUTPUT INSERTED.CallActionID Where RecID=1"
            Dim drdNewID As SqlDataReader

            drdNewID = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)

            If drdNewID.Read Then
                intID = CInt(drdNewID("CallActionID"))
            End If

            drdNewID.Close()
            drdNewID = Nothing
        End If

        dbs = Nothing
        objProxy = Nothing
        objProxyCredentials = Nothing
        objCredentials = Nothing

        Return intID

    End Function

    ''' <summary>
    ''' Builds a lookup from each SystemLabel to its CustomLabel; LogCallByTemplate reads keys
    ''' SysLabel1 to SysLabel19 from it for audit text and subjects. Rows where either column is
    ''' NULL are left out.
    ''' </summary>
    Public Function LoadSystemLabels() As Hashtable

        Dim arySystemLabels As New Hashtable

        Dim strSQL As String = "SELECT SystemLabel, CustomLabel FROM tbl_SystemLabels"
        Try
            Dim drd As SqlDataReader

            drd = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)

            Do While drd.Read()
                ' Hashtable.Add throws on a repeated SystemLabel; the empty Catch then returns the
                ' entries gathered before that row, and an error while opening the query returns
                ' an empty table.
                If Not IsDBNull(drd("SystemLabel")) AndAlso Not IsDBNull(drd("CustomLabel")) Then
                    arySystemLabels.Add(drd("SystemLabel"), drd("CustomLabel"))
                End If
            Loop
            drd.Close()
            drd = Nothing

        Catch ex As Exception

        End Try

        Return arySystemLabels

    End Function

    ' --> New Assets Functionality
    Public Function Get_NewIxvadorAsset() As Integer

        ' The next asset ID comes from stored procedure sp_GetNextIxvadorAssetID through its
        ' @AssetID output parameter; the -99 start value is overwritten by CInt of that value, and
        ' the row count in intUpdated is not consulted.
        Dim intNewID As Integer = -99
        Dim intUpdated As Integer

        Dim prmNewID As New SqlParameter
        prmNewID.DbType = DbType.Int32
        prmNewID.ParameterName = "@AssetID"
        ' Output direction makes ADO.NET copy the procedure's value back into prmNewID.Value once
        ' ExecuteNonQuery returns.
        prmNewID.Direction = ParameterDirection.Output

        intUpdated = SqlHelper.ExecuteNonQuery( _
            _strConnectionString, _
            CommandType.StoredProcedure, _
            "sp_GetNextIxvadorAssetID", _
            prmNewID)

        intNewID = CInt(prmNewID.Value)

        Return intNewID

    End Function

    ' --> New Assets Functionality
    Public Function Get_NewIxvadorAssetActionCount() As Integer

        ' Same pattern for the asset action count, read from @AssetActionCount as set by
        ' sp_GetNextIxvadorAssetActionCount.
        Dim intNewID As Integer = -99
        Dim intUpdated As Integer

        Dim prmNewID As New SqlParameter
        prmNewID.DbType = DbType.Int32
        prmNewID.ParameterName = "@AssetActionCount"
        prmNewID.Direction = ParameterDirection.Output

        intUpdated = SqlHelper.ExecuteNonQuery( _
            _strConnectionString, _
            CommandType.StoredProcedure, _
            "sp_GetNextIxvadorAssetActionCount", _
            prmNewID)

        intNewID = CInt(prmNewID.Value)

        Return intNewID

    End Function
#End Region

#Region "Call Logging"

    ' --> New Assets Functionality
    Public Function LogCallByTemplate(ByVal intTemplateID As Integer, ByVal oIxvadorAssetDetails As IxvadorAssetDetails, ByVal strSystemMessage As String) As Integer
        ' Logs one call from template intTemplateID: the template supplies nearly every field, the
        ' queue supplies due-date rules, signature and notification texts, and
        ' oIxvadorAssetDetails fills asset tags in the text. Returns the new call number, or 0
        ' when the template cannot be loaded or SetCallDetails fails; no audit entries are written
        ' in either case.
        Dim hshSystemLabels As New Hashtable
        Dim blnCallLogged As Boolean = False
        Dim intCallID As Integer
        Dim datDueDate As Date
        Dim intReturnCode As Integer
        Dim intChecked As Integer
        Dim strSubject As String
        Dim intQueueID As Integer
        Dim intPriorityID As Integer

        Dim oCallTemplateDetails As New CallTemplateDetails
        oCallTemplateDetails.ConnectionString = _strConnectionString
        oCallTemplateDetails.TemplateID = intTemplateID
        Dim oIxvadorAssetsMailUtil As New IxvadorAssetsMailUtil
        oIxvadorAssetsMailUtil.ConnectionString = _strConnectionString

        ' Nothing past this point runs without the template, so a missing template draws no call
        ' number.
        If oCallTemplateDetails.GetCallTemplateDetails = True Then
            ' The number is drawn before the call is saved; if saving fails below, that number is
            ' used up and 0 is returned.
            intCallID = Me.Get_NewCall

            intQueueID = oCallTemplateDetails.QueueID
            intPriorityID = oCallTemplateDetails.PriorityID

            Dim oQueueDetails As New QueueDetails
            oQueueDetails.ConnectionString = _strConnectionString
            oQueueDetails.QueueID = intQueueID
            oQueueDetails.GetQueueDetails()

            ' The due date is counted from the present moment, using the queue's hours and the
            ' template's priority.
            datDueDate = Me.Get_DueDate(intQueueID, intPriorityID, Now())

            ' Fields come from the template except CallID, SiteID, DueDate and the notification
            ' and lock settings assigned at the end.
            Dim oCallDetails As New CallDetails
            oCallDetails.ConnectionString = _strConnectionString
            oCallDetails.CallID = intCallID
            oCallDetails.SiteID = _intSiteID
            oCallDetails.CallStatus = oCallTemplateDetails.CallStatus
            oCallDetails.CallStatusID = oCallTemplateDetails.CallStatusID
            oCallDetails.CallType = oCallTemplateDetails.CallType
            oCallDetails.CallTypeID = oCallTemplateDetails.CallTypeID
            oCallDetails.CompanyName = oCallTemplateDetails.CompanyName
            oCallDetails.CompanyID = oCallTemplateDetails.CompanyID
            oCallDetails.ContactID = oCallTemplateDetails.ContactID
            oCallDetails.Computer = oCallTemplateDetails.Computer
            oCallDetails.DateEntered = oCallTemplateDetails.DateEntered
            oCallDetails.Department = oCallTemplateDetails.Department
            oCallDetails.Description = oCallTemplateDetails.Description
            oCallDetails.Division = oCallTemplateDetails.Division
            oCallDetails.DueDate = datDueDate
            ' CDate(Nothing) is the default Date, 1 January of year 1, leaving the estimated
            ' solution date unset; the audit text below prints that line empty.
            oCallDetails.EstSolDate = CDate(Nothing)
            oCallDetails.Email = oCallTemplateDetails.Email
            oCallDetails.FirstName = oCallTemplateDetails.FirstName
            oCallDetails.HDUserFirstName = oCallTemplateDetails.HDUserFirstName
            oCallDetails.HDUserFullName = oCallTemplateDetails.HDUserFullName
            oCallDetails.HDUserID = oCallTemplateDetails.HDUserID
            oCallDetails.HDUserLastName = oCallTemplateDetails.HDUserLastName
            oCallDetails.Key1 = oCallTemplateDetails.Key1
            oCallDetails.Key1Text = oCallTemplateDetails.Key1Text
            oCallDetails.Key2 = oCallTemplateDetails.Key2
            oCallDetails.Key2Text = oCallTemplateDetails.Key2Text
            oCallDetails.Key3 = oCallTemplateDetails.Key3
            oCallDetails.Key3Text = oCallTemplateDetails.Key3Text
            oCallDetails.LastName = oCallTemplateDetails.LastName
            oCallDetails.Location = oCallTemplateDetails.Location
            oCallDetails.Phone = oCallTemplateDetails.Phone
            oCallDetails.PriorityID = oCallTemplateDetails.PriorityID
            oCallDetails.Problem = oCallTemplateDetails.Problem
            oCallDetails.QueueID = oCallTemplateDetails.QueueID
            oCallDetails.QueueName = oCallTemplateDetails.QueueName
            oCallDetails.ReceivedBy = oCallTemplateDetails.ReceivedBy
            oCallDetails.ReceivedByID = oCallTemplateDetails.ReceivedByID
            oCallDetails.ReqCompanyName = oCallTemplateDetails.ReqCompanyName
            oCallDetails.ReqCompanyID = oCallTemplateDetails.ReqCompanyID
            oCallDetails.ReqContactID = oCallTemplateDetails.ReqContactID
            oCallDetails.ReqComputer = oCallTemplateDetails.ReqComputer
            oCallDetails.ReqDepartment = oCallTemplateDetails.ReqDepartment
            oCallDetails.ReqDivision = oCallTemplateDetails.ReqDivision
            oCallDetails.ReqEmail = oCallTemplateDetails.ReqEmail
            oCallDetails.ReqFirstName = oCallTemplateDetails.ReqFirstName
            oCallDetails.ReqLastName = oCallTemplateDetails.ReqLastName
            oCallDetails.ReqLocation = oCallTemplateDetails.ReqLocation
            oCallDetails.ReqPhone = oCallTemplateDetails.ReqPhone
            oCallDetails.ReqUsername = oCallTemplateDetails.ReqUsername
            oCallDetails.SkillGroupID = oCallTemplateDetails.SkillGroupID
            oCallDetails.SkillGroupName = oCallTemplateDetails.SkillGroupName
            oCallDetails.Solution = oCallTemplateDetails.Solution
            oCallDetails.SolutionType = oCallTemplateDetails.SolutionType
            oCallDetails.SolutionTypeID = oCallTemplateDetails.SolutionTypeID
            oCallDetails.UserFirstName = oCallTemplateDetails.UserFirstName
            oCallDetails.UserFullName = oCallTemplateDetails.UserFullName
            oCallDetails.UserID = oCallTemplateDetails.UserID
            oCallDetails.UserLastName = oCallTemplateDetails.UserLastName
            oCallDetails.Username = oCallTemplateDetails.Username
            oCallDetails.ClosedOnCall = False
            oCallDetails.CloseNotificationOnLog = False
            ' Open notification follows the queue's auto-log setting, while the call is logged
            ' open with close notification off.
            oCallDetails.OpenNotificationOnLog = oQueueDetails.OpenConfirmationOnAutoLog
            oCallDetails.Notification = 1
            oCallDetails.EmailNotification = False
            oCallDetails.CallLocked = 0

            ' --> Replace Problem, Description(2) tags with appropriate values
            oCallDetails.Problem = oIxvadorAssetsMailUtil.ReplaceAssetTags(oCallDetails.Problem, _intRegionID, oIxvadorAssetDetails)
            ' Asset tags are filled in Problem and Description before [SYSTEMMESSAGE] is replaced,
            ' so any tags inside strSystemMessage are left as written.
            oCallDetails.Description = oIxvadorAssetsMailUtil.ReplaceAssetTags(oCallDetails.Description, _intRegionID, oIxvadorAssetDetails)

            ' Count -1 replaces every occurrence, and CompareMethod.Text matches the tag in any
            ' letter case, such as [SystemMessage].
            oCallDetails.Description = Replace(oCallDetails.Description, "[SYSTEMMESSAGE]", strSystemMessage, 1, -1, CompareMethod.Text)

            ' Only a successful save leads to audit entries and notifications; blnCallLogged then
            ' decides the return value at the end.
            If oCallDetails.SetCallDetails = True Then
                blnCallLogged = True

                ' Insert audit log entry for call logging
                hshSystemLabels = Me.LoadSystemLabels
                ' Each SysLabel key read below must exist in tbl_SystemLabels, because a missing
                ' key yields Nothing and calling ToString on it throws.
                Dim oActionDetails As New ActionDetails

                ' The audit text has one labelled line per field, with configurable captions for
                ' most field names and fixed ones for Logged By, Received By, Due Date and the two
                ' requestor blocks; Due Date is written as day/month/four-digit year and 24-hour
                ' time.
                Dim strAuditLogDetails As String = _
                    "" & hshSystemLabels("SysLabel2").ToString & ": " & oCallDetails.CallID.ToString & vbNewLine & _
                    "Logged By: " & oCallDetails.HDUserFullName & vbNewLine & _
                    "" & hshSystemLabels("SysLabel3").ToString & ": " & oCallDetails.Problem & vbNewLine & _
                    "" & hshSystemLabels("SysLabel4").ToString & ": " & oCallDetails.CallType & vbNewLine & _
                    "Received By: " & oCallDetails.ReceivedBy & vbNewLine & _
                    "" & hshSystemLabels("SysLabel5").ToString & ": " & oCallDetails.Description & vbNewLine & _
                    "" & hshSystemLabels("SysLabel6").ToString & ": " & oCallDetails.SolutionType & vbNewLine & _
                    "" & hshSystemLabels("SysLabel7").ToString & ": " & oCallDetails.Solution & vbNewLine & _
                    "" & hshSystemLabels("SysLabel8").ToString & ": " & oCallDetails.QueueName & vbNewLine & _
                    "" & hshSystemLabels("SysLabel9").ToString & ": " & oCallDetails.SkillGroupName & vbNewLine & _
                    "" & hshSystemLabels("SysLabel10").ToString & ": " & oCallDetails.UserFullName & vbNewLine & _
                    "" & hshSystemLabels("SysLabel11").ToString & ": " & oCallDetails.PriorityID.ToString & vbNewLine & _
                    "" & hshSystemLabels("SysLabel12").ToString & ": " & oCallDetails.Key1Text & vbNewLine & _
                    "" & hshSystemLabels("SysLabel13").ToString & ": " & oCallDetails.Key2Text & vbNewLine & _
                    "" & hshSystemLabels("SysLabel14").ToString & ": " & oCallDetails.Key3Text & vbNewLine & _
                    "Due Date: " & Format(oCallDetails.DueDate, "dd/MM/yyyy HH:mm:ss") & vbNewLine & _
                    "Est Soln Date: " & vbNewLine & _
                    "Primary Requestor " & vbNewLine & _
                    "Company: " & oCallDetails.CompanyName & vbNewLine & _
                    "First Name: " & oCallDetails.FirstName & vbNewLine & _
                    "Last Name: " & oCallDetails.LastName & vbNewLine & _
                    "Email: " & oCallDetails.Email & vbNewLine & _
                    "Phone: " & oCallDetails.Phone & vbNewLine & _
                    "" & hshSystemLabels("SysLabel15").ToString & ": " & oCallDetails.Division & vbNewLine & _
                    "" & hshSystemLabels("SysLabel16").ToString & ": " & oCallDetails.Department & vbNewLine & _
                    "" & hshSystemLabels("SysLabel17").ToString & ": " & oCallDetails.Location & vbNewLine & _
                    "" & hshSystemLabels("SysLabel18").ToString & ": " & oCallDetails.Computer & vbNewLine & _
                    "" & hshSystemLabels("SysLabel19").ToString & ": " & oCallDetails.Username & vbNewLine & _
                    "Secondary Requestor " & vbNewLine & _
                    "Company: " & oCallDetails.ReqCompanyName & vbNewLine & _
                    "First Name: " & oCallDetails.ReqFirstName & vbNewLine & _
                    "Last Name: " & oCallDetails.ReqLastName & vbNewLine & _
                    "Email: " & oCallDetails.ReqEmail & vbNewLine & _
                    "Phone: " & oCallDetails.ReqPhone & vbNewLine & _
                    "" & hshSystemLabels("SysLabel15").ToString & ": " & oCallDetails.ReqDivision & vbNewLine & _
                    "" & hshSystemLabels("SysLabel16").ToString & ": " & oCallDetails.ReqDepartment & vbNewLine & _
                    "" & hshSystemLabels("SysLabel17").ToString & ": " & oCallDetails.ReqLocation & vbNewLine & _
                    "" & hshSystemLabels("SysLabel18").ToString & ": " & oCallDetails.ReqComputer & vbNewLine & _
                    "" & hshSystemLabels("SysLabel19").ToString & ": " & oCallDetails.ReqUsername & vbNewLine

                ' Set up web service connection properties
                oActionDetails.ConnectionString = _strConnectionString
                ' The same URL, credential, timeout and proxy settings this class applies to its
                ' own SysService client are copied onto ActionDetails.
                oActionDetails.URL = _strURL
                oActionDetails.Username = _strUsername
                oActionDetails.Password = _strPassword
                oActionDetails.Domain = _strDomain
                oActionDetails.Timeout = _intTimeout
                oActionDetails.ProxyURL = _strProxyURL
                oActionDetails.ProxyPort = _strProxyPort
                oActionDetails.ProxyUsername = _strProxyUsername
                oActionDetails.ProxyPassword = _strProxyPassword
                oActionDetails.ProxyDomain = _strProxyDomain
                oActionDetails.Region = _intRegionID

                ' The first entry, with 20 in the fourth argument, carries the logging summary
                ' built above; the open-confirmation and assignment entries below put 21 and 25 in
                ' that position.
                intReturnCode = oActionDetails.Update_AuditLog(intCallID, _
                    0, _
                    _intSiteID, _
                    20, _
                    1, _
                    strAuditLogDetails, _
                    "", _
                    "", _
                    "", _
                    "", _
                    "", _
                    "", _
                    "", _
                    0, _
                    0, _
                    1, _
                    1)

                ' Send call notifications.

                ' First, send open confirmation.
                Dim oOpenConfirmation As New OpenConfirmation
                Dim strOCSubject As String
                Dim strOCMessage As String
                Dim strOCPrimaryAddress As String

                oOpenConfirmation.ConnectionString = _strConnectionString
                oOpenConfirmation.QueueID = intQueueID
                ' SetOpenConfirmation is called for this queue before its Subject and Message are
                ' read below.
                oOpenConfirmation.SetOpenConfirmation()

                If Not oQueueDetails.PrimaryAddress = "" Then
                    strOCPrimaryAddress = oQueueDetails.PrimaryAddress
                Else
                    strOCPrimaryAddress = ""
                End If

                ' A subject gets the ticket suffix, so "Request received" becomes "Request
                ' received [Ticket #1042]"; a blank subject stays blank rather than becoming only
                ' the suffix.
                If Not oOpenConfirmation.Subject = "" Then
                    strOCSubject = oOpenConfirmation.Subject & " [Ticket #" & intCallID.ToString & "]"
                Else
                    strOCSubject = ""
                End If

                strOCMessage = oOpenConfirmation.Message

                ' The queue signature, when set, is appended straight onto the message with no
                ' separator added.
                If Not oQueueDetails.QueueSignature = "" Then
                    strOCMessage = strOCMessage & oQueueDetails.QueueSignature
                End If
                ' --> Parse the open conf. and CAA messages before dispatching them to
                ' the appropriate agent.
                If oIxvadorAssetsMailUtil.GetCallDetails(intCallID) Then
                    ' Parsing happens only when the mail helper finds the call by intCallID;
                    ' otherwise subject and message keep their unparsed text.
                    strOCSubject = oIxvadorAssetsMailUtil.ParseIxvadorAssetsMailText(strOCSubject, _intRegionID, oIxvadorAssetDetails)
                    strOCMessage = oIxvadorAssetsMailUtil.ParseIxvadorAssetsMailText(strOCMessage, _intRegionID, oIxvadorAssetDetails)
                End If

                ' 21 marks the open-confirmation entry, and its audit subject starts with caption
                ' SysLabel1.
                intChecked = 21
                strSubject = hshSystemLabels("SysLabel1").ToString & " open confirmation"

                ' An entry is written either way; the two calls differ only in the sixteenth
                ' argument, 1 when the queue confirms on auto-log and 0 when it does not.
                If oQueueDetails.OpenConfirmationOnAutoLog = True Then
                    intReturnCode = oActionDetails.Update_AuditLog(intCallID, _
                        0, _
                        _intSiteID, _
                        intChecked, _
                        1, _
                        strSubject, _
                        "", _
                        "", _
                        "", _
                        "", _
                        strOCSubject, _
                        strOCMessage, _
                        "", _
                        0, _
                        0, _
                        1, _
                        1)
                Else
                    intReturnCode = oActionDetails.Update_AuditLog(intCallID, _
                        0, _
                        _intSiteID, _
                        intChecked, _
                        1, _
                        strSubject, _
                        "", _
                        "", _
                        "", _
                        "", _
                        strOCSubject, _
                        strOCMessage, _
                        "", _
                        0, _
                        0, _
                        0, _
                        1)
                End If

                ' The assignment alert is written only when the template assigns a user; it reuses
                ' strOCSubject and strOCMessage, rebuilt from the queue's CAA subject and message
                ' with the same suffix, signature and parsing rules.
                If Not oCallDetails.UserID = Nothing Then
                    ' Send CAA.
                    If Not oQueueDetails.CAASubject = "" Then
                        strOCSubject = oQueueDetails.CAASubject & " [Ticket #" & intCallID.ToString & "]"
                    Else
                        strOCSubject = ""
                    End If

                    strOCMessage = oQueueDetails.CAAMessage
                    If Not oQueueDetails.QueueSignature = "" Then
                        strOCMessage = strOCMessage & oQueueDetails.QueueSignature
                    End If
                    ' --> Parse the open conf. and CAA messages before dispatching them to
                    ' the appropriate agent.
                    If oIxvadorAssetsMailUtil.GetCallDetails(intCallID) Then
                        strOCSubject = oIxvadorAssetsMailUtil.ParseIxvadorAssetsMailText(strOCSubject, _intRegionID, oIxvadorAssetDetails)
                        strOCMessage = oIxvadorAssetsMailUtil.ParseIxvadorAssetsMailText(strOCMessage, _intRegionID, oIxvadorAssetDetails)
                    End If

                    ' 25 marks the assignment-alert entry, which carries 1 in the sixteenth
                    ' argument like a confirmed open.
                    intChecked = 25
                    strSubject = hshSystemLabels("SysLabel1").ToString & " assignment alert"
                    intReturnCode = oActionDetails.Update_AuditLog(intCallID, _
                        0, _
                        _intSiteID, _
                        intChecked, _
                        1, _
                        strSubject, _
                        "", _
                        "", _
                        "", _
                        "", _
                        strOCSubject, _
                        strOCMessage, _
                        "", _
                        0, _
                        0, _
                        1, _
                        1)
                End If

                oActionDetails = Nothing
                oCallDetails = Nothing

            End If

            oQueueDetails = Nothing

        End If
        oIxvadorAssetsMailUtil = Nothing
        oCallTemplateDetails = Nothing

        ' Returns 0 when the template was missing or the save failed, even if a call number had
        ' already been drawn.
        If blnCallLogged = False Then intCallID = 0

        Return intCallID

    End Function
#End Region

#Region "Due Date Calculation"

    ''' <summary>
    ''' Works out when a call on queue intQueueID with priority intPriority falls due, starting from
    ''' datCallDate. Hours come from tbl_Queues and the allowance in minutes from tbl_QueueDueDates;
    ''' without all four hour values, without a matching priority row, or with NumMins of 0 or less
    ''' in working-hours mode, the result is the current time, not datCallDate.
    ''' </summary>
    Public Function Get_DueDate(ByVal intQueueID As Integer, _
        ByVal intPriority As Integer, _
        ByVal datCallDate As Date) As Date

        ' -1 marks a value the queue row does not supply; the due-date work runs only when none of
        ' the four is -1, which holds for absolute mode too.
        Dim intStartHour As Integer = -1
        Dim intStartMinute As Integer = -1
        Dim intEndHour As Integer = -1
        Dim intEndMinute As Integer = -1

        Dim intStartTimeInMins As Integer
        Dim intEndTimeInMins As Integer
        Dim intNumWorkingMins As Integer
        Dim intDayWorkingMins As Integer
        Dim intMinsLeftToday As Integer
        Dim intSystemHour As Integer
        Dim intSystemMinute As Integer
        Dim intSystemTotalMins As Integer

        Dim blnOnlyWeekdays As Boolean = False
        Dim datDueDate As Date
        Dim strDueDate As String = ""
        Dim intNumDaysOut As Integer
        Dim intDaysAdded As Integer
        Dim blnDayIsFound As Boolean
        Dim blnAbsoluteMins As Boolean = False
        Dim intUpdatedQuickDueDate As Integer = -1
        Dim iDayOfWeek As Integer
        Dim iNewMins As Integer

        ' Result kept whenever no rule below produces a date.
        datDueDate = Now()

        ' Get site start/end hours and minutes for the queue
        Dim strSQL As String = "SELECT StartHour, StartMin, EndHour, EndMin, OnlyWeekdays FROM tbl_Queues WHERE QueueID = " & intQueueID.ToString
        Dim drdTimes As SqlDataReader
        drdTimes = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
        If drdTimes.Read() Then

            If Not IsDBNull(drdTimes("StartHour")) Then
                intStartHour = CInt(drdTimes("StartHour"))
            End If

            If Not IsDBNull(drdTimes("StartMin")) Then
                intStartMinute = CInt(drdTimes("StartMin"))
            End If

            If Not IsDBNull(drdTimes("EndHour")) Then
                intEndHour = CInt(drdTimes("EndHour"))
            End If

            If Not IsDBNull(drdTimes("EndMin")) Then
                intEndMinute = CInt(drdTimes("EndMin"))
            End If

            If Not IsDBNull(drdTimes("OnlyWeekdays")) Then
                blnOnlyWeekdays = CBool(drdTimes("OnlyWeekdays"))
            End If

        End If
        drdTimes.Close()

        If intStartHour <> -1 And intStartMinute <> -1 And _
         intEndHour <> -1 And intEndMinute <> -1 Then

            ' AbsoluteMins true adds NumMins as elapsed time; false counts it only inside the
            ' queue's working hours, Monday to Friday.
            strSQL = "SELECT NumMins, AbsoluteMins FROM tbl_QueueDueDates WHERE PriorityID = " & intPriority.ToString & " AND QueueID = " & intQueueID.ToString
            drdTimes = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)

            If drdTimes.Read() Then

                If Not IsDBNull(drdTimes("NumMins")) Then
                    intUpdatedQuickDueDate = CInt(drdTimes("NumMins"))
                End If
                If Not IsDBNull(drdTimes("AbsoluteMins")) Then
                    blnAbsoluteMins = CBool(drdTimes("AbsoluteMins"))
                End If
            End If
            drdTimes.Close()

            If intUpdatedQuickDueDate <> -1 Then
                intNumWorkingMins = intUpdatedQuickDueDate

                If blnAbsoluteMins = False Then
                    ' Calculate mins for number of days out for due date
                    ' NOT Absolute Mins, so with operating hours/weekdays
                    intStartTimeInMins = (intStartHour * 60) + intStartMinute
                    ' With hours 09:00 to 17:00, start is 540 and end is 1020 minutes after
                    ' midnight, so a working day holds 480 minutes.
                    intEndTimeInMins = (intEndHour * 60) + intEndMinute
                    intDayWorkingMins = intEndTimeInMins - intStartTimeInMins

                    ' With vbSunday, Sunday is 1 and Saturday 7, so 2 to 6 below means Monday to
                    ' Friday; weekends never count in this mode, whatever OnlyWeekdays says.
                    iDayOfWeek = Weekday(datCallDate, vbSunday)

                    If intNumWorkingMins > 0 Then

                        intMinsLeftToday = 0

                        If iDayOfWeek >= 2 And iDayOfWeek <= 6 Then
                            blnDayIsFound = False
                            intSystemHour = Hour(datCallDate)
                            intSystemMinute = Minute(datCallDate)
                            intSystemTotalMins = 0

                            ' Splitting off 12 hours and adding 720 still gives minutes since
                            ' midnight: 15:00 becomes 3 hours plus 720, that is 900.
                            If intSystemHour > 12 Then
                                intSystemHour = intSystemHour - 12
                                intSystemTotalMins = 12 * 60
                            End If

                            intSystemTotalMins = intSystemTotalMins + (intSystemHour * 60) + intSystemMinute

                            ' Only a call strictly between opening and closing earns minutes on
                            ' its own day: at 15:00 with closing at 1020, 120 minutes remain.
                            ' Before opening, at or after closing, or on a weekend, none do.
                            If intSystemTotalMins > intStartTimeInMins Then
                                If intSystemTotalMins < intEndTimeInMins Then
                                    intMinsLeftToday = intEndTimeInMins - intSystemTotalMins
                                End If
                            End If
                        End If


                        ' Calculate mins left minus difference between now until the end of the start day
                        intNumDaysOut = intUpdatedQuickDueDate - intMinsLeftToday

                        ' intNumDaysOut holds minutes still owed after today. Zero or less means
                        ' the call is due today: at 15:00 with 60 minutes allowed, 60 - 120 = -60,
                        ' and the due time is 900 + 60 = 960, written as 04:00:00 PM.
                        If intNumDaysOut <= 0 Then
                            iNewMins = intSystemTotalMins + intUpdatedQuickDueDate
                            ' Date and time are written as text in yyyy-MM-dd plus hh:mm:ss AM/PM
                            ' form and turned back into a Date at the end by CDate.
                            strDueDate = Year(datCallDate) & "-" & Month(datCallDate).ToString("00") & "-" & Day(datCallDate).ToString("00") & " " & MinsToTime(iNewMins)
                        End If

                        If intNumDaysOut > 0 Then
                            blnDayIsFound = False
                            intDaysAdded = 0
                            ' Walks forward a day at a time, skipping Saturday and Sunday, taking
                            ' a full working day off the remainder until it reaches zero or below,
                            ' then adding that day back. Wednesday 15:00 with 240 allowed: 240 -
                            ' 120 = 120 owed; Thursday gives 120 - 480 = -360, 120 is restored,
                            ' and the call is due Thursday at 540 + 120 = 660, 11:00:00 AM.
                            Do
                                iDayOfWeek = iDayOfWeek + 1
                                intDaysAdded = intDaysAdded + 1

                                ' Wraps past Saturday (7) round to Sunday (1).
                                If iDayOfWeek = 8 Then iDayOfWeek = 1
                                ' Check if weekday is Monday to Friday
                                If iDayOfWeek >= 2 And iDayOfWeek <= 6 Then
                                    intNumDaysOut = intNumDaysOut - intDayWorkingMins
                                    If intNumDaysOut <= 0 Then
                                        ' Adding the day back leaves the minutes used on the due
                                        ' day itself, from 1 up to a full working day.
                                        intNumDaysOut = intNumDaysOut + intDayWorkingMins
                                        blnDayIsFound = True
                                    End If
                                End If
                            Loop Until blnDayIsFound = True

                            iNewMins = intStartTimeInMins + intNumDaysOut
                            ' intDaysAdded counts calendar days, weekends included, so Friday plus
                            ' one working day adds 3.
                            datDueDate = DateAdd("d", CDbl(intDaysAdded), datCallDate)
                            strDueDate = Year(datDueDate) & "-" & Month(datDueDate).ToString("00") & "-" & Day(datDueDate).ToString("00") & " " & MinsToTime(iNewMins)
                        End If

                    End If

                Else

                    ' Absolute Mins, so just add mins, and mins don't have to be within hours/weekdays
                    datDueDate = DateAdd(DateInterval.Minute, CDbl(intNumWorkingMins), datCallDate)
                    ' Absolute mode: the minutes were added as elapsed time, and when the queue
                    ' works weekdays only, a Saturday or Sunday result moves on to Monday at the
                    ' same clock time. Friday 16:00 plus 1440 minutes gives Saturday 16:00, then
                    ' Monday 16:00.
                    If blnOnlyWeekdays = True Then
                        blnDayIsFound = False
                        Do
                            iDayOfWeek = Weekday(datDueDate, vbSunday)
                            If iDayOfWeek >= 2 And iDayOfWeek <= 6 Then
                                blnDayIsFound = True
                            Else
                                datDueDate = DateAdd("d", 1, datDueDate)
                            End If
                        Loop Until blnDayIsFound = True
                    End If

                    strDueDate = Format(datDueDate, "yyyy-MM-dd HH:mm:ss")
                End If

            End If

        End If

        drdTimes = Nothing

        ' When strDueDate is blank, IsDate fails and datDueDate keeps either the current time or
        ' the absolute-mode result.
        If IsDate(strDueDate) Then
            datDueDate = CDate(strDueDate)
        End If

        Return datDueDate

    End Function

    ''' <summary>
    ''' Turns minutes since midnight into hh:mm:ss AM/PM text for Get_DueDate to parse. Hours of 12
    ''' and over are PM, and only hours above 12 lose 12: 660 gives 11:00:00 AM, 720 gives 12:00:00
    ''' PM, 960 gives 04:00:00 PM.
    ''' </summary>
    Public Function MinsToTime(ByVal intNumMins As Integer) As String

        Dim strSystemTime As String
        Dim intSystemHour As Integer = 0
        Dim intSystemMinute As Integer = 0
        Dim strTimeHalf As String
        Dim intSystemTotalHours As Integer = 0

        'Every time 60 minutes pass, increment the hour.
        intSystemHour = CInt(Int(intNumMins / 60))

        ' Int floors the quotient, so 725 minutes gives hour 12 with 5 minutes left over.
        intSystemMinute = intNumMins - (intSystemHour * 60)

        If intSystemHour >= 12 Then
            strTimeHalf = "PM"
            If intSystemHour > 12 Then
                intSystemHour = intSystemHour - 12
            End If
        Else
            strTimeHalf = "AM"
        End If

        strSystemTime = intSystemHour.ToString("00") & ":" & intSystemMinute.ToString("00") & ":00 " & strTimeHalf

        Return strSystemTime

    End Function

#End Region

#Region "DTS Package Functions"
    ''' <summary>
    ''' Runs the IxvadorAssets_Backup package with a SQL Server login. Returns "Backup Complete" or
    ''' the DTS report.
    ''' </summary>
    Public Function CreateBackup( _
      ByVal Server As String, _
      ByVal UID As String, _
      ByVal PWD As String) As String

        Dim strReturnMessage As String = "Backup Complete"

        If Not ExecuteDTSPackage( _
          "IxvadorAssets_Backup", _
          Server, _
          UID, _
          PWD, _
          DTSExecutionMode.Server) Then

            strReturnMessage = DTSErrorMessage
        End If

        Return strReturnMessage

    End Function

    ''' <summary>
    ''' Runs the IxvadorAssets_Restore package with a SQL Server login. Returns "Restore Complete"
    ''' or the DTS report.
    ''' </summary>
    Public Function RestoreBackup( _
      ByVal Server As String, _
      ByVal UID As String, _
      ByVal PWD As String) As String

        Dim strReturnMessage As String = "Restore Complete"

        If Not ExecuteDTSPackage( _
          "IxvadorAssets_Restore", _
          Server, _
          UID, _
          PWD, _
          DTSExecutionMode.Server) Then

            strReturnMessage = DTSErrorMessage
        End If

        Return strReturnMessage

    End Function

    ''' <summary>
    ''' Loads a DTS package stored on Server and runs it. SecFlag DTSExecutionMode.Server uses a SQL
    ''' Server login with UID and PWD, and any other value uses a trusted connection. Returns True
    ''' only when every step reports success. DTSErrorMessage holds a per-step report either way.
    ''' </summary>
    Public Function ExecuteDTSPackage( _
     ByVal PackageName As String, _
     ByVal Server As String, _
     ByVal UID As String, _
     ByVal PWD As String, _
     ByVal SecFlag As Integer) As Boolean

        Dim oPKG As New DTS.Package
        Dim strErrorMsg As String
        Dim oFlags As DTS.DTSSQLServerStorageFlags
        Dim bRetFlag As Boolean
        Dim stp As DTS.Step
        Dim blnPackageOK As Boolean

        ' Cleared first so no caller sees the previous run's report while this one runs; the new
        ' report is stored only at the end.
        _strDTSErrorMessage = ""

        ' Default storage flags mean a SQL Server login with UID and PWD; anything else asks for a
        ' trusted connection, and UID is then not checked.
        If SecFlag = DTSExecutionMode.Server Then
            oFlags = DTS.DTSSQLServerStorageFlags.DTSSQLStgFlag_Default
        Else
            oFlags = DTS.DTSSQLServerStorageFlags.DTSSQLStgFlag_UseTrustedConnection
        End If

        bRetFlag = False
        blnPackageOK = True

        ' Make sure that there are valid values for the package to be loaded.
        If Len(Server) = 0 Then
            ' Validation messages accumulate, each prefixed with a tab; strErrorMsg starts as
            ' Nothing, whose Len is 0.
            strErrorMsg = vbTab & "Invalid Server Name"
        End If

        If oFlags = DTS.DTSSQLServerStorageFlags.DTSSQLStgFlag_Default And Len(UID) = 0 Then
            strErrorMsg = strErrorMsg & vbTab & "Invalid Username for SQL Security"
        End If

        If Len(PackageName) = 0 Then
            strErrorMsg = strErrorMsg & vbTab & "Invalid Package Name"
        End If

        ' Any validation message skips loading entirely: the method returns False and
        ' DTSErrorMessage holds only those messages.
        If Len(strErrorMsg) = 0 Then

            ' Load the stored DTS package..
            oPKG.LoadFromSQLServer(Server, UID, _
                                   PWD, oFlags, "", "", "", PackageName, "")
            ' bRetFlag turns True once Execute returns, and each failed step below clears it, so a
            ' package with no steps counts as a success.
            oPKG.Execute()
            bRetFlag = True

            'Check the steps for failure and capturing the error message
            For Each stp In oPKG.Steps
                ' Each step appends a line naming it and whether it failed or succeeded, followed
                ' by a line naming its task.
                strErrorMsg = strErrorMsg & vbCrLf & "Step [" & stp.Name & "] "

                ' Check the step execution result, and report if it failed.
                If stp.ExecutionResult = DTS.DTSStepExecResult.DTSStepExecResult_Failure Then
                    strErrorMsg = strErrorMsg & " failed" & vbCrLf
                    bRetFlag = False
                Else
                    strErrorMsg = strErrorMsg & " succeeded" & vbCrLf
                End If

                strErrorMsg = strErrorMsg & "Task """ & stp.Name & ""
            Next
            ' The final line gives the package's own name and overall verdict.
            If bRetFlag = True Then
                strErrorMsg = strErrorMsg & vbCrLf & "Package [" & oPKG.Name & "] succeeded"
            Else
                strErrorMsg = strErrorMsg & vbCrLf & "Package [" & oPKG.Name & "] failed"
            End If
        End If

        ' UnInitialize releases the package's resources before the report is published to
        ' DTSErrorMessage.
        oPKG.UnInitialize()
        stp = Nothing
        oPKG = Nothing
        _strDTSErrorMessage = strErrorMsg

        Return bRetFlag
    End Function

#End Region

#Region "Agent Rotation & Dispatch Functions"

    ''' <summary>
    ''' Reads an asset's SyncState and LastLoggedOnUser through its own connection string into the
    ''' two ByRef arguments. Both are reset first, so a missing asset or NULL columns give 0 and an
    ''' empty string.
    ''' </summary>
    Public Sub Get_SyncStateAndLastUser(ByVal strIxvadorAssetsConnectionString As String, _
                                        ByVal intAssetID As Integer, _
                                        ByRef strLastLoggedOnUser As String, _
                                        ByRef intSyncState As Integer)

        intSyncState = 0
        strLastLoggedOnUser = ""

        Dim strSQL As String = "SELECT SyncState, LastLoggedOnUser FROM tbl_IxvadorAssets WHERE AssetID = " & intAssetID.ToString
        Dim drdAsset As SqlDataReader
        drdAsset = SqlHelper.ExecuteReader(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)

        If drdAsset.Read Then
            If Not IsDBNull(drdAsset("SyncState")) Then
                intSyncState = CInt(drdAsset("SyncState"))
            Else
                intSyncState = 0
            End If
            If Not IsDBNull(drdAsset("LastLoggedOnUser")) Then
                strLastLoggedOnUser = CStr(drdAsset("LastLoggedOnUser"))
            Else
                strLastLoggedOnUser = ""
            End If
        End If

        drdAsset.Close()
        drdAsset = Nothing

    End Sub

    ''' <summary>
    ''' Advances an asset's SyncState and records strLastLoggedOnUser in one UPDATE. Returns True
    ''' only when exactly one row changed, so an unknown AssetID gives False.
    ''' </summary>
    Public Function Set_SyncStateAndLastUser(ByVal strIxvadorAssetsConnectionString As String, _
                                             ByVal intAssetID As Integer, _
                                             ByVal strLastLoggedOnUser As String, _
                                             ByVal blnResetSyncState As Boolean) As Boolean

        Dim strSQL As String
        Dim intUpdated As Integer
        Dim intCurrentSyncState As Integer = 0
        Dim intNewSyncState As Integer
        Dim drdAsset As SqlDataReader

        ' Start SyncState determination logic
        strSQL = "SELECT SyncState FROM tbl_IxvadorAssets WHERE AssetID = " & intAssetID.ToString
        drdAsset = SqlHelper.ExecuteReader(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)
        ' A missing row or a NULL SyncState counts as 0.
        If drdAsset.Read Then
            If Not IsDBNull(drdAsset("SyncState")) Then
                intCurrentSyncState = CInt(drdAsset("SyncState"))
            End If
        End If
        drdAsset.Close()
        drdAsset = Nothing


        ' 0 goes to 1, and after that the state alternates 1, 2, 1, 2; any other stored value
        ' matches no case and leaves intNewSyncState at its default of 0.
        Select Case intCurrentSyncState
            Case 0
                intNewSyncState = 1
            Case 1
                intNewSyncState = 2
            Case 2
                intNewSyncState = 1
        End Select
        ' A reset always writes 1, whatever the current state.
        If blnResetSyncState = True Then intNewSyncState = 1
        ' Apostrophes in the user name are doubled so the SQL string literal stays intact:
        ' dom'user is written as 'dom''user'.
        strSQL = "UPDATE tbl_IxvadorAssets SET SyncState = " & intNewSyncState.ToString & _
            ", LastLoggedOnUser = '" & Replace(strLastLoggedOnUser, "'", "''", 1, -1, CompareMethod.Binary) & _
            "' WHERE AssetID=" & intAssetID.ToString
        intUpdated = SqlHelper.ExecuteNonQuery(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)
        If intUpdated = 1 Then Return True

        Return False

    End Function

#End Region

End Class
