' Tests ZenleVioSystemTools' DTS package runner. The first and third tests open their own StandIns
' and dispose of it at the end; the second opens none. One test checks that a restore undoes a
' change made after the backup. Another checks that argument checks fail before any server is
' used. The third builds a two-step package in msdb and checks both the step report in
' DTSErrorMessage and the exception on a bad login.
Imports System.Data.SqlClient

''' <summary>
''' ZenleVioSystemTools.ExecuteDTSPackage runs a package stored in msdb; CreateBackup and
''' RestoreBackup run the IxvadorAssets backup and restore packages with a SQL Server login.
''' </summary>
Public Class DtsTests

    <Fact>
    Public Sub RestoreUndoesChangesMadeSinceTheBackup()
        Using oStandIns As New StandIns
            Dim oTools As New ZenleVioSystemTools

            Assert.Equal("Backup Complete", oTools.CreateBackup(oStandIns.Server, "sa", StandIns.SaPassword))
            oStandIns.Execute("UPDATE tbl_SystemLabels SET CustomLabel = 'Ticket' WHERE SystemLabel = 'SysLabel1'")
            Assert.Equal("Restore Complete", oTools.RestoreBackup(oStandIns.Server, "sa", StandIns.SaPassword))

            ' Reading back the label from before the backup shows that the restore rolled back the
            ' earlier UPDATE.
            Assert.Equal("Call", oStandIns.Scalar("SELECT CustomLabel FROM tbl_SystemLabels WHERE SystemLabel = 'SysLabel1'"))
        End Using
    End Sub

    <Fact>
    Public Sub LoadsNothingWithoutAServerOrAUserName()
        Dim oTools As New ZenleVioSystemTools

        ' The last argument 0 is DTSExecutionMode.Server. Each rejection puts a tab before its
        ' message.
        Assert.False(oTools.ExecuteDTSPackage("IxvadorAssets_Backup", "", "sa", "x", 0))
        Assert.Equal(vbTab & "Invalid Server Name", oTools.DTSErrorMessage)

        Assert.False(oTools.ExecuteDTSPackage("IxvadorAssets_Backup", "127.0.0.1,1", "", "x", 0))
        Assert.Equal(vbTab & "Invalid Username for SQL Security", oTools.DTSErrorMessage)
    End Sub

    <Fact>
    Public Sub ReportsEachStepFailsOnAFailedStepAndThrowsOnABadLogin()
        Using oStandIns As New StandIns
            oStandIns.Execute("INSERT INTO dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('Tidy', 1, 'Clear links', 'DELETE FROM IxvadorAssets.dbo.tbl_CallAssets')", "msdb")
            ' Step 2 names a table that does not exist, so it fails after step 1 has run and been
            ' reported as succeeded.
            oStandIns.Execute("INSERT INTO dts_PackageSteps (PackageName, StepNo, StepName, StepSQL) VALUES ('Tidy', 2, 'Clear old table', 'DELETE FROM IxvadorAssets.dbo.tbl_NoSuchTable')", "msdb")
            Dim oTools As New ZenleVioSystemTools

            Assert.False(oTools.ExecuteDTSPackage("Tidy", oStandIns.Server, "sa", StandIns.SaPassword, 0))
            Assert.Equal(vbCrLf & "Step [Clear links]  succeeded" & vbCrLf & "Task ""Clear links" & _
                         vbCrLf & "Step [Clear old table]  failed" & vbCrLf & "Task ""Clear old table" & _
                         vbCrLf & "Package [Tidy] failed", oTools.DTSErrorMessage)

            ' A wrong password surfaces as a thrown SqlException, not as a False result with a
            ' message.
            Assert.Throws(Of SqlException)(Function() oTools.ExecuteDTSPackage("Tidy", oStandIns.Server, "sa", "wrong", 0))
        End Using
    End Sub

End Class
