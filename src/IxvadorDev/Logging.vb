' Keeps a size-capped text log that rolls over to a single backup. Call CreateLogFile to start a
' log, because WriteToLogFile only appends to a file that already exists. Check_LogFile only
' replaces the file when it is rolled over.
Imports Microsoft.VisualBasic
Imports System.IO

Namespace IxvadorDev
    Public Class Logging
        Public Shared Function Check_LogFile(ByVal strFilename As String, ByVal intMaxFileSize As Integer)
            If System.IO.File.Exists(strFilename) Then
                Dim intFileSize As Integer
                Dim objStream As System.IO.FileStream

                objStream = New System.IO.FileStream(strFilename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                intFileSize = objStream.Length
                objStream.Close()
                objStream = Nothing
                ' The size is compared in kilobytes, so with a maximum of 100, a 102400-byte file
                ' (exactly 100 KB) rolls over.
                If intFileSize / 1024 >= intMaxFileSize Then
                    ' The backup name swaps the last four characters for ".bak", so "app.log"
                    ' becomes "app.bak". The old backup is deleted first because File.Move throws
                    ' if the target exists.
                    If System.IO.File.Exists(Left(strFilename, Len(strFilename) - 4) & ".bak") Then
                        System.IO.File.Delete(Left(strFilename, Len(strFilename) - 4) & ".bak")
                    End If
                    System.IO.File.Move(strFilename, Left(strFilename, Len(strFilename) - 4) & ".bak")
                    CreateLogFile(strFilename)
                End If
            End If
        End Function
        Public Shared Function CreateLogFile(ByVal strFilename As String)
            Dim objLogWriter As System.IO.StreamWriter = System.IO.File.CreateText(strFilename)
            objLogWriter.Close()
        End Function
        Public Shared Function WriteToLogFile(ByVal strFilename As String, ByVal strLogText As String)
            ' Any error while writing is caught and discarded, so a failed log write never reaches
            ' the caller.
            Try
                If System.IO.File.Exists(strFilename) Then
                    Dim objLogWriter As System.IO.StreamWriter = New System.IO.StreamWriter(strFilename, True)
                    objLogWriter.WriteLine(strLogText)
                    objLogWriter.Close()
                    objLogWriter = Nothing
                End If
            Catch ex As Exception
            End Try
        End Function
    End Class
End Namespace
