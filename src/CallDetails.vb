Imports System
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports Microsoft.ApplicationBlocks.Data

Public Class CallDetails

    'local vars
    Private strConnectionString As String
    ''' <summary>
    ''' Key of the row in tbl_Calls that both GetCallDetails and SetCallDetails work on; it must be
    ''' set by the caller first, since GetCallDetails filters on it but never assigns it, and
    ''' SetCallDetails uses it both to test for an existing row and as the CallID it inserts.
    ''' </summary>
    Private intCallID As Integer
    ''' <summary>
    ''' Read from CallPID with 0 standing for a null column; SetCallDetails writes it only when
    ''' inserting a new call, and the update path leaves the stored value alone.
    ''' </summary>
    Private intCallPID As Integer
    ''' <summary>
    ''' Drives the SysReplication value SetCallDetails writes, which is 2 raised to this number; it
    ''' is also stored in the new call row and in its tbl_CallEscalations row on insert.
    ''' </summary>
    Private intSiteID As Integer
    Private intResUserID As Integer
    Private intElapsedTime As Integer
    Private intHotNewsID As Integer
    ''' <summary>
    ''' Loaded from the Notification column, but a new call is always inserted with Notification = 1
    ''' whatever this field holds, and updates do not write it.
    ''' </summary>
    Private intNotification As Integer
    ''' <summary>
    ''' Holds the stored SysReplication value after GetCallDetails; SetCallDetails ignores this
    ''' field and recomputes the column from intSiteID on every insert and update.
    ''' </summary>
    Private intSysReplication As Integer
    ''' <summary>
    ''' Read from HDUserID; when that column is null the three HD name fields below are blanked
    ''' together so the id and names never disagree.
    ''' </summary>
    Private intHDUserID As Integer
    Private strHDUserFirstName As String
    Private strHDUserLastName As String
    ''' <summary>
    ''' Built by GetCallDetails as first name, a space, then last name, so an id whose user row is
    ''' missing yields a single space rather than an empty string.
    ''' </summary>
    Private strHDUserFullName As String
    Private strSolution As String
    ''' <summary>
    ''' Maps to the CallType column, not a column named CallTypeID; its title text goes into
    ''' strCallType from tbl_CallType.
    ''' </summary>
    Private intCallTypeID As Integer
    Private intReceivedByID As Integer
    Private intPriorityID As Integer
    Private intSolutionTypeID As Integer
    Private intCallStatusID As Integer
    ''' <summary>
    ''' Display title looked up in tbl_CallStatus; only read, never written back.
    ''' </summary>
    Private strCallStatus As String


    'Dates
    Private datDateEntered As DateTime
    ''' <summary>
    ''' A date field left at its default DateTime value (year 1, the value Clear and Nothing
    ''' produce) is the marker for "no date"; SetCallDetails writes such dates as SQL NULL.
    ''' </summary>
    Private datLastUpdated As DateTime
    Private datClosed As DateTime
    Private datPerformedOn As DateTime
    ''' <summary>
    ''' Filled by GetCallDetails only; neither the insert nor the update in SetCallDetails writes
    ''' DateStarted.
    ''' </summary>
    Private datDateStarted As DateTime
    'Keys
    Private intKey1 As Integer
    Private intKey2 As Integer
    Private intKey3 As Integer
    ''' <summary>
    ''' The three Key text fields hold lookup text from tbl_PrimaryKeys, tbl_SecondaryKeys and
    ''' tbl_TertiaryKeys and are only read; only the numeric keys are saved.
    ''' </summary>
    Private strKey1Text As String
    Private strKey2Text As String
    Private strKey3Text As String
    'User Owner inf
    Private intQueueID As Integer
    ''' <summary>
    ''' Saved to and read from the GroupID column, with its name taken from tbl_Groups.
    ''' </summary>
    Private intSkillGroupID As Integer
    Private intUserID As Integer
    Private strQueueName As String
    Private strSkillGroupName As String
    Private strUserFirstName As String
    Private strUserLastName As String
    ''' <summary>
    ''' Built like strHDUserFullName, from the owner's first and last names joined by a space.
    ''' </summary>
    Private strUserFullName As String
    Private strUserEmail As String
    ''' <summary>
    ''' Stored in the Subject column of tbl_Calls.
    ''' </summary>
    Private strProblem As String
    Private strDescription As String
    Private strCallType As String
    Private strReceivedBy As String
    Private strSolutionType As String
    ''' <summary>
    ''' Like the other dates, the default value means unset and is saved as NULL; both the insert
    ''' and the update write DueDate and EstSolDate.
    ''' </summary>
    Private datDueDate As DateTime
    Private datEstSolDate As DateTime

    ''' <summary>
    ''' Company and contact details are stored as copies in tbl_Calls itself, not joined from other
    ''' tables, so what is read back is whatever was saved with the call.
    ''' </summary>
    Private intCompanyID As Integer
    Private intContactID As Integer
    Private strCompanyName As String
    Private strFirstName As String
    Private strLastName As String
    Private strEmail As String
    Private strUsername As String
    Private strPhone As String
    Private strDivision As String
    Private strDepartment As String
    Private strLocation As String
    Private strComputer As String

    ''' <summary>
    ''' A second set of company and contact fields with the same layout, saved to the columns of the
    ''' same names prefixed with Req.
    ''' </summary>
    Private intReqCompanyID As Integer
    Private intReqContactID As Integer
    Private strReqCompanyName As String
    Private strReqFirstName As String
    Private strReqLastName As String
    Private strReqEmail As String
    Private strReqUsername As String
    Private strReqPhone As String
    Private strReqDivision As String
    Private strReqDepartment As String
    Private strReqLocation As String
    Private strReqComputer As String

    ''' <summary>
    ''' Read from EmailNotification, but a new call always gets 0 in that column and updates do not
    ''' change it.
    ''' </summary>
    Private blnEmailNotification As Boolean
    Private blnClosedOnCall As Boolean
    ''' <summary>
    ''' These two flags are filled by GetCallDetails but are never part of either statement
    ''' SetCallDetails builds.
    ''' </summary>
    Private blnDueDateNotification As Boolean
    Private blnEstSolDateNotification As Boolean
    Private blnOpenNotificationOnLog As Boolean
    Private blnCloseNotificationOnLog As Boolean
    ''' <summary>
    ''' Read as an integer, not a Boolean; a new call is inserted with CallLocked = 0 and updates
    ''' leave the column as it is.
    ''' </summary>
    Private intCallLocked As Integer

    '*****************************************************************************************
    'Property Procedures
    '******************************************************************************************
    Public Property ConnectionString() As String
        Get
            ' Must hold a SQL Server connection string before GetCallDetails or SetCallDetails is
            ' called, because both pass it straight to SqlHelper for every query they run; Clear
            ' leaves it untouched, so one instance can be cleared and reused against the same
            ' database.
            Return strConnectionString
        End Get
        Set(ByVal Value As String)
            strConnectionString = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting this selects which call the next GetCallDetails or SetCallDetails acts on.
    ''' </summary>
    Public Property CallID() As Integer
        Get
            Return intCallID
        End Get
        Set(ByVal Value As Integer)
            intCallID = Value
        End Set
    End Property
    Public Property CallPID() As Integer
        Get
            Return intCallPID
        End Get
        Set(ByVal Value As Integer)
            intCallPID = Value
        End Set
    End Property
    ''' <summary>
    ''' Values from 0 to 30 give a SysReplication of 1 up to 2^30; from 31 up, 2 ^ SiteID no longer
    ''' fits in an Integer and the conversion in SetCallDetails throws OverflowException.
    ''' </summary>
    Public Property SiteID() As Integer
        Get
            Return intSiteID
        End Get
        Set(ByVal Value As Integer)
            intSiteID = Value
        End Set
    End Property
    Public Property ResUserID() As Integer
        Get
            Return intResUserID
        End Get
        Set(ByVal Value As Integer)
            intResUserID = Value
        End Set
    End Property
    Public Property ElapsedTime() As Integer
        Get
            Return intElapsedTime
        End Get
        Set(ByVal Value As Integer)
            intElapsedTime = Value
        End Set
    End Property
    Public Property HotNewsID() As Integer
        Get
            Return intHotNewsID
        End Get
        Set(ByVal Value As Integer)
            intHotNewsID = Value
        End Set
    End Property
    Public Property Notification() As Integer
        Get
            Return intNotification
        End Get
        Set(ByVal Value As Integer)
            intNotification = Value
        End Set
    End Property
    ''' <summary>
    ''' Only reflects the database after GetCallDetails; assigning it has no effect on what
    ''' SetCallDetails saves.
    ''' </summary>
    Public Property SysReplication() As Integer
        Get
            Return intSysReplication
        End Get
        Set(ByVal Value As Integer)
            intSysReplication = Value
        End Set
    End Property
    Public Property HDUserID() As Integer
        Get
            Return intHDUserID
        End Get
        Set(ByVal Value As Integer)
            intHDUserID = Value
        End Set
    End Property
    Public Property HDUserFirstName() As String
        Get
            Return strHDUserFirstName
        End Get
        Set(ByVal Value As String)
            strHDUserFirstName = Value
        End Set
    End Property
    Public Property HDUserLastName() As String
        Get
            Return strHDUserLastName
        End Get
        Set(ByVal Value As String)
            strHDUserLastName = Value
        End Set
    End Property
    ''' <summary>
    ''' Settable, but GetCallDetails overwrites it from the two name parts whenever it loads a call.
    ''' </summary>
    Public Property HDUserFullName() As String
        Get
            Return strHDUserFullName
        End Get
        Set(ByVal Value As String)
            strHDUserFullName = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored in the Subject column; single quotes in it are doubled by SetCallDetails before being
    ''' written into the SQL text.
    ''' </summary>
    Public Property Problem() As String
        Get
            Return strProblem
        End Get
        Set(ByVal Value As String)
            strProblem = Value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return strDescription
        End Get
        Set(ByVal Value As String)
            strDescription = Value
        End Set
    End Property
    Public Property Solution() As String
        Get
            Return strSolution
        End Get
        Set(ByVal Value As String)
            strSolution = Value
        End Set
    End Property
    Public Property CallTypeID() As Integer
        Get
            Return intCallTypeID
        End Get
        Set(ByVal Value As Integer)
            intCallTypeID = Value
        End Set
    End Property
    Public Property ReceivedByID() As Integer
        Get
            Return intReceivedByID
        End Get
        Set(ByVal Value As Integer)
            intReceivedByID = Value
        End Set
    End Property
    Public Property PriorityID() As Integer
        Get
            Return intPriorityID
        End Get
        Set(ByVal Value As Integer)
            intPriorityID = Value
        End Set
    End Property
    Public Property SolutionTypeID() As Integer
        Get
            Return intSolutionTypeID
        End Get
        Set(ByVal Value As Integer)
            intSolutionTypeID = Value
        End Set
    End Property
    Public Property Key1() As Integer
        Get
            Return intKey1
        End Get
        Set(ByVal Value As Integer)
            intKey1 = Value
        End Set
    End Property
    Public Property Key2() As Integer
        Get
            Return intKey2
        End Get
        Set(ByVal Value As Integer)
            intKey2 = Value
        End Set
    End Property
    Public Property Key3() As Integer
        Get
            Return intKey3
        End Get
        Set(ByVal Value As Integer)
            intKey3 = Value
        End Set
    End Property
    ''' <summary>
    ''' Lookup text only; setting it changes nothing in the database.
    ''' </summary>
    Public Property Key1Text() As String
        Get
            Return strKey1Text
        End Get
        Set(ByVal Value As String)
            strKey1Text = Value
        End Set
    End Property
    Public Property Key2Text() As String
        Get
            Return strKey2Text
        End Get
        Set(ByVal Value As String)
            strKey2Text = Value
        End Set
    End Property
    Public Property Key3Text() As String
        Get
            Return strKey3Text
        End Get
        Set(ByVal Value As String)
            strKey3Text = Value
        End Set
    End Property
    Public Property QueueID() As Integer
        Get
            Return intQueueID
        End Get
        Set(ByVal Value As Integer)
            intQueueID = Value
        End Set
    End Property
    Public Property SkillGroupID() As Integer
        Get
            Return intSkillGroupID
        End Get
        Set(ByVal Value As Integer)
            intSkillGroupID = Value
        End Set
    End Property
    Public Property UserID() As Integer
        Get
            Return intUserID
        End Get
        Set(ByVal Value As Integer)
            intUserID = Value
        End Set
    End Property
    Public Property QueueName() As String
        Get
            Return strQueueName
        End Get
        Set(ByVal Value As String)
            strQueueName = Value
        End Set
    End Property
    Public Property SkillGroupName() As String
        Get
            Return strSkillGroupName
        End Get
        Set(ByVal Value As String)
            strSkillGroupName = Value
        End Set
    End Property
    Public Property UserFirstName() As String
        Get
            Return strUserFirstName
        End Get
        Set(ByVal Value As String)
            strUserFirstName = Value
        End Set
    End Property
    Public Property UserLastName() As String
        Get
            Return strUserLastName
        End Get
        Set(ByVal Value As String)
            strUserLastName = Value
        End Set
    End Property
    ''' <summary>
    ''' Overwritten by GetCallDetails with first and last name joined by a space.
    ''' </summary>
    Public Property UserFullName() As String
        Get
            Return strUserFullName
        End Get
        Set(ByVal Value As String)
            strUserFullName = Value
        End Set
    End Property
    Public Property UserEmail() As String
        Get
            Return strUserEmail
        End Get
        Set(ByVal Value As String)
            strUserEmail = Value
        End Set
    End Property
    ''' <summary>
    ''' Leave at the default DateTime to store NULL; any value whose date part is not 0001-01-01 is
    ''' saved with its time.
    ''' </summary>
    Public Property DueDate() As DateTime
        Get
            Return datDueDate
        End Get
        Set(ByVal Value As DateTime)
            datDueDate = Value
        End Set
    End Property
    Public Property EstSolDate() As DateTime
        Get
            Return datEstSolDate
        End Get
        Set(ByVal Value As DateTime)
            datEstSolDate = Value
        End Set
    End Property

    Public Property CompanyID() As Integer
        Get
            Return intCompanyID
        End Get
        Set(ByVal Value As Integer)
            intCompanyID = Value
        End Set
    End Property
    Public Property ContactID() As Integer
        Get
            Return intContactID
        End Get
        Set(ByVal Value As Integer)
            intContactID = Value
        End Set
    End Property
    Public Property CompanyName() As String
        Get
            Return strCompanyName
        End Get
        Set(ByVal Value As String)
            strCompanyName = Value
        End Set
    End Property
    Public Property FirstName() As String
        Get
            Return strFirstName
        End Get
        Set(ByVal Value As String)
            strFirstName = Value
        End Set
    End Property
    Public Property LastName() As String
        Get
            Return strLastName
        End Get
        Set(ByVal Value As String)
            strLastName = Value
        End Set
    End Property
    Public Property Email() As String
        Get
            Return strEmail
        End Get
        Set(ByVal Value As String)
            strEmail = Value
        End Set
    End Property
    Public Property Username() As String
        Get
            Return strUsername
        End Get
        Set(ByVal Value As String)
            strUsername = Value
        End Set
    End Property
    Public Property Phone() As String
        Get
            Return strPhone
        End Get
        Set(ByVal Value As String)
            strPhone = Value
        End Set
    End Property
    Public Property Division() As String
        Get
            Return strDivision
        End Get
        Set(ByVal Value As String)
            strDivision = Value
        End Set
    End Property
    Public Property Department() As String
        Get
            Return strDepartment
        End Get
        Set(ByVal Value As String)
            strDepartment = Value
        End Set
    End Property
    Public Property Location() As String
        Get
            Return strLocation
        End Get
        Set(ByVal Value As String)
            strLocation = Value
        End Set
    End Property
    Public Property Computer() As String
        Get
            Return strComputer
        End Get
        Set(ByVal Value As String)
            strComputer = Value
        End Set
    End Property

    Public Property ReqCompanyID() As Integer
        Get
            Return intReqCompanyID
        End Get
        Set(ByVal Value As Integer)
            intReqCompanyID = Value
        End Set
    End Property
    Public Property ReqContactID() As Integer
        Get
            Return intReqContactID
        End Get
        Set(ByVal Value As Integer)
            intReqContactID = Value
        End Set
    End Property
    Public Property ReqCompanyName() As String
        Get
            Return strReqCompanyName
        End Get
        Set(ByVal Value As String)
            strReqCompanyName = Value
        End Set
    End Property
    Public Property ReqFirstName() As String
        Get
            Return strReqFirstName
        End Get
        Set(ByVal Value As String)
            strReqFirstName = Value
        End Set
    End Property
    Public Property ReqLastName() As String
        Get
            Return strReqLastName
        End Get
        Set(ByVal Value As String)
            strReqLastName = Value
        End Set
    End Property
    Public Property ReqEmail() As String
        Get
            Return strReqEmail
        End Get
        Set(ByVal Value As String)
            strReqEmail = Value
        End Set
    End Property
    Public Property ReqUsername() As String
        Get
            Return strReqUsername
        End Get
        Set(ByVal Value As String)
            strReqUsername = Value
        End Set
    End Property
    Public Property ReqPhone() As String
        Get
            Return strReqPhone
        End Get
        Set(ByVal Value As String)
            strReqPhone = Value
        End Set
    End Property
    Public Property ReqDivision() As String
        Get
            Return strReqDivision
        End Get
        Set(ByVal Value As String)
            strReqDivision = Value
        End Set
    End Property
    Public Property ReqDepartment() As String
        Get
            Return strReqDepartment
        End Get
        Set(ByVal Value As String)
            strReqDepartment = Value
        End Set
    End Property
    Public Property ReqLocation() As String
        Get
            Return strReqLocation
        End Get
        Set(ByVal Value As String)
            strReqLocation = Value
        End Set
    End Property
    Public Property ReqComputer() As String
        Get
            Return strReqComputer
        End Get
        Set(ByVal Value As String)
            strReqComputer = Value
        End Set
    End Property


    Public Property CallType() As String
        Get
            Return strCallType
        End Get
        Set(ByVal Value As String)
            strCallType = Value
        End Set
    End Property
    Public Property ReceivedBy() As String
        Get
            Return strReceivedBy
        End Get
        Set(ByVal Value As String)
            strReceivedBy = Value
        End Set
    End Property
    Public Property CallStatus() As String
        Get
            Return strCallStatus
        End Get
        Set(ByVal Value As String)
            strCallStatus = Value
        End Set
    End Property
    Public Property CallStatusID() As Integer
        Get
            Return intCallStatusID
        End Get
        Set(ByVal Value As Integer)
            intCallStatusID = Value
        End Set
    End Property
    Public Property SolutionType() As String
        Get
            Return strSolutionType
        End Get
        Set(ByVal Value As String)
            strSolutionType = Value
        End Set
    End Property
    Public Property DateEntered() As DateTime
        Get
            Return datDateEntered
        End Get
        Set(ByVal Value As DateTime)
            datDateEntered = Value
        End Set
    End Property
    Public Property LastUpdated() As DateTime
        Get
            Return datLastUpdated
        End Get
        Set(ByVal Value As DateTime)
            datLastUpdated = Value
        End Set
    End Property
    ''' <summary>
    ''' Saved only when a call is first inserted; later updates do not change Closed.
    ''' </summary>
    Public Property Closed() As DateTime
        Get
            Return datClosed
        End Get
        Set(ByVal Value As DateTime)
            datClosed = Value
        End Set
    End Property
    Public Property PerformedOn() As DateTime
        Get
            Return datPerformedOn
        End Get
        Set(ByVal Value As DateTime)
            datPerformedOn = Value
        End Set
    End Property
    ''' <summary>
    ''' Never saved by SetCallDetails.
    ''' </summary>
    Public Property DateStarted() As DateTime
        Get
            Return datDateStarted
        End Get
        Set(ByVal Value As DateTime)
            datDateStarted = Value
        End Set
    End Property
    ''' <summary>
    ''' Not honoured on insert, where EmailNotification is always written as 0.
    ''' </summary>
    Public Property EmailNotification() As Boolean
        Get
            Return blnEmailNotification
        End Get
        Set(ByVal Value As Boolean)
            blnEmailNotification = Value
        End Set
    End Property
    Public Property ClosedOnCall() As Boolean
        Get
            Return blnClosedOnCall
        End Get
        Set(ByVal Value As Boolean)
            blnClosedOnCall = Value
        End Set
    End Property
    ''' <summary>
    ''' Read-only in effect, as SetCallDetails never writes this flag.
    ''' </summary>
    Public Property DueDateNotification() As Boolean
        Get
            Return blnDueDateNotification
        End Get
        Set(ByVal Value As Boolean)
            blnDueDateNotification = Value
        End Set
    End Property
    Public Property EstSolDateNotification() As Boolean
        Get
            Return blnEstSolDateNotification
        End Get
        Set(ByVal Value As Boolean)
            blnEstSolDateNotification = Value
        End Set
    End Property
    Public Property OpenNotificationOnLog() As Boolean
        Get
            Return blnOpenNotificationOnLog
        End Get
        Set(ByVal Value As Boolean)
            blnOpenNotificationOnLog = Value
        End Set
    End Property
    Public Property CloseNotificationOnLog() As Boolean
        Get
            Return blnCloseNotificationOnLog
        End Get
        Set(ByVal Value As Boolean)
            blnCloseNotificationOnLog = Value
        End Set
    End Property
    ''' <summary>
    ''' A new call always starts with CallLocked = 0 regardless of this property.
    ''' </summary>
    Public Property CallLocked() As Integer
        Get
            Return intCallLocked
        End Get
        Set(ByVal Value As Integer)
            intCallLocked = Value
        End Set
    End Property

    '*****************************************************************************************
    'Description: Clear Method will clear all the public and private variables of the class
    '   Arguments: none
    '   Returns: Nothing
    '*****************************************************************************************
    Public Function Clear()


    ' Resets every field except strConnectionString to its empty value, so a reused instance does
    ' not carry another call's data into SetCallDetails; as a Function with no return type it
    ' returns Nothing.
    intCallID = 0
    intCallPID = 0
    intSiteID = 0
    intResUserID = 0
    intElapsedTime = 0
    intHotNewsID = 0
    intNotification = 0
    intSysReplication = 0
    intHDUserID = 0
    strHDUserFirstName = ""
    strHDUserLastName = ""
    strHDUserFullName = ""
    strSolution = ""
    intCallTypeID = 0
    intReceivedByID = 0
    intPriorityID = 0
    intSolutionTypeID = 0
    intCallStatusID = 0
    strCallStatus = ""

    ' Assigning Nothing to a DateTime gives year 1, January 1, the value SetCallDetails recognises
    ' through its "0001-01-01" check and saves as NULL.
    datDateEntered = Nothing
    datLastUpdated = Nothing
    datClosed = Nothing
    datPerformedOn = Nothing
    datDateStarted = Nothing

    intKey1 = 0
    intKey2 = 0
    intKey3 = 0
    strKey1Text = ""
    strKey2Text = ""
    strKey3Text = ""

    intQueueID = 0
    intSkillGroupID = 0
    intUserID = 0
    strQueueName = ""
    strSkillGroupName = ""
    strUserFirstName = ""
    strUserLastName = ""
    strUserFullName = ""
    strUserEmail = ""
    strProblem = ""
    strDescription = ""
    strCallType = ""
    strReceivedBy = ""
    strSolutionType = ""
    datDueDate = Nothing
    datEstSolDate = Nothing

    intCompanyID = 0
    intContactID = 0
    strCompanyName = ""
    strFirstName = ""
    strLastName = ""
    strEmail = ""
    strUsername = ""
    strPhone = ""
    strDivision = ""
    strDepartment = ""
    strLocation = ""
    strComputer = ""

    intReqCompanyID = 0
    intReqContactID = 0
    strReqCompanyName = ""
    strReqFirstName = ""
    strReqLastName = ""
    strReqEmail = ""
    strReqUsername = ""
    strReqPhone = ""
    strReqDivision = ""
    strReqDepartment = ""
    strReqLocation = ""
    strReqComputer = ""

    blnEmailNotification = False
    blnClosedOnCall = False
    blnDueDateNotification = False
    blnEstSolDateNotification = False
    blnOpenNotificationOnLog = False
    blnCloseNotificationOnLog = False
    ' After Clear, CallID is 0, so a following SetCallDetails would look for and possibly create a
    ' call with CallID 0 unless CallID is set first.
    intCallLocked = 0

    End Function


    '*****************************************************************************************
    'Description: GetCallDetails Method gets details for a particular call
    '   	Arguments: none
    '   	Returns: True or False
    '*****************************************************************************************
    Public Function GetCallDetails() As Boolean

        ' Loads one call row for intCallID into the fields; returns True when a row is found and
        ' False otherwise, in which case every field keeps its previous value.
        Dim strSQL As String
        Dim objDataReader As SqlDataReader
        Dim blnReturnValue As Boolean = False

        ' Columns are read straight from tbl_Calls, while the display names come from correlated
        ' subqueries, one per lookup; a subquery that matches no row returns NULL, which the
        ' string concatenations below turn into an empty string.
        strSQL = "SELECT CallID, CallPID, SiteID, DateEntered, LastUpdated, Closed, PerformedOn, DateStarted, " & _
        "ResUserID, ElapsedTime, CallStatusID, HDUserID, Subject, Description, HotNewsID, Solution, SolutionTypeID, " & _
        "CallType, ReceivedBy, QueueID, GroupID, UserID, PriorityID, DueDate, EstSolDate, Notification, " & _
        "Key1, Key2, Key3, SysReplication, EmailNotification, ClosedOnCall, DueDateNotification, EstSolDateNotification, " & _
        "OpenNotificationOnLog, CloseNotificationOnLog, CallLocked, CompanyName, CompanyID, ContactID, " & _
        "FirstName, LastName, Email, Username, Phone, Division, Department, Location, Computer, " & _
        "ReqCompanyName, ReqCompanyID, ReqContactID, ReqFirstName, ReqLastName, ReqEmail, ReqUsername, ReqPhone, ReqDivision, ReqDepartment, ReqLocation, ReqComputer, " & _
        "(SELECT FirstName FROM tbl_Users WHERE UserID = tbl_Calls.HDUserID) AS HDFirstName, " & _
        "(SELECT LastName FROM tbl_Users WHERE UserID = tbl_Calls.HDUserID) AS HDLastName, " & _
        "(SELECT SolutionTypeText FROM tbl_SolutionTypes WHERE SolutionTypeID = tbl_Calls.SolutionTypeID) AS SolutionTypeText, "
        ' Each subquery is matched on the stored id column, for example CallType against
        ' tbl_CallType.CallTypeID, so an id pointing at a deleted lookup row still loads with
        ' blank text.
        strSQL = strSQL & "(SELECT CallTypeTitle FROM tbl_CallType WHERE CallTypeID = tbl_Calls.CallType) AS CallTypeTitle, " & _
        "(SELECT ReceivedByTitle FROM tbl_ReceivedBy WHERE ReceivedByID = tbl_Calls.ReceivedBy) AS ReceivedByTitle, " & _
        "(SELECT QueueName FROM tbl_Queues WHERE QueueID = tbl_Calls.QueueID) AS QueueName, " & _
        "(SELECT GroupName FROM tbl_Groups WHERE GroupID = tbl_Calls.GroupID) AS GroupName, " & _
        "(SELECT FirstName FROM tbl_Users WHERE UserID = tbl_Calls.UserID) AS OwnerFirstName, " & _
        "(SELECT LastName FROM tbl_Users WHERE UserID = tbl_Calls.UserID) AS OwnerLastName, " & _
        "(SELECT Email FROM tbl_Users WHERE UserID = tbl_Calls.UserID) AS OwnerEmail, " & _
        "(SELECT CallStatusTitle FROM tbl_CallStatus WHERE CallStatusID = tbl_Calls.CallStatusID) AS CallStatusTitle, "
        ' The filter is the numeric CallID turned into text; intCallID is an Integer, so only
        ' digits and a possible minus sign reach the SQL.
        strSQL = strSQL & "(SELECT PrimaryKey FROM tbl_PrimaryKeys WHERE PrimaryKeyID = tbl_Calls.Key1) AS PrimaryKey, " & _
        "(SELECT SecondaryKey FROM tbl_SecondaryKeys WHERE SecondaryKeyID = tbl_Calls.Key2) AS SecondaryKey, " & _
        "(SELECT TertiaryKey FROM tbl_TertiaryKeys WHERE TertiaryKeyID = tbl_Calls.Key3) AS TertiaryKey " & _
        "FROM tbl_Calls " & _
        "WHERE CallID = " & intCallID.ToString
        ' The reader holds the connection open until it is closed below, so nothing else may run
        ' between here and that Close.
        objDataReader = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)

        ' Only the first row is read; CallID is expected to identify a single call.
        If objDataReader.Read Then
            'should only produce one row
            blnReturnValue = True

            '***determine values***
            'Call values
            If Not IsDBNull(objDataReader("CallPID")) Then
                ' Every nullable integer column follows this pattern: CInt on a present value and
                ' 0 when the column is null, so 0 is the code's "no value" for ids.
                intCallPID = CInt(objDataReader("CallPID"))
            Else
                intCallPID = 0
            End If
            If Not IsDBNull(objDataReader("SiteID")) Then
                intSiteID = CInt(objDataReader("SiteID"))
            Else
                intSiteID = 0
            End If
            ' Prefixing "" and using & turns a DBNull column into an empty string, so these text
            ' fields are never Nothing after a successful load.
            strProblem = "" & objDataReader("Subject")
            strDescription = "" & objDataReader("Description")
            strSolution = "" & objDataReader("Solution")

            ' The id and its looked-up names are set in one branch so a null HDUserID clears the
            ' names too.
            If Not IsDBNull(objDataReader("HDUserID")) Then
                intHDUserID = CInt(objDataReader("HDUserID"))
                strHDUserFirstName = "" & objDataReader("HDFirstName")
                strHDUserLastName = "" & objDataReader("HDLastName")
                ' For example first name "Ann" and last name "Lee" give "Ann Lee"; with both blank
                ' the result is a single space.
                strHDUserFullName = strHDUserFirstName & " " & strHDUserLastName
            Else
                intHDUserID = 0
                strHDUserFirstName = ""
                strHDUserLastName = ""
                strHDUserFullName = ""
            End If
            'datetime
            If Not IsDBNull(objDataReader("DateEntered")) Then
                ' The boxed column value is converted to DateTime implicitly; a null column leaves
                ' the field at the default date that SetCallDetails later saves as NULL.
                datDateEntered = objDataReader("DateEntered")
            Else
                datDateEntered = Nothing
            End If
            If Not IsDBNull(objDataReader("LastUpdated")) Then
                datLastUpdated = objDataReader("LastUpdated")
            Else
                datLastUpdated = Nothing
            End If
            If Not IsDBNull(objDataReader("Closed")) Then
                datClosed = objDataReader("Closed")
            Else
                datClosed = Nothing
            End If
            If Not IsDBNull(objDataReader("PerformedOn")) Then
                datPerformedOn = objDataReader("PerformedOn")
            Else
                datPerformedOn = Nothing
            End If
            If Not IsDBNull(objDataReader("DateStarted")) Then
                datDateStarted = objDataReader("DateStarted")
            Else
                datDateStarted = Nothing
            End If

            ' ResUserID, ElapsedTime and HotNewsID all map null to 0 like the call ids above.
            If Not IsDBNull(objDataReader("ResUserID")) Then
                intResUserID = CInt(objDataReader("ResUserID"))
            Else
                intResUserID = 0
            End If
            If Not IsDBNull(objDataReader("ElapsedTime")) Then
                intElapsedTime = CInt(objDataReader("ElapsedTime"))
            Else
                intElapsedTime = 0
            End If
            If Not IsDBNull(objDataReader("HotNewsID")) Then
                intHotNewsID = CInt(objDataReader("HotNewsID"))
            Else
                intHotNewsID = 0
            End If

            ' Null DueDate and EstSolDate become the default date, keeping the unset marker
            ' consistent with Clear.
            If Not IsDBNull(objDataReader("DueDate")) Then
                datDueDate = objDataReader("DueDate")
            Else
                datDueDate = Nothing
            End If
            If Not IsDBNull(objDataReader("EstSolDate")) Then
                datEstSolDate = objDataReader("EstSolDate")
            Else
                datEstSolDate = Nothing
            End If
            If Not IsDBNull(objDataReader("Notification")) Then
                intNotification = CInt(objDataReader("Notification"))
            Else
                intNotification = 0
            End If

            ' The numeric CallType and its title are taken together, so a null CallType blanks the
            ' title even if the subquery happened to return text.
            If Not IsDBNull(objDataReader("CallType")) Then
                intCallTypeID = CInt(objDataReader("CallType"))
                strCallType = "" & objDataReader("CallTypeTitle")
            Else
                intCallTypeID = 0
                strCallType = ""
            End If
            ' ReceivedBy, SolutionTypeID and CallStatusID follow the same paired id and title rule
            ' as CallType.
            If Not IsDBNull(objDataReader("ReceivedBy")) Then
                intReceivedByID = CInt(objDataReader("ReceivedBy"))
                strReceivedBy = "" & objDataReader("ReceivedByTitle")
            Else
                intReceivedByID = 0
                strReceivedBy = ""
            End If
            If Not IsDBNull(objDataReader("SolutionTypeID")) Then
                intSolutionTypeID = CInt(objDataReader("SolutionTypeID"))
                strSolutionType = "" & objDataReader("SolutionTypeText")
            Else
                intSolutionTypeID = 0
                strSolutionType = ""
            End If
            If Not IsDBNull(objDataReader("PriorityID")) Then
                intPriorityID = CInt(objDataReader("PriorityID"))
            Else
                intPriorityID = 0
            End If

            If Not IsDBNull(objDataReader("CallStatusID")) Then
                intCallStatusID = CInt(objDataReader("CallStatusID"))
                strCallStatus = "" & objDataReader("CallStatusTitle")
            Else
                intCallStatusID = 0
                strCallStatus = ""
            End If

            ' Queue, group and owner follow the same rule: a null id clears every name field that
            ' belongs to it.
            If Not IsDBNull(objDataReader("QueueID")) Then
                intQueueID = CInt(objDataReader("QueueID"))
                strQueueName = "" & objDataReader("QueueName")
            Else
                intQueueID = 0
                strQueueName = ""
            End If
            If Not IsDBNull(objDataReader("GroupID")) Then
                intSkillGroupID = CInt(objDataReader("GroupID"))
                strSkillGroupName = "" & objDataReader("GroupName")
            Else
                intSkillGroupID = 0
                strSkillGroupName = ""
            End If
            ' The owner is the UserID column; its first name, last name and email come from
            ' tbl_Users and the full name is joined here.
            If Not IsDBNull(objDataReader("UserID")) Then
                intUserID = CInt(objDataReader("UserID"))
                strUserFirstName = "" & objDataReader("OwnerFirstName")
                strUserLastName = "" & objDataReader("OwnerLastName")
                ' Same joining rule as the HD user, so "Ann" and "Lee" give "Ann Lee".
                strUserFullName = strUserFirstName & " " & strUserLastName
                strUserEmail = "" & objDataReader("OwnerEmail")
            Else
                intUserID = 0
                strUserFirstName = ""
                strUserLastName = ""
                strUserFullName = ""
                strUserEmail = ""
            End If

            ' Each numeric key is loaded with its lookup text; a null key sets the id to 0 and the
            ' text to empty.
            If Not IsDBNull(objDataReader("Key1")) Then
                intKey1 = CInt(objDataReader("Key1"))
                strKey1Text = "" & objDataReader("PrimaryKey")
            Else
                intKey1 = 0
                strKey1Text = ""
            End If
            If Not IsDBNull(objDataReader("Key2")) Then
                intKey2 = CInt(objDataReader("Key2"))
                strKey2Text = "" & objDataReader("SecondaryKey")
            Else
                intKey2 = 0
                strKey2Text = ""
            End If
            If Not IsDBNull(objDataReader("Key3")) Then
                intKey3 = CInt(objDataReader("Key3"))
                strKey3Text = "" & objDataReader("TertiaryKey")
            Else
                intKey3 = 0
                strKey3Text = ""
            End If

            If Not IsDBNull(objDataReader("SysReplication")) Then
                intSysReplication = CInt(objDataReader("SysReplication"))
            Else
                intSysReplication = 0
            End If

            ' CallLocked is read as an integer, so any non-null stored value is kept as its number
            ' rather than reduced to True or False.
            If Not IsDBNull(objDataReader("CallLocked")) Then
                intCallLocked = CInt(objDataReader("CallLocked"))
            Else
                intCallLocked = 0
            End If

            ' CompanyID and ContactID map null to 0; the name and contact text columns that follow
            ' are read directly from tbl_Calls.
            If Not IsDBNull(objDataReader("CompanyID")) Then
                intCompanyID = CInt(objDataReader("CompanyID"))
            Else
                intCompanyID = 0
            End If
            If Not IsDBNull(objDataReader("ContactID")) Then
                intContactID = CInt(objDataReader("ContactID"))
            Else
                intContactID = 0
            End If
            ' Null text columns become empty strings, so a missing contact detail reads back as
            ' "".
            strCompanyName = "" & objDataReader("CompanyName")
            strFirstName = "" & objDataReader("FirstName")
            strLastName = "" & objDataReader("LastName")
            strEmail = "" & objDataReader("Email")
            strUsername = "" & objDataReader("Username")
            strPhone = "" & objDataReader("Phone")
            strDivision = "" & objDataReader("Division")
            strDepartment = "" & objDataReader("Department")
            strLocation = "" & objDataReader("Location")
            strComputer = "" & objDataReader("Computer")

            ' The requester set is loaded with exactly the same rules as the contact set above.
            If Not IsDBNull(objDataReader("ReqCompanyID")) Then
                intReqCompanyID = CInt(objDataReader("ReqCompanyID"))
            Else
                intReqCompanyID = 0
            End If
            If Not IsDBNull(objDataReader("ReqContactID")) Then
                intReqContactID = CInt(objDataReader("ReqContactID"))
            Else
                intReqContactID = 0
            End If
            strReqCompanyName = "" & objDataReader("ReqCompanyName")
            strReqFirstName = "" & objDataReader("ReqFirstName")
            strReqLastName = "" & objDataReader("ReqLastName")
            strReqEmail = "" & objDataReader("ReqEmail")
            strReqUsername = "" & objDataReader("ReqUsername")
            strReqPhone = "" & objDataReader("ReqPhone")
            strReqDivision = "" & objDataReader("ReqDivision")
            strReqDepartment = "" & objDataReader("ReqDepartment")
            strReqLocation = "" & objDataReader("ReqLocation")
            strReqComputer = "" & objDataReader("ReqComputer")

            ' The bit column value is converted to Boolean implicitly; null is treated as False
            ' for every notification flag.
            If Not IsDBNull(objDataReader("EmailNotification")) Then
                blnEmailNotification = objDataReader("EmailNotification")
            Else
                blnEmailNotification = False
            End If
            If Not IsDBNull(objDataReader("ClosedOnCall")) Then
                blnClosedOnCall = objDataReader("ClosedOnCall")
            Else
                blnClosedOnCall = False
            End If
            If Not IsDBNull(objDataReader("DueDateNotification")) Then
                blnDueDateNotification = objDataReader("DueDateNotification")
            Else
                blnDueDateNotification = False
            End If
            If Not IsDBNull(objDataReader("EstSolDateNotification")) Then
                blnEstSolDateNotification = objDataReader("EstSolDateNotification")
            Else
                blnEstSolDateNotification = False
            End If
            If Not IsDBNull(objDataReader("OpenNotificationOnLog")) Then
                blnOpenNotificationOnLog = objDataReader("OpenNotificationOnLog")
            Else
                blnOpenNotificationOnLog = False
            End If
            If Not IsDBNull(objDataReader("CloseNotificationOnLog")) Then
                blnCloseNotificationOnLog = objDataReader("CloseNotificationOnLog")
            Else
                blnCloseNotificationOnLog = False
            End If

        End If
        ' The reader is closed whether or not a row was found, which also releases the connection
        ' SqlHelper opened for it.
        objDataReader.Close()
        objDataReader = Nothing

        ' True only when the SELECT returned a row for intCallID.
        Return blnReturnValue
    End Function
    '******************************************************************************************
    'Description: This function inserts a new call in the database OR updates a previous call.
    '   	Arguments: none
    '   	Returns: True or False
    '******************************************************************************************
    Public Function SetCallDetails() As Boolean
        ' Saves the fields as the call intCallID, inserting a new row plus its tbl_CallEscalations
        ' row when no call with that id exists, and updating the existing row otherwise; returns
        ' True when the last statement run affected at least one row.
        Dim blnReturnValue As Boolean = False
        Dim objDataReader As SqlDataReader
        Dim intNumRec As Integer
        Dim blnSearch As Boolean = True

        Dim intSysReplicationValue As Integer
        ' Each site gets its own bit: SiteID 0 gives 1, SiteID 3 gives 2^3 = 8. The power is
        ' computed as a Double and converted to Integer on assignment, and this value overwrites
        ' SysReplication on both insert and update.
        intSysReplicationValue = 2 ^ intSiteID

        Dim strFields As String
        Dim strValues As String
        ' COUNT always returns exactly one row, so NumRec is 0 for a new call and at least 1 when
        ' the CallID already exists.
        Dim strSQL As String = "SELECT COUNT(CallID) AS NumRec FROM tbl_Calls WHERE CallID = " & intCallID.ToString
        'see if we have a new call,
        '   if not, we aren't relevant
        objDataReader = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)
        ' Starts at 0 so a reader that somehow returns no row is treated as "call not found".
        intNumRec = 0
        If objDataReader.Read Then
            intNumRec = CInt(objDataReader("NumRec"))
        End If
        ' Any count above zero selects the update path; blnSearch stays True only when the call
        ' must be created.
        If intNumRec <> 0 Then
            'our CallID exists, therefore we confirm it
            blnSearch = False
        End If
        objDataReader.Close()
        objDataReader = Nothing
        ' The insert writes CallID from the field, so the caller chooses the id; a CallID already
        ' in use never reaches this branch because of the count above.
        If blnSearch Then
            'if we didn't find it, create it
            'prepare the fields
            strFields = "(CallID, CallPID, SiteID, SysReplication, HDUserID, DateEntered, " & _
            "LastUpdated, Closed, PerformedOn, ResUserID, ElapsedTime, CallType, ReceivedBy, " & _
            "CallStatusID, Subject, Description, SolutionTypeID, Solution, PriorityID, " & _
            "Key1, Key2, Key3, DueDate, EstSolDate, QueueID, GroupID, UserID, " & _
            "CompanyID, ContactID, CompanyName, FirstName, LastName, Email, Username, " & _
            "Phone, Division, Department, Location, Computer, " & _
            "ReqCompanyID, ReqContactID, ReqCompanyName, ReqFirstName, ReqLastName, ReqEmail, ReqUsername, ReqPhone, ReqDivision, ReqDepartment, ReqLocation, ReqComputer, " & _
            "Notification, EmailNotification, ClosedOnCall, OpenNotificationOnLog, CloseNotificationOnLog, " & _
            "CallLocked" & ")"

            'prepare the values
            strValues = "(" & intCallID.ToString & ", " & intCallPID.ToString & ", " & _
            intSiteID.ToString & ", " & intSysReplicationValue.ToString & ", " & HDUserID.ToString & ", " & _
            "'" & Format(Now, "s") & "', '" & Format(Now, "s") & "', "
            ' Format of the default DateTime gives "0001-01-01", so an unset Closed date is
            ' written as NULL; any other value is written in the "s" pattern yyyy-MM-ddTHH:mm:ss,
            ' e.g. "2020-05-01T14:30:00".
            If Format(datClosed, "yyyy-MM-dd") = "0001-01-01" Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & Format(datClosed, "s") & "', "
            End If
            If Format(datPerformedOn, "yyyy-MM-dd") = "0001-01-01" Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & Format(datPerformedOn, "s") & "', "
            End If

            ' Numbers are written as bare literals and text inside single quotes, with each '
            ' doubled to '' so text such as it's is stored as typed; the values must keep the same
            ' order as the column list built above.
            strValues = strValues & intResUserID.ToString & ", " & intElapsedTime.ToString & ", " & _
            intCallTypeID.ToString & ", " & intReceivedByID.ToString & ", " & _
            intCallStatusID.ToString & ", " & _
            "'" & Replace(strProblem, "'", "''") & "', " & _
            "'" & Replace(strDescription, "'", "''") & "', " & intSolutionTypeID.ToString & ", " & _
            "'" & Replace(strSolution, "'", "''") & "', " & _
            intPriorityID.ToString & ", " & intKey1.ToString & ", " & _
            intKey2.ToString & ", " & intKey3.ToString & ", "
            ' DueDate and EstSolDate use the same default-date-to-NULL rule as Closed and
            ' PerformedOn.
            If Format(datDueDate, "yyyy-MM-dd") = "0001-01-01" Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & Format(datDueDate, "s") & "', "
            End If
            If Format(datEstSolDate, "yyyy-MM-dd") = "0001-01-01" Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & Format(datEstSolDate, "s") & "', "
            End If
            ' Queue, group, owner and the contact copy follow; the order matches the QueueID to
            ' Computer span of the column list.
            strValues = strValues & intQueueID.ToString & ", " & _
            intSkillGroupID.ToString & ", " & intUserID.ToString & ", " & _
            intCompanyID.ToString & ", " & intContactID.ToString & ", " & _
            "'" & Replace(strCompanyName, "'", "''") & "', " & _
            "'" & Replace(strFirstName, "'", "''") & "', " & _
            "'" & Replace(strLastName, "'", "''") & "', " & _
            "'" & Replace(strEmail, "'", "''") & "', " & _
            "'" & Replace(strUsername, "'", "''") & "', " & _
            "'" & Replace(strPhone, "'", "''") & "', " & _
            "'" & Replace(strDivision, "'", "''") & "', " & _
            "'" & Replace(strDepartment, "'", "''") & "', " & _
            "'" & Replace(strLocation, "'", "''") & "', " & _
            "'" & Replace(strComputer, "'", "''") & "', "

            ' The trailing "1, 0" fills Notification with 1 and EmailNotification with 0, so the
            ' Notification and EmailNotification properties are not used for a new call.
            strValues = strValues & intReqCompanyID.ToString & ", " & _
            intReqContactID.ToString & ", " & _
            "'" & Replace(strReqCompanyName, "'", "''") & "', " & _
            "'" & Replace(strReqFirstName, "'", "''") & "', " & _
            "'" & Replace(strReqLastName, "'", "''") & "', " & _
            "'" & Replace(strReqEmail, "'", "''") & "', " & _
            "'" & Replace(strReqUsername, "'", "''") & "', " & _
            "'" & Replace(strReqPhone, "'", "''") & "', " & _
            "'" & Replace(strReqDivision, "'", "''") & "', " & _
            "'" & Replace(strReqDepartment, "'", "''") & "', " & _
            "'" & Replace(strReqLocation, "'", "''") & "', " & _
            "'" & Replace(strReqComputer, "'", "''") & "', 1, 0"

            ' ClosedOnCall, OpenNotificationOnLog and CloseNotificationOnLog are written as 1 or
            ' 0; each piece starts with a comma because the previous piece ended without one.
            If blnClosedOnCall Then
                strValues = strValues & ",1 "
            Else
                strValues = strValues & ",0 "
            End If
            If blnOpenNotificationOnLog Then
                strValues = strValues & ",1 "
            Else
                strValues = strValues & ",0 "
            End If
            If blnCloseNotificationOnLog Then
                strValues = strValues & ",1 "
            Else
                strValues = strValues & ",0 "
            End If

            ' This final 0 fills CallLocked and closes the value list, giving one value per listed
            ' column.
            strValues = strValues & ",0)"

            ' DateEntered and LastUpdated were both set to the local time at which the values were
            ' built, not to any field of this object.
            strSQL = "INSERT INTO tbl_Calls " & strFields & " VALUES " & strValues

        Else
            'Call exists, update
            strSQL = "UPDATE tbl_Calls " & _
            "Set SysReplication = " & intSysReplicationValue.ToString & ", " & _
            "LastUpdated = '" & Format(Now, "s") & "', " & _
            "CallType = " & intCallTypeID.ToString & ", " & _
            "ReceivedBy = " & intReceivedByID.ToString & ", " & _
            "Subject = '" & Replace(strProblem, "'", "''") & "', " & _
            "Description = '" & Replace(strDescription, "'", "''") & "', " & _
            "Solution = '" & Replace(strSolution, "'", "''") & "', " & _
            "PriorityID = " & intPriorityID.ToString & ", " & _
            "Key1 = " & intKey1.ToString & ", " & _
            "Key2 = " & intKey2.ToString & ", " & _
            "Key3 = " & intKey3.ToString & ", "
            ' The update only changes the columns listed here; CallPID, SiteID, HDUserID,
            ' DateEntered, Closed, PerformedOn, ResUserID, ElapsedTime, CallStatusID,
            ' SolutionTypeID, the notification flags and CallLocked keep their stored values. An
            ' unset DueDate clears the stored one to NULL.
            If Format(datDueDate, "yyyy-MM-dd") = "0001-01-01" Then
                strSQL = strSQL & "DueDate = NULL, "
            Else
                strSQL = strSQL & "DueDate = '" & Format(datDueDate, "s") & "', "
            End If
            If Format(datEstSolDate, "yyyy-MM-dd") = "0001-01-01" Then
                strSQL = strSQL & "EstSolDate = NULL, "
            Else
                strSQL = strSQL & "EstSolDate = '" & Format(datEstSolDate, "s") & "', "
            End If
            ' Every contact and requester field is written, so empty strings in this object
            ' overwrite whatever was stored; loading with GetCallDetails first keeps the saved
            ' details unchanged.
            strSQL = strSQL & "QueueID = " & intQueueID.ToString & ", " & _
            "GroupID = " & intSkillGroupID.ToString & ", " & _
            "UserID = " & intUserID.ToString & ", " & _
            "CompanyID = " & intCompanyID.ToString & ", " & _
            "ContactID = " & intContactID.ToString & ", " & _
            "CompanyName = '" & Replace(strCompanyName, "'", "''") & "', " & _
            "FirstName = '" & Replace(strFirstName, "'", "''") & "', " & _
            "LastName = '" & Replace(strLastName, "'", "''") & "', " & _
            "Email = '" & Replace(strEmail, "'", "''") & "', " & _
            "Username = '" & Replace(strUsername, "'", "''") & "', " & _
            "Phone = '" & Replace(strPhone, "'", "''") & "', " & _
            "Division = '" & Replace(strDivision, "'", "''") & "', " & _
            "Department = '" & Replace(strDepartment, "'", "''") & "', " & _
            "Location = '" & Replace(strLocation, "'", "''") & "', " & _
            "Computer = '" & Replace(strComputer, "'", "''") & "', " & _
            "ReqCompanyID = " & intReqCompanyID.ToString & ", " & _
            "ReqContactID = " & intReqContactID.ToString & ", " & _
            "ReqCompanyName = '" & Replace(strReqCompanyName, "'", "''") & "', " & _
            "ReqFirstName = '" & Replace(strReqFirstName, "'", "''") & "', " & _
            "ReqLastName = '" & Replace(strReqLastName, "'", "''") & "', " & _
            "ReqEmail = '" & Replace(strReqEmail, "'", "''") & "', " & _
            "ReqUsername = '" & Replace(strReqUsername, "'", "''") & "', " & _
            "ReqPhone = '" & Replace(strReqPhone, "'", "''") & "', " & _
            "ReqDivision = '" & Replace(strReqDivision, "'", "''") & "', " & _
            "ReqDepartment = '" & Replace(strReqDepartment, "'", "''") & "', " & _
            "ReqLocation = '" & Replace(strReqLocation, "'", "''") & "', " & _
            "ReqComputer = '" & Replace(strReqComputer, "'", "''") & "' " & _
            "WHERE CallID = " & intCallID.ToString


        End If

        ' For an update this is the number of rows the UPDATE changed, which is 0 if the row was
        ' removed after the count was taken.
        Dim intRecordsAffected As Integer = 0
        ' SqlHelper opens and closes its own connection for this call, so the earlier reader must
        ' already be closed, as it is above.
        intRecordsAffected = SqlHelper.ExecuteNonQuery(strConnectionString, CommandType.Text, strSQL)

        ' Only a newly created call gets an escalation row, keyed by the same CallID and SiteID
        ' and carrying the same SysReplication value.
        If blnSearch Then
            'we also need to put a trigger on the table
            strFields = "(CallID, SiteID, Trigger1, Trigger2, Trigger3, " & _
            "Trigger4, Trigger5, Trigger6, Trigger7, Trigger8, " & _
            "Trigger9, Trigger10, SysReplication)"

            ' All ten trigger columns start as NULL; only the id, site and replication value are
            ' filled in.
            strValues = "(" & intCallID.ToString & ", " & intSiteID.ToString & ", " & _
            "NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, " & _
            intSysReplicationValue.ToString & ")"

            ' This insert runs as a separate statement after the call insert, so if it fails the
            ' call row is left in tbl_Calls.
            strSQL = "INSERT INTO tbl_CallEscalations " & strFields & " VALUES " & strValues
            intRecordsAffected = 0
            ' Resetting the count first means that for a new call the result reflects the
            ' escalation insert, not the call insert.
            intRecordsAffected = SqlHelper.ExecuteNonQuery(strConnectionString, CommandType.Text, strSQL)
        End If

        ' Any non-zero row count counts as success; exceptions from the database are not caught
        ' here and reach the caller.
        If intRecordsAffected <> 0 Then
            blnReturnValue = True
        End If


        ' False when the final statement changed no rows, True otherwise.
        Return blnReturnValue
    End Function

End Class
