Imports System.Reflection
Imports BrineRia

''' <summary>
''' Answers the modal dialogs that a test's action opens, from a timer on the UI thread: each
''' SimpleInputDialog gets the next of the given texts (Nothing cancels it), as do the file
''' dialogs (the file name) and the error report (the comment, sent once it can be), each message box is
''' closed and its text kept, and any other modal window is kept with its owner and closed.
''' </summary>
Friend NotInheritable Class DialogDriver
    Implements IDisposable

    Private ReadOnly _timer As New Timer With {.Interval = 50}
    Private ReadOnly _inputs As Queue(Of String)
    Private ReadOnly _handled As New HashSet(Of Form)
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Windows As New List(Of Form)
    Public ReadOnly Owners As New List(Of Form)
    ''' <summary>Handles any other modal window in place of closing it.</summary>
    Public Property Answer As Action(Of Form)

    Public Sub New(ParamArray inputs As String())
        _inputs = New Queue(Of String)(inputs)
        AddHandler _timer.Tick, AddressOf OnTick
        _timer.Start()
    End Sub

    Private Sub OnTick(sender As Object, e As EventArgs)
        For Each dialog In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso f.Modal).ToList()
            If Not _handled.Add(dialog) Then Continue For
            If TypeOf dialog Is SimpleInputDialog Then
                Dim text = _inputs.Dequeue()
                If text Is Nothing Then
                    dialog.CancelButton.PerformClick()
                Else
                    dialog.Controls.OfType(Of TextBox)().Single().Text = text
                    dialog.AcceptButton.PerformClick()
                End If
            ElseIf TypeOf dialog Is ErrorReportForm Then
                ' Send is enabled once the internet check has passed; the next text is the comment.
                If Not CType(dialog.AcceptButton, Button).Enabled Then
                    _handled.Remove(dialog)
                    Continue For
                End If
                dialog.Controls.OfType(Of TextBox)().Single(Function(t) Not t.ReadOnly).Text = _inputs.Dequeue()
                dialog.AcceptButton.PerformClick()
            ElseIf dialog.GetType().FullName = "System.Windows.Forms.CommonDialog+DialogForm" Then
                ' Mono's open and save dialogs: the next text is the file name.
                dialog.Controls.OfType(Of ComboBox)().Single(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = _inputs.Dequeue()
                dialog.AcceptButton.PerformClick()
            ElseIf dialog.GetType().Name = "MessageBoxForm" Then
                Messages.Add(CStr(dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog)))
                dialog.Close()
            Else
                Windows.Add(dialog)
                Owners.Add(dialog.Owner)
                If Answer Is Nothing Then dialog.Close() Else Answer.Invoke(dialog)
            End If
        Next
    End Sub

    ''' <summary>Lets the message loop run, so async handlers and timers get their turn.</summary>
    Public Shared Sub Pump(milliseconds As Integer)
        Dim until = Date.Now.AddMilliseconds(milliseconds)
        While Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub

End Class
