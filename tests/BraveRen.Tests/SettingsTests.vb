''' <summary>
''' Checks that settings chosen in the F10 dialog or by the zoom keys take effect in Form1 at once,
''' are written by AppSettings and are read again on the next start. It also checks that a missing
''' or broken settings file gives the defaults.
''' </summary>
Public Class SettingsTests
    ''' <summary>
    ''' This is where AppSettings keeps its file during the tests, with the application-data folder
    ''' under Ui.TempRoot.
    ''' </summary>
    Private Shared ReadOnly SettingsFile As String =
        Path.Combine(Ui.TempRoot, "config", "BraveRen", "settings.xml")

    <Fact>
    Public Sub SettingsChosenInF10AreAppliedAndKept()
        WithForm1(Sub(form)
                      Answer(Of RetroSettingsDialog)(Sub(dlg)
                                                         Click(dlg, "20pt")
                                                         Click(dlg, "Narrow")
                                                         Click(dlg, "10 min")
                                                         Press(dlg, Keys.Escape)
                                                     End Sub, Sub() Press(form, Keys.F10))
                      Assert.Equal(20.0F, Editor(form).Font.Size)
                      Assert.Equal("20pt", LabelText(form, "lblZoom"))
                      Assert.Equal("AUTO: 10m", LabelText(form, "lblAutoSave"))
                      ' 10 minutes is 10 × 60 × 1000 = 600000 ms.
                      Assert.Equal(600000, Field(Of Timer)(form, "tmrAutoSave").Interval)
                      Dim kept = AppSettings.Load()
                      Assert.Equal(20.0F, kept.FontSize)
                      Assert.Equal("narrow", kept.PageWidth)
                      Assert.Equal(10, kept.AutoSaveMinutes)
                      ' Off stops the autosave timer.
                      Answer(Of RetroSettingsDialog)(Sub(dlg)
                                                         Click(dlg, "Off")
                                                         Press(dlg, Keys.Enter)
                                                     End Sub, Sub() Press(form, Keys.F10))
                      Assert.Equal("AUTO: OFF", LabelText(form, "lblAutoSave"))
                      Assert.False(Field(Of Timer)(form, "tmrAutoSave").Enabled)
                      Assert.Equal(0, AppSettings.Load().AutoSaveMinutes)
                  End Sub)
        ' The next start uses the kept size.
        WithForm1(Sub(form) Assert.Equal(20.0F, Editor(form).Font.Size), nextStart:=True)
    End Sub

    <Fact>
    Public Sub MissingOrCorruptSettingsGiveTheDefaults()
        Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile))
        ' Nothing means the file is deleted. A cut-off XML element and plain text both fail to
        ' deserialize, so each of the three cases must fall back to the defaults.
        For Each content In {Nothing, "<AppSettings><FontSize>big", "not xml at all"}
            If content Is Nothing Then File.Delete(SettingsFile) Else File.WriteAllText(SettingsFile, content)
            Dim s = AppSettings.Load()
            Assert.Equal(16.0F, s.FontSize)
            Assert.Equal("standard", s.PageWidth)
            Assert.Equal(5, s.AutoSaveMinutes)
            Assert.True(s.MultiMonitorBlackout)
            Assert.Equal("", s.LastFilePath)
        Next
    End Sub

    <Fact>
    Public Sub ZoomStepsTwoPointsWithinItsLimitsAndIsKept()
        WithForm1(Sub(form)
                      Press(form, Keys.Control Or Keys.Oemplus)
                      Assert.Equal(34.0F, Editor(form).Font.Size)
                      Press(form, Keys.Control Or Keys.Add)
                      Press(form, Keys.Control Or Keys.Oemplus)
                      Assert.Equal(36.0F, Editor(form).Font.Size)
                      Assert.Equal("36pt", LabelText(form, "lblZoom"))
                      Assert.Equal(36.0F, AppSettings.Load().FontSize)
                      For i = 1 To 15
                          Press(form, Keys.Control Or Keys.OemMinus)
                      Next
                      Assert.Equal(10.0F, Editor(form).Font.Size)
                      Assert.Equal(10.0F, AppSettings.Load().FontSize)
                      Press(form, Keys.Control Or Keys.D0)
                      Assert.Equal(16.0F, Editor(form).Font.Size)
                      Assert.Equal(16.0F, AppSettings.Load().FontSize)
                  End Sub, Sub(s) s.FontSize = 32)
    End Sub
End Class
