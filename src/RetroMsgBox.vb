''' <summary>
''' Shows a modal, borderless, amber-on-black message box. The shared Show method builds an instance
''' through the private constructor, runs it as a dialog against the owner and returns the
''' DialogResult that a button or Escape stored before closing. BuildForm lays out a title strip, a
''' message label and a centred row of buttons whose labels and results come from GetButtonDefs. The
''' first button is styled as primary and becomes the accept button, and a No or Cancel button
''' becomes the cancel button.
''' </summary>
Public Class RetroMsgBox
    Inherits Form

    Private ReadOnly BgColor As Color = Color.FromArgb(10, 7, 0)
    Private ReadOnly Amber As Color = Color.FromArgb(255, 176, 0)
    Private ReadOnly AmberDim As Color = Color.FromArgb(200, 130, 0)
    Private ReadOnly AmberFaint As Color = Color.FromArgb(155, 100, 0)
    Private ReadOnly BarLine As Color = Color.FromArgb(60, 38, 0)
    Private ReadOnly Dark As Color = Color.FromArgb(18, 9, 0)

    Public Shared Function Show(owner As IWin32Window, ByVal text As String,
                                ByVal caption As String,
                                ByVal buttons As MessageBoxButtons,
                                Optional ByVal icon As MessageBoxIcon = MessageBoxIcon.None) As DialogResult
        ' ShowDialog blocks until a Click or Escape handler closes the form, so DialogResult is
        ' read after the dialog ends; the Using block then disposes the form and its controls.
        Using box As New RetroMsgBox(text, caption, buttons)
            box.ShowDialog(owner)
            Return box.DialogResult
        End Using
    End Function

    Private Sub New(ByVal messageText As String, ByVal caption As String, ByVal buttons As MessageBoxButtons)
        BuildForm(messageText, caption, buttons)
    End Sub

    ''' <summary>
    ''' Every position is computed from the form's Size, so Size must be set before any control is
    ''' created; changing the 500x210 size moves the title strip, divider, text area and button row
    ''' with it.
    ''' </summary>
    Private Sub BuildForm(ByVal messageText As String, ByVal caption As String, ByVal buttons As MessageBoxButtons)
        ' No title bar - borderless look like the rest of the app
        FormBorderStyle = FormBorderStyle.None
        BackColor = BgColor
        Size = New Size(500, 210)
        StartPosition = FormStartPosition.CenterParent
        KeyPreview = True

        ' Double border paint
        AddHandler Paint, Sub(s, ev)
                              Using pen As New Pen(BarLine)
                                  ev.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
                                  ev.Graphics.DrawRectangle(pen, 2, 2, Width - 5, Height - 5)
                              End Using
                          End Sub

        ' Title bar strip
        Dim titleBar = New Panel With {
            .BackColor = Color.FromArgb(20, 13, 0),
            .Location = New Point(0, 0),
            .Size = New Size(Width, 32)
        }
        Controls.Add(titleBar)

        ' The two leading spaces indent the caption from the strip's left edge, and Dock Fill
        ' stretches the label over the whole strip.
        Dim lblTitle = New Label With {
            .Text = "  " & caption,
            .ForeColor = Amber,
            .BackColor = Color.Transparent,
            .Font = New Font("Courier New", 12, FontStyle.Bold),
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        titleBar.Controls.Add(lblTitle)

        ' Divider
        Dim div = New Panel With {
            .BackColor = BarLine,
            .Location = New Point(6, 34),
            .Size = New Size(Width - 12, 1)
        }
        Controls.Add(div)

        ' Message text
        Dim lblText = New Label With {
            .Text = messageText,
            .ForeColor = Amber,
            .BackColor = Color.Transparent,
            .Font = New Font("Courier New", 11),
            .Location = New Point(24, 48),
            .Size = New Size(Width - 48, 96),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        Controls.Add(lblText)

        ' Buttons
        Dim btnDefs As List(Of (String, DialogResult)) = GetButtonDefs(buttons)
        Dim btnW As Integer = 90
        Dim btnGap As Integer = 8
        ' Worked example: YesNoCancel gives 3 buttons, so totalW = 3*90 + 2*8 = 286 and btnStartX
        ' = (500 - 286) \ 2 = 107, placing buttons at x 107, 205 and 303, 50 pixels above the
        ' bottom edge.
        Dim totalW As Integer = btnDefs.Count * btnW + (btnDefs.Count - 1) * btnGap
        Dim btnStartX As Integer = (Width - totalW) \ 2
        Dim btnY As Integer = Height - 50

        Dim acceptBtn As Button = Nothing
        Dim cancelBtn As Button = Nothing

        For idx As Integer = 0 To btnDefs.Count - 1
            Dim isFirst As Boolean = (idx = 0)
            Dim isCancelish As Boolean = (btnDefs(idx).Item2 = DialogResult.Cancel OrElse
                                          btnDefs(idx).Item2 = DialogResult.No)
            ' dResult is declared inside the loop, so each Click lambda captures its own button's
            ' result.
            Dim dResult As DialogResult = btnDefs(idx).Item2

            Dim btn = New Button With {
                .Text = btnDefs(idx).Item1,
                .FlatStyle = FlatStyle.Flat,
                .Font = New Font("Courier New", 10, FontStyle.Bold),
                .Location = New Point(btnStartX + idx * (btnW + btnGap), btnY),
                .Size = New Size(btnW, 30),
                .TabStop = True
            }
            btn.FlatAppearance.BorderSize = 1
            btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(60, 38, 0)

            ' Only the first definition gets the filled amber style and becomes AcceptButton, so
            ' Enter picks Yes or OK; the other buttons are drawn outlined.
            If isFirst Then
                btn.BackColor = Amber : btn.ForeColor = Dark
                btn.FlatAppearance.BorderColor = Amber
                acceptBtn = btn
            Else
                btn.BackColor = BgColor : btn.ForeColor = AmberDim
                btn.FlatAppearance.BorderColor = BarLine
            End If

            ' With YesNoCancel the Cancel button overwrites No here, so CancelButton ends up as
            ' the last No or Cancel button in the row.
            If isCancelish Then cancelBtn = btn
            ' Storing the result on the form and then closing it is what ends ShowDialog in Show.
            AddHandler btn.Click, Sub(s2, ev)
                                      DialogResult = dResult
                                      Close()
                                  End Sub
            Controls.Add(btn)
        Next

        ' GetButtonDefs always returns at least one entry, so acceptBtn is set whenever this runs;
        ' focus is requested before the form is shown.
        If acceptBtn IsNot Nothing Then
            AcceptButton = acceptBtn
            acceptBtn.Focus()
        End If
        If cancelBtn IsNot Nothing Then
            CancelButton = cancelBtn
        End If

        ' KeyPreview lets the form see Escape whichever button has focus; the result is Cancel
        ' whatever button set was requested.
        AddHandler KeyDown, Sub(s, ev)
                                If ev.KeyCode = Keys.Escape Then
                                    ev.Handled = True
                                    DialogResult = DialogResult.Cancel
                                    Close()
                                End If
                            End Sub
    End Sub

    ''' <summary>
    ''' Returns (label, result) pairs in left-to-right display order. Any button set other than OK,
    ''' YesNo and YesNoCancel, such as OKCancel, falls back to a single OK button, so the list
    ''' always holds one to three entries.
    ''' </summary>
    Private Function GetButtonDefs(ByVal buttons As MessageBoxButtons) As List(Of (String, DialogResult))
        Dim defs As New List(Of (String, DialogResult))
        Select Case buttons
            Case MessageBoxButtons.OK
                defs.Add(("OK", DialogResult.OK))
            Case MessageBoxButtons.YesNo
                defs.Add(("YES", DialogResult.Yes))
                defs.Add(("NO", DialogResult.No))
            Case MessageBoxButtons.YesNoCancel
                defs.Add(("YES", DialogResult.Yes))
                defs.Add(("NO", DialogResult.No))
                defs.Add(("CANCEL", DialogResult.Cancel))
            Case Else
                defs.Add(("OK", DialogResult.OK))
        End Select
        Return defs
    End Function
End Class
