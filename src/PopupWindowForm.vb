' Plain 900x700 window filled by a public WebView2, which MainForm initializes for popups and
' closes.
Imports Microsoft.Web.WebView2.WinForms

Public Class PopupWindowForm
    Inherits Form

    Public ReadOnly WebView As New WebView2()

    Public Sub New()
        Text = "Support Chat"
        Width = 900
        Height = 700
        StartPosition = FormStartPosition.CenterScreen
        WebView.Dock = DockStyle.Fill
        Controls.Add(WebView)
    End Sub
End Class
