' Stand-in for Microsoft.Web.WebView2.WinForms.WebView2, the Edge WebView2 browser control, which
' cannot run here. It shows the page its CoreWebView2 stand-in (CoreWebView2.vb) loaded as plain
' text in a read-only text box, scrolled to the #anchor's element, and on a right click offers the
' menu items that the ContextMenuRequested handlers left; of those, reload, copy and print work.
' Only the members that BrineRia calls are here.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.Core

Namespace Microsoft.Web.WebView2.WinForms

    Public Class WebView2
        Inherits Control
        Implements ISupportInitialize

        Private Const AnchorMark As Char = ChrW(1)
        ' The page keeps its own colours, as a browser's page does: the program's theme leaves set
        ' colours alone. The border is set here because Mono re-creates a text box whose border
        ' changes later and leaves a stray scroll bar behind.
        Private ReadOnly _page As New TextBox With {
            .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical,
            .Dock = DockStyle.Fill, .BackColor = Color.White, .ForeColor = Color.Black,
            .BorderStyle = BorderStyle.FixedSingle}
        Private ReadOnly _menu As New ContextMenuStrip()
        Private _core As Global.Microsoft.Web.WebView2.Core.CoreWebView2
        Private _source As Uri
        Private _printed As Integer

        Public Sub New()
            Controls.Add(_page)
            ' Mono's text box brings an edit menu of its own, which would hide this one.
            _page.ContextMenu = Nothing
            _page.ContextMenuStrip = _menu
            AddHandler _menu.Opening, AddressOf MenuOpening
        End Sub

        Public Property AllowExternalDrop As Boolean
        Public Property CreationProperties As CoreWebView2CreationProperties
        Public Property ZoomFactor As Double = 1.0R

        Public Property DefaultBackgroundColor As Color
            Get
                Return _page.BackColor
            End Get
            Set(value As Color)
                _page.BackColor = value
            End Set
        End Property

        ''' <summary>Nothing until EnsureCoreWebView2Async has run.</summary>
        Public ReadOnly Property CoreWebView2 As Global.Microsoft.Web.WebView2.Core.CoreWebView2
            Get
                Return _core
            End Get
        End Property

        Public ReadOnly Property Source As Uri
            Get
                Return _source
            End Get
        End Property

        Public Function EnsureCoreWebView2Async(Optional environment As CoreWebView2Environment = Nothing) As Task
            If _core Is Nothing Then _core = New Global.Microsoft.Web.WebView2.Core.CoreWebView2(Me)
            Return Task.CompletedTask
        End Function

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Friend Sub ShowPage(source As Uri, html As String)
            _source = source
            Dim text = PageText(html, If(source?.Fragment, "").TrimStart("#"c))
            Dim mark = Math.Max(0, text.IndexOf(AnchorMark))
            _page.Text = text.Replace(AnchorMark, "")
            ' Going to the end first and back to the mark puts the anchor's line at the top.
            _page.Select(_page.TextLength, 0)
            _page.ScrollToCaret()
            _page.Select(mark, 0)
            _page.ScrollToCaret()
        End Sub

        ''' <summary>
        ''' Head, styles and scripts are dropped, block elements become line breaks, list items
        ''' "- " lines, other tags vanish. AnchorMark is put just inside the element whose id or
        ''' name is the anchor.
        ''' </summary>
        Private Shared Function PageText(html As String, anchor As String) As String
            Const Flags = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            Dim s = Regex.Replace(html, "<(head|style|script)\b.*?</\1\s*>", "", Flags)
            s = Regex.Replace(s, "\s+", " ")
            If anchor <> "" Then
                Dim m = Regex.Match(s, "<\w[^>]*\s(id|name)\s*=\s*[""']?" & Regex.Escape(anchor) & "[""'\s/>]", Flags)
                If m.Success Then s = s.Insert(s.IndexOf(">"c, m.Index) + 1, AnchorMark)
            End If
            s = Regex.Replace(s, "<li\b[^>]*>", vbLf & "- ", Flags)
            s = Regex.Replace(s, "</?(h\d|p|ul|ol|table|pre|section)\b[^>]*>", vbLf & vbLf, Flags)
            s = Regex.Replace(s, "<(br|/?div|/?tr)\b[^>]*>", vbLf, Flags)
            s = WebUtility.HtmlDecode(Regex.Replace(s, "<[^>]*>", ""))
            s = String.Join(vbCrLf, s.Split(ChrW(10)).Select(Function(line) line.Trim()))
            Return Regex.Replace(s, "(\r\n){3,}", vbCrLf & vbCrLf).Trim()
        End Function

        Private Sub MenuOpening(sender As Object, e As CancelEventArgs)
            _menu.Items.Clear()
            If _core IsNot Nothing Then
                For Each item In _core.RequestContextMenu()
                    If item.Kind = CoreWebView2ContextMenuItemKind.Separator Then
                        _menu.Items.Add(New ToolStripSeparator())
                        Continue For
                    End If
                    Dim name = item.Name
                    Dim entry = _menu.Items.Add(item.Label, Nothing, Sub() RunCommand(name))
                    entry.Enabled = name = "reload" OrElse name = "copy" OrElse name = "print"
                Next
            End If
            e.Cancel = _menu.Items.Count = 0
        End Sub

        Private Sub RunCommand(name As String)
            Select Case name
                Case "reload"
                    _core.Reload()
                Case "copy"
                    _page.Copy()
                Case "print"
                    Using document As New PrintDocument(), dialog As New PrintDialog With {.Document = document, .UseEXDialog = True}
                        AddHandler document.PrintPage, AddressOf PrintPage
                        _printed = 0
                        Try
                            If dialog.ShowDialog(Me) = DialogResult.OK Then document.Print()
                        Catch ex As Exception
                            MessageBox.Show(ex.Message, "Print", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End Try
                    End Using
            End Select
        End Sub

        ''' <summary>Prints the page text from _printed on, as much as fits, and asks for more pages.</summary>
        Private Sub PrintPage(sender As Object, e As PrintPageEventArgs)
            Dim rest = _page.Text.Substring(_printed)
            Dim fitted, lines As Integer
            e.Graphics.MeasureString(rest, _page.Font, e.MarginBounds.Size, StringFormat.GenericTypographic, fitted, lines)
            e.Graphics.DrawString(rest, _page.Font, Brushes.Black, e.MarginBounds, StringFormat.GenericTypographic)
            _printed += fitted
            e.HasMorePages = _printed < _page.Text.Length
        End Sub
    End Class

End Namespace
