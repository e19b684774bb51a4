''' <summary>
''' The JSON report that ErrorReporter fills and posts to the report service; the property names
''' are the service's field names.
''' </summary>
Public Class ErrorPayload
    Public Property app As String
    Public Property environment As String
    Public Property message As String
    Public Property file As String
    Public Property line As Integer
    Public Property trace As String
    Public Property timestamp As String
    Public Property extra As Object
End Class
