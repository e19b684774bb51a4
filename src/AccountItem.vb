''' <summary>
''' One account of My.Settings.MyList. The Id names its credential in the store, and ToString
''' returns Username for display.
''' </summary>
Public Class AccountItem
    Public Property Id As String
    Public Property Username As String

    Public Overrides Function ToString() As String
        Return Username
    End Function
End Class
