Option Strict Off
Option Explicit On 

Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports ZenleVio.IxvadorDev

''' <summary>
''' Synchronises PCs found by SMS into tbl_IxvadorAssets. A DTS package first copies SMS data into
''' TMP tables. PCs are matched on SMSID, then on serial number, and added, relinked, checked or
''' moved to type 27. A second DTS package then commits. Exception codes used: 1 new PC, 2 serial
''' match without an SMSID, 3 PC gone, 4 IP address missing, 5 memory changed.
''' </summary>
Public Class ManageSMSPCData

    Private blnCriticalError As Boolean
    Private blnDisableExceptionLogging As Boolean
    ''' <summary>
    ''' Either flag makes SynchronisePCs call CheckAssignedTo for existing and relinked PCs.
    ''' ForceAssignedToUpdate also bypasses the sync-state and last-user match.
    ''' </summary>
    Private blnAssignedToUpdateRule As Boolean
    Private blnForceAssignedToUpdate As Boolean

    Private intErrorCode As Integer
    Private strErrorMessage As String
    Private strDebugLogFileName As String

    Private strIxvadorAssetsConnectionString As String
    ''' <summary>
    ''' Only InitialPCImportFromSMS uses this connection. Every other query reads the copied tables
    ''' through the Ixvador Assets connection.
    ''' </summary>
    Private strSMSConnectionString As String

    Private strDTSServer As String
    Private strDTSUsername As String
    Private strDTSPassword As String
    ''' <summary>
    ''' Stamped on new assets and passed to assigned-to updates and call links. intRegionID is only
    ''' handed to the tools object when calls are logged.
    ''' </summary>
    Private intSiteID As Integer
    Private intRegionID As Integer

    Public strUsername As String
    Public strPassword As String
    Public strDomain As String
    Public strURL As String
    Public strProxyURL As String
    Public strProxyPort As String
    Public strProxyUsername As String
    Public strProxyPassword As String
    Public strProxyDomain As String
    Public strEmployeeDataURL As String
    Public intTimeout As Integer

