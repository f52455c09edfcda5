Imports System.IO
Imports System.Net.Http
' Modal "runtime saknas" prompt with a one-click install:
' downloads the Evergreen Bootstrapper over HTTPS (TLS), verifies it is
' Microsoft-signed (see WebView2Check.IsSignedByMicrosoft), and runs it with
' /silent /install. A failure (e.g. an offline PC) degrades to a clear
' message and a retry button, never a crash.
Friend Class WebView2PrereqForm
    Inherits Form

    Private Shared ReadOnly Bg As Color = Color.FromArgb(15, 16, 20)
    Private Shared ReadOnly CardBg As Color = Color.FromArgb(31, 33, 40)
    Private Shared ReadOnly Divider As Color = Color.FromArgb(40, 43, 52)
    Private Shared ReadOnly TextWhite As Color = Color.FromArgb(244, 245, 247)
    Private Shared ReadOnly TextMuted As Color = Color.FromArgb(154, 162, 176)
    Private Shared ReadOnly Accent As Color = Color.FromArgb(52, 120, 246)
    Private Shared ReadOnly ErrorRed As Color = Color.FromArgb(255, 110, 110)

    Private ReadOnly lblStatus As Label
    Private ReadOnly progress As ProgressBar
    Private ReadOnly btnInstall As Button
    Private ReadOnly btnExit As Button

    Friend Sub New()
        Text = "Support Chat - Agent"
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(460, 270)
        BackColor = Bg
        ForeColor = TextWhite
        Font = New Font("Segoe UI", 9.0F)
        Try
            ' If the icon cannot be extracted, the form keeps the default icon.
            Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch
        End Try

        Dim accentBar = New Panel With {
            .Dock = DockStyle.Top, .Height = 3, .BackColor = Accent
        }
        Dim title = New Label With {
            .Text = "Microsoft WebView2 saknas",
            .Location = New Point(24, 22), .AutoSize = True,
            .Font = New Font("Segoe UI", 12.0F, FontStyle.Bold),
            .ForeColor = TextWhite
        }
        Dim message = New Label With {
            .Text = "Appen behöver Microsoft Edge WebView2 Runtime för att visa instrumentpanelen." & Environment.NewLine & Environment.NewLine &
                    "Den är gratis från Microsoft, installeras en gång och kräver inga administratörsrättigheter.",
            .Location = New Point(24, 56), .Size = New Size(412, 110),
            .ForeColor = TextMuted
        }
        lblStatus = New Label With {
            .Location = New Point(24, 170), .Size = New Size(412, 20),
            .ForeColor = TextMuted
        }
        progress = New ProgressBar With {
            .Location = New Point(24, 192), .Size = New Size(412, 8),
            .Visible = False, .Style = ProgressBarStyle.Continuous
        }
        btnInstall = MakeButton("Installera", primary:=True)
        btnInstall.Location = New Point(316, 216)
        AddHandler btnInstall.Click, AddressOf btnInstall_Click
        btnExit = MakeButton("Avsluta", primary:=False)
        btnExit.Location = New Point(188, 216)
        ' Closing the form ends Application.Run in EnsureRuntime, which then checks for the
        ' runtime again.
        AddHandler btnExit.Click, Sub() Me.Close()

        Controls.AddRange({accentBar, title, message, lblStatus, progress, btnInstall, btnExit})
        AcceptButton = btnInstall
        CancelButton = btnExit
    End Sub

    Private Shared Function MakeButton(buttonText As String, primary As Boolean) As Button
        Dim b = New Button With {
            .Text = buttonText, .Size = New Size(120, 36),
            .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand,
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold),
            .ForeColor = TextWhite,
            .BackColor = If(primary, Accent, CardBg)
        }
        b.FlatAppearance.BorderColor = If(primary, Accent, Divider)
        b.FlatAppearance.MouseOverBackColor = If(primary, Color.FromArgb(79, 142, 249), Color.FromArgb(37, 40, 49))
        Return b
    End Function

    ' Verifies the prerequisite and runs it in its own process. Starts the
    ' verified file directly (no cmd/launcher).
    Private Shared Function RunVerified(exe As String) As Integer
        ' Read handle held for the whole start (TOCTOU): the file cannot be
        ' modified or swapped between verifying it and Start opening it for exec.
        Using verified As New FileStream(exe, FileMode.Open, FileAccess.Read, FileShare.Read)
            If Not WebView2Check.IsSignedByMicrosoft(exe) Then Return -1
            Dim info As New System.Diagnostics.ProcessStartInfo(exe, "/silent /install") With {
                .UseShellExecute = False, .CreateNoWindow = True}
            Using p = System.Diagnostics.Process.Start(info)
                p.WaitForExit()
                Return p.ExitCode
            End Using
        End Using
    End Function

    Private Async Sub btnInstall_Click(sender As Object, e As EventArgs)
        ' Both buttons stay disabled until the attempt ends, so a second click cannot start a
        ' parallel download or close the form mid-install.
        btnInstall.Enabled = False
        btnExit.Enabled = False
        lblStatus.ForeColor = TextMuted
        ' Each attempt gets its own folder with eight hex characters from a new Guid, for example
        ' supportchat-webview2-3f9a1c2e, so a retry does not write into the folder of an earlier
        ' attempt.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "supportchat-webview2-" & Guid.NewGuid().ToString("N").Substring(0, 8))

        Try
            ' Enable TLS 1.2 before touching the wire.
            Net.ServicePointManager.SecurityProtocol = Net.ServicePointManager.SecurityProtocol Or
                                                       Net.SecurityProtocolType.Tls12
            Directory.CreateDirectory(dir)
            Dim exe As String = Path.Combine(dir, "MicrosoftEdgeWebview2Setup.exe")

            ' Real download progress so slow downloads don't look hung.
            progress.Visible = True
            Await DownloadWithProgress(WebView2Check.BootstrapperUrl, exe)

            lblStatus.Text = "Installerar WebView2 (kan ta en minut)..."
            progress.Style = ProgressBarStyle.Marquee
            ' Verifies and runs the EXE on a worker thread so the UI thread
            ' keeps pumping.
            Dim exitCode As Integer = Await Task.Run(Function() RunVerified(exe))
            progress.Style = ProgressBarStyle.Continuous

            ' Success is decided by the runtime probe, not by the exit code. exitCode only picks the
            ' error text.
            If WebView2Check.IsRuntimeInstalled() Then
                Me.Close()
            Else
                ' The failure is thrown so it reaches the same Catch as download errors and shows
                ' the same retry state.
                Throw New InvalidOperationException(
                    If(exitCode = -1, "Filen är inte signerad av Microsoft och körs inte.",
                       $"Installationen blev inte klar (kod {exitCode})."))
            End If
        Catch ex As Exception
            progress.Visible = False
            lblStatus.ForeColor = ErrorRed
            lblStatus.Text = ex.Message
            btnInstall.Text = "Försök igen"
            btnInstall.Enabled = True
            btnExit.Enabled = True
        Finally
            Try
                ' This runs after success and after failure. Delete errors, such as a file that is
                ' still locked, are swallowed so cleanup cannot replace the message already shown.
                If Directory.Exists(dir) Then Directory.Delete(dir, True)
            Catch
            End Try
        End Try
    End Sub

    ' Streamed download with percent progress on the bar when
    ' Content-Length is present, and a live byte count in the status label.
    Private Async Function DownloadWithProgress(url As String, destPath As String) As Task
        Using client As New HttpClient()
            client.Timeout = TimeSpan.FromMinutes(10)
            ' ResponseHeadersRead makes GetAsync return once the headers arrive, so the body is
            ' streamed and progress can be shown instead of the whole file being buffered first.
            Using response = Await client.GetAsync(url, HttpCompletionOption.ResponseHeadersRead)
                response.EnsureSuccessStatusCode()
                Dim total As Long? = response.Content.Headers.ContentLength
                Using content = Await response.Content.ReadAsStreamAsync()
                    Using fs = New FileStream(destPath, FileMode.Create, FileAccess.Write)
                        ' 81920 bytes is 80 KB, just under the 85,000-byte large object heap
                        ' threshold.
                        Dim buffer = New Byte(81919) {}
                        Dim readBytes As Long = 0
                        Dim bufferLen As Integer
                        progress.Value = 0
                        Do
                            bufferLen = Await content.ReadAsync(buffer, 0, buffer.Length)
                            If bufferLen = 0 Then Exit Do
                            Await fs.WriteAsync(buffer, 0, bufferLen)
                            readBytes += bufferLen
                            ' Without a Content-Length, or with zero, the bar stays at 0 and only
                            ' the byte count moves. The zero guard also prevents a division by
                            ' zero.
                            If total.HasValue AndAlso total.Value > 0 Then
                                ' For example, 1,536,000 of 2,048,000 bytes gives 153,600,000 \
                                ' 2,048,000 = 75. Math.Min caps the value at 100 if more bytes
                                ' arrive than the header declared, because ProgressBar rejects
                                ' values above its Maximum of 100.
                                progress.Value = CInt(Math.Min(100, readBytes * 100 \ total.Value))
                            End If
                            ' Integer division, so 1,536,000 bytes shows as 1500 KB.
                            lblStatus.Text = $"Laddar ner... {readBytes \ 1024} KB"
                        Loop
                    End Using
                End Using
            End Using
        End Using
    End Function
End Class
