''' <summary>
''' A borderless, top-most 700×420 splash window centred on screen, showing title and version labels
''' above a progress bar that fills over five seconds. A 30-millisecond timer computes the fraction
''' of DURATION_MS elapsed since construction and widens the fill panel inside a fixed 600-pixel
''' track.
''' </summary>
Public Class SplashScreen
    ''' <summary>
    ''' Milliseconds the progress bar takes to go from empty to full.
    ''' </summary>
    Private Const DURATION_MS As Integer = 5000
    Private ReadOnly ClrBg         As Color = Color.FromArgb(10, 7, 0)
    Private ReadOnly ClrAmber      As Color = Color.FromArgb(255, 176, 0)
    Private ReadOnly ClrAmberDim   As Color = Color.FromArgb(200, 130, 0)
    Private ReadOnly ClrAmberFaint As Color = Color.FromArgb(155, 100, 0)
    Private ReadOnly ClrBarLine    As Color = Color.FromArgb(60, 38, 0)
    Private _fillPanel  As Panel
    Private _tmrProgress As Timer
    Private _startTime  As DateTime

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition   = FormStartPosition.CenterScreen
        Size            = New Size(700, 420)
        BackColor       = ClrBg
        ' TopMost keeps the splash above other windows while it is shown.
        TopMost         = True
        BuildContent()
    End Sub

    Private Sub BuildContent()
        ' Each label spans the full 700-pixel width with centred text, so it stays centred
        ' whatever the length of its text.
        Dim lblTitle = New Label() With {
            .Text      = "BraveRen",
            .ForeColor = ClrAmber,
            .BackColor = Color.Transparent,
            .Font      = New Font("Courier New", 44, FontStyle.Bold),
            .Location  = New Point(0, 70),
            .Size      = New Size(700, 100),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        Controls.Add(lblTitle)

        Dim lblFrom = New Label() With {
            .Text      = "From LanviRia",
            .ForeColor = ClrAmberDim,
            .BackColor = Color.Transparent,
            .Font      = New Font("Courier New", 13),
            .Location  = New Point(0, 180),
            .Size      = New Size(700, 28),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        Controls.Add(lblFrom)

        Dim lblCopyright = New Label() With {
            .Text      = "Copyright © 2026 LanviRia. All rights reserved.",
            .ForeColor = ClrAmberDim,
            .BackColor = Color.Transparent,
            .Font      = New Font("Courier New", 10),
            .Location  = New Point(0, 216),
            .Size      = New Size(700, 22),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        Controls.Add(lblCopyright)

        Dim lblVersion = New Label() With {
            .Text      = "Version 1.0   |   Released July 2026",
            .ForeColor = ClrAmberFaint,
            .BackColor = Color.Transparent,
            .Font      = New Font("Courier New", 10),
            .Location  = New Point(0, 246),
            .Size      = New Size(700, 22),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        Controls.Add(lblVersion)

        ' The 600-pixel track starts at x = 50, leaving 50-pixel margins on each side of the
        ' 700-pixel form.
        Dim barTrack = New Panel() With {
            .BackColor = ClrAmberFaint,
            .Location  = New Point(50, 365),
            .Size      = New Size(600, 6)
        }
        Controls.Add(barTrack)

        ' The fill is a child of the track, so its location is relative to the track, and it grows
        ' from the track's left edge starting at zero width.
        _fillPanel = New Panel() With {
            .BackColor = ClrAmber,
            .Location  = New Point(0, 0),
            .Size      = New Size(0, 6)
        }
        barTrack.Controls.Add(_fillPanel)

        AddHandler Me.Paint, Sub(s, ev)
            Using pen As New Pen(ClrBarLine)
                ev.Graphics.DrawRectangle(pen, 0, 0, Me.Width - 1, Me.Height - 1)
            End Using
        End Sub

        ' The start time is taken during construction, not when the form is first shown, so any
        ' delay before showing counts toward the five seconds.
        _startTime   = DateTime.Now
        ' This is a Windows Forms timer, so Tick runs on the UI thread and the handler can set the
        ' panel's Width directly.
        _tmrProgress = New Timer() With {.Interval = 30}
        AddHandler _tmrProgress.Tick, Sub(s, ev)
            ' Example: after 2,500 ms the fraction is 0.5 and the fill is 300 pixels wide. From
            ' 5,000 ms on, Math.Min holds the fraction at 1, so the width stays at 600.
            Dim frac As Double = Math.Min(1.0, (DateTime.Now - _startTime).TotalMilliseconds / DURATION_MS)
            _fillPanel.Width = CInt(600 * frac)
        End Sub
        _tmrProgress.Start()
    End Sub
End Class
