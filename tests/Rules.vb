' The rules the jobs rest on, called on a Form1 through reflection (they are Private).
<Collection("Galler")>
Public Class Rules
    ''' <summary>
    ''' One shared Form1 serves every test, so fields set through Field stay set for the tests that
    ''' follow.
    ''' </summary>
    Private Shared ReadOnly Form As New Form1

    Private Shared Function Rule(ByVal name As String, ByVal ParamArray args() As Object) As Object
        ' Looks up the private instance method by name and invokes it on Form. The result comes
        ' back as Object.
        Return GetType(Form1).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Form, args)
    End Function

    Private Shared Sub Field(ByVal name As String, ByVal value As Object)
        GetType(Form1).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(Form, value)
    End Sub

    Private Shared Sub Extentions(ByVal list As String)
        ' Split with no delimiter breaks the list at spaces into the array stored in dExt.
        Field("dExt", Split(list))
    End Sub

    <Theory>
    <InlineData("http://h/s/img0099.jpg", "http://h/s/img0100.jpg")>
    <InlineData("http://h/s/img999.jpg", "http://h/s/img1000.jpg")>
    <InlineData("http://h/s/0012.jpg", "http://h/s/0013.jpg")>
    <InlineData("http://h/s/20261216035833.jpg", "http://h/s/20261216035834.jpg")>
    <InlineData("http://h/s1/img.jpg", "http://h/s1/img.jpg")>
    <InlineData("http://h/s/img12", "http://h/s/img12")>
    Public Sub PlusURL_AdvancesTheLastNumberKeepingItsWidth(ByVal url As String, ByVal expected As String)
        ' "0099" becomes "0100", keeping four digits, while "999" grows to "1000". The digit in
        ' the folder "s1" and a name with no extension ("img12") leave the url unchanged.
        Assert.Equal(expected, Rule("PlusURL", url))
    End Sub

    <Fact>
    Public Sub ExtURL_WithoutAListTakesEveryNonPageLink()
        Extentions("")
        Assert.True(Rule("ExtURL", "a/b.zip"))
        Assert.False(Rule("ExtURL", "a/b.htm"))
        ' With an empty list, only links ending in .htm or in "/" are refused here.
        Assert.False(Rule("ExtURL", "a/b/"))
    End Sub

    <Fact>
    Public Sub ExtURL_MatchesTheListCaseInsensitivelyAfterADot()
        Extentions("jpg PNG")
        Assert.True(Rule("ExtURL", "a/B.JPG"))
        Assert.True(Rule("ExtURL", "a/b.png"))
        Assert.False(Rule("ExtURL", "a/b.gif"))
        ' "bjpg" has no dot before the extension, so it does not match.
        Assert.False(Rule("ExtURL", "a/bjpg"))
    End Sub

    <Fact>
    Public Sub LnkURL_TakesOnlyTheFourPageCasings()
        For Each page In {"p.htm", "p.HTM", "p.html", "p.HTML"}
            Assert.True(Rule("LnkURL", page))
        Next
        ' Only the four casings in the loop are accepted, so "p.Html" fails.
        Assert.False(Rule("LnkURL", "p.Html"))
    End Sub

    <Fact>
    Public Sub InFolder_RejectsASiblingThatSharesThePrefix()
        Assert.True(Rule("InFolder", "/tmp/dl", "/tmp/dl/x.jpg"))
        ' "/tmp/dl2" starts with "/tmp/dl" but is a sibling folder, not inside it.
        Assert.False(Rule("InFolder", "/tmp/dl", "/tmp/dl2/x.jpg"))
    End Sub

    ' Mono's registry keeps "/" out of a key name, so the prefix that GetIDPASS takes from
    ' Credential\<site's root> on Windows is set here directly.
    <Fact>
    Public Sub Credential_IsSentOnlyUnderItsPrefix()
        Using site As New Site, other As New Site
            site.File("secret/s.jpg")
            other.Page("secret/page.htm", "")
            other.File("secret/o.jpg")
            Field("dID", "me")
            Field("dPASS", "pw")
            Field("dPre", site.Root)
            Dim folder As String = NewFolder()
            ' 1000 is the default size File gives s.jpg, fetched with dID and dPASS because the
            ' url starts with dPre.
            Assert.Equal(1000L, Rule("BinaryDownLoad", site.Root & "secret/s.jpg", Path.Combine(folder, "s.jpg")))
            ' The other Site's root is outside dPre, so no credential goes with the request and
            ' the 401 yields 0 bytes.
            Assert.Equal(0L, Rule("BinaryDownLoad", other.Root & "secret/o.jpg", Path.Combine(folder, "o.jpg")))
            Assert.False(Rule("TextURL", other.Root & "secret/page.htm"))
        End Using
    End Sub

    <Theory>
    <InlineData(1000000, 250000, 2000, "7秒")>
    <InlineData(100, 1, 1000, "1分 40秒")>
    <InlineData(3601, 1, 1000, "1時間 0分 1秒")>
    <InlineData(3725, 1, 1000, "1時間2分 5秒")>
    Public Sub Nokori_SplitsTheRemainingTime(ByVal length As Long, ByVal done As Long, ByVal ms As Integer, ByVal expected As String)
        ' The cases cover seconds alone, minutes with seconds, and hours with minutes and seconds.
        Assert.Equal(expected, Rule("Nokori", length, done, ms))
    End Sub

    <Theory>
    <InlineData(2048, "2.0 KB")>
    <InlineData(1536000, "1.5 MB")>
    Public Sub KiroMega_ShowsKiloOrMegaBytes(ByVal length As Long, ByVal expected As String)
        ' 2048 is exactly 2 × 1024, so a KB here counts 1024 bytes.
        Assert.Equal(expected, Rule("KiroMega", length))
    End Sub
End Class
