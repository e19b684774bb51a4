' Stand-in for Microsoft.Web.WebView2.Core, the engine side of the Edge WebView2 browser control,
' which cannot run here. It is no browser: it loads only files of folders mapped to a virtual host
' (https://<host>/<file>#<anchor>), about:blank and strings, runs no scripts, and hands each page
' to its WebView2 control (WebView2.vb), which shows the page as text. It raises
' NavigationStarting, NavigationCompleted and ContextMenuRequested as the engine does, including
' NavigationCompleted with IsSuccess False and OperationCanceled after a cancelled navigation.
' Only the members that BrineRia calls are here.
Imports System.IO
Imports System.Net
Imports System.Text

Namespace Microsoft.Web.WebView2.Core

    Public Class CoreWebView2EnvironmentOptions
        ' The options change nothing in the stand-in.
        Public Sub New(Optional additionalBrowserArguments As String = Nothing,
                       Optional language As String = Nothing,
                       Optional targetCompatibleBrowserVersion As String = Nothing,
                       Optional allowSingleSignOnUsingOSPrimaryAccount As Boolean = False,
                       Optional customSchemeRegistrations As Object = Nothing)
        End Sub
    End Class

    Public Class CoreWebView2Environment
        ' The browser and user data folders are not used.
        Public Shared Function CreateAsync(Optional browserExecutableFolder As String = Nothing,
                                           Optional userDataFolder As String = Nothing,
                                           Optional options As CoreWebView2EnvironmentOptions = Nothing) As Task(Of CoreWebView2Environment)
            Return Task.FromResult(New CoreWebView2Environment())
        End Function
    End Class

    Public Class CoreWebView2CreationProperties
    End Class

    Public Enum CoreWebView2HostResourceAccessKind
        Deny = 0
        Allow = 1
        DenyCors = 2
    End Enum

    Public Enum CoreWebView2WebErrorStatus
        Unknown = 0
        OperationCanceled = 14
    End Enum

    Public Enum CoreWebView2ContextMenuItemKind
        Command = 0
        Separator = 3
    End Enum

    Public Class CoreWebView2Settings
        Public Property IsSwipeNavigationEnabled As Boolean = True
    End Class

    Public Class CoreWebView2NavigationStartingEventArgs
        Inherits EventArgs

        Friend Sub New(uri As String)
            Me.Uri = uri
        End Sub

        Public ReadOnly Property Uri As String
        Public Property Cancel As Boolean
    End Class

    Public Class CoreWebView2NavigationCompletedEventArgs
        Inherits EventArgs

        Friend Sub New(isSuccess As Boolean, webErrorStatus As CoreWebView2WebErrorStatus)
            Me.IsSuccess = isSuccess
            Me.WebErrorStatus = webErrorStatus
        End Sub

        Public ReadOnly Property IsSuccess As Boolean
        Public ReadOnly Property WebErrorStatus As CoreWebView2WebErrorStatus
    End Class

    Public Class CoreWebView2ContextMenuItem
        Friend Sub New(name As String, label As String, kind As CoreWebView2ContextMenuItemKind)
            Me.Name = name
            Me.Label = label
            Me.Kind = kind
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Label As String
        Public ReadOnly Property Kind As CoreWebView2ContextMenuItemKind
    End Class

    Public Class CoreWebView2ContextMenuRequestedEventArgs
        Inherits EventArgs

        Friend Sub New(menuItems As IList(Of CoreWebView2ContextMenuItem))
            Me.MenuItems = menuItems
        End Sub

        Public ReadOnly Property MenuItems As IList(Of CoreWebView2ContextMenuItem)
    End Class

    Public Class CoreWebView2
        Private ReadOnly _view As Global.Microsoft.Web.WebView2.WinForms.WebView2
        Private ReadOnly _hosts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' The string of the last NavigateToString, or Nothing when a URI was loaded; for Reload.
        Private _html As String

        Public Event NavigationStarting As EventHandler(Of CoreWebView2NavigationStartingEventArgs)
        Public Event NavigationCompleted As EventHandler(Of CoreWebView2NavigationCompletedEventArgs)
        Public Event ContextMenuRequested As EventHandler(Of CoreWebView2ContextMenuRequestedEventArgs)

        Friend Sub New(view As Global.Microsoft.Web.WebView2.WinForms.WebView2)
            _view = view
        End Sub

        Public ReadOnly Property Settings As New CoreWebView2Settings()

        Public Sub SetVirtualHostNameToFolderMapping(hostName As String, folderPath As String, accessKind As CoreWebView2HostResourceAccessKind)
            _hosts(hostName) = folderPath
        End Sub

        ''' <summary>
        ''' Loads https://host/file from the mapped folder, or about:blank. Anything else, or a
        ''' missing file, shows an error page and completes with IsSuccess False.
        ''' </summary>
        Public Sub Navigate(uri As String)
            If Not StartNavigation(uri) Then Return
            Dim target As Uri = Nothing
            Dim folder As String = Nothing
            Dim html As String = Nothing
            If System.Uri.TryCreate(uri, UriKind.Absolute, target) Then
                If target.Scheme = "https" AndAlso _hosts.TryGetValue(target.Host, folder) Then
                    Dim file = Path.Combine(folder, System.Uri.UnescapeDataString(target.AbsolutePath.TrimStart("/"c)))
                    If IO.File.Exists(file) Then html = IO.File.ReadAllText(file)
                ElseIf target.Scheme = "about" Then
                    html = ""
                End If
            End If
            _html = Nothing
            If html Is Nothing Then
                _view.ShowPage(target, "<h1>This page can't be reached</h1><p>" & WebUtility.HtmlEncode(uri) & "</p>")
            Else
                _view.ShowPage(target, html)
            End If
            RaiseEvent NavigationCompleted(Me, New CoreWebView2NavigationCompletedEventArgs(html IsNot Nothing, CoreWebView2WebErrorStatus.Unknown))
        End Sub

        ''' <summary>The navigation is announced with a data: URI, the page's Source is about:blank.</summary>
        Public Sub NavigateToString(htmlContent As String)
            If Not StartNavigation("data:text/html;charset=utf-8;base64," & Convert.ToBase64String(Encoding.UTF8.GetBytes(htmlContent))) Then Return
            _html = htmlContent
            _view.ShowPage(New Uri("about:blank"), htmlContent)
            RaiseEvent NavigationCompleted(Me, New CoreWebView2NavigationCompletedEventArgs(True, CoreWebView2WebErrorStatus.Unknown))
        End Sub

        ''' <summary>Scripts are not run; the result is JSON null.</summary>
        Public Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            Return Task.FromResult("null")
        End Function

        Private Function StartNavigation(uri As String) As Boolean
            Dim args As New CoreWebView2NavigationStartingEventArgs(uri)
            RaiseEvent NavigationStarting(Me, args)
            If args.Cancel Then
                RaiseEvent NavigationCompleted(Me, New CoreWebView2NavigationCompletedEventArgs(False, CoreWebView2WebErrorStatus.OperationCanceled))
            End If
            Return Not args.Cancel
        End Function

        Friend Sub Reload()
            If _html IsNot Nothing Then
                NavigateToString(_html)
            ElseIf _view.Source IsNot Nothing Then
                Navigate(_view.Source.OriginalString)
            End If
        End Sub

        ''' <summary>A browser's usual page menu, as the handlers of ContextMenuRequested leave it.</summary>
        Friend Function RequestContextMenu() As IList(Of CoreWebView2ContextMenuItem)
            Dim items As New List(Of CoreWebView2ContextMenuItem) From {
                New CoreWebView2ContextMenuItem("back", "Back", CoreWebView2ContextMenuItemKind.Command),
                New CoreWebView2ContextMenuItem("forward", "Forward", CoreWebView2ContextMenuItemKind.Command),
                New CoreWebView2ContextMenuItem("reload", "Reload", CoreWebView2ContextMenuItemKind.Command),
                New CoreWebView2ContextMenuItem("other", "", CoreWebView2ContextMenuItemKind.Separator),
                New CoreWebView2ContextMenuItem("saveAs", "Save as", CoreWebView2ContextMenuItemKind.Command),
                New CoreWebView2ContextMenuItem("print", "Print", CoreWebView2ContextMenuItemKind.Command),
                New CoreWebView2ContextMenuItem("other", "", CoreWebView2ContextMenuItemKind.Separator),
                New CoreWebView2ContextMenuItem("copy", "Copy", CoreWebView2ContextMenuItemKind.Command),
                New CoreWebView2ContextMenuItem("selectAll", "Select all", CoreWebView2ContextMenuItemKind.Command),
                New CoreWebView2ContextMenuItem("other", "", CoreWebView2ContextMenuItemKind.Separator),
                New CoreWebView2ContextMenuItem("inspectElement", "Inspect", CoreWebView2ContextMenuItemKind.Command)
            }
            RaiseEvent ContextMenuRequested(Me, New CoreWebView2ContextMenuRequestedEventArgs(items))
            Return items
        End Function
    End Class

End Namespace
