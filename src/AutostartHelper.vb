Imports Microsoft.Win32

''' <summary>
''' The per-user autostart entry: this program's value under HKCU\...\CurrentVersion\Run.
''' </summary>
Friend Module AutostartHelper

    Private Const RunKeyPath As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Const ValueName As String = "SupportChatAgent"

    Friend Function IsEnabled() As Boolean
        Using key = Registry.CurrentUser.OpenSubKey(RunKeyPath)
            Return key?.GetValue(ValueName) IsNot Nothing
        End Using
    End Function

    ''' <summary>Writes the quoted path of this program, or removes the value.</summary>
    Friend Sub SetEnabled(enabled As Boolean)
        Using key = Registry.CurrentUser.CreateSubKey(RunKeyPath)
            If enabled Then
                key.SetValue(ValueName, """" & Application.ExecutablePath & """")
            Else
                key.DeleteValue(ValueName, False)
            End If
        End Using
    End Sub
End Module
