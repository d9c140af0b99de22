Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the SQL Server stand-in in this process on a free loopback port, with fresh IxvadorAssets,
''' SMS and msdb databases built from the scripts; the web services stand-in on request.
''' </summary>
Public Class StandIns
    Implements IDisposable

    ''' <summary>
    ''' Used both as the server's sa password and in every connection string built below.
    ''' </summary>
    Public Const SaPassword As String = "Test-Pa55"
    Public ReadOnly SqlPort As Integer
    Public ReadOnly DataFolder As String
    Private ReadOnly _objSqlServer As SqlServerStandIn.Server
    Private _objWebServices As WebServicesStandIn.Server
    Private _strWebServicesUrl As String

    ''' <summary>
    ''' Creates a uniquely named data folder and picks a port. It then loads the three databases
    ''' from repository scripts and only then starts the server; msdb is filled from the packages
    ''' script.
    ''' </summary>
    Public Sub New()
        DataFolder = Path.Combine(Path.GetTempPath(), "zenlevio-" & Guid.NewGuid().ToString("N"))
        SqlPort = FreePort()
        _objSqlServer = New SqlServerStandIn.Server(SqlPort, DataFolder, SaPassword)
        _objSqlServer.RunScript("IxvadorAssets", RepoFile("src/Database/IxvadorAssets.sql"))
        _objSqlServer.RunScript("SMS", RepoFile("stubs/SMS/SMS.sql"))
        _objSqlServer.RunScript("msdb", RepoFile("src/Database/Packages.sql"))
        _objSqlServer.Start()
    End Sub

    Public ReadOnly Property Server() As String
        Get
            ' Host and port joined by a comma, the SQL Server form for naming an explicit TCP
            ' port.
            Return "127.0.0.1," & SqlPort.ToString
        End Get
    End Property

    Public Function ConnectionString(Optional ByVal strDatabase As String = "IxvadorAssets") As String
        ' With Pooling=false, closing a connection really closes it on the server, so no
        ' connection stays open after a call returns.
        Return "Data Source=" & Server & ";Initial Catalog=" & strDatabase & ";User ID=sa;Password=" & SaPassword & ";Pooling=false"
    End Function

    ''' <summary>The web services' base URL (http://127.0.0.1:port/), started on first use.</summary>
    Public Function WebServicesUrl() As String
        ' Started on first call and kept for the object's life, so every later call returns the
        ' same URL.
        If _objWebServices Is Nothing Then
            Dim intPort As Integer = FreePort()
            _objWebServices = New WebServicesStandIn.Server(intPort, ConnectionString(), RepoFile("stubs/WebServices/employees.xml"))
            _objWebServices.Start()
            _strWebServicesUrl = "http://127.0.0.1:" & intPort.ToString & "/"
        End If
        Return _strWebServicesUrl
    End Function

    ''' <summary>Runs SQL on a database of the stand-in and returns the first column of the first row.</summary>
    Public Function Scalar(ByVal strSQL As String, Optional ByVal strDatabase As String = "IxvadorAssets") As Object
        ' Indexes the first row directly, so a query returning no rows throws instead of giving
        ' Nothing.
        Return Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteDataset(ConnectionString(strDatabase), CommandType.Text, strSQL).Tables(0).Rows(0)(0)
    End Function

    Public Sub Execute(ByVal strSQL As String, Optional ByVal strDatabase As String = "IxvadorAssets")
        Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteNonQuery(ConnectionString(strDatabase), CommandType.Text, strSQL)
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the operating system choose a free loopback port, which is read back
    ''' and released at once.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        Dim intPort As Integer = CType(objListener.LocalEndpoint, IPEndPoint).Port
        objListener.Stop()
        Return intPort
    End Function

    Public Shared Function RepoFile(ByVal strRelativePath As String) As String
        Dim objFolder As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' Walks up from the folder of the running binaries to the first folder holding both
        ' README.md and a src folder. Past the root Parent is Nothing, so the loop throws if no
        ' such folder exists.
        Do Until File.Exists(Path.Combine(objFolder.FullName, "README.md")) AndAlso Directory.Exists(Path.Combine(objFolder.FullName, "src"))
            objFolder = objFolder.Parent
        Loop
        Return Path.Combine(objFolder.FullName, strRelativePath)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The web services are stopped only if WebServicesUrl ever started them.
        If Not _objWebServices Is Nothing Then _objWebServices.Stop()
        _objSqlServer.Stop()
    End Sub

End Class
