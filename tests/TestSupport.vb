Imports System.Net
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Win32

' One UI thread at a time: the tests show forms and pump their messages on the test's own thread.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Leaves the user's state as the test found it: the saved address and the Run entry are put back, and
''' LocalApplicationData (debug.log, the WebView2 data, the remote-help tool) is a new temporary folder.
''' </summary>
Public MustInherit Class UserStateTest
    Implements IDisposable

    Protected Const SettingsKey As String = "Software\SupportChatAgent"
    Protected Const RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private ReadOnly _serverUrl As Object = Registry.CurrentUser.OpenSubKey(SettingsKey)?.GetValue("ServerUrl")
    Private ReadOnly _runEntry As Object = Registry.CurrentUser.OpenSubKey(RunKey)?.GetValue("SupportChatAgent")
    Private ReadOnly _dataHome As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
    Protected ReadOnly LocalData As String = Path.Combine(Path.GetTempPath(), "supportchat-test-" & Guid.NewGuid().ToString("N"))
    Protected ReadOnly Server As New PageServer()

    Protected Sub New()
        Directory.CreateDirectory(LocalData)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", LocalData)
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            If TypeOf f Is MainForm Then Tray(DirectCast(f, MainForm)).Dispose()
            f.Dispose()
        Next
        Server.Dispose()
        ' Lets the fetches still under way end before their cache folder goes.
        Dim settle = Stopwatch.StartNew()
        WaitUntil(Function() settle.ElapsedMilliseconds > 300)
        Restore(SettingsKey, "ServerUrl", _serverUrl)
        Restore(RunKey, "SupportChatAgent", _runEntry)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", _dataHome)
        Directory.Delete(LocalData, True)
    End Sub

    Private Shared Sub Restore(keyPath As String, name As String, value As Object)
        Using key = Registry.CurrentUser.CreateSubKey(keyPath)
            If value Is Nothing Then key.DeleteValue(name, False) Else key.SetValue(name, value)
        End Using
    End Sub

    ''' <summary>A MainForm as Program.Main makes it, shown, once its first page has been asked for.</summary>
    Protected Function ShowMainForm() As MainForm
        AppSettings.SetServerUrl(Server.Url)
        Dim form As New MainForm()
        form.Show()
        WaitUntil(Function() Server.Requests.Count = 1)
        Return form
    End Function

    ''' <summary>Pumps this thread's messages until the condition holds; fails after ten seconds.</summary>
    Protected Shared Sub WaitUntil(condition As Func(Of Boolean))
        Dim watch = Stopwatch.StartNew()
        Do Until condition()
            If watch.Elapsed.TotalSeconds > 10 Then Throw New TimeoutException("The condition did not hold in time.")
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>Reads one of the form's own fields, such as its TrayIcon or WebView.</summary>
    Protected Shared Function Field(Of T)(owner As Object, name As String) As T
        Return DirectCast(owner.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(owner), T)
    End Function

    Protected Shared Function Tray(form As MainForm) As NotifyIcon
        Return Field(Of NotifyIcon)(form, "TrayIcon")
    End Function

    Protected Shared Function TrayItem(form As MainForm, text As String) As ToolStripMenuItem
        Return Tray(form).ContextMenuStrip.Items.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = text)
    End Function

    Protected Shared Function Page(form As MainForm) As CoreWebView2
        Return Field(Of WebView2)(form, "WebView").CoreWebView2
    End Function
End Class

''' <summary>A page server on loopback: answers every path with a page titled after it, and keeps each request.</summary>
Public Class PageServer
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener()
    Public ReadOnly Url As String
    Public ReadOnly Requests As New Concurrent.ConcurrentQueue(Of HttpListenerRequest)()

    Public Sub New()
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        _listener.Prefixes.Add(Url & "/")
        _listener.Start()
        Task.Run(AddressOf Serve)
    End Sub

    Private Sub Serve()
        Try
            Do
                Dim context = _listener.GetContext()
                Requests.Enqueue(context.Request)
                Dim body = Text.Encoding.UTF8.GetBytes("<html><head><title>Page " & context.Request.Url.AbsolutePath & "</title></head></html>")
                context.Response.OutputStream.Write(body, 0, body.Length)
                context.Response.Close()
            Loop
        Catch
            ' The listener was stopped.
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class
