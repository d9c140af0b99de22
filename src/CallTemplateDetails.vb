' Keeps one call template row in private fields behind plain properties and moves it between this
' object and the tbl_CallTemplates table through the SqlHelper data access block. ConnectionString
' must be set before either database method runs, because both pass it straight to SqlHelper.
' GetCallTemplateDetails reads the row named by TemplateID into the fields and adds display text
' from lookup tables. SetCallTemplateDetails writes the fields back, inserting when TemplateID is
' 0 and updating otherwise. Both build their SQL as text from the current field values, so the
' usual order is: set ConnectionString and TemplateID, load, change properties, then save.
Imports System
Imports System.Data
Imports System.Data.SqlClient

Imports Microsoft.ApplicationBlocks.Data
Imports Microsoft.ApplicationBlocks.Data.SqlHelper

''' <summary>
''' Lookup text is filled only by GetCallTemplateDetails and is never saved. This covers CallType,
''' ReceivedBy, CallStatus, SolutionType, QueueName, SkillGroupName, Key1Text to Key3Text, and the
''' HD user and owner names. CompanyName and the other contact strings, by contrast, are stored
''' columns of the template row itself and are written by both the insert and the update.
''' </summary>
Public Class CallTemplateDetails

    ' local variable(s) to hold property value(s)
    Private strConnectionString As String 'local copy
    ''' <summary>
    ''' Zero means no row exists yet: SetCallTemplateDetails inserts in that case and stores the new
    ''' identity here, and GetCallTemplateDetails puts this value in its WHERE clause.
    ''' </summary>
    Private intTemplateID As Integer 'local copy
    Private strTemplateName As String
    ''' <summary>
    ''' Read from the HDUserID column on load, but the insert writes 1 in its place and the update
    ''' leaves the column alone, so a value set through the property is not saved.
    ''' </summary>
    Private intHDUserID As Integer
    Private strHDUserFirstName As String
    Private strHDUserLastName As String
    ''' <summary>
    ''' Built on load from the two name fields with one space between them; it is not recalculated
    ''' when either name property is set later.
    ''' </summary>
    Private strHDUserFullName As String
    Private strSolution As String 'local copy
    ''' <summary>
    ''' Saved to and read from the column named CallType, not CallTypeID; the matching display title
    ''' is kept in strCallType.
    ''' </summary>
    Private intCallTypeID As Integer 'local copy
    ''' <summary>
    ''' Saved to and read from the column named ReceivedBy; its display title comes from
    ''' tbl_ReceivedBy and is kept in strReceivedBy.
    ''' </summary>
    Private intReceivedByID As Integer 'local copy
    Private intPriorityID As Integer 'local copy
    ''' <summary>
    ''' Loaded from the row, but the insert always writes 1 and the update does not touch the
    ''' column, so a value set here is not stored.
    ''' </summary>
    Private intSolutionTypeID As Integer  'local copy
    ''' <summary>
    ''' Filled only by a load. The insert writes 1 and the update leaves the stored status as it
    ''' was, so CallStatusID and CallStatus are read-only in effect.
    ''' </summary>
    Private intCallStatusID As Integer
    Private strCallStatus As String
    ''' <summary>
    ''' Filled only by a load. The insert stamps both DateEntered and LastUpdated with the current
    ''' time, and the update changes only LastUpdated.
    ''' </summary>
    Private datDateEntered As Date
    ''' <summary>
    ''' Key1 to Key3 store lookup IDs. On load their texts come from tbl_PrimaryKeys,
    ''' tbl_SecondaryKeys and tbl_TertiaryKeys respectively.
    ''' </summary>
    Private intKey1 As Integer 'local copy
    Private intKey2 As Integer 'local copy
    Private intKey3 As Integer  'local copy
    Private strKey1Text As String
    Private strKey2Text As String
    Private strKey3Text As String
    ''' <summary>
    ''' Stored in QueueID; its name comes from tbl_Queues on load.
    ''' </summary>
    Private intQueueID As Integer 'local copy
    ''' <summary>
    ''' Saved to and read from the GroupID column, with its name taken from tbl_Groups on load.
    ''' </summary>
    Private intSkillGroupID As Integer 'local copy
    ''' <summary>
    ''' Stored in the UserID column. On load the first and last names come from tbl_Users, the same
    ''' table used for HDUserID but matched on this column instead.
    ''' </summary>
    Private intUserID As Integer 'local copy
    Private strQueueName As String
    Private strSkillGroupName As String
    Private strUserFirstName As String
    Private strUserLastName As String
    Private strUserFullName As String
    ''' <summary>
    ''' Saved to and loaded from the Subject column.
    ''' </summary>
    Private strProblem As String 'local copy
    Private strDescription As String 'local copy
    Private strCallType As String  'local copy
    Private strReceivedBy As String  'local copy        
    Private strSolutionType As String
    ''' <summary>
    ''' Company and contact IDs plus the strings after them are written straight into the template
    ''' row. On load a NULL ID becomes 0 and a NULL string becomes an empty string.
    ''' </summary>
    Private intCompanyID As Integer  'local copy
    Private intContactID As Integer  'local copy
    Private strCompanyName As String  'local copy
    Private strFirstName As String
    Private strLastName As String
    Private strEmail As String 'local copy
    Private strUsername As String
    Private strPhone As String 'local copy
    Private strDivision As String 'local copy
    Private strDepartment As String  'local copy
    Private strLocation As String  'local copy
    Private strComputer As String
    ''' <summary>
    ''' The Req-prefixed set mirrors the fields above field for field, goes to the matching Req
    ''' columns, and gets the same NULL handling on load.
    ''' </summary>
    Private intReqCompanyID As Integer  'local copy
    Private intReqContactID As Integer  'local copy
    Private strReqCompanyName As String  'local copy
    Private strReqFirstName As String
    Private strReqLastName As String
    Private strReqEmail As String 'local copy
    Private strReqUsername As String
    Private strReqPhone As String 'local copy
    Private strReqDivision As String 'local copy
    Private strReqDepartment As String  'local copy
    Private strReqLocation As String  'local copy
    Private strReqComputer As String

#Region "PROPERTIES"

    ''' <summary>
    ''' Read by both database methods on every call, so it must be set before either one.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            ConnectionString = strConnectionString
        End Get

        Set(ByVal Value As String)
            strConnectionString = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting this to 0 before SetCallTemplateDetails forces an insert. Setting an existing ID
    ''' before GetCallTemplateDetails selects the row to load.
    ''' </summary>
    Public Property TemplateID() As Integer
        Get
            TemplateID = intTemplateID
        End Get

        Set(ByVal Value As Integer)
            intTemplateID = Value
        End Set
    End Property

    ''' <summary>
    ''' Changing this does not reach the database; see the field it wraps.
    ''' </summary>
    Public Property HDUserID() As Integer
        Get
            HDUserID = intHDUserID
        End Get

        Set(ByVal Value As Integer)
            intHDUserID = Value
        End Set
    End Property

    Public Property TemplateName() As String
        Get
            TemplateName = strTemplateName
        End Get

        Set(ByVal Value As String)
            strTemplateName = Value
        End Set
    End Property

    Public Property HDUserFirstName() As String
        Get
            HDUserFirstName = strHDUserFirstName
        End Get

        Set(ByVal Value As String)
            strHDUserFirstName = Value
        End Set
    End Property

    Public Property HDUserLastName() As String
        Get
            HDUserLastName = strHDUserLastName
        End Get

        Set(ByVal Value As String)
            strHDUserLastName = Value
        End Set
    End Property

    ''' <summary>
    ''' Overwritten by each successful load, and not part of any save.
    ''' </summary>
    Public Property HDUserFullName() As String
        Get
            HDUserFullName = strHDUserFullName
        End Get

        Set(ByVal Value As String)
            strHDUserFullName = Value
        End Set
    End Property

    Public Property Problem() As String
        Get
            Problem = strProblem
        End Get

        Set(ByVal Value As String)
            strProblem = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Description = strDescription
        End Get

        Set(ByVal Value As String)
            strDescription = Value
        End Set
    End Property

    Public Property Solution() As String
        Get
            Solution = strSolution
        End Get

        Set(ByVal Value As String)
            strSolution = Value
        End Set
    End Property

    Public Property CallTypeID() As Integer
        Get
            CallTypeID = intCallTypeID
        End Get

        Set(ByVal Value As Integer)
            intCallTypeID = Value
        End Set
    End Property

    Public Property ReceivedByID() As Integer
        Get
            ReceivedByID = intReceivedByID
        End Get

        Set(ByVal Value As Integer)
            intReceivedByID = Value
        End Set
    End Property

    Public Property PriorityID() As Integer
        Get
            PriorityID = intPriorityID
        End Get

        Set(ByVal Value As Integer)
            intPriorityID = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the loaded value is meaningful, since neither branch of the save writes this property.
    ''' </summary>
    Public Property SolutionTypeID() As Integer
        Get
            SolutionTypeID = intSolutionTypeID
        End Get

        Set(ByVal Value As Integer)
            intSolutionTypeID = Value
        End Set
    End Property

    Public Property Key1() As Integer
        Get
            Key1 = intKey1
        End Get

        Set(ByVal Value As Integer)
            intKey1 = Value
        End Set
    End Property

    Public Property Key2() As Integer
        Get
            Key2 = intKey2
        End Get

        Set(ByVal Value As Integer)
            intKey2 = Value
        End Set
    End Property

    Public Property Key3() As Integer
        Get
            Key3 = intKey3
        End Get

        Set(ByVal Value As Integer)
            intKey3 = Value
        End Set
    End Property

    Public Property Key1Text() As String
        Get
            Key1Text = strKey1Text
        End Get

        Set(ByVal Value As String)
            strKey1Text = Value
        End Set
    End Property

    Public Property Key2Text() As String
        Get
            Key2Text = strKey2Text
        End Get

        Set(ByVal Value As String)
            strKey2Text = Value
        End Set
    End Property

    Public Property Key3Text() As String
        Get
            Key3Text = strKey3Text
        End Get

        Set(ByVal Value As String)
            strKey3Text = Value
        End Set
    End Property

    Public Property QueueID() As Integer
        Get
            QueueID = intQueueID
        End Get

        Set(ByVal Value As Integer)
            intQueueID = Value
        End Set
    End Property

    Public Property SkillGroupID() As Integer
        Get
            SkillGroupID = intSkillGroupID
        End Get

        Set(ByVal Value As Integer)
            intSkillGroupID = Value
        End Set
    End Property

    Public Property UserID() As Integer
        Get
            UserID = intUserID
        End Get

        Set(ByVal Value As Integer)
            intUserID = Value
        End Set
    End Property

    Public Property QueueName() As String
        Get
            QueueName = strQueueName
        End Get

        Set(ByVal Value As String)
            strQueueName = Value
        End Set
    End Property

    Public Property SkillGroupName() As String
        Get
            SkillGroupName = strSkillGroupName
        End Get

        Set(ByVal Value As String)
            strSkillGroupName = Value
        End Set
    End Property

    Public Property UserFirstName() As String
        Get
            UserFirstName = strUserFirstName
        End Get

        Set(ByVal Value As String)
            strUserFirstName = Value
        End Set
    End Property

    Public Property UserLastName() As String
        Get
            UserLastName = strUserLastName
        End Get

        Set(ByVal Value As String)
            strUserLastName = Value
        End Set
    End Property

    Public Property UserFullName() As String
        Get
            UserFullName = strUserFullName
        End Get

        Set(ByVal Value As String)
            strUserFullName = Value
        End Set
    End Property

    Public Property CompanyID() As Integer
        Get
            CompanyID = intCompanyID
        End Get

        Set(ByVal Value As Integer)
            intCompanyID = Value
        End Set
    End Property

    Public Property ContactID() As Integer
        Get
            ContactID = intContactID
        End Get

        Set(ByVal Value As Integer)
            intContactID = Value
        End Set
    End Property

    Public Property CompanyName() As String
        Get
            CompanyName = strCompanyName
        End Get

        Set(ByVal Value As String)
            strCompanyName = Value
        End Set
    End Property

    Public Property FirstName() As String
        Get
            FirstName = strFirstName
        End Get

        Set(ByVal Value As String)
            strFirstName = Value
        End Set
    End Property

    Public Property LastName() As String
        Get
            LastName = strLastName
        End Get

        Set(ByVal Value As String)
            strLastName = Value
        End Set
    End Property

    Public Property Email() As String
        Get
            Email = strEmail
        End Get

        Set(ByVal Value As String)
            strEmail = Value
        End Set
    End Property

    Public Property Username() As String
        Get
            Username = strUsername
        End Get

        Set(ByVal Value As String)
            strUsername = Value
        End Set
    End Property

    Public Property Phone() As String
        Get
            Phone = strPhone
        End Get

        Set(ByVal Value As String)
            strPhone = Value
        End Set
    End Property

    Public Property Division() As String
        Get
            Division = strDivision
        End Get

        Set(ByVal Value As String)
            strDivision = Value
        End Set
    End Property

    Public Property Department() As String
        Get
            Department = strDepartment
        End Get

        Set(ByVal Value As String)
            strDepartment = Value
        End Set
    End Property

    Public Property Location() As String
        Get
            Location = strLocation
        End Get

        Set(ByVal Value As String)
            strLocation = Value
        End Set
    End Property

    Public Property Computer() As String
        Get
            Computer = strComputer
        End Get

        Set(ByVal Value As String)
            strComputer = Value
        End Set
    End Property

    Public Property ReqCompanyID() As Integer
        Get
            ReqCompanyID = intReqCompanyID
        End Get

        Set(ByVal Value As Integer)
            intReqCompanyID = Value
        End Set
    End Property

    Public Property ReqContactID() As Integer
        Get
            ReqContactID = intReqContactID
        End Get

        Set(ByVal Value As Integer)
            intReqContactID = Value
        End Set
    End Property

    Public Property ReqCompanyName() As String
        Get
            ReqCompanyName = strReqCompanyName
        End Get

        Set(ByVal Value As String)
            strReqCompanyName = Value
        End Set
    End Property

    Public Property ReqFirstName() As String
        Get
            ReqFirstName = strReqFirstName
        End Get

        Set(ByVal Value As String)
            strReqFirstName = Value
        End Set
    End Property

    Public Property ReqLastName() As String
        Get
            ReqLastName = strReqLastName
        End Get

        Set(ByVal Value As String)
            strReqLastName = Value
        End Set
    End Property

    Public Property ReqEmail() As String
        Get
            ReqEmail = strReqEmail
        End Get

        Set(ByVal Value As String)
            strReqEmail = Value
        End Set
    End Property

    Public Property ReqUsername() As String
        Get
            ReqUsername = strReqUsername
        End Get

        Set(ByVal Value As String)
            strReqUsername = Value
        End Set
    End Property

    Public Property ReqPhone() As String
        Get
            ReqPhone = strReqPhone
        End Get

        Set(ByVal Value As String)
            strReqPhone = Value
        End Set
    End Property

    Public Property ReqDivision() As String
        Get
            ReqDivision = strReqDivision
        End Get

        Set(ByVal Value As String)
            strReqDivision = Value
        End Set
    End Property

    Public Property ReqDepartment() As String
        Get
            ReqDepartment = strReqDepartment
        End Get

        Set(ByVal Value As String)
            strReqDepartment = Value
        End Set
    End Property

    Public Property ReqLocation() As String
        Get
            ReqLocation = strReqLocation
        End Get

        Set(ByVal Value As String)
            strReqLocation = Value
        End Set
    End Property

    Public Property ReqComputer() As String
        Get
            ReqComputer = strReqComputer
        End Get

        Set(ByVal Value As String)
            strReqComputer = Value
        End Set
    End Property

    Public Property CallType() As String
        Get
            CallType = strCallType
        End Get

        Set(ByVal Value As String)
            strCallType = Value
        End Set
    End Property

    Public Property ReceivedBy() As String
        Get
            ReceivedBy = strReceivedBy
        End Get

        Set(ByVal Value As String)
            strReceivedBy = Value
        End Set
    End Property

    Public Property CallStatus() As String
        Get
            CallStatus = strCallStatus
        End Get

        Set(ByVal Value As String)
            strCallStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' Filled by GetCallTemplateDetails; neither branch of the save writes this property.
    ''' </summary>
    Public Property CallStatusID() As Integer
        Get
            CallStatusID = intCallStatusID
        End Get

        Set(ByVal Value As Integer)
            intCallStatusID = Value
        End Set
    End Property

    Public Property SolutionType() As String
        Get
            SolutionType = strSolutionType
        End Get

        Set(ByVal Value As String)
            strSolutionType = Value
        End Set
    End Property

    ''' <summary>
    ''' A load with a NULL DateEntered column leaves DateTime.MinValue here. Setting the property
    ''' has no effect on what is saved.
    ''' </summary>
    Public Property DateEntered() As Date
        Get
            DateEntered = datDateEntered
        End Get

        Set(ByVal Value As Date)
            datDateEntered = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Builds one SQL statement from the current fields, runs it, and returns TemplateID
    ''' afterwards. After an insert the result is the new identity, or 0 if the batch returned no
    ''' row. After an update it is the same ID that was already set, whether or not any row matched.
    ''' </summary>
    Public Function SetCallTemplateDetails() As Integer
        ' purpose - to add or update a record in table
        ' accepts - none
        ' returns - TemplateID

        Dim rRecord As SqlDataReader
        Dim intRecordsAffected As Integer

        ' Column list used by the insert only; the update names its columns inline.
        Dim strSQLAdd As String
        Dim strSQL As String

        ' Zero selects the insert, and any other value, negative included, selects the update. The
        ' update rewrites every saved field and stamps LastUpdated, but leaves HDUserID,
        ' DateEntered, CallStatusID and SolutionTypeID as stored. Its row count is not used to
        ' decide the return value.
        If intTemplateID = 0 Then
            ' this is an ADD

            strSQLAdd = "(TemplateName, HDUserID, DateEntered, LastUpdated, " & _
                "CallType, ReceivedBy, CallStatusID, Subject, Description, SolutionTypeID, Solution, " & _
                "PriorityID, Key1, Key2, Key3, " & _
                "QueueID, GroupID, UserID, " & _
                "CompanyName, CompanyID, ContactID, FirstName, LastName, Email, Username, Phone, Division, Department, Location, Computer, " & _
                "ReqCompanyName, ReqCompanyID, ReqContactID, ReqFirstName, ReqLastName, ReqEmail, ReqUsername, ReqPhone, ReqDivision, ReqDepartment, ReqLocation, ReqComputer" & _
                ")"

            ' The values must follow the exact column order listed in strSQLAdd, so adding or
            ' moving a column means editing both lists together. HDUserID, CallStatusID and
            ' SolutionTypeID are written as the literal 1, so the HDUserID and SolutionTypeID
            ' properties are not stored on insert. Each text value has its single quotes
            ' doubled, for example it's becomes it''s, so the text stays inside its SQL
            ' literal. Numbers are written unquoted through ToString. Dates use the sortable
            ' "s" format with the 24-hour clock; for example, five past two in the afternoon
            ' is written as 2024-03-07T14:05:00, whatever the culture.
            strSQL = "INSERT INTO tbl_CallTemplates " & strSQLAdd & " VALUES (" & _
                "'" & Replace(strTemplateName, "'", "''") & "', 1, " & _
                "'" & Format(Now(), "s") & "', '" & Format(Now(), "s") & "', " & _
                intCallTypeID.ToString & ", " & intReceivedByID.ToString & ", 1, '" & Replace(strProblem, "'", "''") & "', '" & Replace(strDescription, "'", "''") & "', 1, '" & Replace(strSolution, "'", "''") & "', " & _
                intPriorityID.ToString & ", " & intKey1.ToString & ", " & intKey2.ToString & ", " & intKey3.ToString & ", " & _
                intQueueID.ToString & ", " & intSkillGroupID.ToString & ", " & intUserID.ToString & ", " & _
                "'" & Replace(strCompanyName, "'", "''") & "', " & intCompanyID.ToString & ", " & intContactID.ToString & ", '" & Replace(strFirstName, "'", "''") & "', " & _
                "'" & Replace(strLastName, "'", "''") & "', '" & Replace(strEmail, "'", "''") & "', " & _
                "'" & Replace(strUsername, "'", "''") & "', '" & Replace(strPhone, "'", "''") & "', '" & _
                Replace(strDivision, "'", "''") & "', " & _
                "'" & Replace(strDepartment, "'", "''") & "', " & _
                "'" & Replace(strLocation, "'", "''") & "', '" & Replace(strComputer, "'", "''") & "', " & _
                "'" & Replace(strReqCompanyName, "'", "''") & "', " & intReqCompanyID.ToString & ", " & intReqContactID.ToString & ", '" & Replace(strReqFirstName, "'", "''") & "', " & _
                "'" & Replace(strReqLastName, "'", "''") & "', '" & Replace(strReqEmail, "'", "''") & "', " & _
                "'" & Replace(strReqUsername, "'", "''") & "', '" & Replace(strReqPhone, "'", "''") & "', '" & _
                Replace(strReqDivision, "'", "''") & "', " & _
                "'" & Replace(strReqDepartment, "'", "''") & "', " & _
                "'" & Replace(strReqLocation, "'", "''") & "', '" & Replace(strReqComputer, "'", "''") & "')"
            ' Running the SELECT in the same batch as the INSERT lets one ExecuteReader call
            ' return the new row's ID. @@IDENTITY is read in the session that just inserted. The
            ' row is then fetched by that ID, so the result set has the TemplateID column read
            ' below.
            strSQL = strSQL & "; SELECT TemplateID FROM tbl_CallTemplates WHERE (TemplateID = @@IDENTITY)"

            ' execute the SQL value
            rRecord = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)

            ' check for there's a record to read
            If rRecord.Read Then
                ' If the batch returns no row, intTemplateID stays 0 and the function returns 0. A
                ' later call on this object would then insert again rather than update.
                intTemplateID = CInt(rRecord("TemplateID"))
            End If
            ' SqlHelper opens its own connection for a reader made from a connection string, and
            ' closing the reader releases that connection, so this must happen before the method
            ' returns.
            rRecord.Close()
            rRecord = Nothing
        Else
            ' for updating
            strSQL = "UPDATE tbl_CallTemplates Set " & _
                "TemplateName = '" & Replace(strTemplateName, "'", "''") & "', " & _
                "LastUpdated = '" & Format(Now(), "s") & "', " & _
                "CallType = " & intCallTypeID.ToString & ", " & _
                "ReceivedBy = " & intReceivedByID.ToString & ", " & _
                "Subject = '" & Replace(strProblem, "'", "''") & "', " & _
                "Description = '" & Replace(strDescription, "'", "''") & "', " & _
                "Solution = '" & Replace(strSolution, "'", "''") & "', " & _
                "PriorityID = " & intPriorityID.ToString & ", " & _
                "Key1 = " & intKey1.ToString & ", " & _
                "Key2 = " & intKey2.ToString & ", " & _
                "Key3 = " & intKey3.ToString & ", " & _
                "QueueID = " & intQueueID.ToString & ", " & _
                "GroupID = " & intSkillGroupID.ToString & ", " & _
                "UserID = " & intUserID.ToString & ", " & _
                "CompanyName = '" & Replace(strCompanyName, "'", "''") & "', " & _
                "CompanyID = " & intCompanyID.ToString & ", " & _
                "ContactID = " & intContactID.ToString & ", " & _
                "FirstName = '" & Replace(strFirstName, "'", "''") & "', " & _
                "LastName = '" & Replace(strLastName, "'", "''") & "', " & _
                "Email = '" & Replace(strEmail, "'", "''") & "', " & _
                "Username = '" & Replace(strUsername, "'", "''") & "', " & _
                "Phone = '" & Replace(strPhone, "'", "''") & "', " & _
                "Division = '" & Replace(strDivision, "'", "''") & "', " & _
                "Department = '" & Replace(strDepartment, "'", "''") & "', " & _
                "Location = '" & Replace(strLocation, "'", "''") & "', " & _
                "Computer = '" & Replace(strComputer, "'", "''") & "', " & _
                "ReqCompanyName = '" & Replace(strReqCompanyName, "'", "''") & "', " & _
                "ReqCompanyID = " & intReqCompanyID.ToString & ", " & _
                "ReqContactID = " & intReqContactID.ToString & ", " & _
                "ReqFirstName = '" & Replace(strReqFirstName, "'", "''") & "', " & _
                "ReqLastName = '" & Replace(strReqLastName, "'", "''") & "', " & _
                "ReqEmail = '" & Replace(strReqEmail, "'", "''") & "', " & _
                "ReqUsername = '" & Replace(strReqUsername, "'", "''") & "', " & _
                "ReqPhone = '" & Replace(strReqPhone, "'", "''") & "', " & _
                "ReqDivision = '" & Replace(strReqDivision, "'", "''") & "', " & _
                "ReqDepartment = '" & Replace(strReqDepartment, "'", "''") & "', " & _
                "ReqLocation = '" & Replace(strReqLocation, "'", "''") & "', " & _
                "ReqComputer = '" & Replace(strReqComputer, "'", "''") & "' WHERE TemplateID = " & intTemplateID.ToString

            ' execute update
            intRecordsAffected = SqlHelper.ExecuteNonQuery(strConnectionString, CommandType.Text, strSQL)
        End If

        ' return TemplateID value
        SetCallTemplateDetails = intTemplateID
    End Function

    ''' <summary>
    ''' Loads the row whose TemplateID equals intTemplateID into every field and returns True. When
    ''' no row matches it returns False and changes no field, so earlier values remain.
    ''' ConnectionString and TemplateID must be set first, and TemplateID is joined into the SQL
    ''' through implicit conversion to text.
    ''' </summary>
    Public Function GetCallTemplateDetails() As Boolean
        ' purpose - to get all information realted to a Call Template details
        ' accepts - none
        ' returns - call template record as class properties

        Dim blnResult As Boolean = False

        ' Each lookup name in the query is a correlated subquery against its own table. A missing
        ' lookup row gives NULL for that one name without dropping the template row. The aliases
        ' it defines, such as HDFirstName, OwnerFirstName and PrimaryKey, are the column names
        ' read below.
        Dim rRecord As SqlDataReader
        ' variable to hold the SQL command
        Dim strSQL As String

        ' setup the SQL statement
        strSQL = "SELECT TemplateID, TemplateName, DateEntered, CallStatusID, HDUserID, " & _
            "Subject, Description, Solution, SolutionTypeID, CallType, ReceivedBy, QueueID, " & _
            "GroupID, UserID, PriorityID, Key1, Key2, Key3, " & _
            "CompanyName, CompanyID, ContactID, FirstName, LastName, Email, Username, Phone, Division, Department, Location, Computer, " & _
            "ReqCompanyName, ReqCompanyID, ReqContactID, ReqFirstName, ReqLastName, ReqEmail, ReqUsername, ReqPhone, ReqDivision, ReqDepartment, ReqLocation, ReqComputer, " & _
            "(SELECT FirstName FROM tbl_Users WHERE " & _
            "     UserID = tbl_CallTemplates.HDUserID) AS HDFirstName, " & _
            "(SELECT LastName FROM tbl_Users WHERE " & _
            "UserID = tbl_CallTemplates.HDUserID) AS HDLastName, " & _
            "(SELECT SolutionTypeText FROM tbl_SolutionTypes WHERE " & _
            "SolutionTypeID = tbl_CallTemplates.SolutionTypeID) AS SolutionTypeText, " & _
            "(SELECT CallTypeTitle FROM tbl_CallType WHERE " & _
            "CallTypeID = tbl_CallTemplates.CallType) AS CallTypeTitle, " & _
            "(SELECT ReceivedByTitle FROM tbl_ReceivedBy WHERE " & _
            "ReceivedByID = tbl_CallTemplates.ReceivedBy) AS ReceivedByTitle, " & _
            "(SELECT QueueName FROM tbl_Queues WHERE " & _
            "QueueID = tbl_CallTemplates.QueueID) AS QueueName, " & _
            "(SELECT GroupName FROM tbl_Groups WHERE " & _
            "GroupID = tbl_CallTemplates.GroupID) AS GroupName, " & _
            "(SELECT FirstName FROM tbl_Users WHERE " & _
            "UserID = tbl_CallTemplates.UserID) AS OwnerFirstName, " & _
            "(SELECT LastName FROM tbl_Users WHERE " & _
            "UserID = tbl_CallTemplates.UserID) AS OwnerLastName, " & _
            "(SELECT CallStatusTitle FROM tbl_CallStatus WHERE " & _
            "CallStatusID = tbl_CallTemplates.CallStatusID) AS CallStatusTitle, " & _
            "(SELECT PrimaryKey FROM tbl_PrimaryKeys WHERE " & _
            "PrimaryKeyID = tbl_CallTemplates.Key1) AS PrimaryKey, " & _
            "(SELECT SecondaryKey FROM tbl_SecondaryKeys WHERE " & _
            "SecondaryKeyID = tbl_CallTemplates.Key2) AS SecondaryKey, " & _
            "(SELECT TertiaryKey FROM tbl_TertiaryKeys WHERE " & _
            "TertiaryKeyID = tbl_CallTemplates.Key3) AS TertiaryKey " & _
            "FROM tbl_CallTemplates WHERE TemplateID = " & intTemplateID


        ' execute the SQL statement
        rRecord = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)

        ' check for there's a record to read
        If rRecord.Read Then
            ' Set before any field is filled, so True means a row was found even if individual
            ' columns are NULL.
            blnResult = True

            ' Concatenating with an empty string turns a DBNull column into an empty string, so
            ' these fields never hold Nothing after a load. The same idiom is used for every text
            ' column below.
            strTemplateName = "" & rRecord("TemplateName")
            strProblem = "" & rRecord("Subject")
            strDescription = "" & rRecord("Description")
            strSolution = "" & rRecord("Solution")

            ' ID and names are set together: a NULL HDUserID clears all four fields. A non-null ID
            ' with no matching user row leaves both names empty and the full name as a single
            ' space.
            If Not IsDBNull(rRecord("HDUserID")) Then
                intHDUserID = CInt(rRecord("HDUserID"))
                strHDUserFirstName = "" & rRecord("HDFirstName")
                strHDUserLastName = "" & rRecord("HDLastName")

                ' For a first name First and a last name Last this gives "First Last"; with only a
                ' last name Last it gives " Last".
                strHDUserFullName = strHDUserFirstName & " " & strHDUserLastName
            Else
                intHDUserID = 0
                strHDUserFirstName = ""
                strHDUserLastName = ""
                strHDUserFullName = ""
            End If

            ' A NULL column must be tested before CDate, because converting DBNull directly would
            ' throw.
            If Not IsDBNull(rRecord("DateEntered")) Then
                datDateEntered = CDate(rRecord("DateEntered"))
            Else
                ' CDate(Nothing) yields the default Date value, DateTime.MinValue, which here
                ' stands for no entry date.
                datDateEntered = CDate(Nothing)
            End If

            ' The CallType column holds the ID; the title comes from tbl_CallType through the
            ' CallTypeTitle alias and is empty when no title row matches.
            If Not IsDBNull(rRecord("CallType")) Then
                intCallTypeID = CInt(rRecord("CallType"))
                strCallType = "" & rRecord("CallTypeTitle")
            Else
                intCallTypeID = 0
                strCallType = ""
            End If

            ' Same pattern as CallType: the ReceivedBy column holds the ID, and ReceivedByTitle
            ' supplies the text.
            If Not IsDBNull(rRecord("ReceivedBy")) Then
                intReceivedByID = CInt(rRecord("ReceivedBy"))
                strReceivedBy = "" & rRecord("ReceivedByTitle")
            Else
                intReceivedByID = 0
                strReceivedBy = ""
            End If

            ' The ID and its text from tbl_SolutionTypes are cleared together when the column is
            ' NULL, so callers can test either one for "none".
            If Not IsDBNull(rRecord("SolutionTypeID")) Then
                intSolutionTypeID = CInt(rRecord("SolutionTypeID"))
                strSolutionType = "" & rRecord("SolutionTypeText")
            Else
                intSolutionTypeID = 0
                strSolutionType = ""
            End If

            ' Priority has no lookup text in this query, so only the ID is set, and NULL becomes
            ' 0.
            If Not IsDBNull(rRecord("PriorityID")) Then
                intPriorityID = CInt(rRecord("PriorityID"))
            Else
                intPriorityID = 0
            End If

            ' Status text comes from tbl_CallStatus through the CallStatusTitle alias.
            If Not IsDBNull(rRecord("CallStatusID")) Then
                intCallStatusID = CInt(rRecord("CallStatusID"))
                strCallStatus = "" & rRecord("CallStatusTitle")
            Else
                intCallStatusID = 0
                strCallStatus = ""
            End If

            ' The queue name is loaded with its ID and cleared with it when QueueID is NULL.
            If Not IsDBNull(rRecord("QueueID")) Then
                intQueueID = CInt(rRecord("QueueID"))
                strQueueName = "" & rRecord("QueueName")
            Else
                intQueueID = 0
                strQueueName = ""
            End If

            ' The GroupID column fills the SkillGroup fields, so the names differ between the
            ' database and this object.
            If Not IsDBNull(rRecord("GroupID")) Then
                intSkillGroupID = CInt(rRecord("GroupID"))
                strSkillGroupName = "" & rRecord("GroupName")
            Else
                intSkillGroupID = 0
                strSkillGroupName = ""
            End If

            ' Same rules as the HD user block above, but matched on UserID and read through the
            ' OwnerFirstName and OwnerLastName aliases.
            If Not IsDBNull(rRecord("UserID")) Then
                intUserID = CInt(rRecord("UserID"))
                strUserFirstName = "" & rRecord("OwnerFirstName")
                strUserLastName = "" & rRecord("OwnerLastName")

                ' Built the same way as the HD user's full name, so a missing user row also yields
                ' a single space.
                strUserFullName = strUserFirstName & " " & strUserLastName
            Else
                intUserID = 0
                strUserFirstName = ""
                strUserLastName = ""
                strUserFullName = ""
            End If

            ' Each of the three keys pairs its ID with the text from its own key table. A NULL ID
            ' gives 0 and an empty text.
            If Not IsDBNull(rRecord("Key1")) Then
                intKey1 = CInt(rRecord("Key1"))
                strKey1Text = "" & rRecord("PrimaryKey")
            Else
                intKey1 = 0
                strKey1Text = ""
            End If

            ' Text comes from tbl_SecondaryKeys through the SecondaryKey alias.
            If Not IsDBNull(rRecord("Key2")) Then
                intKey2 = CInt(rRecord("Key2"))
                strKey2Text = "" & rRecord("SecondaryKey")
            Else
                intKey2 = 0
                strKey2Text = ""
            End If

            ' Text comes from tbl_TertiaryKeys through the TertiaryKey alias.
            If Not IsDBNull(rRecord("Key3")) Then
                intKey3 = CInt(rRecord("Key3"))
                strKey3Text = "" & rRecord("TertiaryKey")
            Else
                intKey3 = 0
                strKey3Text = ""
            End If

            ' These IDs have no lookup text; a NULL becomes 0 so the numeric fields always hold a
            ' value the save can write back.
            If Not IsDBNull(rRecord("CompanyID")) Then
                intCompanyID = CInt(rRecord("CompanyID"))
            Else
                intCompanyID = 0
            End If
            If Not IsDBNull(rRecord("ContactID")) Then
                intContactID = CInt(rRecord("ContactID"))
            Else
                intContactID = 0
            End If
            ' Stored strings rather than lookups, so they round-trip through
            ' SetCallTemplateDetails as they are, with NULL turned into an empty string.
            strCompanyName = "" & rRecord("CompanyName")
            strFirstName = "" & rRecord("FirstName")
            strLastName = "" & rRecord("LastName")
            strEmail = "" & rRecord("Email")
            strUsername = "" & rRecord("Username")
            strPhone = "" & rRecord("Phone")
            strDivision = "" & rRecord("Division")
            strDepartment = "" & rRecord("Department")
            strLocation = "" & rRecord("Location")
            strComputer = "" & rRecord("Computer")

            ' Same handling as CompanyID and ContactID, applied to the Req columns.
            If Not IsDBNull(rRecord("ReqCompanyID")) Then
                intReqCompanyID = CInt(rRecord("ReqCompanyID"))
            Else
                intReqCompanyID = 0
            End If
            If Not IsDBNull(rRecord("ReqContactID")) Then
                intReqContactID = CInt(rRecord("ReqContactID"))
            Else
                intReqContactID = 0
            End If
            ' The Req strings are read directly from the template row, like the contact strings
            ' above.
            strReqCompanyName = "" & rRecord("ReqCompanyName")
            strReqFirstName = "" & rRecord("ReqFirstName")
            strReqLastName = "" & rRecord("ReqLastName")
            strReqEmail = "" & rRecord("ReqEmail")
            strReqUsername = "" & rRecord("ReqUsername")
            strReqPhone = "" & rRecord("ReqPhone")
            strReqDivision = "" & rRecord("ReqDivision")
            strReqDepartment = "" & rRecord("ReqDepartment")
            strReqLocation = "" & rRecord("ReqLocation")
            strReqComputer = "" & rRecord("ReqComputer")
        End If

        'make sure to close connections
        rRecord.Close()
        ' Reached whether or not Read found a row, so the connection SqlHelper opened for this
        ' query is always released before the result is returned.
        rRecord = Nothing


        ' return result
        GetCallTemplateDetails = blnResult
    End Function

End Class
