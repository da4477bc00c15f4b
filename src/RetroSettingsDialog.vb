''' <summary>
''' A borderless amber-on-black dialog for editing four settings: text size, page width, auto-save
''' interval and multi-monitor blackout. The constructor copies the incoming settings into four
''' working fields and a separate ResultSettings object, then BuildForm draws one row of option
''' buttons per setting. Each button's click handler writes its value into both the working field
''' and ResultSettings, then UpdateStates recolours every button so the selected option stands out.
''' Enter and Escape both close the dialog with DialogResult.OK, so any choices already clicked stay
''' in ResultSettings either way.
''' </summary>
Public Class RetroSettingsDialog

    Public Property ResultSettings As AppSettings

    ''' <summary>
    ''' Buttons are added straight to the form rather than to a row panel. They are returned so the
    ''' caller can record them in a lookup dictionary and attach a click handler.
    ''' </summary>
    Private Function AddOptionButton(text As String, x As Integer, y As Integer, width As Integer, isSelected As Boolean) As Button
        Dim btn As New Button With {
            .Text = text,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Courier New", 10),
            .Location = New Point(x, y),
            .Size = New Size(width, 26),
            .TabStop = True,
            .Cursor = Cursors.Hand
        }
        btn.FlatAppearance.BorderSize = 1
        btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(60, 38, 0)
        ApplyButtonState(btn, isSelected)
        Controls.Add(btn)
        Return btn
    End Function

    ''' <summary>
    ''' A selected button is inverted: amber fill with dark text and an amber border. An unselected
    ''' one has the background fill, faint text and a dim border.
    ''' </summary>
    Private Sub ApplyButtonState(btn As Button, isSelected As Boolean)
        btn.BackColor = If(isSelected, Amber, BgColor)
        btn.ForeColor = If(isSelected, Dark, AmberFaint)
        btn.FlatAppearance.BorderColor = If(isSelected, Amber, BarLine)
    End Sub

    ''' <summary>
    ''' Each button is compared with the current working value, so a row highlights only the button
    ''' whose key equals that value. If a loaded setting matches no key, for example a FontSize of
    ''' 11, nothing in that row is highlighted.
    ''' </summary>
    Private Sub UpdateStates()
        For Each kvp As KeyValuePair(Of Single, Button) In _fontBtns
            ApplyButtonState(kvp.Value, _fontSize = kvp.Key)
        Next
        For Each kvp As KeyValuePair(Of String, Button) In _widthBtns
            ApplyButtonState(kvp.Value, _pageWidth = kvp.Key)
        Next
        For Each kvp As KeyValuePair(Of Integer, Button) In _saveBtns
            ApplyButtonState(kvp.Value, _autoSave = kvp.Key)
        Next
        For Each kvp As KeyValuePair(Of Boolean, Button) In _blackoutBtns
            ApplyButtonState(kvp.Value, _blackout = kvp.Key)
        Next
    End Sub

    ''' <summary>
    ''' The label spans x 0 to 165, which is LABEL_W, so each row's buttons begin right after it.
    ''' The 3-pixel shift lines the 22-pixel label up with the 26-pixel buttons.
    ''' </summary>
    Private Sub AddRowLabel(text As String, y As Integer)
        Dim label As New Label With {
            .Text = text,
            .ForeColor = AmberDim,
            .BackColor = Color.Transparent,
            .Font = New Font("Courier New", 11),
            .Location = New Point(0, y + 3),
            .Size = New Size(165, 22),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        Controls.Add(label)
    End Sub

    ''' <summary>
    ''' KeyPreview, set in BuildForm, makes this run even while an option button has focus.
    ''' </summary>
    Private Sub Dlg_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Escape OrElse e.KeyCode = Keys.Enter Then
            e.Handled = True
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    ' ── Constructor: populate working state from current before BuildForm ─────
    Public Sub New(current As AppSettings)
        ' BuildForm reads these fields to pick which buttons start highlighted, so they must be
        ' set before it runs.
        _fontSize = current.FontSize
        _pageWidth = current.PageWidth
        _autoSave = current.AutoSaveMinutes
        _blackout = current.MultiMonitorBlackout

        ' A new object, so clicks change only this copy and never the passed-in settings.
        ' LastFilePath is carried over unchanged because the dialog has no control for it.
        ResultSettings = New AppSettings With {
            .FontSize = _fontSize,
            .PageWidth = _pageWidth,
            .AutoSaveMinutes = _autoSave,
            .MultiMonitorBlackout = _blackout,
            .LastFilePath = current.LastFilePath
        }

        BuildForm()
    End Sub

    ' ── BuildForm builds the UI ─────
    Private Sub BuildForm()
        FormBorderStyle = FormBorderStyle.None
        BackColor = BgColor
        ' The size is set first because later layout is derived from Width and Height: separators
        ' are 740 - 12 = 728 wide, and the bottom line sits at 392 - 38 = 354.
        Size = New Size(740, 392)
        StartPosition = FormStartPosition.CenterParent
        KeyPreview = True

        ' Double border effect
        AddHandler Paint, Sub(s, ev)
                              ' The outer rectangle traces the form edge and the inner one sits 2
                              ' pixels inside it; Width - 5 puts its right edge at 2 + 735 = 737
                              ' on a 740-wide form.
                              Using pen As New Pen(BarLine)
                                  ev.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
                                  ev.Graphics.DrawRectangle(pen, 2, 2, Width - 5, Height - 5)
                              End Using
                          End Sub

        ' ── Title bar ────────────────────────────────────────────────────────
        Dim titleBar As New Panel With {
            .BackColor = Color.FromArgb(20, 13, 0),
            .Location = New Point(0, 0),
            .Size = New Size(Width, 32)
        }
        Controls.Add(titleBar)
        titleBar.Controls.Add(New Label With {
            .Text = "  SETTINGS",
            .ForeColor = Amber,
            .BackColor = Color.Transparent,
            .Font = New Font("Courier New", 12, FontStyle.Bold),
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft
        })

        Controls.Add(New Panel With {
            .BackColor = BarLine,
            .Location = New Point(6, 34),
            .Size = New Size(Width - 12, 1)
        })

        ' Rows step by ROW_H + ROW_GAP = 62 pixels from y = 52, putting the four rows at 52, 114,
        ' 176 and 238. Buttons start at x = 165.
        Const LABEL_W As Integer = 165
        Const BTN_GAP As Integer = 4
        Const ROW_H As Integer = 26
        Const ROW_GAP As Integer = 36
        Const FIRST_Y As Integer = 52

        Dim y As Integer = FIRST_Y

        ' ── Row 1: Text Size ─────────────────────────────────────────────────
        AddRowLabel("  Text Size:", y)
        ' Nine 46-pixel buttons step by 50, so the last one ends at 165 + 8*50 + 46 = 611, inside
        ' the 740-pixel form.
        Dim sizes As Single() = {10, 12, 14, 16, 18, 20, 24, 28, 32}
        Dim bx As Integer = LABEL_W
        For Each sz As Single In sizes
            ' Each click handler closes over its own copy of the value it sets.
            Dim captured = sz
            Dim btn = AddOptionButton($"{CInt(captured)}pt", bx, y, 46,
                _fontSize = captured)
            ' The dictionary is keyed by the option value, so UpdateStates can compare that key
            ' against _fontSize.
            _fontBtns(captured) = btn
            AddHandler btn.Click, Sub(s, ev)
                                      _fontSize = captured
                                      ResultSettings.FontSize = captured
                                      UpdateStates()
                                  End Sub
            bx += 46 + BTN_GAP
        Next

        y += ROW_H + ROW_GAP

        ' ── Row 2: Page Width ─────────────────────────────────────────────────
        AddRowLabel("  Page Width:", y)
        ' Item1 is the caption shown on the button; Item2 is the lowercase value stored in
        ' PageWidth and used as the dictionary key.
        Dim widths = {("Narrow", "narrow"), ("Standard", "standard"),
                      ("Wide", "wide"), ("Full", "full")}
        bx = LABEL_W
        For Each w In widths
            Dim captured = w
            Dim btn = AddOptionButton(captured.Item1, bx, y, 88,
                _pageWidth = captured.Item2)
            _widthBtns(captured.Item2) = btn
            AddHandler btn.Click, Sub(s, ev)
                                      _pageWidth = captured.Item2
                                      ResultSettings.PageWidth = captured.Item2
                                      UpdateStates()
                                  End Sub
            bx += 88 + BTN_GAP
        Next

        y += ROW_H + ROW_GAP

        ' ── Row 3: Auto-Save ─────────────────────────────────────────────────
        AddRowLabel("  Auto-Save:", y)
        ' Item2 is the interval in minutes, with 0 meaning off. Five 70-pixel buttons step by 74,
        ' so the last ends at 165 + 4*74 + 70 = 531.
        Dim saves = {("Off", 0), ("1 min", 1), ("5 min", 5), ("10 min", 10), ("30 min", 30)}
        bx = LABEL_W
        For Each save In saves
            Dim captured = save
            Dim btn = AddOptionButton(captured.Item1, bx, y, 70,
                _autoSave = captured.Item2)
            _saveBtns(captured.Item2) = btn
            AddHandler btn.Click, Sub(s, ev)
                                      _autoSave = captured.Item2
                                      ResultSettings.AutoSaveMinutes = captured.Item2
                                      UpdateStates()
                                  End Sub
            bx += 70 + BTN_GAP
        Next

        y += ROW_H + ROW_GAP

        ' ── Row 4: Blackout ───────────────────────────────────────────────────
        AddRowLabel("  Blackout:", y)
        ' Boolean keys give this row exactly two buttons: On at x = 165 and Off at x = 239.
        Dim toggles = {("On", True), ("Off", False)}
        bx = LABEL_W
        For Each tog In toggles
            Dim captured = tog
            Dim btn = AddOptionButton(captured.Item1, bx, y, 70,
                _blackout = captured.Item2)
            _blackoutBtns(captured.Item2) = btn
            AddHandler btn.Click, Sub(s, ev)
                                      _blackout = captured.Item2
                                      ResultSettings.MultiMonitorBlackout = captured.Item2
                                      UpdateStates()
                                  End Sub
            bx += 70 + BTN_GAP
        Next

        ' ── Bottom separator and hint text ────────────────────────────────────
        Controls.Add(New Panel With {
            .BackColor = BarLine,
            .Location = New Point(6, Height - 38),
            .Size = New Size(Width - 12, 1)
        })
        Controls.Add(New Label With {
            .Text = "  TAB / arrow keys navigate    SPACE / ENTER select    ESC close",
            .ForeColor = AmberFaint,
            .BackColor = Color.Transparent,
            .Font = New Font("Courier New", 9),
            .Location = New Point(0, Height - 34),
            .Size = New Size(Width, 30),
            .TextAlign = ContentAlignment.MiddleLeft
        })

        ' The handler is attached only after every control exists.
        AddHandler KeyDown, AddressOf Dlg_KeyDown
    End Sub

    ''' <summary>
    ''' Field initializers run before the constructor body, so these colours and the button
    ''' dictionaries already exist when BuildForm uses them.
    ''' </summary>
    Private ReadOnly BgColor As Color = Color.FromArgb(10, 7, 0)
    Private ReadOnly Amber As Color = Color.FromArgb(255, 176, 0)
    Private ReadOnly AmberDim As Color = Color.FromArgb(200, 130, 0)
    Private ReadOnly AmberFaint As Color = Color.FromArgb(155, 100, 0)
    Private ReadOnly BarLine As Color = Color.FromArgb(60, 38, 0)
    Private ReadOnly Dark As Color = Color.FromArgb(18, 9, 0)
    Private _fontSize As Single
    Private _pageWidth As String
    Private _autoSave As Integer
    Private _blackout As Boolean
    ' Button dictionaries for state updates
    Private ReadOnly _fontBtns As New Dictionary(Of Single, Button)
    Private ReadOnly _widthBtns As New Dictionary(Of String, Button)
    Private ReadOnly _saveBtns As New Dictionary(Of Integer, Button)
    Private ReadOnly _blackoutBtns As New Dictionary(Of Boolean, Button)

End Class
