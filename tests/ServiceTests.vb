Imports ZenleVio

Public Class ServiceTests
    Implements IClassFixture(Of StandIns)

    ''' <summary>
    ''' The xUnit class fixture shares this one instance across the class's tests, so databases and
    ''' counters carry over between them. Each test therefore reads the counters afresh instead of
    ''' assuming starting values.
    ''' </summary>
    Private ReadOnly _oStandIns As StandIns

    Public Sub New(ByVal oStandIns As StandIns)
        _oStandIns = oStandIns
    End Sub

    ''' <summary>
    ''' Reads one column of the single counters row, RecID 1. strColumn is pasted into the SQL, so
    ''' it must be a bare column name.
    ''' </summary>
    Private Function Counter(ByVal strColumn As String) As Integer
        Return CInt(_oStandIns.Scalar("SELECT " & strColumn & " FROM tbl_Counters WHERE RecID = 1"))
    End Function

    <Fact>
    Public Sub IssuesCallNumbersThroughTheSystemService()
        Dim oSystemTools As New ZenleVioSystemTools
        ' The tools' own database is unreachable, so only the service can issue the numbers.
        oSystemTools.ConnectionString = _oStandIns.ConnectionString("NoSuchDatabase")
        oSystemTools.URL = _oStandIns.WebServicesUrl() & "SystemService.asmx"
        oSystemTools.Timeout = 10000

        ' The service is expected to issue the counter's next value and store it. Counter n gives
        ' n+1, then n+2, and leaves the counter at n+2.
        Dim intCallID As Integer = Counter("CallID") + 1
        Assert.Equal(intCallID, oSystemTools.Get_NewCall())
        Assert.Equal(intCallID + 1, oSystemTools.Get_NewCall())
        Assert.Equal(intCallID + 1, Counter("CallID"))
        Assert.Equal(Counter("ActionCount") + 1, oSystemTools.Get_NewActionCount())
        Assert.Equal(Counter("CallActionID") + 1, oSystemTools.Get_NewCallAction())
    End Sub

    <Fact>
    Public Sub FallsBackToTheCountersTableWhenTheServiceFails()
        Dim oSystemTools As New ZenleVioSystemTools
        oSystemTools.ConnectionString = _oStandIns.ConnectionString()
        ' FreePort returns a port whose listener has already stopped, so nothing answers at this
        ' URL. Each call then has to fall back to the counters table in the reachable database.
        oSystemTools.URL = "http://127.0.0.1:" & StandIns.FreePort().ToString & "/SystemService.asmx"
        oSystemTools.Timeout = 10000

        Dim intCallID As Integer = Counter("CallID") + 1
        Assert.Equal(intCallID, oSystemTools.Get_NewCall())
        Assert.Equal(intCallID, Counter("CallID"))
        Dim intActionCount As Integer = Counter("ActionCount") + 1
        Assert.Equal(intActionCount, oSystemTools.Get_NewActionCount())
        Assert.Equal(intActionCount, Counter("ActionCount"))
        Dim intCallActionID As Integer = Counter("CallActionID") + 1
        Assert.Equal(intCallActionID, oSystemTools.Get_NewCallAction())
        Assert.Equal(intCallActionID, Counter("CallActionID"))

        Dim objCallIDs As New Concurrent.ConcurrentBag(Of Integer)
        ' Forty calls on parallel threads must each get a different number and move the counter by
        ' exactly 40. The fallback must hand out no number twice under concurrency.
        Threading.Tasks.Parallel.For(0, 40, Sub(i) objCallIDs.Add(oSystemTools.Get_NewCall()))
        Assert.Equal(40, objCallIDs.Distinct().Count())
        Assert.Equal(intCallID + 40, Counter("CallID"))
    End Sub

    <Fact>
    Public Sub IssuesAssetNumbersThroughTheStoredProcedures()
        Dim oSystemTools As New ZenleVioSystemTools
        oSystemTools.ConnectionString = _oStandIns.ConnectionString()

        ' No URL is set here. The first number is taken as the base, and each later call is
        ' expected to return one more and leave AssetID at that value.
        Dim intAssetID As Integer = oSystemTools.Get_NewIxvadorAsset()
        Assert.Equal(intAssetID + 1, oSystemTools.Get_NewIxvadorAsset())
        Assert.Equal(intAssetID + 1, Counter("AssetID"))
        Dim intAssetActionCount As Integer = oSystemTools.Get_NewIxvadorAssetActionCount()
        Assert.Equal(intAssetActionCount + 1, oSystemTools.Get_NewIxvadorAssetActionCount())
    End Sub

    <Fact>
    Public Sub LooksUpEmployeesByUserName()
        Dim oEmployeeData As New EmployeeData.EmployeeData
        oEmployeeData.Url = _oStandIns.WebServicesUrl() & "EmployeeData.asmx"

        ' The employee service is expected to return one row for a known user name and an empty
        ' first table for an unknown one.
        Dim objRow As DataRow = oEmployeeData.GetEmployeeByUserName("jsmith").Tables(0).Rows(0)
        Assert.Equal("John", objRow("FirstName"))
        Assert.Equal("Systems Analyst", objRow("Title"))
        Assert.Equal(0, oEmployeeData.GetEmployeeByUserName("nobody").Tables(0).Rows.Count)
    End Sub

End Class
