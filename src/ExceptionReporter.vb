''' <summary>
''' Funnels exceptions into one reporting path. ReportExceptionSync starts the async report without
''' waiting for it and attaches a continuation that runs only on fault. ReportExceptionSafeAsync
''' wraps the exception with a readable summary and passes it to ErrorReporter. A shared flag
''' guarded by a lock lets only one report run at a time, and any exception that arrives during a
''' report is dropped rather than queued.
''' </summary>
Public NotInheritable Class ExceptionReporter

    Private Shared _isReporting As Boolean = False
    Private Shared ReadOnly _lockObj As New Object()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Report an exception safely (fire-and-forget, doesn't throw).
    ''' </summary>
    Public Shared Sub ReportExceptionSync(ex As Exception, Optional source As String = Nothing)
        ' The caller never awaits, so the continuation observes a faulted task and keeps its
        ' exception from surfacing later as an unobserved task exception.
        ReportExceptionSafeAsync(ex, source).ContinueWith(Sub(task)
                                                              ' No op, just to suppress unhandled TaskScheduler
                                                          End Sub,
                                                         TaskContinuationOptions.OnlyOnFaulted)
    End Sub

    Public Shared Async Function ReportExceptionSafeAsync(ex As Exception, Optional source As String = Nothing) As Task
        If ex Is Nothing Then Exit Function

        Dim shouldReport = False
        ' Check and set happen under one lock, so two threads reporting at once cannot both see
        ' the flag as False.
        SyncLock _lockObj
            If Not _isReporting Then
                _isReporting = True
                shouldReport = True
            End If
        End SyncLock

        If Not shouldReport Then
            Exit Function
        End If

        Try
            Dim rootEx = ex.GetBaseException()

            ' The original exception becomes InnerException, so its full object still reaches the
            ' reporter along with this summary message.
            Dim friendlyEx As New Exception($"{Environment.NewLine}Source: {source}{Environment.NewLine}" &
            $"Type: {ex.GetType().FullName}" & Environment.NewLine &
            $"Message: {ex.Message}" & Environment.NewLine &
            $"Root type: {rootEx.GetType().FullName}" & Environment.NewLine &
            $"Root message: {rootEx.Message}" & Environment.NewLine &
            $"Source: {ex.Source}" & Environment.NewLine &
            $"TargetSite: {If(ex.TargetSite?.ToString(), "(ukendt)")}" & Environment.NewLine &
            $"StackTrace: {ex.StackTrace}",
                ex)

            Await ReportExceptionAsync(friendlyEx)
        Catch
            ' Fail silently
        Finally
            ' Clearing in Finally means a thrown or failed report never blocks every later report.
            SyncLock _lockObj
                _isReporting = False
            End SyncLock
        End Try
    End Function

    Private Shared Async Function ReportExceptionAsync(ex As Exception) As Task
        If ex Is Nothing Then Exit Function
        Await ErrorReporter.ReportExceptionAsync(ex)
    End Function

End Class
