' A borderless, keyboard-driven picker that lists folders and only .txt, .rtf and .docx files. The
' constructor picks a starting folder, builds the layout, then LoadDirectory fills the entries
' list. The list is drawn by hand: selectedIndex and scrollOffset are shared state that the paint
' handler reads and that the mouse, wheel and key handlers change, each invalidating the panel
' afterwards. Choosing a folder reloads the list in place, while choosing a file stores it in
' SelectedPath, sets DialogResult to OK and closes the form.
Imports System.IO

''' <summary>
''' Callers run it modally and read SelectedPath after a result of OK.
''' </summary>
Public Class RetroOpenDialog
    Inherits Form

    Private ReadOnly BgColor As Color = Color.FromArgb(10, 7, 0)
    Private ReadOnly Amber As Color = Color.FromArgb(255, 176, 0)
    Private ReadOnly AmberDim As Color = Color.FromArgb(200, 130, 0)
    Private ReadOnly AmberFaint As Color = Color.FromArgb(155, 100, 0)
    Private ReadOnly BarLine As Color = Color.FromArgb(60, 38, 0)
    Private ReadOnly SelBg As Color = Color.FromArgb(60, 38, 0)
    Private ReadOnly Dark As Color = Color.FromArgb(18, 9, 0)

    ''' <summary>
    ''' Stays empty until a file is chosen and is only assigned together with DialogResult.OK.
    ''' </summary>
    Public Property SelectedPath As String = ""

    Private currentDir As String
    ''' <summary>
    ''' Rows in display order: an optional parent entry, then subfolders, then matching files.
    ''' </summary>
    Private entries As New List(Of DirEntry)
    ''' <summary>
    ''' Index into entries of the highlighted row; every load resets it to 0, even when the list is
    ''' empty.
    ''' </summary>
    Private selectedIndex As Integer = 0
    ''' <summary>
    ''' Index of the entry drawn in the top row of the list panel.
    ''' </summary>
    Private scrollOffset As Integer = 0
    Private lblPath As Label
    Private listPanel As Panel
    ''' <summary>
    ''' Pixel height of one row, shared by painting, mouse hit testing and the VisibleRows count.
    ''' </summary>
    Private ReadOnly RowH As Integer = 22
    Private ReadOnly ListFont As New Font("Courier New", 11)

    ''' <summary>
    ''' Size holds a file's length in bytes and stays 0 for folders.
    ''' </summary>
    Private Structure DirEntry
        Public Name As String
        Public FullPath As String
        Public IsDir As Boolean
        Public Size As Long
    End Structure

    ''' <summary>
    ''' Counts whole rows that fit, e.g. 444 \ 22 = 20 for the default panel. Before the panel
    ''' exists, or while its height is not positive, it returns 1, so paging and scrolling still
    ''' move by at least one row.
    ''' </summary>
    Private ReadOnly Property VisibleRows As Integer
        Get
            If listPanel Is Nothing OrElse listPanel.Height <= 0 Then Return 1
            Return listPanel.Height \ RowH
        End Get
    End Property

    ''' <summary>
    ''' Only the folder part of startPath is used, so a folder path without a trailing separator
    ''' opens its parent. An empty path or a missing folder falls back to Documents. BuildForm must
    ''' run first because LoadDirectory writes to lblPath.
    ''' </summary>
    Public Sub New(ByVal startPath As String)
        If startPath <> "" AndAlso Directory.Exists(Path.GetDirectoryName(startPath)) Then
            currentDir = Path.GetDirectoryName(startPath)
        Else
            currentDir = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        End If
        BuildForm()
        LoadDirectory(currentDir)
    End Sub

    ''' <summary>
    ''' Layout uses fixed offsets from the 860x560 size set first: title strip from 0 to 32, path at
    ''' 38, divider at 58, list from 62 to 54 pixels above the bottom, then the button row.
    ''' </summary>
    Private Sub BuildForm()
        FormBorderStyle = FormBorderStyle.None
        BackColor = BgColor
        Size = New Size(860, 560)
        StartPosition = FormStartPosition.CenterParent
        KeyPreview = True

        AddHandler Paint, Sub(s, ev)
                              Using pen As New Pen(BarLine, 1)
                                  ev.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
                                  ev.Graphics.DrawRectangle(pen, 2, 2, Width - 5, Height - 5)
                              End Using
                          End Sub

        ' Title bar
        Dim titleBar = New Panel With {
            .BackColor = Color.FromArgb(20, 13, 0),
            .Location = New Point(0, 0),
            .Size = New Size(Width, 32)
        }
        Controls.Add(titleBar)

        titleBar.Controls.Add(New Label With {
            .Text = "  OPEN DOCUMENT",
            .ForeColor = Amber,
            .BackColor = Color.Transparent,
            .Font = New Font("Courier New", 12, FontStyle.Bold),
            .Location = New Point(0, 0),
            .Size = New Size(400, 32),
            .TextAlign = ContentAlignment.MiddleLeft
        })

        ' Path display
        lblPath = New Label With {
            .ForeColor = AmberDim,
            .BackColor = Color.Transparent,
            .Font = New Font("Courier New", 9),
            .Location = New Point(6, 38),
            .Size = New Size(Width - 12, 18)
        }
        Controls.Add(lblPath)

        ' Divider
        Dim div = New Panel With {
            .BackColor = BarLine,
            .Location = New Point(6, 58),
            .Size = New Size(Width - 12, 1)
        }
        Controls.Add(div)

        ' File list panel
        listPanel = New KeyablePanel With {
            .BackColor = BgColor,
            .Location = New Point(6, 62),
            .Size = New Size(Width - 12, Height - 62 - 54),
            .TabStop = True,
            .TabIndex = 0
        }
        AddHandler listPanel.Paint, AddressOf ListPanel_Paint
        AddHandler listPanel.MouseDown, AddressOf ListPanel_MouseDown
        AddHandler listPanel.MouseDoubleClick, AddressOf ListPanel_DoubleClick
        AddHandler listPanel.MouseWheel, AddressOf ListPanel_MouseWheel
        ' Repainting on focus changes makes the focus frame drawn in ListPanel_Paint appear and
        ' disappear.
        AddHandler listPanel.GotFocus, Sub(s, e) listPanel.Invalidate()
        AddHandler listPanel.LostFocus, Sub(s, e) listPanel.Invalidate()
        AddHandler listPanel.KeyDown, AddressOf ListPanel_KeyDown
        Controls.Add(listPanel)

        ' Buttons
        Dim div2 = New Panel With {
            .BackColor = BarLine,
            .Location = New Point(6, Height - 50),
            .Size = New Size(Width - 12, 1)
        }
        Controls.Add(div2)

        ' MakeActionButton already adds both buttons to the form. OPEN gets the primary style but
        ' is not made the AcceptButton, so Enter in the list goes through ListPanel_KeyDown.
        Dim openBtn = MakeActionButton("OPEN", Width - 112, Height - 40, True) : openBtn.TabIndex = 1
        Dim cancelBtn = MakeActionButton("CANCEL", Width - 218, Height - 40, False) : cancelBtn.TabIndex = 2
        ' Escape can close the dialog through CancelButton and also through Form_KeyDown, which
        ' KeyPreview reaches first.
        CancelButton = cancelBtn

        ' The OPEN button goes through CommitOpen, which only acts on files; with a folder
        ' highlighted it does nothing, unlike Enter or double-click.
        AddHandler openBtn.Click, Sub(s, e) CommitOpen()
        AddHandler cancelBtn.Click, Sub(s, e)
                                        DialogResult = DialogResult.Cancel
                                        Close()
                                    End Sub

        Controls.Add(New Label With {
            .Text = "  BACKSPACE go up    ENTER / double-click open",
            .ForeColor = AmberFaint,
            .BackColor = Color.Transparent,
            .Font = New Font("Courier New", 9),
            .Location = New Point(0, Height - 38),
            .Size = New Size(Width - 230, 30),
            .TextAlign = ContentAlignment.MiddleLeft
        })

        AddHandler KeyDown, AddressOf Form_KeyDown
        listPanel.Focus()
    End Sub

    ''' <summary>
    ''' The button is added to the form here and returned so the caller can set TabIndex and attach
    ''' Click; primary buttons get the filled amber style, the rest the outlined style.
    ''' </summary>
    Private Function MakeActionButton(ByVal buttonText As String, ByVal x As Integer,
                                      ByVal y As Integer, ByVal isPrimary As Boolean) As Button
        Dim btn = New Button With {
            .Text = buttonText,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Courier New", 10, FontStyle.Bold),
            .Location = New Point(x, y),
            .Size = New Size(100, 28),
            .TabStop = True
        }
        btn.FlatAppearance.BorderSize = 1
        btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(60, 38, 0)
        If isPrimary Then
            btn.BackColor = Amber : btn.ForeColor = Dark
            btn.FlatAppearance.BorderColor = Amber
        Else
            btn.BackColor = BgColor : btn.ForeColor = AmberDim
            btn.FlatAppearance.BorderColor = BarLine
        End If
        Controls.Add(btn)
        Return btn
    End Function

    ''' <summary>
    ''' A folder that does not exist leaves everything unchanged, currentDir included. Otherwise the
    ''' list, scroll and selection are reset before refilling, so the first row is highlighted.
    ''' Errors while listing folders or files are swallowed separately, keeping whatever entries
    ''' were added before the failure.
    ''' </summary>
    Private Sub LoadDirectory(ByVal dir As String)
        If Not Directory.Exists(dir) Then Return
        currentDir = dir
        entries.Clear()
        scrollOffset = 0
        selectedIndex = 0

        ' A root folder has no parent, so it gets no up entry.
        Dim parentDir = Directory.GetParent(dir)
        If parentDir IsNot Nothing Then
            entries.Add(New DirEntry With {.Name = "▲  ..  (up)", .FullPath = parentDir.FullName, .IsDir = True})
        End If

        Try
            ' Ordered by full path with default string comparison, which within one folder orders
            ' by name.
            For Each d In Directory.GetDirectories(dir).OrderBy(Function(x) x)
                entries.Add(New DirEntry With {.Name = $"▶  [{Path.GetFileName(d)}]", .FullPath = d, .IsDir = True})
            Next
        Catch
        End Try

        Try
            ' ToLower makes the extension check case-insensitive. New FileInfo reads each length
            ' here, so an error on one file ends the file part of the list at that point.
            For Each f In Directory.GetFiles(dir).Where(
                    Function(fi) {".txt", ".rtf", ".docx"}.Contains(Path.GetExtension(fi).ToLower())).OrderBy(Function(x) x)
                entries.Add(New DirEntry With {.Name = $"   {Path.GetFileName(f)}", .FullPath = f, .IsDir = False, .Size = New FileInfo(f).Length})
            Next
        Catch
        End Try

        ' The two leading spaces indent the path under the title.
        lblPath.Text = $"  {currentDir}"
        If listPanel IsNot Nothing Then listPanel.Invalidate()
    End Sub

    ''' <summary>
    ''' Drawing starts at scrollOffset and stops once a row would begin below the panel, and only
    ''' the selected row gets a filled background. Folders use bright amber and files the dimmer
    ''' shade. Names stop 120 pixels short of the right edge to leave room for the size column, with
    ''' an ellipsis when too long.
    ''' </summary>
    Private Sub ListPanel_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim g = e.Graphics
        For i = scrollOffset To entries.Count - 1
            Dim y = (i - scrollOffset) * RowH
            If y > listPanel.Height Then Exit For
            If i = selectedIndex Then
                Using br As New SolidBrush(SelBg)
                    g.FillRectangle(br, 0, y, listPanel.Width, RowH)
                End Using
            End If
            Dim entry = entries(i)
            Dim tc = If(entry.IsDir, Amber, AmberDim)
            TextRenderer.DrawText(g, entry.Name, ListFont,
                New Rectangle(8, y + 2, listPanel.Width - 120, RowH - 2),
                tc, TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
            ' Integer division sets the unit: 1536 bytes shows as "1 kb" and 900 bytes as "900 b";
            ' files of length 0 show no size.
            If Not entry.IsDir AndAlso entry.Size > 0 Then
                Dim sz = If(entry.Size >= 1024, $"{entry.Size \ 1024} kb", $"{entry.Size} b")
                TextRenderer.DrawText(g, sz, ListFont,
                    New Rectangle(listPanel.Width - 110, y + 2, 100, RowH - 2),
                    Color.FromArgb(80, 55, 0),
                    TextFormatFlags.Right Or TextFormatFlags.VerticalCenter)
            End If
        Next
        ' The frame marks keyboard focus; the GotFocus and LostFocus handlers cause the repaint
        ' that adds or removes it.
        If listPanel.Focused Then
            Using pen As New Pen(Color.FromArgb(80, 55, 0), 1)
                g.DrawRectangle(pen, 0, 0, listPanel.Width - 1, listPanel.Height - 1)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Converts a click to a row by integer division: with scrollOffset 5, y = 50 gives 50 \ 22 =
    ''' 2, so entry 7. Clicks below the last entry change nothing.
    ''' </summary>
    Private Sub ListPanel_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim idx = (e.Y \ RowH) + scrollOffset
        If idx >= 0 AndAlso idx < entries.Count Then
            selectedIndex = idx
            listPanel.Invalidate()
            listPanel.Focus()
        End If
    End Sub

    ''' <summary>
    ''' MouseDown has already selected the row under the pointer on the first click, so this acts on
    ''' that row.
    ''' </summary>
    Private Sub ListPanel_DoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        AcceptSelected()
    End Sub

    ''' <summary>
    ''' Moves three rows per wheel event whatever the delta size, clamped to 0 through entries.Count
    ''' - VisibleRows; 30 entries with 20 visible rows allow offsets 0 to 10. The selection does not
    ''' move.
    ''' </summary>
    Private Sub ListPanel_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim delta As Integer = If(e.Delta > 0, -3, 3)
        Dim maxOff As Integer = Math.Max(0, entries.Count - VisibleRows)
        scrollOffset = Math.Max(0, Math.Min(maxOff, scrollOffset + delta))
        listPanel.Invalidate()
    End Sub

    ''' <summary>
    ''' Shared by Enter and double-click: a folder, the up entry included, is opened in place, while
    ''' a file ends the dialog with OK.
    ''' </summary>
    Private Sub AcceptSelected()
        If entries.Count = 0 OrElse selectedIndex < 0 OrElse selectedIndex >= entries.Count Then Return
        Dim entry = entries(selectedIndex)
        If entry.IsDir Then
            LoadDirectory(entry.FullPath)
        Else
            SelectedPath = entry.FullPath
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Used by the OPEN button: a file behaves as in AcceptSelected, and a selected folder is
    ''' ignored.
    ''' </summary>
    Private Sub CommitOpen()
        If selectedIndex >= 0 AndAlso selectedIndex < entries.Count Then
            Dim entry = entries(selectedIndex)
            If Not entry.IsDir Then
                SelectedPath = entry.FullPath
                DialogResult = DialogResult.OK
                Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scrolls only as far as needed: a selection above the window becomes the top row, one below
    ''' it becomes the bottom row. With 20 visible rows and offset 0, moving to index 20 sets the
    ''' offset to 20 - 20 + 1 = 1.
    ''' </summary>
    Private Sub EnsureVisible()
        If selectedIndex < scrollOffset Then scrollOffset = selectedIndex : Return
        If selectedIndex >= scrollOffset + VisibleRows Then
            scrollOffset = Math.Max(0, selectedIndex - VisibleRows + 1)
        End If
    End Sub

    ''' <summary>
    ''' Each branch marks the key handled, and movement branches clamp to the list bounds, call
    ''' EnsureVisible, then repaint. Backspace loads the same parent as the up entry and does
    ''' nothing at a root.
    ''' </summary>
    Private Sub ListPanel_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Enter
                e.Handled = True : AcceptSelected()
            Case Keys.Up
                e.Handled = True
                If selectedIndex > 0 Then selectedIndex -= 1 : EnsureVisible() : listPanel.Invalidate()
            Case Keys.Down
                e.Handled = True
                If selectedIndex < entries.Count - 1 Then selectedIndex += 1 : EnsureVisible() : listPanel.Invalidate()
            Case Keys.PageUp
                e.Handled = True : selectedIndex = Math.Max(0, selectedIndex - VisibleRows) : EnsureVisible() : listPanel.Invalidate()
            Case Keys.PageDown
                e.Handled = True : selectedIndex = Math.Min(entries.Count - 1, selectedIndex + VisibleRows) : EnsureVisible() : listPanel.Invalidate()
            Case Keys.Back
                e.Handled = True
                Dim p = Directory.GetParent(currentDir) : If p IsNot Nothing Then LoadDirectory(p.FullName)
        End Select
    End Sub

    ''' <summary>
    ''' KeyPreview routes Escape here from any focused control; SelectedPath is left as it was.
    ''' </summary>
    Private Sub Form_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then
            e.Handled = True : DialogResult = DialogResult.Cancel : Close()
        End If
    End Sub
End Class
