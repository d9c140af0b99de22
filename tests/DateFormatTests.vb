''' <summary>
''' Checks DateFormat's display and parsing against one fixed instant and several Region values. For
''' display, Region 2 gives day first, while Region 1 or an unrecognised 7 gives month first, both
''' with a 12-hour clock and AM/PM. CorrectFormat reads text in the Region's order and returns
''' year-month-day, keeping any time part as written; with no Region set it reads month first. Empty
''' text, out-of-range parts such as day 45 or month 13, and non-date text all give an empty string.
''' </summary>
Public Class DateFormatTests

    <Fact>
    Public Sub DisplaysByRegionWithMonthFirstFallback()
        Dim oDateFormat As New ZenleVio.DateFormat
        Dim datDate As New Date(2026, 12, 5, 20, 42, 19)

        oDateFormat.Region = 1
        Assert.Equal("12/05/2026 8:42:19 PM", oDateFormat.DisplayFormat(datDate))
        Assert.Equal("12/05/2026", oDateFormat.DisplayShortFormat(datDate))

        oDateFormat.Region = 2
        Assert.Equal("05/12/2026 8:42:19 PM", oDateFormat.DisplayFormat(datDate))
        Assert.Equal("05/12/2026", oDateFormat.DisplayShortFormat(datDate))

        oDateFormat.Region = 7
        Assert.Equal("12/05/2026 8:42:19 PM", oDateFormat.DisplayFormat(datDate))
        Assert.Equal("12/05/2026", oDateFormat.DisplayShortFormat(datDate))
    End Sub

    <Fact>
    Public Sub CorrectFormatReordersToYearMonthDayKeepingTheTime()
        Dim oDateFormat As New ZenleVio.DateFormat

        oDateFormat.Region = 2
        Assert.Equal("2023-12-25 10:30", oDateFormat.CorrectFormat("25/12/2023 10:30"))

        oDateFormat.Region = 1
        Assert.Equal("2023-12-25", oDateFormat.CorrectFormat("12/25/2023"))

        Dim oDefaultFormat As New ZenleVio.DateFormat
        Assert.Equal("2024-03-07", oDefaultFormat.CorrectFormat("03/07/2024"))
    End Sub

    <Fact>
    Public Sub CorrectFormatGivesEmptyForEmptyOrBadInput()
        Dim oDateFormat As New ZenleVio.DateFormat
        oDateFormat.Region = 2

        Assert.Equal("", oDateFormat.CorrectFormat(""))
        Assert.Equal("", oDateFormat.CorrectFormat("45/13/2023"))
        Assert.Equal("", oDateFormat.CorrectFormat("not a date"))
    End Sub

End Class