#Region "Properties"

    Public Property CriticalError() As Boolean
        Get
            Return blnCriticalError
        End Get
        Set(ByVal value As Boolean)
            blnCriticalError = value
        End Set
    End Property

    Public Property DisableExceptionLogging() As Boolean
        Get
            Return blnDisableExceptionLogging
        End Get
        Set(ByVal value As Boolean)
            blnDisableExceptionLogging = value
        End Set
    End Property

    Public Property AssignedToUpdateRule() As Boolean
        Get
            Return blnAssignedToUpdateRule
        End Get
        Set(ByVal value As Boolean)
            blnAssignedToUpdateRule = value
        End Set
    End Property

    Public Property ForceAssignedToUpdate() As Boolean
        Get
            Return blnForceAssignedToUpdate
        End Get
        Set(ByVal value As Boolean)
            blnForceAssignedToUpdate = value
        End Set
    End Property

    Public Property ErrorCode() As Integer
        Get
            Return intErrorCode
        End Get
        Set(ByVal value As Integer)
            intErrorCode = value
        End Set
    End Property

    Public Property ErrorMessage() As String
        Get
            Return strErrorMessage
        End Get
        Set(ByVal value As String)
            strErrorMessage = value
        End Set
    End Property

    Public Property IxvadorAssetsConnectionString() As String
        Get
            Return strIxvadorAssetsConnectionString
        End Get
        Set(ByVal value As String)
            strIxvadorAssetsConnectionString = value
        End Set
    End Property

    Public Property SMSConnectionString() As String
        Get
            Return strSMSConnectionString
        End Get
        Set(ByVal value As String)
            strSMSConnectionString = value
        End Set
    End Property

    Public Property DebugLogFileName() As String
        Get
            Return strDebugLogFileName
        End Get
        Set(ByVal value As String)
            strDebugLogFileName = value
        End Set
    End Property

    Public Property DTSServer() As String
        Get
            Return strDTSServer
        End Get
        Set(ByVal value As String)
            strDTSServer = value
        End Set
    End Property

    Public Property DTSUsername() As String
        Get
            Return strDTSUsername
        End Get
        Set(ByVal value As String)
            strDTSUsername = value
        End Set
    End Property

    Public Property DTSPassword() As String
        Get
            Return strDTSPassword
        End Get
        Set(ByVal value As String)
            strDTSPassword = value
        End Set
    End Property

    Public Property SiteID() As Integer
        Get
            Return intSiteID
        End Get
        Set(ByVal value As Integer)
            intSiteID = value
        End Set
    End Property

    Public Property RegionID() As Integer
        Get
            Return intRegionID
        End Get
        Set(ByVal value As Integer)
            intRegionID = value
        End Set
    End Property

    Public Property Username() As String
        Get
            Return strUsername
        End Get
        Set(ByVal value As String)
            strUsername = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return strPassword
        End Get
        Set(ByVal value As String)
            strPassword = value
        End Set
    End Property

    Public Property Domain() As String
        Get
            Return strDomain
        End Get
        Set(ByVal value As String)
            strDomain = value
        End Set
    End Property

    Public Property URL() As String
        Get
            Return strURL
        End Get
        Set(ByVal value As String)
            strURL = value
        End Set
    End Property

    Public Property EmployeeDataURL() As String
        Get
            Return strEmployeeDataURL
        End Get
        Set(ByVal value As String)
            strEmployeeDataURL = value
        End Set
    End Property

    Public Property ProxyURL() As String
        Get
            Return strProxyURL
        End Get
        Set(ByVal value As String)
            strProxyURL = value
        End Set
    End Property

    Public Property ProxyPort() As String
        Get
            Return strProxyPort
        End Get
        Set(ByVal value As String)
            strProxyPort = value
        End Set
    End Property

    Public Property ProxyUsername() As String
        Get
            Return strProxyUsername
        End Get
        Set(ByVal value As String)
            strProxyUsername = value
        End Set
    End Property

    Public Property ProxyPassword() As String
        Get
            Return strProxyPassword
        End Get
        Set(ByVal value As String)
            strProxyPassword = value
        End Set
    End Property

    Public Property ProxyDomain() As String
        Get
            Return strProxyDomain
        End Get
        Set(ByVal value As String)
            strProxyDomain = value
        End Set
    End Property

    Public Property Timeout() As Integer
        Get
            Return intTimeout
        End Get
        Set(ByVal value As Integer)
            intTimeout = value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Reads SMS directly through strSMSConnectionString rather than the TMP tables. It adds only
    ''' PCs with no type-24 asset holding that SMSID. No serial-number match is tried here, no
    ''' exceptions are logged, and the return is always True.
    ''' </summary>
    Public Function InitialPCImportFromSMS() As Boolean

        Dim i As Integer
        Dim objTmpDataSet As New DataSet
        Dim intSMSID As Integer
        Dim intAssetID As Integer
        Dim strSQL As String
        Dim objZenleVioSystemTools As New ZenleVioSystemTools

        objZenleVioSystemTools.ConnectionString = strIxvadorAssetsConnectionString

        Dim strAssetDisplayID As String
        Dim strAssetManufacturer As String
        Dim strModel As String
        Dim strSerialNumber As String
        Dim strLastLoggedOnUsername As String

        'Get the basic PC details, then create them inside Ixvador Assets, if they do not already exist.
        strSQL = "SELECT Distinct MachineID, Name0, Model0, Manufacturer00, UserName0, (Select SerialNumber00 From System_Enclosure_DATA Where Tag00 = 'System Enclosure 0' AND MachineID = Computer_System_Data.MachineID) AS SerialNumber00 FROM Computer_System_Data ORDER BY MachineID"
        ' Rows with a null MachineID are skipped below. The same single-enclosure-row assumption
        ' applies as in SynchronisePCs.
        objTmpDataSet = SqlHelper.ExecuteDataset(strSMSConnectionString, CommandType.Text, strSQL)

        For i = 0 To objTmpDataSet.Tables(0).Rows.Count - 1
            If Not IsDBNull(objTmpDataSet.Tables(0).Rows(i).Item("MachineID")) Then
                intSMSID = CInt(objTmpDataSet.Tables(0).Rows(i).Item("MachineID"))

                'Get the PC system name for display purposes
                If Not IsDBNull(objTmpDataSet.Tables(0).Rows(i).Item("Name0")) Then
                    strAssetDisplayID = CStr(objTmpDataSet.Tables(0).Rows(i).Item("Name0"))
                Else
                    strAssetDisplayID = ""
                End If

                'Get the PC model
                If Not IsDBNull(objTmpDataSet.Tables(0).Rows(i).Item("Model0")) Then
                    strModel = CStr(objTmpDataSet.Tables(0).Rows(i).Item("Model0"))
                Else
                    strModel = ""
                End If

                'Get the PC manufacturer
                If Not IsDBNull(objTmpDataSet.Tables(0).Rows(i).Item("Manufacturer00")) Then
                    strAssetManufacturer = CStr(objTmpDataSet.Tables(0).Rows(i).Item("Manufacturer00"))
                Else
                    strAssetManufacturer = ""
                End If

                'Get the PC serial number
                If Not IsDBNull(objTmpDataSet.Tables(0).Rows(i).Item("SerialNumber00")) Then
                    strSerialNumber = CStr(objTmpDataSet.Tables(0).Rows(i).Item("SerialNumber00"))
                Else
                    strSerialNumber = ""
                End If

                'Get the PC last logged on user
                If Not IsDBNull(objTmpDataSet.Tables(0).Rows(i).Item("UserName0")) Then
                    strLastLoggedOnUsername = CStr(objTmpDataSet.Tables(0).Rows(i).Item("UserName0"))
                Else
                    strLastLoggedOnUsername = ""
                End If

                'Determine if the PC already exists inside Ixvador Assets, based on the SMS ID.
                If ExistsInIxvadorAssetsBySMSID(intSMSID) = -99 Then
                    intAssetID = AddSMSPCToIxvadorAssets(intSMSID, strAssetDisplayID, strSerialNumber, strModel, strAssetManufacturer, strLastLoggedOnUsername)
                End If

            End If
        Next i

        objTmpDataSet.Dispose()
        objTmpDataSet = Nothing
        objZenleVioSystemTools = Nothing

        'All done 
        Return True

    End Function

    ''' <summary>
    ''' Returns -99 when no type-24 asset has this SMSID or its AssetID is null. With several
    ''' matches the first row read wins.
    ''' </summary>
    Public Function ExistsInIxvadorAssetsBySMSID(ByVal intSMSID As Integer) As Integer

        Dim intAssetID As Integer = -99
        Dim objDRead As SqlDataReader
        Dim strSQL As String

        strSQL = "SELECT AssetID FROM tbl_IxvadorAssets WHERE SMSID = " & intSMSID.ToString & " AND AssetTypeID = 24"
        objDRead = SqlHelper.ExecuteReader(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)
        If objDRead.Read Then
            If Not IsDBNull(objDRead.Item("AssetID")) Then intAssetID = CInt(objDRead.Item("AssetID")) Else intAssetID = -99
        End If
        objDRead.Close()

        objDRead = Nothing

        Return intAssetID

    End Function

    ''' <summary>
    ''' Matches any asset type. Nothing is sent as an empty string. Returns -99 when there is no
    ''' match.
    ''' </summary>
    Public Function ExistsInIxvadorAssetsBySerialNumber(ByVal strSerialNumber As String) As Integer

        Dim intAssetID As Integer = -99
        Dim objDRead As SqlDataReader
        Dim strSQL As String

        strSQL = "SELECT AssetID FROM tbl_IxvadorAssets WHERE SerialNumber = @SerialNumber"
        objDRead = SqlHelper.ExecuteReader(strIxvadorAssetsConnectionString, CommandType.Text, strSQL, New SqlParameter("@SerialNumber", IIf(strSerialNumber Is Nothing, "", strSerialNumber)))
        If objDRead.Read Then
            If Not IsDBNull(objDRead.Item("AssetID")) Then intAssetID = CInt(objDRead.Item("AssetID")) Else intAssetID = -99
        End If
        objDRead.Close()

        objDRead = Nothing

        Return intAssetID

    End Function

    ''' <summary>
    ''' Returns 0 only if neither the lookup nor the insert yields a row, so callers treat 0 as
    ''' having no manufacturer. An empty name is stored and matched like any other.
    ''' </summary>
    Public Function GetAssetManufacturerID(ByVal strAssetManufacturer As String) As Integer

        'Checks to see if the PC manufacturer already exists in Ixvador Assets database. If it does it's ID is returned,
        'if not, it's inserted into the database and the ID generated is returned.

        Dim intAssetManufacturerID As Integer = 0
        Dim objDRead As SqlDataReader
        Dim strSQL As String

        strSQL = "SELECT AssetManufacturerID FROM tbl_IxvadorAssetManufacturer WHERE AssetManufacturer = '" & Replace(strAssetManufacturer, "'", "''") & "'"
        objDRead = SqlHelper.ExecuteReader(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)
        If objDRead.Read Then
            intAssetManufacturerID = CInt(objDRead.Item("AssetManufacturerID"))
        End If
        objDRead.Close()

        If intAssetManufacturerID = 0 Then
            'Does not exist in Ixvador Assets, so insert it and get the newly generated ID.
            strSQL = "INSERT INTO tbl_IxvadorAssetManufacturer (AssetManufacturer) VALUES ('" & Replace(strAssetManufacturer, "'", "''") & "'); SELECT AssetManufacturerID FROM tbl_IxvadorAssetManufacturer WHERE (AssetManufacturerID = @@IDENTITY)"
            ' The INSERT and SELECT run as one batch, so @@IDENTITY is read on the same connection
            ' as the insert.
            objDRead = SqlHelper.ExecuteReader(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)
            If objDRead.Read Then
                intAssetManufacturerID = CInt(objDRead.Item("AssetManufacturerID"))
            End If
            objDRead.Close()
        End If

        objDRead = Nothing

        Return intAssetManufacturerID

    End Function

    ''' <summary>
    ''' Order matters. The copy package must succeed before any comparison, the first pass adds and
    ''' relinks, the reloaded list drives the vanished-PC pass, and the commit package runs last.
    ''' Returns True when both packages succeed, and False when either fails.
    ''' </summary>
    Public Function SynchronisePCs() As Boolean

        Dim blnErrorOccurred As Boolean = False

        Logging.CreateLogFile(strDebugLogFileName)
        Logging.WriteToLogFile(strDebugLogFileName, Now & ">> PC Synchronisation Starting")

        Dim i As Integer
        Dim intMachineID As Integer
        Dim intAssetID As Integer
        Dim intTemplateID As Integer
        Dim intPCNetMemory As Integer
        Dim intPCVAMemory As Integer
        Dim intException As Integer
        Dim strSQL As String
        Dim strDTSErrorMessage As String
        Dim objZenleVioSystemTools As New ZenleVioSystemTools

        'Use DTS packages to copy the PC data from SMS -> Ixvador Assets ready to process the Add/Update/Remove of PCs from Ixvador Assets.
        'The DTS Server pack downloads the relevant data from SMS -> a new Temp table within Ixvador Assets
        'The Temp tables are then compared with the actual data we have within Ixvador Assets
        If objZenleVioSystemTools.ExecuteDTSPackage("PC_Data_SMS_To_IxvadorAssets", strDTSServer, strDTSUsername, strDTSPassword, DTSExecutionMode.Server) = False Then
            'DTS Package has failed
            strDTSErrorMessage = objZenleVioSystemTools.DTSErrorMessage
            ' Exit Function returns False, the Boolean default, before any asset row is changed,
            ' and the commit package is not run.
            Logging.WriteToLogFile(strDebugLogFileName, Now & ">> DTS Package Failed: PC_Data_SMS_To_IxvadorAssets" & strDTSErrorMessage)
            Exit Function
        End If

        'These variables are used to temporarily hold data until the main import process later on in this function.
        Dim strSerialNumber As String
        Dim strAssetDisplayID As String
        Dim strManufacturer As String
        Dim strModel As String
        Dim strLastLoggedOnUsername As String
        Dim strIPAddress As String

        'Declare DataTables etc.
        Dim objExceptions As DataSet
        ' Loaded once per run, so template changes made during the run are not seen.
        objExceptions = New DataSet

        'Gets all of the possible exceptions.
        strSQL = "SELECT AssetExceptionID, AssetException, AssetExceptionDescription, TemplateID, Status FROM tbl_IxvadorAsset_Exceptions ORDER BY AssetExceptionID"
        objExceptions = SqlHelper.ExecuteDataset(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)

        'Gets a full list of PCs from the Temp table which are currently in SMS.
        Dim objComputers As New DataSet
        ' Reads the TMP tables the copy package just filled, through the Ixvador Assets
        ' connection. DISTINCT covers every column, so a MachineID whose other columns differ can
        ' appear on more than one row. The serial subquery assumes at most one 'System Enclosure
        ' 0' row per MachineID, since SQL Server raises an error when a scalar subquery returns
        ' more.
        strSQL = "SELECT Distinct MachineID, Name0, Model0, Manufacturer00, UserName0, (Select SerialNumber00 From System_Enclosure_TMP Where Tag00 = 'System Enclosure 0' AND MachineID = Computer_System_TMP.MachineID) AS SerialNumber00 FROM Computer_System_TMP ORDER BY MachineID"
        objComputers = SqlHelper.ExecuteDataset(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)

        'Gets a full list of SMS PCs that exist inside Ixvador Assets
        Dim objIxvadorAssets As New DataSet
        ' Types 21, 23 and 24 count as SMS PCs here. New and relinked PCs are always given type
        ' 24.
        strSQL = "SELECT AssetID, SMSID, SerialNumber FROM tbl_IxvadorAssets WHERE AssetTypeID IN (21, 23, 24) ORDER BY SMSID"
        objIxvadorAssets = SqlHelper.ExecuteDataset(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)

        'First identify new PCs to add and also locate PCs which need to be updated/synchronised with SMS.
        'Each PC will be matched on it's SMS MachineID.

        Dim blnPCAlreadyExists As Boolean
        Dim strFilter As String
        Dim objDataRows() As DataRow
        Dim objDataRow As DataRow
        Dim blnIsNewPC As Boolean
        Dim objIxvadorAssetDetails As IxvadorAssetDetails
        Dim intCurIxvadorAssetsSMSID As Integer
        Dim objSMSIPAddresses As DataSet
        Dim objIxvadorAssetsIPAddresses As DataSet
        Dim datarowsObj() As DataRow

        For i = 0 To objComputers.Tables(0).Rows.Count - 1
            ' Both are reset for each PC, so a code from the previous PC is never logged against
            ' this one.
            intException = 0 : blnPCAlreadyExists = False

            If Not IsDBNull(objComputers.Tables(0).Rows(i).Item("MachineID")) Then
                intMachineID = CInt(objComputers.Tables(0).Rows(i).Item("MachineID"))      'Get the SMS Unique MachineID

                'Get the PC system name for display purposes
                If Not IsDBNull(objComputers.Tables(0).Rows(i).Item("Name0")) Then
                    strAssetDisplayID = CStr(objComputers.Tables(0).Rows(i).Item("Name0"))
                Else
                    strAssetDisplayID = ""
                End If

                'Get the PC model
                If Not IsDBNull(objComputers.Tables(0).Rows(i).Item("Model0")) Then
                    strModel = CStr(objComputers.Tables(0).Rows(i).Item("Model0"))
                Else
                    strModel = ""
                End If

                'Get the PC manufacturer
                If Not IsDBNull(objComputers.Tables(0).Rows(i).Item("Manufacturer00")) Then
                    strManufacturer = CStr(objComputers.Tables(0).Rows(i).Item("Manufacturer00"))
                Else
                    strManufacturer = ""
                End If

                'Get the PC serial number
                If Not IsDBNull(objComputers.Tables(0).Rows(i).Item("SerialNumber00")) Then
                    strSerialNumber = CStr(objComputers.Tables(0).Rows(i).Item("SerialNumber00"))
                Else
                    strSerialNumber = ""
                End If

                'Get the PC last logged on user (need to remove the domain from this)
                If Not IsDBNull(objComputers.Tables(0).Rows(i).Item("UserName0")) Then
                    strLastLoggedOnUsername = CStr(objComputers.Tables(0).Rows(i).Item("UserName0"))
                Else
                    strLastLoggedOnUsername = ""
                End If

                ' Keeps only the text after the first backslash. For "DOM\abc", InStr gives 4 and
                ' Len gives 7, so Mid(s, 5, 3) returns "abc". Stored last users are domain-free,
                ' and CheckAssignedTo depends on that.
                If strLastLoggedOnUsername <> "" AndAlso strLastLoggedOnUsername.IndexOf("\") <> -1 Then
                    'Remove the Domain part from the user account.
                    strLastLoggedOnUsername = Mid(strLastLoggedOnUsername, InStr(strLastLoggedOnUsername, "\") + 1, Len(strLastLoggedOnUsername) - InStr(strLastLoggedOnUsername, "\"))
                End If

                'Determine if the PC already exists inside Ixvador Assets, based on the Unique SMS ID.
                blnPCAlreadyExists = False
                ' The in-memory asset list is not refreshed inside this loop. Assets added earlier
                ' in the loop are not found by this filter.
                strFilter = "SMSID = " & intMachineID.ToString
                objDataRows = objIxvadorAssets.Tables(0).Select(strFilter)
                ' Under Option Strict Off a nonzero Length converts to True. Only the first
                ' matching row is used.
                If objDataRows.Length Then             'PC Already exists in Ixvador Assets, so lets get it's Ixvador Assets Asset ID.
                    blnPCAlreadyExists = True
                    objDataRow = CType(objDataRows.GetValue(0), DataRow)
                    ' Column 0 is AssetID, so this depends on the column order of the SELECT
                    ' above.
                    If Not IsDBNull(objDataRow(0)) Then
                        intAssetID = CInt(objDataRow(0))
                    Else
                        intAssetID = 0
                    End If
                End If
                objDataRow = Nothing
                objDataRows = Nothing

                If blnPCAlreadyExists = False Then    'PC Does Not Exist based on it's Unique SMS ID, but it could just be exist under a different ID based on the Serial Number.
                    '------------------------Check that the serial number has not just changed within SMS (cloned PC issue) START----------------------------

                    'PC Does Not Exist based on it's Unique SMS ID, so check for exising PC with the same serial number
                    'The reason for this is if an existing PC is re-imaged, a new Unique SMS ID will be assigned 
                    'to the device following the next network agent scan!! This is a horrible thing to happen, since all of our current scripts will need to be re-run again to specifically tell this
                    'PC it is still the same device.
                    'If we locate an existing PC with the same serial number then we will simply change it's unique SMS ID and thus avoid disabling the existing PC and adding another one.

                    blnIsNewPC = True

                    'The only way to be 100% certain this is the same PC is to ensure that the serial numbers match.
                    If strSerialNumber <> "" Then
                        ' The serial lookup ignores asset type, so an asset already moved to type
                        ' 27 is found here and set back to type 24 below. An empty serial is never
                        ' looked up, so such a PC is always added as new. blnIsNewPC
                        ' stays True when no asset has this serial, or when the SMS PC of the
                        ' asset that has it is still in SMS (two PCs share the serial), and
                        ' becomes False otherwise.
                        intAssetID = ExistsInIxvadorAssetsBySerialNumber(strSerialNumber)
                        objDataRows = objIxvadorAssets.Tables(0).Select("AssetID = " & intAssetID.ToString & " AND SMSID > 0")
                        If intAssetID <> -99 AndAlso (objDataRows.Length = 0 OrElse objComputers.Tables(0).Select("MachineID = " & objDataRows(0)("SMSID").ToString).Length = 0) Then
                            'An itinerant PC has been re-imaged and thus given a new Unique SMS ID.
                            blnIsNewPC = False
                        End If
                    End If

                    'There is no match on the serial number within Ixvador Assets, so this is a new PC which has been discovered - insert this into Ixvador Assets.
                    If blnIsNewPC = True Then
                        intException = 1
                        intAssetID = AddSMSPCToIxvadorAssets(intMachineID, strAssetDisplayID, strSerialNumber, strModel, strManufacturer, strLastLoggedOnUsername)
                    Else                    'The serial numbers match, so we simply update the SMSID of the existing PC and also update everything else.
                        ' Reached when a different asset already holds this serial number. Code 2
                        ' is cleared below when that asset had an SMSID. CheckAssignedTo runs
                        ' before the asset details are loaded, so the later SetAssetDetails starts
                        ' from values read after any assigned-to update.
                        intException = 2
                        'Updates the assigned to details if it does not match the last logged on user.
                        If blnAssignedToUpdateRule = True Or blnForceAssignedToUpdate = True Then CheckAssignedTo(intAssetID, intSiteID, strLastLoggedOnUsername)

                        'Need to get the current SMSID so that it can be audit logged in the Ixvador Assets database.
                        objIxvadorAssetDetails = New IxvadorAssetDetails
                        objIxvadorAssetDetails.ConnectionString = strIxvadorAssetsConnectionString
                        objIxvadorAssetDetails.AssetID = intAssetID
                        objIxvadorAssetDetails.GetAssetDetails()
                        intCurIxvadorAssetsSMSID = objIxvadorAssetDetails.SMSID         'Current SMS ID within Ixvador Assets which needs to be set to our new SMS ID.

                        ' A positive stored SMSID means this is the same PC under a new ID. The IP
                        ' and memory checks below then compare the DATA tables under the old ID
                        ' with the TMP tables under the new one. With no stored SMSID, exception 2
                        ' is kept and those checks are skipped.
                        If intCurIxvadorAssetsSMSID > 0 Then
                            blnPCAlreadyExists = True                   'The PC exists, the SMS ID has just changed.
                            Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Asset # " & intAssetID.ToString & " - Unique SMSID has changed from: " & intCurIxvadorAssetsSMSID.ToString & " to " & intMachineID.ToString)
                            ' The IDs can be equal when the serial match found an asset outside
                            ' types 21, 23 and 24 that already carries this SMSID. The log line
                            ' above is written in that case too.
                            If intCurIxvadorAssetsSMSID <> intMachineID Then
                                'Correct the Software Inventory SMS ID so that the software associated with this PC is still kept together
                                CorrectSoftwareInventorySMSID(intCurIxvadorAssetsSMSID, intMachineID)
                            End If
                            intException = 0
                        End If

                        ' Overwrites name, serial, model and manufacturer with the SMS values and
                        ' resets type and status, whatever they were before. SetSMSID runs after
                        ' SetAssetDetails.
                        With objIxvadorAssetDetails
                            .AssetDisplayID = strAssetDisplayID
                            .SerialNumber = strSerialNumber
                            .Model = strModel
                            .AssetManufacturerID = GetAssetManufacturerID(strManufacturer)
                            .AssetTypeID = 24
                            .AssetStatusID = 1          'Ready for assignment
                            .SetAssetDetails()
                            .SetSMSID(intMachineID)
                        End With

                        objIxvadorAssetDetails = Nothing

                    End If
                    'Get the template ID and see if we need to log an exception due to an error in SMS

                    If intException <> 0 Then
                        ' Exception 1 or 2 only. A template ID of 0 means no template or a
                        ' disabled one, and then no call is logged.
                        intTemplateID = GetTemplateByException(intException, objExceptions)
                        If intTemplateID <> 0 And Me.DisableExceptionLogging = False Then LogException(intAssetID, intTemplateID, "")
                    End If
                Else        'The PC already exists within Ixvador Assets - lets update it.
                    blnPCAlreadyExists = True
                    ' Without a change of ID, both snapshots are read under the same MachineID.
                    intCurIxvadorAssetsSMSID = intMachineID   'Both SMS and the record inside Ixvador Assets use the same ID.
                    'Updates the assigned to details if it does not match the last logged on user.
                    If blnAssignedToUpdateRule = True Or blnForceAssignedToUpdate = True Then CheckAssignedTo(intAssetID, intSiteID, strLastLoggedOnUsername)
                End If

                ' Only addresses present in the existing snapshot and absent from the temp
                ' snapshot raise exception 4. New addresses never do, and an empty existing
                ' snapshot raises nothing.
                If blnPCAlreadyExists = True Then             'We now have an Asset ID for an existing PC, proceed as planned.

                    objSMSIPAddresses = New DataSet            'Existing SMS snapshot - IP Addresses
                    objIxvadorAssetsIPAddresses = New DataSet    'SMS temp snapshot - IP Addresses

                    'Get the IP addresses from the SMS temp snapshot data.
                    objIxvadorAssetsIPAddresses = GetIPBySMSID(intMachineID, 1)

                    'Get the IP addresses from the existing SMS snapshot data.
                    objSMSIPAddresses = GetIPBySMSID(intCurIxvadorAssetsSMSID, 2)

                    'Check the existing IP Addresses against the latest snapshot. 
                    'If any IP Address is no longer found then an exception is logged against the asset.
                    Dim k As Integer
                    ' The initializer runs on every pass of the outer loop, so the flag starts
                    ' True for each PC. One missing address or several gives a single exception 4.
                    Dim blnIPAddressFound As Boolean = True
                    For k = 0 To objSMSIPAddresses.Tables(0).Rows.Count - 1
                        If Not IsDBNull(objSMSIPAddresses.Tables(0).Rows(k).Item("IPAddress0")) Then
                            strIPAddress = CStr(objSMSIPAddresses.Tables(0).Rows(k).Item("IPAddress0"))          'Get the IP address
                        Else
                            strIPAddress = ""
                        End If

                        ' Empty or null addresses are skipped rather than compared.
                        If strIPAddress <> "" Then
                            strFilter = "IPAddress0 = '" & strIPAddress & "'"
                            datarowsObj = objIxvadorAssetsIPAddresses.Tables(0).Select(strFilter)
                            If datarowsObj.Length = 0 Then      'No match, so IP Address missing from the latest snapshot
                                blnIPAddressFound = False
                            End If
                            datarowsObj = Nothing
                        End If
                    Next
                    objSMSIPAddresses.Dispose() : objSMSIPAddresses = Nothing
                    objIxvadorAssetsIPAddresses.Dispose() : objIxvadorAssetsIPAddresses = Nothing

                    If blnIPAddressFound = False Then
                        intException = 4
                        intTemplateID = GetTemplateByException(intException, objExceptions)
                        If intTemplateID <> 0 And Me.DisableExceptionLogging = False Then LogException(intAssetID, intTemplateID, "")
                    End If


                    'Check to see if the Physical Memory has changed (TotalPhysicalMemory0), if so, inform the service desk, by logging the call against the PC.
                    intPCVAMemory = GetPhysicalMemoryBySMSID(intCurIxvadorAssetsSMSID, 2)
                    intPCNetMemory = GetPhysicalMemoryBySMSID(intMachineID, 1)

                    ' Only fires when the existing snapshot has a nonzero value. A PC with no
                    ' earlier memory row never logs. A PC missing from the temp snapshot reads 0
                    ' and does log. For example, 523764 becomes 1048576 and gives "Memory (KB)
                    ' changed from 523764 to 1048576".
                    If intPCNetMemory <> intPCVAMemory And intPCVAMemory <> 0 Then
                        intException = 5
                        intTemplateID = GetTemplateByException(intException, objExceptions)
                        If intTemplateID <> 0 And Me.DisableExceptionLogging = False Then LogException(intAssetID, intTemplateID, "Memory (KB) changed from " & intPCVAMemory.ToString & " to " & intPCNetMemory.ToString)
                    End If

                End If

            End If
        Next

        'Now identify any PCs in Ixvador Assets which no longer exist in SMS and change their assettype to Demo. We do NOT log a call against the asset since this has nothing to do with Desktop support!
        'This is regardless of whether or not an asset exists in a community which has Desktop support or not.

        'Re-populate the VA Assets Dataset so we can loop through it once again with the lastest data
        objIxvadorAssets.Tables.Clear()
        ' Reloaded after the first pass so that relinked assets carry their new SMSID and new
        ' assets are included. The list read before that pass still holds the old IDs and would
        ' mark re-imaged PCs as gone.
        strSQL = "SELECT AssetID, SMSID, SerialNumber FROM tbl_IxvadorAssets WHERE AssetTypeID IN (21, 23, 24) ORDER BY SMSID"
        objIxvadorAssets = SqlHelper.ExecuteDataset(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)

        For i = 0 To objIxvadorAssets.Tables(0).Rows.Count - 1
            intException = 0
            If Not IsDBNull(objIxvadorAssets.Tables(0).Rows(i).Item("SMSID")) Then
                intMachineID = CInt(objIxvadorAssets.Tables(0).Rows(i).Item("SMSID"))      'Get the SMS Unique MachineID
                If Not IsDBNull(objIxvadorAssets.Tables(0).Rows(i).Item("AssetID")) Then
                    intAssetID = CInt(objIxvadorAssets.Tables(0).Rows(i).Item("AssetID"))
                Else
                    intAssetID = 0
                End If

                'Determine if the PC still exists inside SMS, based on the Unique SMS ID.
                blnPCAlreadyExists = False
                strFilter = "MachineID = " & intMachineID.ToString
                datarowsObj = objComputers.Tables(0).Select(strFilter)
                If datarowsObj.Length Then
                    blnPCAlreadyExists = True
                End If
                datarowsObj = Nothing

                ' After being moved to type 27 the asset leaves the 21/23/24 set, so exception 3
                ' is logged once per disappearance. A null AssetID gives 0, and the type update
                ' then changes no rows.
                If blnPCAlreadyExists = False Then
                    'PC Does Not Exist in SMS any more so change it's asset type back to demo
                    ChangeAssetType(intAssetID, 27)
                    ' A call is still logged here when the template for exception 3 is enabled and
                    ' exception logging is on.
                    intException = 3
                    intTemplateID = GetTemplateByException(intException, objExceptions)
                    If intTemplateID <> 0 And Me.DisableExceptionLogging = False Then LogException(intAssetID, intTemplateID, "")
                End If
            End If
        Next

        ' The commit package below runs only after both passes have finished.
        objExceptions.Dispose()
        objExceptions = Nothing
        objComputers.Dispose()
        objComputers = Nothing
        objIxvadorAssets.Dispose()
        objIxvadorAssets = Nothing

        'All Done, use DTS to commit and run all relevant stored procedures to reflect changes in Ixvador Assets which have been detected from SMS.
        If objZenleVioSystemTools.ExecuteDTSPackage("Commit_PC_Data_SMS_To_IxvadorAssets", strDTSServer, strDTSUsername, strDTSPassword, DTSExecutionMode.Server) = False Then
            'DTS Package has failed
            strDTSErrorMessage = objZenleVioSystemTools.DTSErrorMessage
            ' A failed commit is only written to the debug log.
            Logging.WriteToLogFile(strDebugLogFileName, Now & ">> DTS Package Failed: Commit_PC_Data_SMS_To_IxvadorAssets" & strDTSErrorMessage)
            Exit Function
        Else
            objZenleVioSystemTools = Nothing
            Logging.WriteToLogFile(strDebugLogFileName, Now & ">> PC Synchronisation Complete")
            Return Not blnErrorOccurred
        End If

    End Function

    ''' <summary>
    ''' Creates a new asset ID first, then fills and saves it as type 24, status 1, at intSiteID.
    ''' The domain is stripped here as well, so callers may pass either form of the user name.
    ''' Returns the new asset ID even when the save fails.
    ''' </summary>
    Public Function AddSMSPCToIxvadorAssets(ByVal intSMSID As Integer, ByVal strAssetDisplayID As String, ByVal strSerialNumber As String, ByVal strModel As String, ByVal strManufacturer As String, ByVal strLastLoggedOnUsername As String) As Integer

        Dim intAssetID As Integer
        Dim strTitle As String = ""
        Dim strFirstName As String = ""
        Dim strMiddleName As String = ""
        Dim strSurname As String = ""
        Dim strKnownAs As String = ""
        Dim strCompany As String = ""
        Dim strPosition As String = ""
        Dim strOrg1 As String = ""
        Dim strOrg2 As String = ""
        Dim strLocation As String = ""
        Dim strPhone As String = ""
        Dim strExtension As String = ""
        Dim strFax As String = ""
        Dim strMobile As String = ""
        Dim strEmail As String = ""
        Dim objIxvadorAssetDetails As IxvadorAssetDetails
        Dim objZenleVioSystemTools As New ZenleVioSystemTools

        objZenleVioSystemTools.ConnectionString = strIxvadorAssetsConnectionString

        'Add the new Asset to the database inside our custom IxvadorAssets System
        intAssetID = objZenleVioSystemTools.Get_NewIxvadorAsset()

        'Remove any domain information from the LastLoggedOnUsername
        If strLastLoggedOnUsername <> "" AndAlso strLastLoggedOnUsername.IndexOf("\") <> -1 Then
            strLastLoggedOnUsername = Mid(strLastLoggedOnUsername, InStr(strLastLoggedOnUsername, "\") + 1, Len(strLastLoggedOnUsername) - InStr(strLastLoggedOnUsername, "\"))
        End If

        If strLastLoggedOnUsername <> "" Then
            'Get the Employee details and update the IxvadorAsset tables with the relevant info.

            Try
                Dim objEmployeeData As New EmployeeData.EmployeeData
                Dim objEmployee As New DataSet

                objEmployeeData.Url = strEmployeeDataURL
                objEmployee = objEmployeeData.GetEmployeeByUserName(strLastLoggedOnUsername)
                ' Rows(0) throws when the service returns no rows. The Catch then leaves the
                ' fields not yet read empty, while fields read before a failure keep their values.
                ' The employee "Title" column fills Position, not Title.
                If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("FirstName")) Then strFirstName = CStr(objEmployee.Tables(0).Rows(0).Item("FirstName"))
                If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("Surname")) Then strSurname = CStr(objEmployee.Tables(0).Rows(0).Item("Surname"))
                If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("KnownAs")) Then strKnownAs = CStr(objEmployee.Tables(0).Rows(0).Item("KnownAs"))
                If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("Title")) Then strPosition = CStr(objEmployee.Tables(0).Rows(0).Item("Title"))
                If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("Division")) Then strOrg1 = CStr(objEmployee.Tables(0).Rows(0).Item("Division"))
                If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("Department")) Then strOrg2 = CStr(objEmployee.Tables(0).Rows(0).Item("Department"))
                If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("Location")) Then strLocation = CStr(objEmployee.Tables(0).Rows(0).Item("Location"))
                If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("Phone")) Then strPhone = CStr(objEmployee.Tables(0).Rows(0).Item("Phone"))
                If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("Fax")) Then strFax = CStr(objEmployee.Tables(0).Rows(0).Item("Fax"))
                If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("Mobile")) Then strMobile = CStr(objEmployee.Tables(0).Rows(0).Item("Mobile"))
                If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("EmailAddress")) Then strEmail = CStr(objEmployee.Tables(0).Rows(0).Item("EmailAddress"))
                objEmployee.Dispose()
                objEmployee = Nothing
                objEmployeeData.Dispose()
                objEmployeeData = Nothing
            Catch ex As Exception
                'Ignore, the employee details are optional.
            End Try

        End If


        'Add the asset to Ixvador Assets within the Assets table.
        objIxvadorAssetDetails = New IxvadorAssetDetails
        objIxvadorAssetDetails.ConnectionString = strIxvadorAssetsConnectionString
        objIxvadorAssetDetails.AssetID = intAssetID
        objIxvadorAssetDetails.AssetPID = 0
        objIxvadorAssetDetails.SiteID = intSiteID
        objIxvadorAssetDetails.AssetDisplayID = strAssetDisplayID
        objIxvadorAssetDetails.SerialNumber = strSerialNumber
        objIxvadorAssetDetails.Model = strModel
        objIxvadorAssetDetails.AssetManufacturerID = GetAssetManufacturerID(strManufacturer)
        objIxvadorAssetDetails.SMSID = intSMSID
        objIxvadorAssetDetails.AssetTypeID = 24
        objIxvadorAssetDetails.AssetStatusID = 1     'Ready for assignment
        ' Title, MiddleName, Company and Extension are always empty for new assets.
        objIxvadorAssetDetails.Title = strTitle
        objIxvadorAssetDetails.FirstName = strFirstName
        objIxvadorAssetDetails.MiddleName = strMiddleName
        objIxvadorAssetDetails.Surname = strSurname
        objIxvadorAssetDetails.KnownAs = strKnownAs
        objIxvadorAssetDetails.Company = strCompany
        objIxvadorAssetDetails.Position = strPosition
        objIxvadorAssetDetails.Org1 = strOrg1
        objIxvadorAssetDetails.Org2 = strOrg2
        objIxvadorAssetDetails.Location = strLocation
        objIxvadorAssetDetails.Phone = strPhone
        objIxvadorAssetDetails.Extension = strExtension
        objIxvadorAssetDetails.Fax = strFax
        objIxvadorAssetDetails.Mobile = strMobile
        objIxvadorAssetDetails.Email = strEmail
        ' The sync state and last user are stored only when the save succeeds. Sync state False
        ' with the domain-free user gives CheckAssignedTo its starting point on the next run.
        If objIxvadorAssetDetails.SetAssetDetails() Then objZenleVioSystemTools.Set_SyncStateAndLastUser(strIxvadorAssetsConnectionString, intAssetID, strLastLoggedOnUsername, False)
        objIxvadorAssetDetails = Nothing

        objZenleVioSystemTools = Nothing

        Return intAssetID

    End Function

    ''' <summary>
    ''' Copies the service credentials, proxy and region onto the tools object, then logs a call
    ''' from the template. The asset is linked to the call only when a nonzero call ID comes back,
    ''' and that ID is returned; 0 means no call.
    ''' </summary>
    Public Function LogException(ByVal intAssetID As Integer, ByVal intTemplateID As Integer, ByVal strSystemMessage As String) As Integer

        Dim intCallID As Integer
        Dim objVAToolsTmp As New ZenleVioSystemTools
        Dim objVADetails As IxvadorAssetDetails

        With objVAToolsTmp
            .ConnectionString = strIxvadorAssetsConnectionString
            .URL = strURL
            .ProxyDomain = strProxyDomain
            .ProxyUsername = strProxyUsername
            .ProxyPassword = strProxyPassword
            .ProxyPort = strProxyPort
            .ProxyURL = strProxyURL
            .Username = strUsername
            .Domain = strDomain
            .Password = strPassword
            .Timeout = intTimeout
            .Region = intRegionID
        End With

        'Get the asset details
        objVADetails = New IxvadorAssetDetails
        objVADetails.ConnectionString = strIxvadorAssetsConnectionString
        objVADetails.AssetID = intAssetID
        objVADetails.GetAssetDetails()

        'Log the call inside the Calls tab.
        intCallID = objVAToolsTmp.LogCallByTemplate(intTemplateID, objVADetails, strSystemMessage)

        If intCallID <> 0 Then           'The call was successfully logged, the ID was returend so now add the Asset to the Asset ID
            objVADetails.AddAssetToCall(intCallID, intAssetID, intSiteID)
        End If

        objVADetails = Nothing
        objVAToolsTmp = Nothing

        Return intCallID

    End Function

    ''' <summary>
    ''' Mode 1 reads Network_TMP and mode 2 reads Network_DATA, both through the Ixvador Assets
    ''' connection. Only IP-enabled rows are returned. Only these two modes are handled.
    ''' </summary>
    Public Function GetIPBySMSID(ByVal intSMSID As Integer, ByVal intMode As Integer) As DataSet

        Dim objIPAddresses As New DataSet
        Dim strSQL As String

        'Get the IP addresses from either SMS or Ixvador Assets for a specific PC.
        Select Case intMode
            Case 1      'SMS Temp Snapshot Data
                strSQL = "SELECT IPAddress0 FROM Network_TMP WHERE MachineID = " & intSMSID.ToString & " AND IPEnabled00 = 1"
            Case 2      'SMS Existing Snapshot Data
                strSQL = "SELECT IPAddress0 FROM Network_DATA WHERE MachineID = " & intSMSID.ToString & " AND IPEnabled00 = 1"
        End Select
        objIPAddresses = SqlHelper.ExecuteDataset(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)

        Return objIPAddresses

    End Function

    ''' <summary>
    ''' Returns 0 when there is no row or a null value, and only the first row is read. CInt throws
    ''' OverflowException above 2147483647.
    ''' </summary>
    Public Function GetPhysicalMemoryBySMSID(ByVal intSMSID As Integer, ByVal intMode As Integer) As Integer

        Dim intPhysicalMemory As Integer = 0
        Dim objDRead As SqlDataReader
        Dim strSQL As String

        'Get the Physical memory from either SMS or Ixvador Assets for a specific PC.
        Select Case intMode
            Case 1      'SMS Temp Snapshot Data
                strSQL = "SELECT TotalPhysicalMemory0 FROM PC_Memory_TMP WHERE MachineID = " & intSMSID.ToString
            Case 2      'SMS Existing Snapshot Data
                strSQL = "SELECT TotalPhysicalMemory0 FROM PC_Memory_DATA WHERE MachineID = " & intSMSID.ToString
        End Select
        objDRead = SqlHelper.ExecuteReader(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)

        If objDRead.Read Then
            If Not IsDBNull(objDRead.Item("TotalPhysicalMemory0")) Then
                intPhysicalMemory = CInt(objDRead.Item("TotalPhysicalMemory0"))
            End If
        End If

        objDRead.Close()
        objDRead = Nothing

        Return intPhysicalMemory

    End Function

    ''' <summary>
    ''' Returns the TemplateID only when the exception row exists with a non-null TemplateID and
    ''' Status True. For example, Status 1 with TemplateID 7 gives 7, and Status 0 or null gives 0.
    ''' </summary>
    Public Function GetTemplateByException(ByVal intAssetExceptionID As Integer, ByVal objAssetExceptions As DataSet) As Integer

        'Get the relevant exception template if one exists based on the AssetExceptionID provided, return the TemplateID

        Dim blnIsDisabled As Boolean = False
        Dim strFilter As String
        Dim datarows() As DataRow
        Dim intTemplateID As Integer

        'Get the asset exception details
        strFilter = "AssetExceptionID = " & intAssetExceptionID.ToString
        datarows = objAssetExceptions.Tables(0).Select(strFilter)
        If datarows.Length Then
            If Not IsDBNull(datarows(0).Item("TemplateID")) Then
                intTemplateID = CInt(datarows(0).Item("TemplateID"))
            Else
                intTemplateID = 0
            End If

            'Check if the template is enabled or not.
            If Not IsDBNull(datarows(0).Item("Status")) Then
                If CBool(datarows(0).Item("Status")) = False Then blnIsDisabled = True Else blnIsDisabled = False
            Else
                blnIsDisabled = True
            End If

        Else
            intTemplateID = 0
        End If

        'Disabled templates are not used, so no call is logged for them.
        If blnIsDisabled = True Then intTemplateID = 0

        Return intTemplateID

    End Function

    ''' <summary>
    ''' True when at least one row was updated.
    ''' </summary>
    Public Function ChangeAssetType(ByVal intAssetID As Integer, ByVal intAssetTypeID As Integer) As Boolean

        Dim blnStatus As Boolean = False
        Dim intRowCount As Integer = 0
        Dim strSQL As String = "UPDATE tbl_IxvadorAssets SET AssetTypeID = " & intAssetTypeID.ToString & " WHERE AssetID = " & intAssetID.ToString
        intRowCount = SqlHelper.ExecuteNonQuery(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)
        If intRowCount > 0 Then
            blnStatus = True
        Else
            blnStatus = False
        End If
        Return blnStatus

    End Function

    ''' <summary>
    ''' Moves software inventory rows from the old SMSID to the new one. It refuses when the new ID
    ''' already has rows, so two PCs' software is never merged. Returns False on refusal, when the
    ''' old ID had no rows, or on an exception, which is logged and swallowed.
    ''' </summary>
    Public Function CorrectSoftwareInventorySMSID(ByVal intIxvadorAssetsSMSID As Integer, ByVal intSMSID As Integer) As Boolean

        Dim blnStatus As Boolean = False
        Dim intRowCount As Integer = 0
        Dim intTmpRowCount As Integer = 0
        Dim strSQL As String
        Dim objDRead As SqlDataReader

        Try
            'Check that the new SMSID doesn't exist with the current SoftwareInventory table - otherwise there will be data conflicts!
            strSQL = "SELECT COUNT(ClientId) AS NumRec FROM SoftwareInventory WHERE ClientId = " & intSMSID.ToString
            objDRead = SqlHelper.ExecuteReader(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)
            If objDRead.Read Then
                If Not IsDBNull(objDRead.Item("NumRec")) Then intTmpRowCount = CInt(objDRead.Item("NumRec"))
            End If
            objDRead.Close()
            objDRead = Nothing

            If intTmpRowCount > 0 Then
                'The new SMS ID already exists
                blnStatus = False
                Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Error: New SMSID, " & intSMSID.ToString & " was detetced within software inventory. The previous SMSID was " & intIxvadorAssetsSMSID.ToString)
                ' Exit Function returns blnStatus, which is False here.
                Exit Function
            Else
                'We are safe to proceed
                strSQL = "UPDATE SoftwareInventory SET ClientId = " & intSMSID.ToString & " WHERE ClientId = " & intIxvadorAssetsSMSID.ToString
                intRowCount = SqlHelper.ExecuteNonQuery(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)
                If intRowCount > 0 Then
                    blnStatus = True
                Else
                    blnStatus = False
                End If
            End If

        Catch ex As Exception
            Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Error (CorrectSoftwareInventorySMSID): " & ex.Source & " - " & ex.Message)
        End Try

        Return blnStatus

    End Function

    ''' <summary>
    ''' Does nothing and returns False unless the asset loads and the user name is non-empty.
    ''' Returns the SetAssetDetails result. A failed employee lookup is logged, and nothing is
    ''' saved.
    ''' </summary>
    Public Function UpdateAssignedTo(ByVal intAssetID As Integer, ByVal intSiteID As Integer, ByVal strLastLoggedOnUsername As String) As Boolean

        Dim objIxvadorAssetDetails As IxvadorAssetDetails
        Dim blnStatus As Boolean = False

        objIxvadorAssetDetails = New IxvadorAssetDetails
        objIxvadorAssetDetails.ConnectionString = strIxvadorAssetsConnectionString
        objIxvadorAssetDetails.AssetID = intAssetID
        If objIxvadorAssetDetails.GetAssetDetails Then
            objIxvadorAssetDetails.SiteID = intSiteID
            'Now update the assigned to details - let's now get the details of the last logged on user from the Employee database
            If strLastLoggedOnUsername <> "" Then
                'Remove the Domain part from the user account.
                If strLastLoggedOnUsername.IndexOf("\") <> -1 Then
                    strLastLoggedOnUsername = Mid(strLastLoggedOnUsername, InStr(strLastLoggedOnUsername, "\") + 1, Len(strLastLoggedOnUsername) - InStr(strLastLoggedOnUsername, "\"))
                End If
                '-----------
                Try
                    Dim objEmployeeData As New EmployeeData.EmployeeData
                    Dim objEmployee As New DataSet

                    objEmployeeData.Url = strEmployeeDataURL
                    objEmployee = objEmployeeData.GetEmployeeByUserName(strLastLoggedOnUsername)

                    ' Unlike AddSMSPCToIxvadorAssets, null employee fields overwrite the stored
                    ' values with empty strings.
                    If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("FirstName")) Then objIxvadorAssetDetails.FirstName = CStr(objEmployee.Tables(0).Rows(0).Item("FirstName")) Else objIxvadorAssetDetails.FirstName = ""
                    If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("Surname")) Then objIxvadorAssetDetails.Surname = CStr(objEmployee.Tables(0).Rows(0).Item("Surname")) Else objIxvadorAssetDetails.Surname = ""
                    If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("KnownAs")) Then objIxvadorAssetDetails.KnownAs = CStr(objEmployee.Tables(0).Rows(0).Item("KnownAs")) Else objIxvadorAssetDetails.KnownAs = ""
                    If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("Title")) Then objIxvadorAssetDetails.Position = CStr(objEmployee.Tables(0).Rows(0).Item("Title")) Else objIxvadorAssetDetails.Position = ""
                    If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("Division")) Then objIxvadorAssetDetails.Org1 = CStr(objEmployee.Tables(0).Rows(0).Item("Division")) Else objIxvadorAssetDetails.Org1 = ""
                    If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("Department")) Then objIxvadorAssetDetails.Org2 = CStr(objEmployee.Tables(0).Rows(0).Item("Department")) Else objIxvadorAssetDetails.Org2 = ""
                    If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("Location")) Then objIxvadorAssetDetails.Location = CStr(objEmployee.Tables(0).Rows(0).Item("Location")) Else objIxvadorAssetDetails.Location = ""
                    If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("Phone")) Then objIxvadorAssetDetails.Phone = CStr(objEmployee.Tables(0).Rows(0).Item("Phone")) Else objIxvadorAssetDetails.Phone = ""
                    If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("Fax")) Then objIxvadorAssetDetails.Fax = CStr(objEmployee.Tables(0).Rows(0).Item("Fax")) Else objIxvadorAssetDetails.Fax = ""
                    If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("Mobile")) Then objIxvadorAssetDetails.Mobile = CStr(objEmployee.Tables(0).Rows(0).Item("Mobile")) Else objIxvadorAssetDetails.Mobile = ""
                    If Not IsDBNull(objEmployee.Tables(0).Rows(0).Item("EmailAddress")) Then objIxvadorAssetDetails.Email = CStr(objEmployee.Tables(0).Rows(0).Item("EmailAddress")) Else objIxvadorAssetDetails.Email = ""

                    ' These assigned-to fields are always cleared, since the employee service does
                    ' not supply them.
                    objIxvadorAssetDetails.CompanyID = 0        : objIxvadorAssetDetails.ContactID = 0         : objIxvadorAssetDetails.MiddleName = ""        : objIxvadorAssetDetails.Company = ""
                    objIxvadorAssetDetails.Org3 = ""            : objIxvadorAssetDetails.Org4 = ""             : objIxvadorAssetDetails.Extension = ""

                    objEmployee.Dispose()
                    objEmployee = Nothing
                    objEmployeeData.Dispose()
                    objEmployeeData = Nothing

                    Dim objVADetails As New IxvadorAssetDetails

                    'Log the asset update
                    objVADetails.ConnectionString = strIxvadorAssetsConnectionString
                    objVADetails.AssetID = intAssetID

                    ' The stored copy is reloaded and audited before SetAssetDetails below. Saving
                    ' first would make the stored copy equal the new values, and GenerateAuditLogs
                    ' would have nothing to compare. The save still happens when this reload
                    ' fails, only without an audit log.
                    If objVADetails.GetAssetDetails = True Then
                        Dim objVAAuditTrail As New IxvadorAsset_AuditLog
                        objVAAuditTrail.ConnectionString = strIxvadorAssetsConnectionString
                        Dim colSysLabelsHash As New Hashtable
                        Dim objVASysTools As New ZenleVioSystemTools

                        objVASysTools.ConnectionString = strIxvadorAssetsConnectionString
                        colSysLabelsHash = objVASysTools.LoadSystemLabels()
                        objIxvadorAssetDetails.GenerateAuditLogs(objVADetails, objIxvadorAssetDetails, objVAAuditTrail, intSiteID, 1, colSysLabelsHash)
                        colSysLabelsHash = Nothing
                        objVAAuditTrail = Nothing
                    End If

                    objVADetails = Nothing

                    blnStatus = objIxvadorAssetDetails.SetAssetDetails()

                Catch ex As Exception
                    Logging.WriteToLogFile(strDebugLogFileName, Now & ">> UpdateAssignedTo Failed: " & ex.Source & " - " & ex.Message)
                End Try
            End If
        End If

        objIxvadorAssetDetails = Nothing

        Return blnStatus

    End Function

    ''' <summary>
    ''' Always returns True. ForceAssignedToUpdate overrides the sync-state rule and sets the stored
    ''' sync state to True.
    ''' </summary>
    Public Function CheckAssignedTo(ByVal intAssetID As Integer, ByVal intSiteID As Integer, ByVal strLastLoggedOnUsername As String) As Boolean

        Dim objVASysTools As New ZenleVioSystemTools
        Dim intSyncState As Integer
        Dim strLastUserStored As String
        Dim blnSyncState As Boolean

        objVASysTools.ConnectionString = strIxvadorAssetsConnectionString
        'Get the last user and also the sync state from Ixvador Assets.
        objVASysTools.Get_SyncStateAndLastUser(strIxvadorAssetsConnectionString, intAssetID, strLastUserStored, intSyncState)

        blnSyncState = False
        ' A forced update with an empty user name leaves the details alone but still stores the
        ' empty name.
        If blnForceAssignedToUpdate Then            'Force an update.
            blnSyncState = True     'Force a sync state update
            If strLastLoggedOnUsername <> "" Then UpdateAssignedTo(intAssetID, intSiteID, strLastLoggedOnUsername)
        Else
            ' With no forced update, assigned-to changes only when the stored sync state is 2 and
            ' the stored last user equals this one, case-insensitively, and is not empty. For
            ' example, stored "ABC", current "abc" and state 2 updates the record. Both names must
            ' be in the same domain-free form for this match.
            If intSyncState = 2 AndAlso (strLastUserStored.ToUpper = strLastLoggedOnUsername.ToUpper And strLastUserStored.ToUpper <> "") Then
                'Update assigned to
                UpdateAssignedTo(intAssetID, intSiteID, strLastLoggedOnUsername)
            End If
        End If
        ' Always stores the current user, and the sync state is False unless forced. The next run
        ' compares against the user stored here.
        objVASysTools.Set_SyncStateAndLastUser(strIxvadorAssetsConnectionString, intAssetID, strLastLoggedOnUsername, blnSyncState)

        objVASysTools = Nothing

        Return True

    End Function

End Class
