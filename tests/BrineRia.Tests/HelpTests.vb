Imports System.Reflection
Imports BrineRia
Imports Microsoft.Web.WebView2.WinForms

Public Class HelpTests

    ''' <summary>The text the help view shows.</summary>
    Private Shared Function Page(view As WebView2) As String
        ' The view's first child control holds the text of the page, and the tests read it from
        ' there.
        Return view.Controls(0).Text
    End Function

    Private Shared Function OpenForm() As FormHelpSet
        Dim form As New FormHelpSet()
        form.Show()
        ' Pumps long enough for the first topic to load before the asserts.
        DialogDriver.Pump(200)
        Return form
    End Function

    <Fact>
    Public Sub Topics_OpenTheFirstAndNavigateToTheirAnchors()
        Using form = OpenForm()
            Assert.Equal("https://apphelp/index.html", form.WebViewHelp.Source.OriginalString)
            Assert.StartsWith("BrineRia" & vbCrLf, Page(form.WebViewHelp))

            ' Topic index 5 goes to the pin anchor inside index.html rather than to a file of its
            ' own.
            form.ComboBoxTopics.SelectedIndex = 5
            Assert.Equal("5. PIN protection and lock", form.ComboBoxTopics.Text)
            Assert.Equal("https://apphelp/index.html#pin", form.WebViewHelp.Source.OriginalString)

            ' Topic names match regardless of case, and the file name comes out in lower case.
            form.OpenHelp("LICENS")
            Assert.Equal("https://apphelp/licens.html", form.WebViewHelp.Source.OriginalString)
            form.OpenHelp("no-such-topic")
            ' An unknown topic falls back to the first entry in the list.
            Assert.Equal(0, form.ComboBoxTopics.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub MissingHelpFile_ShowsTheMissingPageNamingIt()
        Using form = OpenForm()
            ' A Help folder without the file, and a file that vanishes between check and load.
            Dim helpRoot = GetType(FormHelpSet).GetField("helpRoot", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim realRoot = helpRoot.GetValue(form)
            ' A random temp path that was never created, so the file check fails before any
            ' navigation.
            helpRoot.SetValue(form, Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()))
            form.OpenHelp("licens")
            ' The page shown names both the topic's display name and the file it points to.
            Assert.Contains("Hjælpefil mangler" & vbCrLf & vbCrLf & "Emnet Licens peger på filen licens.html, men filen findes ikke.", Page(form.WebViewHelp))

            helpRoot.SetValue(form, realRoot)
            ' Back at the real folder, a navigation straight to a file that does not exist is
            ' caught at load time, and the file name stands in for the topic name.
            form.WebViewHelp.CoreWebView2.Navigate("https://apphelp/gone.html")
            Assert.Contains("Emnet gone.html peger på filen gone.html", Page(form.WebViewHelp))
        End Using
    End Sub

    <Fact>
    Public Sub OutsideLinks_GoToTheBrowserAndTheHelpStays()
        ' A recording xdg-open, first on PATH, stands for the browser.
        Dim bin = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Dim log = Path.Combine(bin, "browser.log")
        ' The script appends its arguments to the log, one line per call, so the log shows exactly
        ' which links were handed on.
        File.WriteAllText(Path.Combine(bin, "xdg-open"), $"#!/bin/sh{vbLf}echo ""$*"" >> '{log}'{vbLf}")
        ' The script must be executable to be run from PATH.
        Diagnostics.Process.Start("chmod", "+x " & Path.Combine(bin, "xdg-open")).WaitForExit()
        Dim oldPath = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", bin & ":" & oldPath)
        Try
            Using form = OpenForm()
                form.OpenHelp("tips")
                Dim shown = Page(form.WebViewHelp)
                form.WebViewHelp.CoreWebView2.Navigate("https://vendor.example/brineria")
                ' Other schemes are cancelled outright.
                form.WebViewHelp.CoreWebView2.Navigate("mailto:help@vendor.example")
                DialogDriver.Pump(500)

                ' Exactly one line: the https link went to the browser, and the mailto link never
                ' did.
                Assert.Equal({"https://vendor.example/brineria"}, File.ReadAllLines(log))
                ' The help view keeps its address and text, so both outside navigations were
                ' cancelled rather than loaded.
                Assert.Equal("https://apphelp/index.html#tips", form.WebViewHelp.Source.OriginalString)
                Assert.Equal(shown, Page(form.WebViewHelp))
            End Using
        Finally
            ' Restored in Finally, so a failed assert does not leave the recording script on PATH
            ' for later tests.
            Environment.SetEnvironmentVariable("PATH", oldPath)
        End Try
    End Sub

    <Fact>
    Public Sub ContextMenu_KeepsReloadPrintAndCopyOnly()
        Using form = OpenForm()
            Dim box = form.WebViewHelp.Controls(0)
            ' The menu is opened before its items are read, then closed right away.
            box.ContextMenuStrip.Show(box, New Drawing.Point(10, 10))
            Dim items = box.ContextMenuStrip.Items.Cast(Of ToolStripItem)().Select(Function(i) If(TypeOf i Is ToolStripSeparator, "-", i.Text)).ToList()
            box.ContextMenuStrip.Close()
            Assert.Equal({"Reload", "-", "Print", "-", "Copy"}, items)
        End Using
    End Sub

    <Fact>
    Public Sub LicenceTerms_ShowLicensHtmlUntilAccepted()
        Using form = OpenForm()
            ' Two rounds show that the panels move into the layout and back more than once.
            For round = 1 To 2
                form.BtnEULA.PerformClick()
                DialogDriver.Pump(100)
                Assert.True(form.PanelEULA.Visible AndAlso form.PanelAcceptEULA.Visible)
                ' While the licence is shown, its panel sits in a layout panel; after OK both
                ' panels are parented to the form again.
                Assert.IsType(Of TableLayoutPanel)(form.PanelEULA.Parent)
                Assert.Equal("https://apphelp/licens.html", form.WebViewEULA.Source.OriginalString)
                Assert.StartsWith("BrineRia licence terms", Page(form.WebViewEULA))

                form.BtnEULA_OK.PerformClick()
                Assert.False(form.PanelEULA.Visible OrElse form.PanelAcceptEULA.Visible)
                Assert.Same(form, form.PanelEULA.Parent)
                Assert.Same(form, form.PanelAcceptEULA.Parent)
            Next
        End Using
    End Sub

End Class
