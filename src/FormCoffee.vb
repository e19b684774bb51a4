''' <summary>
''' A support dialog that takes on the saved UI theme when it loads, re-centres itself over its
''' owner once shown, and opens a donation page in the default browser when the button picture is
''' clicked.
''' </summary>
Public Class FormCoffee

    Private Sub FormCoffee_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ThemeManager.SetTheme(ThemeManager.ParseTheme(My.Settings.UiTheme, ThemeManager.AppTheme.DarkSteelBlue), False)
        ThemeManager.ApplyTheme(Me)
        ThemeManager.ApplyToOpenForms()
        LblArgument.Text = "If you like this application and want to " & vbCrLf & "support my work.You can buy me a" & vbCrLf & """coffee"" by using the QR-code or clicking" & vbCrLf & "the button below. Thank you for your support!"
    End Sub

    Private Sub CenterOverOwner()
        Dim o As Form = Me.Owner
        If o IsNot Nothing Then
            ' Integer division halves the size difference; for example, an 800-wide owner and a
            ' 400-wide dialog give Left = owner.Left + 200.
            Me.Location = New Point(
            o.Left + (o.Width - Me.Width) \ 2,
            o.Top + (o.Height - Me.Height) \ 2)
        End If
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        CenterOverOwner()
    End Sub

    Public Sub New()
        InitializeComponent()
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

    Private Sub PictureBoxBuyButton_Click(sender As Object, e As EventArgs) Handles PictureBoxBuyButton.Click
        ' UseShellExecute must be True for a URL to open in the browser, because on .NET Core it
        ' defaults to False.
        Process.Start(New ProcessStartInfo("https://buymeacoffee.com/examplemaker") With {.UseShellExecute = True})
    End Sub
End Class
