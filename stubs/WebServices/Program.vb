' Command line host for the SOAP web service stand-ins (SystemService and EmployeeData, see Server.vb):
'   WebServices.exe --port N --connection "CONNSTRING" [--employees FILE]
' The connection string is the Ixvador Assets database's; the employees file defaults to
' employees.xml beside the exe. Runs until killed.
Imports System.IO
Imports System.Threading

Namespace WebServicesStandIn

    Public Module Program

        Public Function Main(ByVal args() As String) As Integer
            Dim intPort As Integer = 0
            Dim strConnection As String = ""
            Dim strEmployees As String = ""
            Dim i As Integer = 0
            Do While i < args.Length
                Select Case args(i).ToLowerInvariant()
                    Case "--port" : i += 1 : If i < args.Length Then intPort = CInt(args(i))
                    Case "--connection" : i += 1 : If i < args.Length Then strConnection = args(i)
                    Case "--employees" : i += 1 : If i < args.Length Then strEmployees = args(i)
                    Case Else
                        Console.Error.WriteLine("Unknown argument: " & args(i))
                        Return Usage()
                End Select
                i += 1
            Loop
            If intPort <= 0 OrElse strConnection = "" Then Return Usage()
            If strEmployees = "" Then strEmployees = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "employees.xml")
            If Not File.Exists(strEmployees) Then
                Console.Error.WriteLine("Employee file not found: " & strEmployees)
                Return 2
            End If

            Dim objServer As New Server(intPort, strConnection, Path.GetFullPath(strEmployees))
            objServer.Start()
            Console.WriteLine("Web services listening: http://127.0.0.1:" & CStr(intPort) & "/SystemService.asmx and http://127.0.0.1:" & CStr(intPort) & "/EmployeeData.asmx (employees: " & Path.GetFullPath(strEmployees) & ")")
            Thread.Sleep(Timeout.Infinite)
            Return 0
        End Function

        Private Function Usage() As Integer
            Console.Error.WriteLine("Usage: WebServices.exe --port N --connection ""CONNSTRING"" [--employees FILE]")
            Return 1
        End Function

    End Module

End Namespace
