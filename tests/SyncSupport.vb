Imports System.Collections.Generic
Imports System.IO
Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' Set-ups shared by the call logging and SMS synchronisation tests: call templates, exception
''' templates, the two synchronisation objects configured as a caller would, and reading rows back.
''' </summary>
Friend Module SyncSupport

    ''' <summary>Each row of the result as its values joined by "|", a null as "".</summary>
    Public Function Rows(ByVal oStandIns As StandIns, ByVal strSQL As String, Optional ByVal strDatabase As String = "IxvadorAssets") As String()
        Dim objTable As DataTable = SqlHelper.ExecuteDataset(oStandIns.ConnectionString(strDatabase), CommandType.Text, strSQL).Tables(0)
        Dim lstRows As New List(Of String)
        For Each objRow As DataRow In objTable.Rows
            Dim lstValues As New List(Of String)
            For Each objValue As Object In objRow.ItemArray
                lstValues.Add(If(IsDBNull(objValue), "", CStr(objValue)))
            Next
            lstRows.Add(String.Join("|", lstValues))
        Next
        Return lstRows.ToArray()
    End Function

    ''' <summary>Saves a template for queue 1, priority 1, keys 1/1/1, assigned to intUserID (0 for nobody).</summary>
    Public Function NewTemplate(ByVal oStandIns As StandIns, ByVal strProblem As String, ByVal strDescription As String, ByVal intUserID As Integer) As Integer
        Dim oTemplate As New CallTemplateDetails
        oTemplate.ConnectionString = oStandIns.ConnectionString()
        oTemplate.TemplateName = strProblem
        oTemplate.Problem = strProblem
        oTemplate.Description = strDescription
        oTemplate.CallTypeID = 1
        oTemplate.ReceivedByID = 3
        oTemplate.PriorityID = 1
        oTemplate.Key1 = 1
        oTemplate.Key2 = 1
        oTemplate.Key3 = 1
        oTemplate.QueueID = 1
        oTemplate.SkillGroupID = 1
        oTemplate.UserID = intUserID
        Return oTemplate.SetCallTemplateDetails()
    End Function

    ''' <summary>
    ''' Enables each exception with its own template, so a raised call reads
    ''' "Exception n: [asset display ID]" with the system message as its description.
    ''' </summary>
    Public Sub EnableExceptions(ByVal oStandIns As StandIns, ByVal ParamArray aintExceptionIDs() As Integer)
        For Each intExceptionID As Integer In aintExceptionIDs
            Dim intTemplateID As Integer = NewTemplate(oStandIns, "Exception " & intExceptionID.ToString & ": [ASSETDISPLAYID]", "[SYSTEMMESSAGE]", 0)
            oStandIns.Execute("UPDATE tbl_IxvadorAsset_Exceptions SET TemplateID = " & intTemplateID.ToString & ", Status = 1 WHERE AssetExceptionID = " & intExceptionID.ToString)
        Next
    End Sub

    ''' <summary>Subjects of the calls logged so far, in order.</summary>
    Public Function CallSubjects(ByVal oStandIns As StandIns) As String()
        Return Rows(oStandIns, "SELECT Subject FROM tbl_Calls ORDER BY Subject")
    End Function

    Public Function NewPCSync(ByVal oStandIns As StandIns) As ManageSMSPCData
        Dim oSync As New ManageSMSPCData
        oSync.IxvadorAssetsConnectionString = oStandIns.ConnectionString()
        oSync.SMSConnectionString = oStandIns.ConnectionString("SMS")
        oSync.DTSServer = oStandIns.Server
        oSync.DTSUsername = "sa"
        oSync.DTSPassword = StandIns.SaPassword
        oSync.URL = oStandIns.WebServicesUrl() & "SystemService.asmx"
        oSync.EmployeeDataURL = oStandIns.WebServicesUrl() & "EmployeeData.asmx"
        oSync.Timeout = 10000
        oSync.DebugLogFileName = NewLogFile()
        Return oSync
    End Function

    Public Function NewSoftwareSync(ByVal oStandIns As StandIns) As ManageSMSSoftware
        Dim oSync As New ManageSMSSoftware
        oSync.IxvadorAssetsConnectionString = oStandIns.ConnectionString()
        oSync.SMSConnectionString = oStandIns.ConnectionString("SMS")
        oSync.DTSServer = oStandIns.Server
        oSync.DTSUsername = "sa"
        oSync.DTSPassword = StandIns.SaPassword
        oSync.URL = oStandIns.WebServicesUrl() & "SystemService.asmx"
        oSync.Timeout = 10000
        oSync.DebugLogFileName = NewLogFile()
        Return oSync
    End Function

    Private Function NewLogFile() As String
        Return Path.Combine(Path.GetTempPath(), "zenlevio-sync-" & Guid.NewGuid().ToString("N") & ".log")
    End Function

End Module
