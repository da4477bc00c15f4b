Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' Covers opening, saving and closing documents: the unsaved-changes questions, the Open and Save
''' dialogs, each save format, autosave, and how the message box maps Enter and Escape to answers.
''' </summary>
Public Class FileTests
    ''' <summary>
    ''' Runs body against Form1 started with file, holding text, as the file it reopens.
    ''' </summary>
    Private Shared Sub WithFile(file As String, text As String, body As Action(Of Form1))
        ' The file is written before Form1 starts, and LastFilePath makes that start reopen it.
        IO.File.WriteAllText(file, text)
        WithForm1(body, Sub(s) s.LastFilePath = file)
    End Sub

    Private Shared Function Names(dlg As RetroOpenDialog) As String()
        ' The dialog's private entries list is read by reflection. Each entry's Name field is the
        ' shown text, trimmed of surrounding spaces.
        Return Field(Of IEnumerable)(dlg, "entries").Cast(Of Object)().
            Select(Function(e) CStr(e.GetType().GetField("Name").GetValue(e)).Trim()).ToArray()
    End Function

    ''' <summary>
    ''' Opens the Open dialog with Ctrl+O and presses Down the given number of times before Enter.
    ''' With the listing up, [sub], a.txt, b.rtf, c.docx, four downs from the first row reach c.docx
    ''' and three reach b.rtf.
    ''' </summary>
    Private Shared Sub OpenEntry(form As Form1, downs As Integer)
        Answer(Of RetroOpenDialog)(Sub(dlg)
                                       Dim list = Field(Of Panel)(dlg, "listPanel")
                                       For i = 1 To downs : Press(list, Keys.Down) : Next
                                       Press(list, Keys.Enter)
                                   End Sub, Sub() Press(form, Keys.Control Or Keys.O))
    End Sub

    <Fact>
    Public Sub NewAsksToSaveUnsavedChanges()
        Dim file = Path.Combine(NewFolder(), "a.txt")
        WithFile(file, "first", Sub(form)
                                    Dim ed = Editor(form)
                                    ed.AppendText(" second")
                                    ' CANCEL keeps the edited text. YES saves it to the file
                                    ' before clearing. NO throws the edit away and leaves no
                                    ' modified mark.
                                    Assert.Contains("unsaved changes", Reply("CANCEL", Sub() Press(form, Keys.Control Or Keys.N)))
                                    Assert.Equal("first second", ed.Text)
                                    Reply("YES", Sub() Press(form, Keys.Control Or Keys.N))
                                    Assert.Equal("first second", IO.File.ReadAllText(file))
                                    Assert.Equal("", ed.Text)
                                    ' Still the new document once the save's flash is over.
                                    Pump(1300)
                                    Assert.Equal("[ UNTITLED ]", LabelText(form, "lblFilename"))
                                    ed.AppendText("thrown away")
                                    Reply("NO", Sub() Press(form, Keys.Control Or Keys.N))
                                    Assert.Equal("", ed.Text)
                                    Assert.Equal("", LabelText(form, "lblModified"))
                                End Sub)
    End Sub

    <Fact>
    Public Sub OpenDialogListsDocumentsGoesUpAndOpens()
        Dim dir = NewFolder()
        Directory.CreateDirectory(Path.Combine(dir, "sub"))
        ' The same RTF goes into three files, but only b.rtf may be listed, because skip.pdf and
        ' the file with no extension are left out. The folder comes after the up entry and before
        ' the files.
        For Each name In {"b.rtf", "skip.pdf", "skip"}
            IO.File.WriteAllText(Path.Combine(dir, name), "{\rtf1\ansi{\colortbl;\red220\green55\blue55;}\cf1 red\cf0  plain\par}")
        Next
        Using doc = WordprocessingDocument.Create(Path.Combine(dir, "c.docx"), DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            doc.AddMainDocumentPart().Document = New W.Document(New W.Body(
                New W.Paragraph(New W.Run(New W.Text("line one"))), New W.Paragraph(New W.Run(New W.Text("line two")))))
        End Using
        WithFile(Path.Combine(dir, "a.txt"), "plain text",
                 Sub(form)
                     Assert.Equal("plain text", Editor(form).Text)
                     Answer(Of RetroOpenDialog)(Sub(dlg)
                                                    Assert.Equal({"▲  ..  (up)", "▶  [sub]", "a.txt", "b.rtf", "c.docx"}, Names(dlg))
                                                    ' Backspace goes up to the parent folder, where the
                                                    ' test folder appears as a bracketed entry.
                                                    Press(Field(Of Panel)(dlg, "listPanel"), Keys.Back)
                                                    Assert.Contains("▶  [" & Path.GetFileName(dir) & "]", Names(dlg))
                                                    Press(dlg, Keys.Escape)
                                                End Sub, Sub() Press(form, Keys.Control Or Keys.O))
                     Assert.Equal("plain text", Editor(form).Text)
                     OpenEntry(form, 4)
                     ' Each Word paragraph becomes a line ending in a break. Carriage returns are
                     ' removed so either line ending passes.
                     Assert.Equal("line one" & vbLf & "line two" & vbLf, Editor(form).Text.Replace(vbCr, ""))
                     Assert.Equal("[ c.docx ]", LabelText(form, "lblFilename"))
                     OpenEntry(form, 3)
                     Dim ed = Editor(form)
                     Assert.Equal("red plain", ed.Text.TrimEnd())
                     ed.Select(0, 3)
                     ' Colour 1 of the RTF colour table, 220, 55, 55, reaches the text, and
                     ' opening a file leaves the document unmodified.
                     Assert.Equal(Color.FromArgb(220, 55, 55).ToArgb(), ed.SelectionColor.ToArgb())
                     Assert.Equal("", LabelText(form, "lblModified"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub SaveAsWritesEachFormatAndTheLastIsReopened()
        Dim dir = NewFolder()
        WithFile(Path.Combine(dir, "a.txt"), "one" & vbLf & "  two",
                 Sub(form)
                     ' Saves as out in each format in turn. The last one, DOCX, becomes the
                     ' current file and the one the next start reopens. The label shows [ SAVED ]
                     ' first and the file name only later.
                     For Each fmt In {"RTF", "TXT", "DOCX"}
                         Answer(Of RetroSaveDialog)(Sub(dlg)
                                                        Find(Of TextBox)(dlg).Text = "out"
                                                        Click(dlg, fmt)
                                                        Click(dlg, "SAVE")
                                                    End Sub, Sub() Press(form, Keys.Control Or Keys.Shift Or Keys.S))
                     Next
                     Assert.Equal("[ SAVED ]", LabelText(form, "lblFilename"))
                     Assert.Matches("^Last save: \d\d:\d\d:\d\d$", LabelText(form, "lblLastSaved"))
                     Assert.True(WaitFor(Function() LabelText(form, "lblFilename") = "[ out.docx ]"))
                     Assert.StartsWith("{\rtf", IO.File.ReadAllText(Path.Combine(dir, "out.rtf")))
                     ' TXT keeps the line feed and the leading spaces as they were.
                     Assert.Equal("one" & vbLf & "  two", IO.File.ReadAllText(Path.Combine(dir, "out.txt")))
                 End Sub)
        WithForm1(Sub(form)
                      Assert.Equal("[ out.docx ]", LabelText(form, "lblFilename"))
                      ' The reopened DOCX gives each paragraph a trailing break.
                      Assert.Equal("one" & vbLf & "  two" & vbLf, Editor(form).Text.Replace(vbCr, ""))
                  End Sub, nextStart:=True)
    End Sub

    <Fact>
    Public Sub SaveDialogWantsANameAndAsksBeforeOverwriting()
        Dim dir = NewFolder()
        Dim existing = Path.Combine(dir, "existing.txt")
        IO.File.WriteAllText(existing, "old")
        WithFile(Path.Combine(dir, "a.txt"), "new text",
                 Sub(form)
                     ' The overwrite question comes from inside the save dialog, so Reply wraps
                     ' the whole exchange and returns the question's text. Answering NO must leave
                     ' both files and the current name unchanged.
                     Dim message = Reply("NO", Sub()
                                                   Answer(Of RetroSaveDialog)(Sub(dlg)
                                                                                  Dim name = Find(Of TextBox)(dlg)
                                                                                  ' A name of spaces only is refused with a message,
                                                                                  ' and the dialog stays open. The name existing is
                                                                                  ' then taken as existing.txt.
                                                                                  name.Text = "  "
                                                                                  Click(dlg, "SAVE")
                                                                                  Assert.True(dlg.Visible)
                                                                                  Assert.NotNull(Find(Of Label)(dlg, "  Please enter a filename."))
                                                                                  name.Text = "existing"
                                                                                  Click(dlg, "SAVE")
                                                                              End Sub, Sub() Press(form, Keys.Control Or Keys.Shift Or Keys.S))
                                               End Sub)
                     Assert.Contains("'existing.txt' already exists.", message)
                     Assert.Equal("old", IO.File.ReadAllText(existing))
                     Assert.Equal("[ a.txt ]", LabelText(form, "lblFilename"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub AutosaveWritesOnlyANamedModifiedDocument()
        Dim dir = NewFolder()
        Dim file = Path.Combine(dir, "a.txt")
        WithFile(file, "draft", Sub(form)
                                    Assert.Equal("AUTO: 5m", LabelText(form, "lblAutoSave"))
                                    Dim timer = Field(Of Timer)(form, "tmrAutoSave")
                                    Assert.True(timer.Enabled)
                                    ' 5 minutes is 5 × 60 × 1000 = 300000 ms.
                                    Assert.Equal(300000, timer.Interval)
                                    Editor(form).AppendText(" more")
                                    ' Tick runs the autosave now instead of after the interval.
                                    Tick(timer)
                                    Assert.Equal("draft more", IO.File.ReadAllText(file))
                                    Assert.Equal("", LabelText(form, "lblModified"))
                                    Press(form, Keys.Control Or Keys.N)
                                    Editor(form).AppendText("untitled work")
                                    ' An untitled document is not autosaved: it stays modified,
                                    ' and the folder still holds only a.txt.
                                    Tick(timer)
                                    Assert.Equal("[modified]", LabelText(form, "lblModified"))
                                    Assert.Single(Directory.GetFiles(dir))
                                End Sub)
    End Sub

    <Fact>
    Public Sub QuitAsksToSaveAndCancelStays()
        WithFile(Path.Combine(NewFolder(), "a.txt"), "text",
                 Sub(form)
                     Editor(form).AppendText(" unsaved")
                     ' CANCEL keeps the window open. NO quits without saving, which may leave the
                     ' form disposed or only hidden.
                     Assert.Equal("Save before quitting?", Reply("CANCEL", Sub() Press(form, Keys.Control Or Keys.Q)))
                     Assert.True(form.Visible)
                     Assert.Equal("Save before quitting?", Reply("NO", Sub() Press(form, Keys.Control Or Keys.Q)))
                     Assert.True(form.IsDisposed OrElse Not form.Visible)
                 End Sub)
    End Sub

    <Fact>
    Public Sub MessageBoxEnterGivesTheFirstButtonAndEscapeCancel()
        Ui.Run(Sub()
                   ' ProcessDialogKey is protected, so it is called by reflection to deliver Enter
                   ' and Escape. Enter must give the first button, Yes, and Escape must give
                   ' Cancel.
                   Dim dialogKey = GetType(Form).GetMethod("ProcessDialogKey", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                   For Each key In {Keys.Enter, Keys.Escape}
                       Dim result As DialogResult
                       Answer(Of RetroMsgBox)(Sub(box) dialogKey.Invoke(box, {key}),
                                              Sub() result = RetroMsgBox.Show(Nothing, "Question?", "BraveRen", MessageBoxButtons.YesNoCancel))
                       Assert.Equal(If(key = Keys.Enter, DialogResult.Yes, DialogResult.Cancel), result)
                   Next
               End Sub)
    End Sub
End Class
