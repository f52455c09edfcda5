' Stand-in for the Microsoft Edge WebView2 Runtime, which these machines lack: the types and members of
' Microsoft.Web.WebView2.Core that the program uses, under the real package's names and signatures.
' A page is fetched with a plain HTTP GET and no script runs, so the page's own part is played by the
' four public page calls at the end of CoreWebView2.
Imports System.IO
Imports System.Net.Http
Imports System.Text.RegularExpressions

Namespace Microsoft.Web.WebView2.Core

    Public Class CoreWebView2EnvironmentOptions
    End Class

    Public Class CoreWebView2Environment
        Friend UserDataFolder As String

        ''' <summary>Nothing, as on a machine without the runtime, when WEBVIEW2_STANDIN_MISSING is set.</summary>
        Public Shared Function GetAvailableBrowserVersionString(browserExecutableFolder As String, environmentOptions As CoreWebView2EnvironmentOptions) As String
            If Not String.IsNullOrEmpty(System.Environment.GetEnvironmentVariable("WEBVIEW2_STANDIN_MISSING")) Then Return Nothing
            Return "1.0.0.0-standin"
        End Function

        Public Shared Function CreateAsync(browserExecutableFolder As String, userDataFolder As String, options As CoreWebView2EnvironmentOptions) As Task(Of CoreWebView2Environment)
            Return Task.FromResult(New CoreWebView2Environment With {.UserDataFolder = userDataFolder})
        End Function
    End Class

    Public Class CoreWebView2Settings
        Public Property UserAgent As String = "Mozilla/5.0 WebView2StandIn/1.0"
    End Class

    ''' <summary>Each kind is kept in a folder of its name under the user data folder.</summary>
    <Flags>
    Public Enum CoreWebView2BrowsingDataKinds
        CacheStorage = 1
        DiskCache = 2
    End Enum

    Public Class CoreWebView2Profile
        Friend UserDataFolder As String

        Public Function ClearBrowsingDataAsync(dataKinds As CoreWebView2BrowsingDataKinds) As Task
            For Each kind As CoreWebView2BrowsingDataKinds In [Enum].GetValues(GetType(CoreWebView2BrowsingDataKinds))
                Dim folder = Path.Combine(UserDataFolder, kind.ToString())
                If dataKinds.HasFlag(kind) AndAlso Directory.Exists(folder) Then Directory.Delete(folder, True)
            Next
            Return Task.CompletedTask
        End Function
    End Class

    Public Enum CoreWebView2PermissionKind
        Microphone = 1
        Camera = 2
    End Enum

    Public Enum CoreWebView2PermissionState
        [Default]
        Allow
    End Enum

    Public Class CoreWebView2PermissionRequestedEventArgs
        Inherits EventArgs
        Public ReadOnly Property PermissionKind As CoreWebView2PermissionKind
        Public ReadOnly Property Uri As String
        Public Property State As CoreWebView2PermissionState

        Friend Sub New(kind As CoreWebView2PermissionKind, uri As String)
            PermissionKind = kind
            Me.Uri = uri
        End Sub
    End Class

    Public Class CoreWebView2WebMessageReceivedEventArgs
        Inherits EventArgs
        Private ReadOnly _message As Object
        Public ReadOnly Property Source As String

        Friend Sub New(message As Object, source As String)
            _message = message
            Me.Source = source
        End Sub

        ''' <summary>Throws for a message that is not a string, as the real one does.</summary>
        Public Function TryGetWebMessageAsString() As String
            If TypeOf _message IsNot String Then Throw New ArgumentException("The web message is not a string.")
            Return DirectCast(_message, String)
        End Function
    End Class

    Public Class CoreWebView2Deferral
        Friend ReadOnly Completed As New TaskCompletionSource(Of Boolean)()

        Public Sub Complete()
            Completed.TrySetResult(True)
        End Sub
    End Class

    Public Class CoreWebView2WindowFeatures
        Public ReadOnly Property HasSize As Boolean
        Public ReadOnly Property Width As UInteger
        Public ReadOnly Property Height As UInteger

        Friend Sub New(size As Size?)
            HasSize = size.HasValue
            If HasSize Then
                Width = CUInt(Math.Max(0, size.Value.Width))
                Height = CUInt(Math.Max(0, size.Value.Height))
            End If
        End Sub
    End Class

    Public Class CoreWebView2NewWindowRequestedEventArgs
        Inherits EventArgs
        Friend Deferral As CoreWebView2Deferral
        Public ReadOnly Property WindowFeatures As CoreWebView2WindowFeatures
        Public Property NewWindow As CoreWebView2
        Public Property Handled As Boolean

        Friend Sub New(features As CoreWebView2WindowFeatures)
            WindowFeatures = features
        End Sub

        Public Function GetDeferral() As CoreWebView2Deferral
            Deferral = New CoreWebView2Deferral()
            Return Deferral
        End Function
    End Class

    Public Class CoreWebView2
        Private Shared ReadOnly Http As New HttpClient()

        Public ReadOnly Property Environment As CoreWebView2Environment
        Public ReadOnly Property Settings As New CoreWebView2Settings()
        Public ReadOnly Property Profile As CoreWebView2Profile
        Public ReadOnly Property DocumentTitle As String = ""
        ''' <summary>The current address and the error of its last fetch, which the control paints.</summary>
        Friend Source As String
        Friend NavigationError As String
        Friend Event Changed As EventHandler

        Public Event DocumentTitleChanged As EventHandler(Of Object)
        Public Event NewWindowRequested As EventHandler(Of CoreWebView2NewWindowRequestedEventArgs)
        Public Event PermissionRequested As EventHandler(Of CoreWebView2PermissionRequestedEventArgs)
        Public Event WebMessageReceived As EventHandler(Of CoreWebView2WebMessageReceivedEventArgs)
        Public Event WindowCloseRequested As EventHandler(Of Object)

        Friend Sub New(environment As CoreWebView2Environment)
            Me.Environment = environment
            Profile = New CoreWebView2Profile With {.UserDataFolder = environment.UserDataFolder}
        End Sub

        ''' <summary>
        ''' Fetches the page, keeps its body in the disk cache and takes its title. Called on the UI thread,
        ''' the Awaits bring the events back to it.
        ''' </summary>
        Public Async Sub Navigate(uri As String)
            Source = uri
            NavigationError = Nothing
            Try
                Using request As New HttpRequestMessage(HttpMethod.Get, uri)
                    request.Headers.TryAddWithoutValidation("User-Agent", Settings.UserAgent)
                    Using response = Await Http.SendAsync(request)
                        Dim body = Await response.Content.ReadAsStringAsync()
                        Dim cache = Path.Combine(Environment.UserDataFolder, CoreWebView2BrowsingDataKinds.DiskCache.ToString())
                        Directory.CreateDirectory(cache)
                        File.WriteAllText(Path.Combine(cache, System.Uri.EscapeDataString(uri)), body)
                        Dim title = Regex.Match(body, "<title[^>]*>(.*?)</title>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                        Dim newTitle = Net.WebUtility.HtmlDecode(title.Groups(1).Value).Trim()
                        If newTitle <> DocumentTitle Then
                            _DocumentTitle = newTitle
                            RaiseEvent DocumentTitleChanged(Me, Nothing)
                        End If
                    End Using
                End Using
            Catch ex As Exception
                NavigationError = ex.Message
            End Try
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Public Sub Reload()
            Navigate(Source)
        End Sub

        ''' <summary>The current page posts a web message: a string, or another object.</summary>
        Public Sub PostWebMessageFromPage(message As Object)
            RaiseEvent WebMessageReceived(Me, New CoreWebView2WebMessageReceivedEventArgs(message, Source))
        End Sub

        ''' <summary>The current page asks for a permission; returns the state that the handlers left.</summary>
        Public Function RequestPermissionFromPage(kind As CoreWebView2PermissionKind) As CoreWebView2PermissionState
            Dim args As New CoreWebView2PermissionRequestedEventArgs(kind, Source)
            RaiseEvent PermissionRequested(Me, args)
            Return args.State
        End Function

        ''' <summary>
        ''' The page calls window.open, with a size or without one (Nothing). Once the handlers are done,
        ''' deferred or not, the window that they gave navigates to the uri.
        ''' </summary>
        Public Async Function OpenWindowFromPage(uri As String, size As Size?) As Task
            Dim args As New CoreWebView2NewWindowRequestedEventArgs(New CoreWebView2WindowFeatures(size))
            RaiseEvent NewWindowRequested(Me, args)
            If args.Deferral IsNot Nothing Then Await args.Deferral.Completed.Task
            args.NewWindow?.Navigate(uri)
        End Function

        ''' <summary>The page calls window.close().</summary>
        Public Sub CloseWindowFromPage()
            RaiseEvent WindowCloseRequested(Me, Nothing)
        End Sub
    End Class
End Namespace
