''' <summary>
''' Drives the main window's page through the page calls of CoreWebView2 and checks what the program
''' does in answer: starting the remote-help tool, tray alerts, permissions and popups. Each window
''' comes from ShowMainForm, so the page starts on the saved server's login page. Navigate sets
''' Source before its first Await, so a page call made right after it already carries the new
''' address.
''' </summary>
Public Class PageTests
    Inherits UserStateTest

    <Fact>
    Public Sub ConnectStartsTheRemoteHelpToolWithTheDigitsOnly()
        Dim form = ShowMainForm()
        ' No RemoteDesktop.exe exists yet under the temporary LocalApplicationData, so the test
        ' expects a balloon instead of a start.
        Page(form).PostWebMessageFromPage("fjarrhjalpConnect:123 456-789")
        Assert.Contains("inte installerad", Tray(form).BalloonTipText)

        Dim toolFolder = Path.Combine(LocalData, "Programs", "RemoteDesktop")
        Directory.CreateDirectory(toolFolder)
        ' CodeBase is a file URI, and LocalPath turns it into the path of the built tool beside
        ' the test assembly.
        Dim built = Path.Combine(Path.GetDirectoryName(New Uri(GetType(PageTests).Assembly.CodeBase).LocalPath), "RemoteDesktop.exe")
        File.Copy(built, Path.Combine(toolFolder, "RemoteDesktop.exe"))
        Dim log = Path.Combine(toolFolder, "RemoteDesktop.log")
        ' This message has no digits, so the exact log checked at the end must show that it
        ' started nothing.
        Page(form).PostWebMessageFromPage("fjarrhjalpConnect:no digits")
        ' A page of another site, reached for example through a link in a chat, starts nothing.
        Using otherSite As New PageServer()
            Page(form).Navigate(otherSite.Url & "/chat-link")
            Page(form).PostWebMessageFromPage("fjarrhjalpConnect:555")
        End Using
        Page(form).Navigate(Server.Url & "/Pages/Agent/Login.aspx")
        Page(form).PostWebMessageFromPage("fjarrhjalpConnect:123 456-789")
        WaitUntil(Function() File.Exists(log))
        ' Gives any start from the earlier messages time to append its own line before the log is
        ' read.
        Threading.Thread.Sleep(500)
        ' "123 456-789" keeps only its digits, 123456789, after the word connect, and there is a
        ' single line.
        Assert.Equal("connect 123456789" & Environment.NewLine, File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub AlertsShowTheirPayloadAndOtherMessagesAreDropped()
        Dim form = ShowMainForm()
        For Each prefix In {"newVisitorWaiting:", "newColleagueMessage:", "newIncomingCall:", "newKnock:", "autoAssigned:"}
            Page(form).PostWebMessageFromPage(prefix & "Anna väntar " & prefix)
            Assert.Equal("Anna väntar " & prefix, Tray(form).BalloonTipText)
        Next
        Page(form).PostWebMessageFromPage("newKnock:")
        Assert.Equal("Något nytt väntar på dig.", Tray(form).BalloonTipText)

        Page(form).PostWebMessageFromPage("unknownAlert:Anna")
        ' 42 is not a string, so TryGetWebMessageAsString would throw, and the balloon must stay
        ' as it was.
        Page(form).PostWebMessageFromPage(42)
        Assert.Equal("Något nytt väntar på dig.", Tray(form).BalloonTipText)
        Dim log = File.ReadAllText(Path.Combine(LocalData, "SupportChatAgent", "debug.log"))
        Assert.Contains("WebMessageReceived: newIncomingCall:Anna väntar newIncomingCall:", log)
        Assert.Contains("WebMessageReceived: unknownAlert:Anna", log)
    End Sub

    <Fact>
    Public Sub MicrophoneAndCameraAreAllowedToTheServerOtherKindsAndSitesKeepTheDefault()
        ' This is qualified because the local named page hides the Page helper, since Visual Basic
        ' ignores case.
        Dim page = PageTests.Page(ShowMainForm())
        Assert.Equal(CoreWebView2PermissionState.Allow, page.RequestPermissionFromPage(CoreWebView2PermissionKind.Microphone))
        Assert.Equal(CoreWebView2PermissionState.Allow, page.RequestPermissionFromPage(CoreWebView2PermissionKind.Camera))
        ' 3 is a kind other than these two.
        Assert.Equal(CoreWebView2PermissionState.Default, page.RequestPermissionFromPage(CType(3, CoreWebView2PermissionKind)))
        ' Another site keeps the default for these too.
        Using otherSite As New PageServer()
            page.Navigate(otherSite.Url & "/chat-link")
            Assert.Equal(CoreWebView2PermissionState.Default, page.RequestPermissionFromPage(CoreWebView2PermissionKind.Camera))
        End Using
    End Sub

    <Fact>
    Public Sub WindowOpenShowsAPopupOfThatSizeThatFollowsAndClosesWithThePage()
        Dim page = PageTests.Page(ShowMainForm())
        ' The returned task ends only after any deferral is completed and the given window was
        ' told to navigate.
        Dim opened = page.OpenWindowFromPage(Server.Url & "/popup", New Size(400, 300))
        WaitUntil(Function() opened.IsCompleted)
        Dim popup = Application.OpenForms.OfType(Of PopupWindowForm)().Single()
        Assert.Equal(New Size(400, 300), popup.ClientSize)
        Assert.Same(page.Environment, popup.WebView.CoreWebView2.Environment)
        WaitUntil(Function() popup.Text = "Page /popup")

        popup.WebView.CoreWebView2.CloseWindowFromPage()
        Assert.True(popup.IsDisposed)

        ' Without a size, HasSize is False, and the test expects an outer Size of 900 by 700.
        opened = page.OpenWindowFromPage(Server.Url & "/unsized", Nothing)
        WaitUntil(Function() opened.IsCompleted)
        Assert.Equal(New Size(900, 700), Application.OpenForms.OfType(Of PopupWindowForm)().Single().Size)
    End Sub
End Class
