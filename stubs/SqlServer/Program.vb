' Stand-in for SQL Server: the command line that hosts the TDS server.
' SqlServer.exe --port N --data DIR --password P [--script DB=FILE ...]
Namespace SqlServerStandIn

    ''' <summary>
    ''' Parses options in pairs (an unknown one exits with code 2), loads every --script into its
    ''' database, then starts listening and blocks forever.
    ''' </summary>
    Friend Module Program

        Sub Main(ByVal args() As String)
            Dim intPort As Integer = 1433
            Dim strData As String = "data"
            Dim strPassword As String = ""
            Dim lstScripts As New List(Of String())
            Dim i As Integer = 0
            Do While i < args.Length - 1
                Select Case args(i).ToLowerInvariant()
                    Case "--port" : intPort = CInt(args(i + 1))
                    Case "--data" : strData = args(i + 1)
                    Case "--password" : strPassword = args(i + 1)
                    Case "--script"
                        Dim intEq As Integer = args(i + 1).IndexOf("="c)
                        lstScripts.Add(New String() {args(i + 1).Substring(0, intEq), args(i + 1).Substring(intEq + 1)})
                    Case Else
                        Console.Error.WriteLine("unknown option " & args(i)) : Environment.Exit(2)
                End Select
                i += 2
            Loop
            Dim srv As New Server(intPort, strData, strPassword)
            For Each astrScript As String() In lstScripts
                srv.RunScript(astrScript(0), astrScript(1))
            Next
            srv.Start()
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & intPort.ToString())
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Sub

    End Module

End Namespace
