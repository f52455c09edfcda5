' Hosts the agent web app in a WebView2 control inside a window that stays alive in the
' notification area. Closing or minimizing the window hides it, and only the tray's exit item ends
' the program. The constructor builds the tray icon and menu. Load creates the browser environment
' in the configured user-data folder, hooks the browser events and opens the login page on the
' server address from AppSettings. Pages send web messages back that either raise a tray balloon
' or, from the server's own origin, start an external helper with a numeric id, and popups open in
' PopupWindowForm windows that share the same environment.
Imports System.IO
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' CoreWebView2 stays Nothing until MainForm_Load has awaited EnsureCoreWebView2Async, which is
    ''' why tray handlers use ?. or test for Nothing.
    ''' </summary>
    Private ReadOnly WebView As New WebView2()
    Private ReadOnly TrayIcon As New NotifyIcon()
    ''' <summary>
    ''' Set only by the tray's exit item; MainForm_FormClosing reads it to tell a real exit from a
    ''' user close, which it turns into a minimize.
    ''' </summary>
    Private _isReallyExiting As Boolean = False
    ''' <summary>
    ''' Limits the "still running" balloon to the first hide in each run of the program.
    ''' </summary>
    Private _hasShownTrayHint As Boolean = False
    ''' <summary>
    ''' Set while the tray brings the window back: the Resize that Show raises may still report the
    ''' window as minimized, and must not hide it again.
    ''' </summary>
    Private _isOpening As Boolean = False

    Public Sub New()
        Text = "Support Chat - Agent"
        Width = 1280
        Height = 860
        StartPosition = FormStartPosition.CenterScreen
        Icon = AppIcon()

        WebView.Dock = DockStyle.Fill
        Controls.Add(WebView)

        ' The tray icon becomes visible here, before Load, so its items can be used while the
        ' browser is still starting.
        SetupTrayIcon()

        AddHandler Load, AddressOf MainForm_Load
        AddHandler FormClosing, AddressOf MainForm_FormClosing
        AddHandler Resize, AddressOf MainForm_Resize
    End Sub

    ''' <summary>
    ''' Takes the icon embedded in the running executable and falls back to the stock application
    ''' icon if extraction throws.
    ''' </summary>
    Private Function AppIcon() As Icon
        Try
            Return Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch
            Return SystemIcons.Application
        End Try
    End Function

    Private Sub SetupTrayIcon()
        TrayIcon.Icon = AppIcon()
        TrayIcon.Text = "Support Chat - Agent"
        TrayIcon.Visible = True

        Dim menu As New ContextMenuStrip()
        menu.Renderer = New DarkTrayMenuRenderer()
        menu.ShowImageMargin = True

        ' Each item gets a 16x16 glyph drawn by GlyphIcon in the light IconColor so it stands out
        ' on the dark menu background.
        menu.Items.Add(New ToolStripMenuItem("Öppna", GlyphIcon(&HE80F, IconColor), AddressOf TrayOpen_Click))
        menu.Items.Add(New ToolStripMenuItem("Uppdatera", GlyphIcon(&HE72C, IconColor), AddressOf TrayReload_Click))
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add(New ToolStripMenuItem("Serveradress...", GlyphIcon(&HE774, IconColor), AddressOf TrayChangeServer_Click))
        menu.Items.Add(New ToolStripSeparator())
        ' The autostart item is a field so TrayMenu_Opening can refresh its check mark;
        ' CheckOnClick is off because the mark is set from AutostartHelper, not toggled by the
        ' click.
        _autostartMenuItem.Text = "Starta automatiskt med Windows"
        _autostartMenuItem.CheckOnClick = False
        AddHandler _autostartMenuItem.Click, AddressOf TrayToggleAutostart_Click
        menu.Items.Add(_autostartMenuItem)
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add(New ToolStripMenuItem("Avsluta", GlyphIcon(&HE7E8, IconColor), AddressOf TrayExit_Click))
        AddHandler menu.Opening, AddressOf TrayMenu_Opening

        TrayIcon.ContextMenuStrip = menu
        ' Double-clicking the icon and clicking any balloon both restore the window, including the
        ' alert balloons raised from web messages.
        AddHandler TrayIcon.DoubleClick, AddressOf TrayOpen_Click
        AddHandler TrayIcon.BalloonTipClicked, AddressOf TrayOpen_Click
    End Sub

    Private ReadOnly _autostartMenuItem As New ToolStripMenuItem()

    Private Sub TrayMenu_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)
        ' Autostart state is read every time the menu opens, so changes made outside the program
        ' show up.
        _autostartMenuItem.Checked = AutostartHelper.IsEnabled()

        Dim menu = DirectCast(sender, ContextMenuStrip)
        ' Clips the menu to its current size with rounded corners of 8-pixel diameter: four
        ' 90-degree arcs run clockwise from the top left (180 to 270 degrees), and CloseFigure
        ' plus the implicit lines between arcs form the straight edges.
        Dim rect = New Rectangle(0, 0, menu.Width, menu.Height)
        Using path As New Drawing2D.GraphicsPath()
            path.AddArc(rect.X, rect.Y, 8, 8, 180, 90)
            path.AddArc(rect.Right - 8, rect.Y, 8, 8, 270, 90)
            path.AddArc(rect.Right - 8, rect.Bottom - 8, 8, 8, 0, 90)
            path.AddArc(rect.X, rect.Bottom - 8, 8, 8, 90, 90)
            path.CloseFigure()
            menu.Region = New Region(path)
        End Using
    End Sub

    Private Shared ReadOnly IconColor As Color = Color.FromArgb(225, 225, 225)

    Private Function GlyphIcon(codepoint As Int32, color As Color) As Image
        ' Draws one character of the symbol font centered in a 16x16 bitmap. MeasureString gives
        ' the glyph box, and half of the leftover space on each axis is the offset, so a 14x15 box
        ' is drawn at (1, 0.5). The caller owns the returned bitmap.
        Dim bmp As New Bitmap(16, 16)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
            Using f As New Font("Segoe MDL2 Assets", 11, FontStyle.Regular, GraphicsUnit.Point)
                Using brush As New SolidBrush(color)
                    Dim ch As String = Char.ConvertFromUtf32(codepoint)
                    Dim sz As SizeF = g.MeasureString(ch, f)
                    g.DrawString(ch, f, brush, (16 - sz.Width) / 2.0F, (16 - sz.Height) / 2.0F)
                End Using
            End Using
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Tray menu palette with three shades: one dark background for the drop-down and image margin,
    ''' one hover shade for selected and pressed items, and one border shade also used for
    ''' separators.
    ''' </summary>
    Private Class DarkTrayMenuColors
        Inherits ProfessionalColorTable

        Private Shared ReadOnly Background As Color = Color.FromArgb(&H20, &H20, &H20)
        Private Shared ReadOnly Hover As Color = Color.FromArgb(&H3E, &H3E, &H40)
        Private Shared ReadOnly BorderColor As Color = Color.FromArgb(&H3A, &H3A, &H3A)

        Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
            Get
                Return Background
            End Get
        End Property
        Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
            Get
                Return Background
            End Get
        End Property
        Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
            Get
                Return Background
            End Get
        End Property
        Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
            Get
                Return Background
            End Get
        End Property
        Public Overrides ReadOnly Property MenuBorder As Color
            Get
                Return BorderColor
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemBorder As Color
            Get
                Return BorderColor
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                Return Hover
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
            Get
                Return Hover
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
            Get
                Return Hover
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
            Get
                Return Hover
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
            Get
                Return Hover
            End Get
        End Property
        Public Overrides ReadOnly Property SeparatorDark As Color
            Get
                Return BorderColor
            End Get
        End Property
        Public Overrides ReadOnly Property SeparatorLight As Color
            Get
                Return BorderColor
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Applies DarkTrayMenuColors, paints item text near-white and replaces the base border drawing
    ''' with a plain one-pixel rectangle.
    ''' </summary>
    Private Class DarkTrayMenuRenderer
        Inherits ToolStripProfessionalRenderer

        Public Sub New()
            MyBase.New(New DarkTrayMenuColors())
        End Sub

        Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
            e.TextColor = Color.FromArgb(&HF0, &HF0, &HF0)
            MyBase.OnRenderItemText(e)
        End Sub

        Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
            Using pen As New Pen(ColorTable.MenuBorder)
                ' Width - 1 and Height - 1 keep the right and bottom edges inside the strip,
                ' because DrawRectangle covers one pixel beyond the given size.
                e.Graphics.DrawRectangle(pen, 0, 0, e.ToolStrip.Width - 1, e.ToolStrip.Height - 1)
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Clears only cache storage and the HTTP disk cache, leaving cookies and other stored data,
    ''' and then reloads so the page fetches fresh files. Before Load finishes, CoreWebView2 is
    ''' Nothing and the item does nothing; errors are swallowed.
    ''' </summary>
    Private Async Sub TrayReload_Click(sender As Object, e As EventArgs)
        Try
            If WebView.CoreWebView2 IsNot Nothing Then
                Await WebView.CoreWebView2.Profile.ClearBrowsingDataAsync(CoreWebView2BrowsingDataKinds.CacheStorage Or CoreWebView2BrowsingDataKinds.DiskCache)
                WebView.CoreWebView2.Reload()
            End If
        Catch
        End Try
    End Sub

    Private Sub TrayOpen_Click(sender As Object, e As EventArgs)
        ' _isOpening covers the Resize events raised by Show and by the WindowState change, so
        ' MainForm_Resize does not hide the window again while it is being restored.
        _isOpening = True
        Show()
        WindowState = FormWindowState.Normal
        _isOpening = False
        Activate()
    End Sub

    Private Sub TrayChangeServer_Click(sender As Object, e As EventArgs)
        Dim current = AppSettings.GetServerUrl()
        ' InputBox returns an empty string on Cancel, which the whitespace test treats as no
        ' change.
        Dim result = InputBox("Serverns webbadress:", "Support Chat - Agent", current)
        If Not String.IsNullOrWhiteSpace(result) Then
            AppSettings.SetServerUrl(result)
            ' Before MainForm_Load finishes setup this only saves the address, which Load then opens.
            NavigateToLogin()
            ' Brings the window up so the login page on the new server is visible.
            TrayOpen_Click(sender, e)
        End If
    End Sub

    Private Sub TrayToggleAutostart_Click(sender As Object, e As EventArgs)
        ' Toggles from the stored state, not from the menu's check mark.
        AutostartHelper.SetEnabled(Not AutostartHelper.IsEnabled())
    End Sub

    Private Sub TrayExit_Click(sender As Object, e As EventArgs)
        ' The flag must be set before Close so MainForm_FormClosing lets the close go through
        ' instead of minimizing.
        _isReallyExiting = True
        Close()
    End Sub

    Private Sub MainForm_Resize(sender As Object, e As EventArgs)
        ' Hiding a minimized window removes it from the taskbar and leaves only the tray icon.
        If WindowState = FormWindowState.Minimized AndAlso Not _isOpening Then
            Hide()
            If Not _hasShownTrayHint Then
                _hasShownTrayHint = True
                TrayIcon.ShowBalloonTip(3000, "Support Chat - Agent", "Appen körs fortfarande i bakgrunden. Dubbelklicka på ikonen för att öppna igen.", ToolTipIcon.Info)
            End If
        End If
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs)
        ' Only a user close, such as the title-bar button or Alt+F4, becomes a minimize, and that
        ' minimize then triggers the hide in MainForm_Resize. Closes for other reasons, such as
        ' Windows shutting down, proceed.
        If Not _isReallyExiting AndAlso e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            WindowState = FormWindowState.Minimized
            Return
        End If
        ' Removes the icon from the notification area as the program ends.
        TrayIcon.Visible = False
    End Sub

    Private Sub NavigateToLogin()
        Dim baseUrl = AppSettings.GetServerUrl()
        ' Does nothing while CoreWebView2 is Nothing, that is, before MainForm_Load has finished;
        ' Load calls this again at its end.
        WebView.CoreWebView2?.Navigate(baseUrl & "/Pages/Agent/Login.aspx")
    End Sub

    ''' <summary>
    ''' True when the address is on the configured server: the same scheme, host and port.
    ''' </summary>
    Private Function IsServerAddress(address As String) As Boolean
        ' Both strings must parse as absolute URIs, otherwise the result is False. SchemeAndServer
        ' ignores path and query but includes the port, so another page on the same host matches,
        ' while the same host over another scheme or port does not.
        Dim page As Uri = Nothing, server As Uri = Nothing
        Return Uri.TryCreate(address, UriKind.Absolute, page) AndAlso Uri.TryCreate(AppSettings.GetServerUrl(), UriKind.Absolute, server) AndAlso
            Uri.Compare(page, server, UriComponents.SchemeAndServer, UriFormat.Unescaped, StringComparison.OrdinalIgnoreCase) = 0
    End Function

    ''' <summary>
    ''' Microphone and camera are granted without a prompt to the server's own pages. Other sites and
    ''' permission kinds keep their default state.
    ''' </summary>
    Private Sub CoreWebView2_PermissionRequested(sender As Object, e As CoreWebView2PermissionRequestedEventArgs)
        ' State is set only for matching requests; every other request keeps its default state,
        ' and nothing is denied here.
        Select Case e.PermissionKind
            Case CoreWebView2PermissionKind.Microphone, CoreWebView2PermissionKind.Camera
                If IsServerAddress(e.Uri) Then e.State = CoreWebView2PermissionState.Allow
        End Select
    End Sub

    Private Sub CoreWebView2_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        Dim msg As String
        Try
            ' TryGetWebMessageAsString throws when the page posted something other than a string,
            ' such as a JSON object, and those messages are dropped.
            msg = e.TryGetWebMessageAsString()
        Catch
            Return
        End Try
        If String.IsNullOrEmpty(msg) Then Return

        LogDebug("WebMessageReceived: " & msg)

        ' The payload after this prefix is the peer id handed to the remote-help tool. Only the
        ' server's own pages may start it.
        If msg.StartsWith("fjarrhjalpConnect:") Then
            ' e.Source is the address of the posting document; a connect message from any other
            ' origin is dropped without notice.
            If IsServerAddress(e.Source) Then LaunchFjarrhjalp(msg.Substring("fjarrhjalpConnect:".Length))
            Return
        End If

        ' The first matching prefix wins, and the text after it becomes a balloon; messages with
        ' no known prefix are ignored.
        For Each prefix In {"newVisitorWaiting:", "newColleagueMessage:", "newIncomingCall:", "newKnock:", "autoAssigned:"}
            If msg.StartsWith(prefix) Then
                ShowTrayAlert(msg.Substring(prefix.Length))
                Return
            End If
        Next
    End Sub

    Private Sub LaunchFjarrhjalp(peerId As String)
        ' Keeps only digit characters, so the command line gets nothing else from the page; "123
        ' 456-7" becomes "1234567". Char.IsDigit also accepts non-ASCII decimal digits. An id
        ' without digits starts nothing.
        Dim digits = New String(peerId.Where(Function(c) Char.IsDigit(c)).ToArray())
        If digits.Length = 0 Then Return
        Try
            ' The helper is looked for only at this fixed path under the user's local application
            ' data; if it is missing, a balloon says so instead.
            Dim exePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Programs", "RemoteDesktop", "RemoteDesktop.exe")
            If Not File.Exists(exePath) Then
                ShowTrayAlert("Fjärrhjälp-appen (Remote Desktop) är inte installerad på den här datorn. Ladda ner och installera den, prova sedan igen.")
                Return
            End If
            ' Runs the helper through the shell with the arguments "connect" and the digits.
            Process.Start(New ProcessStartInfo(exePath, $"connect {digits}") With {.UseShellExecute = True})
        Catch ex As Exception
            ' A failed start is reported in a balloon and not raised further.
            ShowTrayAlert("Kunde inte starta Fjärrhjälp: " & ex.Message)
        End Try
    End Sub

    Private Sub ShowTrayAlert(text As String)
        Try
            LogDebug("ShowTrayAlert: TrayIcon.Visible=" & TrayIcon.Visible & " text=" & text)
            TrayIcon.BalloonTipTitle = "Support Chat - Agent"
            ' A blank payload still shows a fixed fallback text.
            TrayIcon.BalloonTipText = If(String.IsNullOrWhiteSpace(text), "Något nytt väntar på dig.", text)
            TrayIcon.BalloonTipIcon = ToolTipIcon.Info
            ' 8000 ms is only the requested timeout; Windows decides how long the balloon actually
            ' stays.
            TrayIcon.ShowBalloonTip(8000)
            LogDebug("ShowTrayAlert: ShowBalloonTip called OK")
        Catch ex As Exception
            LogDebug("ShowTrayAlert: EXCEPTION " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Appends a timestamped line to debug.log in a SupportChatAgent folder under local application
    ''' data and creates the folder if needed. Any I/O error is ignored so logging never interrupts
    ''' the caller.
    ''' </summary>
    Private Sub LogDebug(line As String)
        Try
            Dim dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "SupportChatAgent")
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            File.AppendAllText(Path.Combine(dir, "debug.log"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "  " & line & Environment.NewLine)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' As an Async Sub, this lets the form appear while the environment is created, and an
    ''' exception after an Await reaches Application.ThreadException, which Program handles.
    ''' </summary>
    Private Async Sub MainForm_Load(sender As Object, e As EventArgs)
        Dim userDataFolder = AppSettings.GetWebView2UserDataFolder()
        If Not Directory.Exists(userDataFolder) Then
            Directory.CreateDirectory(userDataFolder)
        End If
        ' Nothing for the browser folder and options selects the installed runtime with default
        ' options; the user-data folder holds the profile, cookies and cache.
        Dim env = Await CoreWebView2Environment.CreateAsync(Nothing, userDataFolder, Nothing)
        Await WebView.EnsureCoreWebView2Async(env)
        ' Appends a product token to the default user agent, so every request from this client
        ' carries it.
        WebView.CoreWebView2.Settings.UserAgent = WebView.CoreWebView2.Settings.UserAgent & " SupportChatAgentDesktop/1.0"
        ' Handlers are attached before the first navigation, so no early popup, permission request
        ' or message is missed.
        AddHandler WebView.CoreWebView2.NewWindowRequested, AddressOf CoreWebView2_NewWindowRequested
        AddHandler WebView.CoreWebView2.PermissionRequested, AddressOf CoreWebView2_PermissionRequested
        AddHandler WebView.CoreWebView2.WebMessageReceived, AddressOf CoreWebView2_WebMessageReceived

        NavigateToLogin()
    End Sub

    Private Async Sub CoreWebView2_NewWindowRequested(sender As Object, e As CoreWebView2NewWindowRequestedEventArgs)
        ' The deferral keeps the new-window request pending across the Awaits; Finally completes
        ' it even when setup throws.
        Dim deferral = e.GetDeferral()
        Try
            Dim popup As New PopupWindowForm()
            Dim feats = e.WindowFeatures
            ' The size given by window.open is used only when both sides are positive; otherwise
            ' the popup keeps its 900x700 default.
            If feats IsNot Nothing AndAlso feats.HasSize AndAlso feats.Width > 0 AndAlso feats.Height > 0 Then
                popup.ClientSize = New Size(CInt(feats.Width), CInt(feats.Height))
            End If
            popup.Show()
            ' The popup's browser must use the opener's environment for NewWindow to be accepted,
            ' and it is initialized only after the form is shown.
            Await popup.WebView.EnsureCoreWebView2Async(DirectCast(sender, CoreWebView2).Environment)
            e.NewWindow = popup.WebView.CoreWebView2
            e.Handled = True
            ' window.close() in the popup's page closes its form, and the form's caption follows
            ' the page title.
            AddHandler popup.WebView.CoreWebView2.WindowCloseRequested, Sub(s, args) popup.Close()
            AddHandler popup.WebView.CoreWebView2.DocumentTitleChanged, Sub(s, args) popup.Text = popup.WebView.CoreWebView2.DocumentTitle
        Finally
            deferral.Complete()
        End Try
    End Sub
End Class
