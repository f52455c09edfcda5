''' <summary>
''' Checks the tray menu's items and the window's hiding to the tray, on windows from ShowMainForm,
''' or from Application.Run for Avsluta. PerformClick on an item that opens a modal box does not
''' return until the box closes, so a Timer ticking in that box's loop answers it. Server.Requests
''' counts the page fetches, which lets each navigation caused by the menu be checked.
''' </summary>
Public Class TrayTests
    Inherits UserStateTest

    <Fact>
    Public Sub OpenBringsTheHiddenWindowBackRestored()
        Dim form = ShowMainForm()
        ' Minimizing is expected to hide the window to the tray.
        form.WindowState = FormWindowState.Minimized
        WaitUntil(Function() Not form.Visible)

        TrayItem(form, "Öppna").PerformClick()
        WaitUntil(Function() form.Visible AndAlso form.WindowState = FormWindowState.Normal)
        ' Waits and pumps once more so that a late hide after the restore would still be seen.
        Threading.Thread.Sleep(200)
        Application.DoEvents()
        Assert.True(form.Visible)
    End Sub

    <Fact>
    Public Sub ReloadClearsTheCachesAndFetchesThePageAgain()
        Dim form = ShowMainForm()
        Dim userData = Path.Combine(LocalData, "SupportChatAgent", "WebView2")
        ' The first fetch creates DiskCache under the WebView2 user data folder, which has one
        ' folder per kind of browsing data.
        WaitUntil(Function() Directory.Exists(Path.Combine(userData, "DiskCache")))
        Dim stale = {Path.Combine(userData, "DiskCache", "stale"), Path.Combine(userData, "CacheStorage", "stale")}
        Directory.CreateDirectory(Path.GetDirectoryName(stale(1)))
        For Each file In stale
            IO.File.WriteAllText(file, "")
        Next

        TrayItem(form, "Uppdatera").PerformClick()
        WaitUntil(Function() Server.Requests.Count = 2)
        Assert.Equal("/Pages/Agent/Login.aspx", Server.Requests.Last().Url.AbsolutePath)
        ' ClearBrowsingDataAsync deletes the folder of each kind, and DiskCache comes back with
        ' the reload's fetch but without the stale file.
        Assert.DoesNotContain(stale, AddressOf IO.File.Exists)
        Assert.Equal(Server.Url, AppSettings.GetServerUrl())
    End Sub

    ''' <summary>Picks Serveradress... and answers its input box as a user would; returns the address it showed.</summary>
    Private Shared Function AnswerServerAddress(form As MainForm, answer As String, button As String) As String
        Dim shown As String = Nothing
        Dim user As New Timer With {.Interval = 100, .Enabled = True}
        AddHandler user.Tick,
            Sub()
                Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Controls.OfType(Of TextBox)().Any())
                If box Is Nothing Then Return
                user.Stop()
                Dim input = box.Controls.OfType(Of TextBox)().Single()
                ' This is the text the box was opened with, which is the current address.
                shown = input.Text
                input.Text = answer
                box.Controls.OfType(Of Button)().Single(Function(b) b.Text = button).PerformClick()
            End Sub
        TrayItem(form, "Serveradress...").PerformClick()
        user.Dispose()
        Return shown
    End Function

    <Fact>
    Public Sub ServerAddressSavesOnOkAndKeepsTheOldOneOnCancelOrEmpty()
        Dim form = ShowMainForm()
        ' The window is hidden first, so the check below shows that OK brings it back.
        form.Hide()
        Dim other = Server.Url & "/other"

        Assert.Equal(Server.Url, AnswerServerAddress(form, other, "OK"))
        Assert.Equal(other, AppSettings.GetServerUrl())
        WaitUntil(Function() Server.Requests.Count = 2)
        ' The login path is appended to the saved address as is: /other followed by
        ' /Pages/Agent/Login.aspx.
        Assert.Equal("/other/Pages/Agent/Login.aspx", Server.Requests.Last().Url.AbsolutePath)
        Assert.True(form.Visible)

        Assert.Equal(other, AnswerServerAddress(form, "http://cancelled.test", "Cancel"))
        ' An empty answer must keep the old address and cause no new fetch, like Cancel.
        AnswerServerAddress(form, "", "OK")
        Assert.Equal(other, AppSettings.GetServerUrl())
        Assert.Equal(2, Server.Requests.Count)
    End Sub

    <Fact>
    Public Sub AutostartItemTogglesTheRunEntryAndShowsItsRealState()
        Dim form = ShowMainForm()
        Dim menu = Tray(form).ContextMenuStrip
        Dim item = TrayItem(form, "Starta automatiskt med Windows")
        AutostartHelper.SetEnabled(True)
        ' The Run entry was written outside the menu, so a checked item shows that the entry is
        ' read again when the menu opens.
        menu.Show(Point.Empty)
        Assert.True(item.Checked)
        menu.Close()

        item.PerformClick()
        Assert.False(AutostartHelper.IsEnabled())
        menu.Show(Point.Empty)
        Assert.False(item.Checked)
        menu.Close()

        item.PerformClick()
        Assert.True(AutostartHelper.IsEnabled())
        Assert.Equal("""" & Application.ExecutablePath & """", Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RunKey).GetValue("SupportChatAgent"))
    End Sub

    <Fact>
    Public Sub ExitEndsTheProgramAndRemovesTheTrayIcon()
        AppSettings.SetServerUrl(Server.Url)
        Dim form As New MainForm()
        ' Avsluta is clicked from inside the loop of Application.Run once the window is shown.
        AddHandler form.Shown, Sub() TrayItem(form, "Avsluta").PerformClick()
        ' Should Avsluta fail, the window is disposed after five seconds so that the test ends.
        Dim guard As New Timer With {.Interval = 5000, .Enabled = True}
        AddHandler guard.Tick, Sub() form.Dispose()

        Application.Run(form)
        guard.Dispose()
        Assert.False(Tray(form).Visible)
    End Sub

    <Fact>
    Public Sub CloseAndMinimizeHideToTheTrayWithOneHint()
        Dim form = ShowMainForm()
        Dim hints = 0
        AddHandler Tray(form).BalloonTipShown, Sub() hints += 1

        form.Close()
        ' Close must hide the window rather than dispose it, and show the hint once.
        WaitUntil(Function() Not form.Visible AndAlso hints = 1)
        Assert.False(form.IsDisposed)

        TrayItem(form, "Öppna").PerformClick()
        WaitUntil(Function() form.Visible AndAlso form.WindowState = FormWindowState.Normal)
        form.WindowState = FormWindowState.Minimized
        WaitUntil(Function() Not form.Visible)
        ' The pause and pump let a second hint from minimizing arrive before the count is checked.
        Threading.Thread.Sleep(200)
        Application.DoEvents()
        Assert.Equal(1, hints)
    End Sub
End Class
