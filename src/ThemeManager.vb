' Applies a selectable colour theme to a tree of WinForms controls and to each form's window
' frame. A theme value picks a Palette from GetPalette, and ApplyTheme walks the control tree,
' setting colours by control type; for forms it also sends title-bar colours through
' DwmSetWindowAttribute. Per-control state in a weak table records, the first time a control is
' seen, whether its colours were set by the user, so those colours are kept, and it stops handlers
' from being attached twice. Button hover, check box and group box painting, and title bars on
' handle creation are done by handlers that reread the current theme on each event. SetTheme
' stores the theme, raises ThemeChanged, then optionally re-themes every open form.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices

Public Module ThemeManager

    ''' <summary>
    ''' These names are also the strings ParseTheme accepts, matched without regard to case. Any
    ''' value without its own Case in GetPalette gets the DarkSteelBlue palette.
    ''' </summary>
    Public Enum AppTheme
        CatppuccinMocha
        DarkCharcoal
        DarkSteelBlue
        Dracula
        GruvboxDark
        HighContrastBlack
        LightOffice
        Monokai
        Nord
        SolarizedDark
        Windows11Dark
        Windows11Light
    End Enum
    ''' <summary>
    ''' SetTheme raises this after storing the new value in _current but before any form is
    ''' re-themed. It is raised even when the theme did not change.
    ''' </summary>
    Public Event ThemeChanged(theme As AppTheme)
    ''' <summary>
    ''' Every call here passes a 4-byte Integer by reference with cbAttribute 4. The returned
    ''' HRESULT is never read, so an attribute the system rejects is silently ignored. Exceptions
    ''' from the call are caught in ApplyTitleBar.
    ''' </summary>
    <DllImport("dwmapi.dll")>
    Private Function DwmSetWindowAttribute(hWnd As IntPtr, dwAttribute As Integer, ByRef pvAttribute As Integer, cbAttribute As Integer) As Integer
    End Function

    ''' <summary>
    ''' Attribute ids passed as dwAttribute. The caption, text and border colours are sent as
    ''' COLORREF values made by ColorTranslator.ToWin32.
    ''' </summary>
    Private Const DWMWA_BORDER_COLOR As Integer = 34
    Private Const DWMWA_CAPTION_COLOR As Integer = 35
    Private Const DWMWA_TEXT_COLOR As Integer = 36
    Private Const DWMWA_WINDOW_CORNER_PREFERENCE As Integer = 33
    Private Const DWMWA_SYSTEMBACKDROP_TYPE As Integer = 38

    ''' <summary>
    ''' Values are cast to Integer before being sent to DWM, so the numbers, not the names, are what
    ''' the window receives. Only RoundCorner is sent here.
    ''' </summary>
    Private Enum DwmWindowCornerPreference
        DefaultCorner = 0
        DoNotRoundCorner = 1
        RoundCorner = 2
        RoundCornerSmall = 3
    End Enum

    ''' <summary>
    ''' ApplyTitleBar sends only two of these: Mica for the two Windows11 themes and None for every
    ''' other theme.
    ''' </summary>
    Private Enum DwmSystemBackdropType
        Auto = 0
        None = 1
        Mica = 2
        Acrylic = 3
        Tabbed = 4
    End Enum


    ''' <summary>
    ''' Value type: GetPalette builds a fresh copy on each call and ThemedColorTable keeps its own
    ''' copy, so a change made to one copy reaches no other. Every theme case sets all fields.
    ''' CheckGlyph is the tick colour drawn over the Accent fill of a checked box.
    ''' </summary>
    Private Structure Palette
        Public FormBack As Color
        Public ControlBack As Color
        Public InputBack As Color
        Public Fore As Color
        Public MutedFore As Color
        Public Border As Color
        Public Accent As Color
        Public CheckGlyph As Color

        ' explicit button look
        Public ButtonBack As Color
        ''' <summary>
        ''' The button mouse handlers assign these as BackColor. ButtonHover also colours
        ''' highlighted menu items and the hover state of flat check boxes.
        ''' </summary>
        Public ButtonHover As Color
        Public ButtonDown As Color

        ''' <summary>
        ''' The three TitleBar colours go only to DWM. UseDarkTitleBar picks the 1 or 0 flag that
        ''' ApplyTitleBar sends first.
        ''' </summary>
        Public TitleBarBack As Color
        Public TitleBarText As Color
        Public TitleBarBorder As Color
        Public UseDarkTitleBar As Boolean
    End Structure

    ''' <summary>
    ''' Every event handler reads this live. Hover colours, custom painting and title bars of
    ''' handles created later therefore follow SetTheme at once, even when applyNow is False.
    ''' </summary>
    Private _current As AppTheme = AppTheme.DarkSteelBlue

    ''' <summary>
    ''' Keys are held weakly. An entry, with its custom-colour flags and wired markers, is dropped
    ''' once its control is garbage collected, so nothing here keeps a closed form alive.
    ''' </summary>
    Private ReadOnly _state As New ConditionalWeakTable(Of Control, ControlState)()

    ''' <summary>
    ''' GetValue runs the ControlState constructor only the first time a control is seen, and that
    ''' fixes the custom-colour flags from the colours the control has at that moment. Code here
    ''' must therefore call GetState before writing any colour to a control.
    ''' </summary>
    Private Function GetState(c As Control) As ControlState
        Return _state.GetValue(c, Function(x) New ControlState(x))
    End Function
    ''' <summary>
    ''' Empty and system colours, such as the SystemColors values WinForms controls show by default,
    ''' count as not chosen by the user. Every other colour counts as chosen.
    ''' </summary>
    Private Function IsLikelyUserColor(col As Color) As Boolean
        'To identify if forecolor was set to anything other than system colors
        If col.IsEmpty Then Return False
        If col.IsSystemColor Then Return False

        Return True
    End Function

    Public ReadOnly Property CurrentTheme As AppTheme
        Get
            Return _current
        End Get
    End Property

    ''' <summary>
    ''' Null, empty or blank text returns fallback without parsing. Enum.TryParse also accepts
    ''' numeric text: "3" yields Dracula, and "99" yields an undefined value 99, which GetPalette
    ''' then paints as DarkSteelBlue.
    ''' </summary>
    Public Function ParseTheme(value As String, Optional fallback As AppTheme = AppTheme.DarkSteelBlue) As AppTheme
        If String.IsNullOrWhiteSpace(value) Then Return fallback
        Dim t As AppTheme
        If [Enum].TryParse(value, True, t) Then Return t
        Return fallback
    End Function

    ''' <summary>
    ''' With applyNow False, the stored theme already drives button hover colours, check box and
    ''' group box painting, and title bars of newly created handles. Other colours keep the old
    ''' theme until ApplyToOpenForms or ApplyTheme runs.
    ''' </summary>
    Public Sub SetTheme(theme As AppTheme, Optional applyNow As Boolean = True)
        _current = theme
        RaiseEvent ThemeChanged(theme)
        If applyNow Then ApplyToOpenForms()
    End Sub

    ''' <summary>
    ''' Only forms open at this moment are themed. A form opened later needs its own ApplyTheme
    ''' call.
    ''' </summary>
    Public Sub ApplyToOpenForms()
        For Each f As Form In Application.OpenForms
            ApplyTheme(f)
        Next
    End Sub

    ''' <summary>
    ''' root may be any control, so a single panel can be re-themed alone. The palette is built once
    ''' and shared by the whole walk, and title-bar work runs only when root itself is a form.
    ''' </summary>
    Public Sub ApplyTheme(root As Control)
        Dim pal = GetPalette(_current)
        ApplyControlRecursive(root, pal)

        If TypeOf root Is Form Then
            Dim frm = DirectCast(root, Form)
            ' Wiring comes first so that a form with no window handle yet still gets its title bar
            ' coloured when the handle is created, and again whenever it is recreated. For such a
            ' form, ApplyTitleBar returns at once.
            WireFormHandleForTitleBar(frm)
            ApplyTitleBar(frm, pal)   ' Call specific colors
        End If
    End Sub

    ''' <summary>
    ''' Each call returns a new Palette. The Case Else recursion ends after one step because
    ''' DarkSteelBlue has its own case.
    ''' </summary>
    Private Function GetPalette(t As AppTheme) As Palette
        Select Case t
            Case AppTheme.DarkSteelBlue
                Return New Palette With {
            .FormBack = Color.FromArgb(26, 30, 36),
            .ControlBack = Color.FromArgb(34, 39, 46),
            .InputBack = Color.FromArgb(40, 46, 56),
            .Fore = Color.Gainsboro,
            .MutedFore = Color.FromArgb(170, 180, 190),
            .Border = Color.FromArgb(60, 70, 85),
            .Accent = Color.FromArgb(70, 130, 180),
            .CheckGlyph = Color.White,
           .ButtonBack = Color.FromArgb(44, 52, 62),
.ButtonHover = Color.FromArgb(55, 64, 76),
.ButtonDown = Color.FromArgb(35, 42, 52),
      .TitleBarBack = Color.FromArgb(26, 30, 36),
.TitleBarText = Color.Gainsboro,
.TitleBarBorder = Color.FromArgb(60, 70, 85),
.UseDarkTitleBar = True
        }

            Case AppTheme.LightOffice
                Return New Palette With {
            .FormBack = Color.FromArgb(245, 246, 248),
            .ControlBack = Color.White,
            .InputBack = Color.White,
            .Fore = Color.FromArgb(25, 25, 25),
            .MutedFore = Color.FromArgb(80, 80, 80),
            .Border = Color.FromArgb(210, 210, 210),
            .Accent = Color.FromArgb(0, 120, 215),
            .CheckGlyph = Color.White,
            .ButtonBack = Color.White,
            .ButtonHover = Color.FromArgb(235, 238, 242),
            .ButtonDown = Color.FromArgb(220, 225, 232),
                 .TitleBarBack = Color.FromArgb(245, 246, 248),
    .TitleBarText = Color.FromArgb(25, 25, 25),
    .TitleBarBorder = Color.FromArgb(210, 210, 210),
     .UseDarkTitleBar = False
        }

            Case AppTheme.DarkCharcoal
                Return New Palette With {
        .FormBack = Color.FromArgb(30, 30, 30),
        .ControlBack = Color.FromArgb(38, 38, 38),
        .InputBack = Color.FromArgb(45, 45, 45),
        .Fore = Color.FromArgb(235, 235, 235),
        .MutedFore = Color.FromArgb(175, 175, 175),
        .Border = Color.FromArgb(70, 70, 70),
        .Accent = Color.FromArgb(0, 153, 188),
        .CheckGlyph = Color.White,
        .ButtonBack = Color.FromArgb(50, 50, 50),
        .ButtonHover = Color.FromArgb(62, 62, 62),
        .ButtonDown = Color.FromArgb(40, 40, 40),
        .TitleBarBack = Color.FromArgb(30, 30, 30),
        .TitleBarText = Color.FromArgb(235, 235, 235),
        .TitleBarBorder = Color.FromArgb(70, 70, 70),
        .UseDarkTitleBar = True
        }

            Case AppTheme.SolarizedDark
                Return New Palette With {
            .FormBack = Color.FromArgb(0, 43, 54),
            .ControlBack = Color.FromArgb(7, 54, 66),
            .InputBack = Color.FromArgb(10, 61, 74),
            .Fore = Color.FromArgb(238, 232, 213),
            .MutedFore = Color.FromArgb(180, 170, 150),
            .Border = Color.FromArgb(25, 90, 105),
            .Accent = Color.FromArgb(38, 139, 210),
            .CheckGlyph = Color.FromArgb(253, 246, 227),
            .ButtonBack = Color.FromArgb(12, 70, 84),
            .ButtonHover = Color.FromArgb(18, 86, 102),
            .ButtonDown = Color.FromArgb(8, 57, 69),
           .TitleBarBack = Color.FromArgb(0, 43, 54),
            .TitleBarText = Color.FromArgb(238, 232, 213),
            .TitleBarBorder = Color.FromArgb(25, 90, 105),
            .UseDarkTitleBar = True
        }

            Case AppTheme.Nord
                Return New Palette With {
             .FormBack = Color.FromArgb(46, 52, 64),
             .ControlBack = Color.FromArgb(59, 66, 82),
             .InputBack = Color.FromArgb(67, 76, 94),
             .Fore = Color.FromArgb(236, 239, 244),
             .MutedFore = Color.FromArgb(200, 205, 215),
             .Border = Color.FromArgb(90, 100, 120),
             .Accent = Color.FromArgb(136, 192, 208),
             .CheckGlyph = Color.FromArgb(46, 52, 64),
             .ButtonBack = Color.FromArgb(67, 76, 94),
             .ButtonHover = Color.FromArgb(76, 86, 106),
             .ButtonDown = Color.FromArgb(55, 62, 76),
             .TitleBarBack = Color.FromArgb(46, 52, 64),
             .TitleBarText = Color.FromArgb(236, 239, 244),
             .TitleBarBorder = Color.FromArgb(90, 100, 120),
             .UseDarkTitleBar = True
               }

            Case AppTheme.Dracula
                Return New Palette With {
             .FormBack = Color.FromArgb(40, 42, 54),
             .ControlBack = Color.FromArgb(68, 71, 90),
             .InputBack = Color.FromArgb(59, 62, 82),
             .Fore = Color.FromArgb(248, 248, 242),
             .MutedFore = Color.FromArgb(98, 114, 164),
             .Border = Color.FromArgb(68, 71, 90),
             .Accent = Color.FromArgb(255, 121, 198),
             .CheckGlyph = Color.FromArgb(26, 27, 38),
             .ButtonBack = Color.FromArgb(68, 71, 90),
             .ButtonHover = Color.FromArgb(98, 114, 164),
             .ButtonDown = Color.FromArgb(59, 62, 82),
             .TitleBarBack = Color.FromArgb(40, 42, 54),
             .TitleBarText = Color.FromArgb(248, 248, 242),
             .TitleBarBorder = Color.FromArgb(68, 71, 90),
             .UseDarkTitleBar = True
               }

            Case AppTheme.GruvboxDark
                Return New Palette With {
             .FormBack = Color.FromArgb(40, 40, 40),
             .ControlBack = Color.FromArgb(60, 56, 54),
             .InputBack = Color.FromArgb(80, 73, 69),
             .Fore = Color.FromArgb(235, 219, 178),
             .MutedFore = Color.FromArgb(168, 153, 132),
             .Border = Color.FromArgb(102, 92, 84),
             .Accent = Color.FromArgb(254, 128, 25),
             .CheckGlyph = Color.FromArgb(40, 40, 40),
             .ButtonBack = Color.FromArgb(80, 73, 69),
             .ButtonHover = Color.FromArgb(102, 92, 84),
             .ButtonDown = Color.FromArgb(60, 56, 54),
             .TitleBarBack = Color.FromArgb(40, 40, 40),
             .TitleBarText = Color.FromArgb(235, 219, 178),
             .TitleBarBorder = Color.FromArgb(102, 92, 84),
             .UseDarkTitleBar = True
               }

            Case AppTheme.Monokai
                Return New Palette With {
             .FormBack = Color.FromArgb(39, 40, 34),
             .ControlBack = Color.FromArgb(45, 46, 39),
             .InputBack = Color.FromArgb(59, 58, 50),
             .Fore = Color.FromArgb(248, 248, 242),
             .MutedFore = Color.FromArgb(117, 113, 94),
             .Border = Color.FromArgb(73, 72, 62),
             .Accent = Color.FromArgb(166, 226, 46),
             .CheckGlyph = Color.FromArgb(39, 40, 34),
             .ButtonBack = Color.FromArgb(45, 46, 39),
             .ButtonHover = Color.FromArgb(73, 72, 62),
             .ButtonDown = Color.FromArgb(35, 36, 30),
             .TitleBarBack = Color.FromArgb(39, 40, 34),
             .TitleBarText = Color.FromArgb(248, 248, 242),
             .TitleBarBorder = Color.FromArgb(73, 72, 62),
             .UseDarkTitleBar = True
               }

            Case AppTheme.CatppuccinMocha
                Return New Palette With {
             .FormBack = Color.FromArgb(30, 30, 46),
             .ControlBack = Color.FromArgb(49, 50, 68),
             .InputBack = Color.FromArgb(69, 71, 90),
             .Fore = Color.FromArgb(205, 214, 244),
             .MutedFore = Color.FromArgb(166, 173, 200),
             .Border = Color.FromArgb(88, 91, 112),
             .Accent = Color.FromArgb(148, 226, 213),
             .CheckGlyph = Color.FromArgb(30, 30, 46),
             .ButtonBack = Color.FromArgb(49, 50, 68),
             .ButtonHover = Color.FromArgb(69, 71, 90),
             .ButtonDown = Color.FromArgb(24, 24, 37),
             .TitleBarBack = Color.FromArgb(17, 17, 27),
             .TitleBarText = Color.FromArgb(205, 214, 244),
             .TitleBarBorder = Color.FromArgb(88, 91, 112),
             .UseDarkTitleBar = True
               }

            Case AppTheme.HighContrastBlack
                Return New Palette With {
            .FormBack = Color.Black,
            .ControlBack = Color.FromArgb(16, 16, 16),
            .InputBack = Color.Black,
            .Fore = Color.Yellow,
            .MutedFore = Color.White,
            .Border = Color.White,
            .Accent = Color.Cyan,
            .CheckGlyph = Color.Black,
            .ButtonBack = Color.Black,
            .ButtonHover = Color.FromArgb(32, 32, 32),
            .ButtonDown = Color.FromArgb(64, 64, 64),
            .TitleBarBack = Color.Black,
            .TitleBarText = Color.Yellow,
            .TitleBarBorder = Color.White,
            .UseDarkTitleBar = True
        }

            Case AppTheme.Windows11Light
                Return New Palette With {
             .FormBack = Color.FromArgb(243, 243, 243),
             .ControlBack = Color.FromArgb(249, 249, 249),
             .InputBack = Color.White,
             .Fore = Color.FromArgb(28, 28, 28),
             .MutedFore = Color.FromArgb(96, 96, 96),
             .Border = Color.FromArgb(210, 210, 210),
             .Accent = Color.FromArgb(0, 120, 212),
             .CheckGlyph = Color.White,
             .ButtonBack = Color.FromArgb(249, 249, 249),
             .ButtonHover = Color.FromArgb(236, 236, 236),
             .ButtonDown = Color.FromArgb(224, 224, 224),
             .TitleBarBack = Color.FromArgb(243, 243, 243),
             .TitleBarText = Color.FromArgb(28, 28, 28),
             .TitleBarBorder = Color.FromArgb(210, 210, 210),
             .UseDarkTitleBar = False
               }

            Case AppTheme.Windows11Dark
                Return New Palette With {
             .FormBack = Color.FromArgb(32, 32, 32),
             .ControlBack = Color.FromArgb(40, 40, 40),
             .InputBack = Color.FromArgb(48, 48, 48),
             .Fore = Color.FromArgb(245, 245, 245),
             .MutedFore = Color.FromArgb(170, 170, 170),
             .Border = Color.FromArgb(80, 80, 80),
             .Accent = Color.FromArgb(0, 120, 212),
             .CheckGlyph = Color.White,
             .ButtonBack = Color.FromArgb(40, 40, 40),
             .ButtonHover = Color.FromArgb(52, 52, 52),
             .ButtonDown = Color.FromArgb(32, 32, 32),
             .TitleBarBack = Color.FromArgb(32, 32, 32),
             .TitleBarText = Color.FromArgb(245, 245, 245),
             .TitleBarBorder = Color.FromArgb(80, 80, 80),
             .UseDarkTitleBar = True
               }

            Case Else
                Return GetPalette(AppTheme.DarkSteelBlue)
        End Select
    End Function

    ''' <summary>
    ''' Select Case True takes the first case that is true. LinkLabel must therefore stay above
    ''' Label, and CheckBox above ButtonBase, because each derives from the type below it. The
    ''' container types handled before the Select match no case.
    ''' </summary>
    Private Sub ApplyControlRecursive(c As Control, pal As Palette)
        If c Is Nothing Then Return
        ' State is fetched before any colour is written to c, so its flags reflect the colours c
        ' had before this module first touched it. Parents are themed before their children, so a
        ' child still inheriting the parent's new colour compares equal and is not counted as
        ' custom.
        Dim st = GetState(c)

        ' TabPage and SplitterPanel derive from Panel and take this branch. GroupBox does not, and
        ' gets FormBack in its own case.
        If TypeOf c Is Form OrElse TypeOf c Is Panel OrElse TypeOf c Is TabPage OrElse TypeOf c Is SplitContainer Then
            If Not st.HasCustomBackColor Then c.BackColor = pal.FormBack
            If Not st.HasCustomForeColor Then c.ForeColor = pal.Fore
        End If

        Select Case True
            Case TypeOf c Is LinkLabel
                Dim ll = DirectCast(c, LinkLabel)
                ' Link colours are set every time without checking the custom flags, so any link
                ' colour set elsewhere is replaced by Accent on each pass.
                If Not st.HasCustomForeColor Then ll.ForeColor = pal.Fore
                ll.LinkColor = pal.Accent
                ll.ActiveLinkColor = pal.Accent
                ll.VisitedLinkColor = pal.Accent

            Case TypeOf c Is Label
                If Not st.HasCustomForeColor Then c.ForeColor = pal.Fore
                ' Transparent lets the themed parent background show through the label.
                If Not st.HasCustomBackColor Then c.BackColor = Color.Transparent

            Case TypeOf c Is CheckBox
                Dim cb = DirectCast(c, CheckBox)
                ' CheckBox_Paint returns at once when Appearance is not Normal, which leaves the
                ' control's own flat drawing with these colours. For Normal it clears and redraws
                ' the whole surface.
                cb.UseVisualStyleBackColor = False
                cb.FlatStyle = FlatStyle.Flat
                cb.FlatAppearance.BorderColor = pal.Border
                cb.FlatAppearance.MouseOverBackColor = pal.ButtonHover
                cb.FlatAppearance.MouseDownBackColor = pal.ButtonDown
                cb.FlatAppearance.CheckedBackColor = pal.Accent   ' matte fill when checked
                If Not st.HasCustomForeColor Then cb.ForeColor = pal.Fore
                If Not st.HasCustomBackColor Then cb.BackColor = Color.Transparent

                WireCheckBoxPaint(cb)
                ' Invalidate makes the custom painter redraw with the new palette even when no
                ' property change caused a repaint.
                cb.Invalidate()

            Case TypeOf c Is ButtonBase
                ' Button and RadioButton reach this case. CheckBox never does, because its own
                ' case comes first.
                ApplyButtonTheme(DirectCast(c, ButtonBase), pal)

            Case TypeOf c Is TextBoxBase
                Dim tb = DirectCast(c, TextBoxBase)
                If Not st.HasCustomBackColor Then tb.BackColor = pal.InputBack
                If Not st.HasCustomForeColor Then tb.ForeColor = pal.Fore
                ' BorderStyle is forced on every text box, whatever the custom flags say.
                tb.BorderStyle = BorderStyle.FixedSingle

            Case TypeOf c Is ComboBox
                Dim cbo = DirectCast(c, ComboBox)
                If Not st.HasCustomBackColor Then cbo.BackColor = pal.InputBack
                If Not st.HasCustomForeColor Then cbo.ForeColor = pal.Fore

            Case TypeOf c Is ListBox
                Dim lb = DirectCast(c, ListBox)
                If Not st.HasCustomBackColor Then lb.BackColor = pal.InputBack
                If Not st.HasCustomForeColor Then lb.ForeColor = pal.Fore

            Case TypeOf c Is ListView
                Dim lv = DirectCast(c, ListView)
                If Not st.HasCustomBackColor Then lv.BackColor = pal.InputBack
                If Not st.HasCustomForeColor Then lv.ForeColor = pal.Fore

            Case TypeOf c Is TreeView
                Dim tv = DirectCast(c, TreeView)
                If Not st.HasCustomBackColor Then tv.BackColor = pal.InputBack
                If Not st.HasCustomForeColor Then tv.ForeColor = pal.Fore
                ' LineColor follows the palette every time, without checking the custom flags.
                tv.LineColor = pal.Border

            Case TypeOf c Is DataGridView
                ApplyDgvTheme(DirectCast(c, DataGridView), pal)

            Case TypeOf c Is GroupBox
                Dim gb = DirectCast(c, GroupBox)
                If Not st.HasCustomBackColor Then gb.BackColor = pal.FormBack
                ' A custom fore colour survives only when its luma differs from the back colour by
                ' at least 90. Example: Black (luma 0) on DarkSteelBlue FormBack (26,30,36), luma
                ' about 29.6, differs by only 29.6, so Gainsboro (luma 220) replaces it. A
                ' non-custom colour with enough contrast is kept as it is.
                Dim pFore As Color = If(HasGoodContrast(gb.ForeColor, gb.BackColor), gb.ForeColor, pal.Fore)
                If (Not st.HasCustomForeColor) OrElse Not HasGoodContrast(gb.ForeColor, gb.BackColor) Then
                    gb.ForeColor = pFore
                End If
                WireGroupBoxPaint(gb)
                gb.Invalidate()

            ' MenuStrip and StatusStrip derive from ToolStrip, so the DirectCast holds for all
            ' three.
            Case TypeOf c Is MenuStrip OrElse TypeOf c Is ToolStrip OrElse TypeOf c Is StatusStrip
                ApplyToolStripTheme(DirectCast(c, ToolStrip), pal)

        End Select

        ' Panel1 and Panel2 are SplitterPanels, so the container branch themes them as panels.
        If TypeOf c Is SplitContainer Then
            Dim sc = DirectCast(c, SplitContainer)
            ApplyControlRecursive(sc.Panel1, pal)
            ApplyControlRecursive(sc.Panel2, pal)
        End If

        ' Every descendant is visited on each call. Repeated calls reassign colours but add no
        ' handlers, because each wiring routine checks its flag first.
        For Each child As Control In c.Controls
            ApplyControlRecursive(child, pal)
        Next
    End Sub
    ' Keep button borders visible and give distinct hover/pressed backgrounds
    Private Sub ApplyButtonTheme(btn As ButtonBase, pal As Palette)
        ' BorderSize 1 in the Border colour keeps the outline visible where ButtonBack is close to
        ' the background behind the button.
        Dim st = GetState(btn)
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderSize = 1
        btn.FlatAppearance.BorderColor = pal.Border
        If Not st.HasCustomBackColor Then btn.BackColor = pal.ButtonBack
        If Not st.HasCustomForeColor Then btn.ForeColor = pal.Fore
        ' This ignores HasCustomBackColor, so a radio button's back colour is always Transparent
        ' after theming.
        If TypeOf btn Is CheckBox OrElse TypeOf btn Is RadioButton Then
            btn.BackColor = Color.Transparent
        End If
        WireButtonHover(btn)
    End Sub

    ''' <summary>
    ''' Without the ButtonWired flag, each ApplyTheme pass would attach another set of handlers, and
    ''' each mouse event would run them once per pass.
    ''' </summary>
    Private Sub WireButtonHover(btn As ButtonBase)
        With GetState(btn)
            If Not .ButtonWired Then
                .ButtonWired = True
                AddHandler btn.MouseEnter, AddressOf Button_MouseEnter
                AddHandler btn.MouseLeave, AddressOf Button_MouseLeave
                AddHandler btn.MouseDown, AddressOf Button_MouseDown
                AddHandler btn.MouseUp, AddressOf Button_MouseUp
                AddHandler btn.EnabledChanged, AddressOf Button_EnabledChanged
            End If
        End With
    End Sub

    ''' <summary>
    ''' Each handler rebuilds the palette from _current, so it uses the theme in force when the
    ''' event fires. Disabled buttons, and buttons with a custom back colour, are left unchanged.
    ''' </summary>
    Private Sub Button_MouseEnter(sender As Object, e As EventArgs)
        Dim b = TryCast(sender, ButtonBase)
        If b IsNot Nothing AndAlso b.Enabled Then
            Dim pal = GetPalette(_current)
            If Not GetState(b).HasCustomBackColor Then b.BackColor = pal.ButtonHover
        End If
    End Sub

    Private Sub Button_MouseLeave(sender As Object, e As EventArgs)
        Dim b = TryCast(sender, ButtonBase)
        If b IsNot Nothing AndAlso b.Enabled Then
            Dim pal = GetPalette(_current)
            If Not GetState(b).HasCustomBackColor Then b.BackColor = pal.ButtonBack
        End If
    End Sub

    Private Sub Button_MouseDown(sender As Object, e As MouseEventArgs)
        Dim b = TryCast(sender, ButtonBase)
        If b IsNot Nothing AndAlso b.Enabled Then
            Dim pal = GetPalette(_current)
            If Not GetState(b).HasCustomBackColor Then b.BackColor = pal.ButtonDown
        End If
    End Sub

    ''' <summary>
    ''' Goes back to the hover colour, not ButtonBack, because the pointer is normally still over
    ''' the button on release. MouseLeave restores ButtonBack afterwards.
    ''' </summary>
    Private Sub Button_MouseUp(sender As Object, e As MouseEventArgs)
        Dim b = TryCast(sender, ButtonBase)
        If b IsNot Nothing AndAlso b.Enabled Then
            Dim pal = GetPalette(_current)
            If Not GetState(b).HasCustomBackColor Then b.BackColor = pal.ButtonHover
        End If
    End Sub

    ''' <summary>
    ''' Runs for both states. Disabled buttons get ControlBack and MutedFore, enabled ones get
    ''' ButtonBack and Fore, and custom colours are left alone either way.
    ''' </summary>
    Private Sub Button_EnabledChanged(sender As Object, e As EventArgs)
        Dim b = TryCast(sender, ButtonBase)
        If b Is Nothing Then Return
        Dim pal = GetPalette(_current)
        With GetState(b)
            If b.Enabled Then
                If Not .HasCustomBackColor Then b.BackColor = pal.ButtonBack
                If Not .HasCustomForeColor Then b.ForeColor = pal.Fore
            Else
                If Not .HasCustomBackColor Then b.BackColor = pal.ControlBack
                If Not .HasCustomForeColor Then b.ForeColor = pal.MutedFore
            End If
        End With
    End Sub


    ''' <summary>
    ''' Only the grid's own ForeColor checks the custom flag; background, grid lines and all three
    ''' default cell styles are overwritten on each pass. EnableHeadersVisualStyles must be False,
    ''' or the header style colours are replaced by the visual style.
    ''' </summary>
    Private Sub ApplyDgvTheme(dgv As DataGridView, pal As Palette)
        Dim st = GetState(dgv)
        dgv.EnableHeadersVisualStyles = False
        dgv.BackgroundColor = pal.FormBack
        dgv.GridColor = pal.Border
        dgv.ColumnHeadersDefaultCellStyle.BackColor = pal.ControlBack
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = pal.Fore
        dgv.ColumnHeadersDefaultCellStyle.SelectionBackColor = pal.ControlBack
        dgv.ColumnHeadersDefaultCellStyle.SelectionForeColor = pal.Fore
        dgv.DefaultCellStyle.BackColor = pal.InputBack
        dgv.DefaultCellStyle.ForeColor = pal.Fore
        dgv.DefaultCellStyle.SelectionBackColor = pal.Accent
        ' Selected cell text is White in every theme, drawn on the Accent selection colour.
        dgv.DefaultCellStyle.SelectionForeColor = Color.White
        dgv.RowHeadersDefaultCellStyle.BackColor = pal.ControlBack
        dgv.RowHeadersDefaultCellStyle.ForeColor = pal.Fore
        dgv.RowHeadersDefaultCellStyle.SelectionBackColor = pal.ControlBack
        dgv.RowHeadersDefaultCellStyle.SelectionForeColor = pal.Fore
        If Not st.HasCustomForeColor Then dgv.ForeColor = pal.Fore
    End Sub

    ''' <summary>
    ''' A new renderer is built on every pass because ThemedColorTable copies the palette when it is
    ''' constructed. BackColor and ForeColor are set without checking the custom flags.
    ''' </summary>
    Private Sub ApplyToolStripTheme(ts As ToolStrip, pal As Palette)
        ts.Renderer = New ToolStripProfessionalRenderer(New ThemedColorTable(pal))
        ts.BackColor = pal.ControlBack
        ts.ForeColor = pal.Fore
    End Sub

    ''' <summary>
    ''' The lambda captures frm and rereads _current when the handle is created. A form whose handle
    ''' appears after a later SetTheme therefore gets the newer title bar.
    ''' </summary>
    Private Sub WireFormHandleForTitleBar(frm As Form)
        With GetState(frm)
            If Not .FormHandleWired Then
                .FormHandleWired = True
                AddHandler frm.HandleCreated,
                    Sub()
                        ApplyTitleBar(frm, GetPalette(_current))
                    End Sub
            End If
        End With
    End Sub


    ''' <summary>
    ''' The handle check matters because reading frm.Handle would otherwise create the window early.
    ''' WireFormHandleForTitleBar covers forms skipped here.
    ''' </summary>
    Private Sub ApplyTitleBar(frm As Form, pal As Palette)
        If frm Is Nothing Then Return
        If Not frm.IsHandleCreated Then Exit Sub

        ' The empty Catch swallows every exception from these calls, such as dwmapi.dll being
        ' absent, and the window keeps its default frame.
        Try
            ' Keep the immersive dark/light mode behind the scenes
            Dim dark As Integer = If(pal.UseDarkTitleBar, 1, 0)
            DwmSetWindowAttribute(frm.Handle, 20, dark, 4)
            DwmSetWindowAttribute(frm.Handle, 19, dark, 4)

            ' Use exact theme colors for the title bar accessories
            Dim caption As Integer = ColorTranslator.ToWin32(pal.TitleBarBack)
            Dim text As Integer = ColorTranslator.ToWin32(pal.TitleBarText)
            Dim border As Integer = ColorTranslator.ToWin32(pal.TitleBarBorder)

            DwmSetWindowAttribute(frm.Handle, DWMWA_BORDER_COLOR, border, 4)
            DwmSetWindowAttribute(frm.Handle, DWMWA_CAPTION_COLOR, caption, 4)
            DwmSetWindowAttribute(frm.Handle, DWMWA_TEXT_COLOR, text, 4)

            ' Only the two Windows11 themes ask for the Mica backdrop and rounded corners. Every
            ' other theme sends None for the backdrop and sends no corner preference.
            If _current = AppTheme.Windows11Light OrElse _current = AppTheme.Windows11Dark Then
                Dim backdrop As Integer = DwmSystemBackdropType.Mica
                DwmSetWindowAttribute(frm.Handle, DWMWA_SYSTEMBACKDROP_TYPE, backdrop, 4)
                Dim pref As Integer = DwmWindowCornerPreference.RoundCorner
                DwmSetWindowAttribute(frm.Handle, DWMWA_WINDOW_CORNER_PREFERENCE, pref, 4)
            Else
                Dim backdrop As Integer = DwmSystemBackdropType.None
                DwmSetWindowAttribute(frm.Handle, DWMWA_SYSTEMBACKDROP_TYPE, backdrop, 4)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The flag keeps one Paint handler per group box, however many times the box is themed.
    ''' </summary>
    Private Sub WireGroupBoxPaint(gb As GroupBox)
        With GetState(gb)
            If Not .GroupBoxWired Then
                .GroupBoxWired = True
                AddHandler gb.Paint, AddressOf GroupBox_Paint
            End If
        End With
    End Sub

    ''' <summary>
    ''' Clears the whole client area and draws its own frame and caption. A Transparent or empty
    ''' back colour is replaced by the parent's colour, or FormBack when there is no parent, so the
    ''' cleared area and the caption gap match what lies behind.
    ''' </summary>
    Private Sub GroupBox_Paint(sender As Object, e As PaintEventArgs)

        Dim gb = DirectCast(sender, GroupBox)
        Dim pal = GetPalette(_current)
        Dim bg As Color = If(gb.BackColor.IsEmpty OrElse gb.BackColor = Color.Transparent,
                             If(gb.Parent IsNot Nothing, gb.Parent.BackColor, pal.FormBack),
                             gb.BackColor)

        Dim fg As Color = If(HasGoodContrast(gb.ForeColor, bg), gb.ForeColor, pal.Fore)
        e.Graphics.Clear(bg)

        Dim flags As TextFormatFlags = TextFormatFlags.NoPadding
        Dim text As String = gb.Text
        ' An empty caption is measured as a single space. txtSize.Height, and with it yLine, the
        ' height of the top border, is then still one line of the font, and the gap in the top
        ' line is one space wide.
        Dim txtSize As Size = TextRenderer.MeasureText(e.Graphics, If(String.IsNullOrEmpty(text), " ", text), gb.Font, New Size(Int32.MaxValue, Int32.MaxValue), flags)

        Dim leftPad As Integer = 8
        Dim top As Integer = 0
        Dim yLine As Integer = txtSize.Height \ 2

        ' The gap runs from 2 pixels left of the text to 2 past it. Example: text 60 wide gives X
        ' 6 and Right 70, so the top line is drawn from 0 to 4 and again from 72 to the right
        ' edge.
        Dim textRect As New Rectangle(leftPad - 2, top, txtSize.Width + 4, txtSize.Height)
        Using b As New SolidBrush(bg)
            e.Graphics.FillRectangle(b, textRect)
        End Using

        TextRenderer.DrawText(e.Graphics, text, gb.Font, New Point(leftPad, top), fg, flags)

        Using p As New Pen(pal.Border, 1.0F)
            ' Subtracting one keeps the right and bottom lines inside the client area, because a
            ' 1-pixel line at Width or Height would fall outside it.
            Dim w As Integer = gb.ClientRectangle.Width - 1
            Dim h As Integer = gb.ClientRectangle.Height - 1

            ' top (left of title)
            e.Graphics.DrawLine(p, 0, yLine, leftPad - 4, yLine)

            ' top (right of title)
            e.Graphics.DrawLine(p, textRect.Right + 2, yLine, w, yLine)

            ' left/right/bottom
            e.Graphics.DrawLine(p, 0, yLine, 0, h)
            e.Graphics.DrawLine(p, w, yLine, w, h)
            e.Graphics.DrawLine(p, 0, h, w, h)
        End Using
    End Sub

    ''' <summary>
    ''' Compares brightness only, ignoring hue and alpha. The threshold of 90 is on the 0 to 255
    ''' luma scale that Luma returns.
    ''' </summary>
    Private Function HasGoodContrast(fore As Color, back As Color) As Boolean
        Dim lf As Double = Luma(fore)
        Dim lb As Double = Luma(back)
        Return Math.Abs(lf - lb) >= 90
    End Function

    ''' <summary>
    ''' Uses Rec. 709 weights, which sum to 1, on raw 0 to 255 channels with no gamma correction.
    ''' White gives 255 and black gives 0.
    ''' </summary>
    Private Function Luma(c As Color) As Double
        Return 0.2126 * c.R + 0.7152 * c.G + 0.0722 * c.B
    End Function


    ''' <summary>
    ''' The lambdas capture cb and repaint when the box is toggled or enabled or disabled, because
    ''' the drawn box, tick and text colours depend on both states.
    ''' </summary>
    Private Sub WireCheckBoxPaint(cb As CheckBox)
        With GetState(cb)
            If Not .CheckBoxWired Then
                .CheckBoxWired = True
                AddHandler cb.Paint, AddressOf CheckBox_Paint
                AddHandler cb.CheckedChanged, Sub() cb.Invalidate()   ' repaint on state toggle
                AddHandler cb.EnabledChanged, Sub() cb.Invalidate()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Draws only Appearance.Normal. It repaints the whole surface (box, tick, text and focus cue)
    ''' using colours from the current theme.
    ''' </summary>
    Private Sub CheckBox_Paint(sender As Object, e As PaintEventArgs)
        Dim cb = TryCast(sender, CheckBox)
        If cb Is Nothing OrElse cb.Appearance <> Appearance.Normal Then Exit Sub

        Dim pal = GetPalette(_current)

        Dim back As Color = If(cb.BackColor.IsEmpty OrElse cb.BackColor = Color.Transparent,
                       If(cb.Parent IsNot Nothing, cb.Parent.BackColor, pal.FormBack),
                       cb.BackColor)
        e.Graphics.Clear(back)

        ' The box side is Height minus 4, clamped to 14 through 18. A 23-pixel-high control gives
        ' 19, clamped to 18; a 17-pixel one gives 13, raised to 14. The box is centred vertically,
        ' so height 23 with side 18 gives top 2.
        Dim boxSize As Integer = Math.Min(18, Math.Max(14, cb.Height - 4))
        Dim box As New Rectangle(2, (cb.Height - boxSize) \ 2, boxSize, boxSize)

        Dim borderCol As Color = If(cb.Enabled, pal.Border, pal.MutedFore)
        Dim fillCol As Color = If(cb.Checked, pal.Accent, back)
        Dim glyphCol As Color = pal.CheckGlyph

        ' Special cases
        If _current = AppTheme.DarkSteelBlue Then
            If cb.Checked Then
                ' Inverted: white fill, black checkmark
                fillCol = Color.White
                borderCol = Color.White
                glyphCol = Color.Black
            Else
                ' Dark blue box, white border and checkmark
                fillCol = Color.FromArgb(22, 26, 32)
                borderCol = Color.White
                glyphCol = Color.White
            End If
        End If

        Using fill As New SolidBrush(fillCol)
            e.Graphics.FillRectangle(fill, box)
        End Using

        Using pen As New Pen(borderCol, 1.6F)
            e.Graphics.DrawRectangle(pen, box)
        End Using

        If cb.Checked Then
            Using tickPen As New Pen(glyphCol, 2.8F)
                e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                ' Tick points are placed relative to the box. For an 18-pixel box at (2,2) they
                ' are (5,11), (10,16) and (18,5).
                Dim p1 As New Point(box.Left + 3, box.Top + box.Height \ 2)
                Dim p2 As New Point(box.Left + box.Width \ 2 - 1, box.Bottom - 4)
                Dim p3 As New Point(box.Right - 2, box.Top + 3)
                e.Graphics.DrawLines(tickPen, {p1, p2, p3})
                ' Smoothing is set back so the Graphics returns to its default mode for the
                ' drawing that follows.
                e.Graphics.SmoothingMode = SmoothingMode.Default
            End Using
        End If

        ' Disabled text uses MutedFore even when the fore colour is custom. The text area starts 8
        ' pixels right of the box, and its width stays at least 0 for very narrow controls.
        Dim textCol As Color = If(cb.Enabled, cb.ForeColor, pal.MutedFore)
        Dim textRect As New Rectangle(box.Right + 8, 0, Math.Max(0, cb.ClientRectangle.Width - box.Right - 8), cb.ClientRectangle.Height)
        TextRenderer.DrawText(e.Graphics, cb.Text, cb.Font, textRect, textCol, TextFormatFlags.Left Or TextFormatFlags.VerticalCenter)

        If cb.Focused Then
            Dim focusRect = textRect
            ' Shrinks the rectangle by 2 on each side and 4 at top and bottom. The focus cue is
            ' skipped when the control is too small to leave a positive rectangle.
            focusRect.Inflate(-2, -4)
            If focusRect.Width > 0 AndAlso focusRect.Height > 0 Then
                ControlPaint.DrawFocusRectangle(e.Graphics, focusRect, textCol, back)
            End If
        End If
    End Sub

    Private NotInheritable Class ControlState
        Public ReadOnly HasCustomForeColor As Boolean
        Public ReadOnly HasCustomBackColor As Boolean
        ''' <summary>
        ''' The matching Wire routines set these four flags once and never clear them, which limits
        ''' each control to one set of handlers.
        ''' </summary>
        Public ButtonWired As Boolean
        Public FormHandleWired As Boolean
        Public GroupBoxWired As Boolean
        Public CheckBoxWired As Boolean

        ''' <summary>
        ''' Both flags are read only once, the first time a control is seen, and never recomputed.
        ''' After theming, a control holds non-system palette colors that would look custom on a
        ''' second read, so recomputing would freeze every control on its first theme. Named
        ''' non-system colors such as Color.White also count as custom. A color equal to the
        ''' parent's is inherited from it, as after the parent was themed, and does not count.
        ''' </summary>
        Public Sub New(c As Control)
            ' A top-level form has no parent, so only its own colour is tested. A form left at its
            ' default system back colour is not counted as custom.
            HasCustomForeColor = IsLikelyUserColor(c.ForeColor) AndAlso (c.Parent Is Nothing OrElse c.ForeColor <> c.Parent.ForeColor)
            HasCustomBackColor = IsLikelyUserColor(c.BackColor) AndAlso (c.Parent Is Nothing OrElse c.BackColor <> c.Parent.BackColor)
        End Sub
    End Class

    ''' <summary>
    ''' Gives the palette to ToolStripProfessionalRenderer. All three gradient stops return
    ''' ControlBack, so strips are filled flat, and both separator tones return Border.
    ''' </summary>
    Private NotInheritable Class ThemedColorTable
        Inherits ProfessionalColorTable
        Private ReadOnly _pal As Palette
        Public Sub New(pal As Palette)
            _pal = pal
            UseSystemColors = False
        End Sub

        Public Overrides ReadOnly Property ToolStripGradientBegin As Color
            Get
                Return _pal.ControlBack
            End Get
        End Property

        Public Overrides ReadOnly Property ToolStripGradientMiddle As Color
            Get
                Return _pal.ControlBack
            End Get
        End Property

        Public Overrides ReadOnly Property ToolStripGradientEnd As Color
            Get
                Return _pal.ControlBack
            End Get
        End Property

        ''' <summary>
        ''' Highlighted menu items use ButtonHover with a Border outline, the same colours a hovered
        ''' button gets in that theme.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                Return _pal.ButtonHover
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemBorder As Color
            Get
                Return _pal.Border
            End Get
        End Property

        Public Overrides ReadOnly Property SeparatorDark As Color
            Get
                Return _pal.Border
            End Get
        End Property

        Public Overrides ReadOnly Property SeparatorLight As Color
            Get
                Return _pal.Border
            End Get
        End Property
    End Class

End Module
