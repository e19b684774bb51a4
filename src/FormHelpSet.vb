Imports System.Windows.Forms
Imports System.Text.Json
Imports System.Collections.Specialized
Imports CredentialManagement
Imports System.IO
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Drawing
Imports System.Net

Public Class FormHelpSet
    ''' <summary>
    ''' Fallback hotkey text, in the same format TryBuildHotKeyText produces; NormalizeHotKeySetting
    ''' stores it when the saved value is empty.
    ''' </summary>
    Private Const DefaultHotKeySetting As String = "Ctrl+Alt+W"
    ''' <summary>
    ''' Raised only after a new hotkey has been shown and saved, so handlers can read it from
    ''' My.Settings.HotKey.
    ''' </summary>
    Public Event HotKeyChanged As EventHandler
    ''' <summary>
    ''' True only while FormHelpSet_Load sets up the controls; cboTheme_SelectedIndexChanged reads
    ''' it.
    ''' </summary>
    Private _isLoading As Boolean = False
    ''' <summary>
    ''' Created on first use by ShowEulaPanels and disposed and set to Nothing by HideEulaPanels;
    ''' while it is not Nothing, the two licence panels live inside it.
    ''' </summary>
    Private _eulaLayout As TableLayoutPanel

    ''' <summary>
    ''' One ToolTip serves several controls, so setting IsBalloon in Load changes the style of every
    ''' tip it shows.
    ''' </summary>
    Private tip As New ToolTip()


    ''' <summary>
    ''' Adds a folder to the native DLL search path for the whole process;
    ''' EnsureWebView2LoaderSearchPath uses it so WebView2Loader.dll can load from a runtimes
    ''' subfolder.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetDllDirectory(lpPathName As String) As Boolean
    End Function
    ''' <summary>
    ''' Centres the dialog over its owner once it is shown and has its final size. For example, an
    ''' owner at Left 100 and Width 800 with a dialog 400 wide gives X = 100 + (800 - 400) \ 2 =
    ''' 300; integer division drops odd pixels.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)

        ' Når vinduet har fuld størrelse, findes Owner.Size korrekt

        Dim parent = Me.Owner
        ' Without an Owner the position chosen by StartPosition is kept.
        If parent IsNot Nothing Then
            ' Beregn den ønskede top-left så vi centrerer
            Dim desiredX As Integer = parent.Left + (parent.Width - Me.Width) \ 2
            Dim desiredY As Integer = parent.Top + (parent.Height - Me.Height) \ 2
            Me.Location = New Point(desiredX, desiredY)
        End If

    End Sub
    Private Sub cboTheme_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboTheme.SelectedIndexChanged
        ' Setting DataSource and SelectedItem in FormHelpSet_Load raises this event. The _isLoading
        ' guard stops those changes from reapplying and re-saving the theme, because Load applies
        ' it itself.
        If _isLoading OrElse cboTheme.SelectedItem Is Nothing Then
            Return
        End If
        ' The combo items come from Enum.GetNames, so the selected text always parses back to a
        ' member of AppTheme.
        Dim selectedTheme = CType([Enum].Parse(GetType(ThemeManager.AppTheme), cboTheme.SelectedItem.ToString()), ThemeManager.AppTheme)
        ThemeManager.SetTheme(selectedTheme, True)

        ' The theme is stored by name and parsed back in FormHelpSet_Load.
        My.Settings.UiTheme = selectedTheme.ToString()
        My.Settings.Save()

    End Sub
    ''' <summary>
    ''' Suppressing the key press stops the text box from typing the character, so its text only
    ''' changes here. A key with no Ctrl, Alt or Shift leaves the previous text and setting
    ''' unchanged.
    ''' </summary>
    Private Sub txtHotkey_KeyDown(sender As Object, e As KeyEventArgs) Handles txtHotkey.KeyDown
        e.SuppressKeyPress = True
        e.Handled = True
        Dim hotkeyText As String = Nothing
        If TryBuildHotKeyText(e.KeyCode, e.Modifiers, hotkeyText) Then
            txtHotkey.Text = hotkeyText
            My.Settings.HotKey = hotkeyText
            My.Settings.Save()
            RaiseEvent HotKeyChanged(Me, EventArgs.Empty)
        End If

    End Sub
    ''' <summary>
    ''' Empty, whitespace or Nothing values are replaced by the default, and that default is saved.
    ''' Any other value is only trimmed for display and is not written back.
    ''' </summary>
    Private Function NormalizeHotKeySetting(value As String) As String
        Dim normalized = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            My.Settings.HotKey = DefaultHotKeySetting
            My.Settings.Save()
            Return DefaultHotKeySetting
        End If
        Return normalized
    End Function
    ''' <summary>
    ''' Builds the display text for a key combination. Pressing W with Control and Alt held gives
    ''' "Ctrl+Alt+W". Modifiers are always listed in the order Ctrl, Alt, Shift, whatever order they
    ''' were pressed in. It returns False for a bare modifier key or when none of Ctrl, Alt or Shift
    ''' is held; the Windows key does not count as a modifier here.
    ''' </summary>
    Private Function TryBuildHotKeyText(keyCode As Keys, modifiers As Keys,
                                        ByRef result As String) As Boolean
        result = Nothing

        ' Masking with Keys.KeyCode strips any modifier bits, leaving only the key itself.
        Dim key As Keys = keyCode And Keys.KeyCode
        If IsModifierKey(key) Then
            Return False
        End If

        Dim parts As New List(Of String)
        If (modifiers And Keys.Control) = Keys.Control Then parts.Add("Ctrl")
        If (modifiers And Keys.Alt) = Keys.Alt Then parts.Add("Alt")
        If (modifiers And Keys.Shift) = Keys.Shift Then parts.Add("Shift")
        If parts.Count = 0 Then
            Return False
        End If

        parts.Add(KeyCodeToToken(key))
        result = String.Join("+", parts)
        Return True
    End Function

    ''' <summary>
    ''' Keys.Menu is the Alt key. Pressing only Ctrl arrives as ControlKey, so capture waits until a
    ''' non-modifier key joins it.
    ''' </summary>
    Private Function IsModifierKey(keyCode As Keys) As Boolean
        Return keyCode = Keys.ControlKey OrElse
               keyCode = Keys.Menu OrElse
               keyCode = Keys.ShiftKey OrElse
               keyCode = Keys.LWin OrElse
               keyCode = Keys.RWin
    End Function

    ''' <summary>
    ''' Top-row digits become their digit: D7 (55) minus D0 (48) gives "7". Every other key uses its
    ''' enum name in upper case, so F5 gives "F5".
    ''' </summary>
    Private Function KeyCodeToToken(keyCode As Keys) As String
        If keyCode >= Keys.D0 AndAlso keyCode <= Keys.D9 Then
            Return (CInt(keyCode) - CInt(Keys.D0)).ToString()
        End If
        Return keyCode.ToString().ToUpperInvariant()
    End Function

    Private Sub BtnDeleteAllCreds_Click(sender As Object, e As EventArgs) Handles BtnDeleteAllCreds.Click
        CloneStringCollection(My.Settings.MyList)

        ' Both answers are trimmed and compared without regard to case. Cancel returns Nothing and
        ' exits silently; wrong text shows a message and exits.
        Dim firstConfirmation = SimpleInputDialog.Show(Me,
                                                       "WARNING: This permanently deletes all credentials",
                                                       "This will delete everything. Ensure you have a backup." & vbCrLf &
                                                       "Type ""DELETE"" to continue, or press Cancel.",
                                                       "",
                                                       False)
        If firstConfirmation Is Nothing Then Exit Sub

        If Not String.Equals(firstConfirmation.Trim(), "DELETE", StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show("Deletion cancelled. You must type ""DELETE"" to continue.", "Cancelled", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim secondConfirmation = SimpleInputDialog.Show(Me,
                                                        "Final confirmation - No way back after this!!!!",
                                                        "Type ""DELETE ALL"" to finally confirm permanent deletion.",
                                                        "",
                                                        False)
        If secondConfirmation Is Nothing Then Exit Sub

        If Not String.Equals(secondConfirmation.Trim(), "DELETE ALL", StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show("Deletion cancelled. Confirmation text did not match.", "Cancelled", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Credentials are deleted from the Windows store first. The saved user list and the main
        ' form's user combo are then cleared even if some deletions failed.
        Dim deleteResult = CredentialHelper.DeleteAllBrineRiaCredentials()
        My.Settings.MyList = Nothing
        My.Settings.Save()
        Form1.ComboBoxUserName.DataSource = Nothing

        ' The message is picked from the counts. Found 0 gives the "none found" notice, Failed 0
        ' gives "Deleted x of y", and anything else, such as Found 5, Deleted 4, Failed 1, gives
        ' the warning.
        If deleteResult.Found = 0 Then
            MessageBox.Show("No BrineRia credentials were found in Windows Credential Store.", "Delete all credentials", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ElseIf deleteResult.Failed = 0 Then
            MessageBox.Show($"Done. Deleted {deleteResult.Deleted} of {deleteResult.Found} credential(s).", "Delete all credentials", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show($"Completed with issues. Found: {deleteResult.Found}, Deleted: {deleteResult.Deleted}, Failed: {deleteResult.Failed}.", "Delete all credentials", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Returns a new collection holding the same strings in the same order; a Nothing source gives
    ''' an empty collection.
    ''' </summary>
    Private Shared Function CloneStringCollection(source As StringCollection) As StringCollection
        Dim copy As New StringCollection()
        If source Is Nothing Then
            Return copy
        End If

        Dim enumerator As StringEnumerator = source.GetEnumerator()
        While enumerator.MoveNext()
            Dim current As String = enumerator.Current
            copy.Add(current)
        End While

        Return copy
    End Function

    ''' <summary>
    ''' Undoes ShowEulaPanels. The panels are taken out of the layout before it is disposed, because
    ''' disposing a WinForms container also disposes its child controls, and the panels are needed
    ''' for the next show.
    ''' </summary>
    Private Sub HideEulaPanels()
        PanelAcceptEULA.Visible = False
        PanelEULA.Visible = False
        If _eulaLayout IsNot Nothing Then
            _eulaLayout.Controls.Remove(PanelEULA)
            _eulaLayout.Controls.Remove(PanelAcceptEULA)
            Me.Controls.Remove(_eulaLayout)
            _eulaLayout.Dispose()
            _eulaLayout = Nothing
        End If

        ' Puts the hidden panels back on the form so ShowEulaPanels can find them through their
        ' Parent later.
        If PanelEULA.Parent Is Nothing Then Me.Controls.Add(PanelEULA)
        If PanelAcceptEULA.Parent Is Nothing Then Me.Controls.Add(PanelAcceptEULA)
    End Sub
    ''' <summary>
    ''' Attached in FormHelpSet_Load, so the OK button stays centred whenever the strip changes
    ''' size.
    ''' </summary>
    Private Sub PanelAcceptEULA_Resize(sender As Object, e As EventArgs)
        CenterEulaOkButton()
    End Sub
    ''' <summary>
    ''' Anchor is cleared so that anchoring does not move the button after it is placed by hand. A
    ''' 300-px-wide strip with a 75-px button gives left = 112. Math.Max keeps the button at 0 when
    ''' the strip is smaller than the button.
    ''' </summary>
    Private Sub CenterEulaOkButton()
        BtnEULA_OK.Anchor = AnchorStyles.None
        Dim left As Integer = Math.Max(0, (PanelAcceptEULA.ClientSize.Width - BtnEULA_OK.Width) \ 2)
        Dim top As Integer = Math.Max(0, (PanelAcceptEULA.ClientSize.Height - BtnEULA_OK.Height) \ 2)
        BtnEULA_OK.Location = New Point(left, top)
    End Sub
    Private Sub BtnEULA_OK_Click(sender As Object, e As EventArgs) Handles BtnEULA_OK.Click
        HideEulaPanels()
    End Sub

    ''' <summary>
    ''' Both the closing and the closed events bring the main form forward.
    ''' </summary>
    Private Sub FormHelpSet_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        Form1.BringToFront()
    End Sub

    Private Sub FormHelpSet_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Form1.BringToFront()
    End Sub
    ''' <summary>
    ''' UseShellExecute lets the shell open the web address in the default browser.
    ''' </summary>
    Private Sub LinkLabelBuyCoffee_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabelBuyCoffee.LinkClicked
        Process.Start(New ProcessStartInfo With {
            .FileName = "https://buymeacoffee.com/dratelor",
            .UseShellExecute = True
        })
    End Sub
    ''' <summary>
    ''' Load sets Checked from Form1.CallPassword, and this handler has no _isLoading check. If that
    ''' changes the box, the same value is saved again and pushed back to Form1.
    ''' </summary>
    Private Sub ChkboxCallPW_CheckedChanged(sender As Object, e As EventArgs) Handles ChkboxCallPW.CheckedChanged
        My.Settings.CallPWCkhBoxState = ChkboxCallPW.Checked
        My.Settings.Save()
        Form1.CallPassword = ChkboxCallPW.Checked
    End Sub
#Region "Print help"

    ''' <summary>
    ''' Key is what OpenHelp matches, Title is what the combo shows (through DisplayMember and
    ''' ToString), and FileName is a path relative to the Help folder that may carry a #fragment.
    ''' </summary>
    Private Class HelpTopic
        Public Property Key As String
        Public Property Title As String
        Public Property FileName As String

        Public Sub New(key As String, title As String, fileName As String)
            Me.Key = key
            Me.Title = title
            Me.FileName = fileName
        End Sub

        Public Overrides Function ToString() As String
            Return Title
        End Function
    End Class

    ''' <summary>
    ''' Set at the start of InitHelpAsync; ShowEulaPanels maps the same folder for the licence view.
    ''' </summary>
    Private helpRoot As String
    Private _helpTopics As List(Of HelpTopic)

    ''' <summary>
    ''' Checks the application folder first, then each runtimes architecture folder in the listed
    ''' order, and uses the first one that has the loader. If none has it, the search path is left
    ''' as it is.
    ''' </summary>
    Private Shared Sub EnsureWebView2LoaderSearchPath()
        Dim appDir = Application.StartupPath
        Dim candidates = New String() {
            Path.Combine(appDir, "WebView2Loader.dll"),
            Path.Combine(appDir, "runtimes", "win-x64", "native", "WebView2Loader.dll"),
            Path.Combine(appDir, "runtimes", "win-arm64", "native", "WebView2Loader.dll"),
            Path.Combine(appDir, "runtimes", "win-x86", "native", "WebView2Loader.dll")
            }

        For Each candidate In candidates
            If File.Exists(candidate) Then
                SetDllDirectory(Path.GetDirectoryName(candidate))
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Prepares the help browser: it creates the Help folder if needed and a per-user WebView2 data
    ''' folder, maps the virtual host, attaches the handlers, builds the topics and binds the combo.
    ''' Any exception along the way hides the browser and disables the combo, and a label with the
    ''' error text is shown instead.
    ''' </summary>
    Private Async Function InitHelpAsync() As Task
        helpRoot = Path.Combine(Application.StartupPath, "Help")
        If Not Directory.Exists(helpRoot) Then
            Directory.CreateDirectory(helpRoot)
        End If

        Try
            EnsureWebView2LoaderSearchPath()

            Dim userDataDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DrateLor", "PasswordWhisper", "WebView2Data")
            If Not Directory.Exists(userDataDir) Then
                Directory.CreateDirectory(userDataDir)
            End If
            Dim options As New CoreWebView2EnvironmentOptions(
                        additionalBrowserArguments:=Nothing,
                        language:=Nothing,
                        targetCompatibleBrowserVersion:=Nothing,
                        allowSingleSignOnUsingOSPrimaryAccount:=False,
                        customSchemeRegistrations:=Nothing)

            ' Passing Nothing as the browser folder makes WebView2 use the installed runtime; the
            ' user data folder keeps cookies and cache out of the program folder.
            Dim env = Await CoreWebView2Environment.CreateAsync(Nothing, userDataDir, options)
            Await WebViewHelp.EnsureCoreWebView2Async(env)

            WebViewHelp.CoreWebView2.Settings.IsSwipeNavigationEnabled = False

            With WebViewHelp.CoreWebView2
                .SetVirtualHostNameToFolderMapping("apphelp", helpRoot, CoreWebView2HostResourceAccessKind.DenyCors)
                AddHandler .NavigationStarting, AddressOf WebViewHelp_NavigationStarting
                AddHandler .NavigationCompleted, AddressOf WebViewHelp_NavigationCompleted
            End With
            ConfigureWebViewContextMenu(WebViewHelp)
            ' The topic list must exist before it becomes the combo's DataSource, and OpenHelp
            ' depends on it too.
            BuildHelpTopics()

            ' DataSource is cleared first and set only after DisplayMember and ValueMember, so the
            ' combo binds once with the right members.
            ComboBoxTopics.DataSource = Nothing
            ComboBoxTopics.DisplayMember = "Title"
            ComboBoxTopics.ValueMember = "Key"
            ComboBoxTopics.DropDownStyle = ComboBoxStyle.DropDownList
            ComboBoxTopics.DataSource = _helpTopics

            If _helpTopics.Count > 0 Then
                ' Selecting the first topic goes through ComboBoxTopics_SelectedIndexChanged,
                ' which navigates to it.
                ComboBoxTopics.SelectedIndex = 0
            Else
                WebViewHelp.CoreWebView2.NavigateToString("<html><body style='font-family:Segoe UI;padding:20px;'><h2>Ingen hjælpeemner fundet.</h2></body></html>")
            End If
        Catch ex As Exception
            WebViewHelp.Visible = False
            ComboBoxTopics.Enabled = False

            ' The label takes the browser's place in the same parent: same location and height, 20
            ' px wider, and brought in front.
            Dim fallbackLabel As New Label() With {
                .Text = "Hjælpevisning er ikke tilgængelig i dette miljø." & vbCrLf & vbCrLf & ex.Message,
                .Dock = DockStyle.Left,
                .TextAlign = ContentAlignment.MiddleCenter,
                .Font = New Drawing.Font("Segoe UI", 9.0F),
                .ForeColor = SystemColors.GrayText,
                .Height = WebViewHelp.Height,
                .Width = WebViewHelp.Width + 20,
                .Location = WebViewHelp.Location
            }
            If WebViewHelp.Parent IsNot Nothing Then
                WebViewHelp.Parent.Controls.Add(fallbackLabel)
                fallbackLabel.BringToFront()
            End If
        End Try

    End Function
    ''' <summary>
    ''' A manual check passes True, so results and errors are always reported and saved snooze or
    ''' never-ask choices do not block the prompt.
    ''' </summary>
    Private Async Sub BtnChkUpdate_Click(sender As Object, e As EventArgs) Handles BtnChkUpdate.Click
        Await CheckForUpdatesAsync(True)
    End Sub
    ''' <summary>
    ''' showMessageIfNoUpdate also marks a manual check: only when it is False can
    ''' ShouldSkipUpdatePrompt suppress the prompt. TopMost is turned off while the prompt is open,
    ''' and the Finally block restores it from the main form's checkbox on every path, including the
    ''' early Returns.
    ''' </summary>
    Private Async Function CheckForUpdatesAsync(showMessageIfNoUpdate As Boolean) As Task
        Try
            Dim updateResult = Await VersionChecker.CheckForUpdatesAsync(CancellationToken.None)
            If updateResult.IsUpdateAvailable Then

                If ShouldSkipUpdatePrompt(updateResult.IsMandatory) AndAlso Not showMessageIfNoUpdate Then
                    Return
                End If

                Me.TopMost = False
                Using prompt As New FormUpdatePrompt(updateResult.CurrentVersion.ToString(), updateResult.LatestVersion.ToString(), updateResult.IsMandatory)
                    prompt.StartPosition = FormStartPosition.CenterParent
                    prompt.ShowDialog(Me)

                    Dim promptResult = prompt.PromptResult
                    If promptResult Is Nothing Then
                        Return
                    End If
                    ' Update Now opens the download address in the browser if there is one, and
                    ' returns without touching the snooze settings.
                    If promptResult.Action = UpdatePromptAction.UpdateNow Then
                        If Not String.IsNullOrWhiteSpace(updateResult.DownloadUrl) Then
                            Process.Start(New ProcessStartInfo With {
                                    .FileName = updateResult.DownloadUrl,
                                    .UseShellExecute = True
                                                        })
                        End If
                        Return
                    End If

                    ' Snooze and never-ask are never saved for a mandatory update;
                    ' ShouldSkipUpdatePrompt ignores them for mandatory updates anyway.
                    If Not updateResult.IsMandatory Then
                        If promptResult.NeverAskAgain Then
                            My.Settings.UpdateNeverAskAgain = True
                            ' Date.MinValue is always in the past, so only the never-ask flag
                            ' blocks later prompts.
                            My.Settings.UpdateSnoozeUntil = Date.MinValue
                        Else
                            My.Settings.UpdateNeverAskAgain = False
                            My.Settings.UpdateSnoozeUntil = promptResult.GetSnoozeUntil(Date.Now)
                        End If
                        My.Settings.Save()
                    End If
                End Using
            Else
                If showMessageIfNoUpdate Then
                    MessageBox.Show("You already have the latest version.", "Update", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
        Catch ex As Exception
            If showMessageIfNoUpdate Then
                MessageBox.Show("Could not make a version check!!!" & vbCrLf & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Finally
            Me.TopMost = Form1.chkTopMost.Checked
        End Try
    End Function
    ''' <summary>
    ''' The order matters. _isLoading is raised before the combo is filled so its change handler
    ''' stays idle. The theme is applied directly, and the flag is cleared before help starts.
    ''' Because this is an Async Sub, the form appears while InitHelpAsync is still awaiting.
    ''' </summary>
    Private Async Sub FormHelpSet_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        _isLoading = True
        cboTheme.DataSource = [Enum].GetNames(GetType(ThemeManager.AppTheme))
        ' An unreadable saved theme falls back to DarkSteelBlue; the name is selected as a string
        ' to match the string items.
        cboTheme.SelectedItem = ThemeManager.ParseTheme(My.Settings.UiTheme, ThemeManager.AppTheme.DarkSteelBlue).ToString()
        txtHotkey.Text = NormalizeHotKeySetting(My.Settings.HotKey)
        ThemeManager.SetTheme(CType([Enum].Parse(GetType(ThemeManager.AppTheme), cboTheme.SelectedItem.ToString()), ThemeManager.AppTheme), True)
        PanelEULA.Visible = False
        PanelAcceptEULA.Visible = False
        ' Added here instead of with Handles; Load runs once per form instance, so the handler is
        ' attached once.
        AddHandler PanelAcceptEULA.Resize, AddressOf PanelAcceptEULA_Resize
        tip.SetToolTip(PicQR, "If you liked this application." & vbCrLf & "Buy Me A Coffee!")
        tip.SetToolTip(PictureBoxBuyButton, "If you liked this application." & vbCrLf & "Buy Me A Coffee!")
        tip.IsBalloon = True
        tip.SetToolTip(txtHotkey, "Use ALT+CTRL+A-Z to define a hotkey") 'Creates tool tips
        ChkboxCallPW.Checked = Form1.CallPassword
        _isLoading = False
        ' Print help
        Await InitHelpAsync()
    End Sub
    ''' <summary>
    ''' Does nothing until CoreWebView2 exists. Removing before adding means calling it again for
    ''' the same view still leaves a single subscription.
    ''' </summary>
    Private Sub ConfigureWebViewContextMenu(webView As Microsoft.Web.WebView2.WinForms.WebView2)
        If webView Is Nothing OrElse webView.CoreWebView2 Is Nothing Then
            Exit Sub
        End If

        RemoveHandler webView.CoreWebView2.ContextMenuRequested, AddressOf OnWebViewContextMenuRequested
        AddHandler webView.CoreWebView2.ContextMenuRequested, AddressOf OnWebViewContextMenuRequested

    End Sub
    ''' <summary>
    ''' Trims the browser's right-click menu to reload, copy and print, matched by internal name or
    ''' by the shown label in Danish or English, then tidies the separators left behind.
    ''' </summary>
    Private Sub OnWebViewContextMenuRequested(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2ContextMenuRequestedEventArgs)
        Dim allowedNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
                "reload",
                "copy",
                "print"
            }
        Dim allowedLabels As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
                "opdater",
                "kopier",
                "kopiér",
                "udskriv",
                "reload",
                "copy",
                "print"
            }

        ' Walking backwards keeps RemoveAt from shifting items that have not been checked yet.
        For i = e.MenuItems.Count - 1 To 0 Step -1
            Dim item = e.MenuItems(i)
            If Not ShouldKeepContextMenuItem(item, allowedNames, allowedLabels) Then
                e.MenuItems.RemoveAt(i)
            End If
        Next

        ' Drops separators at either end and any separator that comes directly after another. For
        ' example, [Sep, Copy, Sep, Sep, Print, Sep] becomes [Copy, Sep, Print].
        For i = e.MenuItems.Count - 1 To 0 Step -1
            If e.MenuItems(i).Kind <> CoreWebView2ContextMenuItemKind.Separator Then
                Continue For
            End If

            If i = 0 OrElse i = e.MenuItems.Count - 1 Then
                e.MenuItems.RemoveAt(i)
                Continue For
            End If

            If e.MenuItems(i - 1).Kind = CoreWebView2ContextMenuItemKind.Separator Then
                e.MenuItems.RemoveAt(i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Separators are always kept here so the second pass in OnWebViewContextMenuRequested can
    ''' decide which ones stay; null items are dropped.
    ''' </summary>
    Private Function ShouldKeepContextMenuItem(item As Microsoft.Web.WebView2.Core.CoreWebView2ContextMenuItem,
                                               allowedNames As HashSet(Of String),
                                               allowedLabels As HashSet(Of String)) As Boolean
        If item Is Nothing Then
            Return False
        End If

        If item.Kind = CoreWebView2ContextMenuItemKind.Separator Then
            Return True
        End If
        If Not String.IsNullOrWhiteSpace(item.Name) AndAlso allowedNames.Contains(item.Name) Then
            Return True
        End If
        ' The label is checked only when the name did not match, which covers items whose name is
        ' empty or unknown.
        Dim label = NormalizeContextMenuLabel(item.Label)
        If label.Length = 0 Then
            Return False
        End If

        Return allowedLabels.Contains(label)
    End Function

    ''' <summary>
    ''' Removes &amp; accelerator marks and anything after a tab, such as a shortcut hint, so
    ''' "&amp;Copy" followed by a tab and "Ctrl+C" becomes "Copy".
    ''' </summary>
    Private Function NormalizeContextMenuLabel(label As String) As String
        If String.IsNullOrWhiteSpace(label) Then
            Return String.Empty
        End If

        Dim normalized = label.Replace("&", String.Empty).Trim()
        Dim tabIndex = normalized.IndexOf(ChrW(9))
        If tabIndex >= 0 Then
            normalized = normalized.Substring(0, tabIndex).Trim()
        End If

        Return normalized
    End Function
    ''' <summary>
    ''' A fixed list. Most topics are anchors inside index.html, and licens.html is its own page,
    ''' which the licence view also loads. The keys are what OpenHelp callers pass in.
    ''' </summary>
    Private Sub BuildHelpTopics()
        _helpTopics = New List(Of HelpTopic) From {
            New HelpTopic("intro", "Introduktion", "index.html"),
            New HelpTopic("hurtig-start", "1. Quick start", "index.html#hurtig-start"),
            New HelpTopic("hovedvindue", "2. Main window", "index.html#hovedvindue"),
            New HelpTopic("logins", "3. Logins and passwords", "index.html#logins"),
            New HelpTopic("kopi", "4. Copy/show and clipboard", "index.html#kopi"),
            New HelpTopic("pin", "5. PIN protection and lock", "index.html#pin"),
            New HelpTopic("adfaerd", "6. Behavior and startup", "index.html#adfaerd"),
            New HelpTopic("hotkey-tray", "7. Hotkey and system tray", "index.html#hotkey-tray"),
            New HelpTopic("hjaelp-indstillinger", "8. Help and settings", "index.html#hjaelp-indstillinger"),
            New HelpTopic("import-export", "9. Import/export (encrypted)", "index.html#import-export"),
            New HelpTopic("opdatering", "10. Updates", "index.html#opdatering"),
            New HelpTopic("sikkerhed", "11. Security features", "index.html#sikkerhed"),
            New HelpTopic("genveje", "12. Keyboard shortcuts", "index.html#genveje"),
            New HelpTopic("fejl", "13. Common issues", "index.html#fejl"),
            New HelpTopic("tips", "14. Recommended workflow", "index.html#tips"),
            New HelpTopic("licens", "Licens", "licens.html")
            }
    End Sub

    Private Sub ComboBoxTopics_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxTopics.SelectedIndexChanged
        Dim selectedTopic = TryCast(ComboBoxTopics.SelectedItem, HelpTopic)
        If selectedTopic IsNot Nothing Then
            NavigateHelpTopic(selectedTopic)
        End If
    End Sub

    Private Sub NavigateHelpTopic(topic As HelpTopic)
        If WebViewHelp.CoreWebView2 Is Nothing Then
            Return
        End If

        Dim targetPath = Path.Combine(helpRoot, topic.FileName.Split("#"c)(0))

        'If the HTML file isn't found.
        If Not File.Exists(targetPath) Then
            WebViewHelp.CoreWebView2.NavigateToString(BuildMissingHelpPage(topic))
            Return
        End If

        Dim url = "https://apphelp/" & topic.FileName.Replace("\", "/")
        WebViewHelp.CoreWebView2.Navigate(url)

    End Sub

    ''' <summary>
    ''' Public entry point. Keys are matched without regard to case, and an unknown key opens the
    ''' first topic. Setting SelectedItem triggers the navigation. If the topics have not been built
    ''' yet, the call returns without showing the form.
    ''' </summary>
    Public Sub OpenHelp(topicKey As String)
        If _helpTopics Is Nothing OrElse _helpTopics.Count = 0 Then
            Return
        End If

        Dim targetTopic As HelpTopic = Nothing
        For Each topic In _helpTopics
            If String.Equals(topic.Key, topicKey, StringComparison.OrdinalIgnoreCase) Then
                targetTopic = topic
                Exit For
            End If
        Next

        If targetTopic Is Nothing Then
            targetTopic = _helpTopics(0)
        End If

        ComboBoxTopics.SelectedItem = targetTopic

        Me.Show()
        Me.BringToFront()

    End Sub

    ''' <summary>
    ''' Title and file name are HTML-encoded before they are put into the page. The doubled braces
    ''' are literal CSS braces inside the interpolated string.
    ''' </summary>
    Private Function BuildMissingHelpPage(topic As HelpTopic) As String
        Dim safeTitle = WebUtility.HtmlEncode(topic.Title)
        Dim safeFile = WebUtility.HtmlEncode(topic.FileName)

        Return $"<!DOCTYPE html>
                    <html>
                    <head>
                    <meta charset=""utf-8"">
                    <title>Help file missing</title>
                    <style>
                    body {{
                        font-family: Segoe UI, Arial, sans-serif;
                        margin: 24px;
                        background: #f6f8fb;
                        color: #1f2937;
                    }}
                    .box {{
                        background: white;
                        border: 1px solid #d0d7de;
                        border-radius: 10px;
                        padding: 18px;
                        max-width: 760px;
                    }}
                    h2 {{ margin-top: 0; }}
                    code {{
                        background: #f3f4f6;
                        padding: 2px 6px;
                        border-radius: 4px;
                    }}
                    </style>
                    </head>
                    <body>
                        <div class=""box"">
                            <h2>Hjælpefil mangler</h2>
                            <p>Emnet <strong>{safeTitle}</strong> peger på filen <code>{safeFile}</code>, men filen findes ikke.</p>
                        </div>
                    </body>
                    </html>"
    End Function


    ''' <summary>
    ''' Lets virtual-host, about:blank and data: addresses through. Other http or https links are
    ''' cancelled and opened in the default browser. Every other scheme is cancelled and not opened.
    ''' </summary>
    Private Sub WebViewHelp_NavigationStarting(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2NavigationStartingEventArgs)
        Dim uri = If(e.Uri, String.Empty)

        If uri.StartsWith("https://apphelp/", StringComparison.OrdinalIgnoreCase) OrElse
           uri.StartsWith("about:blank", StringComparison.OrdinalIgnoreCase) OrElse
           uri.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then
            Exit Sub
        End If

        If uri.StartsWith("https://", StringComparison.OrdinalIgnoreCase) OrElse
           uri.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
            e.Cancel = True
            Process.Start(New ProcessStartInfo With {
                .FileName = uri,
                .UseShellExecute = True
                        })
        Else
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' After a successful load, link previews are suppressed. After a failure other than a cancel,
    ''' if the current source is on the help host, the missing-file page for that path is shown.
    ''' </summary>
    Private Sub WebViewHelp_NavigationCompleted(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2NavigationCompletedEventArgs)
        If WebViewHelp.CoreWebView2 Is Nothing Then
            Exit Sub
        End If

        If e.IsSuccess Then
            ' Remove title attributes to suppress link preview popup
            SuppressLinkPreview(WebViewHelp)
            Exit Sub
        End If
        ' A navigation cancelled in NavigationStarting also ends here, unsuccessful; the page stays.
        If e.WebErrorStatus = CoreWebView2WebErrorStatus.OperationCanceled Then Exit Sub

        ' Source can be Nothing before anything has loaded, so it falls back to an empty string.
        Dim currentSource = If(WebViewHelp.Source?.ToString(), String.Empty)
        If Not currentSource.StartsWith("https://apphelp/", StringComparison.OrdinalIgnoreCase) Then
            Exit Sub
        End If

        Dim relativePath = currentSource.Substring("https://apphelp/".Length).Replace("/", CStr(Path.DirectorySeparatorChar))
        Dim topic = FindHelpTopicByFileName(relativePath)
        WebViewHelp.CoreWebView2.NavigateToString(BuildMissingHelpPage(topic))
    End Sub

    ''' <summary>
    ''' Runs a script on the current page that removes title attributes. ExecuteScriptAsync is not
    ''' awaited, so only exceptions raised while starting the call reach the empty Catch.
    ''' </summary>
    Private Sub SuppressLinkPreview(webView As Microsoft.Web.WebView2.WinForms.WebView2)
        ' Disable link tooltips/hover previews in WebView2
        Try
            Dim script = "
            (function() {
                // Remove title attributes from all links to suppress popup
                document.querySelectorAll('a').forEach(link => {
                    link.removeAttribute('title');
                    link.style.cursor = 'pointer';
                });
                
                // Remove title from any element that might show on hover
                document.querySelectorAll('[title]').forEach(el => {
                    el.removeAttribute('title');
                });
            })();
            "
            webView.CoreWebView2.ExecuteScriptAsync(script)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Compares the full FileName, fragment included, without regard to case. It never returns
    ''' Nothing: with no match it makes a temporary topic that uses the path for key, title and file
    ''' name.
    ''' </summary>
    Private Function FindHelpTopicByFileName(fileName As String) As HelpTopic
        If _helpTopics IsNot Nothing Then
            For Each topic In _helpTopics
                If String.Equals(topic.FileName, fileName, StringComparison.OrdinalIgnoreCase) Then
                    Return topic
                End If
            Next
        End If

        Return New HelpTopic(fileName, fileName, fileName)
    End Function

#End Region

#Region "Show licence terms (EULA)"
    Private Sub BtnEULA_Click(sender As Object, e As EventArgs) Handles BtnEULA.Click
        ShowEulaPanels()
    End Sub
    ''' <summary>
    ''' Shows the licence terms in a two-row layout over the form. The EULA browser uses the same
    ''' data folder and virtual host as help and loads licens.html. Any failure, including a browser
    ''' that never initialised, reaches the Catch, which undoes the layout and shows a message.
    ''' </summary>
    Private Async Sub ShowEulaPanels()
        If _eulaLayout Is Nothing Then
            _eulaLayout = New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 2,
                .Margin = Padding.Empty,
                .Padding = Padding.Empty
            }
            _eulaLayout.RowStyles.Clear()
            ' The browser gets 95% of the height and the OK strip 5%; in a 600-px-high client area
            ' that is about 570 and 30 px.
            _eulaLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 95.0F))
            _eulaLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 5.0F))

        End If

        ' A control can have only one parent, so each panel leaves its current container before
        ' going into the layout.
        If PanelEULA.Parent IsNot Nothing Then PanelEULA.Parent.Controls.Remove(PanelEULA)
        If PanelAcceptEULA.Parent IsNot Nothing Then PanelAcceptEULA.Parent.Controls.Remove(PanelAcceptEULA)

        PanelEULA.Dock = DockStyle.Fill
        PanelEULA.Margin = Padding.Empty

        WebViewEULA.Dock = DockStyle.Fill

        PanelAcceptEULA.Dock = DockStyle.Fill
        PanelAcceptEULA.Margin = Padding.Empty
        ' The layout joins the form first: Mono shows panels moved into a container only when it has a window.
        If _eulaLayout.Parent Is Nothing Then
            Me.Controls.Add(_eulaLayout)
        End If
        If Not _eulaLayout.Controls.Contains(PanelEULA) Then
            _eulaLayout.Controls.Add(PanelEULA, 0, 0)
        End If
        If Not _eulaLayout.Controls.Contains(PanelAcceptEULA) Then
            _eulaLayout.Controls.Add(PanelAcceptEULA, 0, 1)
        End If


        Try
            EnsureWebView2LoaderSearchPath()
            Dim userDataDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DrateLor", "PasswordWhisper", "WebView2Data")
            If Not Directory.Exists(userDataDir) Then
                Directory.CreateDirectory(userDataDir)
            End If
            Dim options As New CoreWebView2EnvironmentOptions(
                additionalBrowserArguments:=Nothing,
                language:=Nothing,
                targetCompatibleBrowserVersion:=Nothing,
                allowSingleSignOnUsingOSPrimaryAccount:=False,
                customSchemeRegistrations:=Nothing)

            ' The EULA browser is initialised only the first time; later shows reuse it.
            If WebViewEULA.CoreWebView2 Is Nothing Then
                Dim env = Await CoreWebView2Environment.CreateAsync(Nothing, userDataDir, options)
                Await WebViewEULA.EnsureCoreWebView2Async(env)
            End If

            If WebViewEULA.CoreWebView2 IsNot Nothing Then
                Try
                    ' helpRoot was set in InitHelpAsync. A failure to map the host is ignored, and
                    ' navigation is still attempted.
                    WebViewEULA.CoreWebView2.SetVirtualHostNameToFolderMapping("apphelp", helpRoot, CoreWebView2HostResourceAccessKind.DenyCors)
                Catch ex As Exception
                End Try

                ConfigureWebViewContextMenu(WebViewEULA)
            End If

            PanelEULA.Visible = True
            PanelAcceptEULA.Visible = True
            Dim eulaUrl = "https://apphelp/licens.html"
            WebViewEULA.CoreWebView2.Navigate(eulaUrl)
            SuppressLinkPreview(WebViewEULA)
            ' Puts the layout in front of the form's other controls so it covers them.
            _eulaLayout.BringToFront()
            CenterEulaOkButton()
        Catch ex As Exception
            HideEulaPanels()
            MessageBox.Show("Licensvisning er ikke tilgængelig i dette miljø." & vbCrLf & vbCrLf & ex.Message,
                            "Licensvisning",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
        End Try


    End Sub
#End Region

    ''' <summary>
    ''' Mandatory updates are never skipped. Otherwise the prompt is skipped when never-ask is set
    ''' or when the snooze time is still in the future: a snooze until tomorrow skips, while
    ''' Date.MinValue does not.
    ''' </summary>
    Private Function ShouldSkipUpdatePrompt(isMandatory As Boolean) As Boolean
        If isMandatory Then
            Return False
        End If

        If My.Settings.UpdateNeverAskAgain Then
            Return True
        End If

        If My.Settings.UpdateSnoozeUntil > DateTime.Now Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Opens the same external page as the link label and the QR picture.
    ''' </summary>
    Private Sub PictureBoxBuyButton_Click(sender As Object, e As EventArgs) Handles PictureBoxBuyButton.Click
        Process.Start(New ProcessStartInfo With {
            .FileName = "https://buymeacoffee.com/dratelor",
            .UseShellExecute = True
        })
    End Sub

    Private Sub PicQR_Click(sender As Object, e As EventArgs) Handles PicQR.Click
        Process.Start(New ProcessStartInfo With {
            .FileName = "https://buymeacoffee.com/dratelor",
            .UseShellExecute = True
        })
    End Sub
End Class
