Imports Microsoft.Win32

Public Class StartTests
    Inherits UserStateTest

    <Fact>
    Public Sub StartOpensTheSavedServersLoginPageAsTheDesktopClient()
        Dim form = ShowMainForm()

        ' Single requires that the window fetched its first page exactly once.
        Dim request As Net.HttpListenerRequest = Server.Requests.Single()
        Assert.Equal("/Pages/Agent/Login.aspx", request.Url.AbsolutePath)
        ' The program's own tag follows the default UserAgent, after a space.
        Assert.EndsWith(" SupportChatAgentDesktop/1.0", request.UserAgent)
        Assert.True(form.Visible)
        Assert.True(Tray(form).Visible)
        Assert.True(Directory.Exists(Path.Combine(LocalData, "SupportChatAgent", "WebView2")))
        ' The title arrives only after the asynchronous fetch ends, so the test waits for it.
        WaitUntil(Function() Page(form).DocumentTitle = "Page /Pages/Agent/Login.aspx")
    End Sub

    <Fact>
    Public Sub WithoutTheRuntimeThePromptOpensAndAvslutaEndsIt()
        Dim shownPrompt As WebView2PrereqForm = Nothing
        ' EnsureRuntime is expected to show the prompt modally and block, so this timer, ticking
        ' in the prompt's message loop, plays the user.
        Dim clicker As New Timer With {.Interval = 100, .Enabled = True}
        AddHandler clicker.Tick,
            Sub()
                shownPrompt = Application.OpenForms.OfType(Of WebView2PrereqForm)().FirstOrDefault()
                shownPrompt?.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Avsluta").PerformClick()
            End Sub
        ' This makes GetAvailableBrowserVersionString return Nothing, as on a machine without the
        ' runtime, and the Finally clears it for later tests.
        Environment.SetEnvironmentVariable("WEBVIEW2_STANDIN_MISSING", "1")
        Try
            Assert.False(WebView2Check.EnsureRuntime())
        Finally
            Environment.SetEnvironmentVariable("WEBVIEW2_STANDIN_MISSING", Nothing)
            clicker.Dispose()
        End Try
        Assert.NotNull(shownPrompt)

        Dim unsigned = Path.Combine(LocalData, "MicrosoftEdgeWebview2Setup.exe")
        ' An unsigned file under the setup's name must fail the signature check.
        File.WriteAllBytes(unsigned, {77, 90, 0, 0})
        Assert.False(WebView2Check.IsSignedByMicrosoft(unsigned))
    End Sub

    <Fact>
    Public Sub AppSettings_GivesLocalhostUntilAnAddressIsSaved()
        ' Removes any saved value so that the default shows, and UserStateTest puts the user's own
        ' value back on Dispose.
        Using key = Registry.CurrentUser.CreateSubKey(SettingsKey)
            key.DeleteValue("ServerUrl", False)
        End Using
        Assert.Equal("http://localhost", AppSettings.GetServerUrl())

        AppSettings.SetServerUrl("https://chat.example.test/")
        Assert.Equal("https://chat.example.test/", AppSettings.GetServerUrl())
    End Sub

    <Fact>
    Public Sub AnErrorOnTheUiThreadIsReportedAndTheProgramKeepsRunning()
        AppSettings.SetServerUrl(Server.Url)
        Dim failing = False
        Dim report As String = Nothing
        ' Program.Main runs its own message loop, so this timer acts inside it: first it makes a
        ' paint fail, then it reads and closes the error box, then it exits.
        Dim user As New Timer With {.Interval = 100, .Enabled = True}
        AddHandler user.Tick,
            Sub()
                Dim main = Application.OpenForms.OfType(Of MainForm)().FirstOrDefault()
                If main Is Nothing Then Return
                ' Any form other than the main window is taken to be the error report.
                Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot main)
                If Not failing Then
                    ' The window's next paint fails once.
                    failing = True
                    ' This throws only while no report has been read, so later paints succeed.
                    AddHandler main.Paint, Sub() If report Is Nothing Then Throw New InvalidOperationException("Testfel")
                    main.Invalidate()
                ElseIf box IsNot Nothing Then
                    report = Field(Of String)(box, "msgbox_text")
                    box.Close()
                ElseIf report IsNot Nothing Then
                    TrayItem(main, "Avsluta").PerformClick()
                End If
            End Sub

        ' Returns once Avsluta has ended the message loop.
        Program.Main()
        user.Dispose()
        Assert.StartsWith("Ett oväntat fel uppstod:", report)
        Assert.EndsWith("Testfel", report)
    End Sub
End Class
