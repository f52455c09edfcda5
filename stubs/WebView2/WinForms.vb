' Stand-in for the WebView2 control of the Microsoft Edge WebView2 Runtime, which these machines lack:
' instead of rendering the page it paints the current address and the page's title, or the error of
' the last navigation.
Imports Microsoft.Web.WebView2.Core

Namespace Microsoft.Web.WebView2.WinForms

    Public Class WebView2
        Inherits Control

        Public ReadOnly Property CoreWebView2 As CoreWebView2

        ''' <summary>Creates the CoreWebView2 on the first call; later calls keep it.</summary>
        Public Function EnsureCoreWebView2Async(environment As CoreWebView2Environment) As Task
            If _CoreWebView2 Is Nothing Then
                _CoreWebView2 = New CoreWebView2(environment)
                AddHandler _CoreWebView2.Changed, Sub() Invalidate()
            End If
            Return Task.CompletedTask
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If CoreWebView2 Is Nothing Then Return
            Dim lines = CoreWebView2.Source & System.Environment.NewLine & If(CoreWebView2.NavigationError, CoreWebView2.DocumentTitle)
            TextRenderer.DrawText(e.Graphics, lines, Font, ClientRectangle, ForeColor,
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
        End Sub
    End Class
End Namespace
