' Stand-in for SQL Server's DTS engine (a COM host that can't run here), with only the members
' ZenleVioSystemTools.ExecuteDTSPackage uses. A package is the rows of msdb's dts_PackageSteps
' table on the server (see src/Database/Packages.sql); each step is one SQL batch run on that server.
Namespace DTS

    Public Enum DTSSQLServerStorageFlags
        DTSSQLStgFlag_Default = 0
        DTSSQLStgFlag_UseTrustedConnection = 256
    End Enum

    Public Enum DTSStepExecResult
        DTSStepExecResult_Success = 0
        DTSStepExecResult_Failure = 1
    End Enum

    Public Class [Step]
        Public Name As String
        Public ExecutionResult As DTSStepExecResult = DTSStepExecResult.DTSStepExecResult_Success
        Friend Command As String
    End Class

    Public Class Package
        Public Name As String
        Public ReadOnly Steps As New System.Collections.Generic.List(Of [Step])
        Private _strConnectionString As String

        ''' <summary>
        ''' PackagePassword, PackageGuid, PackageVersionGuid and pVarPersistStgOfHost are ignored
        ''' here; in DTS the GUIDs pick a package and version in msdb and the password opens a
        ''' protected package.
        ''' </summary>
        Public Sub LoadFromSQLServer(ByVal ServerName As String, ByVal ServerUserName As String, ByVal ServerPassword As String, _
                                     ByVal Flags As DTSSQLServerStorageFlags, ByVal PackagePassword As String, ByVal PackageGuid As String, _
                                     ByVal PackageVersionGuid As String, ByVal PackageName As String, ByVal pVarPersistStgOfHost As Object)
            Dim csb As New SqlConnectionStringBuilder
            csb.DataSource = ServerName
            csb.InitialCatalog = "msdb"
            If Flags = DTSSQLServerStorageFlags.DTSSQLStgFlag_UseTrustedConnection Then
                csb.IntegratedSecurity = True
            Else
                csb.UserID = ServerUserName
                csb.Password = ServerPassword
            End If
            _strConnectionString = csb.ConnectionString
            Steps.Clear()
            Using cn As New SqlConnection(_strConnectionString)
                cn.Open()
                Dim cmd As New SqlCommand("SELECT StepName, StepSQL FROM dts_PackageSteps WHERE PackageName = @PackageName ORDER BY StepNo", cn)
                cmd.Parameters.AddWithValue("@PackageName", PackageName)
                Using drd As SqlDataReader = cmd.ExecuteReader()
                    Do While drd.Read()
                        Dim stp As New [Step]
                        stp.Name = CStr(drd("StepName"))
                        stp.Command = CStr(drd("StepSQL"))
                        Steps.Add(stp)
                    Loop
                End Using
            End Using
            If Steps.Count = 0 Then Throw New ApplicationException("The specified DTS package ('" & PackageName & "') does not exist.")
            Name = PackageName
        End Sub

        ' Runs every step; a step that raises an error is marked failed and the rest still run.
        Public Sub Execute()
            For Each stp As [Step] In Steps
                Try
                    Using cn As New SqlConnection(_strConnectionString)
                        cn.Open()
                        Dim cmd As New SqlCommand(stp.Command, cn)
                        cmd.ExecuteNonQuery()
                    End Using
                    stp.ExecutionResult = DTSStepExecResult.DTSStepExecResult_Success
                Catch ex As SqlException
                    stp.ExecutionResult = DTSStepExecResult.DTSStepExecResult_Failure
                End Try
            Next
        End Sub

        Public Sub UnInitialize()
            Steps.Clear()
        End Sub
    End Class

End Namespace
