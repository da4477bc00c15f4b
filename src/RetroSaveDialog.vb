' A borderless amber-on-black save dialog where the user browses folders, types a name and picks
' TXT, RTF or DOCX, then gets back a full path in SelectedPath along with DialogResult.OK. The
' constructor chooses the starting folder and format from the current file path, builds every
' control in code, then fills the list through LoadDirectory. The list is drawn by hand from the
' shared entries list. selectedIndex and scrollOffset are shared by the paint, mouse, wheel and
' keyboard handlers, and each handler invalidates the panel after changing them. The format
' buttons write SelectedFormat, and TrySave joins currentDir, the typed name and that format into
' the result.
Partial Public Class RetroSaveDialog

    ''' <summary>
    ''' Palette read by the paint handlers and the button styling; BarLine and SelBg hold the same
    ''' value but serve different roles, borders versus selected row and hover.
    ''' </summary>
    Private ReadOnly BgColor As Color = Color.FromArgb(10, 7, 0)
    Private ReadOnly Amber As Color = Color.FromArgb(255, 176, 0)
    Private ReadOnly AmberDim As Color = Color.FromArgb(200, 130, 0)
    Private ReadOnly AmberFaint As Color = Color.FromArgb(155, 100, 0)
    Private ReadOnly BarLine As Color = Color.FromArgb(60, 38, 0)
    Private ReadOnly SelBg As Color = Color.FromArgb(60, 38, 0)
    Private ReadOnly InputBg As Color = Color.FromArgb(22, 14, 0)
    Private ReadOnly Dark As Color = Color.FromArgb(18, 9, 0)

    ''' <summary>
    ''' Left empty unless TrySave runs, so callers should read it only after the dialog returns
    ''' DialogResult.OK.
    ''' </summary>
    Public Property SelectedPath As String = ""
    ''' <summary>
    ''' Lowercase extension without the dot; the code only ever assigns "txt", "rtf" or "docx".
    ''' </summary>
    Public Property SelectedFormat As String = "txt"

    Private currentDir As String
    ''' <summary>
    ''' Label is the display text with its icon or padding prefix, Path is the full path, and IsDir
    ''' is true for folders and for the up entry.
    ''' </summary>
    Private entries As New List(Of (Label As String, Path As String, IsDir As Boolean))()
    ''' <summary>
    ''' -1 means no row is selected; LoadDirectory resets it to -1 for every new folder.
    ''' </summary>
    Private selectedIndex As Integer = -1
    ''' <summary>
    ''' Index of the entry drawn in the top row of the list panel.
    ''' </summary>
    Private scrollOffset As Integer = 0
    Private ReadOnly RowH As Integer = 20

    Private ReadOnly ListFont As New Font("Courier New", 10)

    ''' <summary>
    ''' Whole rows that fit in the list panel, with at least 1 before the panel exists or has
    ''' height; at the built size of 388 px, 388 \ 20 gives 19 rows.
    ''' </summary>
    Private ReadOnly Property VisibleRows As Integer
        Get
            If listPanel Is Nothing OrElse listPanel.Height <= 0 Then Return 1
            Return listPanel.Height \ RowH
        End Get
    End Property

    ''' <summary>
    ''' Falls back to the Documents folder when no path is given or the file's folder no longer
    ''' exists.
    ''' </summary>
    Public Sub New(currentFilePath As String)
        If currentFilePath <> "" AndAlso IO.Directory.Exists(IO.Path.GetDirectoryName(currentFilePath)) Then
            currentDir = IO.Path.GetDirectoryName(currentFilePath)
            ' Only rtf and docx override the default, so "notes.DOCX" selects "docx" while any
            ' other extension keeps "txt".
            Dim ext = IO.Path.GetExtension(currentFilePath).TrimStart("."c).ToLower()
            If ext = "rtf" OrElse ext = "docx" Then SelectedFormat = ext
        Else
            currentDir = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        End If

        ' Must run before the name box is filled and the folder is loaded, because it creates the
        ' controls those lines use.
        BuildForm()

        txtName.Text = If(currentFilePath <> "", IO.Path.GetFileNameWithoutExtension(currentFilePath), "")
        LoadDirectory(currentDir)
    End Sub

    ''' <summary>
    ''' Sets the fixed 860x590 size first, because every later position and size is worked out from
    ''' Width and Height.
    ''' </summary>
    Private Sub BuildForm()
        FormBorderStyle = FormBorderStyle.None
        BackColor = BgColor
        Size = New Size(860, 590)
        StartPosition = FormStartPosition.CenterParent
        KeyPreview = True

        ' Draws a double frame, one rectangle at the edge and one 2 px inside it, in place of the
        ' removed window border.
        AddHandler Paint, Sub(s, ev)
                              Using pen As New Pen(BarLine)
                                  ev.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
                                  ev.Graphics.DrawRectangle(pen, 2, 2, Width - 5, Height - 5)
                              End Using
                          End Sub

        Dim titleBar As New Panel() With {
            .BackColor = Color.FromArgb(20, 13, 0), .Location = New Point(0, 0), .Size = New Size(Width, 32)
        }
        Controls.Add(titleBar)
        titleBar.Controls.Add(New Label() With {
            .Text = "  SAVE DOCUMENT", .ForeColor = Amber, .BackColor = Color.Transparent,
            .Font = New Font("Courier New", 12, FontStyle.Bold),
            .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft
        })

        lblPath = New Label() With {
            .ForeColor = AmberDim, .BackColor = Color.Transparent,
            .Font = New Font("Courier New", 9), .Location = New Point(6, 38), .Size = New Size(Width - 12, 18)
        }
        Controls.Add(lblPath)

        Dim div1 As New Panel() With {
            .BackColor = BarLine, .Location = New Point(6, 58), .Size = New Size(Width - 12, 1)
        }
        Controls.Add(div1)

        ' Height is 590 - 62 - 140 = 388, which leaves the bottom 140 px for the filename row, the
        ' format row, the error line and the hint.
        listPanel = New KeyablePanel() With {
            .BackColor = BgColor, .Location = New Point(6, 62), .Size = New Size(Width - 12, Height - 62 - 140),
            .TabStop = True, .TabIndex = 1
        }
        AddHandler listPanel.Paint, AddressOf ListPanel_Paint
        AddHandler listPanel.MouseDown, AddressOf ListPanel_MouseDown
        AddHandler listPanel.MouseDoubleClick, AddressOf ListPanel_DoubleClick
        AddHandler listPanel.MouseWheel, AddressOf ListPanel_MouseWheel
        ' Repainting on focus changes lets ListPanel_Paint add or drop its focus rectangle.
        AddHandler listPanel.GotFocus, Sub(s, e) listPanel.Invalidate()
        AddHandler listPanel.LostFocus, Sub(s, e) listPanel.Invalidate()
        AddHandler listPanel.KeyDown, AddressOf ListPanel_KeyDown
        Controls.Add(listPanel)

        Dim div2 As New Panel() With {
            .BackColor = BarLine, .Location = New Point(6, Height - 138), .Size = New Size(Width - 12, 1)
        }
        Controls.Add(div2)

        Dim nameLbl As New Label() With {
            .Text = "  Filename:", .ForeColor = AmberDim, .BackColor = Color.Transparent,
            .Font = New Font("Courier New", 11), .Location = New Point(6, Height - 130), .Size = New Size(105, 26),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        Controls.Add(nameLbl)

        txtName = New TextBox() With {
            .BackColor = InputBg, .ForeColor = Amber, .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Courier New", 12), .Location = New Point(115, Height - 132), .Size = New Size(Width - 125, 28),
            .TabIndex = 0
        }
        AddHandler txtName.KeyDown, AddressOf TxtName_KeyDown
        Controls.Add(txtName)

        Dim fmtLbl As New Label() With {
            .Text = "  Format:", .ForeColor = AmberDim, .BackColor = Color.Transparent,
            .Font = New Font("Courier New", 11), .Location = New Point(6, Height - 95), .Size = New Size(105, 24),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        Controls.Add(fmtLbl)

        ' Tab order runs from the name box (0) to the list (1), the three format buttons (2-4),
        ' SAVE (5) and CANCEL (6).
        btnFmtTxt = MakeFmtButton("TXT", 115, Height - 96, "txt", 2)
        btnFmtRtf = MakeFmtButton("RTF", 172, Height - 96, "rtf", 3)
        btnFmtDocx = MakeFmtButton("DOCX", 229, Height - 96, "docx", 4)
        ' Called only after all three format buttons exist, so the starting format chosen in the
        ' constructor is highlighted.
        UpdateFormatButtons()

        Dim btnSave = MakeActionButton("SAVE", Width - 112, Height - 96, True)
        btnSave.TabIndex = 5
        Dim btnCancel = MakeActionButton("CANCEL", Width - 220, Height - 96, False)
        btnCancel.TabIndex = 6
        ' Setting CancelButton makes the Escape key click CANCEL, as well as the explicit Escape
        ' handlers below.
        CancelButton = btnCancel

        AddHandler btnSave.Click, Sub(s, e) TrySave()
        AddHandler btnCancel.Click, Sub(s, e)
                                        DialogResult = DialogResult.Cancel
                                        Close()
                                    End Sub

        lblError = New Label() With {
            .ForeColor = Color.FromArgb(200, 80, 0), .BackColor = Color.Transparent,
            .Font = New Font("Courier New", 9), .Location = New Point(6, Height - 58), .Size = New Size(600, 18)
        }
        Controls.Add(lblError)

        Dim hint As New Label() With {
            .Text = "  BACKSPACE go up    TAB switch focus between list and filename",
            .ForeColor = AmberFaint, .BackColor = Color.Transparent,
            .Font = New Font("Courier New", 9), .Location = New Point(0, Height - 36),
            .Size = New Size(Width, 22), .TextAlign = ContentAlignment.MiddleLeft
        }
        Controls.Add(hint)

        ' KeyPreview is on, so this form-level handler also sees keys pressed while the format and
        ' action buttons have focus.
        AddHandler KeyDown, AddressOf Form_KeyDown
        ActiveControl = txtName
    End Sub

    ''' <summary>
    ''' Each lambda captures its own fmt argument, so a click sets the format that belongs to that
    ''' button.
    ''' </summary>
    Private Function MakeFmtButton(text As String, x As Integer, y As Integer, fmt As String, tabIdx As Integer) As Button
        Dim btn As New Button() With {
            .Text = text, .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Courier New", 10), .Location = New Point(x, y), .Size = New Size(54, 26),
            .TabStop = True, .TabIndex = tabIdx, .Cursor = Cursors.Hand
        }
        btn.FlatAppearance.BorderSize = 1
        btn.FlatAppearance.MouseOverBackColor = SelBg
        AddHandler btn.Click, Sub(s, ev)
                                  SelectedFormat = fmt
                                  UpdateFormatButtons()
                              End Sub
        Controls.Add(btn)
        Return btn
    End Function

    Private Function MakeActionButton(text As String, x As Integer, y As Integer, isPrimary As Boolean) As Button
        Dim btn As New Button() With {
            .Text = text, .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Courier New", 10, FontStyle.Bold), .Location = New Point(x, y), .Size = New Size(100, 26),
            .TabStop = True
        }
        btn.FlatAppearance.BorderSize = 1
        btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(60, 38, 0)
        If isPrimary Then
            btn.BackColor = Amber
            btn.ForeColor = Dark
            btn.FlatAppearance.BorderColor = Amber
        Else
            btn.BackColor = BgColor
            btn.ForeColor = AmberDim
            btn.FlatAppearance.BorderColor = BarLine
        End If
        Controls.Add(btn)
        Return btn
    End Function

    ''' <summary>
    ''' Highlights the one button that matches SelectedFormat and dims the other two.
    ''' </summary>
    Private Sub UpdateFormatButtons()
        SetFmtState(btnFmtTxt, SelectedFormat = "txt")
        SetFmtState(btnFmtRtf, SelectedFormat = "rtf")
        SetFmtState(btnFmtDocx, SelectedFormat = "docx")
    End Sub

    Private Sub SetFmtState(btn As Button, isSelected As Boolean)
        ' Ignores a button that has not been created yet.
        If btn Is Nothing Then Return
        btn.BackColor = If(isSelected, Amber, BgColor)
        btn.ForeColor = If(isSelected, Dark, AmberFaint)
        btn.FlatAppearance.BorderColor = If(isSelected, Amber, BarLine)
    End Sub

    ''' <summary>
    ''' A path that no longer exists is ignored and the old listing stays; otherwise scroll and
    ''' selection are reset so old indices cannot point into the new list.
    ''' </summary>
    Private Sub LoadDirectory(dir As String)
        If Not IO.Directory.Exists(dir) Then Return
        currentDir = dir
        entries.Clear()
        scrollOffset = 0
        selectedIndex = -1

        ' A drive root has no parent, so no up entry appears there.
        Dim parent = IO.Directory.GetParent(dir)
        If parent IsNot Nothing Then
            entries.Add(("▲  ..  (up)", parent.FullName, True))
        End If

        ' An unreadable folder listing leaves out only the subfolders; files are still tried in a
        ' separate block.
        Try
            For Each folder In IO.Directory.GetDirectories(dir).OrderBy(Function(x) x)
                entries.Add(($"▶  [{IO.Path.GetFileName(folder)}]", folder, True))
            Next
        Catch
        End Try

        Try
            ' The extension check is case-insensitive, so "A.TXT" is listed while other types are
            ' left out.
            For Each fi In IO.Directory.GetFiles(dir, "*.*").Where(Function(f) {".txt", ".rtf", ".docx"}.Contains(IO.Path.GetExtension(f).ToLower())).OrderBy(Function(x) x)
                entries.Add(($"   {IO.Path.GetFileName(fi)}", fi, False))
            Next
        Catch
        End Try

        ' Shows the folder actually loaded, because a rejected path returns before reaching here.
        lblPath.Text = $"  {currentDir}"
        listPanel?.Invalidate()
    End Sub

    Private Sub ListPanel_Paint(sender As Object, e As PaintEventArgs)
        Dim g = e.Graphics
        ' Row i is drawn at y = (i - scrollOffset) * RowH, so with scrollOffset 5, entry 7 sits at
        ' y 40; the loop stops once rows fall below the panel.
        For i As Integer = scrollOffset To entries.Count - 1
            Dim y = (i - scrollOffset) * RowH
            If y > listPanel.Height Then Exit For
            If i = selectedIndex Then
                Using br As New SolidBrush(SelBg)
                    g.FillRectangle(br, 0, y, listPanel.Width, RowH)
                End Using
            End If
            Dim clr = If(entries(i).IsDir, Amber, AmberDim)
            TextRenderer.DrawText(g, entries(i).Label, ListFont, New Rectangle(8, y + 1, listPanel.Width - 10, RowH - 2), clr, TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter)
        Next
        If listPanel.Focused Then
            Using pen As New Pen(Color.FromArgb(80, 55, 0), 1)
                g.DrawRectangle(pen, 0, 0, listPanel.Width - 1, listPanel.Height - 1)
            End Using
        End If
    End Sub

    Private Sub ListPanel_MouseDown(sender As Object, e As MouseEventArgs)
        ' Converts the click height to an entry index: e.Y 45 with scrollOffset 5 gives 45 \ 20 +
        ' 5 = 7.
        Dim idx = (e.Y \ RowH) + scrollOffset
        If idx >= 0 AndAlso idx < entries.Count Then
            selectedIndex = idx
            listPanel.Invalidate()
            listPanel.Focus()
            ' A click on a file copies its name and switches the format to the file's type, so
            ' saving writes to that same file.
            If Not entries(idx).IsDir Then
                ' Trim removes the three leading spaces of the file label before the extension is
                ' stripped.
                txtName.Text = IO.Path.GetFileNameWithoutExtension(entries(idx).Label.Trim())
                Dim ext = IO.Path.GetExtension(entries(idx).Path).TrimStart("."c).ToLower()
                If ext = "rtf" OrElse ext = "docx" OrElse ext = "txt" Then
                    SelectedFormat = ext
                    UpdateFormatButtons()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The first click of a double click has already run MouseDown, so this only needs to open
    ''' folders or move focus to the name box.
    ''' </summary>
    Private Sub ListPanel_DoubleClick(sender As Object, e As MouseEventArgs)
        Dim idx = (e.Y \ RowH) + scrollOffset
        If idx >= 0 AndAlso idx < entries.Count Then
            selectedIndex = idx
            If entries(selectedIndex).IsDir Then
                LoadDirectory(entries(selectedIndex).Path)
            Else
                txtName.Text = IO.Path.GetFileNameWithoutExtension(entries(selectedIndex).Label.Trim())
                txtName.Focus()
            End If
        End If
    End Sub

    Private Sub ListPanel_MouseWheel(sender As Object, e As MouseEventArgs)
        ' Each wheel event moves three rows whatever the size of the delta, clamped to 0 through
        ' Count - VisibleRows; 30 entries with 19 visible rows allow offsets 0 to 11.
        Dim delta = If(e.Delta > 0, -3, 3)
        Dim maxOff = Math.Max(0, entries.Count - VisibleRows)
        scrollOffset = Math.Max(0, Math.Min(maxOff, scrollOffset + delta))
        listPanel.Invalidate()
    End Sub

    ''' <summary>
    ''' Changes only scrollOffset, so callers must invalidate; for example, selection 20 with offset
    ''' 0 and 19 visible rows becomes offset 2.
    ''' </summary>
    Private Sub EnsureVisible()
        If selectedIndex < 0 Then Return
        If selectedIndex < scrollOffset Then
            scrollOffset = selectedIndex
        ElseIf selectedIndex >= scrollOffset + VisibleRows Then
            scrollOffset = Math.Max(0, selectedIndex - VisibleRows + 1)
        End If
    End Sub

    Private Sub ListPanel_KeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Enter
                e.Handled = True
                ' Enter does the same as a double click: a folder is opened, a file's name goes to
                ' the name box.
                If selectedIndex >= 0 AndAlso selectedIndex < entries.Count Then
                    If entries(selectedIndex).IsDir Then
                        LoadDirectory(entries(selectedIndex).Path)
                    Else
                        txtName.Text = IO.Path.GetFileNameWithoutExtension(entries(selectedIndex).Label.Trim())
                        txtName.Focus()
                    End If
                End If
            Case Keys.Up
                e.Handled = True
                If selectedIndex > 0 Then
                    selectedIndex -= 1
                    EnsureVisible()
                    listPanel.Invalidate()
                ElseIf selectedIndex = -1 AndAlso entries.Count > 0 Then
                    selectedIndex = 0
                    listPanel.Invalidate()
                End If
            Case Keys.Down
                e.Handled = True
                ' Down from -1 selects entry 0, because -1 is less than Count - 1 whenever the
                ' list has entries.
                If selectedIndex < entries.Count - 1 Then
                    selectedIndex += 1
                    EnsureVisible()
                    listPanel.Invalidate()
                End If
            ' Backspace moves to the parent folder, the same as the up entry, and does nothing at
            ' a root.
            Case Keys.Back
                e.Handled = True
                Dim parent = IO.Directory.GetParent(currentDir)
                If parent IsNot Nothing Then LoadDirectory(parent.FullName)
            Case Keys.Escape
                e.Handled = True
                DialogResult = DialogResult.Cancel
                Close()
        End Select
    End Sub

    ''' <summary>
    ''' Enter in the name box saves straight away, without needing a click on SAVE.
    ''' </summary>
    Private Sub TxtName_KeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Enter
                e.Handled = True
                TrySave()
            Case Keys.Escape
                e.Handled = True
                DialogResult = DialogResult.Cancel
                Close()
        End Select
    End Sub

    ''' <summary>
    ''' Catches Escape from any control, since KeyPreview routes keys to the form first.
    ''' </summary>
    Private Sub Form_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then
            e.Handled = True
            DialogResult = DialogResult.Cancel
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Leaves the dialog open with a message when the name is blank. Any extension the user types
    ''' is dropped, so the format buttons decide it: "report.txt" with DOCX selected becomes
    ''' currentDir\report.docx.
    ''' </summary>
    Private Sub TrySave()
        Dim name = txtName.Text.Trim()
        If name = "" Then
            lblError.Text = "  Please enter a filename."
            txtName.Focus()
            Return
        End If
        name = IO.Path.GetFileNameWithoutExtension(name)
        SelectedPath = IO.Path.Combine(currentDir, $"{name}.{SelectedFormat}")
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
