Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Per-user settings: the server address under HKCU\Software\SupportChatAgent, and the WebView2 data
''' under LocalApplicationData\SupportChatAgent beside debug.log.
''' </summary>
Friend Module AppSettings

    Private Const KeyPath As String = "Software\SupportChatAgent"
    Private Const ServerUrlValue As String = "ServerUrl"
    Private Const DefaultServerUrl As String = "http://localhost"

    ''' <summary>The saved server address, or http://localhost when none is saved.</summary>
    Friend Function GetServerUrl() As String
        Using key = Registry.CurrentUser.OpenSubKey(KeyPath)
            Dim url = TryCast(key?.GetValue(ServerUrlValue), String)
            Return If(String.IsNullOrEmpty(url), DefaultServerUrl, url)
        End Using
    End Function

    ''' <summary>Saves the address as given; NavigateToLogin appends the login path to it as is.</summary>
    Friend Sub SetServerUrl(url As String)
        Using key = Registry.CurrentUser.CreateSubKey(KeyPath)
            key.SetValue(ServerUrlValue, url)
        End Using
    End Sub

    Friend Function GetWebView2UserDataFolder() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "SupportChatAgent", "WebView2")
    End Function
End Module
