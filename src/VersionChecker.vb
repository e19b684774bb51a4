' Fetches a JSON version manifest and compares its version with the running application's version.
' CheckForUpdatesAsync checks the configured URL, downloads the manifest and deserializes it into
' UpdateManifest, checks any download link the same way, then builds an UpdateCheckResult. One
' shared HttpClient serves every call. Bad URLs, non-success responses and malformed manifests
' reach the caller as exceptions.
Imports System.IO
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.Json.Serialization

Public NotInheritable Class VersionChecker

    ''' <summary>
    ''' The URI host is lowercased before the lookup, so these entries must stay lowercase, and any
    ''' other subdomain is rejected.
    ''' </summary>
    Private Shared ReadOnly AllowedHosts As String() = {"vendor.example", "www.vendor.example"}
    Private Shared ReadOnly _httpClient As New HttpClient() With {
        .Timeout = TimeSpan.FromSeconds(10)
    }

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the normalized absolute URI or throws InvalidOperationException naming settingName.
    ''' Null is treated as empty and fails the first check. A well-formed http URL passes parsing
    ''' but fails the scheme test.
    ''' </summary>
    Private Shared Function GetValidatedHttpsUrl(value As String, settingName As String) As String
        Dim candidate As String = If(value, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(candidate) Then
            Throw New InvalidOperationException($"{settingName} is missing.")
        End If

        Dim uri As Uri = Nothing
        If Not Uri.TryCreate(candidate, UriKind.Absolute, uri) Then
            Throw New InvalidOperationException($"{settingName} is not a valid absolute URL.")
        End If

        If Not String.Equals(uri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException($"{settingName} must use HTTPS.")
        End If

        If Array.IndexOf(AllowedHosts, uri.Host.ToLowerInvariant()) < 0 Then
            Throw New InvalidOperationException($"{settingName} must point to an approved host.")
        End If

        Return uri.AbsoluteUri
    End Function

    Private Shared Function GetCurrentVersion() As Version
        Dim productVersion As Version = Nothing
        If Version.TryParse(Application.ProductVersion, productVersion) Then
            Return productVersion
        End If

        Dim assemblyVersion As Version = Reflection.Assembly.GetExecutingAssembly().GetName().Version
        If assemblyVersion IsNot Nothing Then
            Return assemblyVersion
        End If

        Return New Version(0, 0, 0, 0)
    End Function

    Public Shared Async Function CheckForUpdatesAsync(Optional cancellationToken As Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of UpdateCheckResult)
        Dim versionUrl As String = GetValidatedHttpsUrl(My.Settings.VersionUrl, "VersionUrl")
        ' EnsureSuccessStatusCode throws on a non-2xx status before the body is read. The
        ' cancellation token goes only to GetAsync.
        Dim response As String = Await (Await _httpClient.GetAsync(versionUrl, cancellationToken)).EnsureSuccessStatusCode().Content.ReadAsStringAsync()
        Dim manifest As UpdateManifest = JsonSerializer.Deserialize(Of UpdateManifest)(response, New JsonSerializerOptions() With {
            .PropertyNameCaseInsensitive = True})

        If manifest Is Nothing Then
            Throw New InvalidDataException("Versionssvaret kunne ikke læses.")
        End If

        Dim latestVersion As Version = Nothing
        ' TryParse accepts two to four numeric parts. An unset part counts as -1, so "1.2"
        ' compares below "1.2.0".
        If Not Version.TryParse(manifest.Version, latestVersion) Then
            Throw New InvalidDataException("Versionsnummeret i versionssvaret er ugyldigt.")
        End If

        Dim validatedDownloadUrl As String = Nothing
        ' A missing link yields Nothing, but a link that is present must pass the same HTTPS and
        ' host checks as the version URL.
        If Not String.IsNullOrWhiteSpace(manifest.DownloadUrl) Then
            validatedDownloadUrl = GetValidatedHttpsUrl(manifest.DownloadUrl, "DownloadUrl")
        End If

        Dim currentVersion As Version = GetCurrentVersion()
        Return New UpdateCheckResult(currentVersion, latestVersion, latestVersion > currentVersion, validatedDownloadUrl, manifest.Mandatory)
    End Function

    Private NotInheritable Class UpdateManifest
        <JsonPropertyName("version")>
        Public Property Version As String

        <JsonPropertyName("downloadUrl")>
        Public Property DownloadUrl As String

        <JsonPropertyName("mandatory")>
        Public Property Mandatory As Boolean
    End Class

End Class
