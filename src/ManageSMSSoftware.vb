' Keeps software product assets of AssetTypeID 26 in the IxvadorAssets database in step with SMS
' product data, and raises exception calls when products are new, are added to or removed from
' computers, or exceed their licence counts. InitialSoftwareImportFromSMS seeds assets straight
' from the SMS SoftwareProduct table. SynchroniseSoftware is the recurring run: it places its
' comparisons between two DTS packages and reads the _TMP tables through the IxvadorAssets
' connection. Products are matched by SMSID first, then by manufacturer, display name and locale,
' so AddSMSSoftwareToIxvadorAssets and ExistsInIxvadorAssetsByDetails must build names the same
' way. Detected licence counts are stored per product before group totals are summed from them,
' and every exception passes through GetTemplateByException and LogException using settings the
' caller sets on this object first.
Imports ZenleVio.IxvadorDev
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography

Public Class ManageSMSSoftware

#Region "Class Level Variables"

    ''' <summary>
    ''' When True, SynchroniseSoftware still reads, counts and stores everything but skips every
    ''' LogException call, because each call site tests this flag through the
    ''' DisableExceptionLogging property.
    ''' </summary>
    Private blnDisableExceptionLogging As Boolean
    ''' <summary>
    ''' When False, the licence step reads only products whose CheckLicenses is 1. When True it
    ''' reads every product and refreshes its detected count, but an exceeded-licence exception
    ''' still needs that product's CheckLicenses to be true.
    ''' </summary>
    Private blnMonitorAllSoftwareLicenses As Boolean
    ''' <summary>
    ''' Path passed to Logging: SynchroniseSoftware calls Logging.CreateLogFile on it before its
    ''' first write, and UpdateSMSID appends to it, so calling UpdateSMSID on its own writes to
    ''' whatever file this names.
    ''' </summary>
    Private strDebugLogFileName As String
    ''' <summary>
    ''' Connection used by nearly every query, including the _TMP tables, SoftwareProduct and
    ''' SoftwareInventory, so it must be set before any database method runs.
    ''' </summary>
    Private strIxvadorAssetsConnectionString As String
    ''' <summary>
    ''' Read only by InitialSoftwareImportFromSMS; SynchroniseSoftware never uses it and sees SMS
    ''' data only through tables reached on the IxvadorAssets connection.
    ''' </summary>
    Private strSMSConnectionString As String
    ''' <summary>
    ''' Server and credentials passed unchanged to both ExecuteDTSPackage calls in
    ''' SynchroniseSoftware, each run with DTSExecutionMode.Server.
    ''' </summary>
    Private strDTSServer As String
    Private strDTSUsername As String
    Private strDTSPassword As String
    ''' <summary>
    ''' Stamped on every asset AddSMSSoftwareToIxvadorAssets creates, and passed to AddAssetToCall
    ''' when LogException links an asset to a new call.
    ''' </summary>
    Private intSiteID As Integer
    ''' <summary>
    ''' Passed as Region to the tools object in LogException; no other method reads it.
    ''' </summary>
    Private intRegionID As Integer
    ''' <summary>
    ''' These public fields hold call-logging and proxy settings. LogException copies every one of
    ''' them, with intTimeout, into a fresh ZenleVioSystemTools for each call, so they can be set
    ''' through either the field or the matching property.
    ''' </summary>
    Public strUsername As String
    Public strPassword As String
    Public strDomain As String
    Public strURL As String
    Public strProxyURL As String
    Public strProxyPort As String
    Public strProxyUsername As String
    Public strProxyPassword As String
    Public strProxyDomain As String
    Public intTimeout As Integer

#End Region

#Region "Class Properties"

    ''' <summary>
    ''' Each property below only reads or writes its backing field with no check, so empty strings
    ''' and zero values are stored as given and reach the queries and packages unchanged.
    ''' </summary>
    Public Property DisableExceptionLogging() As Boolean
        Get
            Return blnDisableExceptionLogging
        End Get
        Set(ByVal Value As Boolean)
            blnDisableExceptionLogging = Value
        End Set
    End Property

    Public Property MonitorAllSoftwareLicenses() As Boolean
        Get
            Return blnMonitorAllSoftwareLicenses
        End Get
        Set(ByVal Value As Boolean)
            blnMonitorAllSoftwareLicenses = Value
        End Set
    End Property

    Public Property IxvadorAssetsConnectionString() As String
        Get
            Return strIxvadorAssetsConnectionString
        End Get
        Set(ByVal Value As String)
            strIxvadorAssetsConnectionString = Value
        End Set
    End Property

    Public Property SMSConnectionString() As String
        Get
            Return strSMSConnectionString
        End Get
        Set(ByVal Value As String)
            strSMSConnectionString = Value
        End Set
    End Property

    Public Property DebugLogFileName() As String
        Get
            Return strDebugLogFileName
        End Get
        Set(ByVal Value As String)
            strDebugLogFileName = Value
        End Set
    End Property

    Public Property DTSServer() As String
        Get
            Return strDTSServer
        End Get
        Set(ByVal Value As String)
            strDTSServer = Value
        End Set
    End Property

    Public Property DTSUsername() As String
        Get
            Return strDTSUsername
        End Get
        Set(ByVal Value As String)
            strDTSUsername = Value
        End Set
    End Property

    Public Property DTSPassword() As String
        Get
            Return strDTSPassword
        End Get
        Set(ByVal Value As String)
            strDTSPassword = Value
        End Set
    End Property

    Public Property SiteID() As Integer
        Get
            Return intSiteID
        End Get
        Set(ByVal Value As Integer)
            intSiteID = Value
        End Set
    End Property

    Public Property RegionID() As Integer
        Get
            Return intRegionID
        End Get
        Set(ByVal Value As Integer)
            intRegionID = Value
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

    Public Property Password() As String
        Get
            Return strPassword
        End Get
        Set(ByVal Value As String)
            strPassword = Value
        End Set
    End Property

    Public Property Domain() As String
        Get
            Return strDomain
        End Get
        Set(ByVal Value As String)
            strDomain = Value
        End Set
    End Property

    Public Property URL() As String
        Get
            Return strURL
        End Get
        Set(ByVal Value As String)
            strURL = Value
        End Set
    End Property

    Public Property ProxyURL() As String
        Get
            Return strProxyURL
        End Get
        Set(ByVal Value As String)
            strProxyURL = Value
        End Set
    End Property

    Public Property ProxyPort() As String
        Get
            Return strProxyPort
        End Get
        Set(ByVal Value As String)
            strProxyPort = Value
        End Set
    End Property

    Public Property ProxyUsername() As String
        Get
            Return strProxyUsername
        End Get
        Set(ByVal Value As String)
            strProxyUsername = Value
        End Set
    End Property

    Public Property ProxyPassword() As String
        Get
            Return strProxyPassword
        End Get
        Set(ByVal Value As String)
            strProxyPassword = Value
        End Set
    End Property

    Public Property ProxyDomain() As String
        Get
            Return strProxyDomain
        End Get
        Set(ByVal Value As String)
            strProxyDomain = Value
        End Set
    End Property

    Public Property Timeout() As Integer
        Get
            Return intTimeout
        End Get
        Set(ByVal Value As Integer)
            intTimeout = Value
        End Set
    End Property

#End Region

#Region "Public Function"

    ''' <summary>
    ''' Seeds software assets from the SMS SoftwareProduct table. For each row with a non-null
    ''' ProductId and no type 26 asset already holding that SMSID, it creates one through
    ''' AddSMSSoftwareToIxvadorAssets. Unlike SynchroniseSoftware it tries no details match and
    ''' raises no exceptions, so a product known under an older ID is added as a new asset. It
    ''' returns True whenever it finishes; a database error is not caught and reaches the caller.
    ''' </summary>
    Public Function InitialSoftwareImportFromSMS() As Boolean

        Dim i As Integer
        Dim dstSMSComputerSoftware As New DataSet
        Dim objSystemTools As New ZenleVioSystemTools
        Dim strSQL As String
        Dim intSMSID As Integer
        Dim strCompanyName As String
        Dim strProductName As String
        Dim strProductVersion As String
        Dim intProductLanguage As Integer
        Dim intAssetReturn As Integer

        objSystemTools.ConnectionString = strIxvadorAssetsConnectionString

        'Get Software Product Details From SMS
        strSQL = "SELECT ProductId, CompanyName, ProductName, ProductVersion, ProductLanguage FROM SoftwareProduct ORDER BY ProductId"
        ' Read on the SMS connection and ordered by ProductId, so assets are created in ascending
        ' ProductId order.
        dstSMSComputerSoftware = SqlHelper.ExecuteDataset(strSMSConnectionString, CommandType.Text, strSQL)
        For i = 0 To dstSMSComputerSoftware.Tables(0).Rows.Count - 1      'Enumerate Records From Software Product Table (Transformed From SMS Managed Software)
            If IsDBNull(dstSMSComputerSoftware.Tables(0).Rows(i)("ProductId")) = False Then
                intSMSID = dstSMSComputerSoftware.Tables(0).Rows(i)("ProductId")
                ' Null text columns become empty strings; an empty version leaves the display name
                ' without the bracketed suffix, so ProductName "Editor" with a null version gives
                ' "Editor".
                If IsDBNull(dstSMSComputerSoftware.Tables(0).Rows(i)("CompanyName")) = False Then strCompanyName = dstSMSComputerSoftware.Tables(0).Rows(i)("CompanyName") Else strCompanyName = ""
                If IsDBNull(dstSMSComputerSoftware.Tables(0).Rows(i)("ProductName")) = False Then strProductName = dstSMSComputerSoftware.Tables(0).Rows(i)("ProductName") Else strProductName = ""
                If IsDBNull(dstSMSComputerSoftware.Tables(0).Rows(i)("ProductVersion")) = False Then strProductVersion = dstSMSComputerSoftware.Tables(0).Rows(i)("ProductVersion") Else strProductVersion = ""
                ' A null language becomes 0 here, whereas SynchroniseSoftware uses -1 for the same
                ' case; the value is stored as the asset's LocaleID.
                If IsDBNull(dstSMSComputerSoftware.Tables(0).Rows(i)("ProductLanguage")) = False Then intProductLanguage = dstSMSComputerSoftware.Tables(0).Rows(i)("ProductLanguage") Else intProductLanguage = 0
                ' -99 is the not-found value from ExistsInIxvadorAssets; any other result means an
                ' asset already exists and the row is skipped, so a rerun adds only ProductIds not
                ' yet present.
                If ExistsInIxvadorAssets(intSMSID) = -99 Then
                    intAssetReturn = AddSMSSoftwareToIxvadorAssets(intSMSID, strProductName, strProductVersion, strCompanyName, intProductLanguage)
                End If
            End If
        Next

        dstSMSComputerSoftware.Dispose()
        dstSMSComputerSoftware = Nothing
        objSystemTools = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Looks up the SMSID stored on an asset, the reverse of ExistsInIxvadorAssets. It returns -99
    ''' when no asset has that ID or its SMSID is null, and reads only the first row.
    ''' SynchroniseSoftware uses it to learn a product's previous SMSID before renumbering.
    ''' </summary>
    Public Function GetSMSID(ByVal intIxvadorAssetID As Integer) As Integer

        Dim intSMSID As Integer = -99
        Dim strSQL As String
        Dim dtrDatareader As SqlDataReader

        strSQL = "SELECT SMSID FROM tbl_IxvadorAssets WHERE AssetID = " & intIxvadorAssetID.ToString
        dtrDatareader = SqlHelper.ExecuteReader(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)
        If dtrDatareader.Read Then
            If IsDBNull(dtrDatareader("SMSID")) = False Then
                intSMSID = dtrDatareader("SMSID")
            Else
                intSMSID = -99
            End If
        End If
        dtrDatareader.Close()
        dtrDatareader = Nothing

        Return intSMSID

    End Function

    ''' <summary>
    ''' Finds the asset that already stands for an SMS product: the first type 26 asset whose SMSID
    ''' equals intSMSID, or -99 when there is none or its AssetID is null. The query has no ORDER
    ''' BY, so if two such assets share an SMSID the database decides which is returned.
    ''' </summary>
    Public Function ExistsInIxvadorAssets(ByVal intSMSID As Integer) As Integer

        Dim intAssetID As Integer = -99
        Dim strSQL As String
        Dim dtrDatareader As SqlDataReader

        strSQL = "SELECT AssetID FROM tbl_IxvadorAssets WHERE SMSID = " & intSMSID.ToString & " AND AssetTypeID = 26"
        dtrDatareader = SqlHelper.ExecuteReader(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)
        If dtrDatareader.Read Then
            If IsDBNull(dtrDatareader("AssetID")) = False Then
                intAssetID = dtrDatareader("AssetID")
            Else
                intAssetID = -99
            End If
        End If
        dtrDatareader.Close()
        dtrDatareader = Nothing

        Return intAssetID

    End Function

    ''' <summary>
    ''' Fallback match for a product whose SMSID is not on any asset. It finds the manufacturer by
    ''' exact name, then the type 26 asset with the same display name, LocaleID and manufacturer.
    ''' Unlike GetAssetManufacturerID it never inserts a manufacturer, so an unknown company returns
    ''' -99 at once. Null text arguments are sent as empty strings. Example: company "Maker",
    ''' product "Editor", version "2" and language 9 look for AssetDisplayID "Editor (2)" with
    ''' LocaleID 9.
    ''' </summary>
    Public Function ExistsInIxvadorAssetsByDetails(ByVal strCompanyName As String, ByVal strProductName As String, ByVal strProductVersion As String, ByVal intProductLanguage As Integer) As Integer

        Dim intAssetManufacturerID As Integer
        Dim intAssetID As Integer = -99
        Dim strAssetDisplayID As String = ""
        Dim strSQL As String
        Dim dtrDatareader As SqlDataReader

        strSQL = "SELECT AssetManufacturerID FROM tbl_IxvadorAssetManufacturer WHERE AssetManufacturer = @AssetManufacturer"
        dtrDatareader = SqlHelper.ExecuteReader(strIxvadorAssetsConnectionString, CommandType.Text, strSQL, New SqlParameter("@AssetManufacturer", If(strCompanyName, "")))
        ' A manufacturer row with a null ID leaves intAssetManufacturerID at 0, and the search
        ' below then runs with manufacturer 0 instead of returning early.
        If dtrDatareader.Read Then
            If IsDBNull(dtrDatareader("AssetManufacturerID")) = False Then
                intAssetManufacturerID = dtrDatareader("AssetManufacturerID")
            End If
        Else
            ' No manufacturer has this exact name, so no asset can match; the reader is closed and
            ' -99 returned without the second query.
            dtrDatareader.Close()
            dtrDatareader = Nothing
            Return intAssetID
        End If
        dtrDatareader.Close()

        ' Must build the name exactly as AddSMSSoftwareToIxvadorAssets does, or stored assets
        ' will never match. For example, "Office" with version "11.0" becomes "Office (11.0)".
        If strProductVersion <> "" Then
            strAssetDisplayID = strProductName & " (" & strProductVersion & ")"
        Else
            strAssetDisplayID = strProductName
        End If
        ' Only the display name is a parameter; LocaleID and manufacturer are integers formatted
        ' into the text. When several assets share these details, the first row read wins.
        strSQL = "SELECT AssetID FROM tbl_IxvadorAssets WHERE AssetDisplayID = @AssetDisplayID AND LocaleID = " & intProductLanguage.ToString & _
                 " AND AssetManufacturerID = " & intAssetManufacturerID.ToString & " AND AssetTypeID = 26"
        dtrDatareader = SqlHelper.ExecuteReader(strIxvadorAssetsConnectionString, CommandType.Text, strSQL, New SqlParameter("@AssetDisplayID", If(strAssetDisplayID, "")))
        If dtrDatareader.Read Then
            If IsDBNull(dtrDatareader("AssetID")) = False Then
                intAssetID = dtrDatareader("AssetID")
            End If
        End If
        dtrDatareader.Close()
        dtrDatareader = Nothing

        Return intAssetID

    End Function

    ''' <summary>
    ''' Moves a product from intOldSMSID to intSMSID in three places: the type 26 asset, which also
    ''' gets a new LastUpdated, then SoftwareProduct and SoftwareInventory, all on the IxvadorAssets
    ''' connection. The statements run as separate commands with no transaction, so an error after
    ''' the first leaves the earlier updates in place while False is returned. Row counts are
    ''' ignored, so True means only that nothing threw. Example: UpdateSMSID(17, 42) rewrites each
    ''' SMSID or ProductId of 17 to 42.
    ''' </summary>
    Public Function UpdateSMSID(ByVal intOldSMSID As Integer, ByVal intSMSID As Integer) As Boolean

        Dim blnReturn As Boolean = False
        Dim strSQL As String
        Dim intReturn As Integer

        Logging.WriteToLogFile(strDebugLogFileName, Now & ">> About To Update SMSID")
        Try
            ' The timestamp uses the sortable "s" format with a 24-hour clock, for example
            ' "2001-02-03T16:05:06", whatever the culture.
            strSQL = "UPDATE tbl_IxvadorAssets SET SMSID = " & intSMSID.ToString & ", LastUpdated = '" & Format(Now, "s") & "' WHERE SMSID = " & intOldSMSID.ToString & " AND AssetTypeID = 26"
            intReturn = SqlHelper.ExecuteNonQuery(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)

            ' These update SoftwareProduct and SoftwareInventory, not their _TMP copies, so the
            ' removed-software comparison later in SynchroniseSoftware finds the old inventory
            ' rows under the new ID and does not report the product as both removed and added.
            strSQL = "UPDATE SoftwareProduct SET ProductId = " & intSMSID.ToString & " WHERE ProductId = " & intOldSMSID.ToString
            intReturn = SqlHelper.ExecuteNonQuery(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)

            strSQL = "UPDATE SoftwareInventory SET ProductId = " & intSMSID.ToString & " WHERE ProductId = " & intOldSMSID.ToString
            intReturn = SqlHelper.ExecuteNonQuery(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)
            blnReturn = True
            Logging.WriteToLogFile(strDebugLogFileName, Now & ">> SMSID Updated")
        Catch exException As Exception
            blnReturn = False
            Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Failed To Update SMSID: " & exException.Source & " - " & exException.Message)
        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' Get-or-create for manufacturers: it returns the ID of the row whose name matches exactly,
    ''' and otherwise inserts the name and returns the new ID. A found ID of 0 is treated as not
    ''' found and leads to an insert. Null names are stored as empty strings.
    ''' AddSMSSoftwareToIxvadorAssets depends on this so that each new asset has a manufacturer that
    ''' ExistsInIxvadorAssetsByDetails can later find by the same name.
    ''' </summary>
    Public Function GetAssetManufacturerID(ByVal strAssetManufacturer As String) As Integer

        Dim intAssetManufacturerID As Integer = 0
        Dim strSQL As String
        Dim dtrDatareader As SqlDataReader

        strSQL = "SELECT AssetManufacturerID FROM tbl_IxvadorAssetManufacturer WHERE AssetManufacturer = @AssetManufacturer"
        dtrDatareader = SqlHelper.ExecuteReader(strIxvadorAssetsConnectionString, CommandType.Text, strSQL, New SqlParameter("@AssetManufacturer", If(strAssetManufacturer, "")))
        If dtrDatareader.Read Then
            intAssetManufacturerID = dtrDatareader("AssetManufacturerID")
        End If
        dtrDatareader.Close()

        If intAssetManufacturerID = 0 Then
            ' The INSERT and the read-back run as one batch on one command, so @@IDENTITY is read
            ' in the same scope as the insert; if the read returns no row the method returns 0.
            strSQL = "INSERT INTO tbl_IxvadorAssetManufacturer (AssetManufacturer) VALUES (@AssetManufacturer); SELECT AssetManufacturerID FROM tbl_IxvadorAssetManufacturer WHERE (AssetManufacturerID = @@IDENTITY)"
            dtrDatareader = SqlHelper.ExecuteReader(strIxvadorAssetsConnectionString, CommandType.Text, strSQL, New SqlParameter("@AssetManufacturer", If(strAssetManufacturer, "")))
            If dtrDatareader.Read Then
                intAssetManufacturerID = dtrDatareader("AssetManufacturerID")
            End If
            dtrDatareader.Close()
        End If
        dtrDatareader = Nothing

        Return intAssetManufacturerID

    End Function

    ''' <summary>
    ''' One full synchronisation run. The order of the steps matters. Import package, then
    ''' new-product detection, then per-product licence counts, then added/removed reports, then
    ''' the commit package, then software group licence totals. A failure in either package is
    ''' logged, every later step is skipped and False is returned; a complete run returns True.
    ''' </summary>
    Public Function SynchroniseSoftware() As Boolean

        Dim blnReturn As Boolean = False
        Dim blnUpdateCheck As Boolean
        Dim blnFound As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim intNumLicenses As Integer
        Dim intNumLicenseFiles As Integer
        Dim intNumCalcLicenses As Integer
        Dim intAssetID As Integer
        Dim intAssetPID As Integer
        Dim intTotalSoftwareGroupLicenses As Integer
        Dim strTemp As String
        Dim intNoiseFilterID As Integer
        Dim strException As String = ""
        Dim strLicenseFiles As String = ""
        Dim strLicenseFilesListing() As String
        Dim l As Integer
        Dim intSMSID As Integer
        Dim strProductName As String
        Dim strProductVersion As String
        Dim strCompanyName As String
        Dim intProductLanguage As Integer
        Dim intSMSProductID As Integer
        Dim dstSQLRecords As DataSet
        Dim dstSMSComputerSoftware As DataSet
        Dim dstIxvadorAssetException As DataSet
        Dim dstSMSSoftwareGroup As DataSet
        Dim dstLicenseFiles As DataSet
        Dim objSystemTools As ZenleVioSystemTools = New ZenleVioSystemTools
        Dim strSQL As String
        Dim drwAssetExceptions() As DataRow
        Dim dtrDatareader As SqlDataReader
        Dim drwSMSID() As DataRow
        Dim drwSMSSoftwareGroup As DataRow
        Dim drwSMSComputerSoftware() As DataRow
        Dim dstSMSAddedSoftware As DataSet
        Dim dstSMSRemovedSoftware As DataSet
        Dim drwSMSAdded() As DataRow
        Dim drwSMSRemoved() As DataRow
        Dim strSoftwareAdded As String
        Dim strSoftwareRemoved As String
        Dim intIxvadorAssetTemplateID As Integer
        Dim intIxvadorAssetExceptionID As Integer
        Dim intIxvadorAssetID As Integer
        Dim strIxvadorAssetException As String
        Dim lstFileParameters As List(Of SqlParameter)

        ' Created first because every later step, including UpdateSMSID, writes to this log.
        Logging.CreateLogFile(strDebugLogFileName)

        Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Software Synchronisation Starting")

        'Run DTS Package (Link SMS Software Tables With IxvadorAssets Software Tables Then Run Software Transformations)
        If objSystemTools.ExecuteDTSPackage("Software_Data_SMS_To_IxvadorAssets", strDTSServer, strDTSUsername, strDTSPassword, DTSExecutionMode.Server) = False Then
            strTemp = objSystemTools.DTSErrorMessage
            Logging.WriteToLogFile(strDebugLogFileName, Now & ">> DTS Package Failed: Software_Data_SMS_To_IxvadorAssets" & strTemp)
        Else
            'Get Exceptions Templates
            dstIxvadorAssetException = New DataSet
            ' Templates are read once and passed to every GetTemplateByException call in this run,
            ' so template or Status changes made while the run is in progress are not seen.
            strSQL = "SELECT AssetExceptionID, AssetException, AssetExceptionDescription, TemplateID, Status FROM tbl_IxvadorAsset_Exceptions ORDER BY AssetExceptionID"
            dstIxvadorAssetException = SqlHelper.ExecuteDataset(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)

            'Get Software Products
            dstSMSComputerSoftware = New DataSet
            ' The product list comes from SoftwareProduct_TMP on the IxvadorAssets connection, not
            ' from the SMS connection used by the initial import.
            strSQL = "SELECT ProductId, CompanyName, ProductName, ProductVersion, ProductLanguage FROM SoftwareProduct_TMP ORDER BY ProductID"
            dstSMSComputerSoftware = SqlHelper.ExecuteDataset(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)

            'Get VesaAssets SMS_Software_Group Members
            dstSMSSoftwareGroup = New DataSet
            ' Snapshot of every type 26 asset keyed by SMSID, searched in memory for each product.
            ' It is not refreshed when the loop creates or renumbers assets, and the variable is
            ' reused for the licence query further down.
            strSQL = "SELECT AssetID, SMSID FROM tbl_IxvadorAssets WHERE AssetTypeID = 26 ORDER BY SMSID"
            dstSMSSoftwareGroup = SqlHelper.ExecuteDataset(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)

            'Check For Software Products With A ProductID No Longer Recorded In IxvadorAssets
            For i = 0 To dstSMSComputerSoftware.Tables(0).Rows.Count - 1      'Enumerate Records Of Software Product Table (Transformed From SMS Managed Software)
                intIxvadorAssetExceptionID = 0
                If IsDBNull(dstSMSComputerSoftware.Tables(0).Rows.Item(i)("ProductID")) = False Then
                    intSMSID = dstSMSComputerSoftware.Tables(0).Rows.Item(i)("ProductID")
                    If IsDBNull(dstSMSComputerSoftware.Tables(0).Rows.Item(i)("CompanyName")) = False Then strCompanyName = dstSMSComputerSoftware.Tables(0).Rows.Item(i)("CompanyName") Else strCompanyName = ""
                    If IsDBNull(dstSMSComputerSoftware.Tables(0).Rows.Item(i)("ProductName")) = False Then strProductName = dstSMSComputerSoftware.Tables(0).Rows.Item(i)("ProductName") Else strProductName = ""
                    If IsDBNull(dstSMSComputerSoftware.Tables(0).Rows.Item(i)("ProductVersion")) = False Then strProductVersion = dstSMSComputerSoftware.Tables(0).Rows.Item(i)("ProductVersion") Else strProductVersion = ""
                    ' A null language becomes -1 here, which stops the details match below; the -1
                    ' is still passed to AddSMSSoftwareToIxvadorAssets and stored as LocaleID.
                    If IsDBNull(dstSMSComputerSoftware.Tables(0).Rows.Item(i)("ProductLanguage")) = False Then intProductLanguage = dstSMSComputerSoftware.Tables(0).Rows.Item(i)("ProductLanguage") Else intProductLanguage = -1
                    blnFound = False
                    strSQL = "SMSID = " & intSMSID.ToString
                    ' DataTable.Select with a filter such as "SMSID = 42" returns every snapshot
                    ' row for that ID; only the first is used.
                    drwSMSID = dstSMSSoftwareGroup.Tables(0).Select(strSQL)         'Comparing PC In IxvadorAssets To SMS_Software_Group Table
                    If drwSMSID.Length <> 0 Then
                        blnFound = True
                        drwSMSSoftwareGroup = drwSMSID.GetValue(0)      'Set Row To Current Matched Row
                        ' Column 0 is AssetID from the snapshot query; a null value gives 0, but
                        ' the product still counts as found and gets no new asset.
                        If IsDBNull(drwSMSSoftwareGroup(0)) = False Then intAssetID = drwSMSSoftwareGroup(0) Else intAssetID = 0
                    End If
                    drwSMSSoftwareGroup = Nothing
                    drwSMSID = Nothing
                    ' Not known by ID, so the code tries to recognise the same product under an
                    ' older SMSID by company, display name and language, then carries the existing
                    ' asset over with UpdateSMSID instead of creating a second one.
                    If blnFound = False Then
                        intAssetID = -99
                        intSMSProductID = -99
                        ' A product with unknown language (-1) is never matched by details, so it
                        ' always gets a new asset.
                        If intProductLanguage <> -1 Then
                            intAssetID = ExistsInIxvadorAssetsByDetails(strCompanyName, strProductName, strProductVersion, intProductLanguage)
                            If intAssetID <> -99 Then
                                intSMSProductID = GetSMSID(intAssetID)
                            End If
                        End If
                        If intAssetID <> -99 Then
                            Logging.WriteToLogFile(strDebugLogFileName, Now & ">> IxvadorAsset ID: " & intAssetID.ToString & " - SMS Managed Software SMSID (" & intSMSID.ToString & ") Changed. About To Determine Previous SMSID")
                            ' A details match is not enough on its own: the matched asset must
                            ' also hold an SMSID, because UpdateSMSID works by replacing the old
                            ' ID.
                            If intSMSProductID <> -99 Then
                                Logging.WriteToLogFile(strDebugLogFileName, Now & ">> IxvadorAsset ID: " & intAssetID.ToString & " - SMS Managed Software SMSID Changed From " & intSMSProductID.ToString & " to " & intSMSID.ToString)
                                ' Only a successful UpdateSMSID marks the product as found; if it
                                ' fails, or the asset had no SMSID, the block below still creates
                                ' a new asset and raises exception 6.
                                If UpdateSMSID(intSMSProductID, intSMSID) Then
                                    blnFound = True
                                End If
                            Else
                                Logging.WriteToLogFile(strDebugLogFileName, Now & ">> IxvadorAsset ID: " & intAssetID.ToString & " No Previous SMSID")
                            End If
                        End If
                    End If
                    If blnFound = False Then
                        intIxvadorAssetExceptionID = 6  '6 = SMS Software New
                        intAssetID = AddSMSSoftwareToIxvadorAssets(intSMSID, strProductName, strProductVersion, strCompanyName, intProductLanguage)
                        ' A template ID of 0 means exception 6 is inactive or has no template, so
                        ' no call is logged; the asset is created either way.
                        intIxvadorAssetTemplateID = GetTemplateByException(intIxvadorAssetExceptionID, dstIxvadorAssetException)
                        If intIxvadorAssetTemplateID <> 0 And DisableExceptionLogging = False Then
                            LogException(intAssetID, intIxvadorAssetTemplateID, "")
                        End If
                    End If
                End If
            Next
            dstSMSComputerSoftware.Dispose()
            dstSMSComputerSoftware = Nothing

            'Get SMS Products With License Monitoring
            strSQL = "SELECT tbl_IxvadorAsset_SMS_Software.AssetID, tbl_IxvadorAsset_SMS_Software.Licenses, tbl_IxvadorAsset_SMS_Software.LicensesDetected, tbl_IxvadorAsset_SMS_Software.LicenseFiles, tbl_IxvadorAssets.SMSID, tbl_IxvadorAsset_SMS_Software_Noise.NoiseFilterID, tbl_IxvadorAsset_SMS_Software.CheckLicenses FROM tbl_IxvadorAsset_SMS_Software INNER JOIN tbl_IxvadorAssets ON tbl_IxvadorAsset_SMS_Software.AssetID = tbl_IxvadorAssets.AssetID LEFT OUTER JOIN tbl_IxvadorAsset_SMS_Software_Noise ON tbl_IxvadorAsset_SMS_Software.AssetID = tbl_IxvadorAsset_SMS_Software_Noise.AssetID"
            If blnMonitorAllSoftwareLicenses = False Then strSQL = strSQL & " WHERE tbl_IxvadorAsset_SMS_Software.CheckLicenses = 1"
            strSQL = strSQL & " ORDER BY tbl_IxvadorAsset_SMS_Software.AssetID"
            dstSMSSoftwareGroup.Tables.Clear()
            dstSMSSoftwareGroup = SqlHelper.ExecuteDataset(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)
            blnUpdateCheck = False
            If dstSMSSoftwareGroup.Tables.Count > 0 Then
                For i = 0 To dstSMSSoftwareGroup.Tables(0).Rows.Count - 1
                    intNumCalcLicenses = 0
                    blnUpdateCheck = False
                    If IsDBNull(dstSMSSoftwareGroup.Tables(0).Rows(i)("AssetID")) = False Then intAssetID = dstSMSSoftwareGroup.Tables(0).Rows(i)("AssetID") Else intAssetID = 0
                    If IsDBNull(dstSMSSoftwareGroup.Tables(0).Rows(i)("SMSID")) = False Then intSMSID = dstSMSSoftwareGroup.Tables(0).Rows(i)("SMSID") Else intSMSID = 0
                    ' A null expected count becomes 0, so any detected use of a checked product
                    ' can exceed it.
                    If IsDBNull(dstSMSSoftwareGroup.Tables(0).Rows(i)("Licenses")) = False Then intNumLicenses = dstSMSSoftwareGroup.Tables(0).Rows(i)("Licenses") Else intNumLicenses = 0
                    If IsDBNull(dstSMSSoftwareGroup.Tables(0).Rows(i)("NoiseFilterID")) = False Then intNoiseFilterID = dstSMSSoftwareGroup.Tables(0).Rows(i)("NoiseFilterID") Else intNoiseFilterID = 0
                    If IsDBNull(dstSMSSoftwareGroup.Tables(0).Rows(i)("LicenseFiles")) = False Then strLicenseFiles = dstSMSSoftwareGroup.Tables(0).Rows(i)("LicenseFiles") Else strLicenseFiles = ""
                    If IsDBNull(dstSMSSoftwareGroup.Tables(0).Rows(i)("CheckLicenses")) = False Then blnUpdateCheck = dstSMSSoftwareGroup.Tables(0).Rows(i)("CheckLicenses") Else blnUpdateCheck = False
                    ' Products without LicenseFiles are skipped entirely, so their
                    ' LicensesDetected keeps whatever value it had before this run.
                    If strLicenseFiles <> "" Then
                        strLicenseFilesListing = Split(strLicenseFiles, ",")                            'Split License Files Into Array
                        ' UBound gives the last index, not the count: "a.exe, b.exe" splits into
                        ' two entries, UBound is 1, and the loop below runs for j = 0 and 1.
                        intNumLicenseFiles = UBound(strLicenseFilesListing)                             'Get Number Of License Files In Array
                        strSoftwareAdded = ""
                        lstFileParameters = New List(Of SqlParameter)
                        strSQL = "SELECT FileId FROM SoftwareFile_TMP WHERE (ProductId = " & intSMSID.ToString & ") AND (FileName IN("
                        ' Each file name becomes its own parameter, @FileName0, @FileName1 and so
                        ' on, trimmed of spaces around the commas. The example gives FileName
                        ' IN(@FileName0, @FileName1) with values "a.exe" and "b.exe"; an empty
                        ' entry, such as one after a trailing comma, becomes an empty-string
                        ' parameter.
                        For j = 0 To intNumLicenseFiles
                            If strSoftwareAdded = "" Then
                                strSoftwareAdded = "@FileName" & j.ToString
                            Else
                                strSoftwareAdded = strSoftwareAdded & ", @FileName" & j.ToString
                            End If
                            lstFileParameters.Add(New SqlParameter("@FileName" & j.ToString, strLicenseFilesListing(j).Trim))
                        Next
                        strSQL = strSQL & strSoftwareAdded & "))"
                        dstLicenseFiles = New DataSet
                        dstLicenseFiles = SqlHelper.ExecuteDataset(strIxvadorAssetsConnectionString, CommandType.Text, strSQL, lstFileParameters.ToArray)
                        If dstLicenseFiles.Tables.Count > 0 Then
                            ' When none of the listed files exists in SoftwareFile_TMP for this
                            ' product, no count is taken and the stored detected value is left
                            ' unchanged.
                            If dstLicenseFiles.Tables(0).Rows.Count <> 0 Then
                                strSoftwareAdded = ""
                                ' Counts distinct clients that hold any of the matched files for
                                ' this product, so a client with both a.exe and b.exe counts once.
                                ' strSoftwareAdded is reused to build the list from database
                                ' FileId values, for example IN(5, 9).
                                strSQL = "SELECT COUNT(DISTINCT ClientId) AS NumLicenses FROM SoftwareInventory_TMP WHERE (ProductId = " & intSMSID.ToString & ") AND (FileId IN("
                                For j = 0 To dstLicenseFiles.Tables(0).Rows.Count - 1
                                    If strSoftwareAdded = "" Then
                                        strSoftwareAdded = dstLicenseFiles.Tables(0).Rows(j).Item("FileId")
                                    Else
                                        strSoftwareAdded = strSoftwareAdded & ", " & dstLicenseFiles.Tables(0).Rows(j).Item("FileId")
                                    End If
                                Next
                                strSQL = strSQL & strSoftwareAdded & "))"
                                dtrDatareader = SqlHelper.ExecuteReader(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)
                                If dtrDatareader.Read Then
                                    If IsDBNull(dtrDatareader("NumLicenses")) = False Then
                                        intNumCalcLicenses = dtrDatareader("NumLicenses")
                                        ' The count is stored in mode 1 before any comparison,
                                        ' because the software group totals later in this run add
                                        ' up these stored values.
                                        SetDetectedLicenses(intAssetID, intNumCalcLicenses, 1)
                                    End If
                                End If
                                dtrDatareader.Close()
                                dtrDatareader = Nothing
                                ' Only a strictly greater count exceeds: 10 expected and 12
                                ' detected raises "Licenses Exceeded (Expected: 10 | Detected:
                                ' 12)", while 10 and 10 does not. Products inside a software group
                                ' are skipped here because their use is judged by the group total
                                ' after the commit package.
                                If intNumCalcLicenses > intNumLicenses And blnUpdateCheck = True Then
                                    If IsSoftwareGroupMember(intAssetID) = False Then
                                        strException = "Licenses Exceeded (Expected: " & intNumLicenses.ToString & " | Detected: " & intNumCalcLicenses.ToString & ")"
                                        intIxvadorAssetExceptionID = 9  '9 = Software Usage
                                        intIxvadorAssetTemplateID = GetTemplateByException(intIxvadorAssetExceptionID, dstIxvadorAssetException)
                                        ' Unlike the added and removed reports, which accept
                                        ' NoiseFilterID 1 or 2, this exception needs NoiseFilterID
                                        ' to be exactly 1.
                                        If intIxvadorAssetTemplateID <> 0 And DisableExceptionLogging = False And intNoiseFilterID = 1 Then
                                            LogException(intAssetID, intIxvadorAssetTemplateID, strException)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        dstLicenseFiles.Dispose()
                        dstLicenseFiles = Nothing
                    End If
                Next
            End If

            dstSMSSoftwareGroup.Dispose()
            dstSMSSoftwareGroup = Nothing

            'Get IxvadorAssets SMS Computers By SMSID
            dstSQLRecords = New DataSet
            ' Computers are assets of types 21, 23 and 24. Their SMSID is compared with ClientId
            ' in the inventory and is read into intSMSProductID, which in this loop holds a client
            ' ID, not a product ID.
            strSQL = "SELECT AssetID, SMSID FROM tbl_IxvadorAssets WHERE AssetTypeID IN (21, 23, 24) ORDER BY SMSID"
            dstSQLRecords = SqlHelper.ExecuteDataset(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)

            'Add Added And Removed Software For Each IxvadorAssets SMS PC
            If dstSQLRecords.Tables.Count > 0 Then
                If dstSQLRecords.Tables(0).Rows.Count <> 0 Then
                    For i = 0 To dstSQLRecords.Tables(0).Rows.Count - 1             'Enumerate Records From IxvadorAssets Table
                        If IsDBNull(dstSQLRecords.Tables(0).Rows(i)("AssetID")) = False Then intAssetID = dstSQLRecords.Tables(0).Rows(i)("AssetID") Else intAssetID = 0
                        If IsDBNull(dstSQLRecords.Tables(0).Rows(i)("SMSID")) = False Then intSMSProductID = dstSQLRecords.Tables(0).Rows(i)("SMSID") Else intSMSProductID = 0
                        ' Computers without an SMSID, where null reads as 0, get no added or
                        ' removed report.
                        If intSMSProductID <> 0 Then

                            'Get Added Software
                            dstSMSAddedSoftware = New DataSet
                            ' Products on this client in SoftwareInventory_TMP, joined to their
                            ' type 26 asset and optional noise row. The WHERE on AssetTypeID
                            ' discards rows the outer joins left without an asset, so a product
                            ' with no software asset is never reported.
                            strSQL = "SELECT DISTINCT TOP 100 PERCENT dbo.SoftwareInventory_TMP.ProductId, dbo.SoftwareProduct_TMP.ProductName, dbo.tbl_IxvadorAssets.AssetID, dbo.tbl_IxvadorAsset_SMS_Software_Noise.NoiseFilterID " & _
                                     "FROM dbo.tbl_IxvadorAsset_SMS_Software_Noise RIGHT OUTER JOIN dbo.tbl_IxvadorAssets ON dbo.tbl_IxvadorAsset_SMS_Software_Noise.AssetID = dbo.tbl_IxvadorAssets.AssetID RIGHT OUTER JOIN dbo.SoftwareInventory_TMP INNER JOIN dbo.SoftwareProduct_TMP ON dbo.SoftwareInventory_TMP.ProductId = dbo.SoftwareProduct_TMP.ProductId ON dbo.tbl_IxvadorAssets.SMSID = dbo.SoftwareInventory_TMP.ProductId " & _
                                     "WHERE (dbo.SoftwareInventory_TMP.ClientId = " & intSMSProductID.ToString & ") AND (dbo.tbl_IxvadorAssets.AssetTypeID = 26) ORDER BY dbo.SoftwareInventory_TMP.ProductId"
                            dstSMSAddedSoftware = SqlHelper.ExecuteDataset(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)

                            'Get Removed Software
                            dstSMSRemovedSoftware = New DataSet
                            ' The same query on SoftwareInventory and SoftwareProduct without the
                            ' _TMP suffix; the commit package has not run yet, so the two result
                            ' sets are compared as new against current.
                            strSQL = "SELECT DISTINCT TOP 100 PERCENT dbo.SoftwareInventory.ProductId, dbo.SoftwareProduct.ProductName, dbo.tbl_IxvadorAssets.AssetID, dbo.tbl_IxvadorAsset_SMS_Software_Noise.NoiseFilterID " & _
                                     "FROM dbo.tbl_IxvadorAsset_SMS_Software_Noise RIGHT OUTER JOIN dbo.tbl_IxvadorAssets ON dbo.tbl_IxvadorAsset_SMS_Software_Noise.AssetID = dbo.tbl_IxvadorAssets.AssetID RIGHT OUTER JOIN dbo.SoftwareInventory INNER JOIN dbo.SoftwareProduct ON dbo.SoftwareInventory.ProductId = dbo.SoftwareProduct.ProductId ON dbo.tbl_IxvadorAssets.SMSID = dbo.SoftwareInventory.ProductId " & _
                                     "WHERE (dbo.SoftwareInventory.ClientId = " & intSMSProductID.ToString & ") And (dbo.tbl_IxvadorAssets.AssetTypeID = 26) ORDER BY dbo.SoftwareInventory.ProductId"
                            dstSMSRemovedSoftware = SqlHelper.ExecuteDataset(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)

                            strSoftwareAdded = ""
                            'Check For Added Records Limited To Noise Filter Products
                            For j = 0 To dstSMSAddedSoftware.Tables(0).Rows.Count - 1
                                If IsDBNull(dstSMSAddedSoftware.Tables(0).Rows.Item(j)("ProductId")) = False Then intSMSID = dstSMSAddedSoftware.Tables(0).Rows.Item(j)("ProductId") Else intSMSID = 0
                                If IsDBNull(dstSMSAddedSoftware.Tables(0).Rows.Item(j)("ProductName")) = False Then strProductName = dstSMSAddedSoftware.Tables(0).Rows.Item(j)("ProductName") Else strProductName = ""
                                If IsDBNull(dstSMSAddedSoftware.Tables(0).Rows.Item(j)("NoiseFilterID")) = False Then intNoiseFilterID = dstSMSAddedSoftware.Tables(0).Rows.Item(j)("NoiseFilterID") Else intNoiseFilterID = 0
                                blnFound = False
                                strSQL = "ProductId = " & intSMSID.ToString
                                ' A product present in both sets is unchanged and not reported.
                                ' Example: _TMP products {1, 2, 3} against current {2, 3, 4} give
                                ' 1 as added and 4 as removed, each only if its NoiseFilterID is 1
                                ' or 2.
                                drwSMSID = dstSMSRemovedSoftware.Tables(0).Select(strSQL)          'Compare Added Software With Removed
                                If drwSMSID.Length <> 0 Then
                                    blnFound = True
                                ElseIf intNoiseFilterID = 1 Or intNoiseFilterID = 2 Then
                                    ' Names are joined with HTML line breaks because the list is
                                    ' placed inside the exception message below.
                                    strSoftwareAdded = strSoftwareAdded & strProductName & "<br />"
                                End If
                                drwSMSSoftwareGroup = Nothing
                                drwSMSID = Nothing
                            Next

                            If strSoftwareAdded <> "" Then
                                intIxvadorAssetExceptionID = 7  '7 = Software Added
                                intIxvadorAssetTemplateID = GetTemplateByException(intIxvadorAssetExceptionID, dstIxvadorAssetException)
                                If intIxvadorAssetTemplateID <> 0 And DisableExceptionLogging = False Then
                                    strException = "The following software products have been added:<br /><br />" & strSoftwareAdded
                                    ' The report is raised against the computer's AssetID from the
                                    ' outer loop, not against any software asset.
                                    LogException(intAssetID, intIxvadorAssetTemplateID, strException)
                                End If
                            End If

                            strSoftwareRemoved = ""
                            'Check For Removed Records
                            For j = 0 To dstSMSRemovedSoftware.Tables(0).Rows.Count - 1
                                If IsDBNull(dstSMSRemovedSoftware.Tables(0).Rows.Item(j)("ProductId")) = False Then intSMSID = dstSMSRemovedSoftware.Tables(0).Rows.Item(j)("ProductId") Else intSMSID = 0
                                If IsDBNull(dstSMSRemovedSoftware.Tables(0).Rows.Item(j)("ProductName")) = False Then strProductName = dstSMSRemovedSoftware.Tables(0).Rows.Item(j)("ProductName") Else strProductName = ""
                                If IsDBNull(dstSMSRemovedSoftware.Tables(0).Rows.Item(j)("NoiseFilterID")) = False Then intNoiseFilterID = dstSMSRemovedSoftware.Tables(0).Rows.Item(j)("NoiseFilterID") Else intNoiseFilterID = 0
                                blnFound = False
                                strSQL = "ProductId = " & intSMSID.ToString
                                drwSMSID = dstSMSAddedSoftware.Tables(0).Select(strSQL)                'Compare Removed Software With Added
                                If drwSMSID.Length <> 0 Then
                                    blnFound = True
                                ElseIf intNoiseFilterID = 1 Or intNoiseFilterID = 2 Then
                                    strSoftwareRemoved = strSoftwareRemoved & strProductName & "<br />"
                                End If
                                drwSMSSoftwareGroup = Nothing
                                drwSMSID = Nothing
                            Next

                            If strSoftwareRemoved <> "" Then
                                intIxvadorAssetExceptionID = 8  '8 = Software Removed
                                intIxvadorAssetTemplateID = GetTemplateByException(intIxvadorAssetExceptionID, dstIxvadorAssetException)
                                If intIxvadorAssetTemplateID <> 0 And DisableExceptionLogging = False Then
                                    strException = "The following software products have been removed:<br /><br />" & strSoftwareRemoved
                                    LogException(intAssetID, intIxvadorAssetTemplateID, strException)
                                End If
                            End If

                            dstSMSAddedSoftware.Dispose()
                            dstSMSAddedSoftware = Nothing
                            dstSMSRemovedSoftware.Dispose()
                            dstSMSRemovedSoftware = Nothing
                        End If
                    Next
                End If
            End If

            dstSQLRecords.Dispose()
            dstSQLRecords = Nothing

            'Run DTS Package (Commit Changes From Linked SMS Tables To VerasAssets Tables)
            If objSystemTools.ExecuteDTSPackage("Commit_Software_Data_SMS_To_IxvadorAssets", strDTSServer, strDTSUsername, strDTSPassword, DTSExecutionMode.Server) = False Then
                strTemp = objSystemTools.DTSErrorMessage
                Logging.WriteToLogFile(strDebugLogFileName, Now & ">> DTS Package Failed: Commit_Software_Data_SMS_To_IxvadorAssets" & strTemp)
            Else
                objSystemTools = Nothing

                'Check Software Groups Exceptions
                dstSQLRecords = New DataSet
                ' Software groups are type 29 assets whose group row has CheckLicenses = 1;
                ' MonitorAllSoftwareLicenses does not widen this query.
                strSQL = "SELECT tbl_IxvadorAssets.AssetID, tbl_IxvadorAsset_SMS_Software_Group.Licenses FROM tbl_IxvadorAssets INNER JOIN tbl_IxvadorAsset_SMS_Software_Group ON tbl_IxvadorAssets.AssetID = tbl_IxvadorAsset_SMS_Software_Group.AssetID WHERE (tbl_IxvadorAssets.AssetTypeID = 29) AND (tbl_IxvadorAsset_SMS_Software_Group.CheckLicenses = 1)"
                dstSQLRecords = SqlHelper.ExecuteDataset(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)
                For i = 0 To dstSQLRecords.Tables(0).Rows.Count - 1
                    If IsDBNull(dstSQLRecords.Tables(0).Rows(i)("AssetID")) = False Then
                        intAssetID = dstSQLRecords.Tables(0).Rows(i)("AssetID")
                        ' Adds up the LicensesDetected values the per-product step stored earlier
                        ' in this run. Example: members detected at 4 and 7 give 11, and with
                        ' Licenses 10 the group raises an exceeded exception.
                        intTotalSoftwareGroupLicenses = GetTotalSoftwareGroupLicenses(intAssetID)       'Get Assets Total Software Detected License Count
                        If IsDBNull(dstSQLRecords.Tables(0).Rows(i)("Licenses")) = False Then intNumLicenses = dstSQLRecords.Tables(0).Rows(i)("Licenses") Else intNumLicenses = 0
                        ' The total is stored in mode 2 for every checked group, whether or not it
                        ' exceeds the limit, and there is no noise-filter test at group level.
                        SetDetectedLicenses(intAssetID, intTotalSoftwareGroupLicenses, 2)
                        If intTotalSoftwareGroupLicenses > intNumLicenses Then
                            strException = "Licenses Exceeded (Expected: " & intNumLicenses.ToString & " | Detected: " & intTotalSoftwareGroupLicenses.ToString & ")"
                            intIxvadorAssetExceptionID = 9  '9 = Software Usage
                            intIxvadorAssetTemplateID = GetTemplateByException(intIxvadorAssetExceptionID, dstIxvadorAssetException)
                            If intIxvadorAssetTemplateID <> 0 And DisableExceptionLogging = False Then
                                LogException(intAssetID, intIxvadorAssetTemplateID, strException)
                            End If
                        End If
                    End If
                Next
                dstSQLRecords.Dispose()
                dstSQLRecords = Nothing
                dstIxvadorAssetException.Dispose()
                dstIxvadorAssetException = Nothing
                Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Software Synchronisation Complete")
                blnReturn = True
                Return blnReturn
            End If
        End If

    End Function

    ''' <summary>
    ''' Adds up LicensesDetected over the type 26 assets whose AssetPID is the group, counting only
    ''' members with CheckLicenses = 1. SUM gives null when no member qualifies, and that becomes 0.
    ''' Values are whatever was last stored, so a member the licence step skipped contributes its
    ''' older count.
    ''' </summary>
    Public Function GetTotalSoftwareGroupLicenses(ByVal intAssetPID As Integer) As Integer

        Dim intNumLicenses As Integer = 0
        Dim strSQL As String
        Dim dtrDatareader As SqlDataReader

        strSQL = "SELECT SUM(tbl_IxvadorAsset_SMS_Software.LicensesDetected) AS TotalDetected FROM tbl_IxvadorAssets INNER JOIN tbl_IxvadorAsset_SMS_Software ON tbl_IxvadorAssets.AssetID = tbl_IxvadorAsset_SMS_Software.AssetID WHERE (tbl_IxvadorAssets.AssetPID = " & intAssetPID.ToString & ") AND (tbl_IxvadorAssets.AssetTypeID = 26) AND (tbl_IxvadorAsset_SMS_Software.CheckLicenses = 1)"
        dtrDatareader = SqlHelper.ExecuteReader(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)
        If dtrDatareader.Read Then
            If IsDBNull(dtrDatareader("TotalDetected")) = False Then intNumLicenses = dtrDatareader("TotalDetected") Else intNumLicenses = 0
        End If
        dtrDatareader.Close()
        dtrDatareader = Nothing

        Return intNumLicenses

    End Function

    ''' <summary>
    ''' Creates one software asset: it takes a new AssetID from Get_NewIxvadorAsset, fills in the
    ''' details and saves them with SetAssetDetails. AssetPID is 0, so a new product belongs to no
    ''' software group and IsSoftwareGroupMember reports False for it until it is given a parent.
    ''' The language is stored as LocaleID unchanged, including 0 or -1, and the ID reserved before
    ''' saving is returned.
    ''' </summary>
    Public Function AddSMSSoftwareToIxvadorAssets(ByVal intSMSID As Integer, ByVal strProductName As String, ByVal strProductVersion As String, ByVal strCompanyName As String, ByVal intProductLanguage As Integer) As Integer

        'Create New IxvadorAssets Software Record And Add SMS Properties
        Dim intAssetID As Integer
        Dim objNewIxvadorAsset As IxvadorAssetDetails
        Dim objZenleVioSystemTools As New ZenleVioSystemTools

        'Set Object Properties
        objZenleVioSystemTools.ConnectionString = strIxvadorAssetsConnectionString
        intAssetID = objZenleVioSystemTools.Get_NewIxvadorAsset

        'Set Object Properties
        objNewIxvadorAsset = New IxvadorAssetDetails
        objNewIxvadorAsset.ConnectionString = strIxvadorAssetsConnectionString
        objNewIxvadorAsset.AssetID = intAssetID
        objNewIxvadorAsset.AssetPID = 0
        objNewIxvadorAsset.SiteID = intSiteID
        ' Must stay in step with the display name built in ExistsInIxvadorAssetsByDetails, or
        ' later matches by details fail.
        If strProductVersion <> "" Then strProductName = strProductName & " (" & strProductVersion & ")"
        objNewIxvadorAsset.AssetDisplayID = strProductName
        objNewIxvadorAsset.Model = ""
        ' GetAssetManufacturerID may insert a new manufacturer row as a side effect.
        objNewIxvadorAsset.AssetManufacturerID = GetAssetManufacturerID(strCompanyName)
        objNewIxvadorAsset.SMSID = intSMSID
        objNewIxvadorAsset.AssetTypeID = 26
        objNewIxvadorAsset.LocaleID = intProductLanguage
        objNewIxvadorAsset.SetAssetDetails()
        objNewIxvadorAsset = Nothing
        objZenleVioSystemTools = Nothing

        Return intAssetID

    End Function

    ''' <summary>
    ''' Raises a call for an asset from a template. It copies this object's connection, web, proxy
    ''' and region settings into a new ZenleVioSystemTools, loads the asset's details and passes
    ''' them with strSystemMessage to LogCallByTemplate. Only a non-zero call ID is linked back to
    ''' the asset through AddAssetToCall with this object's SiteID. The call ID is returned, and
    ''' every caller in this class ignores it.
    ''' </summary>
    Public Function LogException(ByVal intAssetID As Integer, ByVal intTemplateID As Integer, ByVal strSystemMessage As String) As Integer

        Dim intCallID As Integer
        Dim objAssetDetails As IxvadorAssetDetails
        Dim objSystemTools As ZenleVioSystemTools = New ZenleVioSystemTools

        'Set Object Properties
        objSystemTools.ConnectionString = strIxvadorAssetsConnectionString
        objSystemTools.URL = strURL
        objSystemTools.ProxyDomain = strProxyDomain
        objSystemTools.ProxyUsername = strProxyUsername
        objSystemTools.ProxyPassword = strProxyPassword
        objSystemTools.ProxyPort = strProxyPort
        objSystemTools.ProxyURL = strProxyURL
        objSystemTools.Username = strUsername
        objSystemTools.Domain = strDomain
        objSystemTools.Password = strPassword
        objSystemTools.Timeout = intTimeout
        objSystemTools.Region = intRegionID
        objAssetDetails = New IxvadorAssetDetails
        objAssetDetails.ConnectionString = strIxvadorAssetsConnectionString
        objAssetDetails.AssetID = intAssetID
        objAssetDetails.GetAssetDetails()
        intCallID = objSystemTools.LogCallByTemplate(intTemplateID, objAssetDetails, strSystemMessage)
        If intCallID <> 0 Then objAssetDetails.AddAssetToCall(intCallID, intAssetID, intSiteID)
        objAssetDetails = Nothing
        objSystemTools = Nothing

        Return intCallID

    End Function

    ''' <summary>
    ''' Turns an exception ID into the template to log with, or 0 meaning no call. It searches the
    ''' preloaded exception rows in memory and uses the first match. Example: a row with
    ''' AssetExceptionID 9, TemplateID 14 and Status 1 gives 14; Status 0 or null gives 0; no row
    ''' gives 0. The dataset must hold at least one table with these columns, as the one
    ''' SynchroniseSoftware loads does.
    ''' </summary>
    Public Function GetTemplateByException(ByVal intAssetExceptionID As Integer, ByVal objAssetExceptions As DataSet) As Integer

        Dim blnIsDisabled As Boolean = False
        Dim drwExceptions() As DataRow
        Dim intTemplateID As Integer
        Dim strSQL As String

        strSQL = "AssetExceptionID = " & intAssetExceptionID.ToString
        drwExceptions = objAssetExceptions.Tables(0).Select(strSQL)                                             'Search Existing Exceptions For Match
        If drwExceptions.Length <> 0 Then
            ' A null TemplateID gives 0 even when the exception is active, which callers also
            ' treat as no call.
            If IsDBNull(drwExceptions(0).Item("TemplateID")) = False Then intTemplateID = drwExceptions(0).Item("TemplateID") Else intTemplateID = 0
            If IsDBNull(drwExceptions(0).Item("Status")) = False Then
                ' A template is returned only when Status is non-null and true.
                If CBool(drwExceptions(0).Item("Status")) = False Then                                          'If No Template Or Exception Inactive Then Set Template As Requiring No Call Log
                    blnIsDisabled = True
                Else
                    blnIsDisabled = False
                End If
            Else
                blnIsDisabled = True
            End If
        Else
            intTemplateID = 0
        End If
        If blnIsDisabled = True Then intTemplateID = 0

        Return intTemplateID

    End Function

    ''' <summary>
    ''' Stores a detected licence count: mode 1 writes tbl_IxvadorAsset_SMS_Software and mode 2
    ''' writes tbl_IxvadorAsset_SMS_Software_Group. Update errors are swallowed, so the result is
    ''' True only when at least one row changed; an AssetID with no row in the chosen table gives
    ''' False. Both callers in SynchroniseSoftware ignore the result.
    ''' </summary>
    Public Function SetDetectedLicenses(ByVal intAssetID As Integer, ByVal intLicensesDetected As Integer, ByVal intMode As Integer) As Boolean

        Dim intReturn As Integer = 0
        Dim strSQL As String
        Dim blnSuccess As Boolean

        blnSuccess = False

        Select Case intMode
            Case 1 ' Computer Software
                strSQL = "UPDATE tbl_IxvadorAsset_SMS_Software SET LicensesDetected = " & intLicensesDetected.ToString & " WHERE AssetID = " & intAssetID.ToString
            Case 2 ' Software Group
                strSQL = "UPDATE tbl_IxvadorAsset_SMS_Software_Group SET LicensesDetected = " & intLicensesDetected.ToString & " WHERE AssetID = " & intAssetID.ToString
        End Select

        Try
            intReturn = SqlHelper.ExecuteNonQuery(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)
        Catch exException As Exception
            ' Do nothing
        End Try

        If intReturn > 0 Then blnSuccess = True
        Return blnSuccess

    End Function

    ''' <summary>
    ''' True when the asset's parent, its AssetPID, is an asset of type 29, the type
    ''' SynchroniseSoftware treats as a software group. It takes two lookups, the parent ID and then
    ''' the parent's type. A missing asset, a null or 0 parent, or a parent of any other type gives
    ''' False.
    ''' </summary>
    Public Function IsSoftwareGroupMember(ByVal intAssetID As Integer) As Boolean

        Dim blnReturn As Boolean = False
        Dim intAssetPID As Integer
        Dim strSQL As String
        Dim dtrDatareader As SqlDataReader
        Dim intAssetTypeID As Integer

        strSQL = ""

        strSQL = "SELECT AssetPID FROM tbl_IxvadorAssets WHERE AssetID = " & intAssetID.ToString
        dtrDatareader = SqlHelper.ExecuteReader(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)
        If dtrDatareader.Read Then
            If IsDBNull(dtrDatareader("AssetPID")) = False Then intAssetPID = dtrDatareader("AssetPID") Else intAssetPID = 0
        End If
        dtrDatareader.Close()

        ' 0 is the parent value AddSMSSoftwareToIxvadorAssets assigns, so newly created products
        ' skip the second query.
        If intAssetPID <> 0 Then
            strSQL = "SELECT AssetTypeID FROM tbl_IxvadorAssets WHERE AssetID = " & intAssetPID.ToString
            dtrDatareader = SqlHelper.ExecuteReader(strIxvadorAssetsConnectionString, CommandType.Text, strSQL)
            If dtrDatareader.Read Then
                If IsDBNull(dtrDatareader("AssetTypeID")) = False Then
                    intAssetTypeID = dtrDatareader("AssetTypeID")
                    If intAssetTypeID = 29 Then blnReturn = True
                End If
            End If
            dtrDatareader.Close()
        End If
        dtrDatareader = Nothing

        Return blnReturn

    End Function

#End Region

End Class
