Imports System.Runtime.InteropServices
Imports Microsoft.Web.WebView2.Core

' The main window hosts the portal in Microsoft WebView2. Not
' every Windows 10/11 machine ships with the WebView2 Runtime (the Evergreen
' runtime is NOT part of the base OS image; it arrives via Windows/Edge
' updates). Without the runtime CoreWebView2.InitializeAsync fails
' and the main window is a blank grey panel.
'
' This module detects a missing runtime and offers to install it once,
' instead of silently breaking. The Evergreen Bootstrapper is downloaded
' from go.microsoft.com ONLY after the user confirms, and its Authenticode
' signature is verified (Microsoft-signed) before it is executed.
Friend Module WebView2Check

    Friend Const BootstrapperUrl As String = "https://go.microsoft.com/fwlink/p/?LinkId=2124703"

    ''' <summary>True when a WebView2 Runtime is present to host the portal.</summary>
    Friend Function IsRuntimeInstalled() As Boolean
        Try
            ' Null/empty version => no Evergreen runtime installed.
            Return Not String.IsNullOrEmpty(CoreWebView2Environment.GetAvailableBrowserVersionString(Nothing, Nothing))
        Catch
            ' Any exception from the version probe counts as "not installed", so the caller shows
            ' the install prompt instead of failing at startup.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ensure the runtime is available, offering a one-click install if it is
    ''' not. Returns True when the main window can open (already installed, or
    ''' installed successfully).
    ''' </summary>
    Friend Function EnsureRuntime() As Boolean
        If IsRuntimeInstalled() Then Return True
        Using f = New WebView2PrereqForm()
            ' Application.Run starts its own message loop and returns only when the form closes,
            ' so this must be called before the app's main loop is running.
            Application.Run(f)
        End Using
        ' The probe is repeated because the form closes both after a successful install and when
        ' the user picks Avsluta; only the runtime's presence decides whether the main window may
        ' open.
        Return IsRuntimeInstalled()
    End Function

    ' Manual P/Invoke to WinVerifyTrust (signature + chain validation of the
    ' downloaded binary).
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure WINTRUST_FILE_INFO
        Public cbStruct As UInteger
        <MarshalAs(UnmanagedType.LPWStr)> Public pcwszFilePath As String
        Public hFile As IntPtr
        Public pgKnownSubject As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure WINTRUST_DATA
        Public cbStruct As UInteger
        Public pPolicyCallbackData As IntPtr
        Public pSIPClientData As IntPtr
        Public dwUIChoice As UInteger
        Public fdwRevocationChecks As UInteger
        Public dwUnionChoice As UInteger
        Public pFile As IntPtr
        Public dwStateAction As UInteger
        Public hWVTStateData As IntPtr
        Public pwszURLReference As IntPtr
        Public dwProvFlags As UInteger
        Public dwUIContext As UInteger
        Public pSignatureSettings As IntPtr
    End Structure

    <DllImport("wintrust.dll", EntryPoint:="WinVerifyTrust", CharSet:=CharSet.Unicode)>
    Private Function WinVerifyTrust(ByVal hwnd As IntPtr, ByRef pgActionID As Guid, ByVal pWVTData As IntPtr) As Integer
    End Function

    Private ReadOnly WINTRUST_ACTION_GENERIC_VERIFY_V2 As New Guid("00AAC56B-CD44-11d0-8CC2-00C04FC295EE")

    ''' <summary>True when the file has a valid Microsoft Authenticode signature.</summary>
    Friend Function IsSignedByMicrosoft(filePath As String) As Boolean
        Dim fileHandle As IntPtr = IntPtr.Zero
        Dim dataHandle As IntPtr = IntPtr.Zero
        Try
            Dim fileInfo As New WINTRUST_FILE_INFO()
            ' cbStruct must hold the marshalled size so WinVerifyTrust can tell which layout of
            ' the structure it was given.
            fileInfo.cbStruct = CType(Marshal.SizeOf(GetType(WINTRUST_FILE_INFO)), UInteger)
            fileInfo.pcwszFilePath = filePath
            fileHandle = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(WINTRUST_FILE_INFO)))
            Marshal.StructureToPtr(fileInfo, fileHandle, False)

            Dim trustData As New WINTRUST_DATA()
            trustData.cbStruct = CType(Marshal.SizeOf(GetType(WINTRUST_DATA)), UInteger)
            trustData.dwUIChoice = 2            ' WTD_UI_NONE -- headless
            trustData.fdwRevocationChecks = 0   ' no revocation -- fully offline-safe
            trustData.dwUnionChoice = 1         ' WTD_CHOICE_FILE
            trustData.pFile = fileHandle
            trustData.dwStateAction = 0         ' WTD_STATEACTION_IGNORE
            trustData.dwProvFlags = &H10        ' WTD_REVOCATION_CHECK_NONE
            dataHandle = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(WINTRUST_DATA)))
            Marshal.StructureToPtr(trustData, dataHandle, False)

            Dim status As Integer = WinVerifyTrust(New IntPtr(-1), WINTRUST_ACTION_GENERIC_VERIFY_V2, dataHandle)  ' INVALID_HANDLE_VALUE
            ' Only 0 means the signature and chain verified; every other status is rejected here.
            If status <> 0 Then Return False

            ' Signature is valid; now confirm it is Microsoft's (not just any
            ' signed file) via the certificate subject.
            Dim cert = New Security.Cryptography.X509Certificates.X509Certificate2(
                Security.Cryptography.X509Certificates.X509Certificate.CreateFromSignedFile(filePath))
            ' Any exception on the way, including a file with no embedded certificate, ends in the
            ' Catch and returns False.
            Return cert.Subject.Contains("O=Microsoft Corporation")
        Catch
            Return False
        Finally
            If dataHandle <> IntPtr.Zero Then Marshal.FreeHGlobal(dataHandle)
            If fileHandle <> IntPtr.Zero Then
                ' StructureToPtr allocated a native copy of the path string; DestroyStructure
                ' releases it before the block itself is freed. WINTRUST_DATA holds no marshalled
                ' strings, so FreeHGlobal alone is enough for it.
                Marshal.DestroyStructure(fileHandle, GetType(WINTRUST_FILE_INFO))
                Marshal.FreeHGlobal(fileHandle)
            End If
        End Try
    End Function
End Module
