Imports System.Reflection
Imports BrineRia

''' <summary>
''' The update check, the error reports and the key service, against the stand-in web server
''' that stubs/webserver.sh starts; its data folder is BRINERIA_STUB_DIR (default
''' /tmp/brineria-webserver), where these tests write the manifest and put it back after each.
''' </summary>
Public Class WebServiceTests
    Implements IDisposable

    ''' <summary>
    ''' Falls back to the stub's default folder when the variable is not set.
    ''' </summary>
    Private Shared ReadOnly StubDir As String = If(Environment.GetEnvironmentVariable("BRINERIA_STUB_DIR"), "/tmp/brineria-webserver")
    Private Const ApiUrl As String = "https://vendor.example/api/errorreport"
    Private Shared ReadOnly ManifestPath As String = Path.Combine(StubDir, "version.json")
    ''' <summary>
    ''' Read for each instance, and xunit makes one per test, so every test's Dispose restores the
    ''' manifest as it was before that test.
    ''' </summary>
    Private ReadOnly _manifest As String = File.ReadAllText(ManifestPath)

    Public Sub Dispose() Implements IDisposable.Dispose
        File.WriteAllText(ManifestPath, _manifest)
    End Sub

    ''' <summary>
    ''' Waits for the task with the message loop running: WinForms under Mono wants the tests on
    ''' xunit's first thread (an async test would move the later ones to another), and the
    ''' program's awaits come back through that thread's loop.
    ''' </summary>
    Private Shared Function Wait(Of T)(task As Task(Of T)) As T
        While Not task.IsCompleted
            ' Short pumps keep the loop turning, so continuations posted back to this thread can
            ' run; blocking without pumping would leave them waiting.
            DialogDriver.Pump(10)
        End While
        ' GetResult rethrows the task's own exception, not an AggregateException, so tests can
        ' assert its exact type.
        Return task.GetAwaiter().GetResult()
    End Function

    Private Shared Sub WriteManifest(version As String, downloadUrl As String, Optional mandatory As Boolean = False)
        ' VersionUrl is reset every time, because one test sets it to http.
        My.Settings.VersionUrl = "https://vendor.example/brineria/version.json"
        ' The mandatory flag is written in lower case, as JSON Booleans must be.
        File.WriteAllText(ManifestPath,
            $"{{""version"":""{version}"",""downloadUrl"":""{downloadUrl}"",""mandatory"":{mandatory.ToString().ToLowerInvariant()}}}")
    End Sub

    <Fact>
    Public Sub CheckForUpdatesAsync_ComparesTheManifestWithThisVersion()
        ' The host is written in upper case, and the result shows it comes back lower-cased.
        WriteManifest("99.1.2", "https://WWW.vendor.example/brineria/download")
        Dim newer = Wait(VersionChecker.CheckForUpdatesAsync())
        Assert.True(newer.IsUpdateAvailable)
        Assert.Equal(New Version(99, 1, 2), newer.LatestVersion)
        Assert.Equal("https://www.vendor.example/brineria/download", newer.DownloadUrl)
        Assert.False(newer.IsMandatory)

        ' Offering the running version gives no update, an empty URL comes back as Nothing, and
        ' the mandatory flag is still passed through.
        WriteManifest(newer.CurrentVersion.ToString(), "", mandatory:=True)
        Dim same = Wait(VersionChecker.CheckForUpdatesAsync())
        Assert.False(same.IsUpdateAvailable)
        Assert.Null(same.DownloadUrl)
        Assert.True(same.IsMandatory)
    End Sub

    <Fact>
    Public Sub CheckForUpdatesAsync_RefusesABadManifestOrUrl()
        ' Each bad URL with its exact message: plain http first, then a subdomain that is refused
        ' even though its parent host is accepted.
        For Each bad In {("http://vendor.example/brineria/download", "DownloadUrl must use HTTPS."),
                         ("https://cdn.vendor.example/brineria/download", "DownloadUrl must point to an approved host.")}
            WriteManifest("99.0", bad.Item1)
            Dim refused = Assert.Throws(Of InvalidOperationException)(Sub() Wait(VersionChecker.CheckForUpdatesAsync()))
            Assert.Equal(bad.Item2, refused.Message)
        Next

        ' A version that does not parse gives InvalidDataException.
        WriteManifest("ni.ne", "")
        Assert.Throws(Of InvalidDataException)(Sub() Wait(VersionChecker.CheckForUpdatesAsync()))

        ' The manifest address itself must also use https, and it is set back afterwards.
        My.Settings.VersionUrl = "http://vendor.example/brineria/version.json"
        Dim insecure = Assert.Throws(Of InvalidOperationException)(Sub() Wait(VersionChecker.CheckForUpdatesAsync()))
        Assert.Equal("VersionUrl must use HTTPS.", insecure.Message)
        My.Settings.VersionUrl = "https://vendor.example/brineria/version.json"
    End Sub

    <Fact>
    Public Sub UpdatePrompt_ButtonsGiveTheChoice()
        ' A fixed start makes the expected snooze times exact.
        Dim start As New Date(2024, 1, 31, 22, 0, 0)
        ' Unit index 0 is hours, 1 is days and 2 is weeks. With a value of 5 these give 5 hours, 5
        ' days and 35 days.
        For Each choice In {(0, start.AddHours(5)), (1, start.AddDays(5)), (2, start.AddDays(35))}
            Using prompt As New FormUpdatePrompt("1.0.0", "2.0.0", False)
                prompt.Show()
                prompt.cboSnoozeUnit.SelectedIndex = choice.Item1
                prompt.nudSnoozeValue.Value = 5
                ' No closes as Cancel with a Skip action even when a snooze is chosen, and the
                ' snooze time is worked out from the start passed in.
                prompt.btnNo.PerformClick()
                Assert.Equal(DialogResult.Cancel, prompt.DialogResult)
                Assert.Equal(UpdatePromptAction.Skip, prompt.PromptResult.Action)
                Assert.Equal(choice.Item2, prompt.PromptResult.GetSnoozeUntil(start))
            End Using
        Next

        Using prompt As New FormUpdatePrompt("1.0.0", "2.0.0", True)
            prompt.Show()
            ' A mandatory prompt disables all three postpone controls, and a never-ask box checked
            ' from code is still ignored.
            Assert.False(prompt.nudSnoozeValue.Enabled OrElse prompt.cboSnoozeUnit.Enabled OrElse prompt.chkNeverAskAgain.Enabled)
            prompt.chkNeverAskAgain.Checked = True
            prompt.btnNo.PerformClick()
            Assert.False(prompt.PromptResult.NeverAskAgain)
        End Using

        Using prompt As New FormUpdatePrompt("1.0.0", "2.0.0", False)
            prompt.Show()
            prompt.btnUpdateNow.PerformClick()
            Assert.Equal(UpdatePromptAction.UpdateNow, prompt.PromptResult.Action)
        End Using

        ' Closed without a button: postponed by one day.
        Using prompt As New FormUpdatePrompt("1.0.0", "2.0.0", False)
            prompt.Show()
            prompt.Close()
            Assert.Equal(start.AddDays(1), prompt.PromptResult.GetSnoozeUntil(start))
        End Using
    End Sub

    ''' <summary>
    ''' Clicks Check for Updates in Help and settings, lets answer handle the update prompt (if
    ''' one shows) and returns the texts of the message boxes shown.
    ''' </summary>
    Private Shared Function CheckForUpdates(answer As Action(Of FormUpdatePrompt)) As List(Of String)
        ' The driver passes any modal window other than a message box, input, file or error dialog
        ' to Answer; here that is the update prompt, cast for the callback.
        Using help As New FormHelpSet(), driver As New DialogDriver() With {.Answer = Sub(prompt) answer(DirectCast(prompt, FormUpdatePrompt))}
            help.Show()
            DialogDriver.Pump(300)
            help.BtnChkUpdate.PerformClick()
            ' Waits up to 15 seconds for the first prompt or message box, because the check goes
            ' to the stub server.
            Dim until = Date.Now.AddSeconds(15)
            While driver.Messages.Count + driver.Windows.Count = 0 AndAlso Date.Now < until
                DialogDriver.Pump(50)
            End While
            ' A further short pump records any message that follows the first window before the
            ' driver is disposed.
            DialogDriver.Pump(100)
            Assert.True(driver.Messages.Count + driver.Windows.Count > 0, "No update prompt or message was shown.")
            ' Only message texts are returned; prompts are handled inside the callback.
            Return driver.Messages
        End Using
    End Function

    <Fact>
    Public Sub CheckForUpdates_StoresSnoozeAndNeverAsk()
        ' Both settings are cleared so that the prompt appears at all.
        My.Settings.UpdateNeverAskAgain = False
        My.Settings.UpdateSnoozeUntil = Date.MinValue
        WriteManifest("99.0", "https://vendor.example/brineria/download")

        Dim shown As String = Nothing
        CheckForUpdates(Sub(prompt)
                            shown = prompt.lblMessage.Text
                            ' Index 2 with value 2 is two weeks, so the snooze ends 14 days after
                            ' the click.
                            prompt.cboSnoozeUnit.SelectedIndex = 2
                            prompt.nudSnoozeValue.Value = 2
                            prompt.btnNo.PerformClick()
                        End Sub)
        Assert.Contains("New version: 99.0", shown)
        ' The upper bound is taken after the click, so it is later than the stored time; the lower
        ' bound allows a minute of slack.
        Assert.InRange(My.Settings.UpdateSnoozeUntil, Date.Now.AddDays(14).AddMinutes(-1), Date.Now.AddDays(14))
        Assert.False(My.Settings.UpdateNeverAskAgain)

        ' A manual check prompts even while snoozed.
        CheckForUpdates(Sub(prompt)
                            prompt.chkNeverAskAgain.Checked = True
                            prompt.btnNo.PerformClick()
                        End Sub)
        Assert.True(My.Settings.UpdateNeverAskAgain)
        ' Choosing never ask again also clears the snooze back to Date.MinValue.
        Assert.Equal(Date.MinValue, My.Settings.UpdateSnoozeUntil)

        ' A mandatory update cannot be postponed and changes no setting.
        My.Settings.UpdateNeverAskAgain = False
        ' Starts True, so only the callback can make the assert pass.
        Dim canPostpone = True
        WriteManifest("99.0", "https://vendor.example/brineria/download", mandatory:=True)
        CheckForUpdates(Sub(prompt)
                            canPostpone = prompt.nudSnoozeValue.Enabled OrElse prompt.cboSnoozeUnit.Enabled OrElse prompt.chkNeverAskAgain.Enabled
                            prompt.btnNo.PerformClick()
                        End Sub)
        Assert.False(canPostpone)
        Assert.False(My.Settings.UpdateNeverAskAgain)
        Assert.Equal(Date.MinValue, My.Settings.UpdateSnoozeUntil)
    End Sub

    <Fact>
    Public Sub CheckForUpdates_UpdateNowHandsTheDownloadToTheBrowser()
        ' The file where the stub browser records the URLs it is given, with its own default path
        ' like the stub folder.
        Dim browserLog = If(Environment.GetEnvironmentVariable("BRINERIA_BROWSER_LOG"), "/tmp/brineria-browser.log")
        ' A unique URL for each run, so a line left from an earlier run cannot satisfy the check.
        Dim url = "https://vendor.example/brineria/download/" & Guid.NewGuid().ToString("N")
        WriteManifest("99.0", url)
        CheckForUpdates(Sub(prompt) prompt.btnUpdateNow.PerformClick())

        ' The browser runs as a process of its own.
        Dim until = Date.Now.AddSeconds(5)
        ' Polls up to five seconds for the line.
        While Not (File.Exists(browserLog) AndAlso File.ReadAllLines(browserLog).Contains(url)) AndAlso Date.Now < until
            DialogDriver.Pump(50)
        End While
        Assert.Contains(url, File.ReadAllLines(browserLog))
    End Sub

    <Fact>
    Public Sub CheckForUpdates_SaysLatestVersionOrError()
        WriteManifest("0.0.1", "https://vendor.example/brineria/download")
        ' An older manifest version gives one message box and no prompt, so no callback is given.
        Assert.Equal({"You already have the latest version."}, CheckForUpdates(Nothing))

        WriteManifest("99.0", "https://elsewhere.example/brineria/download")
        ' A failed check shows exactly one message: a fixed opening followed by the exception's
        ' message.
        Dim failed = CheckForUpdates(Nothing).Single()
        Assert.StartsWith("Could not make a version check", failed)
        Assert.Contains("DownloadUrl must point to an approved host.", failed)
    End Sub

    <Fact>
    Public Sub ShouldSkipUpdatePrompt_MandatoryThenNeverAskThenSnooze()
        ' The private method is called by reflection, with the mandatory flag as its only
        ' argument.
        Dim shouldSkip = GetType(FormHelpSet).GetMethod("ShouldSkipUpdatePrompt", BindingFlags.NonPublic Or BindingFlags.Instance)
        Using help As New FormHelpSet()
            My.Settings.UpdateNeverAskAgain = True
            My.Settings.UpdateSnoozeUntil = Date.MinValue
            ' With never-ask set, a normal update is skipped but a mandatory one is not.
            Assert.True(CBool(shouldSkip.Invoke(help, {False})))
            Assert.False(CBool(shouldSkip.Invoke(help, {True})))

            My.Settings.UpdateNeverAskAgain = False
            Assert.False(CBool(shouldSkip.Invoke(help, {False})))
            ' With never-ask off, a snooze ending an hour from now skips the prompt; one that
            ' ended a minute ago does not.
            My.Settings.UpdateSnoozeUntil = Date.Now.AddHours(1)
            Assert.True(CBool(shouldSkip.Invoke(help, {False})))
            Assert.False(CBool(shouldSkip.Invoke(help, {True})))
            My.Settings.UpdateSnoozeUntil = Date.Now.AddMinutes(-1)
            Assert.False(CBool(shouldSkip.Invoke(help, {False})))
        End Using
    End Sub

    ''' <summary>
    ''' Stores the given API key the way the program keeps it, with the service's URL. The secret
    ''' folder is the program's own here too, so a missing secret is fetched as Form1 does.
    ''' </summary>
    Private Shared Sub UseApiKey(apiKey As String)
        ' The app secret is fetched and saved only when none is stored, so repeated calls keep the
        ' same secret.
        If Not ApiKeyService.SecretExists() Then ApiKeyService.SaveSecret(Wait(ApiKeyService.HentApiKeyAsync()).secretKey)
        My.Settings.ApiUrl = ApiUrl
        ' Saved only after the secret exists, because the key is encrypted under it.
        SecretStore.SaveApiKey(apiKey)
    End Sub

    <Fact>
    Public Sub SendErrorAsync_StoresTheReportOnlyWithTheRightKey()
        ' A fresh GUID as the message lets this report be picked out among files other tests left
        ' in the reports folder.
        Dim marker = Guid.NewGuid().ToString()
        Dim payload As New ErrorPayload With {.app = "BrineRia", .environment = "Test", .message = marker, .trace = "trace", .extra = "extra"}
        Dim reports = Path.Combine(StubDir, "reports")
        ' Created in case the stub has not made the folder yet.
        Directory.CreateDirectory(reports)

        ' The stub's valid key is read from its folder and trimmed of the trailing newline.
        UseApiKey(File.ReadAllText(Path.Combine(StubDir, "reportkey.txt")).Trim())
        Assert.Contains("success", Wait(ErrorReporter.SendErrorAsync(payload)))
        Dim stored = Directory.GetFiles(reports).Select(Function(f) File.ReadAllText(f)).Where(Function(t) t.Contains(marker)).ToList()
        ' Exactly one stored file carries the marker.
        Assert.Single(stored)
        Assert.Contains("""app"":""BrineRia""", stored(0))

        UseApiKey("not-the-key")
        ' Throws a plain Exception whose message carries the status code and the server's text.
        Dim refused = Assert.Throws(Of Exception)(Sub() Wait(ErrorReporter.SendErrorAsync(payload)))
        Assert.StartsWith("API Error: 401 - ", refused.Message)
        Assert.Contains("Invalid API key.", refused.Message)
        ' Still only one file, so the refused report was not stored.
        Assert.Single(Directory.GetFiles(reports).Where(Function(f) File.ReadAllText(f).Contains(marker)))
    End Sub

    <Fact>
    Public Sub UnhandledException_IsSentWithTheUsersComment()
        UseApiKey(File.ReadAllText(Path.Combine(StubDir, "reportkey.txt")).Trim())
        Dim comment = "Reach me at " & Guid.NewGuid().ToString("N")
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' As at the start or after the main window closed: no form is open. Finnish times have dots.
        For Each openForm In Application.OpenForms.Cast(Of Form)().ToList()
            openForm.Close()
        Next
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fi-FI")
        Try
            ' The comment is the driver's only input, and it goes into the error report's comment
            ' box.
            Using driver As New DialogDriver(comment)
                ' What Program's handlers do with an exception nothing caught.
                Dim reported = ExceptionReporter.ReportExceptionSafeAsync(New InvalidOperationException("Boom"), "Global UI thread exception")
                ' ContinueWith gives a task that completes either way, so a failed report does not
                ' throw here and the message box check decides the outcome.
                Wait(reported.ContinueWith(Function(t) True))
                DialogDriver.Pump(100)
                ' Exactly one message box: the thanks shown after sending.
                Assert.StartsWith("Thank you very much for your error message", driver.Messages.Single())
            End Using
        Finally
            ' Restored in Finally, so the Finnish culture does not carry over into later tests.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Dim stored = Directory.GetFiles(Path.Combine(StubDir, "reports")).Select(Function(f) File.ReadAllText(f)).Single(Function(t) t.Contains(comment))
        Assert.Contains("Boom", stored)
        ' The timestamp is ISO 8601 UTC with colons, not the culture's dotted time.
        Assert.Matches("""timestamp"":""\d{4}-\d\d-\d\dT\d\d:\d\d:\d\dZ""", stored)
    End Sub

    <Fact>
    Public Sub PingAsync_AnswersWithoutAKey()
        ' A trailing slash on the URL must still reach the ping, and no key is needed for it.
        My.Settings.ApiUrl = ApiUrl & "/"
        Assert.Equal("pong", Wait(ErrorReporter.PingAsync()))
    End Sub

    <Fact>
    Public Sub HentApiKeyAsync_GivesTheSecretOrNothing()
        Dim keys = Path.Combine(StubDir, "keys.txt")
        ' The stub's key file is saved and restored in Finally, because other tests fetch the
        ' secret from it.
        Dim original = File.ReadAllText(keys)
        Try
            ' One Name=secret entry per line; only the WhisperWSSKey1 entry is returned, and the
            ' other is ignored.
            File.WriteAllText(keys, "OtherKey=other" & vbLf & "WhisperWSSKey1=the-app-secret" & vbLf)
            Dim known = Wait(ApiKeyService.HentApiKeyAsync())
            Assert.Equal("WhisperWSSKey1", known.nameId)
            Assert.Equal("the-app-secret", known.secretKey)

            File.WriteAllText(keys, "OtherKey=other" & vbLf)
            ' Without that entry the result is Nothing rather than an exception.
            Assert.Null(Wait(ApiKeyService.HentApiKeyAsync()))
        Finally
            File.WriteAllText(keys, original)
        End Try
    End Sub

End Class
