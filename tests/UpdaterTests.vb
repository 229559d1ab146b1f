' Runs the Updater form as its Main does, beside GSaveLight.exe in Application.StartupPath, against
' stubs/update-server.sh on the port of the UpdateServer setting in App.config.
Public Class UpdaterTests
    ''' <summary>
    ''' The Updater reads and writes GSaveLight.exe and version.ini in Application.StartupPath, so
    ''' SetUp deletes both and each test starts with neither present.
    ''' </summary>
    ReadOnly Exe As String = Path.Combine(Application.StartupPath, "GSaveLight.exe")
    ReadOnly VersionIni As String = Path.Combine(Application.StartupPath, "version.ini")
    ''' <summary>
    ''' Four levels up from the build output folder is the folder holding stubs, and the path is
    ''' made absolute so it can be passed to bash and compared as it stands.
    ''' </summary>
    ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(Application.StartupPath, "..", "..", "..", "..", "stubs"))
    ''' <summary>
    ''' The two builds of the stub differ in bytes, so any hash of one differs from the same hash of
    ''' the other.
    ''' </summary>
    ReadOnly Older As String = Path.Combine(Stubs, "GSaveLight", "bin", "1.0.0", "GSaveLight.exe")
    ReadOnly Newer As String = Path.Combine(Stubs, "GSaveLight", "bin", "2.0.0", "GSaveLight.exe")
    ''' <summary>
    ''' Served is the fresh temporary folder that one Serve call makes, and Server is the script
    ''' process serving it; both are cleared in TearDown.
    ''' </summary>
    Dim Served As String
    Dim Server As Process
    Dim Messages As List(Of String)
    Dim WithEvents Closer As Timer

    <SetUp>
    Public Sub SetUp()
        ' File.Delete does not throw for a missing file, so these lines only clear what an earlier
        ' test left behind.
        File.Delete(Exe)
        File.Delete(VersionIni)
        Messages = New List(Of String)
        ' The timer ticks only while messages are pumped, by a message box's own modal loop or by
        ' DoEvents in PumpUntil, so every message box is closed within about 100 ms and no test
        ' blocks on one.
        Closer = New Timer With {.Interval = 100, .Enabled = True}
    End Sub

    <TearDown>
    Public Sub TearDown()
        ' The timer is disposed first so no tick records or closes anything while the forms are
        ' being disposed.
        Closer.Dispose()
        ' Application.Exit leaves a quit message behind that would end the next message box at once.
        Application.DoEvents()
        ' ToList takes a copy first, because disposing a form removes it from OpenForms during the
        ' loop.
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            f.Dispose()
        Next
        ' Only tests that called Serve have a server and a served folder; the process is killed
        ' and awaited before its folder is deleted.
        If Server IsNot Nothing Then
            Server.Kill()
            Server.WaitForExit()
            Server = Nothing
            Directory.Delete(Served, True)
        End If
    End Sub

    ' Closes each message box as it opens, keeping its text.
    Private Sub Closer_Tick(sender As Object, e As EventArgs) Handles Closer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            ' Only a modal form is treated as a message box, since the Updater form is shown
            ' modeless.
            If f.Modal Then
                ' The box's text is read by reflection from its non-public instance field
                ' msgbox_text and kept in the order the boxes opened.
                Messages.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                f.Close()
            End If
        Next
    End Sub

    ' Starts the server stand-in serving the newer GSaveLight and waits until it answers.
    Private Sub Serve()
        Served = Path.Combine(Path.GetTempPath(), "updater-tests-" & Guid.NewGuid().ToString("N"))
        Dim url = ConfigurationManager.AppSettings("UpdateServer")
        Server = Process.Start(New ProcessStartInfo("bash", String.Format("""{0}"" ""{1}"" {2} ""{3}"" 2.0.0", Path.Combine(Stubs, "update-server.sh"), Served, New Uri(url).Port, Newer)) With {.UseShellExecute = False})
        Dim deadline = Now.AddSeconds(10)
        Do
            Try
                Using client As New Net.WebClient
                    ' A successful fetch of version/version.ini shows the server answers, and this
                    ' concatenation needs the UpdateServer setting to end with a slash.
                    client.DownloadString(url & "version/version.ini")
                End Using
                Return
            Catch ex As Net.WebException When Now < deadline
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Pumps messages every 20 ms so the Updater's background work and the Closer timer can run,
    ''' and fails the test after 30 seconds.
    ''' </summary>
    Private Sub PumpUntil(done As Func(Of Boolean))
        Dim deadline = Now.AddSeconds(30)
        Do Until done()
            If Now > deadline Then Assert.Fail("The job did not end within 30 seconds.")
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    <Test>
    Public Sub Start_OpensCentredBorderlessWindow_AndSaysWhenGSaveLightIsMissing()
        ' With no GSaveLight.exe beside it, Show itself raises the message, and Closer has already
        ' closed and recorded it when Show returns.
        Dim f As New Global.Updater.Updater
        f.Show()

        Assert.AreEqual({"Please put this Updater.exe to [GSaveLight] folder"}, Messages)
        Assert.IsTrue(f.Visible)
        Assert.AreEqual(FormBorderStyle.None, f.FormBorderStyle)
        Dim screen = Windows.Forms.Screen.FromControl(f).Bounds
        ' For a 1920x1080 screen at (0, 0) and a 400x200 form the expected location is (760, 440);
        ' integer division drops an odd pixel.
        Assert.AreEqual(New Drawing.Point(screen.Left + (screen.Width - f.Width) \ 2, screen.Top + (screen.Height - f.Height) \ 2), f.Location)
        ' Texts are compared in the order of the Controls collection, including one label with no
        ' text.
        Assert.AreEqual({"GSaveLight Updater", "X", "%", "", "Update"}, f.Controls.Cast(Of Control).Select(Function(c) c.Text))
    End Sub

    <Test>
    Public Sub CloseButton_EndsTheUpdater()
        Dim f As New Global.Updater.Updater
        f.Show()
        ' PerformClick runs the Click handler at once, so the form is already disposed on the next
        ' line.
        CType(f.Controls("CloseBtn"), Button).PerformClick()
        Assert.IsTrue(f.IsDisposed)
    End Sub

    <Test>
    Public Sub DraggingTheTitle_MovesTheWindowByTheCursorsMove_HalfTransparentWhileHeld()
        Dim f As New Global.Updater.Updater
        f.Show()
        Dim title = f.Controls("TitleLbl")
        ' Calls the title label's protected mouse handlers by reflection; the event coordinates
        ' are always (5, 5), so any movement has to come from Cursor.Position.
        Dim raise = Sub(name As String) GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(title, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
        Dim start = f.Location

        Cursor.Position = New Drawing.Point(100, 100)
        raise("OnMouseDown")
        Assert.AreEqual(0.75, f.Opacity)
        ' The cursor moves by (30, 50) from where it was pressed, and the window must move by the
        ' same amount.
        Cursor.Position = New Drawing.Point(130, 150)
        raise("OnMouseMove")
        Assert.AreEqual(New Drawing.Point(start.X + 30, start.Y + 50), f.Location)
        raise("OnMouseUp")
        Assert.AreEqual(1, f.Opacity)
        ' Once released, further cursor moves must leave the window where it is.
        Cursor.Position = New Drawing.Point(200, 200)
        raise("OnMouseMove")
        Assert.AreEqual(New Drawing.Point(start.X + 30, start.Y + 50), f.Location)
    End Sub

    <Test>
    Public Sub Check_SameHash_SaysLatest_AndDownloadsNothing()
        Serve()
        ' Bytes identical to the served file give the same hash as the one published.
        File.Copy(Newer, Exe)
        Dim f As New Global.Updater.Updater
        f.Show()

        Assert.AreEqual({"GSaveLight is already the latest version!"}, Messages)
        Assert.AreEqual("Update", f.Controls("btnDownload").Text)
        Assert.IsFalse(File.Exists(VersionIni))
    End Sub

    <Test>
    Public Sub Update_NewerExe_EndsRunningCopies_ReplacesAndStartsIt_AndRecordsVersion()
        Serve()
        Dim f As New Global.Updater.Updater
        f.Show()
        Dim progress = CType(f.Controls("ProgressBar1"), ProgressBar)
        File.Copy(Older, Exe)
        ' A native program named GSaveLight stands for a running copy of the main program.
        Dim running = Path.Combine(Served, "GSaveLight")
        File.Copy("/bin/sleep", running)
        Dim copy = Process.Start(New ProcessStartInfo(running, "60") With {.UseShellExecute = False})

        CType(f.Controls("btnDownload"), Button).PerformClick()
        ' A second click while the download runs starts nothing.
        CType(f.Controls("btnDownload"), Button).PerformClick()
        PumpUntil(Function() f.IsDisposed)

        Assert.IsTrue(copy.HasExited)
        Assert.AreEqual(File.ReadAllBytes(Newer), File.ReadAllBytes(Exe))
        ' The version.ini written locally must equal the server's file with its surrounding
        ' whitespace trimmed.
        Assert.AreEqual(File.ReadAllText(Path.Combine(Served, "version", "version.ini")).Trim(), File.ReadAllText(VersionIni))
        Assert.AreEqual(100, progress.Value)
        ' The Updater starts the new exe itself; the test waits for that process and kills it so
        ' it does not outlive the test.
        PumpUntil(Function() Process.GetProcesses().Any(AddressOf RunsGSaveLight))
        For Each started In Process.GetProcesses().Where(AddressOf RunsGSaveLight)
            started.Kill()
        Next
        ' The message of the start, made before GSaveLight.exe was laid beside it, and no error.
        Assert.AreEqual({"Please put this Updater.exe to [GSaveLight] folder"}, Messages)
    End Sub

    ' True when p runs the GSaveLight.exe of Updater.exe's folder.
    Private Shared Function RunsGSaveLight(p As Process) As Boolean
        Try
            ' /proc/<id>/cmdline holds the process arguments, and an IOException arises when the
            ' process has ended since the list was taken.
            Dim commandLine = File.ReadAllText("/proc/" & p.Id & "/cmdline")
            Return commandLine.Contains(Application.StartupPath) AndAlso commandLine.Contains("GSaveLight.exe")
        Catch ex As IOException
            Return False
        End Try
    End Function

    <Test>
    Public Sub Update_DownloadNotMatchingHashOrFailing_KeepsOldExe_AndSaysSo()
        Serve()
        File.Copy(Older, Exe)
        Dim servedExe = Path.Combine(Served, "update", "GSaveLight.exe")
        Dim savePath = GetType(Global.Updater.Updater).GetField("savePath", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' The appended text changes the served exe, so its hash no longer matches the published
        ' one.
        File.AppendAllText(servedExe, "changed")
        Dim f As New Global.Updater.Updater
        ' CheckForUpdates is called without Show, so no start-up message is raised and the first
        ' message comes from the check.
        f.CheckForUpdates()
        PumpUntil(Function() Messages.Count > 0)
        Assert.AreEqual({"Error: the downloaded file does not match the published hash."}, Messages)
        ' The private savePath field gives the download's location, which must not remain after a
        ' rejected download.
        Assert.IsFalse(File.Exists(CStr(savePath.GetValue(f))))

        ' With the served exe gone, the download gets a 404 and the old exe must stay unchanged.
        File.Delete(servedExe)
        Messages.Clear()
        Dim g As New Global.Updater.Updater
        g.CheckForUpdates()
        PumpUntil(Function() Messages.Count > 0)
        StringAssert.StartsWith("Error: The remote server returned an error: (404)", Messages.Single())
        Assert.AreEqual(File.ReadAllBytes(Older), File.ReadAllBytes(Exe))

        ' GSaveLight.exe held open without sharing, so it cannot be replaced.
        File.Copy(Newer, servedExe)
        Messages.Clear()
        Dim h As New Global.Updater.Updater
        h.CheckForUpdates()
        ' FileShare.None keeps the Updater from replacing the exe while messages are pumped; the
        ' stream is closed once a message has arrived.
        Using held As New FileStream(Exe, FileMode.Open, FileAccess.Read, FileShare.None)
            PumpUntil(Function() Messages.Count > 0)
        End Using
        StringAssert.StartsWith("Error: Sharing violation", Messages.Single())
        Assert.IsFalse(File.Exists(CStr(savePath.GetValue(h))))
    End Sub

    <Test>
    Public Sub Check_NoVersionIniOnTheServerOrNoGSaveLight_SaysSo()
        Serve()
        File.Delete(Path.Combine(Served, "version", "version.ini"))
        File.Copy(Older, Exe)
        Dim f As New Global.Updater.Updater
        f.Show()
        ' The exe exists during Show and is removed before the click, so the second check fails on
        ' the missing local file after the first fails on the server's 404.
        File.Delete(Exe)
        CType(f.Controls("btnDownload"), Button).PerformClick()
        Assert.AreEqual({"Error checking for updates: The remote server returned an error: (404) File not found.", "Error checking for updates: Could not find file """ & Exe & """"}, Messages)
    End Sub
End Class
