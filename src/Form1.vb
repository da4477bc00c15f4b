' Runs a full-screen, distraction-free text editor with two colour schemes: an amber writer mode
' and a green editor mode, in which new text turns red and a spell-check bar appears. Form1_Load
' reads settings, builds every control in code, starts the timers and opens the last file or a
' built-in guide. Editor events only set dirty flags (_wordCountDirty, _lineColDirty,
' _spellCheckDirty, _colorWordDirty). Timers poll those flags and do the slower work later, so
' typing stays cheap. The flags _settingEditorColor and suppressModified mark selection, colour
' and text changes made by the code itself so they are not taken for user edits. File, find,
' print, overlay and multi-monitor code share currentFilePath, isModified and settings.
Imports System.Text
Imports System.IO
Imports System.Drawing.Printing
Imports DocumentFormat.OpenXml.Packaging
Public Class Form1

    ' ── Version ───────────────────────────────────────────────────────────────
    Private Const AppVersion As String = "1.0"

    ' ── Writer Mode (amber) Colour palette ───────────────────────────────────
    Private ReadOnly ClrBackground As Color = Color.FromArgb(10, 7, 0)
    ''' <summary>
    ''' Main writer-mode text colour. It is also the fill of the bottom bar and the scrollbar track,
    ''' so the labels on that bar are drawn in ClrDark to stay readable.
    ''' </summary>
    Private ReadOnly ClrAmber As Color = Color.FromArgb(255, 176, 0)
    Private ReadOnly ClrAmberDim As Color = Color.FromArgb(140, 90, 0)
    Private ReadOnly ClrAmberFaint As Color = Color.FromArgb(55, 35, 0)
    Private ReadOnly ClrStatusBg As Color = Color.FromArgb(20, 13, 0)
    Private ReadOnly ClrBarLine As Color = Color.FromArgb(60, 38, 0)
    Private ReadOnly ClrDark As Color = Color.FromArgb(18, 9, 0)
    ' ── Editor Mode (green) Colour palette ──────────────────────────────────
    Private ReadOnly ClrEditorBg As Color = Color.FromArgb(0, 10, 4)
    Private ReadOnly ClrEditorGreen As Color = Color.FromArgb(0, 210, 90)
    Private ReadOnly ClrEditorGreenDim As Color = Color.FromArgb(0, 130, 55)
    Private ReadOnly ClrEditorGreenFaint As Color = Color.FromArgb(0, 50, 20)
    Private ReadOnly ClrEditorStatusBg As Color = Color.FromArgb(0, 14, 5)
    Private ReadOnly ClrEditorBarLine As Color = Color.FromArgb(0, 55, 22)
    Private ReadOnly ClrEditorDark As Color = Color.FromArgb(0, 12, 5)
    ''' <summary>
    ''' Colour of inserted or changed text in editor mode. FindChangeMarks finds revision marks by
    ''' comparing ARGB values with exactly this colour, so text in any other shade is not kept as a
    ''' mark when the scheme changes.
    ''' </summary>
    Private ReadOnly ClrEditorChange As Color = Color.FromArgb(220, 55, 55)
    ''' <summary>
    ''' Used only as a background colour, so spell highlights never replace the red foreground of
    ''' revision marks. ExitEditorMode resets every background to ClrBackground.
    ''' </summary>
    Private ReadOnly ClrEditorSpellErr As Color = Color.FromArgb(70, 0, 0)

    ' ── UI controls ──────────────────────────────────────────────────────────
    Private txtEditor As AmberRichTextBox
    Private pnlTop As Panel
    Private pnlRuler As Panel
    Private pnlScroll As Panel
    Private pnlBottom As Panel
    Private pnlBottomArea As Panel
    Private pnlFind As Panel
    Private pnlSpell As Panel
    Private lblSpellWord As Label
    Private lblSpellCount As Label
    ''' <summary>
    ''' Holds three suggestion buttons created in BuildSpellPanel. UpdateSpellPanel fills and shows
    ''' as many as the checker returns suggestions for.
    ''' </summary>
    Private _spellSugBtns() As Button
    Private btnSpellIgnore As Button
    Private btnSpellNext As Button
    Private lblFilename As Label
    Private lblModified As Label
    Private lblAppTitle As Label
    Private lblLastSaved As Label
    Private lblWords As Label
    Private lblLineCol As Label
    Private lblPages As Label
    Private lblSession As Label
    Private lblTime As Label
    Private lblHints As Label
    Private lblZoom As Label
    Private lblAutoSave As Label
    Private txtFind As TextBox
    Private txtReplace As TextBox
    Private lblFindStatus As Label
    Private tmrClock As Timer
    Private tmrAutoSave As Timer
    Private tmrWordCount As Timer
    Private tmrLineCol As Timer
    Private overlayPanel As Panel

    ' ── State ────────────────────────────────────────────────────────────────
    Private currentFilePath As String = ""
    Private isModified As Boolean = False
    ''' <summary>
    ''' Index where the last match started, or -1 to search from the top. Editor_TextChanged resets
    ''' it, so the next search after an edit starts again at 0.
    ''' </summary>
    Private lastFindIndex As Integer = -1
    ''' <summary>
    ''' While True, Editor_TextChanged does not set the modified flag. It is raised around text
    ''' loads and bulk colour changes made by the code.
    ''' </summary>
    Private suppressModified As Boolean = False
    ''' <summary>
    ''' Left inset in pixels of the editor's formatting rectangle, written by SetEditorRect.
    ''' DrawRuler and LineCol_Tick read it so ruler ticks and the cursor marker line up with the
    ''' text.
    ''' </summary>
    Private editorMargin As Integer = 80
    ''' <summary>
    ''' Nonzero only while the taskbar is hidden. ShowTaskbar uses it and then clears it, so the
    ''' taskbar is restored at most once.
    ''' </summary>
    Private taskbarHandle As IntPtr = IntPtr.Zero
    Private sessionStart As DateTime = DateTime.Now
    ''' <summary>
    ''' Drag state for the custom scrollbar. The start position and start line let each MouseMove
    ''' compute an absolute target instead of adding up small steps.
    ''' </summary>
    Private scrollDragActive As Boolean = False
    Private scrollDragStartY As Integer = 0
    Private scrollDragStartLine As Integer = 0
    ' Cursor column (updated in LineCol_Tick, read by DrawRuler)
    Private cursorCol As Integer = 0
    ''' <summary>
    ''' Loaded first in Form1_Load. BuildUI, SetupTimers and GetTargetTextWidth all read it, and
    ''' ToggleSettings replaces the whole object.
    ''' </summary>
    Private settings As AppSettings
    ''' <summary>
    ''' Editor font size in points. Zoom changes it in steps of 2 within 10 to 36 and saves it back
    ''' into settings each time.
    ''' </summary>
    Private editorFontSize As Single = 16
    ' Word count dirty flag — avoids rescanning on every timer tick while idle
    Private _wordCountRunning As Boolean = False   ' true while a count is in progress
    Private _wordCountDirty As Boolean = True   ' true when text changed but count not yet posted
    Private _lineColDirty As Boolean = True   ' true when selection changed but Ln/Col not yet posted
    ' DrawRuler caches
    Private _rulerLastFont As Font = Nothing
    Private _rulerCharW As Single = 0
    ' Editor mode state
    Private _editorMode As Boolean = False
    ''' <summary>
    ''' Re-entrancy guard, True while the code itself moves the selection or sets colours.
    ''' TextChanged, SelectionChanged and ColorWord_Tick check it so the code does not react to its
    ''' own colour changes.
    ''' </summary>
    Private _settingEditorColor As Boolean = False
    ' Mode transition panel (brief visual flash on F12)
    Private _modeTransitionPanel As Panel = Nothing
    Private _pendingModeEnter As Boolean = False   ' target state during transition (True=Editor, False=Writer)
    ''' <summary>
    ''' Set by TryClose after it has asked the user, so Form1_FormClosing does not ask again.
    ''' </summary>
    Private _closingConfirmed As Boolean = False
    ' Multi-monitor blackout
    Private _clockForm As ClockForm = Nothing
    Private _blackoutForms As New List(Of Form)
    ''' <summary>
    ''' Index into Screen.AllScreens of the screen that holds the editor. ToggleMainMonitor advances
    ''' it cyclically.
    ''' </summary>
    Private _mainScreenIdx As Integer = 0
    ' Spell check
    Private tmrSpellCheck As Timer
    Private tmrColorWord As Timer
    Private _spellCheckMgr As SpellCheckManager = Nothing
    Private _spellCheckDirty As Boolean = False
    ''' <summary>
    ''' Character offsets into the text as it was at the last check. Later edits shift them until
    ''' SpellCheck_Tick rebuilds the list.
    ''' </summary>
    Private _spellingErrors As New List(Of SpellingErrorRecord)
    ''' <summary>
    ''' Index of the error shown in the spell bar, or -1 when none is selected yet.
    ''' </summary>
    Private _spellCurrentIdx As Integer = -1
    ''' <summary>
    ''' Words skipped for this run, compared without regard to case. SpellCheck_Tick drops any error
    ''' whose word is in this set.
    ''' </summary>
    Private _spellIgnoreList As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private _colorWordDirty As Boolean = False
    ''' <summary>
    ''' Caret position captured when the text changed. ColorWord_Tick colours the
    ''' whitespace-delimited word around it.
    ''' </summary>
    Private _colorWordPos As Integer = 0

    ' ── Startup ──────────────────────────────────────────────────────────────
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Settings must load before BuildUI and SetupTimers, because the editor font, the page
        ' width and the autosave interval are all read from them.
        settings = AppSettings.Load()
        editorFontSize = settings.FontSize
        BuildUI()
        SetupTimers()
        UpdateStatusBar()
        UpdateAutoSaveLabel()
        ' The taskbar is hidden before InitMultiMonitor, which may move the form to the bounds of
        ' another screen.
        HideTaskbar()
        InitMultiMonitor()
        ' The last file is reopened only if it still exists. Otherwise the guide is shown with no
        ' file path, so saving it asks for a name.
        If settings.LastFilePath <> "" AndAlso File.Exists(settings.LastFilePath) Then
            LoadFromPath(settings.LastFilePath)
        Else
            LoadGettingStartedGuide()
        End If
        txtEditor.Focus()
    End Sub

    ' ── UI Build ─────────────────────────────────────────────────────────────
    Private Sub BuildUI()

        ' BuildUI creates every control by hand. The dock layout depends on the order in which
        ' controls join their parents, so the order of the Controls.Add and SendToBack calls below
        ' is part of the layout.
        Me.Text = "BraveRen"
        Me.BackColor = ClrBackground
        Me.ForeColor = ClrAmber
        Me.WindowState = FormWindowState.Maximized
        Me.FormBorderStyle = FormBorderStyle.None
        Me.KeyPreview = True

        ' ── Top bar ──────────────────────────────────────────────────────────
        pnlTop = MakePanel(DockStyle.Top, 30)
        AddHandler pnlTop.Paint, AddressOf DrawBarBorderBottom

        ' Left: filename + modified flag
        lblFilename = MakeLabel(pnlTop, "[ UNTITLED ]", 10, 0, 600, 30, ClrAmber, 11)
        lblFilename.TextAlign = ContentAlignment.MiddleLeft

        lblModified = MakeLabel(pnlTop, "", 620, 0, 160, 30, ClrAmberDim, 11)
        lblModified.TextAlign = ContentAlignment.MiddleLeft

        ' Right: app title pinned to very right edge (updated on Resize)
        lblLastSaved = MakeLabel(pnlTop, "Last save: --:--", 785, 0, 190, 30, ClrAmberDim, 10)
        lblLastSaved.TextAlign = ContentAlignment.MiddleLeft

        lblAppTitle = New Label()
        lblAppTitle.Text = $"BraveRen v{AppVersion}"
        lblAppTitle.ForeColor = ClrAmberDim
        lblAppTitle.BackColor = Color.Transparent
        lblAppTitle.Font = New Font("Courier New", 11)
        lblAppTitle.Size = New Size(180, 30)
        lblAppTitle.TextAlign = ContentAlignment.MiddleRight
        pnlTop.Controls.Add(lblAppTitle)

        lblAutoSave = MakeLabel(pnlTop, "AUTO: OFF", 0, 0, 96, 30, ClrAmberDim, 10)
        lblAutoSave.TextAlign = ContentAlignment.MiddleRight

        ' Keep all labels right-aligned relative to panel width
        AddHandler pnlTop.Resize, Sub(s, ev)
                                      ' Example: with a panel 1920 wide, the title sits at x 1732,
                                      ' the last-save label at 1532 and the autosave label at
                                      ' 1422, each left of the one before it.
                                      lblAppTitle.Location = New Point(pnlTop.Width - 188, 0)
                                      lblLastSaved.Location = New Point(pnlTop.Width - 388, 0)
                                      lblAutoSave.Location = New Point(pnlTop.Width - 498, 0)
                                  End Sub

        ' ── Writer-mode ruler (inserted above editor margin) ────────────────
        ' Created here so it is added to Controls before the editor.
        pnlRuler = New Panel()
        pnlRuler.Dock = DockStyle.Top
        pnlRuler.Height = 22
        pnlRuler.BackColor = ClrStatusBg
        AddHandler pnlRuler.Paint, AddressOf DrawRuler
        Me.Controls.Add(pnlRuler)

        ' ── Bottom area (status bar + optional find bar) ─────────────────────
        pnlBottomArea = New Panel()
        pnlBottomArea.Dock = DockStyle.Bottom
        pnlBottomArea.Height = 30
        pnlBottomArea.BackColor = Color.Transparent
        Me.Controls.Add(pnlBottomArea)

        ' ── Bottom bar (inside bottom area) ─────────────────────────────────
        pnlBottom = New Panel()
        pnlBottom.Dock = DockStyle.Bottom
        pnlBottom.Height = 30
        pnlBottom.BackColor = ClrAmber
        AddHandler pnlBottom.Paint, AddressOf DrawBottomBarBorder
        pnlBottomArea.Controls.Add(pnlBottom)

        ' ── Bottom bar controls — positioned from right edge so spacing stays even ──
        ' Right group: session time, system clock
        lblWords = MakeLabel(pnlBottom, "Words: 0", 10, 0, 190, 30, ClrDark, 11)
        lblWords.TextAlign = ContentAlignment.MiddleLeft

        lblPages = MakeLabel(pnlBottom, "Pg 1", 205, 0, 80, 30, ClrDark, 11)
        lblPages.TextAlign = ContentAlignment.MiddleLeft

        lblLineCol = MakeLabel(pnlBottom, "Ln 1  Col 1", 290, 0, 180, 30, ClrDark, 11)
        lblLineCol.TextAlign = ContentAlignment.MiddleLeft

        lblZoom = MakeLabel(pnlBottom, $"{CInt(editorFontSize)}pt", 475, 0, 55, 30, ClrDark, 10)
        lblZoom.TextAlign = ContentAlignment.MiddleLeft

        ' Width starts at 0. LayoutBottomBar sets the real width once pnlBottom knows its size.
        lblHints = MakeLabel(pnlBottom, "F1 Help  F10 Settings  Ctrl+S Save  Ctrl+Shift+S Save As  Ctrl+O Open  Ctrl+N New  Ctrl+P Print  Ctrl+=/- Zoom  Ctrl+Q Quit", 0, 0, 0, 30, Color.FromArgb(90, 45, 0), 9)
        lblHints.TextAlign = ContentAlignment.MiddleCenter

        lblSession = MakeLabel(pnlBottom, "0:00:00", 0, 0, 90, 30, ClrDark, 11)
        lblSession.TextAlign = ContentAlignment.MiddleRight

        lblTime = MakeLabel(pnlBottom, "", 0, 0, 130, 30, ClrDark, 11)
        lblTime.TextAlign = ContentAlignment.MiddleRight

        ' Reposition right-aligned group whenever pnlBottom is resized
        AddHandler pnlBottom.Resize, Sub(s, ev) LayoutBottomBar()

        ' ── Find bar ─────────────────────────────────────────────────────────
        pnlFind = MakePanel(DockStyle.Top, 36)
        pnlFind.Visible = False
        AddHandler pnlFind.Paint, AddressOf DrawBarBorderTop

        MakeLabel(pnlFind, "FIND:", 10, 7, 55, 22, ClrAmberDim, 11)

        txtFind = New TextBox()
        txtFind.BackColor = Color.FromArgb(25, 16, 0)
        txtFind.ForeColor = ClrAmber
        txtFind.BorderStyle = BorderStyle.FixedSingle
        txtFind.Font = New Font("Courier New", 11)
        txtFind.Location = New Point(70, 7)
        txtFind.Size = New Size(220, 22)
        pnlFind.Controls.Add(txtFind)

        lblFindStatus = MakeLabel(pnlFind, "", 295, 7, 130, 22, ClrAmber, 10)

        MakeLabel(pnlFind, "REPLACE:", 432, 7, 80, 22, ClrAmberDim, 11)

        txtReplace = New TextBox()
        txtReplace.BackColor = Color.FromArgb(25, 16, 0)
        txtReplace.ForeColor = ClrAmber
        txtReplace.BorderStyle = BorderStyle.FixedSingle
        txtReplace.Font = New Font("Courier New", 11)
        txtReplace.Location = New Point(517, 7)
        txtReplace.Size = New Size(220, 22)
        pnlFind.Controls.Add(txtReplace)

        MakeLabel(pnlFind, "  Enter find  F3 next  Esc close  Ctrl+H replace  Ctrl+Shift+H all", 742, 7, 1200, 22, ClrAmberFaint, 9)

        AddHandler txtFind.KeyDown, AddressOf FindBar_KeyDown
        AddHandler txtReplace.KeyDown, AddressOf FindBar_KeyDown

        ' ── Editor — fills all remaining space ───────────────────────────────
        txtEditor = New AmberRichTextBox()
        txtEditor.Dock = DockStyle.Fill
        txtEditor.BackColor = ClrBackground
        txtEditor.ForeColor = ClrAmber
        txtEditor.Font = New Font("Courier New", editorFontSize, FontStyle.Regular)
        txtEditor.BorderStyle = BorderStyle.None
        txtEditor.ScrollBars = RichTextBoxScrollBars.None
        txtEditor.WordWrap = True
        ' AcceptsTab keeps Tab from moving focus out of the editor. Editor_KeyDown then suppresses
        ' a plain Tab, so it does nothing.
        txtEditor.AcceptsTab = True
        ' Keeps a find match visibly selected while focus is still in the find box.
        txtEditor.HideSelection = False

        AddHandler txtEditor.TextChanged, AddressOf Editor_TextChanged
        AddHandler txtEditor.SelectionChanged, AddressOf Editor_SelectionChanged
        AddHandler txtEditor.KeyDown, AddressOf Editor_KeyDown
        AddHandler txtEditor.ScrollChanged, AddressOf Editor_ScrollChanged
        ' The form sees keys before the editor only because KeyPreview is set above. This is how
        ' the shortcuts work while the user is typing.
        AddHandler Me.KeyDown, AddressOf Form_KeyDown

        ' ── Custom scrollbar (docked right, child of form not editor) ─────────
        pnlScroll = New Panel()
        pnlScroll.Dock = DockStyle.Right
        pnlScroll.Width = 14
        pnlScroll.BackColor = ClrAmber          ' background visible around the small thumb
        AddHandler pnlScroll.Paint, AddressOf PaintScrollBar
        AddHandler pnlScroll.MouseDown, AddressOf ScrollBar_MouseDown
        AddHandler pnlScroll.MouseMove, AddressOf ScrollBar_MouseMove
        AddHandler pnlScroll.MouseUp, AddressOf ScrollBar_MouseUp

        ' ── Spell check bar (inserted above pnlBottom inside pnlBottomArea) ──
        ' Built after pnlBottom exists. Added to pnlBottomArea so it stacks
        ' between the top edge of the area and pnlBottom (dock order below).
        BuildSpellPanel()

        ' ── Add controls in correct Z-order (Fill FIRST, Left/Right/Top SECOND, Bottom LAST) ──
        Me.Controls.Add(txtEditor)
        Me.Controls.Add(pnlScroll)
        ' Both panels are already children; sending them to the back docks them first, above the
        ' editor. Windows does this when an existing child is added again, Mono does not.
        pnlRuler.SendToBack()
        pnlTop.SendToBack()
        ' pnlFind and pnlSpell dock Top inside pnlBottomArea, above pnlBottom. Bars outside the
        ' area's current height are simply not visible.
        pnlBottomArea.Controls.Add(pnlFind)
        pnlBottomArea.Controls.Add(pnlSpell)
        ' pnlBottom is already a child of pnlBottomArea

        ' Layout right-aligned bottom bar controls now that pnlBottom has its real width
        LayoutBottomBar()

        ' Apply writer-mode margins via EM_SETRECT (text stays full-width, centred)
        ApplyEditorMargins()

    End Sub

    ' ── Editor margins (ruler is a sibling panel in Writer Mode, not inside the editor) ──
    Private Sub ApplyEditorMargins()
        ' Indents are cleared so the side margins come only from the formatting rectangle set by
        ' SetEditorRect, not from paragraph formatting.
        txtEditor.SelectionIndent = 0
        txtEditor.SelectionRightIndent = 0
        SetEditorRect()
    End Sub

    ' ── EM_SETRECT: constrain writing area, keep ruler + status bar visible ─────
    Private Sub SetEditorRect()
        If txtEditor Is Nothing Then Exit Sub
        ' Example: an editor 1906 wide with the standard 900 width gives lm = (1906 - 900) \ 2 =
        ' 503, so text runs from 503 to 1403. An editor 800 wide would give -50, and Math.Max
        ' raises that to 60.
        Dim targetW As Integer = GetTargetTextWidth()
        ' lm is offset from the current left edge of the editor (pnlScroll=14 is a separate panel
        ' so txtEditor.Width already excludes it).
        Dim lm As Integer = Math.Max(60, (txtEditor.Width - targetW) \ 2)
        editorMargin = lm
        Dim rc As New RECT()
        rc.Left = lm
        ' A 40-pixel gap above the text and 20 below it, inside the editor's client area.
        rc.Top = 40
        rc.Right = txtEditor.Width - lm
        rc.Bottom = txtEditor.Height - 20
        NativeMethods.SendMessage(txtEditor.Handle, NativeMethods.EM_SETRECT, 0, rc)
        txtEditor.Invalidate()
        ' Redraw ruler ticks to match new margin
        If pnlRuler IsNot Nothing Then pnlRuler.Invalidate()
    End Sub

    Private Function GetTargetTextWidth() As Integer
        ' The null-conditional and If fallback treat missing settings as "standard". Any
        ' unrecognised value also gets 900.
        Select Case If(settings?.PageWidth, "standard")
            Case "narrow" : Return 650
            Case "wide" : Return 1100
            ' For "full", the centring formula gives (W - (W - 120)) \ 2 = 60 pixels on each side,
            ' the same as the minimum margin.
            Case "full" : Return txtEditor.Width - 120
            Case Else : Return 900
        End Select
    End Function

    ' ── Timers ───────────────────────────────────────────────────────────────
    Private Sub SetupTimers()
        ' These are Windows Forms timers, so every Tick handler below runs on the UI thread and
        ' may touch controls directly.
        tmrClock = New Timer() With {.Interval = 1000}
        AddHandler tmrClock.Tick, AddressOf Clock_Tick
        tmrClock.Start()

        ' The interval is set even when autosave is off, because a timer interval must be
        ' positive. GetAutoSaveInterval clamps it to at least one minute.
        tmrAutoSave = New Timer() With {.Interval = GetAutoSaveInterval()}
        AddHandler tmrAutoSave.Tick, AddressOf AutoSave_Tick
        If settings.AutoSaveMinutes > 0 Then tmrAutoSave.Start()

        tmrWordCount = New Timer() With {.Interval = 800}
        AddHandler tmrWordCount.Tick, AddressOf WordCount_Tick
        tmrWordCount.Start()   ' always running; only acts when _wordCountDirty is True

        ' Ln/Col is polled every 100 ms, but LineCol_Tick does work only when _lineColDirty is
        ' set.
        tmrLineCol = New Timer() With {.Interval = 100}
        AddHandler tmrLineCol.Tick, AddressOf LineCol_Tick
        tmrLineCol.Start()

        ' A short 60 ms poll so the word just typed turns red almost at once, without colouring
        ' from inside TextChanged.
        tmrColorWord = New Timer() With {.Interval = 60}
        AddHandler tmrColorWord.Tick, AddressOf ColorWord_Tick
        tmrColorWord.Start()
    End Sub

    Private Function GetAutoSaveInterval() As Integer
        ' Example: 5 minutes gives 300000 ms. A setting of 0 gives 60000, but SetupTimers does not
        ' start the timer in that case.
        Return Math.Max(1, settings.AutoSaveMinutes) * 60000
    End Function

    ' ── Control factory helpers ───────────────────────────────────────────────
    Private Function MakePanel(dock As DockStyle, height As Integer) As Panel
        ' Every panel made here joins the form's own Controls, with the writer-mode status
        ' background.
        Dim p As New Panel()
        p.Dock = dock
        p.Height = height
        p.BackColor = ClrStatusBg
        Me.Controls.Add(p)
        Return p
    End Function

    Private Function MakeLabel(parent As Control, text As String, x As Integer, y As Integer, w As Integer, h As Integer, textColor As Color, fontSize As Single) As Label
        ' All labels use Courier New with a transparent background, so the parent panel's colour
        ' shows through after a scheme change.
        Dim lbl As New Label()
        lbl.Text = text
        lbl.ForeColor = textColor
        lbl.BackColor = Color.Transparent
        lbl.Font = New Font("Courier New", fontSize)
        lbl.Location = New Point(x, y)
        lbl.Size = New Size(w, h)
        parent.Controls.Add(lbl)
        Return lbl
    End Function

    ''' <summary>Positions the right-aligned cluster of bottom-bar labels from the right edge
    ''' of pnlBottom so that gaps between them remain consistent regardless of window width.
    ''' lblSession and lblTime are right-aligned widgets; lblHints fills the centre gap.</summary>
    Private Sub LayoutBottomBar()
        ' Guards against being called before pnlBottom exists.
        If pnlBottom Is Nothing Then Exit Sub
        Dim W As Integer = pnlBottom.Width

        ' Right-aligned cluster: lblSession (W-230, 90 wide), lblTime (W-135, 130 wide)
        lblTime.Location = New Point(W - 135, 0)                            ' ends 5px before W
        lblSession.Location = New Point(W - 230, 0)                         ' ends at W-140, gap 5

        ' lblHints: starts right after lblZoom (535), ends 10px before lblSession
        Dim hintsW As Integer = W - 535 - 240  ' 240 = 5+90+5+130+10gap
        If hintsW < 10 Then hintsW = 10
        lblHints.Location = New Point(535, 0)
        lblHints.Width = hintsW
    End Sub

    ' ── Color scheme helpers ──────────────────────────────────────────────────
    Private ReadOnly Property CurBg As Color
        Get
            ' These properties are read at paint time. Flipping _editorMode and invalidating a
            ' panel is enough to redraw it in the other scheme.
            Return If(_editorMode, ClrEditorBg, ClrBackground)
        End Get
    End Property
    Private ReadOnly Property CurFg As Color
        Get
            Return If(_editorMode, ClrEditorGreen, ClrAmber)
        End Get
    End Property
    Private ReadOnly Property CurFgDim As Color
        Get
            Return If(_editorMode, ClrEditorGreenDim, ClrAmberDim)
        End Get
    End Property
    Private ReadOnly Property CurFgFaint As Color
        Get
            Return If(_editorMode, ClrEditorGreenFaint, ClrAmberFaint)
        End Get
    End Property
    Private ReadOnly Property CurStatusBg As Color
        Get
            Return If(_editorMode, ClrEditorStatusBg, ClrStatusBg)
        End Get
    End Property
    Private ReadOnly Property CurBarLine As Color
        Get
            Return If(_editorMode, ClrEditorBarLine, ClrBarLine)
        End Get
    End Property
    Private ReadOnly Property CurDark As Color
        Get
            Return If(_editorMode, ClrEditorDark, ClrDark)
        End Get
    End Property

    ' ── Custom border painters ───────────────────────────────────────────────
    Private Sub DrawBarBorderBottom(sender As Object, e As PaintEventArgs)
        ' Paint handler shared by panels that need a one-pixel line at their bottom edge, drawn in
        ' the current bar-line colour.
        Dim p As Panel = DirectCast(sender, Panel)
        Using pen As New Pen(CurBarLine)
            e.Graphics.DrawLine(pen, 0, p.Height - 1, p.Width, p.Height - 1)
        End Using
    End Sub

    Private Sub DrawBarBorderTop(sender As Object, e As PaintEventArgs)
        Dim p As Panel = DirectCast(sender, Panel)
        Using pen As New Pen(CurBarLine)
            e.Graphics.DrawLine(pen, 0, 0, p.Width, 0)
        End Using
    End Sub

    ''' <summary>
    ''' The bottom bar is filled with the foreground colour, so its top line uses the dark colour to
    ''' stay visible.
    ''' </summary>
    Private Sub DrawBottomBarBorder(sender As Object, e As PaintEventArgs)
        Dim p As Panel = DirectCast(sender, Panel)
        Using pen As New Pen(CurDark)
            e.Graphics.DrawLine(pen, 0, 0, p.Width, 0)
        End Using
    End Sub

    ' ── Writer-mode ruler bar ────────────────────────────────────────────────
    Private Sub DrawRuler(sender As Object, e As PaintEventArgs)
        ' Draws column ticks that line up with the editor text. This works because pnlRuler and
        ' txtEditor both start at the form's left edge and editorMargin is the text's x offset.
        If txtEditor Is Nothing Then Exit Sub
        Dim rp As Panel = DirectCast(sender, Panel)
        Dim g As Graphics = e.Graphics
        Dim h As Integer = rp.Height  ' 22
        ' Use cached char width — measured once per font change
        Dim charW As Single
        If _rulerLastFont IsNot txtEditor.Font Then
            ' Measuring ten characters and dividing by ten keeps the rounding error per character
            ' to a tenth of a pixel. Courier New is monospaced, so one width fits every column.
            Dim mSize = TextRenderer.MeasureText(g, "MMMMMMMMMM", txtEditor.Font,
                            New Size(Integer.MaxValue, Integer.MaxValue),
                            TextFormatFlags.NoPadding)
            _rulerCharW = mSize.Width / 10.0F
            _rulerLastFont = txtEditor.Font
        End If
        charW = _rulerCharW
        Dim lm As Integer = editorMargin
        Dim rm As Integer = rp.Width - editorMargin

        Using fn As New Font("Courier New", 7.5F),
              penDim As New Pen(CurFgDim),
              penFaint As New Pen(CurFgFaint)

            ' Baseline line along the bottom of the ruler
            g.DrawLine(penDim, lm, h - 1, rm, h - 1)

            ' Left bracket at margin start
            TextRenderer.DrawText(g, "[", fn, New Point(lm - 1, h - 14), CurFg)
            ' Right bracket before right margin
            TextRenderer.DrawText(g, "]", fn, New Point(rm - 5, h - 14), CurFg)

            ' Tick marks with column numbers every 10 columns
            Dim col As Integer = 0
            ' Steps one character cell at a time from the left margin to just past the right one.
            ' col counts cells from 0, so with charW 9.6 the column-10 tick is at lm + 96.
            For xf As Single = lm To rm + charW * 0.5F Step charW
                ' Tall tick with a number every 10 columns, medium tick every 5, short faint tick
                ' otherwise. Column 0 gets only the tall tick, with no number.
                If col Mod 10 = 0 Then
                    g.DrawLine(penDim, CInt(xf), h - 11, CInt(xf), h - 1)
                    If col > 0 Then
                        Dim lbl As String = col.ToString()
                        Dim lSize = TextRenderer.MeasureText(g, lbl, fn,
                                        New Size(100, 20),
                                        TextFormatFlags.NoPadding)
                        TextRenderer.DrawText(g, lbl, fn,
                            New Point(CInt(xf) - lSize.Width \ 2, 1), CurFgDim)
                    End If
                ElseIf col Mod 5 = 0 Then
                    g.DrawLine(penDim, CInt(xf), h - 7, CInt(xf), h - 1)
                ElseIf col > 0 Then
                    g.DrawLine(penFaint, CInt(xf), h - 3, CInt(xf), h - 1)
                End If
                col += 1
            Next
        End Using

        ' Cursor column
        Dim cx As Integer = lm + CInt((cursorCol - 1) * charW)
        If cx >= lm AndAlso cx <= rm Then
            Using penCur As New Pen(CurFg, 2.0F)
                g.DrawLine(penCur, cx, 0, cx, h - 1)
            End Using
        End If

        ' Outer border lines
        Using penBar As New Pen(CurBarLine)
            g.DrawLine(penBar, 0, 0, rp.Width, 0)
            g.DrawLine(penBar, 0, h - 1, rp.Width, h - 1)
        End Using
    End Sub

    ' ── Custom scrollbar helpers ─────────────────────────────────────────────
    ' Returns the thumb rectangle in pnlScroll coordinates (pnlScroll is a child of Me)
    Private Function GetScrollThumb() As Rectangle
        ' Falls back to a default thumb if painting happens before the editor or the scroll panel
        ' exists.
        If txtEditor Is Nothing OrElse pnlScroll Is Nothing Then
            Return New Rectangle(1, 0, 12, 30)
        End If
        Dim firstLine As Integer = NativeMethods.SendMsg(txtEditor.Handle, NativeMethods.EM_GETFIRSTVISIBLELINE, 0, 0)
        Dim totalLines As Integer = Math.Max(1, NativeMethods.SendMsg(txtEditor.Handle, NativeMethods.EM_GETLINECOUNT, 0, 0))
        ' Visible lines are estimated from the font height, not from the formatting rectangle.
        ' ScrollBar_MouseMove uses the same estimate so drag and paint agree.
        Dim visibleLines As Integer = Math.Max(1, txtEditor.ClientSize.Height \ txtEditor.Font.Height)
        Dim trackH As Integer = pnlScroll.Height
        ' When everything fits, the thumb fills the whole track, and track clicks just send page
        ' messages that change nothing.
        If totalLines <= visibleLines Then
            Return New Rectangle(1, 0, 12, trackH)   '12 = pnlScroll.Width(14) - 2
        End If
        Dim maxFirst As Integer = totalLines - visibleLines
        Dim thumbH As Integer = Math.Max(18, CInt(trackH * visibleLines / totalLines))
        Dim usable As Integer = trackH - thumbH
        ' The product is computed in Double so large line counts cannot overflow Integer before
        ' the division.
        Dim thumbY As Integer = CInt(CDbl(usable) * firstLine / maxFirst)
        Return New Rectangle(1, Math.Max(0, Math.Min(trackH - thumbH, thumbY)), 12, thumbH)
    End Function
    Private Sub PaintScrollBar(sender As Object, e As PaintEventArgs)
        Using br As New SolidBrush(CurDark)
            e.Graphics.FillRectangle(br, GetScrollThumb())
        End Using
    End Sub
    Private Sub Editor_ScrollChanged(sender As Object, e As EventArgs)
        If pnlScroll IsNot Nothing Then pnlScroll.Invalidate()
        ' In editor mode, scrolling marks the spell check dirty because SpellCheck_Tick repaints
        ' highlights only for the lines in view.
        If _editorMode Then _spellCheckDirty = True
    End Sub
    Private Sub ScrollBar_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> System.Windows.Forms.MouseButtons.Left Then Exit Sub
        Dim thumb = GetScrollThumb()
        ' A press on the thumb starts a drag. A press above or below it pages up or down, the same
        ' as a standard scrollbar track.
        If e.Y >= thumb.Top AndAlso e.Y <= thumb.Bottom Then
            ' Clicked on thumb — start drag
            scrollDragActive = True
            scrollDragStartY = e.Y
            scrollDragStartLine = NativeMethods.SendMsg(txtEditor.Handle, NativeMethods.EM_GETFIRSTVISIBLELINE, 0, 0)
        Else
            ' Clicked on track — page jump
            Dim msg As Integer = If(e.Y < thumb.Top, NativeMethods.SB_PAGEUP, NativeMethods.SB_PAGEDOWN)
            NativeMethods.SendMsg(txtEditor.Handle, NativeMethods.WM_VSCROLL, msg, 0)
            pnlScroll.Invalidate()
        End If
        ' Focus goes back to the editor so typing continues after using the scrollbar.
        txtEditor.Focus()
    End Sub
    Private Sub ScrollBar_MouseMove(sender As Object, e As MouseEventArgs)
        If Not scrollDragActive Then Exit Sub
        Dim totalLines As Integer = Math.Max(1, NativeMethods.SendMsg(txtEditor.Handle, NativeMethods.EM_GETLINECOUNT, 0, 0))
        Dim visibleLines As Integer = Math.Max(1, txtEditor.ClientSize.Height \ txtEditor.Font.Height)
        Dim trackH As Integer = pnlScroll.Height
        ' Repeats the geometry of GetScrollThumb so the mouse offset maps to lines on the same
        ' scale the thumb is drawn on.
        Dim thumbH As Integer = Math.Max(18, CInt(trackH * visibleLines / totalLines))
        Dim usable As Integer = trackH - thumbH
        If usable <= 0 Then Exit Sub
        Dim maxFirst As Long = totalLines - visibleLines
        ' Example: maxFirst 360 and usable 810 with a 90-pixel drag gives 360 * 90 \ 810 = 40
        ' lines. Long arithmetic keeps the product from overflowing.
        Dim deltaLines As Long = maxFirst * (e.Y - scrollDragStartY) \ usable
        Dim targetLine As Long = Math.Max(0, Math.Min(maxFirst, scrollDragStartLine + deltaLines))
        Dim curFirst As Integer = NativeMethods.SendMsg(txtEditor.Handle, NativeMethods.EM_GETFIRSTVISIBLELINE, 0, 0)
        ' EM_LINESCROLL scrolls by a relative amount, so the difference between the target line
        ' and the current first line is passed.
        NativeMethods.SendMsg(txtEditor.Handle, NativeMethods.EM_LINESCROLL, 0, CInt(targetLine - curFirst))
        pnlScroll.Invalidate()
    End Sub
    Private Sub ScrollBar_MouseUp(sender As Object, e As MouseEventArgs)
        scrollDragActive = False
    End Sub

    ' ── Editor events ─────────────────────────────────────────────────────────
    Private Sub Editor_TextChanged(sender As Object, e As EventArgs)
        ' Any edit clears the find position and marks the word count stale. Colouring and spell
        ' checking are left to their timers.
        If Not suppressModified Then SetModified(True)
        lastFindIndex = -1
        _wordCountDirty = True   ' word count is now stale; recompute on next tick
        If _editorMode AndAlso Not _settingEditorColor Then
            _spellCheckDirty = True
            ' At TextChanged the caret sits just after the inserted text, so this position falls
            ' inside or at the end of the word just typed.
            _colorWordPos = txtEditor.SelectionStart
            _colorWordDirty = True
        End If
    End Sub

    Private Sub Editor_SelectionChanged(sender As Object, e As EventArgs)
        _lineColDirty = True        ' Ln/Col need updating; tmrLineCol will post it soon
        If pnlScroll IsNot Nothing Then pnlScroll.Invalidate()
        ' Reset typing colour to the change colour when no text is selected
        If _editorMode AndAlso Not _settingEditorColor AndAlso txtEditor.SelectionLength = 0 Then
            _settingEditorColor = True
            txtEditor.SelectionColor = ClrEditorChange
            _settingEditorColor = False
        End If
    End Sub

    Private Sub Editor_KeyDown(sender As Object, e As KeyEventArgs)
        ' Force insertion colour to red on every keystroke before RichTextBox inserts the char
        If _editorMode AndAlso Not _settingEditorColor Then
            _settingEditorColor = True
            txtEditor.SelectionColor = ClrEditorChange
            _settingEditorColor = False
        End If
        ' Suppress Tab inserting a tab character
        If e.KeyCode = Keys.Tab AndAlso Not e.Control AndAlso Not e.Shift Then
            e.SuppressKeyPress = True : Exit Sub
        End If
        ' Plain Home and End jump to the start and end of the whole document, not of the line.
        ' Combinations with Ctrl or Shift keep the default behaviour.
        If e.KeyCode = Keys.Home AndAlso Not e.Control AndAlso Not e.Shift Then
            e.Handled = True
            txtEditor.SelectionStart = 0 : txtEditor.SelectionLength = 0
            txtEditor.ScrollToCaret() : Exit Sub
        End If
        If e.KeyCode = Keys.End AndAlso Not e.Control AndAlso Not e.Shift Then
            e.Handled = True
            txtEditor.SelectionStart = txtEditor.TextLength : txtEditor.SelectionLength = 0
            txtEditor.ScrollToCaret() : Exit Sub
        End If
        ' ToggleEditorMode ignores a second call while its transition panel exists, so reaching it
        ' from both this handler and Form_KeyDown cannot toggle twice.
        If e.KeyCode = Keys.F12 Then e.Handled = True : ToggleEditorMode()
    End Sub

    ' ── Clock ────────────────────────────────────────────────────────────────
    Private Sub Clock_Tick(sender As Object, e As EventArgs)
        ' Uses a 12-hour clock with AM/PM. The session time below counts from sessionStart, which
        ' is set when the form is created.
        lblTime.Text = DateTime.Now.ToString("hh:mm:ss tt")
        Dim session As TimeSpan = DateTime.Now - sessionStart
        ' Hours come from TotalHours, so they keep growing past a day. For example, 26 h 5 m 3 s
        ' shows as "26:05:03".
        lblSession.Text = $"{CInt(Math.Floor(session.TotalHours))}:{session.Minutes:D2}:{session.Seconds:D2}"
    End Sub

    ''' <summary>Word/page count debounce.
    ''' Normal path (≤ 1,000,000 chars): counts exactly on a background task and posts the
    '''   result back to the UI thread, so the editor stays responsive.
    ''' Huge path (> 1,000,000 chars): estimates by dividing char count by average word length ~5.5.
    '''   Shows "~" prefix so the user knows the number is approximate.</summary>
    Private Sub WordCount_Tick(sender As Object, e As EventArgs)
        ' The running flag keeps at most one count in progress. Edits made during a count set the
        ' dirty flag again and are picked up on a later tick.
        If Not _wordCountDirty OrElse _wordCountRunning Then Exit Sub
        _wordCountDirty = False
        _wordCountRunning = True

        Dim charLen As Integer = txtEditor.TextLength
        Const HugeThreshold As Integer = 1000000   ' 1M characters

        If charLen > HugeThreshold Then
            ' Approximation: average English word ≈ 5.5 chars.
            Dim estWords As Integer = CInt(charLen / 5.5)
            lblWords.Text = $"~{FormatWordCount(estWords)}"
            lblPages.Text = $"~Pg {FormatPageCount(Math.Max(1, CInt(Math.Ceiling(estWords / 250.0))))}"
            _wordCountRunning = False
        Else
            ' Normal-size doc: exact count off the UI thread so the editor stays responsive.
            Dim textSnap As String = txtEditor.Text
            Task.Run(
                Sub()
                    Dim wc As Integer = CountWords(textSnap)
                    Me.BeginInvoke(New Action(
                        Sub()
                            lblWords.Text = $"Words: {wc:N0}"
                            ' Pages round up at 250 words each, with a minimum of 1. For example,
                            ' 251 words shows Pg 2 and an empty document shows Pg 1.
                            lblPages.Text = $"Pg {Math.Max(1, CInt(Math.Ceiling(wc / 250.0)))}"
                            _wordCountRunning = False
                        End Sub))
                End Sub)
        End If
    End Sub
    Private Shared Function FormatWordCount(n As Integer) As String
        ' 1,500,000 gives "1.5M words". Thousands are cut off by integer division, so 12,999 gives
        ' "12k words".
        If n >= 1000000 Then Return $"{n / 1000000.0:F1}M words"
        If n >= 1000 Then Return $"{n \ 1000}k words"
        Return $"{n} words"
    End Function
    Private Shared Function FormatPageCount(n As Integer) As String
        If n >= 1000000 Then Return $"{n / 1000000.0:F1}M"
        If n >= 1000 Then Return $"{n \ 1000}k"
        Return $"{n}"
    End Function

    ''' <summary>
    ''' The line number is 1-based from the caret's character index. The column is the caret's
    ''' offset from the start of its line, plus one.
    ''' </summary>
    Private Sub LineCol_Tick(sender As Object, e As EventArgs)
        If _lineColDirty Then
            _lineColDirty = False
            Dim selPos As Integer = txtEditor.SelectionStart
            Dim lineNumber As Integer = txtEditor.GetLineFromCharIndex(selPos) + 1
            Dim firstCharIndex As Integer = txtEditor.GetFirstCharIndexOfCurrentLine()
            Dim columnNumber As Integer = selPos - firstCharIndex + 1
            ' Update cursorCol for ruler; repaint only when column actually moved
            Dim ptPos As Point = txtEditor.GetPositionFromCharIndex(selPos)
            ' The ruler column comes from the caret's pixel x, not its character offset. With x =
            ' editorMargin + 96 and width 9.6, it is 11. Before the ruler has measured a width,
            ' the text column is used instead.
            Dim rulerCol As Integer = If(_rulerCharW > 0, CInt((ptPos.X - editorMargin) / _rulerCharW) + 1, columnNumber)
            Dim ruleChanged As Boolean = (rulerCol <> cursorCol)
            cursorCol = rulerCol
            lblLineCol.Text = $"Ln {lineNumber}  Col {columnNumber}"
            If ruleChanged Then pnlRuler?.Invalidate()
        End If
    End Sub

    Private Sub AutoSave_Tick(sender As Object, e As EventArgs)
        ' Saves only a named, modified document, so autosave never opens a dialog.
        If isModified AndAlso currentFilePath <> "" Then SaveToPath(currentFilePath)
    End Sub

    ''' <summary>
    ''' Does no counting itself. The next WordCount_Tick recounts because the flag is set.
    ''' </summary>
    Private Sub UpdateStatusBar()
        ' _wordCountDirty is checked by WordCount_Tick on the next tick.
        ' Set it here so every event that calls UpdateStatusBar (open, new, save)
        ' forces a recount on the very next tick.
        _wordCountDirty = True
    End Sub

    ''' <summary>
    ''' Counts each change from whitespace to non-whitespace. For example, "  a bc\td " gives 3, and
    ''' an empty or all-space string gives 0.
    ''' </summary>
    Private Function CountWords(text As String) As Integer
        Dim count As Integer = 0
        Dim wasSpace As Boolean = True
        For Each c As Char In text
            If Char.IsWhiteSpace(c) Then
                wasSpace = True
            Else
                If wasSpace Then count += 1
                wasSpace = False
            End If
        Next
        Return count
    End Function

    Private Sub SetModified(value As Boolean)
        ' The modified label is the only visible sign of unsaved changes. ConfirmDiscard,
        ' AutoSave_Tick and both close paths read isModified.
        isModified = value
        lblModified.Text = If(value, "[modified]", "")
    End Sub

    Private Sub UpdateFilenameLabel()
        Dim n As String = If(currentFilePath = "", "[ UNTITLED ]", $"[ {Path.GetFileName(currentFilePath)} ]")
        ' The editor-mode tag is appended here, so every caller that refreshes the name keeps it
        ' while editor mode is on.
        lblFilename.Text = If(_editorMode, n & "  [ EDITOR ]", n)
    End Sub

    Private Sub UpdateAutoSaveLabel()
        If lblAutoSave Is Nothing Then Exit Sub
        ' Guards against being called before BuildUI has created the label.
        lblAutoSave.Text = If(settings.AutoSaveMinutes > 0, $"AUTO: {settings.AutoSaveMinutes}m", "AUTO: OFF")
    End Sub

    ' ── Form KeyDown ─────────────────────────────────────────────────────────
    Private Sub Form_KeyDown(sender As Object, e As KeyEventArgs)
        ' Select Case True runs the first case that holds, so the Shift checks are what separate
        ' Save from Save As and replace-one from replace-all.
        Select Case True
            Case e.Control AndAlso e.KeyCode = Keys.S AndAlso Not e.Shift
                e.Handled = True : DoSave()

            Case e.Control AndAlso e.KeyCode = Keys.S AndAlso e.Shift
                e.Handled = True : DoSaveAs()

            Case e.Control AndAlso e.KeyCode = Keys.O
                e.Handled = True : DoOpen()

            Case e.Control AndAlso e.KeyCode = Keys.N
                e.Handled = True : DoNew()

            Case e.Control AndAlso e.KeyCode = Keys.F
                ' Find and replace shortcuts are consumed but do nothing in writer mode.
                e.Handled = True : If _editorMode Then ToggleFind()

            Case e.Control AndAlso e.KeyCode = Keys.H AndAlso Not e.Shift
                ' In a single-line If, every statement after Then belongs to it, so both ShowFind
                ' and DoReplaceOne run only in editor mode. SuppressKeyPress also keeps the key
                ' from reaching the editor.
                e.SuppressKeyPress = True : If _editorMode Then ShowFind() : DoReplaceOne()

            Case e.Control AndAlso e.KeyCode = Keys.H AndAlso e.Shift
                e.SuppressKeyPress = True : If _editorMode Then ShowFind() : DoReplaceAll()

            Case e.Control AndAlso e.KeyCode = Keys.P
                e.Handled = True : DoPrint()

            Case e.KeyCode = Keys.F9
                e.Handled = True : DoPrint()

            Case e.Control AndAlso e.KeyCode = Keys.Q
                e.Handled = True : TryClose()

            Case e.KeyCode = Keys.F1
                e.Handled = True : ShowHelp()

            Case e.KeyCode = Keys.F10
                e.Handled = True : ToggleSettings()

            Case e.KeyCode = Keys.F3
                e.Handled = True : If _editorMode Then DoFindNext()

            Case e.KeyCode = Keys.F7
                e.Handled = True : GoToNextSpellError()

            Case e.KeyCode = Keys.F11
                e.Handled = True : ToggleMainMonitor()

            Case e.KeyCode = Keys.F12
                e.Handled = True : ToggleEditorMode()

            Case e.Control AndAlso (e.KeyCode = Keys.Oemplus OrElse e.KeyCode = Keys.Add)
                e.Handled = True : ZoomIn()

            Case e.Control AndAlso (e.KeyCode = Keys.OemMinus OrElse e.KeyCode = Keys.Subtract)
                e.Handled = True : ZoomOut()

            Case e.Control AndAlso e.KeyCode = Keys.D0
                e.Handled = True : ZoomReset()

            Case e.KeyCode = Keys.Escape
                ' Esc closes the help overlay first if one is open, and otherwise the find bar. It
                ' never does both at once.
                e.Handled = True
                If overlayPanel IsNot Nothing Then
                    HideOverlay()
                ElseIf pnlFind.Visible Then
                    HideFind()
                End If

        End Select
    End Sub

    ' ── Zoom ─────────────────────────────────────────────────────────────────
    Private Sub ZoomIn()
        ' Steps by 2 points. From the default 16 that reaches 36 after ten presses, and ZoomOut
        ' stops at 10.
        If editorFontSize < 36 Then editorFontSize += 2 : ApplyZoom()
    End Sub

    Private Sub ZoomOut()
        If editorFontSize > 10 Then editorFontSize -= 2 : ApplyZoom()
    End Sub

    Private Sub ZoomReset()
        editorFontSize = 16
        ApplyZoom()
    End Sub

    Private Sub ApplyZoom()
        ' A new Font object is created each time, which makes DrawRuler measure the character
        ' width again on its next paint.
        txtEditor.Font = New Font("Courier New", editorFontSize, FontStyle.Regular)
        lblZoom.Text = $"{CInt(editorFontSize)}pt"
        settings.FontSize = editorFontSize
        ' The size is saved at once, so the next launch opens at this zoom.
        settings.Save()
        ' Recalculate margins for the new font size
        SetEditorRect()
    End Sub

    ' ── Getting Started guide ─────────────────────────────────────────────────
    Private Sub LoadGettingStartedGuide()
        ' Loading the guide does not mark it modified, and with no file path a save asks for a
        ' name.
        suppressModified = True
        txtEditor.Text = GetGettingStartedText()
        suppressModified = False
        currentFilePath = ""
        SetModified(False)
        UpdateFilenameLabel()
        UpdateStatusBar()
        ' The caret goes to the start so the guide opens at its top.
        txtEditor.SelectionStart = 0
        txtEditor.ScrollToCaret()
    End Sub

    Private Shared Function GetGettingStartedText() As String
        Dim sb As New StringBuilder()
        Dim bar As String = New String("="c, 65)
        ' A shorthand that appends one line. Each call adds a line ending.
        Dim A As Action(Of String) = Sub(s) sb.AppendLine(s)
        A("  BraveRen  v" & AppVersion & "  --  Getting Started Guide")
        A("  From LanviRia")
        A("")
        A(bar)
        A("")
        A("  Welcome to BraveRen, a distraction-free word processor")
        A("  for focused writing. This guide covers every feature.")
        A("")
        A("  Delete this text and start writing whenever you're ready.")
        A("  Press Ctrl+S to save your document.")
        A("")
        A(bar)
        A("  THE INTERFACE")
        A(bar)
        A("")
        A("  TOP BAR")
        A("")
        A("  The top bar spans the full width of the screen.")
        A("")
        A("    Left:   Filename -- shows the open document name,")
        A("            or [ UNTITLED ] if unsaved. Flashes [ SAVED ]")
        A("            after every save. Shows [ EDITOR ] tag when")
        A("            Editor Mode is active.")
        A("")
        A("    Right:  AUTO: 5m   -- autosave interval (or AUTO: OFF)")
        A("            Last save: HH:MM:SS  -- time of last save")
        A("            BraveRen v" & AppVersion & "  -- app name and version")
        A("")
        A("  BOTTOM STATUS BAR")
        A("")
        A("  The bottom bar shows live document and cursor stats.")
        A("")
        A("    Words: N        exact word count (or ~ estimate)")
        A("    Pg N            page count  (250 words per page)")
        A("    Ln N  Col N     cursor line and column position")
        A("    Npt             current font size")
        A("    H:MM:SS         session timer (resets on app launch)")
        A("")
        A("  RULER")
        A("")
        A("  The ruler sits just above the writing area and shows")
        A("  column markers. Your cursor column is highlighted.")
        A("")
        A("  SCROLLBAR")
        A("")
        A("  A custom scrollbar appears on the right edge of the")
        A("  writing area. Click anywhere on it or drag the thumb.")
        A("")
        A(bar)
        A("  WRITER MODE  (default -- amber screen)")
        A(bar)
        A("")
        A("  Writer Mode is where you draft. The amber-on-black")
        A("  color scheme keeps you focused. No toolbars, no menus.")
        A("")
        A("  File operations")
        A("    Ctrl+N          New document")
        A("    Ctrl+O          Open (.txt  .rtf  .docx supported)")
        A("    Ctrl+S          Save")
        A("    Ctrl+Shift+S    Save As")
        A("")
        A("  Zoom")
        A("    Ctrl+=          Zoom in")
        A("    Ctrl+-          Zoom out")
        A("    Ctrl+0          Reset to default (16pt)")
        A("")
        A("  Navigation & editing")
        A("    Ctrl+A          Select all")
        A("    Ctrl+Z / Y      Undo / Redo")
        A("    Mouse wheel     Scroll")
        A("")
        A("  App")
        A("    F1              Keyboard shortcut reference")
        A("    F10             Settings (font size, page width,")
        A("                    autosave interval)")
        A("    Ctrl+Q          Quit")
        A("")
        A(bar)
        A("  EDITOR MODE  (press F12 -- green screen)")
        A(bar)
        A("")
        A("  Editor Mode is for revising your draft. Press F12 to")
        A("  toggle between modes at any time.")
        A("")
        A("  What changes in Editor Mode:")
        A("    - Color scheme switches to green phosphor")
        A("    - New and changed text appears RED, so you can see")
        A("      every revision at a glance, like tracked changes")
        A("    - Spell check bar appears above the status bar")
        A("    - Find & Replace bar becomes available")
        A("    - Red markings are visual only; saved text is plain")
        A("    - Red text stays until you open or create a new doc")
        A("")
        A("  Find & Replace  (Editor Mode only)")
        A("    Ctrl+F          Show / hide find bar")
        A("    F3              Find next")
        A("    Ctrl+H          Replace one match")
        A("    Ctrl+Shift+H    Replace all")
        A("    Esc             Close find bar")
        A("")
        A("  Spell Check  (Editor Mode only)")
        A("    F7              Jump to next spelling error")
        A("    Click suggestion  Replace the misspelled word")
        A("    IGNORE          Skip this word for the session")
        A("")
        A(bar)
        A("  SPELL CHECK BAR")
        A(bar)
        A("")
        A("  Appears above the status bar in Editor Mode.")
        A("  Runs automatically via the Windows built-in spell")
        A("  checker (Windows 8 or later required).")
        A("")
        A("  - Checks as you type (2.5-second debounce)")
        A("  - Misspelled words get a dark red background")
        A("  - Bar shows the flagged word and up to 3 suggestions")
        A("  - Click a suggestion to replace immediately")
        A("  - IGNORE button skips that word for the session")
        A("  - Works on documents up to 200,000 characters")
        A("")
        A(bar)
        A("  FILE FORMATS")
        A(bar)
        A("")
        A("  .txt   Plain text  --  no formatting stored")
        A("  .rtf   Rich Text   --  preserves red revision marks")
        A("  .docx  Word format --  imports and exports body text")
        A("")
        A("  Save as .rtf to keep red marks across sessions.")
        A("")
        A(bar)
        A("  AUTOSAVE")
        A(bar)
        A("")
        A("  On by default (every 5 minutes). Only activates when")
        A("  the document has a file path and unsaved changes.")
        A("")
        A("  - Top bar shows  AUTO: 5m  or  AUTO: OFF")
        A("  - Change interval in F10 Settings  (0 = disabled)")
        A("  - Never triggers a Save As dialog -- named files only")
        A("")
        A(bar)
        A("  SETTINGS  (F10)")
        A(bar)
        A("")
        A("  Font size     -- sets the editor font (also Ctrl+= / -)")
        A("  Page width    -- narrow / standard / wide / full")
        A("  Autosave      -- interval in minutes (0 = off)")
        A("")
        A(bar)
        A("  TIPS")
        A(bar)
        A("")
        A("  - The taskbar is hidden while BraveRen runs and")
        A("    restores automatically when you quit.")
        A("")
        A("  - The session timer in the bottom-right counts up from")
        A("    the moment the app launched. It resets each session.")
        A("")
        A("  - Page count estimates 250 words per page.")
        A("")
        A("  - At 1M+ characters, word count switches to an estimate")
        A("    shown with a ~ prefix.")
        A("")
        A("  - BraveRen reopens your last document on launch.")
        A("")
        A(bar)
        A("")
        A("  Ctrl+N  new document    Ctrl+O  open    Ctrl+Q  quit")
        A("")
        A("         BraveRen v" & AppVersion & "  --  LanviRia")
        A("   Copyright (c) 2026 LanviRia. All rights reserved.")
        A("")
        A(bar)
        Return sb.ToString()
    End Function

    ' ── File operations ──────────────────────────────────────────────────────
    Private Sub DoNew()
        ' Clear runs under suppressModified, and the status flags are then reset explicitly so the
        ' new document starts clean and untitled.
        If ConfirmDiscard() Then
            suppressModified = True
            txtEditor.Clear()
            suppressModified = False
            _lineColDirty = True    ' Mono raises no SelectionChanged on Clear
            currentFilePath = ""
            SetModified(False)
            UpdateFilenameLabel()
            UpdateStatusBar()
            txtEditor.Focus()
        End If
    End Sub

    Private Sub DoOpen()
        If ConfirmDiscard() Then
            ' The dialog starts from the current file's path. The discard check runs before it is
            ' shown.
            Using dlg As New RetroOpenDialog(currentFilePath)
                If dlg.ShowDialog(Me) = DialogResult.OK Then
                    LoadFromPath(dlg.SelectedPath)
                End If
            End Using
        End If
    End Sub

    Private Sub DoSave()
        ' An untitled document goes to Save As. A named one is written in place, in the format its
        ' extension implies.
        If currentFilePath = "" Then
            DoSaveAs()
        Else
            SaveToPath(currentFilePath)
        End If
    End Sub

    Private Sub DoSaveAs()
        Using dlg As New RetroSaveDialog(currentFilePath)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Dim selected As String = dlg.SelectedPath
                ' The overwrite prompt is skipped when the chosen file is the current one,
                ' compared without regard to case.
                If File.Exists(selected) AndAlso Not String.Equals(selected, currentFilePath, StringComparison.OrdinalIgnoreCase) Then
                    Dim confirm = RetroMsgBox.Show(Me, $"'{Path.GetFileName(selected)}' already exists.{Environment.NewLine}Overwrite it?", "BraveRen", MessageBoxButtons.YesNo, MessageBoxIcon.None)
                    If confirm = DialogResult.No Then Exit Sub
                End If
                SaveToPath(selected)
            End If
        End Using
    End Sub

    Private Sub LoadFromPath(filePath As String)
        ' suppressModified is on while the editor text is replaced, so loading does not count as
        ' an edit. The Catch below switches it back off on failure.
        Try
            suppressModified = True
            ' The format follows the extension, lower-cased first, so ".RTF" also loads as RTF.
            ' Any other extension is read as plain text.
            Select Case Path.GetExtension(filePath).ToLower()
                ' Loading RTF brings back stored text colours, which is how red revision marks
                ' survive between sessions.
                Case ".rtf" : txtEditor.Rtf = File.ReadAllText(filePath)
                Case ".docx" : txtEditor.Text = ReadDocx(filePath)
                Case Else : txtEditor.Text = File.ReadAllText(filePath)
            End Select
            suppressModified = False
            ' The path and the saved last-file setting change only after a successful read. A
            ' failed open leaves both as they were.
            currentFilePath = filePath
            SetModified(False)
            UpdateFilenameLabel()
            UpdateStatusBar()
            txtEditor.SelectionStart = 0
            txtEditor.ScrollToCaret()
            txtEditor.Focus()
            ' Persist last file path
            settings.LastFilePath = filePath
            settings.Save()
        Catch ex As Exception
            suppressModified = False
            ShowMessage($"Could not open file:{Environment.NewLine}{ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Only .rtf keeps the colour of revision marks. Plain text and .docx write the editor's text
    ''' without formatting.
    ''' </summary>
    Private Sub SaveToPath(filePath As String)
        Try
            Select Case Path.GetExtension(filePath).ToLower()
                Case ".rtf" : File.WriteAllText(filePath, txtEditor.Rtf)
                Case ".docx" : WriteDocx(filePath, txtEditor.Text)
                Case Else : File.WriteAllText(filePath, txtEditor.Text)
            End Select
            ' These run only when the write succeeded. A failure leaves isModified set, which
            ' ConfirmDiscard and the close paths use to tell that the save did not happen.
            currentFilePath = filePath
            SetModified(False)
            UpdateFilenameLabel()
            lblLastSaved.Text = $"Last save: {DateTime.Now:HH:mm:ss}"
            FlashSaved()
            ' Persist last file path
            settings.LastFilePath = filePath
            settings.Save()
        Catch ex As Exception
            ShowMessage($"Could not save file:{Environment.NewLine}{ex.Message}")
        End Try
    End Sub

    ' ── DOCX reader (OpenXML) ─────────────────────────────────────────────────
    Private Function ReadDocx(path As String) As String
        Dim sb As New StringBuilder()
        ' Opened read-only. Only paragraphs that are direct children of the body are read, each as
        ' its plain inner text followed by a line ending.
        Using wordDoc As WordprocessingDocument = WordprocessingDocument.Open(path, False)
            For Each para As Wordprocessing.Paragraph In wordDoc.MainDocumentPart.Document.Body.Elements(Of Wordprocessing.Paragraph)()
                sb.AppendLine(para.InnerText)
            Next
        End Using
        Return sb.ToString()
    End Function

    ' ── DOCX writer (OpenXML, plain paragraphs) ───────────────────────────────
    Private Sub WriteDocx(path As String, text As String)
        ' Each text line becomes a paragraph holding one run. Space Preserve keeps leading and
        ' trailing spaces, so "  a\nb" becomes two paragraphs, the first still indented.
        Using wordDoc As WordprocessingDocument = WordprocessingDocument.Create(path, WordprocessingDocumentType.Document)
            Dim mainPart As MainDocumentPart = wordDoc.AddMainDocumentPart()
            mainPart.Document = New Wordprocessing.Document()
            Dim body As New Wordprocessing.Body()
            ' Splits on CRLF and on LF, so both kinds of line ending make separate paragraphs.
            ' Empty text still yields one empty paragraph.
            For Each line As String In text.Split({vbCrLf, vbLf}, StringSplitOptions.None)
                Dim para As New Wordprocessing.Paragraph()
                Dim run As New Wordprocessing.Run()
                run.Append(New Wordprocessing.Text(line) With {.Space = SpaceProcessingModeValues.Preserve})
                para.Append(run)
                body.Append(para)
            Next
            mainPart.Document.Append(body)
            mainPart.Document.Save()
        End Using
    End Sub

    Private Sub FlashSaved()
        ' The colours are read again when the timer fires, so a mode switch during the flash still
        ' ends in the right scheme.
        lblFilename.ForeColor = CurFgDim
        lblFilename.Text = "[ SAVED ]"
        ' This is a one-shot timer that stops and disposes itself after setting the filename
        ' label to the document open by then.
        Dim flash As New Timer() With {.Interval = 1200}
        AddHandler flash.Tick, Sub(s2, ev2)
                                   lblFilename.ForeColor = CurFg
                                   UpdateFilenameLabel()
                                   flash.Stop()
                                   flash.Dispose()
                               End Sub
        flash.Start()
    End Sub

    Private Function ConfirmDiscard() As Boolean
        ' Returns True when it is fine to replace the document: nothing unsaved, or the user chose
        ' No. Yes returns True only if the save cleared the modified flag. Cancelling Save As
        ' leaves it set and returns False.
        If Not isModified Then Return True
        Dim res = RetroMsgBox.Show(Me, "You have unsaved changes. Save before continuing?", "BraveRen", MessageBoxButtons.YesNoCancel, MessageBoxIcon.None)
        If res = DialogResult.Yes Then
            DoSave()
            Return Not isModified
        End If
        Return res = DialogResult.No
    End Function

    ' ── Find bar ─────────────────────────────────────────────────────────────
    Private Sub ToggleFind()
        If pnlFind.Visible Then HideFind() Else ShowFind()
    End Sub

    Private Sub ShowFind()
        pnlFind.Visible = True
        ' 104 = 36 for the find bar + 38 for the spell bar + 30 for the status bar. Find is
        ' reached only from editor mode, where the spell bar is also shown.
        pnlBottomArea.Height = 104
        txtFind.Focus()
        txtFind.SelectAll()
    End Sub

    Private Sub HideFind()
        pnlFind.Visible = False
        ' In writer mode the height is left alone. ExitEditorMode hides the find bar first and
        ' then sets the height to 30 itself.
        If _editorMode Then pnlBottomArea.Height = 68
        lastFindIndex = -1
        txtEditor.Focus()
    End Sub

    Private Sub FindBar_KeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.KeyCode
            ' Enter finds the next match and then moves focus to the editor, so the match can be
            ' edited at once.
            Case Keys.Enter : e.Handled = True : DoFindNext() : txtEditor.Focus()
            Case Keys.Escape : e.Handled = True : HideFind()
            Case Keys.F3 : e.Handled = True : DoFindNext()
        End Select
    End Sub

    Private Sub DoFindNext()
        Dim term As String = txtFind.Text
        If term = "" Then Return
        ' The search starts one character after the previous match's start. For example, a match
        ' at 40 makes the next search begin at 41.
        Dim start As Integer = If(lastFindIndex >= 0, lastFindIndex + 1, 0)
        ' With RichTextBoxFinds.None the search ignores case. The match is selected, which
        ' DoReplaceOne relies on; Windows' Find selects it itself, Mono's does not.
        Dim pos As Integer = txtEditor.Find(term, start, RichTextBoxFinds.None)
        Dim wrapped As Boolean = False
        ' Wraps to the top only if the first search did not already start there, so a search that
        ' finds nothing from 0 reports "Not found".
        If pos = -1 AndAlso start > 0 Then pos = txtEditor.Find(term, 0, RichTextBoxFinds.None) : wrapped = True
        If pos >= 0 Then
            lastFindIndex = pos : txtEditor.Select(pos, term.Length) : txtEditor.ScrollToCaret()
            lblFindStatus.Text = If(wrapped, "  Wrapped", "  Found")
        Else
            lblFindStatus.Text = "  Not found" : lastFindIndex = -1
        End If
    End Sub

    Private Sub DoReplaceOne()
        ' Replaces only when the current selection equals the search term, ignoring case. The
        ' first Ctrl+H therefore just finds, and later presses replace and move on.
        If txtEditor.SelectionLength > 0 AndAlso
           String.Equals(txtEditor.SelectedText, txtFind.Text, StringComparison.OrdinalIgnoreCase) Then
            txtEditor.SelectedText = txtReplace.Text
        End If
        DoFindNext()
    End Sub

    Private Sub DoReplaceAll()
        Dim term As String = txtFind.Text
        If term = "" Then Return
        Dim replacement As String = txtReplace.Text
        lblFindStatus.Text = "  Replacing..."
        lblFindStatus.Refresh()
        Me.Cursor = Cursors.WaitCursor
        suppressModified = True
        Try
            Dim text As String = txtEditor.Text
            ' Exit Try still runs the Finally block, so the cursor and suppressModified are
            ' restored even when nothing matched.
            If text.IndexOf(term, StringComparison.OrdinalIgnoreCase) < 0 Then
                lblFindStatus.Text = "  Not found"
                Exit Try
            End If
            ' Uses the Visual Basic Replace function with text comparison, so matching ignores
            ' case, just like the IndexOf check above it.
            Dim result As String = Replace(text, term, replacement, Compare:=CompareMethod.Text)
            ' O(1) count when the length changes; single O(n) scan otherwise.
            Dim count As Long
            If term.Length <> replacement.Length Then
                ' When the lengths differ, each replacement changes the length by the same amount.
                ' Example: "cat" to "tiger" adds 2 each time, so text that grew by 6 had 3
                ' replacements.
                count = Math.Abs((CLng(result.Length) - CLng(text.Length)) \ (CLng(replacement.Length) - CLng(term.Length)))
            Else
                ' With equal lengths the total length does not change, so matches are counted by
                ' scanning for non-overlapping occurrences.
                count = 0
                Dim searchPos As Integer = 0
                Do
                    searchPos = text.IndexOf(term, searchPos, StringComparison.OrdinalIgnoreCase)
                    If searchPos < 0 Then Exit Do
                    count += 1
                    searchPos += term.Length
                Loop
            End If
            text = Nothing   ' release old string before reassignment
            ' The text is set under suppressModified and then marked modified once, so the change
            ' counts as a single edit.
            txtEditor.Text = result
            SetModified(True)
            lblFindStatus.Text = $"  Replaced {count:N0}"
        Finally
            suppressModified = False
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ' ── Help ─────────────────────────────────────────────────────────────────
    Private Sub ShowHelp()
        ' F1 acts as a toggle. A second press closes whichever overlay is open.
        If overlayPanel IsNot Nothing Then HideOverlay() : Exit Sub

        Dim autoSaveText As String = If(settings.AutoSaveMinutes = 0, "OFF",
                                        $"every {settings.AutoSaveMinutes} min")

        ' The height is capped at 80 pixels less than the form, so the overlay fits on small
        ' screens.
        ShowOverlay(700, Math.Min(680, Me.Height - 80),
            "  BraveRen  --  Quick Reference            F1 closes" & vbCrLf &
            vbCrLf &
            "  WRITER MODE  (amber screen -- default)" & vbCrLf &
            "  -----------------------------------------------" & vbCrLf &
            "  Ctrl+N          New document" & vbCrLf &
            "  Ctrl+O          Open  (.txt  .rtf  .docx)" & vbCrLf &
            "  Ctrl+S          Save" & vbCrLf &
            "  Ctrl+Shift+S    Save As" & vbCrLf &
            "  Ctrl+Z / Y      Undo / Redo" & vbCrLf &
            "  Ctrl+A          Select all" & vbCrLf &
            "  Ctrl+= / -      Zoom in / out" & vbCrLf &
            "  Ctrl+0          Reset zoom to 16pt" & vbCrLf &
            "  F10             Settings  (font, page width, autosave)" & vbCrLf &
            "  Ctrl+Q          Quit" & vbCrLf &
            vbCrLf &
            "  EDITOR MODE  (green screen -- press F12 to toggle)" & vbCrLf &
            "  -----------------------------------------------" & vbCrLf &
            "  New and changed text turns RED so you can see" & vbCrLf &
            "  every revision at a glance. Red is visual only." & vbCrLf &
            vbCrLf &
            "  Ctrl+F          Show / hide find bar" & vbCrLf &
            "  F3              Find next" & vbCrLf &
            "  Ctrl+H          Replace current match" & vbCrLf &
            "  Ctrl+Shift+H    Replace all matches" & vbCrLf &
            "  F7              Jump to next spelling error" & vbCrLf &
            "  Esc             Close find bar" & vbCrLf &
            vbCrLf &
            "  STATUS BAR  (bottom)" & vbCrLf &
            "  -----------------------------------------------" & vbCrLf &
            "  Words  |  Pages  |  Ln/Col  |  Font  |  Session time" & vbCrLf &
            "  Top bar: filename  --  AUTO status  --  last save time" & vbCrLf &
            vbCrLf &
            $"  Auto-save: {autoSaveText}    " &
            "Pages: 250 words/page estimate")
    End Sub

    ' ── Settings ─────────────────────────────────────────────────────────────
    Private Sub ToggleSettings()
        If overlayPanel IsNot Nothing Then HideOverlay() : Exit Sub
        Using dlg As New RetroSettingsDialog(settings)
            dlg.ShowDialog(Me)
            Dim newSettings = dlg.ResultSettings
            ' Detect which settings changed before applying
            Dim fontChanged As Boolean = newSettings.FontSize <> settings.FontSize
            Dim pageWidthChanged As Boolean = newSettings.PageWidth <> settings.PageWidth
            Dim autoSaveChanged As Boolean = newSettings.AutoSaveMinutes <> settings.AutoSaveMinutes
            Dim blackoutChanged As Boolean = newSettings.MultiMonitorBlackout <> settings.MultiMonitorBlackout
            ' Preserve last opened file across settings saves
            newSettings.LastFilePath = settings.LastFilePath
            settings = newSettings
            settings.Save()
            ' Font size — apply live
            If fontChanged Then
                editorFontSize = settings.FontSize
                ' Sets the font the same way ApplyZoom does, but without saving again, because the
                ' new settings were saved just above.
                txtEditor.Font = New Font("Courier New", editorFontSize, FontStyle.Regular)
                lblZoom.Text = $"{CInt(editorFontSize)}pt"
            End If
            ' Recalculate margins if font or page width changed
            If fontChanged OrElse pageWidthChanged Then
                SetEditorRect()
            End If
            ' Restart autosave timer with new interval or stop it
            If autoSaveChanged Then
                tmrAutoSave.Stop()
                If settings.AutoSaveMinutes > 0 Then
                    ' Example: 10 minutes sets 600000 ms. A value of 0 leaves the timer stopped.
                    tmrAutoSave.Interval = settings.AutoSaveMinutes * 60000
                    tmrAutoSave.Start()
                End If
                UpdateAutoSaveLabel()
            End If
            ' Blackout setting changed — tear down or re-create secondary monitors
            If blackoutChanged Then SetupMultiMonitor()
        End Using
    End Sub

    ' ── Overlay (help popup) ──────────────────────────────────────────────────
    ''' <summary>Shows a centred amber overlay panel containing selectable text
    ''' over the running editor. Dismiss with Escape or F1.</summary>
    Private Sub ShowOverlay(width As Integer, height As Integer, text As String)
        ' Only one overlay exists at a time. ShowHelp and ToggleSettings close an open one before
        ' doing anything else.
        overlayPanel = New Panel()

        overlayPanel.BackColor = Color.FromArgb(15, 10, 0)
        overlayPanel.Size = New Size(width, height)
        ' Centred on the form using the form's outer size.
        overlayPanel.Location = New Point((Me.Width - width) \ 2, (Me.Height - height) \ 2)

        Dim rtb As New RichTextBox()
        rtb.ReadOnly = True
        rtb.ScrollBars = RichTextBoxScrollBars.Vertical
        rtb.BorderStyle = BorderStyle.None
        rtb.BackColor = Color.FromArgb(15, 10, 0)
        rtb.ForeColor = ClrAmber
        rtb.Font = New Font("Courier New", 11)
        rtb.WordWrap = False
        rtb.DetectUrls = False
        rtb.Location = New Point(14, 12)
        rtb.Size = New Size(width - 28, height - 24)
        rtb.Text = text

        ' Esc and F1 close the overlay when the read-only box has focus. The form-level handler
        ' also sees these keys through KeyPreview.
        AddHandler rtb.KeyDown, Sub(s, ev)
                                    If ev.KeyCode = Keys.Escape OrElse ev.KeyCode = Keys.F1 Then
                                        ev.Handled = True : HideOverlay()
                                    End If
                                End Sub

        overlayPanel.Controls.Add(rtb)

        ' Draw a simple border around the panel
        AddHandler overlayPanel.Paint, Sub(s, ev)
                                           Using pen As New Pen(ClrBarLine)
                                               ev.Graphics.DrawRectangle(pen, 0, 0,
                overlayPanel.Width - 1, overlayPanel.Height - 1)
                                           End Using
                                       End Sub

        Me.Controls.Add(overlayPanel)
        ' BringToFront draws the overlay above the docked editor. Focus moves into the text so the
        ' keys above reach it.
        overlayPanel.BringToFront()
        rtb.SelectionStart = 0
        rtb.ScrollToCaret()
        rtb.Focus()
    End Sub

    ''' <summary>Removes the overlay from the form and returns focus to the editor.</summary>
    Private Sub HideOverlay()
        ' Safe to call when no overlay is open. It also gives focus back to the editor.
        If overlayPanel IsNot Nothing Then
            Me.Controls.Remove(overlayPanel)
            overlayPanel.Dispose()
            overlayPanel = Nothing
            txtEditor.Focus()
        End If
    End Sub

    ' ── Simple message box ───────────────────────────────────────────────────
    Private Sub ShowMessage(msg As String)
        RetroMsgBox.Show(Me, msg, "BraveRen", MessageBoxButtons.OK, MessageBoxIcon.None)
    End Sub

    ' ── Editor Mode ──────────────────────────────────────────────────────────
    Private Sub ToggleEditorMode()
        ' A second press during the 350 ms transition is ignored, so quick repeated presses cannot
        ' start overlapping switches.
        If _modeTransitionPanel IsNot Nothing Then Exit Sub ' already transitioning
        ' The target mode is fixed now and applied when the timer fires.
        _pendingModeEnter = Not _editorMode
        ' Show a brief full-screen flash in the target scheme colour
        Dim flashColor As Color = If(_pendingModeEnter, ClrEditorBg, ClrBackground)
        Dim labelColor As Color = If(_pendingModeEnter, ClrEditorGreen, ClrAmber)
        Dim labelText As String = If(_pendingModeEnter, "ENTERING EDITOR MODE...", "RETURNING TO WRITER MODE...")
        _modeTransitionPanel = New Panel()
        _modeTransitionPanel.BackColor = flashColor
        _modeTransitionPanel.Location = New Point(0, 0)
        _modeTransitionPanel.Size = Me.ClientSize
        Dim lbl As New Label()
        lbl.Text = labelText
        lbl.ForeColor = labelColor
        lbl.BackColor = Color.Transparent
        lbl.Font = New Font("Courier New", 24, FontStyle.Bold)
        lbl.Dock = DockStyle.Fill
        lbl.TextAlign = ContentAlignment.MiddleCenter
        _modeTransitionPanel.Controls.Add(lbl)
        Me.Controls.Add(_modeTransitionPanel)
        _modeTransitionPanel.BringToFront()
        ' Refresh paints the flash at once, so it is visible before the slower recolouring in
        ' Enter/ExitEditorMode.
        _modeTransitionPanel.Refresh()
        Dim t As New Timer()
        t.Interval = 350
        AddHandler t.Tick, Sub(s2, ev2)
                               t.Stop() : t.Dispose()
                               ' The mode change runs before the panel is removed, so the
                               ' recolouring happens behind the flash.
                               If _pendingModeEnter Then EnterEditorMode() Else ExitEditorMode()
                               If _modeTransitionPanel IsNot Nothing Then
                                   Me.Controls.Remove(_modeTransitionPanel)
                                   _modeTransitionPanel.Dispose()
                                   _modeTransitionPanel = Nothing
                               End If
                           End Sub
        t.Start()
    End Sub

    Private Sub EnterEditorMode()
        ' Returns at once if already in editor mode, so a repeated call does not recreate state.
        If _editorMode Then Exit Sub
        _editorMode = True
        txtEditor.EditorMode = True
        ' Create the spell checker lazily
        If _spellCheckMgr Is Nothing Then _spellCheckMgr = New SpellCheckManager()
        ' Set insertion color for NEW text only — existing text keeps its stored colors
        _settingEditorColor = True
        ' Setting SelectionColor here sets only the colour of typing at the caret or of the
        ' selected text, not of the rest of the document.
        txtEditor.SelectionColor = ClrEditorChange
        _settingEditorColor = False
        pnlSpell.Visible = True
        pnlBottomArea.Height = 68  ' spell bar (38) + bottom bar (30)
        ApplyColorScheme()
        UpdateFilenameLabel()
        ' Kick off an immediate spell check of the visible content
        _spellCheckDirty = True
        lblSpellWord.Text = ""
        lblSpellCount.Text = ""
        If tmrSpellCheck Is Nothing Then
            tmrSpellCheck = New Timer()
            ' The timer checks at most every 2.5 s and only when something marked it dirty; a
            ' replaced suggestion checks at once. It is created once and reused on later entries.
            tmrSpellCheck.Interval = 2500
            AddHandler tmrSpellCheck.Tick, AddressOf SpellCheck_Tick
        End If
        ' Starts the spell timer, which checks only while _spellCheckDirty is set. The flag is set
        ' just above, so a check follows on the next tick.
        tmrSpellCheck.Start()
    End Sub

    Private Sub ExitEditorMode()
        If Not _editorMode Then Exit Sub
        _editorMode = False
        txtEditor.EditorMode = False
        ' The null-conditional stop covers leaving editor mode before the timer has ever been
        ' created.
        tmrSpellCheck?.Stop()
        If pnlFind.Visible Then HideFind()
        pnlSpell.Visible = False
        pnlBottomArea.Height = 30
        _spellingErrors.Clear()
        _spellCurrentIdx = -1
        ' Clear spell-check highlights from all text
        ' suppressModified: bulk colour change must not dirty the document
        _settingEditorColor = True
        suppressModified = True
        Dim selS As Integer = txtEditor.SelectionStart
        Dim selL As Integer = txtEditor.SelectionLength
        ' Clears every spell-check background across the whole text, then puts the user's
        ' selection back.
        txtEditor.SelectAll()
        txtEditor.SelectionBackColor = ClrBackground
        txtEditor.Select(selS, selL)
        suppressModified = False
        _settingEditorColor = False
        ' ApplyColorScheme keeps red revision marks red in writer mode too. Only new and unmarked
        ' text takes the amber colour.
        ApplyColorScheme()
        UpdateFilenameLabel()
    End Sub

    Private Sub ApplyColorScheme()
        ' Repaints the form and every bar in the current scheme. It is called after _editorMode
        ' has changed.
        Me.BackColor = CurBg
        txtEditor.BackColor = CurBg
        ' Setting ForeColor recolours all text, so the red revision marks are found first and put
        ' back afterwards. Neither is an edit, and the selection is restored.
        _settingEditorColor = True : suppressModified = True
        Dim selS As Integer = txtEditor.SelectionStart, selL As Integer = txtEditor.SelectionLength
        Dim marks As New List(Of Point)
        ' Marks are found before ForeColor changes, because after the change every run would have
        ' the new colour.
        FindChangeMarks(0, txtEditor.TextLength, marks)
        txtEditor.ForeColor = CurFg
        For Each m As Point In marks
            txtEditor.Select(m.X, m.Y) : txtEditor.SelectionColor = ClrEditorChange
        Next
        txtEditor.Select(selS, selL)
        ' Typing goes on in the mode's colour, not in that of a red mark before the caret.
        If selL = 0 Then txtEditor.SelectionColor = If(_editorMode, ClrEditorChange, CurFg)
        suppressModified = False : _settingEditorColor = False
        pnlTop.BackColor = CurStatusBg
        pnlRuler.BackColor = CurStatusBg
        pnlBottom.BackColor = CurFg
        pnlScroll.BackColor = CurFg
        lblFilename.ForeColor = CurFg
        lblModified.ForeColor = CurFgDim
        lblLastSaved.ForeColor = CurFgDim
        lblAppTitle.ForeColor = CurFgDim
        lblAutoSave.ForeColor = CurFgDim
        lblWords.ForeColor = CurDark
        lblPages.ForeColor = CurDark
        lblLineCol.ForeColor = CurDark
        lblZoom.ForeColor = CurDark
        lblSession.ForeColor = CurDark
        lblTime.ForeColor = CurDark
        lblHints.ForeColor = If(_editorMode,
                                Color.FromArgb(0, 90, 35),
                                Color.FromArgb(90, 45, 0))
        ' The hints are swapped because find, replace and spell shortcuts work only in editor
        ' mode, while open, new and Save As are listed in writer mode.
        lblHints.Text = If(_editorMode,
                           "F1 Help  F10 Settings  Ctrl+S Save  F7 Spell  Ctrl+F Find  Ctrl+H Replace  Ctrl+P Print  Ctrl+=/- Zoom  Ctrl+Q Quit",
                           "F1 Help  F10 Settings  Ctrl+S Save  Ctrl+Shift+S Save As  Ctrl+O Open  Ctrl+N New  Ctrl+P Print  Ctrl+=/- Zoom  Ctrl+Q Quit")
        pnlTop.Invalidate() : pnlRuler.Invalidate() : pnlBottom.Invalidate() : pnlScroll.Invalidate()
    End Sub

    ''' <summary>Adds to marks each run in [start, start + length) that has the change colour, as
    ''' (X = start, Y = length). A range of more than one colour reads as Color.Empty, so it is
    ''' halved until each part has one colour.</summary>
    Private Sub FindChangeMarks(start As Integer, length As Integer, marks As List(Of Point))
        ' Splits in halves until each range has one colour. Example with red at indices 4 and 5 of
        ' 10: (0,10) and (0,5) are mixed, splitting ends with (4,1) red. (5,5) is mixed and ends
        ' with (5,1) red. So one run can come back as several adjacent pieces.
        If length <= 0 Then Exit Sub
        txtEditor.Select(start, length)
        Dim c As Color = txtEditor.SelectionColor
        ' A single character always has one colour, so the recursion stops at length 1 at the
        ' latest.
        If c.IsEmpty AndAlso length > 1 Then
            FindChangeMarks(start, length \ 2, marks)
            FindChangeMarks(start + length \ 2, length - length \ 2, marks)
        ElseIf c.ToArgb() = ClrEditorChange.ToArgb() Then
            marks.Add(New Point(start, length))
        End If
    End Sub

    ' ── Spell check (Editor Mode) ─────────────────────────────────────────────
    Private Sub SpellCheck_Tick(sender As Object, e As EventArgs)
        ' Returns at once unless editor mode is on and something marked the check dirty.
        If Not _editorMode OrElse Not _spellCheckDirty Then Exit Sub
        If _spellCheckMgr Is Nothing OrElse Not _spellCheckMgr.IsAvailable Then
            lblSpellCount.Text = "checker unavailable" : Exit Sub
        End If
        Dim totalLen As Integer = txtEditor.TextLength
        ' Documents over 200,000 characters are not checked. The dirty flag stays set, so a check
        ' runs once the text is short enough again.
        If totalLen > 200000 Then
            lblSpellCount.Text = "doc too large" : Exit Sub
        End If
        ' The flag is cleared only after the availability and size checks pass, so a skipped check
        ' is tried again on the next tick.
        _spellCheckDirty = False
        Dim text As String = txtEditor.Text
        Dim rawErrors = _spellCheckMgr.CheckText(text)
        ' Filter out ignored words and rebuild the error list
        _spellingErrors.Clear()
        For Each info In rawErrors
            ' The checker's offsets index the same string it was given, so Substring pulls out
            ' exactly the flagged word.
            Dim word As String = text.Substring(info.StartIndex, info.Length)
            If Not _spellIgnoreList.Contains(word) Then
                _spellingErrors.Add(New SpellingErrorRecord With {
                    .StartIndex = info.StartIndex, .Length = info.Length, .Word = word})
            End If
        Next
        ' Keeps the selected index valid when the new list is shorter. UpdateSpellPanel then
        ' starts again at the first error.
        If _spellCurrentIdx >= _spellingErrors.Count Then _spellCurrentIdx = -1
        UpdateSpellPanel()
        ' Clear highlights in the visible viewport only, then re-highlight.
        ' For very long docs this is both faster and avoids unbounded layout-forcing.
        ' Determine the visible line range.
        Dim firstLine As Integer = NativeMethods.SendMsg(txtEditor.Handle, NativeMethods.EM_GETFIRSTVISIBLELINE, 0, 0)
        Dim visLines As Integer = Math.Max(1, txtEditor.ClientSize.Height \ txtEditor.Font.Height) + 2
        Dim totalLines As Integer = Math.Max(1, NativeMethods.SendMsg(txtEditor.Handle, NativeMethods.EM_GETLINECOUNT, 0, 0))
        Dim visStart As Integer = Math.Max(0, txtEditor.GetFirstCharIndexFromLine(firstLine))
        Dim visEndExcl As Integer = Math.Min(firstLine + visLines, totalLines - 1)
        Dim visLineEnd As Integer = txtEditor.GetFirstCharIndexFromLine(visEndExcl + 1)
        Dim visEnd As Integer = If(visLineEnd < 0, totalLen, Math.Min(visLineEnd, totalLen))
        _settingEditorColor = True
        Try
            Dim selS As Integer = txtEditor.SelectionStart, selL As Integer = txtEditor.SelectionLength
            txtEditor.Select(visStart, visEnd - visStart)
            txtEditor.SelectionBackColor = CurBg
            For Each rec In _spellingErrors
                ' Only errors wholly inside the cleared range are highlighted again. Highlights
                ' outside the view keep whatever background they had.
                If rec.StartIndex >= visStart AndAlso rec.StartIndex + rec.Length <= visEnd Then
                    txtEditor.Select(rec.StartIndex, rec.Length)
                    txtEditor.SelectionBackColor = ClrEditorSpellErr
                End If
            Next
            txtEditor.Select(selS, selL)
            ' The selection moves above can leave a different typing colour at the caret, so it is
            ' set back to red.
            txtEditor.SelectionColor = ClrEditorChange
        Finally
            _settingEditorColor = False
        End Try
    End Sub

    ''' <summary>Colours the word around the last edit position with the change colour.
    ''' Runs on a 60 ms timer after the text has changed.</summary>
    Private Sub ColorWord_Tick(sender As Object, e As EventArgs)
        ' Skips while the code itself is setting colours, which keeps this handler from acting on
        ' its own changes.
        If Not _colorWordDirty OrElse Not _editorMode OrElse _settingEditorColor Then Exit Sub
        _colorWordDirty = False
        If txtEditor.TextLength > 200000 Then Exit Sub
        Dim current = _colorWordPos
        Dim text As String = txtEditor.Text
        ' The text may have shrunk since the position was recorded, so out-of-range positions are
        ' ignored.
        If current < 0 OrElse current > text.Length Then Exit Sub
        Dim start As Integer = current
        ' Example: in "the cat sat" with the caret at 7 after typing the "t" of "cat", start walks
        ' back to 4 and end stays at 7, so "cat" is coloured.
        While start > 0 AndAlso Not Char.IsWhiteSpace(text(start - 1))
            start -= 1
        End While
        Dim [end] As Integer = If(current < text.Length, current, text.Length)
        While [end] < text.Length AndAlso Not Char.IsWhiteSpace(text([end]))
            [end] += 1
        End While
        ' A caret between two whitespace characters has no word around it, so nothing is coloured.
        If [end] <= start Then Exit Sub
        _settingEditorColor = True
        Dim savedSel As Integer = txtEditor.SelectionStart, savedLen As Integer = txtEditor.SelectionLength
        txtEditor.Select(start, [end] - start)
        txtEditor.SelectionColor = ClrEditorChange
        txtEditor.Select(savedSel, savedLen)
        ' After the selection is restored, the typing colour is set to red again so the next
        ' keystroke is red as well.
        txtEditor.SelectionColor = ClrEditorChange
        _settingEditorColor = False
    End Sub

    ''' <summary>Spell-check result bar — flat panel above pnlBottom inside pnlBottomArea.
    ''' Layout (pnlSpell.Width-based, recalculated on Resize):
    '''   [SPELL:] [word] [→] [sug0] [sug1] [sug2] [hint] [IGNORE] [NEXT] [count]</summary>
    Private Sub BuildSpellPanel()
        ' Built with green colours only, because the bar is visible only in editor mode.
        pnlSpell = New Panel() With {
            .BackColor = ClrEditorStatusBg,
            .Dock = DockStyle.Top,
            .Height = 38,
            .Visible = False
        }
        AddHandler pnlSpell.Paint,
            Sub(s2, ev2)
                Using pen As New Pen(ClrEditorBarLine)
                    ev2.Graphics.DrawLine(pen, 0, 0, pnlSpell.Width, 0)
                End Using
            End Sub
        ' ── SPELL: tag ────────────────────────────────────────────────────────
        Dim spellTag As New Label() With {
            .Text = "SPELL:", .ForeColor = ClrEditorGreenDim,
            .BackColor = Color.Transparent, .Font = New Font("Courier New", 10),
            .Location = New Point(10, 0), .Size = New Size(60, 38),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        pnlSpell.Controls.Add(spellTag)
        ' ── Error word label (sits immediately after the tag) ─────────────────
        lblSpellWord = New Label() With {
            .Text = "", .ForeColor = ClrEditorChange, .BackColor = ClrEditorSpellErr,
            .Font = New Font("Courier New", 10, FontStyle.Bold),
            .Location = New Point(72, 8), .Size = New Size(130, 22),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(4, 0, 0, 0)
        }
        pnlSpell.Controls.Add(lblSpellWord)
        ' ── [→] arrow after the word ──────────────────────────────────────────
        Dim arrowLbl As New Label() With {
            .Text = "→", .ForeColor = ClrEditorGreenDim,
            .BackColor = Color.Transparent, .Font = New Font("Courier New", 11),
            .Location = New Point(205, 0), .Size = New Size(22, 38),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        pnlSpell.Controls.Add(arrowLbl)
        ' ── 3 suggestion buttons ──────────────────────────────────────────────
        ReDim _spellSugBtns(2)
        For i As Integer = 0 To 2
            ' Each button's handler captures its own copy of the index, so it reads its own button
            ' and not the last value of the loop variable.
            Dim idx = i
            _spellSugBtns(idx) = New Button() With {
                .Text = "", .FlatStyle = FlatStyle.Flat,
                .Font = New Font("Courier New", 9),
                .BackColor = ClrEditorBg, .ForeColor = ClrEditorGreen,
                .Location = New Point(230 + idx * 112, 7),
                .Size = New Size(108, 24), .Visible = False,
                .Cursor = Cursors.Hand
            }
            _spellSugBtns(idx).FlatAppearance.BorderColor = ClrEditorBarLine
            _spellSugBtns(idx).FlatAppearance.BorderSize = 1
            _spellSugBtns(idx).FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 30, 12)
            AddHandler _spellSugBtns(idx).Click,
                Sub(s2, ev2) ApplySpellSuggestion(_spellSugBtns(idx).Text)
            pnlSpell.Controls.Add(_spellSugBtns(idx))
        Next
        ' ── "n/N" position indicator ──────────────────────────────────────────
        lblSpellCount = New Label() With {
            .Text = "", .ForeColor = ClrEditorGreenFaint,
            .BackColor = Color.Transparent, .Font = New Font("Courier New", 9),
            .Size = New Size(70, 38),
            .TextAlign = ContentAlignment.MiddleRight
        }
        pnlSpell.Controls.Add(lblSpellCount)
        ' ── IGNORE button (dim — recedes visually) ────────────────────────────
        btnSpellIgnore = New Button() With {
            .Text = "IGNORE", .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Courier New", 9),
            .BackColor = ClrEditorBg, .ForeColor = ClrEditorGreenDim,
            .Size = New Size(72, 24), .Cursor = Cursors.Hand
        }
        btnSpellIgnore.FlatAppearance.BorderColor = ClrEditorBarLine
        btnSpellIgnore.FlatAppearance.BorderSize = 1
        btnSpellIgnore.FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 30, 12)
        AddHandler btnSpellIgnore.Click, Sub(s2, ev2) IgnoreSpellError()
        pnlSpell.Controls.Add(btnSpellIgnore)
        ' ── NEXT button (bright — primary forward action) ─────────────────────
        btnSpellNext = New Button() With {
            .Text = "NEXT  F7", .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Courier New", 9),
            .BackColor = ClrEditorGreen, .ForeColor = ClrEditorDark,
            .Size = New Size(80, 24), .Cursor = Cursors.Hand
        }
        btnSpellNext.FlatAppearance.BorderColor = ClrEditorGreen
        btnSpellNext.FlatAppearance.BorderSize = 1
        btnSpellNext.FlatAppearance.MouseOverBackColor = ClrEditorGreenDim
        AddHandler btnSpellNext.Click, Sub(s2, ev2) GoToNextSpellError()
        pnlSpell.Controls.Add(btnSpellNext)
        ' ── Keyboard hint ─────────────────────────────────────────────────────
        Dim hintLbl As New Label() With {
            .Text = "  F7 next    Ctrl+F find    click suggestion to replace",
            .ForeColor = ClrEditorGreenDim,
            .BackColor = Color.Transparent, .Font = New Font("Courier New", 8),
            .Size = New Size(370, 38),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        pnlSpell.Controls.Add(hintLbl)
        ' ── Responsive layout: right edge ───────────────────────────────────
        ' count | IGNORE | NEXT anchored from W-162; hint fills the space between
        ' the suggestion buttons (ends ~562) and the right group.
        AddHandler pnlSpell.Resize,
            Sub(s2, ev2)
                ' Example: W = 1920 puts the count at 1845, IGNORE at 1758 and NEXT at 1834, and
                ' the hint is 1920 - 738 = 1182 wide. Narrow panels clamp the hint to 10.
                Dim W As Integer = pnlSpell.Width
                lblSpellCount.Location = New Point(W - 75, 0)
                btnSpellIgnore.Location = New Point(W - 162, 7)
                btnSpellNext.Location = New Point(W - 86, 7)
                hintLbl.Location = New Point(566, 0)
                hintLbl.Width = Math.Max(10, W - 162 - 566 - 10)
            End Sub
    End Sub

    Private Sub UpdateSpellPanel()
        ' With no errors the word label shows "no errors" in dim colours, and every action button
        ' is hidden or disabled.
        If _spellingErrors.Count = 0 Then
            lblSpellWord.Text = "no errors"
            lblSpellWord.ForeColor = ClrEditorGreenDim : lblSpellWord.BackColor = ClrEditorBg
            lblSpellCount.Text = ""
            For Each btn In _spellSugBtns : btn.Visible = False : Next
            btnSpellIgnore.Enabled = False : btnSpellNext.Enabled = False
            Exit Sub
        End If
        ' Selects the first error when none is chosen yet, and clamps the index to the last error
        ' after the list shrinks.
        If _spellCurrentIdx < 0 Then _spellCurrentIdx = 0
        _spellCurrentIdx = Math.Min(_spellCurrentIdx, _spellingErrors.Count - 1)
        Dim rec As SpellingErrorRecord = _spellingErrors(_spellCurrentIdx)
        lblSpellWord.Text = " " & rec.Word
        lblSpellWord.ForeColor = ClrEditorChange : lblSpellWord.BackColor = ClrEditorSpellErr
        lblSpellCount.Text = $"{_spellCurrentIdx + 1}/{_spellingErrors.Count}"
        ' NEXT is disabled with a single error, since cycling would land on the same one.
        btnSpellIgnore.Enabled = True : btnSpellNext.Enabled = (_spellingErrors.Count > 1)
        ' Asks for up to three suggestions. Buttons beyond the number returned are hidden.
        Dim suggestions As List(Of String) = _spellCheckMgr.GetSuggestions(rec.Word, 3)
        For i As Integer = 0 To 2
            If i < suggestions.Count Then
                _spellSugBtns(i).Text = suggestions(i)
                _spellSugBtns(i).Visible = True
            Else
                _spellSugBtns(i).Visible = False
            End If
        Next
    End Sub

    Private Sub GoToNextSpellError()
        If Not _editorMode OrElse _spellingErrors.Count = 0 Then Exit Sub
        ' Cycles through the errors. With 5 errors, index 4 goes to 0, and -1 (nothing selected)
        ' also goes to 0.
        _spellCurrentIdx = (_spellCurrentIdx + 1) Mod _spellingErrors.Count
        GoToSpellError(_spellCurrentIdx)
    End Sub

    Private Sub GoToSpellError(idx As Integer)
        If idx < 0 OrElse idx >= _spellingErrors.Count Then Exit Sub
        _spellCurrentIdx = idx
        Dim rec As SpellingErrorRecord = _spellingErrors(idx)
        ' The guard keeps the selection change from being treated as user typing.
        _settingEditorColor = True
        txtEditor.Select(rec.StartIndex, rec.Length)
        _settingEditorColor = False
        txtEditor.ScrollToCaret()
        UpdateSpellPanel()
        txtEditor.Focus()
    End Sub

    ''' <summary>
    ''' Does nothing for an empty suggestion or an index outside the list, so a click after the list
    ''' has changed cannot use a missing record.
    ''' </summary>
    Private Sub ApplySpellSuggestion(suggestion As String)
        If String.IsNullOrEmpty(suggestion) OrElse _spellCurrentIdx < 0 OrElse _spellCurrentIdx >= _spellingErrors.Count Then Exit Sub
        Dim rec As SpellingErrorRecord = _spellingErrors(_spellCurrentIdx)
        _settingEditorColor = True : suppressModified = True
        txtEditor.Select(rec.StartIndex, rec.Length)
        txtEditor.SelectedText = suggestion
        ' Coloured after insertion: Mono gives inserted text the colour of the text before it.
        txtEditor.Select(rec.StartIndex, suggestion.Length)
        txtEditor.SelectionColor = ClrEditorChange  ' replacement word shows as red revision
        txtEditor.Select(rec.StartIndex + suggestion.Length, 0)
        suppressModified = False : _settingEditorColor = False
        SetModified(True)
        ' The replacement may change the text length and shift every later offset, so the list is
        ' rebuilt at once, before another click can reuse a stale offset.
        _spellCheckDirty = True
        SpellCheck_Tick(Nothing, EventArgs.Empty)
        txtEditor.Focus()
    End Sub

    Private Sub IgnoreSpellError()
        If _spellCurrentIdx < 0 OrElse _spellCurrentIdx >= _spellingErrors.Count Then Exit Sub
        ' Adding the word to the ignore list hides every other occurrence at the next check. Only
        ' the current record is removed now.
        _spellIgnoreList.Add(_spellingErrors(_spellCurrentIdx).Word)
        _spellingErrors.RemoveAt(_spellCurrentIdx)
        ' Example: removing the last of 3 errors at index 2 moves the index to 1. Removing the
        ' only error gives -1, and UpdateSpellPanel then shows "no errors".
        If _spellCurrentIdx >= _spellingErrors.Count Then _spellCurrentIdx = _spellingErrors.Count - 1
        UpdateSpellPanel()
        _spellCheckDirty = True
    End Sub

    ' ── Multi-Monitor Blackout ───────────────────────────────────────────────
    Private Sub InitMultiMonitor()
        Dim screens() As Screen = Screen.AllScreens
        ' Screens are matched by device name. If none matches, the index keeps its earlier value.
        Dim currentScreen As Screen = Screen.FromControl(Me)
        For i As Integer = 0 To screens.Length - 1
            If screens(i).DeviceName = currentScreen.DeviceName Then _mainScreenIdx = i : Exit For
        Next
        SetupMultiMonitor()
    End Sub

    Private Sub SetupMultiMonitor()
        ' Tears down first so repeated calls never stack clock or blackout forms.
        TeardownMultiMonitor()
        If Not settings.MultiMonitorBlackout Then Exit Sub
        Dim screens() As Screen = Screen.AllScreens
        If screens.Length < 2 Then Exit Sub

        ' Snap main form to its assigned screen's full bounds.
        Me.WindowState = FormWindowState.Normal
        Me.Bounds = screens(_mainScreenIdx).Bounds

        ' Clock on the next screen in sequence (cycles through all screens).
        Dim clockIdx As Integer = (_mainScreenIdx + 1) Mod screens.Length
        _clockForm = New ClockForm(sessionStart, screens(clockIdx).Bounds)
        _clockForm.Show()
        _clockForm.Bounds = screens(clockIdx).Bounds  ' reapply after Show (WinForms)

        ' All other screens get a black overlay.
        For i As Integer = 0 To screens.Length - 1
            If i = _mainScreenIdx OrElse i = clockIdx Then Continue For
            Dim s As Screen = screens(i)
            ' Each blackout form is a plain borderless, top-most black window kept out of the
            ' taskbar. Bounds are set after Show so the form lands on the right screen.
            Dim bg As New Form()
            bg.FormBorderStyle = FormBorderStyle.None
            bg.BackColor = Color.Black
            bg.StartPosition = FormStartPosition.Manual
            bg.ShowInTaskbar = False
            bg.TopMost = True
            bg.Show()
            bg.Bounds = s.Bounds
            _blackoutForms.Add(bg)
        Next
        ' Bring the main form back to front after all overlay forms have been shown. Under Mono
        ' the keys stay with the last form shown until the editor takes focus again.
        Me.Activate()
        txtEditor.Focus()
    End Sub

    Private Sub TeardownMultiMonitor()
        If _clockForm IsNot Nothing Then
            _clockForm.Close() : _clockForm.Dispose() : _clockForm = Nothing
        End If
        For Each frm As Form In _blackoutForms
            frm.Close() : frm.Dispose()
        Next
        _blackoutForms.Clear()
    End Sub

    ''' <summary>Advances to the next screen as the main (typing) screen.
    ''' The clock moves to the screen after it; all other screens get a black overlay.</summary>
    Private Sub ToggleMainMonitor()
        ' Does nothing unless blackout is enabled and there are at least two screens.
        If Not settings.MultiMonitorBlackout Then Exit Sub
        If Screen.AllScreens.Length < 2 Then Exit Sub
        _mainScreenIdx = (_mainScreenIdx + 1) Mod Screen.AllScreens.Length
        SetupMultiMonitor()
    End Sub

    ' ── Close ────────────────────────────────────────────────────────────────
    Private Sub TryClose()
        Dim initialPath As String = currentFilePath
        ' An untitled document with any text counts as unsaved even when isModified is False, for
        ' example the guide shown at startup.
        If isModified OrElse (currentFilePath = "" AndAlso txtEditor.TextLength > 0) Then
            Dim res = RetroMsgBox.Show(Me, "Save before quitting?", "BraveRen", MessageBoxButtons.YesNoCancel, MessageBoxIcon.None)
            If res = DialogResult.Cancel Then Exit Sub
            If res = DialogResult.Yes Then
                DoSave()
                ' After Yes, quitting goes ahead only if the save cleared the modified flag and an
                ' untitled document was given a path.
                If isModified OrElse (currentFilePath = "" AndAlso initialPath = "") Then Exit Sub
            End If
        End If
        _closingConfirmed = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Handles closes that do not come through TryClose and asks again only when there are unsaved
    ''' edits.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Prompt to save if there are unsaved changes and the caller has not already
        ' confirmed (TryClose sets _closingConfirmed before calling Me.Close).
        If Not _closingConfirmed AndAlso isModified Then
            Dim res = RetroMsgBox.Show(Me, "Save before quitting?", "BraveRen", MessageBoxButtons.YesNoCancel, MessageBoxIcon.None)
            If res = DialogResult.Cancel Then
                e.Cancel = True
            ElseIf res = DialogResult.Yes Then
                DoSave()
                If isModified Then e.Cancel = True
            End If
        End If
        ' Cleanup runs only if the close goes ahead, so a cancelled close leaves the blackout
        ' windows, taskbar state and spell checker in place.
        If Not e.Cancel Then
            TeardownMultiMonitor()
            ShowTaskbar()
            If _editorMode Then _editorMode = False
            _spellCheckMgr?.Dispose()
        End If
    End Sub


    ' ── Taskbar hide/show ────────────────────────────────────────────────────
    Private Sub HideTaskbar()
        ' Shell_TrayWnd is the window class of the Windows taskbar. The handle is kept so
        ' ShowTaskbar can restore exactly that window.
        Dim tb As IntPtr = NativeMethods.FindWindow("Shell_TrayWnd", Nothing)
        If tb <> IntPtr.Zero Then taskbarHandle = tb : NativeMethods.ShowWindow(tb, NativeMethods.SW_HIDE)
    End Sub

    Private Sub ShowTaskbar()
        If taskbarHandle <> IntPtr.Zero Then
            NativeMethods.ShowWindow(taskbarHandle, NativeMethods.SW_SHOW)
            taskbarHandle = IntPtr.Zero
        End If
    End Sub

    ' ── Print ────────────────────────────────────────────────────────────────
    Private Sub DoPrint()
        ' Takes the lines once before printing. lineIndex is captured by the PrintPage handler and
        ' shared across pages, so each page continues where the last one stopped.
        Dim printLines As String() = txtEditor.Lines
        Dim lineIndex As Integer = 0
        Using pd As New PrintDocument()
            pd.DocumentName = If(currentFilePath <> "", Path.GetFileName(currentFilePath), "Untitled")
            AddHandler pd.PrintPage, Sub(s, e)
                                         Dim printFont As New Font("Courier New", 11)
                                         ' Drawing is in points, with the margins converted from
                                         ' hundredths of an inch. Mono draws the printer's default
                                         ' hundredths as points, which pushed the last quarter of
                                         ' each page off the paper.
                                         e.Graphics.PageUnit = GraphicsUnit.Point
                                         ' Margins are given in hundredths of an inch, and there
                                         ' are 72 points to an inch, so they are multiplied by
                                         ' 0.72. A 100-unit margin becomes 72 pt.
                                         Dim margin As New RectangleF(e.MarginBounds.X * 0.72F, e.MarginBounds.Y * 0.72F,
                                                                      e.MarginBounds.Width * 0.72F, e.MarginBounds.Height * 0.72F)
                                         Dim lineH As Single = printFont.GetHeight(e.Graphics)
                                         ' Lines per page come from the margin height. For
                                         ' example, a 648 pt margin area with 13 pt lines gives 50
                                         ' lines.
                                         Dim linesPerPage As Integer = CInt(margin.Height / lineH)
                                         Dim y As Single = margin.Top
                                         Dim count As Integer = 0
                                         While lineIndex < printLines.Length AndAlso count < linesPerPage
                                             e.Graphics.DrawString(printLines(lineIndex), printFont,
                                                 Brushes.Black, margin.Left, y)
                                             y += lineH
                                             lineIndex += 1 : count += 1
                                         End While
                                         ' Asks for another page while lines remain. Each editor
                                         ' line is drawn as one string.
                                         e.HasMorePages = (lineIndex < printLines.Length)
                                         printFont.Dispose()
                                     End Sub
            Using dlg As New PrintDialog()
                dlg.Document = pd
                If dlg.ShowDialog(Me) = DialogResult.OK Then pd.Print()
            End Using
        End Using
    End Sub

    ' ── Form Resize → recalculate editor margins ────────────────────────────
    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        ' Any form resize recomputes the centred text area and redraws the ruler to match.
        SetEditorRect()
    End Sub

    ''' <summary>
    ''' One spelling error: where it starts in the checked text, its length, and the word itself for
    ''' display and for the ignore list.
    ''' </summary>
    Private Structure SpellingErrorRecord
        Public StartIndex As Integer
        Public Length As Integer
        Public Word As String
    End Structure

End Class
