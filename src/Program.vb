' Starts the Windows Forms application after routing three sources of unhandled exceptions to
' ExceptionReporter, each tagged with a source label: UI-thread, AppDomain-wide and unobserved
' task faults. The handlers are attached before Application.Run, so they cover the main form's
' whole lifetime.
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks

Module Program
    <STAThread>
    Public Sub Main()
        ' Makes legacy code-page encodings available to Encoding.GetEncoding, which .NET Core and
        ' later do not provide by default.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        ' Sends UI-thread exceptions to Application.ThreadException instead of the AppDomain
        ' handler; this must run before any control is created.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)

        ' Thread UI
        AddHandler Application.ThreadException, AddressOf OnUiThreadException

        ' Uhåndteret undtagelser fra AppDomain
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException

        ' Undobserverede Task undtagelser
        AddHandler TaskScheduler.UnobservedTaskException, AddressOf OnUnobservedTaskException

        ' Starter applikationen
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Application.Run(Form1)
    End Sub

    Private Sub OnUiThreadException(sender As Object, e As ThreadExceptionEventArgs)
        ExceptionReporter.ReportExceptionSync(e.Exception, "Global UI thread exception")
    End Sub

    Private Sub OnUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        ' ExceptionObject may be a non-Exception object thrown from other languages, so a
        ' placeholder exception is reported instead.
        Dim ex = TryCast(e.ExceptionObject, Exception)
        If ex Is Nothing Then
            ex = New Exception("Unknown unhandled exception.")
        End If
        ExceptionReporter.ReportExceptionSync(ex, "AppDomain.CurrentDomain.UnhandledException")
        ' The report is only started, not awaited, so this box may appear before reporting
        ' finishes.
        MessageBox.Show("A critical error has occurred and the application may need to close.", "Critical Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Sub OnUnobservedTaskException(sender As Object, e As UnobservedTaskExceptionEventArgs)
        ExceptionReporter.ReportExceptionSync(e.Exception, "TaskScheduler.UnobservedTaskException")
        ' Marking the exception observed stops the runtime from escalating it.
        e.SetObserved() ' Prevent crash
    End Sub
End Module
