' Downloads files linked from web pages into a folder the user picks, and follows numbered
' sequences of pages or files by adding one to the last run of digits in the file name.
' Form1_Shown does all the work on the UI thread. It reads a mode and a start URL from the command
' line or the clipboard, loads credentials and the extension filter from the current user's
' registry, collects target URLs and save paths with ExtPage, LnkPage and PlusURL, and then
' downloads them one by one with BinaryDownLoad. TextURL leaves each fetched page's text in
' TextBox1, where ExtPage and LnkPage parse it. The cancel button sets bCancel, which is polled
' after DoEvents calls and ends the application with End.
Imports System.Net
Imports System.IO
Imports System.Text
Imports Microsoft.Win32

Public Class Form1

    Public Sub New()
        MyBase.New()

        ' この呼び出しは Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

    '拡張子
    Private dExt() As String
    'ID
    Private dID As String
    'PASS
    Private dPASS As String
    'ID・PASS を送るURLの先頭
    Private dPre As String = ""

    '中止ボタン
    Private bCancel As Boolean = False


    'タスク
    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(New Form1)
    End Sub

    'ログインしているユーザーの拡張子一覧を取得（レジストリ）
    Private Sub GetExt()
        ' The key is opened read-only. A missing key and an empty Extention value both give
        ' Split("") a one-element array holding an empty string, which ExtURL reads as accepting
        ' every non-page file. The value is split on spaces, so "jpg png" gives two extensions.
        Dim ukey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Galler\Settings")

        'レジストリ上にキーが存在しない場合 
        If ukey Is Nothing Then
            'すべて指定する
            dExt = Split("")
        Else
            dExt = Split(CType(ukey.GetValue("Extention", ""), String))
        End If
    End Sub

    '親（親フォルダ）のURLを得る
    Private Function OyaURL(ByVal dUrl As String) As String
        Dim poS() As String
        Dim i As Integer
        Dim dRet As String

        poS = Split(dUrl, "/")
        dRet = ""
        For i = 0 To poS.Length - 2
            dRet = dRet & poS(i) & "/"
        Next

        OyaURL = dRet
    End Function

    ''' <summary>
    ''' Only sets the flag. The work stops when a loop in Form1_Shown, or the read loop in
    ''' BinaryDownLoad, next checks bCancel after a DoEvents call. The flag is never reset, so one
    ''' click ends the run at the next check.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        bCancel = True
    End Sub

    ''' <summary>
    ''' Runs the whole job and does not return normally: every path through it ends in End, which
    ''' closes the application whether the work finished, found nothing or was cancelled.
    ''' </summary>
    Private Sub Form1_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Dim CmdArgs() As String

        ' Element 0 is the program path, so CmdArgs(1) is the mode and CmdArgs(2) is the URL. With
        ' fewer arguments, the clipboard is used and the mode is "これから".
        CmdArgs = Environment.GetCommandLineArgs()

        ' All work runs inside Shown on the UI thread, once the form is on screen. The DoEvents
        ' calls throughout are what let the cancel button set bCancel.
        Me.Show()
        System.Windows.Forms.Application.DoEvents()

        Dim KUrl As String
        Dim Mode As String
        If CmdArgs.Length < 3 Then
            'パラメータがついてない場合クリップボードのURL
            Dim ClipData As IDataObject = Clipboard.GetDataObject()
            Dim JUrl As String = ""
            If ClipData IsNot Nothing AndAlso ClipData.GetDataPresent(DataFormats.Text) Then
                JUrl = CType(ClipData.GetData(DataFormats.Text), String)
            End If

            If JUrl.StartsWith("ttp://") Then
                JUrl = "h" & JUrl
            ElseIf JUrl.StartsWith("tp://") Then
                JUrl = "ht" & JUrl
            End If

            If Not JUrl.StartsWith("http://") Then
                JUrl = ""
            End If

            KUrl = InputBox("『これから追跡ダウンロード』をします。" & vbCrLf & _
                               "URLを入力してください。", "", JUrl)

            ' InputBox returns an empty string both on Cancel and on an empty entry. End then
            ' stops the whole application at once, without returning from this handler.
            If KUrl = "" Then
                End
            End If

            ' Without arguments the mode is always "これから", which looks at the URL's ending to
            ' choose between walking numbered pages and walking numbered files.
            Mode = "これから"

        Else
            KUrl = CmdArgs(2)
            Mode = CmdArgs(1)
        End If

        ' Both loads must come before the first fetch or filter. TextURL and BinaryDownLoad read
        ' dID, dPASS and dPre, and ExtURL reads dExt.Length, which fails while dExt is still
        ' Nothing.
        GetIDPASS(KUrl)

        GetExt()

        Dim HPath As String
        Dim NewPath As String
        Dim MUrl As Collection
        Dim MHpath As Collection
        Dim EUrl As Collection
        Dim LUrl As Collection
        Dim QueuedUrls As String
        Dim QueuedPaths As String
        Dim CUrl As String
        Dim i As Integer
        Dim ZUrl As String
        Dim p As Integer
        Dim kensu As Integer

        ' MUrl holds the download URLs and MHpath the matching save paths, at the same 1-based
        ' index; the final loop reads them in pairs.
        MUrl = New Collection
        MHpath = New Collection

        QueuedUrls = ""
        QueuedPaths = ""

        ' Cancelling the folder dialog gives an empty path, which ends the application before
        ' anything is fetched.
        HPath = PrePath()
        If HPath = "" Then End

        If Mode = "ここだけ" Then
            Label1.Text = Path.GetFileName(KUrl) & " を取得中・・・"
            Application.DoEvents()
            ' ここだけ reads only this one page and does not follow numbered pages. Its links are
            ' saved flat in the chosen folder.
            EUrl = ExtPage(KUrl)

            If EUrl.Count > 0 Then
                ProgressBar1.Maximum = EUrl.Count
                For i = 1 To EUrl.Count
                    ProgressBar1.Value = i
                    Application.DoEvents()
                    ' Only the last URL segment is kept. Files with the same name from different
                    ' folders therefore map to one path, and only the first of them is queued.
                    CUrl = HPath & "\" & Path.GetFileName(CType(EUrl(i), String))

                    ' A link is queued only if its target lies under the chosen folder, neither
                    ' its URL nor its save path was queued before, and the file does not already
                    ' exist. QueuedUrls and QueuedPaths are joined strings, so the check is a
                    ' substring search rather than an exact match.
                    If InFolder(HPath, CUrl) AndAlso QueuedUrls.IndexOf(EUrl(i)) < 0 And QueuedPaths.IndexOf(CUrl) < 0 And Not File.Exists(CUrl) Then
                        MUrl.Add(EUrl(i))
                        MHpath.Add(CUrl)
                        QueuedUrls = QueuedUrls & EUrl(i)
                        QueuedPaths = QueuedPaths & CUrl
                    End If
                Next
            End If

        ElseIf Mode = "ここから" Then

            ' ZUrl walks a numbered page sequence, such as list1.html, list2.html, list3.html. The
            ' walk stops at the first page that yields no matching link, a page that cannot be
            ' fetched included, or when PlusURL finds no number to increment.
            ZUrl = KUrl
            Do
                Label1.Text = Path.GetFileName(ZUrl) & " を取得中・・・"
                Application.DoEvents()

                If bCancel Then
                    End
                End If

                EUrl = ExtPage(ZUrl)

                If EUrl.Count > 0 Then
                    ProgressBar1.Maximum = EUrl.Count
                    For i = 1 To EUrl.Count
                        ProgressBar1.Value = i
                        Application.DoEvents()
                        CUrl = HPath & "\" & Path.GetFileName(CType(EUrl(i), String))

                        If InFolder(HPath, CUrl) AndAlso QueuedUrls.IndexOf(EUrl(i)) < 0 And QueuedPaths.IndexOf(CUrl) < 0 And Not File.Exists(CUrl) Then
                            MUrl.Add(EUrl(i))
                            MHpath.Add(CUrl)
                            QueuedUrls = QueuedUrls & EUrl(i)
                            QueuedPaths = QueuedPaths & CUrl
                        End If
                    Next
                Else
                    Exit Do
                End If

                'それから（リンクしているURLを取得）
                NewPath = PlusURL(ZUrl)

                If NewPath = ZUrl Then
                    Exit Do
                Else
                    ZUrl = NewPath
                End If
            Loop
        ElseIf Mode = "ここのリンクから" Then

            'URLのリンクから
            'それをZUrlに設定
            Label1.Text = Path.GetFileName(KUrl) & " を取得中・・・"
            Application.DoEvents()

            ' LnkPage returns only numbered .htm/.html links, and each one starts its own page
            ' walk below. Here ProgressBar1 counts start pages, not files.
            LUrl = LnkPage(KUrl)

            If LUrl.Count > 0 Then
                ProgressBar1.Maximum = LUrl.Count

                For p = 1 To LUrl.Count
                    ProgressBar1.Value = p
                    Application.DoEvents()
                    ZUrl = LUrl(p)

                    Do
                        Label1.Text = Path.GetFileName(ZUrl) & "を取得中・・・"
                        Application.DoEvents()

                        If bCancel Then End

                        EUrl = ExtPage(ZUrl)

                        If EUrl.Count > 0 Then
                            For i = 1 To EUrl.Count

                                Application.DoEvents()

                                ' Files go into a subfolder named after the last directory segment
                                ' of the file URL, so ".../x/1.jpg" is saved as HPath\x\1.jpg.
                                ' This keeps same-named files from different directories apart.
                                CUrl = HPath & "\" & Path.GetFileName(Path.GetDirectoryName(CType(EUrl(i), String))) _
                                             & "\" & Path.GetFileName(CType(EUrl(i), String))

                                If InFolder(HPath, CUrl) AndAlso QueuedUrls.IndexOf(EUrl(i)) < 0 And QueuedPaths.IndexOf(CUrl) < 0 And Not File.Exists(CUrl) Then
                                    MUrl.Add(EUrl(i))
                                    MHpath.Add(CUrl)
                                    QueuedUrls = QueuedUrls & EUrl(i)
                                    QueuedPaths = QueuedPaths & CUrl
                                End If

                            Next
                        Else
                            Exit Do
                        End If

                        'それから（リンクしているURLを取得）
                        NewPath = PlusURL(ZUrl)

                        If NewPath = ZUrl Then
                            Exit Do
                        Else
                            ZUrl = NewPath
                        End If
                    Loop

                Next
            End If

        ElseIf Mode = "これから" Then
            'リンクされているＵＲＬを探す
            If LnkURL(KUrl) Then
                'それから
                'それをZUrlに設定
                ZUrl = KUrl
                ' The same page walk as ここから, used when the start URL itself names an .htm or
                ' .html page.
                Do
                    Label1.Text = Path.GetFileName(ZUrl) & " を取得中・・・"
                    ProgressBar1.Value = 0
                    Application.DoEvents()

                    If bCancel Then
                        End
                    End If

                    EUrl = ExtPage(ZUrl)

                    If EUrl.Count > 0 Then
                        ProgressBar1.Maximum = EUrl.Count

                        For i = 1 To EUrl.Count

                            ProgressBar1.Value = i
                            Application.DoEvents()

                            CUrl = HPath & "\" & Path.GetFileName(CType(EUrl(i), String))

                            If InFolder(HPath, CUrl) AndAlso QueuedUrls.IndexOf(EUrl(i)) < 0 And QueuedPaths.IndexOf(CUrl) < 0 And Not File.Exists(CUrl) Then
                                MUrl.Add(EUrl(i))
                                MHpath.Add(CUrl)
                                QueuedUrls = QueuedUrls & EUrl(i)
                                QueuedPaths = QueuedPaths & CUrl
                            End If
                        Next
                    Else
                        Exit Do
                    End If

                    'それから（リンクしているURLを取得）
                    NewPath = PlusURL(ZUrl)

                    If NewPath = ZUrl Then
                        Exit Do
                    Else
                        ZUrl = NewPath
                    End If
                Loop
            ElseIf ExtURL(KUrl) Then
                'これ
                Label1.Text = Path.GetFileName(KUrl) & " から追跡ダウンロード"
                ' The start URL names a matching file. Numbered files are downloaded directly here
                ' rather than through the MUrl queue, so the run ends at the empty-queue check
                ' below.
                ZUrl = KUrl

                kensu = 0

                Do
                    Me.Text = kensu.ToString & " ファイル完了"
                    Application.DoEvents()

                    If bCancel Then
                        End
                    End If

                    ' A file already on disk is skipped but still moves the sequence on, so a
                    ' repeated run continues past the files it already has.
                    CUrl = HPath & "\" & Path.GetFileName(ZUrl)

                    If Not File.Exists(CUrl) Then
                        ' BinaryDownLoad returns 0 for a missing or failed file, and that 0 is
                        ' taken as the end of the sequence.
                        If BinaryDownLoad(ZUrl, CUrl) = 0 Then
                            Exit Do
                        Else
                            kensu += 1
                        End If
                    End If

                    'それから（リンクしているURLを取得）
                    NewPath = PlusURL(ZUrl)

                    If NewPath = ZUrl Then
                        Exit Do
                    Else
                        ZUrl = NewPath
                    End If
                Loop
            End If
        End If

        'ダウンロード
        If MUrl.Count = 0 Then
            End
        End If

        ' From here on, the queued pairs are downloaded in order, and the title and ProgressBar1
        ' count files.
        ProgressBar1.Value = 0
        Me.Text = "0 / " & MUrl.Count.ToString & " ファイル完了"
        Label1.Text = "合計 " & MUrl.Count.ToString & " ファイル ダウンロード中・・・"
        ProgressBar1.Maximum = MUrl.Count
        Me.Refresh()

        'URLをLOOP
        Dim xs As Integer
        For xs = 1 To MUrl.Count
            ' CreateDirectory makes any missing folders, including the per-link subfolders, and
            ' does nothing when the folder already exists. BinaryDownLoad's result is ignored
            ' here, so a failed file is reported only in Label2 and the count still advances.
            Directory.CreateDirectory(Path.GetDirectoryName(CType(MHpath(xs), String)))
            BinaryDownLoad(CType(MUrl(xs), String), CType(MHpath(xs), String))
            Me.Text = xs.ToString & " / " & MUrl.Count.ToString & " ファイル完了"
            ProgressBar1.Value = xs
            Application.DoEvents()
        Next xs
        End
    End Sub

    '保存先が選択フォルダの中にあるかチェック
    Private Function InFolder(ByVal baseDir As String, ByVal target As String) As Boolean
        Try
            ' The base gets exactly one trailing separator, so a sibling folder that shares a
            ' prefix does not pass: for a base of C:\dl the test uses C:\dl\, which rejects
            ' C:\dl2\a.jpg. GetFullPath resolves ".." segments before the comparison, and the
            ' match ignores case.
            Dim fullBase As String = Path.GetFullPath(baseDir).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim fullTarget As String = Path.GetFullPath(target)
            Return fullTarget.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)
        Catch
            ' A path that GetFullPath cannot handle, such as one with invalid characters taken
            ' from a URL file name, throws and counts as outside the folder, so that link is
            ' skipped.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shows a folder dialog that starts at the folder saved last time in the PrePath registry
    ''' value. On OK it saves the new choice back, creating the Settings key if needed, and returns
    ''' it; on Cancel it returns an empty string and stores nothing.
    ''' </summary>
    Private Function PrePath() As String
        Dim FB As New FolderBrowserDialog()
        Dim PPath As String
        ' The key is opened writable because SetValue below writes to it.
        Dim ukey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Galler\Settings", True)

        'レジストリ上にキーが存在しない場合 
        If ukey Is Nothing Then
            PPath = ""
        Else
            PPath = CType(ukey.GetValue("PrePath", ""), String)
        End If

        With FB
            .Description = "保存先フォルダを選択してください"
            .ShowNewFolderButton = True
            .SelectedPath = PPath
        End With

        If FB.ShowDialog() = DialogResult.OK Then
            PrePath = FB.SelectedPath
            'レジストリ上にキーが存在しない場合 
            If ukey Is Nothing Then
                'キーを作成 
                ukey = Registry.CurrentUser.CreateSubKey("Software\Galler\Settings")
            End If

            ukey.SetValue("PrePath", PrePath)
            ukey.Close()
        Else
            PrePath = ""
        End If

        FB.Dispose()
    End Function

    ''' <summary>
    ''' Each Credential subkey name is a URL prefix. Each matching key overwrites the previous one,
    ''' so the last match in enumeration order wins. ID and PASS go only to URLs under that prefix.
    ''' </summary>
    Private Sub GetIDPASS(ByVal dUrl As String)
        Dim dKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Galler\Credential")
        Dim Prefixes() As String
        Dim i As Integer

        ' Without the Credential key, ID and password are empty strings and dPre stays empty. When
        ' the key exists but no prefix matches, dID and dPASS are left unset.
        If dKey Is Nothing Then
            dID = ""
            dPASS = ""
        Else
            Prefixes = dKey.GetSubKeyNames()
            For i = 0 To Prefixes.Length - 1
                If dUrl.StartsWith(Prefixes(i)) Then
                    Dim uKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Galler\Credential\" & Prefixes(i))
                    dID = CType(uKey.GetValue("ID", ""), String)
                    dPASS = CType(uKey.GetValue("PASS", ""), String)
                    dPre = Prefixes(i)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fetches dUrl through TextURL and returns, as a 1-based Collection, the absolute URLs of
    ''' every anchor whose target passes ExtURL. A page that cannot be fetched gives an empty
    ''' collection, which the walks in Form1_Shown treat as their end.
    ''' </summary>
    Private Function ExtPage(ByVal dUrl As String) As Collection
        'dUrlから、拡張子が適合するリンクをすべて集める
        Dim hFol As String
        Dim mUrl As New Collection
        Dim aUrl() As String
        Dim i As Integer
        Dim bUrl As String

        hFol = OyaURL(dUrl)

        If Not TextURL(dUrl) Then
            ExtPage = mUrl
            Exit Function
        End If

        ' Only these three case variants of the opening tag are folded to lowercase. Other
        ' spellings, single-quoted values or extra spaces before href are not split on.
        TextBox1.Text = TextBox1.Text.Replace("<A href=""", "<a href=""")
        TextBox1.Text = TextBox1.Text.Replace("<a HREF=""", "<a href=""")
        TextBox1.Text = TextBox1.Text.Replace("<A HREF=""", "<a href=""")
        aUrl = Split(TextBox1.Text, "<a href=""")

        ' Index 0 holds the text before the first anchor, so the scan starts at 1. Each later
        ' piece begins with the href value, which runs to the next double quote.
        For i = 1 To aUrl.Length - 1
            bUrl = aUrl(i).Substring(0, aUrl(i).IndexOf(ControlChars.Quote))

            If ExtURL(bUrl) Then
                If bUrl.StartsWith("http://") Then
                    mUrl.Add(bUrl)
                ElseIf bUrl.StartsWith("/") Then
                    mUrl.Add(New Uri(dUrl).GetLeftPart(UriPartial.Authority) & bUrl)
                ElseIf bUrl.IndexOf(":") < 0 Then
                    mUrl.Add(hFol & bUrl)
                End If
            End If
        Next

        Return mUrl
    End Function

    ''' <summary>
    ''' Fetches and splits the page the same way as ExtPage, but collects links to other pages that
    ''' can each start a numbered walk.
    ''' </summary>
    Private Function LnkPage(ByVal dUrl As String) As Collection
        Dim mUrl As New Collection
        Dim aUrl() As String
        Dim i As Integer
        Dim bUrl As String
        Dim hFol As String

        hFol = OyaURL(dUrl)

        If Not TextURL(dUrl) Then
            Return mUrl
        End If

        TextBox1.Text = TextBox1.Text.Replace("<A href=""", "<a href=""")
        TextBox1.Text = TextBox1.Text.Replace("<a HREF=""", "<a href=""")
        TextBox1.Text = TextBox1.Text.Replace("<A HREF=""", "<a href=""")
        aUrl = Split(TextBox1.Text, "<a href=""")

        For i = 1 To aUrl.Length - 1
            bUrl = aUrl(i).Substring(0, aUrl(i).IndexOf(ControlChars.Quote))

            ' A link qualifies only when it ends in .htm or .html, contains none of &, ? or #, and
            ' has a file name with a number that PlusURL can increment. next2.html qualifies;
            ' index.html does not, because PlusURL returns it unchanged.
            If bUrl.EndsWith("htm") Or _
                    bUrl.EndsWith("html") Or _
                    bUrl.EndsWith("HTM") Or _
                    bUrl.EndsWith("HTML") Then

                If bUrl.IndexOf("&") < 0 And bUrl.IndexOf("?") < 0 And bUrl.IndexOf("#") < 0 Then
                    If LnkURL(bUrl) And bUrl <> PlusURL(bUrl) Then
                        If bUrl.StartsWith("http://") Then
                            mUrl.Add(bUrl)
                        ElseIf bUrl.StartsWith("/") Then
                            mUrl.Add(New Uri(dUrl).GetLeftPart(UriPartial.Authority) & bUrl)
                        Else
                            mUrl.Add(hFol & bUrl)
                        End If
                    End If
                End If
            End If
        Next

        LnkPage = mUrl
    End Function

    ''' <summary>
    ''' With no extension list, every URL that is not an .htm/.html page and does not end in "/"
    ''' counts as a file, so a link such as download.php also passes.
    ''' </summary>
    Private Function ExtURL(ByVal dUrl As String) As Boolean
        'dUrlの拡張子が適合しているかチェック

        If dExt.Length = 1 And dExt(0) = "" Then
            If LnkURL(dUrl) Or dUrl.EndsWith("/") Then
                ExtURL = False
            Else
                ExtURL = True
            End If
            Exit Function
        End If

        ExtURL = False
        Dim i As Integer
        For i = 0 To dExt.Length - 1
            ' Otherwise the URL must end in "." plus one listed extension, compared without case:
            ' with jpg listed, A.JPG passes and A.jpeg does not. Empty entries, which come from
            ' doubled spaces, are skipped.
            If (dExt(i) <> "") And (dUrl.ToLower.EndsWith("." & dExt(i).ToLower)) Then
                ExtURL = True
                Exit Function
            End If
        Next
    End Function

    ''' <summary>
    ''' Only these four spellings count as pages; a mixed-case ending such as .Html does not.
    ''' </summary>
    Private Function LnkURL(ByVal dUrl As String) As Boolean
        '次へを探索するページはリンクされてる
        If dUrl.EndsWith(".htm") Or _
                dUrl.EndsWith(".HTM") Or _
                dUrl.EndsWith(".html") Or _
                dUrl.EndsWith(".HTML") Then

            LnkURL = True
        Else
            LnkURL = False
        End If
    End Function

    Private Function TextURL(ByVal dUrl As String) As Boolean
        ' Fetches dUrl as text into TextBox1, which ExtPage and LnkPage read right afterwards.
        ' TextBox1 is cleared first, so a failed fetch leaves no earlier page behind. Resume Next
        ' lets a failing GetResponse fall through to the Err check instead of throwing.
        On Error Resume Next

        'テキストデータを読み込む
        'ファイルの対象となるHttpWebRequestを作成
        TextBox1.Clear()

        Dim req As HttpWebRequest = WebRequest.Create(dUrl)
        ' While dPre is empty, StartsWith is true for every URL, so credentials are then attached
        ' to each request.
        If dUrl.StartsWith(dPre) Then req.Credentials = New System.Net.NetworkCredential(dID, dPASS)
        ' Timeout is in milliseconds, so the server has 10 seconds to respond.
        req.Timeout = 10000

        'サーバーからの応答を受信するためのHttpWebResponseを取得
        Dim res As HttpWebResponse = req.GetResponse()

        ' On failure the function returns False, which ExtPage and LnkPage turn into an empty
        ' collection.
        If Err.Number <> 0 Then
            res.Close()
            TextURL = False
            Exit Function
        End If

        'HTTPデータを読み込むためのStreamを取得
        Dim st As Stream = res.GetResponseStream()

        ' The body is always decoded as Shift-JIS, whatever charset the server declares.
        Dim enc As Encoding = Encoding.GetEncoding("Shift-JIS")
        Dim sr As StreamReader = New System.IO.StreamReader(st, enc)

        TextBox1.Text = sr.ReadToEnd

        sr.Close()
        res.Close()

        TextURL = True
    End Function

    ''' <summary>
    ''' Returns the byte count on success and 0 when the request, the file, the read or the write
    ''' fails, leaving no file behind. The numbered-file loop in Form1_Shown stops at the first 0.
    ''' The whole file is held in memory and written only after the read loop.
    ''' </summary>
    Private Function BinaryDownLoad(ByVal dUrl As String, ByVal hPath As String) As Long
        Label2.Text = Path.GetFileName(hPath) & " の情報を取得中・・・"
        Label3.Text = ""
        Application.DoEvents()

        ProgressBar2.Value = 0
        ProgressBar2.Maximum = 100

        ' From here on, a failing statement is skipped and the next one runs. The outcomes of
        ' GetResponse, of each read and of creating and writing the file are checked through Err.
        On Error Resume Next

        'オブジェクト生成
        Dim wreq As HttpWebRequest = WebRequest.Create(dUrl)
        If dUrl.StartsWith(dPre) Then wreq.Credentials = New System.Net.NetworkCredential(dID, dPASS)
        wreq.Timeout = 10000

        'レスポンス取得
        Dim Response As HttpWebResponse = wreq.GetResponse()

        ' This return comes before the file is created, so a missing URL leaves nothing on disk.
        If Err.Number <> 0 Then
            Label2.Text = Path.GetFileName(hPath) & " が見つかりません"
            Response.Close()
            BinaryDownLoad = 0
            Exit Function
        End If

        'ContentLength
        Dim LengthByte As Long = Response.ContentLength
        Dim Writebyte As Long = 0
        Dim StartTime As Integer
        Dim rRead As Long
        Dim kLength As String = KiroMega(LengthByte)

        'Wリードstreamオブジェクト生成
        Dim st As Stream = Response.GetResponseStream

        'wwリード/streamオブジェクト生成
        Dim fs As New FileStream(hPath, FileMode.Create)

        'バイト列確保
        Dim wbyte(Math.Max(LengthByte, 0) - 1) As Byte

        ' FileMode.Create has already made or truncated the file on disk, but it stays empty
        ' during the whole read and is filled only after the loop.
        Label2.Text = Path.GetFileName(hPath) & " をダウンロード中・・・"
        Application.DoEvents()

        StartTime = Environment.TickCount

        Do
            ' Each read continues filling the buffer where the last one stopped; with no
            ' Content-Length (-1) the buffer doubles as it fills. The loop ends once Content-Length
            ' bytes have been read, or when the stream ends or fails.
            If LengthByte < 0 And Writebyte = wbyte.Length Then ReDim Preserve wbyte(Writebyte * 2 + 65535)
            ' Clearing Err just before the read means only a failed Read ends the loop, not an
            ' earlier error left by the progress update.
            Err.Clear()
            rRead = st.Read(wbyte, Writebyte, wbyte.Length - Writebyte)
            If Err.Number <> 0 Or rRead = 0 Then Exit Do
            Writebyte = Writebyte + rRead
            ' This is the percentage of the known length: 250,000 of 1,000,000 bytes gives 25.
            ProgressBar2.Value = Int(Writebyte / LengthByte * 100)
            Label3.Text = "推定残り時間: " & Nokori(LengthByte, Writebyte, Environment.TickCount - StartTime) _
                            & "(" & kLength & " 中の " & KiroMega(Writebyte) & " 完了)"
            Application.DoEvents()

            ' Both streams are closed before Kill, because the open FileStream would keep the file
            ' from being deleted. The application then ends.
            If bCancel Then
                fs.Close()
                st.Close()
                Kill(hPath)
                End
            End If
        Loop Until Writebyte = LengthByte

        ' Without Content-Length, the file is whole when the stream ends without an error.
        If LengthByte < 0 And Err.Number = 0 Then LengthByte = Writebyte
        ' After this clear, the check after writing sees only write or close failures. A short
        ' read is still caught by comparing Writebyte with LengthByte.
        Err.Clear()

        Label2.Text = Path.GetFileName(hPath) & " を書き込み中・・・"
        Application.DoEvents()

        'バイト列書き込み
        Dim wri As New BinaryWriter(fs)
        ' Only the bytes actually read are written, not the spare room left over from buffer
        ' growth.
        wri.Write(wbyte, 0, Writebyte)

        'オブジェクト解放(本当はEndHandling)
        fs.Close()
        st.Close()
        Response.Close()

        ' A read that failed or ended short, or a file that could not be written, leaves no file.
        If Err.Number <> 0 Or Writebyte <> LengthByte Then
            Kill(hPath)
            Label2.Text = Path.GetFileName(hPath) & " のダウンロード失敗"
            BinaryDownLoad = 0
            Exit Function
        End If

        ' A file with Content-Length 0 is kept but returns 0, the same value as a failure, so the
        ' numbered-file loop stops after it.
        BinaryDownLoad = LengthByte

        Label2.Text = Path.GetFileName(hPath) & " のダウンロード完了"
        Application.DoEvents()

    End Function

    ''' <summary>
    ''' Estimates the remaining time from the average rate so far: remaining bytes times elapsed
    ''' milliseconds per byte read, converted to seconds, rounded down and plus one. For 250,000 of
    ''' 1,000,000 bytes after 5,000 ms, 750,000 * 5,000 / 1,000 / 250,000 = 15, so it shows 16秒. lJ
    ''' must be above zero, which holds after the first successful read.
    ''' </summary>
    Private Function Nokori(ByVal lLength As Long, ByVal lJ As Long, ByVal kJ As Integer) As String
        Dim iKei As Long
        Dim Toki As Integer, Fun As Integer, Byou As Integer

        iKei = Int((lLength - lJ) * kJ / 1000 / lJ) + 1
        If iKei < 60 Then
            Nokori = iKei.ToString & "秒"
        Else
            If iKei < 3600 Then
                Fun = CType(Int(iKei / 60), Integer)
                Byou = CType(iKei - Fun * 60, Integer)
                Nokori = Fun.ToString & "分 " & Byou.ToString & "秒"
            Else
                ' For example, 3,725 seconds gives 1 hour with 125 seconds left, which then splits
                ' into 2 minutes and 5 seconds and is shown as 1時間2分 5秒.
                Toki = CType(Int(iKei / 3600), Integer)
                Byou = CType(iKei - Toki * 3600, Integer)
                If Byou < 60 Then
                    Nokori = Toki.ToString & "時間 0分 " & Byou.ToString & "秒"
                Else
                    Fun = CType(Int(Byou / 60), Integer)
                    Byou = Byou - Fun * 60
                    Nokori = Toki.ToString & "時間" & Fun.ToString & "分 " & Byou.ToString & "秒"
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Shows a size with one decimal, truncated, at 1,024 bytes per KB. 5,000 bytes gives
    ''' Int(48.83) = 48, then 4.8 KB. A whole number such as the one from 2,048 bytes prints as "2"
    ''' and gets ".0" appended, giving 2.0 KB. The switch to MB is at 1,024,000 bytes (1,000 KB),
    ''' and 1,536,000 bytes gives 1.5 MB.
    ''' </summary>
    Private Function KiroMega(ByVal lLength As Long) As String
        Dim sKiro As String

        If lLength < 1024000 Then
            sKiro = CType(Int(lLength / 102.4) / 10, String)
            If sKiro.IndexOf(".") = -1 Then
                KiroMega = sKiro & ".0 KB"
            Else
                KiroMega = sKiro & " KB"
            End If
        ElseIf lLength < 1024000000 Then
            sKiro = CType(Int(lLength / 102400) / 10, String)
            If sKiro.IndexOf(".") = -1 Then
                KiroMega = sKiro & ".0 MB"
            Else
                KiroMega = sKiro & " MB"
            End If
        End If
    End Function

    Private Function PlusURL(ByVal cUrl As String) As String
        'ファイル名から１を足したＵＲＬ(000007.jpg = 000008.jpg)
        Dim fName As String = Path.GetFileName(cUrl)
        Dim fPath As String = cUrl.Substring(0, cUrl.Length - fName.Length)
        Dim Bangou As String
        Dim AfterDigits As String
        Dim BeforeDigits As String = ""
        Dim keta As Integer
        Dim i As Integer
        Dim lBang As Decimal

        ' The scan starts from the end, so only the last run of digits changes: a1b2.jpg becomes
        ' a1b3.jpg.
        For i = fName.Length - 1 To 0 Step -1
            ' 半角数字の「0」～「9」かチェック 
            If (Asc(fName(i))) > 47 And _
                 (Asc(fName(i))) < 58 Then
                ' AfterDigits is the text after the last digit, such as ".jpg". It stays empty when
                ' the digit is the final character.
                AfterDigits = fName.Substring(i + 1, fName.Length - (i + 1))
                Exit For
            End If
        Next

        ' AfterDigits stays Nothing when no digit is found, and VB's = treats Nothing as equal to
        ' an empty string. So a name with no digit, or one that ends in a digit such as page12,
        ' comes back unchanged, and callers compare the result with their input to know the
        ' sequence has ended.
        If AfterDigits = "" Then
            PlusURL = fPath & fName
            Exit Function
        End If

        ' Scans left to find where the digit run starts. BeforeDigits stays empty when the name
        ' begins with the run, as in "0012.jpg".
        For i = fName.Length - AfterDigits.Length - 1 To 0 Step -1
            ' 半角数字の「0」～「9」以外かチェック
            If (Asc(fName(i))) < 48 Or _
                (Asc(fName(i))) > 57 Then
                BeforeDigits = fName.Substring(0, i + 1)
                Exit For
            End If
        Next
        ' Bangou is the digit run between the two parts: for img007.jpg, BeforeDigits is img,
        ' AfterDigits is .jpg and Bangou is 007.
        Bangou = fName.Substring(BeforeDigits.Length, fName.Length - BeforeDigits.Length - AfterDigits.Length)

        keta = Bangou.Length
        ' Leading zeros are lost in the Decimal parse and put back by the padding loop below.
        lBang = CType(Bangou, Decimal) + 1
        Bangou = CType(lBang, String)
        ' Padding only restores the original width: 007 gives 008, 099 gives 100, and 999 grows to
        ' 1000 without being cut back.
        Do While Bangou.Length < keta
            Bangou = "0" + Bangou
        Loop

        PlusURL = fPath & BeforeDigits & Bangou & AfterDigits
    End Function

End Class
