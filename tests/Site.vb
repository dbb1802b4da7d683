''' <summary>A small web site on 127.0.0.1: pages and files held in memory, "secret/" behind Basic
''' credentials me:pw, slow.bin sent in small pieces, the names in Chunked sent without a length and
''' those in Cut broken off halfway.</summary>
Public Class Site
    Implements IDisposable

    Private ReadOnly Listener As New HttpListener
    Public ReadOnly Root As String
    Public ReadOnly Files As New Dictionary(Of String, Byte())
    Public ReadOnly Hits As New Dictionary(Of String, Integer)
    Public ReadOnly Chunked As New HashSet(Of String)
    Public ReadOnly Cut As New HashSet(Of String)

    Public Sub New()
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Root = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        Listener.Prefixes.Add(Root)
        Listener.Start()
        Dim loopThread As New Thread(AddressOf Listen)
        loopThread.IsBackground = True
        loopThread.Start()
    End Sub

    Public Sub Page(ByVal name As String, ByVal html As String, Optional ByVal enc As Encoding = Nothing)
        ' ASCII is the default, so pages with non-ASCII text must pass an encoding, as the
        ' Shift-JIS test does.
        Files(name) = If(enc, Encoding.ASCII).GetBytes(html)
    End Sub

    Public Sub File(ByVal name As String, Optional ByVal size As Integer = 1000)
        Dim body(size - 1) As Byte
        ' Seeding Random with the name's hash gives a name the same bytes within one process.
        ' Tests compare against Files, not fixed bytes.
        Call New Random(name.GetHashCode()).NextBytes(body)
        Files(name) = body
    End Sub

    Private Sub Listen()
        Try
            Do
                ' GetContext blocks until a request comes in. Each request runs on the thread
                ' pool, so slow.bin does not hold up others. Once Dispose closes the listener,
                ' GetContext throws and the Catch ends the loop.
                Dim context As HttpListenerContext = Listener.GetContext()
                ThreadPool.QueueUserWorkItem(Sub() Serve(context))
            Loop
        Catch
            ' Dispose stopped the listener.
        End Try
    End Sub

    Private Sub Serve(ByVal context As HttpListenerContext)
        ' "/j/%E5..." becomes the Files key "j/写真1.jpg": the slash is trimmed and percent escapes
        ' are decoded.
        Dim name As String = Uri.UnescapeDataString(context.Request.Url.AbsolutePath.TrimStart("/"c))
        Dim response As HttpListenerResponse = context.Response
        ' Serve runs on several pool threads, so the count is updated under a lock. Every request
        ' is counted, including 401 and 404 answers.
        SyncLock Hits
            Hits(name) = If(Hits.ContainsKey(name), Hits(name), 0) + 1
        End SyncLock
        Try
            ' Only "secret/" paths need the header, and it must equal "Basic " plus the Base64 of
            ' "me:pw". The WWW-Authenticate header tells the client to send it.
            If name.StartsWith("secret/") AndAlso context.Request.Headers("Authorization") <> "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes("me:pw")) Then
                response.StatusCode = 401
                response.AddHeader("WWW-Authenticate", "Basic realm=""galler""")
            ElseIf Not Files.ContainsKey(name) Then
                response.StatusCode = 404
            Else
                Dim body As Byte() = Files(name)
                ' Chunking must be decided before any write. A Content-Length is set only when the
                ' body is not chunked.
                response.SendChunked = Chunked.Contains(name)
                If Not response.SendChunked Then response.ContentLength64 = body.Length
                ' slow.bin goes out in 2000-byte pieces, a Cut name in halves (a 1000-byte file
                ' sends 500 then aborts), and anything else in one write.
                Dim piece As Integer = If(name = "slow.bin", 2000, If(Cut.Contains(name), body.Length \ 2, body.Length))
                For offset As Integer = 0 To body.Length - 1 Step piece
                    response.OutputStream.Write(body, offset, Math.Min(piece, body.Length - offset))
                    If Cut.Contains(name) Then
                        ' Abort drops the connection short of the promised length, and Return
                        ' skips the Close that would end the response normally.
                        response.Abort()
                        Return
                    End If
                    If name = "slow.bin" Then Thread.Sleep(100)
                Next
            End If
            response.Close()
        Catch
            ' The client went away (キャンセル).
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub
End Class

''' <summary>Runs the built Galler.exe as the README's start command does, and answers its windows
''' through xdotool on the display that xvfb-run gives.</summary>
Public Module Desktop
    Public Function Start(ByVal ParamArray args() As String) As Process
        ' Galler.exe is taken from the test assembly's folder, and each argument is wrapped in
        ' double quotes.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Galler.exe") & """")
        For Each arg In args
            info.Arguments &= " """ & arg & """"
        Next
        info.UseShellExecute = False
        ' MONO_IOMAP=all has Mono map Windows-style paths and letter case onto the file system.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    ''' <summary>Waits for a window whose name matches the pattern and gives its id.</summary>
    Public Function Window(ByVal pattern As String) As String
        Dim until As Date = Now.AddSeconds(30)
        Do
            Dim tree As String = Tool("xwininfo", "-root -tree")
            ' The pattern is embedded as a regex. The id is the hex number that xwininfo -tree
            ' prints before each quoted window name.
            Dim found As Match = Regex.Match(tree, "(0x[0-9a-f]+) ""(" & pattern & ")""")
            If found.Success Then Return found.Groups(1).Value
            If Now > until Then Throw New TimeoutException("no window " & pattern)
            Thread.Sleep(200)
        Loop
    End Function

    Public Function Tool(ByVal name As String, ByVal args As String) As String
        Dim info As New ProcessStartInfo(name, args)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        ' Read as UTF-8, so window names in Japanese match the patterns.
        info.StandardOutputEncoding = Encoding.UTF8
        Using p As Process = Process.Start(info)
            ' Output is read to the end before WaitForExit, so a full pipe cannot stall the child.
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    Public Sub Press(ByVal pattern As String, ByVal key As String)
        Tool("xdotool", "key --window " & Window(pattern) & " " & key)
    End Sub

    Public Sub Click(ByVal pattern As String)
        Tool("xdotool", "mousemove --window " & Window(pattern) & " 5 5 click 1")
    End Sub

    Public Function Finish(ByVal galler As Process) As Integer
        If Not galler.WaitForExit(60000) Then
            galler.Kill()
            Throw New TimeoutException("Galler did not end")
        End If
        Return galler.ExitCode
    End Function

    ''' <summary>Sets HKCU\Software\Galler\Settings: PrePath, and Extention (removed when Nothing).</summary>
    Public Sub Settings(ByVal folder As String, ByVal extention As String)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Galler\Settings")
            key.SetValue("PrePath", folder)
            If extention Is Nothing Then
                key.DeleteValue("Extention", False)
            Else
                key.SetValue("Extention", extention)
            End If
            key.Flush()
        End Using
    End Sub

    Public Function NewFolder() As String
        ' A GUID in the name gives every test its own empty folder under the temp path.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "galler-" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    ''' <summary>The files under the folder, as sorted paths relative to it.</summary>
    Public Function Saved(ByVal folder As String) As String()
        ' Substring drops the folder and one separator, so "/tmp/galler-x/a/x1.jpg" becomes
        ' "a/x1.jpg".
        Dim names = Directory.GetFiles(folder, "*", SearchOption.AllDirectories).Select(Function(f) f.Substring(folder.Length + 1)).ToArray()
        Array.Sort(names, StringComparer.Ordinal)
        Return names
    End Function
End Module
