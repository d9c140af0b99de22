' Reads and writes entries of a call audit trail kept in tbl_CallAudit, with their attachments in
' tbl_CallAuditAttach. Update_AuditLog obtains a fresh ActionCount, inserts the row and returns
' that number. MarkAsRead, CommitAttachments and Get_ActionDetails all take that number as their
' key afterwards. Get_ActionDetails copies one joined row into the private fields, which the
' properties then expose as display-ready strings and flags. ConnectionString must be set before
' any method runs, since every query uses it. Update_AuditLog also passes on the web-service and
' proxy settings inherited from WebServiceSettings.
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient

Public Class ActionDetails
    Inherits WebServiceSettings

    'local variable(s) to hold property value(s)
    Private _strConnectionString As String 'local copy
    Private _intRegionID As Integer 'local copy
    Private _intUserID As Integer 'local copy
    ''' <summary>
    ''' The fields from here down mirror one row read by Get_ActionDetails. A call that finds no
    ''' row, or a row with a null date, leaves the earlier values in place, because nothing is reset
    ''' first.
    ''' </summary>
    Private _strUserFirstName As String
    Private _strUserLastName As String
    Private _intCallID As Integer
    Private _intLinkID As Integer
    Private _intIsUnread As Integer
    Private _intActionID As Integer
    Private _strActionName As String
    Private _strActionDate As String
    Private _strPerformedOn As String
    Private _strActionTime As String
    Private _strDescription As String 'local copy
    Private _strMailFrom As String 'local copy
    Private _strMailTo As String 'local copy
    Private _strMailCc As String 'local copy
    Private _strMailBcc As String 'local copy
    Private _strSubject As String 'local copy
    ''' <summary>
    ''' Backed by the Notes column rather than a column named Message.
    ''' </summary>
    Private _strMessage As String 'local copy

    'METHODS

    Public Function MarkAsRead(ByVal intActionCount As Integer, ByVal intSiteID As Integer) As Boolean
        ' Clears the unread flag of one audit row and sets its replication mask to only the given
        ' site's bit, replacing whatever mask was there. Returns True when at least one row
        ' matched.
        Dim blnReturnCode As Boolean = False
        Dim intRowsAffected As Integer
        Dim intSysRepl As Integer
        Dim strSQL As String

        ' 2 ^ n yields a Double that is converted to Integer, so site 3 gives 8 (binary 1000). A
        ' site ID of 31 or more exceeds Integer range and throws here, before the Try is entered.
        intSysRepl = 2 ^ intSiteID

        strSQL = "UPDATE tbl_CallAudit SET " _
               & "IsUnRead = 0, " _
               & "SysReplication = " & intSysRepl.ToString _
               & " WHERE ActionCount = " & intActionCount.ToString

        ' Any database exception is swallowed, so a failed update and an unknown ActionCount both
        ' yield False.
        Try
            intRowsAffected = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL)

            If intRowsAffected > 0 Then
                blnReturnCode = True
            End If
        Catch
        End Try

        Return blnReturnCode
    End Function

    Public Function Update_AuditLog(ByVal intCallID As Integer, _
                                    ByVal intLinkID As Integer, _
                                    ByVal intSiteID As Integer, _
                                    ByVal intActionID As Integer, _
                                    ByVal intHDUserID As Integer, _
                                    ByVal strActionDesc As String, _
                                    ByVal strMailFrom As String, _
                                    ByVal strMailTo As String, _
                                    ByVal strMailCc As String, _
                                    ByVal strMailBcc As String, _
                                    ByVal strSubject As String, _
                                    ByVal strBodyText As String, _
                                    ByVal strPerformedOn As String, _
                                    ByVal intTotalSecs As Integer, _
                                    ByVal intResolvedByID As Integer, _
                                    ByVal intSendMail As Integer, _
                                    ByVal intIsUnRead As Integer) As Integer
        ' Inserts one audit row and returns its new ActionCount, not the number of rows written.
        ' intTotalSecs is stored as TimeWorked in seconds, which Get_ActionDetails later splits
        ' into hours, minutes and seconds.
        Dim intReturnCode As Integer
        Dim intRowsAffected As Integer
        Dim intSysRepl As Integer
        Dim objSystemTools As New ZenleVioSystemTools

        ' The tools object receives this instance's connection string and its inherited
        ' web-service and proxy settings before it is asked for the next ActionCount.
        objSystemTools.ConnectionString = _strConnectionString
        objSystemTools.URL = _strURL
        objSystemTools.Username = _strUsername
        objSystemTools.Password = _strPassword
        objSystemTools.Domain = _strDomain
        objSystemTools.Timeout = _intTimeout
        objSystemTools.ProxyURL = _strProxyURL
        objSystemTools.ProxyPort = _strProxyPort
        objSystemTools.ProxyUsername = _strProxyUsername
        objSystemTools.ProxyPassword = _strProxyPassword
        objSystemTools.ProxyDomain = _strProxyDomain

        intReturnCode = objSystemTools.Get_NewActionCount()

        ' A new row's SysReplication starts as the single bit of the originating site, for example
        ' 1 for site 0 or 4 for site 2.
        intSysRepl = 2 ^ intSiteID

        Dim strColumns, strValues, strSQL As String

        ' When PerformedOn is not a readable date, it falls back to now, in the sortable "s"
        ' format (yyyy-MM-ddTHH:mm:ss), which reads the same whatever the culture.
        If Not IsDate(strPerformedOn) Then strPerformedOn = Format(Now(), "s")

        ' Numeric values are concatenated into the SQL text, while every string value goes through
        ' a named parameter. The column list and the value list must stay in the same order.
        strColumns = "(ActionCount, CallID, LinkID, SiteID, ActionID, " _
                    & "ActionDate, UserID, Description, MailFrom, MailTo, MailCc, " _
                    & "MailBcc, Subject, Notes, PerformedOn, TimeWorked, " _
                    & "ResUserID, SendMail, IsUnread, SysReplication)"

        strValues = "(" & intReturnCode.ToString & ", " _
                        & intCallID.ToString & ", " _
                        & intLinkID.ToString & ", " _
                        & intSiteID.ToString & ", " _
                        & intActionID.ToString & ", " _
                    & "@ActionDate, " _
                    & intHDUserID.ToString & ", " _
                    & "@Description, " _
                    & "@MailFrom, " _
                    & "@MailTo, " _
                    & "@MailCc, " _
                    & "@MailBcc, " _
                    & "@Subject, " _
                    & "@Notes, " _
                    & "@PerformedOn, " _
                        & intTotalSecs.ToString & ", " _
                    & intResolvedByID.ToString & ", " _
                        & intSendMail.ToString & ", " _
                        & intIsUnRead.ToString & ", " _
                        & intSysRepl.ToString & ")"

        strSQL = "INSERT INTO tbl_CallAudit " _
                & strColumns _
                & " VALUES " _
                & strValues

        ' ActionDate is always the current time in the "s" format, whatever the caller passed.
        ' Each If(x, String.Empty) turns Nothing into an empty string, so every parameter carries
        ' a value.
        intRowsAffected = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL, _
                                                    New SqlParameter("@ActionDate", Format(Now(), "s")), _
                                                    New SqlParameter("@Description", If(strActionDesc, String.Empty)), _
                                                    New SqlParameter("@MailFrom", If(strMailFrom, String.Empty)), _
                                                    New SqlParameter("@MailTo", If(strMailTo, String.Empty)), _
                                                    New SqlParameter("@MailCc", If(strMailCc, String.Empty)), _
                                                    New SqlParameter("@MailBcc", If(strMailBcc, String.Empty)), _
                                                    New SqlParameter("@Subject", If(strSubject, String.Empty)), _
                                                    New SqlParameter("@Notes", If(strBodyText, String.Empty)), _
                                                    New SqlParameter("@PerformedOn", If(strPerformedOn, String.Empty)))

        ' The insert's row count is not checked, and an exception from the insert reaches the
        ' caller. The ActionCount is fetched before the insert, so a failed insert still consumes
        ' one number.
        Return intReturnCode
    End Function

    ''' <summary>
    ''' Assigns every attachment row staged under strUpdateGUID to the audit entry intActionCount
    ''' and returns how many rows changed. Zero means nothing was staged under that GUID; a Nothing
    ''' GUID is matched as an empty string.
    ''' </summary>
    Public Function CommitAttachments(ByVal strUpdateGUID As String, ByVal intActionCount As Integer) As Integer
        Dim intReturnCode As Integer = 0
        Dim strSQL As String

        strSQL = "UPDATE tbl_CallAuditAttach " _
               & "SET ActionCount = " & intActionCount _
               & " WHERE UpdateGUID=@UpdateGUID"

        intReturnCode = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL, _
                                                  New SqlParameter("@UpdateGUID", If(strUpdateGUID, String.Empty)))

        Return intReturnCode
    End Function

    Public Function Get_ActionDetails(ByVal intActionCount As Integer) As Boolean
        ' Loads the audit row with the given ActionCount into the fields and returns True if one
        ' was found. Both joins are inner, so a row whose UserID or ActionID has no match in
        ' tbl_Users or tbl_CallActions is reported as not found.
        Dim blnReturnCode As Boolean = False

        Dim dfDateFormat As New DateFormat
        Dim drActionDetails As SqlDataReader
        Dim intActionTimeSeconds, intHoursWorked, intMinutesWorked, intSecondsWorked As Integer
        Dim strHoursWorked, strMinutesWorked, strSecondsWorked As String
        Dim strSQL As String

        ' The Region property is handed to the date formatter that renders ActionDate and
        ' PerformedOn below.
        dfDateFormat.Region = _intRegionID

        strSQL = "SELECT tbl_CallAudit.CallID, " _
               & "tbl_CallAudit.LinkID, " _
               & "tbl_CallAudit.ActionID, " _
               & "tbl_CallAudit.ActionDate, " _
               & "tbl_CallAudit.PerformedOn, " _
               & "tbl_CallAudit.TimeWorked, " _
               & "tbl_CallAudit.UserID, " _
               & "tbl_CallAudit.Description, " _
               & "tbl_CallAudit.Subject, " _
               & "tbl_CallAudit.Notes, " _
               & "tbl_CallAudit.MailFrom, " _
               & "tbl_CallAudit.MailTo, " _
               & "tbl_CallAudit.MailCc, " _
               & "tbl_CallAudit.MailBcc, " _
               & "tbl_Users.FirstName, " _
               & "tbl_Users.LastName, " _
               & "tbl_CallActions.ActionName, " _
               & "IsUnRead " _
               & "FROM tbl_CallAudit " _
               & "INNER JOIN tbl_Users On " _
               & "tbl_CallAudit.UserID = tbl_Users.UserID " _
               & "INNER JOIN tbl_CallActions On " _
               & "tbl_CallAudit.ActionID = tbl_CallActions.ActionID " _
               & "WHERE ActionCount = " & intActionCount.ToString

        drActionDetails = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)

        ' Only the first returned row is read.
        If drActionDetails.Read() Then
            blnReturnCode = True

            _intCallID = CInt(drActionDetails("CallID"))

            ' A null LinkID becomes 0.
            If Not IsDBNull(drActionDetails("LinkID")) Then
                _intLinkID = CInt(drActionDetails("LinkID"))
            Else
                _intLinkID = 0
            End If

            _intActionID = CInt(drActionDetails("ActionID"))

            If Not IsDBNull(drActionDetails("ActionDate")) Then
                _strActionDate = dfDateFormat.DisplayFormat(drActionDetails("ActionDate"))
            End If

            If Not IsDBNull(drActionDetails("PerformedOn")) Then
                _strPerformedOn = dfDateFormat.DisplayFormat(drActionDetails("PerformedOn"))
            End If

            ' A null TimeWorked gives the text "(not applicable)" instead of a duration.
            If IsDBNull(drActionDetails("TimeWorked")) Then
                intActionTimeSeconds = 0
                _strActionTime = "(not applicable)"
            Else
                intActionTimeSeconds = CInt(drActionDetails("TimeWorked"))

                ' Int floors the Double quotient. For 3725 seconds this gives 1 hour, leaving 125
                ' seconds, then 2 minutes, leaving 5 seconds, shown as "01:02:05 (hh:mm:ss)". The
                ' "00" format pads to two digits but does not cap them, so 100 hours prints as
                ' 100.
                intHoursWorked = Int(intActionTimeSeconds / 3600)
                intActionTimeSeconds = intActionTimeSeconds - (intHoursWorked * 3600)

                intMinutesWorked = Int(intActionTimeSeconds / 60)
                intActionTimeSeconds = intActionTimeSeconds - (intMinutesWorked * 60)

                intSecondsWorked = intActionTimeSeconds

                strHoursWorked = intHoursWorked.ToString("00")
                strMinutesWorked = intMinutesWorked.ToString("00")
                strSecondsWorked = intSecondsWorked.ToString("00")

                _strActionTime = strHoursWorked & ":" & strMinutesWorked & ":" & strSecondsWorked & " (hh:mm:ss)"
            End If

            _intUserID = CInt(drActionDetails("UserID"))
            ' Concatenating with "" turns a DBNull column into an empty string, so these text
            ' fields hold "" rather than Nothing after a successful read.
            _strUserFirstName = "" & drActionDetails("FirstName")
            _strUserLastName = "" & drActionDetails("LastName")
            _strActionName = drActionDetails("ActionName")
            _strDescription = "" & drActionDetails("Description")
            _strSubject = "" & drActionDetails("Subject")
            _strMessage = "" & drActionDetails("Notes")
            _strMailFrom = "" & drActionDetails("MailFrom")
            _strMailTo = "" & drActionDetails("MailTo")
            _strMailCc = "" & drActionDetails("MailCc")
            _strMailBcc = "" & drActionDetails("MailBcc")

            ' The bit column is reduced to the integer 1 or 0, and a null is treated as read (0).
            If Not IsDBNull(drActionDetails("IsUnRead")) Then
                If drActionDetails("IsUnRead") = True Then
                    _intIsUnread = 1
                Else
                    _intIsUnread = 0
                End If
            Else
                _intIsUnread = 0
            End If
        End If

        ' The reader is closed whether or not a row was found, releasing the connection it holds.
        drActionDetails.Close()
        drActionDetails = Nothing

        Return blnReturnCode
    End Function

    'PROPERTIES

    Public Property ConnectionString() As String
        Get
            ' Every method passes this string to SqlHelper, so it must be set before any call.
            Return _strConnectionString
        End Get
        Set(ByVal Value As String)
            _strConnectionString = Value
        End Set
    End Property

    ''' <summary>
    ''' Get_ActionDetails overwrites this with the row's UserID. Update_AuditLog takes its user as
    ''' intHDUserID and ignores this property.
    ''' </summary>
    Public Property UserID() As Integer
        Get
            Return _intUserID
        End Get
        Set(ByVal Value As Integer)
            _intUserID = Value
        End Set
    End Property

    ''' <summary>
    ''' Only Get_ActionDetails reads this, when it formats the two dates; the write methods do not
    ''' use it.
    ''' </summary>
    Public Property Region() As Integer
        Get
            Return _intRegionID
        End Get
        Set(ByVal Value As Integer)
            _intRegionID = Value
        End Set
    End Property

    Public Property UserFirstName() As String
        Get
            Return _strUserFirstName
        End Get
        Set(ByVal Value As String)
            _strUserFirstName = Value
        End Set
    End Property

    Public Property UserLastName() As String
        Get
            Return _strUserLastName
        End Get
        Set(ByVal Value As String)
            _strUserLastName = Value
        End Set
    End Property

    Public Property CallID() As Integer
        Get
            Return _intCallID
        End Get
        Set(ByVal Value As Integer)
            _intCallID = Value
        End Set
    End Property

    Public Property LinkID() As Integer
        Get
            Return _intLinkID
        End Get
        Set(ByVal Value As Integer)
            _intLinkID = Value
        End Set
    End Property

    Public Property ActionID() As Integer
        Get
            Return _intActionID
        End Get
        Set(ByVal Value As Integer)
            _intActionID = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds 1 or 0 after Get_ActionDetails, never the raw bit value. Update_AuditLog takes its
    ''' unread flag as a parameter instead.
    ''' </summary>
    Public Property IsUnread() As Integer
        Get
            Return _intIsUnread
        End Get
        Set(ByVal Value As Integer)
            _intIsUnread = Value
        End Set
    End Property

    Public Property ActionName() As String
        Get
            Return _strActionName
        End Get
        Set(ByVal Value As String)
            _strActionName = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds already-formatted display text rather than a date value, and stays unchanged when the
    ''' row's ActionDate is null.
    ''' </summary>
    Public Property ActionDate() As String
        Get
            Return _strActionDate
        End Get
        Set(ByVal Value As String)
            _strActionDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Like ActionDate, this is formatted display text. It keeps its previous value when the column
    ''' is null.
    ''' </summary>
    Public Property PerformedOn() As String
        Get
            Return _strPerformedOn
        End Get
        Set(ByVal Value As String)
            _strPerformedOn = Value
        End Set
    End Property

    ''' <summary>
    ''' Either "hh:mm:ss (hh:mm:ss)" or "(not applicable)". Code that parses it must strip the
    ''' suffix and handle the second form.
    ''' </summary>
    Public Property ActionTime() As String
        Get
            Return _strActionTime
        End Get
        Set(ByVal Value As String)
            _strActionTime = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _strDescription
        End Get
        Set(ByVal Value As String)
            _strDescription = Value
        End Set
    End Property

    ''' <summary>
    ''' After Get_ActionDetails, this and the other three mail properties hold the stored values,
    ''' with nulls turned into empty strings.
    ''' </summary>
    Public Property MailFrom() As String
        Get
            Return _strMailFrom
        End Get
        Set(ByVal Value As String)
            _strMailFrom = Value
        End Set
    End Property

    Public Property MailTo() As String
        Get
            Return _strMailTo
        End Get
        Set(ByVal Value As String)
            _strMailTo = Value
        End Set
    End Property

    Public Property MailCc() As String
        Get
            Return _strMailCc
        End Get
        Set(ByVal Value As String)
            _strMailCc = Value
        End Set
    End Property

    Public Property MailBcc() As String
        Get
            Return _strMailBcc
        End Get
        Set(ByVal Value As String)
            _strMailBcc = Value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return _strSubject
        End Get
        Set(ByVal Value As String)
            _strSubject = Value
        End Set
    End Property

    ''' <summary>
    ''' Backed by the Notes column, which Update_AuditLog fills from strBodyText.
    ''' </summary>
    Public Property Message() As String
        Get
            Return _strMessage
        End Get
        Set(ByVal Value As String)
            _strMessage = Value
        End Set
    End Property

End Class
