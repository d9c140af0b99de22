''' <summary>
''' Checks that MinsToTime turns minutes since midnight into hh:mm:ss AM/PM text, so 720 gives 12 PM
''' but 0 gives 00.
''' </summary>
Public Class MinsToTimeTests

    <Fact>
    Public Sub WritesTwelveHourTimes()
        Dim oSystemTools As New ZenleVio.ZenleVioSystemTools

        Assert.Equal("09:00:00 AM", oSystemTools.MinsToTime(540))
        Assert.Equal("04:05:00 PM", oSystemTools.MinsToTime(965))
        Assert.Equal("12:00:00 PM", oSystemTools.MinsToTime(720))
        Assert.Equal("00:00:00 AM", oSystemTools.MinsToTime(0))
    End Sub

End Class
