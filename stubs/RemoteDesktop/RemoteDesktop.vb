' Stand-in for the remote-help tool RemoteDesktop.exe, which these machines lack: it connects to no one
' and only appends the arguments it was started with to RemoteDesktop.log beside itself.
Imports System.IO

Module RemoteDesktop
    Sub Main(args As String())
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RemoteDesktop.log"), String.Join(" ", args) & Environment.NewLine)
    End Sub
End Module
