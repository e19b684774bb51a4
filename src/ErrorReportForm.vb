' Shows a fixed-size dialog with a formatted report of an exception and its inner exceptions plus
' runtime and machine details, and lets the user add an optional comment. The Send button is
' enabled only while an HTTP reachability probe succeeds. The constructor lays out the controls
' and fills the details once. Load runs the first probe, then hooks network-availability events
' and a 5-second timer, and all three paths run UpdateInternetStatusAsync, which a shared flag
' keeps from overlapping. Callers read DialogResult (OK from Send) and UserComment, and
' OnFormClosed stops the timer and detaches handlers.
Imports System.Net.Http
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.Text

Public Class ErrorReportForm
    Inherits Form

    ''' <summary>
    ''' Polls reachability every 5 seconds once Load has finished its first probe; it is stopped and
    ''' unhooked in OnFormClosed.
    ''' </summary>
    Private ReadOnly internetTimer As New System.Windows.Forms.Timer()
    ''' <summary>
    ''' Reentrancy flag for UpdateInternetStatusAsync; every caller runs on the UI thread (Load,
    ''' timer Tick, BeginInvoke), so a plain Boolean is enough.
    ''' </summary>
    Private _isCheckingInternet As Boolean = False

    ''' <summary>
    ''' Shared by all instances so repeated probes reuse one client; the 5-second timeout turns a
    ''' hung probe into an exception that HasInternetConnectionAsync maps to False.
    ''' </summary>
    Private Shared ReadOnly httpClient As New HttpClient() With {
        .Timeout = TimeSpan.FromSeconds(5)
    }

    Public ReadOnly Property UserComment As String
        Get
            ' Trimmed, so whitespace-only input gives an empty string; length is capped by
            ' MaxLength 2000 below.
            Return Me.txtComment.Text.Trim()
        End Get
    End Property

    Public Sub New(ex As System.Exception)
        InitializeComponent()
        ' Apply theme to this form and any future themed forms, and to all currently open forms
        ThemeManager.SetTheme(ThemeManager.ParseTheme(My.Settings.UiTheme, ThemeManager.AppTheme.DarkSteelBlue), False)
        ThemeManager.ApplyTheme(Me)
        ThemeManager.ApplyToOpenForms()

        Me.Text = "Report an application error"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(760, 520)

        ' --- Info message ---
        Me.lblInfo.Text = "An error has occurred. You can review the details below and choose whether to send an error report developer/support." & vbCrLf & "The information is sent secure and no private info about you or your data will be sent other than what you see below:"
        Me.lblInfo.AutoSize = False
        Me.lblInfo.Location = New Point(12, 12)
        Me.lblInfo.Size = New Size(736, 40)

        ' --- Error details area ---
        Me.txtErrorDetails.Location = New Point(12, 60)
        Me.txtErrorDetails.Size = New Size(736, 250)
        Me.txtErrorDetails.Multiline = True
        Me.txtErrorDetails.ReadOnly = True
        Me.txtErrorDetails.ScrollBars = ScrollBars.Both
        Me.txtErrorDetails.WordWrap = False
        Me.txtErrorDetails.Font = New Font("Consolas", 9)
        ' Computed once at construction; later exceptions do not update this text.
        Me.txtErrorDetails.Text = FormatException(ex)

        ' --- Comment area for users ---
        Me.lblComment.Text = "Additional comments and/or contact info (optional):"
        Me.lblComment.AutoSize = True
        Me.lblComment.Location = New Point(12, 325)
        Me.txtComment.Location = New Point(12, 350)
        Me.txtComment.Size = New Size(736, 110)
        Me.txtComment.Multiline = True
        Me.txtComment.ScrollBars = ScrollBars.Vertical
        Me.txtComment.MaxLength = 2000

        ' --- Internet status label ---
        Me.lblInternetStatus.AutoSize = False
        Me.lblInternetStatus.Location = New Point(12, 475)
        Me.lblInternetStatus.Size = New Size(500, 30)
        Me.lblInternetStatus.TextAlign = ContentAlignment.MiddleLeft

        ' --- Buttons ---
        Me.btnSend.Text = "Send report"
        Me.btnSend.Location = New Point(542, 475)
        Me.btnSend.Size = New Size(100, 30)
        Me.btnSend.DialogResult = DialogResult.OK
        ' Starts disabled so nothing can be sent before the first probe succeeds; clicking it
        ' closes the modal dialog with OK.
        Me.btnSend.Enabled = False
        Me.btnCancel.Text = "Do not send"
        Me.btnCancel.Location = New Point(648, 475)
        Me.btnCancel.Size = New Size(100, 30)
        Me.btnCancel.DialogResult = DialogResult.Cancel

        Me.AcceptButton = Me.btnSend
        Me.CancelButton = Me.btnCancel

        ' --- Add controls to form ---
        Controls.Add(Me.lblInfo)
        Controls.Add(Me.txtErrorDetails)
        Controls.Add(Me.lblComment)
        Controls.Add(Me.txtComment)
        Controls.Add(Me.lblInternetStatus)
        Controls.Add(Me.btnSend)
        Controls.Add(Me.btnCancel)
    End Sub

    ''' <summary>
    ''' Walks the InnerException chain from outermost to innermost, one block per exception; e.g. an
    ''' exception wrapping one inner yields two blocks, the second preceded by the inner-exception
    ''' header. The environment block is appended once after the chain, and a null argument produces
    ''' only that block.
    ''' </summary>
    Private Shared Function FormatException(ex As System.Exception) As String
        Dim sb As New StringBuilder()
        Dim currentEx As System.Exception = ex
        Dim level As Integer = 0
        Dim extraInfo As String = "==========================================================" & vbCrLf &
            "OS: " & RuntimeInformation.OSDescription & vbCrLf &
            "OS Arch: " & RuntimeInformation.OSArchitecture.ToString() & vbCrLf &
            "Process Arch: " & RuntimeInformation.ProcessArchitecture.ToString() & vbCrLf &
            "Framework: " & RuntimeInformation.FrameworkDescription & vbCrLf &
            "64-bit OS: " & Environment.Is64BitOperatingSystem.ToString() & vbCrLf &
            "64-bit Process: " & Environment.Is64BitProcess.ToString() & vbCrLf &
            "ProcessorCount: " & Environment.ProcessorCount.ToString() & vbCrLf &
            "ProcessId: " & Process.GetCurrentProcess().Id.ToString() & vbCrLf &
            "Culture: " & System.Globalization.CultureInfo.CurrentCulture.Name & vbCrLf &
            "UICulture: " & System.Globalization.CultureInfo.CurrentUICulture.Name & vbCrLf &
            "TimeZone: " & System.TimeZoneInfo.Local.DisplayName & vbCrLf &
            "AppVersion: " & My.Application.Info.Version.ToString()

        While currentEx IsNot Nothing
            If level > 0 Then
                sb.AppendLine()
                sb.AppendLine("---- Inner Exception ----")
            End If
            sb.AppendLine("Type: " & currentEx.GetType().FullName)
            sb.AppendLine("Message: " & currentEx.Message)
            If Not String.IsNullOrWhiteSpace(currentEx.Source) Then
                sb.AppendLine("Source: " & currentEx.Source)
            End If
            If currentEx.TargetSite IsNot Nothing Then
                sb.AppendLine("Method: " & currentEx.TargetSite.ToString())
            End If
            sb.AppendLine("StackTrace:")
            ' StackTrace is null for an exception that was created but never thrown, so "(none)"
            ' is shown instead.
            sb.AppendLine(If(currentEx.StackTrace, "(none)"))
            currentEx = currentEx.InnerException
            level += 1
        End While
        sb.AppendLine(vbCrLf & vbCrLf & "ExtraInfo:")
        sb.AppendLine(extraInfo & vbCrLf)
        sb.AppendLine("==========================================================" & vbCrLf)
        Return sb.ToString()
    End Function

    ' --- Center on owner ---
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Dim ownerForm = Me.Owner
        If ownerForm IsNot Nothing Then
            ' Recenters after showing, using integer division; e.g. owner Left 100, Width 1000 and
            ' dialog Width 780 give 100 + 220 \ 2 = 210. A dialog wider than its owner gets a
            ' negative offset and sits left of the owner's edge. Without an owner the CenterParent
            ' placement stays.
            Me.Location = New Point(
                ownerForm.Left + (ownerForm.Width - Me.Width) \ 2,
                ownerForm.Top + (ownerForm.Height - Me.Height) \ 2)
        End If
    End Sub

    ' --- Unsubscribe from static event and timer event to prevent memory leaks and disposed form issues ---
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Mono closes a socket not its own when the last handler is removed, and the report's HTTPS
        ' request then hangs. There the handler stays; it does nothing once the form is disposed.
        If Type.GetType("Mono.Runtime") Is Nothing Then RemoveHandler NetworkChange.NetworkAvailabilityChanged, AddressOf OnNetworkAvailabilityChanged

        ' Unsubscribe event handlers to avoid dangling event subscription (and possible memory leak!)
        Me.internetTimer.Stop()
        ' Stopping first and then detaching means no further Tick reaches a closed form.
        RemoveHandler Me.internetTimer.Tick, AddressOf InternetTimer_Tick
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>
    ''' Sends a HEAD request to a fixed HTTPS endpoint and treats any 2xx status as online. Any
    ''' exception, including the timeout, DNS or TLS failures, yields False, so callers never see an
    ''' error.
    ''' </summary>
    Public Shared Async Function HasInternetConnectionAsync() As Task(Of Boolean)
        Try
            Using request As New HttpRequestMessage(HttpMethod.Head, "https://clients3.google.com/generate_204")
                Using response As HttpResponseMessage = Await httpClient.SendAsync(request)
                    Return response.IsSuccessStatusCode
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    Private Async Function UpdateInternetStatusAsync() As Task
        ' A trigger that arrives during a running probe is dropped, not queued; the next timer
        ' tick picks up any change.
        If _isCheckingInternet Then Return
        _isCheckingInternet = True
        Try
            ' Disabled for the duration of the probe so Send cannot be clicked on a stale result.
            btnSend.Enabled = False
            lblInternetStatus.Text = "Checking internet connection..."

            Dim internetOK As Boolean = Await HasInternetConnectionAsync()
            If internetOK Then
                btnSend.Enabled = True
                lblInternetStatus.Text = ""
            Else
                btnSend.Enabled = False
                lblInternetStatus.Text = "Internet is not available. Please check your connection before trying to send your report."
            End If
        Finally
            ' Reset in Finally so an unexpected exception cannot leave every later probe blocked.
            _isCheckingInternet = False
        End Try
    End Function

    Private Async Sub ErrorReportForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Bring to front on top if desktop has multiple screens (so the user sees it)
        Me.TopMost = True
        ' NetworkAvailabilityChanged is raised off the UI thread, which is why the handler
        ' marshals through BeginInvoke.
        AddHandler NetworkChange.NetworkAvailabilityChanged, AddressOf Me.OnNetworkAvailabilityChanged
        ' The timer is created only after this first probe completes, so the two cannot start
        ' together.
        Await UpdateInternetStatusAsync()

        ' Setup timer for internet status checks (avoiding overlapping timer fires)
        internetTimer.Interval = 5000
        AddHandler internetTimer.Tick, AddressOf InternetTimer_Tick
        internetTimer.Start()
    End Sub

    Private Async Sub InternetTimer_Tick(sender As Object, e As EventArgs)
        ' Overlap with a still-running probe is absorbed by the _isCheckingInternet check.
        Await UpdateInternetStatusAsync()
    End Sub

    Private Sub OnNetworkAvailabilityChanged(sender As Object, e As NetworkAvailabilityEventArgs)
        ' BeginInvoke needs a live window handle; on Mono the handler is never removed, so the
        ' event can arrive after the form is disposed and is ignored here.
        If Me.IsHandleCreated AndAlso Not Me.IsDisposed Then
            Me.BeginInvoke(New MethodInvoker(Async Sub() Await UpdateInternetStatusAsync()))
        End If
    End Sub
End Class
