''' <summary>
''' Checks that the splash screen's bar fills over time, and that Form1 on start-up reopens the
''' remembered file and keeps its status bar current. Each test body runs on the shared UI thread
''' through the Ui helpers. The Form1 tests save settings first, then start the form and read its
''' private controls by field name. Labels are polled with WaitFor rather than read once.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub SplashBarFillsOverFiveSeconds()
        Ui.Run(Sub()
                   Using splash As New SplashScreen()
                       splash.Show()
                       ' _fillPanel is private, so it is read by reflection, and its Width shows
                       ' how far the bar has filled.
                       Dim fill = Field(Of Panel)(splash, "_fillPanel")
                       Pump(2500)
                       ' Halfway through five seconds the bar should be near half of 600, and the
                       ' range leaves slack for timing.
                       Assert.InRange(fill.Width, 200, 450)
                       Pump(3000)
                       ' By 5.5 seconds the bar is full at 600.
                       Assert.Equal(600, fill.Width)
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub StartReopensTheLastFileOrShowsTheGuide()
        Dim file = Path.Combine(NewFolder(), "notes.txt")
        IO.File.WriteAllText(file, "remembered text")
        ' The second lambda sets LastFilePath in the settings saved before Form1 starts, so the
        ' form opens that file at start-up.
        WithForm1(Sub(form)
                      Assert.Equal("remembered text", Editor(form).Text)
                      Assert.Equal("[ notes.txt ]", LabelText(form, "lblFilename"))
                  End Sub, Sub(s) s.LastFilePath = file)
        ' A remembered file that is gone falls back to the guide.
        IO.File.Delete(file)
        WithForm1(Sub(form)
                      Assert.Contains("Getting Started Guide", Editor(form).Text)
                      Assert.Equal("[ UNTITLED ]", LabelText(form, "lblFilename"))
                  End Sub, Sub(s) s.LastFilePath = file)
    End Sub

    <Fact>
    Public Sub TypingMarksModifiedAndUpdatesTheStatusBar()
        WithForm1(Sub(form)
                      Dim ed = Editor(form)
                      Assert.Equal("", LabelText(form, "lblModified"))
                      ' 25 lines of 10 words plus "abc" give 251 words on 26 lines.
                      ed.Text = String.Join(vbLf, Enumerable.Repeat("a b c d e f g h i j", 25)) & vbLf & "abc"
                      Assert.Equal("[modified]", LabelText(form, "lblModified"))
                      ' 250 words a page, rounded up: 251 words are two pages.
                      Assert.True(WaitFor(Function() LabelText(form, "lblWords") = "Words: 251"), LabelText(form, "lblWords"))
                      Assert.Equal("Pg 2", LabelText(form, "lblPages"))
                      ' The caret goes before the final "c" of "abc", which is column 3 counting
                      ' from 1.
                      ed.Select(ed.TextLength - 1, 0)
                      Assert.True(WaitFor(Function() LabelText(form, "lblLineCol") = "Ln 26  Col 3"), LabelText(form, "lblLineCol"))
                      Reply("NO", Sub() Press(form, Keys.Control Or Keys.N))
                      Assert.True(WaitFor(Function() LabelText(form, "lblLineCol") = "Ln 1  Col 1"), LabelText(form, "lblLineCol"))
                  End Sub)
    End Sub

    <Fact>
    Public Sub PastAMillionCharactersTheCountsAreEstimates()
        WithForm1(Sub(form)
                      ' 1,099,999 characters at 5.5 a word estimate 200,000 words on 800 pages.
                      Editor(form).Text = String.Join(vbLf, Enumerable.Repeat(New String("x"c, 99), 11000))
                      Assert.True(WaitFor(Function() LabelText(form, "lblWords") = "~200k words"), LabelText(form, "lblWords"))
                      Assert.Equal("~Pg 800", LabelText(form, "lblPages"))
                  End Sub)
    End Sub
End Class
