' Drives the real DownloadUpdatesForm in-process, as Program.Main starts it, against
' python3 -m http.server on a loopback port, in a temporary working folder that holds the
' stand-in main program. The tests share the current folder, so they stay in this one class,
' which xunit runs one test at a time.
Public Class DownloadUpdatesFormTests
    Implements IDisposable

    Private Shared ReadOnly root As String = _
        Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Private ReadOnly parent As String = _
        Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly served As String = Directory.CreateDirectory(Path.Combine(parent, "served")).FullName
    Private ReadOnly work As String = Directory.CreateDirectory(Path.Combine(parent, "work")).FullName
    Private ReadOnly startFolder As String = Directory.GetCurrentDirectory()
    Private server As Process

    Public Sub New()
        File.Copy(Path.Combine(root, "stubs", "FundAccountingSys.Win.exe"), Path.Combine(work, "FundAccountingSys.Win.exe"))
        Directory.SetCurrentDirectory(work)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(Me.startFolder)
        If Me.server IsNot Nothing Then
            Me.server.Kill()
            Me.server.WaitForExit()
        End If
        Directory.Delete(Me.parent, True)
    End Sub

    ' Puts files named after their contents in the served folder, starts the server on a free
    ' port and points the update address at it.
    Private Sub Serve(ByVal ParamArray names() As String)
        For Each name As String In names
            File.WriteAllText(Path.Combine(Me.served, name), name)
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Me.server = Process.Start(New ProcessStartInfo("python3", _
            "-m http.server " & port & " --bind 127.0.0.1 --directory """ & Me.served & """") _
            With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Dim deadline As DateTime = DateTime.Now.AddSeconds(10)
        Do
            Try
                Using client As New TcpClient("127.0.0.1", port)
                End Using
                Exit Do
            Catch ex As SocketException When DateTime.Now < deadline
                Threading.Thread.Sleep(100)
            End Try
        Loop
        Global.OptimusHR.My.MySettings.Default("UpdatesPath") = "http://127.0.0.1:" & port & "/"
    End Sub

    ' Runs the form until it closes; onShown acts on it once it shows. Returns whether it showed;
    ' a window that doesn't close by itself or through onShown fails the test.
    Private Function RunForm(ByVal onShown As Action(Of DownloadUpdatesForm)) As Boolean
        Dim shown As Boolean = False
        Dim timedOut As Boolean = False
        Dim form As New DownloadUpdatesForm()
        Using guard As New Timer() With {.Interval = 20000}
            AddHandler guard.Tick, Sub()
                                       timedOut = True
                                       form.Close()
                                   End Sub
            AddHandler form.Shown, Sub()
                                       ' Mono raises Shown after a close in OnLoad too.
                                       If form.IsDisposed Then Return
                                       shown = True
                                       If onShown IsNot Nothing Then onShown(form)
                                   End Sub
            guard.Start()
            Application.Run(form)
        End Using
        Assert.False(timedOut, "the window did not close")
        Return shown
    End Function

    Private Sub AssertMainProgramStarted()
        Dim deadline As DateTime = DateTime.Now.AddSeconds(10)
        While Not File.Exists("FundAccountingSys.started") AndAlso DateTime.Now < deadline
            Threading.Thread.Sleep(100)
        End While
        Assert.True(File.Exists("FundAccountingSys.started"), "the main program was not started")
        File.Delete("FundAccountingSys.started")
    End Sub

    <Fact>
    Public Sub NewerArchiveKeepsTheWindowOpen()
        Serve("update-1.0.rar", "update-2.0.rar", "notes.txt")
        Dim status As String = Nothing
        Assert.True(RunForm(Sub(form)
                                status = form.Controls("textStatus").Text
                                form.Close()
                            End Sub))
        Assert.Equal("تم العثور على نسخة أحدث ، للمتابعة اضغط تحديث", status)
        Assert.True(Directory.Exists("LatestUpdates"))
        AssertMainProgramStarted()
    End Sub

    <Fact>
    Public Sub UpToDateMissingArchiveOrNoServerClosesAndStartsMainProgram()
        Serve("update-1.0.rar", "update-2.0.rar")
        Directory.CreateDirectory("LatestUpdates")
        File.WriteAllText("LatestUpdates/update-2.0.rar", "update-2.0.rar")
        Assert.False(RunForm(Nothing))
        AssertMainProgramStarted()

        ' A page with single-quoted links, sent in place of the listing.
        File.WriteAllText(Path.Combine(Me.served, "index.html"), _
            "<a href='update-1.0.rar'>1.0</a> <a href='update-2.0.rar'>2.0</a>")
        Assert.False(RunForm(Nothing))
        AssertMainProgramStarted()

        ' A listed archive that the server doesn't have.
        File.WriteAllText(Path.Combine(Me.served, "index.html"), "<a href=""update-3.0.rar"">3.0</a>")
        Assert.False(RunForm(Nothing))
        AssertMainProgramStarted()

        ' The update server can't be reached.
        Me.server.Kill()
        Me.server.WaitForExit()
        Me.server = Nothing
        Assert.False(RunForm(Nothing))
        AssertMainProgramStarted()
    End Sub

    <Fact>
    Public Sub UpdateDownloadsUnpacksAndStartsMainProgram()
        File.Copy(Path.Combine(root, "tests", "update-2.0.rar"), Path.Combine(Me.served, "update-2.0.rar"))
        ' The newest listed archive can't be unpacked: after its message the window shows again
        ' with Update enabled and keeps no record of it; a retry without it updates.
        Serve("update-1.0.rar", "update-3.0.rar")
        Dim retried As Boolean = False
        Using poll As New Timer() With {.Interval = 100}
            Assert.True(RunForm(Sub(form)
                                    ' Mono raises Shown again when the window shows again.
                                    If poll.Enabled OrElse retried Then Return
                                    Dim update As Button = CType(form.Controls("btnStartDownload"), Button)
                                    AddHandler poll.Tick, _
                                        Sub()
                                            ' Mono's message boxes are forms; the download's progress dialog closes by itself.
                                            For Each message As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                                If message.GetType().DeclaringType Is GetType(MessageBox) Then _
                                                    message.BeginInvoke(New MethodInvoker(AddressOf message.Close))
                                            Next
                                            If update.Enabled AndAlso form.Visible Then
                                                poll.Stop()
                                                retried = Not File.Exists("LatestUpdates/update-3.0.rar")
                                                File.Delete(Path.Combine(Me.served, "update-3.0.rar"))
                                                update.PerformClick()
                                            End If
                                        End Sub
                                    update.PerformClick()
                                    poll.Start()
                                End Sub))
        End Using
        Assert.True(retried, "the window did not show again for a retry, or kept the failed archive")
        Assert.Equal("update-1.0.rar", File.ReadAllText("LatestUpdates/update-1.0.rar"))
        Assert.Equal(File.ReadAllBytes(Path.Combine(Me.served, "update-2.0.rar")), File.ReadAllBytes("LatestUpdates/update-2.0.rar"))
        Assert.Equal("OptimusLight 2.0", File.ReadAllText("readme.txt"))
        Assert.Equal("New report layouts", File.ReadAllText(Path.Combine("Reports", "notes.txt")))
        Assert.False(File.Exists(Path.Combine(Me.parent, "outside.txt")))
        AssertMainProgramStarted()
    End Sub

    <Fact>
    Public Sub SkipClosesAndStartsMainProgram()
        Serve("update-1.0.rar")
        Assert.True(RunForm(Sub(form)
                                CType(form.Controls("btnSkip"), Button).PerformClick()
                            End Sub))
        AssertMainProgramStarted()
    End Sub
End Class
