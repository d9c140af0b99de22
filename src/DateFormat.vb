' Formats dates and reorders typed date strings by a region code: region 2 puts the day first, and
' 1 or any other value puts the month first. Region is set through the property and read by all
' three formatting methods, so set it before calling them.
Imports Microsoft.VisualBasic
Public Class DateFormat
    Private _intRegionID As Integer

    Public Property Region() As Integer
        Get
            Return _intRegionID
        End Get

        Set(ByVal Value As Integer)
            _intRegionID = Value
        End Set
    End Property

    ''' <summary>
    ''' Gives the full date and 12-hour time with an AM/PM marker; only the order of day and month
    ''' depends on the region.
    ''' </summary>
    Public Function DisplayFormat(ByVal datFormDate As Date) As String
        Select Case _intRegionID
            Case 1
                Return Format(datFormDate, "MM/dd/yyyy h:mm:ss tt")
            Case 2
                Return Format(datFormDate, "dd/MM/yyyy h:mm:ss tt")
            Case Else
                Return Format(datFormDate, "MM/dd/yyyy h:mm:ss tt")
        End Select
    End Function

    ''' <summary>
    ''' Same day and month order as DisplayFormat, but without the time.
    ''' </summary>
    Public Function DisplayShortFormat(ByVal datFormDate As Date) As String
        Select Case _intRegionID
            Case 1
                Return Format(datFormDate, "MM/dd/yyyy")
            Case 2
                Return Format(datFormDate, "dd/MM/yyyy")
            Case Else
                Return Format(datFormDate, "MM/dd/yyyy")
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds a typed date as year-month-day so it parses regardless of region. Returns an empty
    ''' string if the result is not a date. For example, region 1 with "12/31/2023 10:00:00 AM"
    ''' gives "2023-12-31 10:00:00 AM", and region 2 with "31/12/2023" gives "2023-12-31".
    ''' </summary>
    Public Function CorrectFormat(ByVal strFormDate As String) As String
        Dim intCount As Integer
        ' Only indices 1 to 3 are used, one for each of the first three digit runs.
        Dim strTempSect(3) As String
        Dim intAt As Integer = 1
        Dim strAppend As String = ""
        Dim strChar As String = ""
        Dim strFinal As String = ""

        'Initialize the variables
        strTempSect(1) = ""
        strTempSect(2) = ""
        strTempSect(3) = ""

        'Flip the variables
        For intCount = 1 To Len(strFormDate)
            strChar = Mid(strFormDate, intCount, 1)
            ' Each non-digit moves on to the next section, so repeated separators skip sections
            ' and leave them empty.
            If IsNumeric(strChar) And intAt < 4 Then
                strTempSect(intAt) = strTempSect(intAt) & strChar
            Else
                ' Once the year section is reached, every later character is kept unchanged,
                ' including the separator after the year, which becomes the space before the time.
                If intAt >= 3 Then
                    strAppend = strAppend & strChar
                End If
                intAt = intAt + 1
            End If
        Next
        'do what is really needed
        Select Case _intRegionID
            Case 1
                strChar = strTempSect(3) & "-" & strTempSect(1) & "-" & strTempSect(2)
            Case 2
                strChar = strTempSect(3) & "-" & strTempSect(2) & "-" & strTempSect(1)
            Case Else
                strChar = strTempSect(3) & "-" & strTempSect(1) & "-" & strTempSect(2)
        End Select
        'put it all back together
        strFinal = Trim(strChar & strAppend)
        ' An empty input gives "--", which fails here and returns "".
        If IsDate(strFinal) = False Then
            strFinal = ""
        End If
        Return strFinal
    End Function
End Class
