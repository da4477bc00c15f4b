''' <summary>
''' Exercises Editor Mode, which F12 turns on and off: its green look and status labels, spell
''' checking with its suggestion panel, find and replace, a recheck queued by scrolling, and the F1
''' quick reference. Most tests begin on a fresh document through WithEditorMode. Spell-check
''' results appear after a delay, so they are awaited with WaitFor. Colours are compared as ARGB
''' integers.
''' </summary>
Public Class EditorModeTests
    ''' <summary>
    ''' Red is the colour of text written in Editor Mode, and SpellErr is the dark background laid
    ''' behind a misspelt word.
    ''' </summary>
    Private Shared ReadOnly Red As Integer = Color.FromArgb(220, 55, 55).ToArgb()
    Private Shared ReadOnly SpellErr As Integer = Color.FromArgb(70, 0, 0).ToArgb()

    ''' <summary>
    ''' Runs body against a new, empty document in Editor Mode, with text typed at the caret a key
    ''' at a time, or pasted at once.
    ''' </summary>
    Private Shared Sub WithEditorMode(text As String, body As Action(Of Form1), Optional paste As Boolean = False)
        WithForm1(Sub(form)
                      Press(form, Keys.Control Or Keys.N)
                      Press(form, Keys.F12)
                      Assert.True(WaitFor(Function() Field(Of Boolean)(form, "_editorMode")))
                      ' Pasting sets the whole text as one selection. Otherwise each character
                      ' goes in as its own edit, and 70 ms are pumped after each so the form
                      ' handles every change as it would a key.
                      For Each typed In If(paste, {text}, text.Select(Function(c) c.ToString()))
                          Editor(form).SelectedText = typed
                          Pump(70)
                      Next
                      body(form)
                  End Sub)
    End Sub

    ''' <summary>
    ''' Leaves the range selected, so a caller that checks the caret afterwards must reselect first.
    ''' </summary>
    Private Shared Function BackAt(ed As RichTextBox, start As Integer, length As Integer) As Integer
        ed.Select(start, length)
        Return ed.SelectionBackColor.ToArgb()
    End Function

    <Fact>
    Public Sub F12SwitchesToTheGreenEditorModeAndBack()
        WithEditorMode("Teh cat",
                       Sub(form)
                      Dim ed = Editor(form)
                      Assert.Equal("[ UNTITLED ]  [ EDITOR ]", LabelText(form, "lblFilename"))
                      Assert.Equal(Color.FromArgb(0, 10, 4), ed.BackColor)
                      Assert.True(Field(Of Panel)(form, "pnlSpell").Visible)
                      Assert.True(WaitFor(Function() LabelText(form, "lblSpellWord") = " Teh"))
                      ' Teh covers offsets 0 to 3 and carries the error background. Cat at 4 to 7
                      ' was typed in Editor Mode and is red.
                      Assert.Equal(SpellErr, BackAt(ed, 0, 3))
                      ed.Select(4, 3)
                      Assert.Equal(Red, ed.SelectionColor.ToArgb())
                      Press(form, Keys.F12)
                      Assert.True(WaitFor(Function() Not Field(Of Boolean)(form, "_editorMode")))
                      Assert.Equal(Color.FromArgb(10, 7, 0), ed.BackColor)
                      ' The revision marks stay red through the switch.
                      ed.Select(4, 3)
                      Assert.Equal(Red, ed.SelectionColor.ToArgb())
                      Assert.False(Field(Of Panel)(form, "pnlSpell").Visible)
                      Assert.Equal("[ UNTITLED ]", LabelText(form, "lblFilename"))
                      ' Back in Writer Mode the error background gives way to the Writer
                      ' background, while the red text stays.
                      Assert.Equal(Color.FromArgb(10, 7, 0).ToArgb(), BackAt(ed, 0, 3))
                       End Sub)
    End Sub

    <Fact>
    Public Sub FindWrapsAndReplaceActsOnTheMatchOrOnAll()
        WithEditorMode("Cat cat CAT dog",
                       Sub(form)
                      Dim ed = Editor(form)
                      Dim find = Field(Of TextBox)(form, "txtFind")
                      Dim status = Function() LabelText(form, "lblFindStatus")
                      Press(form, Keys.Control Or Keys.F)
                      Assert.True(Field(Of Panel)(form, "pnlFind").Visible)
                      ' Find ignores case, so cat first matches Cat at 0. F3 then steps to 4 and
                      ' to CAT at 8. A third F3 finds nothing after 8 and wraps back to 0.
                      find.Text = "cat"
                      Press(find, Keys.Enter)
                      Assert.Equal({0, 3}, {ed.SelectionStart, ed.SelectionLength})
                      Press(form, Keys.F3)
                      Press(form, Keys.F3)
                      Assert.Equal(8, ed.SelectionStart)
                      Assert.Equal("  Found", status())
                      Press(form, Keys.F3)
                      Assert.Equal(0, ed.SelectionStart)
                      Assert.Equal("  Wrapped", status())
                      ' Ctrl+H replaces the selected match only, then finds the next. Typed into the
                      ' Replace box, the key's backspace character must not reach it.
                      Dim replace = Field(Of TextBox)(form, "txtReplace")
                      replace.Text = "dog"
                      ' ^h is Ctrl+H typed in the Replace box. The selected Cat at 0 becomes dog,
                      ' and the next match, cat at 4, is selected.
                      Type(replace, "^h")
                      Assert.Equal("dog cat CAT dog", ed.Text)
                      Assert.Equal("dog", replace.Text)
                      Assert.Equal(4, ed.SelectionStart)
                      ' Replace all ignores case; the count holds for longer and equal replacements.
                      replace.Text = "bird"
                      ' Ctrl+Shift+H in the Find box replaces cat at 4 and CAT at 8. The first,
                      ' longer replacement moves CAT to 9, and the count must still come out at 2.
                      ' DOG to cow below checks an equal-length replacement.
                      Type(find, "^+h")
                      Assert.Equal("cat", find.Text)
                      Assert.Equal("dog bird bird dog", ed.Text)
                      Assert.Equal("  Replaced 2", status())
                      find.Text = "DOG"
                      Field(Of TextBox)(form, "txtReplace").Text = "cow"
                      Press(form, Keys.Control Or Keys.Shift Or Keys.H)
                      Assert.Equal("cow bird bird cow", ed.Text)
                      Assert.Equal("  Replaced 2", status())
                      Assert.Equal("[modified]", LabelText(form, "lblModified"))
                      find.Text = "zebra"
                      Press(form, Keys.F3)
                      Assert.Equal("  Not found", status())
                      Press(find, Keys.Escape)
                      Assert.False(Field(Of Panel)(form, "pnlFind").Visible)
                       End Sub)
    End Sub

    <Fact>
    Public Sub SpellCheckMarksWordsOffersSuggestionsAndIgnores()
        ' Three errors are expected: Teh, brwn and jmps. All are marked at once, since brwn at 10
        ' already has the error background before F7 moves the panel to it.
        WithForm1(Sub(form)
                      Dim ed = Editor(form)
                      Press(form, Keys.Control Or Keys.N)
                      ' Written before Editor Mode: no word is red until one is replaced.
                      ed.SelectedText = "Teh quick brwn fox jmps"
                      Press(form, Keys.F12)
                      Dim word = Function() LabelText(form, "lblSpellWord")
                      Dim count = Function() LabelText(form, "lblSpellCount")
                      Assert.True(WaitFor(Function() word() = " Teh"), word())
                      Assert.Equal("1/3", count())
                      Assert.Equal(SpellErr, BackAt(ed, 10, 4))
                      Press(form, Keys.F7)
                      Assert.Equal(" brwn", word())
                      Assert.Equal("2/3", count())
                      Dim sug = Field(Of Button())(form, "_spellSugBtns")
                      Dim button = sug.First(Function(b) b.Visible AndAlso b.Text = "brown")
                      button.PerformClick()
                      Assert.Equal("Teh quick brown fox jmps", ed.Text)
                      Assert.Equal("[modified]", LabelText(form, "lblModified"))
                      ' The caret ends just after the fix, at 10 + 5 = 15. The new word is red,
                      ' while quick at 4, untouched, keeps the Editor Mode green.
                      Assert.Equal({15, 0}, {ed.SelectionStart, ed.SelectionLength})
                      ed.Select(10, 5)
                      Assert.Equal(Red, ed.SelectionColor.ToArgb())
                      ed.Select(4, 5)
                      Assert.Equal(Color.FromArgb(0, 210, 90).ToArgb(), ed.SelectionColor.ToArgb())
                      ' The same button clicked again at once acts on the next word, at its offset.
                      Dim fix = button.Text
                      button.PerformClick()
                      Assert.Equal("Teh quick brown fox " & fix, ed.Text)
                      Assert.True(WaitFor(Function() count() = "1/1"), count())
                      ' Ignoring Teh leaves no errors, and a later lowercase teh is not flagged
                      ' either once the check has run.
                      Click(form, "IGNORE")
                      Assert.Equal("no errors", word())
                      ed.Select(ed.TextLength, 0)
                      ed.SelectedText = " teh"
                      Assert.True(WaitFor(Function() Not Field(Of Boolean)(form, "_spellCheckDirty")))
                      Assert.Equal("no errors", word())
                      ' Just over 200000 characters is more than the spell check will take.
                      ed.Text = New String("a"c, 200001)
                      Assert.True(WaitFor(Function() count() = "doc too large"), count())
                  End Sub)
    End Sub

    <Fact>
    Public Sub ScrollingTheEditorQueuesASpellCheckOfTheNewLines()
        WithEditorMode(String.Join(vbLf, Enumerable.Range(1, 200).Select(Function(i) $"line {i}")),
                       Sub(form)
                      Dim ed = Editor(form)
                      Dim dirty = GetType(Form1).GetField("_spellCheckDirty", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                      ed.Select(0, 0)
                      ed.ScrollToCaret()
                      ' As if the check of the lines in view had just run.
                      dirty.SetValue(form, False)
                      ed.Select(ed.TextLength, 0)
                      ed.ScrollToCaret()
                      Assert.True(CBool(dirty.GetValue(form)))
                       End Sub, paste:=True)
    End Sub

    <Fact>
    Public Sub F1ShowsTheQuickReferenceAndF1OrEscCloses()
        WithForm1(Sub(form)
                      ' Both F1 and Escape must close the overlay, clear the field that held it
                      ' and dispose the panel.
                      For Each closeKey In {Keys.F1, Keys.Escape}
                          Press(form, Keys.F1)
                          Dim overlay = Field(Of Panel)(form, "overlayPanel")
                          Assert.Contains("Quick Reference", overlay.Controls(0).Text)
                          Assert.Contains("Auto-save: every 5 min", overlay.Controls(0).Text)
                          Press(form, closeKey)
                          Assert.Null(Field(Of Panel)(form, "overlayPanel"))
                          Assert.True(overlay.IsDisposed)
                      Next
                  End Sub)
    End Sub
End Class
