''' <summary>
''' Entry point: UI-thread exceptions are caught and shown in an error box instead of ending the
''' program, the WebView2 runtime check must pass, and MainForm then runs; if the check fails, Main
''' returns.
''' </summary>
Friend Module Program
    Private Sub OnThreadException(sender As Object, e As Threading.ThreadExceptionEventArgs)
        MessageBox.Show("Ett oväntat fel uppstod:" & Environment.NewLine & Environment.NewLine & e.Exception.Message,
                        "Support Chat - Agent", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    <STAThread>
    Public Sub Main()
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        AddHandler Application.ThreadException, AddressOf OnThreadException
        If Not WebView2Check.EnsureRuntime() Then Return
        Application.Run(New MainForm())
    End Sub
End Module
