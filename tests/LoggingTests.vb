Imports System.IO
Imports ZenleVio.IxvadorDev

Public Class LoggingTests

    ''' <summary>
    ''' Each call makes a new empty folder under the temp path, with a GUID in its name, so tests do
    ''' not share log or backup files.
    ''' </summary>
    Private Function NewFolder() As String
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "zenlevio-log-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strFolder)
        Return strFolder
    End Function

    <Fact>
    Public Sub AppendsOnlyToAnExistingLog()
        Dim strLog As String = Path.Combine(NewFolder(), "support.log")

        ' WriteToLogFile is expected to write nothing while the log does not exist. Only
        ' CreateLogFile starts a log, and lines then append in call order.
        Logging.WriteToLogFile(strLog, "lost")
        Assert.False(File.Exists(strLog))

        Logging.CreateLogFile(strLog)
        Logging.WriteToLogFile(strLog, "first")
        Logging.WriteToLogFile(strLog, "second")
        Assert.Equal(New String() {"first", "second"}, File.ReadAllLines(strLog))
    End Sub

    <Fact>
    Public Sub RotatesToBakAtTheLimitReplacingTheOldBak()
        Dim strFolder As String = NewFolder()
        Dim strLog As String = Path.Combine(strFolder, "support.log")
        Dim strBak As String = Path.Combine(strFolder, "support.bak")
        File.WriteAllText(strBak, "old backup")

        ' With a limit of 1, a 1023-byte log is left alone. A 1024-byte log is moved over
        ' support.bak, replacing it, and the log restarts empty.
        File.WriteAllText(strLog, New String("x"c, 1023))
        Logging.Check_LogFile(strLog, 1)
        Assert.Equal("old backup", File.ReadAllText(strBak))

        File.WriteAllText(strLog, New String("y"c, 1024))
        Logging.Check_LogFile(strLog, 1)
        Assert.Equal(New String("y"c, 1024), File.ReadAllText(strBak))
        Assert.Equal(0, New FileInfo(strLog).Length)

        ' A log that does not exist is neither rotated nor created.
        Logging.Check_LogFile(Path.Combine(strFolder, "missing.log"), 1)
        Assert.False(File.Exists(Path.Combine(strFolder, "missing.log")))
    End Sub

End Class
