''' <summary>
''' Checks multi-monitor blackout on a display with at least three distinct screens. With the main
''' window on screen 0 and then, after F11, on screen 1, a ClockForm must cover the next screen in
''' order, black forms must cover every other screen, and the editor must keep focus. Turning
''' blackout off in the F10 dialog must then be kept in the settings and close all the extra forms.
''' </summary>
Public Class BlackoutTests
    Private Shared Function Extras() As Form()
        Return Application.OpenForms.Cast(Of Form)().Where(Function(f) Not TypeOf f Is Form1 AndAlso f.Visible).ToArray()
    End Function

    <Fact>
    Public Sub BlackoutPutsTheClockOnTheNextScreenAndBlackOnTheRest()
        Dim screens = Screen.AllScreens
        Assert.True(screens.Select(Function(sc) sc.Bounds).Distinct().Count() >= 3, "the test display needs three screens side by side")
        WithForm1(Sub(form)
                      For Each main In {0, 1}
                          Dim clock = Extras().OfType(Of ClockForm)().Single()
                          Assert.Equal(screens(main).Bounds, form.Bounds)
                          ' The next screen wraps with Mod. With three screens and main at 1, the
                          ' clock sits on (1 + 1) Mod 3 = 2, and screen (1 + 2) Mod 3 = 0 is among
                          ' the black ones.
                          Assert.Equal(screens((main + 1) Mod screens.Length).Bounds, clock.Bounds)
                          Assert.Matches("^\d\d:\d\d:\d\d [AP]M$", Find(Of Label)(clock).Text)
                          Dim black = Extras().Where(Function(f) Not TypeOf f Is ClockForm).ToArray()
                          Assert.Equal(screens.Length - 2, black.Length)
                          Assert.All(black, Sub(f) Assert.Equal(Color.Black, f.BackColor))
                          Assert.Contains(screens((main + 2) Mod screens.Length).Bounds, black.Select(Function(f) f.Bounds))
                          ' Typing still goes to the editor.
                          Assert.True(Editor(form).Focused)
                          ' F11 moves the main screen on.
                          Press(form, Keys.F11)
                      Next
                      Answer(Of RetroSettingsDialog)(Sub(dlg)
                                                         dlg.Controls.OfType(Of Button)().Last(Function(b) b.Text = "Off").PerformClick()
                                                         Press(dlg, Keys.Escape)
                                                     End Sub, Sub() Press(form, Keys.F10))
                      Assert.False(AppSettings.Load().MultiMonitorBlackout)
                      Assert.Empty(Extras())
                  End Sub, Sub(s) s.MultiMonitorBlackout = True)
    End Sub
End Class
