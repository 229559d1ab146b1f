Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Public Class Updater
    Dim GSaveLight As String = Path.Combine(Application.StartupPath, "GSaveLight.exe")
    Public versionIni As String = Path.Combine(Application.StartupPath, "version.ini")
    Public GSaveLite As String = Path.Combine(Application.StartupPath, Application.ExecutablePath)
    ''' <summary>
    ''' The ticks value is fixed when the form is created, so every check in one session requests
    ''' the same URL.
    ''' </summary>
    Dim remoteVersionURL As String = ConfigurationManager.AppSettings("UpdateServer") & "version/version.ini?timestamp=" & DateTime.Now.Ticks
    Private lastVersion As String = ""
    Private WithEvents WebClient As New WebClient
    Dim drag As Boolean
    Dim mousex As Integer, mousey As Integer
    Dim downloadpath As String = ""
    Dim downloadUrl As String = ""
    Dim savePath As String = ""
    Dim expectedHash As String = ""
    Dim checkIfDone As Boolean = False
    Dim versionText As String = ""

    Private Sub Me_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown, TitleLbl.MouseDown
        drag = True
        ' This stores the cursor's offset from the form's corner, so the form keeps that offset
        ' while dragging. The title label is wired in too because the form has no border.
        mousex = Windows.Forms.Cursor.Position.X - Me.Left
        mousey = Windows.Forms.Cursor.Position.Y - Me.Top
        Me.TopMost = False
        Me.Opacity = 0.75
    End Sub

    Private Sub Me_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove, TitleLbl.MouseMove
        If drag Then
            Me.Left = Windows.Forms.Cursor.Position.X - mousex
            Me.Top = Windows.Forms.Cursor.Position.Y - mousey
        End If
    End Sub

    Private Sub Me_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp, TitleLbl.MouseUp
        Me.Opacity = 1
        drag = False
    End Sub

    Private Sub btnDownload_Click(sender As Object, e As EventArgs) Handles btnDownload.Click
        CheckForUpdates()
    End Sub

    Sub StartDownload()
        Try
            Threading.Thread.Sleep(1000)
            btnDownload.Enabled = False

            ' Enforce TLS 1.2 for secure connection
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            ' Define the download URL and save path
            downloadpath = Application.StartupPath & "\GSaveLight.exe"
            Threading.Thread.Sleep(1000)
            downloadUrl = ConfigurationManager.AppSettings("UpdateServer") & "update/GSaveLight.exe"
            ' GetTempFileName creates an empty file, and the download writes over it.
            savePath = Path.GetTempFileName()
            Try
                btnDownload.Enabled = False
                ' This returns at once; progress and completion arrive through the WithEvents
                ' handlers on the UI thread.
                WebClient.DownloadFileAsync(New Uri(downloadUrl), savePath)
                Threading.Thread.Sleep(1000)
                btnDownload.Text = "Run"
            Catch ex As Exception
                MessageBox.Show("Error: " & ex.Message)
                btnDownload.Enabled = True
            End Try
        Catch ex As Exception
        End Try
    End Sub
    Private Sub WebClient_DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs) Handles WebClient.DownloadProgressChanged
        ' Update the UI with download progress (optional)

        ProgressBar1.Value = e.ProgressPercentage
        lblProgress.Text = "Downloaded: " & e.ProgressPercentage.ToString() & "%"

    End Sub

    Private Sub WebClient_DownloadFileCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs) Handles WebClient.DownloadFileCompleted
        checkIfDone = False
        If e.Cancelled Then
            MessageBox.Show("Download cancelled.")
        ElseIf e.Error IsNot Nothing Then
            MessageBox.Show("Error: " & e.Error.Message)
        Else
            checkIfDone = True
        End If
        btnDownload.Enabled = True

        If checkIfDone = True Then
            Try
                ' ComputeFileHash returns uppercase hex, and the comparison ignores case, so a
                ' lowercase published hash also matches.
                If Not String.Equals(ComputeFileHash(savePath), expectedHash, StringComparison.OrdinalIgnoreCase) Then
                    File.Delete(savePath)
                    MessageBox.Show("Error: the downloaded file does not match the published hash.")
                    Return
                End If
                ' The download goes to a temp file first, so the installed exe is only replaced
                ' after its hash has matched.
                File.Copy(savePath, downloadpath, True)
                File.WriteAllText(versionIni, versionText)
                File.Delete(savePath)
                System.Diagnostics.Process.Start(downloadpath)
                Threading.Thread.Sleep(1000)
                Application.Exit()
            Catch ex As Exception
                File.Delete(savePath)
                MessageBox.Show("Error: " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub CloseBtn_Click(sender As Object, e As EventArgs) Handles CloseBtn.Click
        Windows.Forms.Application.Exit()
    End Sub

    Private Sub Updater_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If My.Computer.FileSystem.FileExists(GSaveLight) Then
            CheckForUpdates()
        Else
            MsgBox("Please put this Updater.exe to [GSaveLight] folder")
        End If
    End Sub

    Public Sub CheckForUpdates()
        Dim localHash As String = ""

        Try
            ' Hitung MD5 hash dari file lokal
            Using stream As New FileStream(GSaveLight, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim hasher As New MD5CryptoServiceProvider()
                hasher.ComputeHash(stream)

                Dim sb As New StringBuilder()
                For Each b As Byte In hasher.Hash
                    ' Two uppercase hex digits per byte, so the 16 MD5 bytes become 32 characters. For
                    ' example, 0x0A gives "0A".
                    sb.Append(String.Format("{0:X2}", b)) ' Format dalam Hexadecimal
                Next
                localHash = UCase(sb.ToString())

                hasher.Clear()
            End Using

            ' Errors of the hashing above and of this download are reported by the Catch below.
            Dim webClient As New WebClient()
            Dim versionData As String = webClient.DownloadString(remoteVersionURL)

            Dim remoteHash As String = ParseVersion(versionData, "Hash")
            Dim remoteVer As String = ParseVersion(versionData, "LatestVersion")

            ' Cek apakah ada pembaruan
            ' The remote hash must be uppercase hex to equal localHash here, and a missing Hash
            ' key gives Nothing, which is reported as already the latest version.
            If remoteHash IsNot Nothing AndAlso remoteHash <> localHash Then
                If IsProcessRunning("GSaveLight") Then
                    ' Mematikan aplikasi GSaveLight.exe
                    For Each proc As Process In Process.GetProcessesByName("GSaveLight")
                        ' Every process with this name is ended so that GSaveLight.exe can be
                        ' overwritten when the download completes.
                        proc.Kill()
                    Next
                    Threading.Thread.Sleep(2000) ' Tunggu beberapa detik untuk memastikan aplikasi benar-benar tertutup
                End If
                ' Set before StartDownload because DownloadFileCompleted checks the downloaded
                ' file against expectedHash, and writes versionText to version.ini once the exe
                ' has been replaced.
                expectedHash = remoteHash
                versionText = "LatestVersion = " & remoteVer & vbCrLf & "Hash = " & remoteHash
                StartDownload()
            Else
                MsgBox("GSaveLight is already the latest version!")
            End If
        Catch ex As Exception
            MessageBox.Show("Error checking for updates: " & ex.Message, "Update Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Public Function IsProcessRunning(processName As String) As Boolean
        ' Mendapatkan semua instance dari proses berdasarkan nama
        If Process.GetProcessesByName(processName).Length > 0 Then
            ' Proses berjalan
            Return True
        Else
            ' Proses tidak berjalan
            Return False
        End If
    End Function

    Private Function ComputeFileHash(filePath As String) As String
        Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            Using hasher As New MD5CryptoServiceProvider()
                Dim sb As New StringBuilder()
                For Each b As Byte In hasher.ComputeHash(stream)
                    sb.Append(b.ToString("X2"))
                Next
                Return sb.ToString()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The first line containing the key wins, and the value is the text between the first and
    ''' second '='. For example, "Hash = AB12" gives "AB12".
    ''' </summary>
    Private Function ParseVersion(data As String, key As String) As String
        ' Normalize line endings
        Dim normalizedData As String = data.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)

        ' Split lines by newline character
        Dim lines As String() = normalizedData.Split(New String() {vbLf}, StringSplitOptions.None)

        ' Look for the requested key in the lines
        For Each line As String In lines
            ' Check if the line contains the key
            If line.Contains(key) Then
                ' Split the line by the '=' character and take the value part
                Dim parts As String() = line.Split(New String() {"="}, StringSplitOptions.None)
                If parts.Length > 1 Then
                    Return parts(1).Trim() ' Get the value part and trim whitespace
                End If
            End If
        Next

        ' Return Nothing if the key is not found
        Return Nothing
    End Function

End Class
