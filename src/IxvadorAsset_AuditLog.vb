' Writes and reads rows of the asset audit log table. Update_AuditLog inserts one entry keyed by a
' number it gets from ZenleVioSystemTools and returns that number. Get_AuditLogDetails later takes
' that key and loads the entry into the private fields behind the properties, joined with its
' action name and the logging user's name. ConnectionString must be set before either method, and
' Region before reading, because Region picks the date display format.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.ApplicationBlocks.Data

Public Class IxvadorAsset_AuditLog

    Private _strConnectionString As String
    Private _intRegionID As Integer
    Private _intLoggedByID As Integer
    Private _strLoggedByFirstName As String
    Private _strLoggedByLastName As String
    Private _intSiteID As Integer
    Private _intAssetID As Integer
    Private _intActionID As Integer
    Private _strActionName As String
    ''' <summary>
    ''' Holds ActionDate already formatted for display by DateFormat rather than a raw date; it is
    ''' assigned only when the stored date is not NULL.
    ''' </summary>
    Private _strActionDate As String
    Private _strDescription As String

    Public Property ConnectionString() As String
        Get
            ConnectionString = _strConnectionString
        End Get
        Set(Value As String)
            _strConnectionString = Value
        End Set
    End Property

    Public Property LoggedByID() As Integer
        Get
            LoggedByID = _intLoggedByID
        End Get
        Set(Value As Integer)
            _intLoggedByID = Value
        End Set
    End Property

    Public Property Region() As Integer
        Get
            Region = _intRegionID
        End Get
        Set(Value As Integer)
            _intRegionID = Value
        End Set
    End Property

    Public Property LoggedByFirstName() As String
        Get
            LoggedByFirstName = _strLoggedByFirstName
        End Get
        Set(Value As String)
            _strLoggedByFirstName = Value
        End Set
    End Property

    Public Property LoggedByLastName() As String
        Get
            LoggedByLastName = _strLoggedByLastName
        End Get
        Set(Value As String)
            _strLoggedByLastName = Value
        End Set
    End Property

    Public Property SiteID() As Integer
        Get
            SiteID = _intSiteID
        End Get
        Set(Value As Integer)
            _intSiteID = Value
        End Set
    End Property

    Public Property AssetID() As Integer
        Get
            AssetID = _intAssetID
        End Get
        Set(Value As Integer)
            _intAssetID = Value
        End Set
    End Property

    Public Property ActionID() As Integer
        Get
            ActionID = _intActionID
        End Get
        Set(Value As Integer)
            _intActionID = Value
        End Set
    End Property

    Public Property ActionName() As String
        Get
            ActionName = _strActionName
        End Get
        Set(Value As String)
            _strActionName = Value
        End Set
    End Property


    Public Property ActionDate() As String
        Get
            ActionDate = _strActionDate
        End Get
        Set(Value As String)
            _strActionDate = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Description = _strDescription
        End Get
        Set(Value As String)
            _strDescription = Value
        End Set
    End Property

    ''' <summary>
    ''' Inserts a new audit entry from the arguments, not from the object's fields, and leaves the
    ''' properties unchanged. It returns the AssetActionCount it wrote, so callers can pass it
    ''' straight to Get_AuditLogDetails.
    ''' </summary>
    Function Update_AuditLog(ByVal intAssetID As Integer, ByVal intSiteID As Integer, ByVal intActionID As Integer, ByVal intLoggedByID As Integer, ByVal strActionDesc As String) As Integer

        Dim intAssetActionCount As Integer
        Dim intSiteCode As Integer
        Dim intReplicate As Integer
        Dim strInsertFields As String
        Dim strQuery1 As String
        Dim strQuery2 As String
        Dim objVAM As ZenleVioSystemTools

        objVAM = New ZenleVioSystemTools
        objVAM.ConnectionString = _strConnectionString
        ' The key for the new row comes from this call rather than from the database during the
        ' insert, so the same value can be both written and returned.
        intAssetActionCount = objVAM.Get_NewIxvadorAssetActionCount()

        ' SysReplication gets a one-bit mask for the site: SiteID 3 gives 2^3 = 8, and SiteID 0
        ' gives 1. The ^ operator yields a Double, and CInt throws OverflowException from SiteID
        ' 31 upward, where the power exceeds Integer.MaxValue.
        intSiteCode = CInt(2 ^ intSiteID)

        strInsertFields = "(AssetActionCount, AssetID, SiteID, ActionID, ActionDate, LoggedByID, Description, SysReplication)"
        ' ActionDate is this machine's local time, written as a quoted literal in the sortable
        ' "s" format, which is the same in every culture. The description alone is sent as a
        ' parameter.
        strQuery1 = "(" & intAssetActionCount.ToString() & ", " & intAssetID.ToString() _
                    & ", " & intSiteID.ToString() & ", " & intActionID.ToString() _
                    & ", '" & Format(Now(), "s") & "', " _
                    & intLoggedByID.ToString() & ", @Description" _
                    & ", " & intSiteCode.ToString() & ")"
        strQuery2 = "INSERT INTO tbl_IxvadorAssetAuditLog " & _
                    strInsertFields & " VALUES " & strQuery1


        ' If(strActionDesc, "") sends an empty string when the description is Nothing.
        intReplicate = SqlHelper.ExecuteNonQuery(_strConnectionString, Data.CommandType.Text, strQuery2, _
                    New SqlParameter("@Description", If(strActionDesc, "")))

        Update_AuditLog = intAssetActionCount

    End Function

    ''' <summary>
    ''' Loads the entry whose AssetActionCount matches into the fields and returns True; with no
    ''' match it returns False and leaves every field as it was. Set Region first, because the
    ''' DateFormat created here copies it before formatting.
    ''' </summary>
    Public Function Get_AuditLogDetails(ByVal intAssetActionCount As Integer) As Boolean

        Dim blnFlag As Boolean = False
        Dim objRs As SqlDataReader
        Dim strQuery1 As String
        Dim objFormat As DateFormat

        objFormat = New DateFormat
        objFormat.Region = _intRegionID

        strQuery1 = "SELECT dbo.tbl_IxvadorAssetAuditLog.AssetID, " & _
                    "dbo.tbl_IxvadorAssetAuditLog.SiteID, " & _
                    "dbo.tbl_IxvadorAssetAuditLog.ActionID, " & _
                    "dbo.tbl_IxvadorAssetAuditLog.ActionDate, " & _
                    "dbo.tbl_IxvadorAssetAuditLog.LoggedByID, " & _
                    "dbo.tbl_IxvadorAssetAuditLog.Description, " & _
                    "dbo.tbl_Users.FirstName, dbo.tbl_Users.LastName, " & _
                    "dbo.tbl_IxvadorAssetActions.ActionName " & _
                    "FROM dbo.tbl_IxvadorAssetAuditLog LEFT OUTER JOIN " & _
                    "dbo.tbl_IxvadorAssetActions ON " & _
                    "dbo.tbl_IxvadorAssetAuditLog.ActionID = dbo.tbl_IxvadorAssetActions.ActionID " & _
                    "LEFT OUTER JOIN dbo.tbl_Users ON " & _
                    "dbo.tbl_IxvadorAssetAuditLog.LoggedByID = dbo.tbl_Users.UserID " & _
                    "WHERE AssetActionCount = " & intAssetActionCount.ToString()

        objRs = SqlHelper.ExecuteReader(_strConnectionString, Data.CommandType.Text, strQuery1)

        ' Only the first row is read, so any further rows with the same AssetActionCount are
        ' ignored.
        If objRs.Read() Then
            blnFlag = True
            ' AssetID, ActionID and LoggedByID must not be NULL, since CInt on DBNull throws
            ' InvalidCastException; SiteID alone falls back to 0.
            _intAssetID = CInt(objRs.Item("AssetID"))

            If IsDBNull(objRs.Item("SiteID")) = False Then
                _intSiteID = CInt(objRs.Item("SiteID"))
            Else
                _intSiteID = 0
            End If
            _intActionID = CInt(objRs.Item("ActionID"))
            ' A NULL ActionDate leaves _strActionDate holding whatever it had before, possibly a
            ' value from an earlier call on this instance.
            If IsDBNull(objRs.Item("ActionDate")) = False Then
                _strActionDate = objFormat.DisplayFormat(CDate(objRs.Item("ActionDate")))
            End If
            _intLoggedByID = CInt(objRs.Item("LoggedByID"))
            ' These columns come back NULL when no tbl_Users row matches LoggedByID, and
            ' ActionName when no action matches ActionID. The "" prefix turns them into empty
            ' strings.
            _strLoggedByFirstName = "" & objRs.Item("FirstName")
            _strLoggedByLastName = "" & objRs.Item("LastName")
            _strActionName = "" & objRs.Item("ActionName")
            _strDescription = "" & objRs.Item("Description")
        End If
        objRs.Close()
        objRs = Nothing

        Return blnFlag

    End Function

End Class
