''' <summary>
''' Checks where AppendToHTML and PrefixToHTML put added text: at a closing or opening body tag,
''' else the html tag, else the end or start. A body tag with attributes does not match, so it falls
''' back to html. The matched tag comes back upper-cased, and Nothing gives Nothing.
''' </summary>
Public Class MailUtilHtmlTests

    <Fact>
    Public Sub AppendGoesBeforeBodyThenHtmlThenAtTheEnd()
        Dim oMailUtil As New ZenleVio.IxvadorAssetsMailUtil

        Assert.Equal("<body>HiX</BODY></html>", oMailUtil.AppendToHTML("<body>Hi</body></html>", "X"))
        Assert.Equal("<html>HiX</HTML>", oMailUtil.AppendToHTML("<html>Hi</html>", "X"))
        Assert.Equal("HiX", oMailUtil.AppendToHTML("Hi", "X"))
        Assert.Null(oMailUtil.AppendToHTML(Nothing, "X"))
    End Sub

    <Fact>
    Public Sub PrefixGoesAfterBodyThenHtmlThenAtTheStart()
        Dim oMailUtil As New ZenleVio.IxvadorAssetsMailUtil

        Assert.Equal("<html><BODY>XHi", oMailUtil.PrefixToHTML("<html><body>Hi", "X"))
        Assert.Equal("<HTML>X<body bgcolor=white>Hi", oMailUtil.PrefixToHTML("<html><body bgcolor=white>Hi", "X"))
        Assert.Equal("XHi", oMailUtil.PrefixToHTML("Hi", "X"))
    End Sub

End Class
