''' <summary>
''' Borderless clock for the screen after the main one in multi-monitor blackout: the time of day
''' large, with the session time under it, updated every second.
''' </summary>
Public Class ClockForm
    Inherits Form

    Private ReadOnly ClrBg As Color = Color.FromArgb(10, 7, 0)
    Private ReadOnly ClrAmber As Color = Color.FromArgb(255, 176, 0)
    Private ReadOnly ClrAmberDim As Color = Color.FromArgb(140, 90, 0)
    Private _tmrClock As Timer

    Public Sub New(sessionStart As DateTime, screenBounds As Rectangle)
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        BackColor = ClrBg
        Bounds = screenBounds

        ' The time fills the upper half and the session time sits just under it.
        Dim lblTime As New Label() With {
            .ForeColor = ClrAmber,
            .BackColor = Color.Transparent,
            .Font = New Font("Courier New", 72, FontStyle.Bold),
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.BottomCenter
        }
        Dim lblSession As New Label() With {
            .ForeColor = ClrAmberDim,
            .BackColor = Color.Transparent,
            .Font = New Font("Courier New", 24),
            .Dock = DockStyle.Bottom,
            .Height = screenBounds.Height \ 2,
            .TextAlign = ContentAlignment.TopCenter
        }
        ' Fill is added first so it takes the space the bottom label leaves.
        Controls.Add(lblTime)
        Controls.Add(lblSession)

        Dim tick As EventHandler = Sub(s, ev)
                                       lblTime.Text = DateTime.Now.ToString("hh:mm:ss tt")
                                       ' Hours come from TotalHours, as in the main window's
                                       ' session timer.
                                       Dim session As TimeSpan = DateTime.Now - sessionStart
                                       lblSession.Text = $"SESSION  {CInt(Math.Floor(session.TotalHours))}:{session.Minutes:D2}:{session.Seconds:D2}"
                                   End Sub
        tick(Nothing, EventArgs.Empty)
        _tmrClock = New Timer() With {.Interval = 1000}
        AddHandler _tmrClock.Tick, tick
        _tmrClock.Start()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _tmrClock?.Stop()
            _tmrClock?.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
