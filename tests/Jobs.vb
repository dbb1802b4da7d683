' One test a job of ../shared/JOBS.md, each running the built Galler.exe against a Site.
<Collection("Galler")>
Public Class Jobs
    ''' <summary>s/page1.htm → s/page2.htm → a missing s/page3.htm, with both.jpg linked from both pages.</summary>
    Private Shared Sub Series(ByVal site As Site)
        site.Page("s/page1.htm", "<a href=""p1.jpg"">1</a> <a href=""both.jpg"">b</a> <a href=""page2.htm"">next</a>")
        site.Page("s/page2.htm", "<a href=""p2.jpg"">2</a> <a href=""both.jpg"">b</a>")
        ' page3.htm is never put in Files, so the Site answers it with 404 and still counts the
        ' request in Hits, which the page-series test checks.
        For Each name In {"s/p1.jpg", "s/p2.jpg", "s/both.jpg"}
            site.File(name)
        Next
    End Sub

    ''' <summary>n/pic01.jpg, n/pic02.jpg and n/pic03.jpg, with no n/pic04.jpg.</summary>
    Private Shared Sub Numbered(ByVal site As Site)
        ' No pic04.jpg is added, so a request for it gets a 404 and is counted in Hits, where the
        ' numbered tests look for it.
        For Each name In {"n/pic01.jpg", "n/pic02.jpg", "n/pic03.jpg"}
            site.File(name)
        Next
    End Sub

    ''' <summary>Runs Galler with PrePath set to the folder, confirms the folder dialog and gives the exit code.</summary>
    Private Shared Function Galler(ByVal folder As String, ByVal extention As String, ByVal ParamArray args() As String) As Integer
        ' The registry values are written before Start, so they are in place before the process
        ' exists. Passing Nothing removes any Extention value an earlier test left.
        Settings(folder, extention)
        Dim running As Process = Start(args)
        ' Press waits up to 30 seconds for a window whose name matches, and Finish waits up to 60
        ' seconds before killing the process and throwing.
        Press("Browse For Folder", "Return")
        Return Finish(running)
    End Function

    <Fact>
    Public Sub NoArguments_TakesTheClipboardPageSeries()
        Using site As New Site
            Series(site)
            Dim folder As String = NewFolder()
            Settings(folder, Nothing)
            Dim url As String = site.Root.Substring(1) & "s/page1.htm"
            ' With -quiet, xclip stays in the foreground holding the selection until it is killed,
            ' which is why Kill sits in Finally. Standard input is redirected so the url can be
            ' written to it.
            Dim info As New ProcessStartInfo("xclip", "-quiet -selection clipboard")
            info.UseShellExecute = False
            info.RedirectStandardInput = True
            Dim clip As Process = Process.Start(info)
            Try
                clip.StandardInput.Write(url)
                clip.StandardInput.Close()
                ' Polls at most 50 times, 100 ms apart (about 5 seconds), until reading the
                ' clipboard back gives the url. If it never matches, the loop simply ends and the
                ' test goes on.
                For tries As Integer = 1 To 50
                    If Tool("xclip", "-o -selection clipboard") = url Then Exit For
                    Thread.Sleep(100)
                Next
                ' With no arguments, two windows are answered in order: first the one named "OK",
                ' then the folder dialog.
                Dim running As Process = Start()
                Press("OK", "Return")
                Press("Browse For Folder", "Return")
                Assert.Equal(0, Finish(running))
            Finally
                clip.Kill()
            End Try
            ' Saved sorts ordinally, so "both.jpg" comes before "p1.jpg".
            Assert.Equal({"both.jpg", "p1.jpg", "p2.jpg"}, Saved(folder))
        End Using
    End Sub

    <Fact>
    Public Sub NoArguments_EmptyClipboard_InputBoxCancelled_EndsSavingNothing()
        Dim folder As String = NewFolder()
        Settings(folder, Nothing)
        Dim running As Process = Start()
        ' Nothing is written to the clipboard here. The Cancel window is clicked 5 pixels in from
        ' its corner.
        Click("Cancel")
        Assert.Equal(0, Finish(running))
        Assert.Empty(Saved(folder))
    End Sub

    <Fact>
    Public Sub Korekara_NumberedFiles_SkipsSavedOnesUntilOneFails()
        Using site As New Site
            Numbered(site)
            ' pic03.jpg is sent chunked with no Content-Length, and its saved bytes are compared
            ' whole against Files below.
            site.Chunked.Add("n/pic03.jpg")
            Dim folder As String = NewFolder()
            ' This file already exists before the run. The check that it still holds "old" shows
            ' it was skipped, not fetched again.
            File.WriteAllText(Path.Combine(folder, "pic02.jpg"), "old")
            Assert.Equal(0, Galler(folder, Nothing, "これから", site.Root & "n/pic01.jpg"))
            Assert.Equal({"pic01.jpg", "pic02.jpg", "pic03.jpg"}, Saved(folder))
            Assert.Equal("old", File.ReadAllText(Path.Combine(folder, "pic02.jpg")))
            Assert.Equal(site.Files("n/pic03.jpg"), File.ReadAllBytes(Path.Combine(folder, "pic03.jpg")))
            ' pic04.jpg is asked for exactly once: the 404 that ends the run.
            Assert.Equal(1, site.Hits("n/pic04.jpg"))
        End Using
    End Sub

    <Fact>
    Public Sub Korekara_NumberedFiles_StopsAtOneCutShortOrUnwritableLeavingNoPart()
        Using site As New Site
            Numbered(site)
            ' Cut makes the Site send the first half of pic02.jpg and then abort, so only
            ' pic01.jpg may remain and no partial file.
            site.Cut.Add("n/pic02.jpg")
            Dim folder As String = NewFolder()
            Assert.Equal(0, Galler(folder, Nothing, "これから", site.Root & "n/pic01.jpg"))
            Assert.Equal({"pic01.jpg"}, Saved(folder))
            site.Cut.Clear()
            ' On the second run, a directory stands where pic02.jpg would be written. Saved lists
            ' files only, so the directory never shows in its result.
            Directory.CreateDirectory(Path.Combine(folder, "pic02.jpg"))
            Assert.Equal(0, Galler(folder, Nothing, "これから", site.Root & "n/pic01.jpg"))
            ' pic03.jpg is never requested, so the run stopped at pic02.jpg.
            Assert.False(site.Hits.ContainsKey("n/pic03.jpg"))
        End Using
    End Sub

    <Fact>
    Public Sub Kokodake_TakesTheMatchingLinksOfOnePageOnce()
        Using site As New Site
            ' Mixed-case tags and attributes, a repeated a.jpg, an absolute URL and a
            ' root-relative "/abs/f.jpg" sit beside a gif and a page link.
            site.Page("one/page.htm", "<a href=""a.jpg"">a</a> <A href=""b.JPG"">b</A> <a HREF=""c.png"">c</a> <A HREF=""a.jpg"">a</A>" &
                      " <a href=""" & site.Root & "abs/d.jpg"">d</a> <a href=""/abs/f.jpg"">f</a> <a href=""e.gif"">e</a> <a href=""next.htm"">n</a>")
            ' e.gif exists on the Site, so its absence from the folder comes from the "jpg png"
            ' list and not from a 404.
            For Each name In {"one/a.jpg", "one/b.JPG", "one/c.png", "abs/d.jpg", "abs/f.jpg", "one/e.gif"}
                site.File(name)
            Next
            Dim folder As String = NewFolder()
            Assert.Equal(0, Galler(folder, "jpg png", "ここだけ", site.Root & "one/page.htm"))
            Assert.Equal({"a.jpg", "b.JPG", "c.png", "d.jpg", "f.jpg"}, Saved(folder))
            Assert.Equal(site.Files("one/a.jpg"), File.ReadAllBytes(Path.Combine(folder, "a.jpg")))
            ' a.jpg is linked twice but fetched once.
            Assert.Equal(1, site.Hits("one/a.jpg"))
        End Using
    End Sub

    <Fact>
    Public Sub Kokokara_FollowsThePageSeriesAndSavesASharedFileOnce()
        Using site As New Site
            Series(site)
            Dim folder As String = NewFolder()
            Assert.Equal(0, Galler(folder, Nothing, "ここから", site.Root & "s/page1.htm"))
            Assert.Equal({"both.jpg", "p1.jpg", "p2.jpg"}, Saved(folder))
            Assert.Equal(1, site.Hits("s/both.jpg"))
            Assert.Equal(1, site.Hits("s/page3.htm"))
        End Using
    End Sub

    <Fact>
    Public Sub KokonoLinkkara_SavesEachLinkedSeriesInItsSubfolder()
        Using site As New Site
            ' "/a/img1.htm" resolves from the root and "b/img1.htm" from i/, so the two series
            ' live at a/ and i/b/.
            site.Page("i/index.htm", "<a href=""/a/img1.htm"">a</a> <a href=""b/img1.htm"">b</a> <a href=""about.htm"">?</a>")
            site.Page("a/img1.htm", "<a href=""x1.jpg"">1</a>")
            ' a/img2.htm is linked from no page, yet a/x2.jpg is expected in folder a, so it is
            ' reached from a/img1.htm without a link.
            site.Page("a/img2.htm", "<a href=""x2.jpg"">2</a>")
            site.Page("i/b/img1.htm", "<a href=""y1.jpg"">1</a>")
            site.Page("i/about.htm", "<a href=""z.jpg"">z</a>")
            For Each name In {"a/x1.jpg", "a/x2.jpg", "i/b/y1.jpg", "i/z.jpg"}
                site.File(name)
            Next
            Dim folder As String = NewFolder()
            Assert.Equal(0, Galler(folder, Nothing, "ここのリンクから", site.Root & "i/index.htm"))
            ' Each series lands in a subfolder named after its page's last folder ("a", "b").
            ' Nothing from about.htm is saved.
            Assert.Equal({"a/x1.jpg", "a/x2.jpg", "b/y1.jpg"}, Saved(folder))
        End Using
    End Sub

    <Fact>
    Public Sub Credential_IsSentToAServerThatAsks()
        Using site As New Site
            site.Page("secret/page.htm", "<a href=""s.jpg"">s</a>")
            site.File("secret/s.jpg")
            Dim folder As String = NewFolder()
            ' False lets the delete pass when the key is absent, so the first run has no
            ' credential.
            Registry.CurrentUser.DeleteSubKeyTree("Software\Galler\Credential", False)
            Assert.Equal(0, Galler(folder, Nothing, "ここだけ", site.Root & "secret/page.htm"))
            ' The 401 leaves nothing saved, yet the exit code is still 0.
            Assert.Empty(Saved(folder))
            Try
                ' The key name ends at "http:" and stands as a prefix of the Site's root.
                Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Galler\Credential\http:")
                    key.SetValue("ID", "me")
                    key.SetValue("PASS", "pw")
                    key.Flush()
                End Using
                Assert.Equal(0, Galler(folder, Nothing, "ここだけ", site.Root & "secret/page.htm"))
                Assert.Equal({"s.jpg"}, Saved(folder))
            Finally
                ' Removed in Finally, so a failed assertion still leaves later tests without a
                ' credential.
                Registry.CurrentUser.DeleteSubKeyTree("Software\Galler\Credential", False)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ShiftJisPage_LinksAmongJapaneseText()
        Using site As New Site
            ' The page bytes are Shift-JIS, and Serve sets no Content-Type or charset for them.
            site.Page("j/page.htm", "<p>今日の画像です。</p><a href=""写真1.jpg"">一枚目</a>と<a href=""b.jpg"">二枚目</a>", Encoding.GetEncoding("Shift-JIS"))
            site.File("j/写真1.jpg")
            site.File("j/b.jpg")
            Dim folder As String = NewFolder()
            Assert.Equal(0, Galler(folder, "jpg", "ここだけ", site.Root & "j/page.htm"))
            ' Ordinal order puts "b.jpg" before the Japanese name.
            Assert.Equal({"b.jpg", "写真1.jpg"}, Saved(folder))
        End Using
    End Sub

    <Fact>
    Public Sub FolderDialogCancelled_EndsSavingNothing()
        Using site As New Site
            site.Page("page.htm", "<a href=""a.jpg"">a</a>")
            site.File("a.jpg")
            Dim folder As String = NewFolder()
            Settings(folder, Nothing)
            Dim running As Process = Start("ここだけ", site.Root & "page.htm")
            Press("Browse For Folder", "Escape")
            Assert.Equal(0, Finish(running))
            Assert.Empty(Saved(folder))
        End Using
    End Sub

    <Fact>
    Public Sub Cancel_DuringADownload_ShowsProgressThenDeletesThePartialFile()
        Using site As New Site
            site.Page("slow.htm", "<a href=""slow.bin"">slow</a>")
            ' 200000 bytes go out 2000 at a time with 100 ms pauses, about 10 seconds in all.
            ' 200000 / 1024 = 195.3, the KB figure the next pattern expects.
            site.File("slow.bin", 200000)
            Dim folder As String = NewFolder()
            Settings(folder, Nothing)
            Dim running As Process = Start("ここだけ", site.Root & "slow.htm")
            Press("Browse For Folder", "Return")
            ' Window patterns are regular expressions, hence the escaped parentheses and dots
            ' below.
            Window("0 / 1 ファイル完了")
            Window("推定残り時間: \d+秒\(195\.3 KB 中の [\d.]+ KB 完了\)")
            ' The partial file is on disk mid-download, and it is gone after the cancel.
            Assert.True(File.Exists(Path.Combine(folder, "slow.bin")))
            Click("キャンセル")
            Assert.Equal(0, Finish(running))
            Assert.Empty(Saved(folder))
        End Using
    End Sub
End Class
