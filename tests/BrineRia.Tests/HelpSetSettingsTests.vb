Imports System.Reflection

Public Class HelpSetSettingsTests

    Private Shared Function OpenHelpSet() As FormHelpSet
        ' The main window is shown first, so the settings window has an owner and the theme change
        ' can be seen reaching another open window.
        My.Forms.Form1.Show()
        Dim helpSet As New FormHelpSet()
        helpSet.Show(My.Forms.Form1)
        ' Lets Load and anything it starts asynchronously finish before the test reads the
        ' controls.
        DialogDriver.Pump(300)
        Return helpSet
    End Function

    <Fact>
    Public Sub ThemeChoice_RecoloursOpenWindowsAndIsSavedAcrossReload()
        My.Settings.UiTheme = "DarkSteelBlue"
        Using helpSet = OpenHelpSet()
            Dim before = My.Forms.Form1.BackColor
            ' Setting the selected item applies the theme at once; the asserts follow with no
            ' pumping in between.
            helpSet.cboTheme.SelectedItem = "LightOffice"

            Assert.NotEqual(before, My.Forms.Form1.BackColor)
            Assert.Equal(My.Forms.Form1.BackColor, helpSet.BackColor)
            ' Reload reads back what was saved, so this proves the choice was written, not only
            ' held in memory.
            My.Settings.Reload()
            Assert.Equal("LightOffice", My.Settings.UiTheme)
        End Using
    End Sub

    <Fact>
    Public Sub HotKeyBox_SavesModifierCombinationsOnly()
        ' A blank hot key is replaced by the default when the window opens, and that default is
        ' saved as well.
        My.Settings.HotKey = " "
        Using helpSet = OpenHelpSet()
            Assert.Equal("Ctrl+Alt+W", helpSet.txtHotkey.Text)
            Assert.Equal("Ctrl+Alt+W", My.Settings.HotKey)

            Dim press = Sub(keys As Keys)
                            ' The key handler is private, so it is reached by reflection, with the
                            ' text box as sender.
                            GetType(FormHelpSet).GetMethod("txtHotkey_KeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).
                                Invoke(helpSet, {helpSet.txtHotkey, New KeyEventArgs(keys)})
                        End Sub
            press(Keys.K Or Keys.Alt Or Keys.Control)
            Assert.Equal("Ctrl+Alt+K", My.Settings.HotKey)
            ' A key without a modifier, and a modifier key on its own, are both ignored, so the
            ' last saved combination stays.
            press(Keys.K)
            press(Keys.ControlKey Or Keys.Control)
            Assert.Equal("Ctrl+Alt+K", My.Settings.HotKey)
            ' Shift alone counts as a modifier, and D5 is shown as 5.
            press(Keys.D5 Or Keys.Shift)
            Assert.Equal("Shift+5", helpSet.txtHotkey.Text)
            My.Settings.Reload()
            Assert.Equal("Shift+5", My.Settings.HotKey)
        End Using
    End Sub

    <Fact>
    Public Sub RetrieveLastPasswordBox_IsSavedAndPushedToTheMainWindow()
        Using helpSet = OpenHelpSet()
            ' The current state is flipped, so the test changes it whatever earlier tests left
            ' behind.
            helpSet.ChkboxCallPW.Checked = Not My.Forms.Form1.CallPassword
            Dim expected = helpSet.ChkboxCallPW.Checked
            Assert.Equal(expected, My.Forms.Form1.CallPassword)
            My.Settings.Reload()
            Assert.Equal(expected, My.Settings.CallPWCkhBoxState)
        End Using
    End Sub

End Class
