''' <summary>
''' Holds the outcome of an update check and the user's answer to the update prompt.
''' UpdateCheckResult is a read-only snapshot of the current and latest versions, the download link
''' and the mandatory flag. UpdatePromptResult is filled in by the caller and records the chosen
''' action, a never-ask flag and a snooze length. GetSnoozeUntil turns that snooze length into a
''' point in time.
''' </summary>
Public NotInheritable Class UpdateCheckResult

    Public Sub New(currentVersion As Version, latestVersion As Version, isUpdateAvailable As Boolean, downloadUrl As String, isMandatory As Boolean)
        Me.CurrentVersion = currentVersion
        Me.LatestVersion = latestVersion
        Me.IsUpdateAvailable = isUpdateAvailable
        Me.DownloadUrl = downloadUrl
        Me.IsMandatory = isMandatory
    End Sub

    Public ReadOnly Property CurrentVersion As Version
    Public ReadOnly Property LatestVersion As Version
    Public ReadOnly Property IsUpdateAvailable As Boolean
    Public ReadOnly Property DownloadUrl As String
    Public ReadOnly Property IsMandatory As Boolean

End Class

Public Enum UpdatePromptAction
    UpdateNow
    Skip
End Enum

Public Enum SnoozeUnit
    Hours
    Days
    Weeks
End Enum

Public Class UpdatePromptResult

    Public Property Action As UpdatePromptAction
    Public Property NeverAskAgain As Boolean
    Public Property SnoozeValue As Integer
    Public Property SnoozeUnit As SnoozeUnit

    ''' <summary>
    ''' Adds SnoozeValue in the chosen unit to fromTime. For example, 2 with Weeks adds 14 days, and
    ''' a negative value moves backward. A result outside the DateTime range makes AddHours or
    ''' AddDays throw.
    ''' </summary>
    Public Function GetSnoozeUntil(fromTime As DateTime) As DateTime
        Select Case SnoozeUnit
            Case SnoozeUnit.Hours
                Return fromTime.AddHours(SnoozeValue)
            Case SnoozeUnit.Days
                Return fromTime.AddDays(SnoozeValue)
            Case SnoozeUnit.Weeks
                Return fromTime.AddDays(SnoozeValue * 7)
            ' An enum value outside the three defined units returns fromTime unchanged, which
            ' means no snooze.
            Case Else
                Return fromTime
        End Select
    End Function

End Class
