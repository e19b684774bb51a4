Imports System.Collections.Specialized
Imports BrineRia

Public Class MainWindowTests

    <Fact>
    Public Sub Form1_ShowsItsPartsThemedAndOpensEachWindow()
        My.Settings.UiTheme = "Nord"
        My.Settings.MyList = New StringCollection From {"alice"}
        ' A new default instance, so its Load reads the list, as at the start of the program.
        My.Forms.Form1 = Nothing
        Dim main = My.Forms.Form1
        main.Show()
        DialogDriver.Pump(300)

        Assert.Equal({"alice"}, main.ComboBoxUserName.Items.Cast(Of AccountItem)().Select(Function(a) a.Username))
        Assert.Equal("alice", main.ComboBoxUserName.Text)
        Assert.NotEqual(SystemColors.Control.ToArgb(), main.BackColor.ToArgb())
        ' A button with no colors of its own gets the theme's button color, not the form's it inherits.
        Assert.Equal(Color.FromArgb(67, 76, 94).ToArgb(), main.BtnCoffee.BackColor.ToArgb())
        main.chkTopMost.Checked = True
        Assert.True(main.TopMost)
        main.chkTopMost.Checked = False

        Using driver As New DialogDriver()
            main.BtnHelpSet.PerformClick()
            main.BtnImpExp.PerformClick()
            main.BtnCoffee.PerformClick()
            Assert.Equal({GetType(FormHelpSet), GetType(formImpExp), GetType(FormCoffee)}, driver.Windows.Select(Function(w) w.GetType()))
            Assert.All(driver.Owners, Sub(owner As Form) Assert.Same(main, owner))
        End Using
    End Sub

End Class
