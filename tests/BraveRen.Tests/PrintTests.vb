''' <summary>
''' Prints a 150-line text file from the Print dialog and reads the resulting PDF back with
''' pdftotext. It checks that every line came out once, in order, over more than one page.
''' </summary>
Public Class PrintTests
    <Fact>
    Public Sub PrintSendsEveryLineInOrderAcrossPages()
        ' The stand-in printer (CUPS-PDF) writes into the PDF folder of the user's real home.
        Dim pdfDir = Path.Combine(RealHome, "PDF")
        ' PDFs already in the folder are noted, so only the new one counts.
        Dim before = If(Directory.Exists(pdfDir), Directory.GetFiles(pdfDir, "*.pdf"), {})
        Dim lines = Enumerable.Range(1, 150).Select(Function(i) $"printed line {i:D3}").ToArray()
        Dim file = Path.Combine(NewFolder(), "printout.txt")
        IO.File.WriteAllText(file, String.Join(vbLf, lines))
        Ui.Run(Sub()
                   Dim form = StartForm1(Sub(s) s.LastFilePath = file)
                   Try
                       Answer(Function(f) f.Text = "Print", Sub(dlg) CType(dlg.AcceptButton, Button).PerformClick(),
                              Sub() Press(form, Keys.Control Or Keys.P))
                   Finally
                       Quit(form)
                   End Try
               End Sub)
        Dim pdf As String = Nothing
        Dim until = DateTime.Now.AddSeconds(30)
        ' The PDF turns up some time after the form has quit, so the folder is polled every 200 ms
        ' for up to 30 s.
        While pdf Is Nothing AndAlso DateTime.Now < until
            Threading.Thread.Sleep(200)
            If Directory.Exists(pdfDir) Then pdf = Directory.GetFiles(pdfDir, "*.pdf").Except(before).FirstOrDefault()
        End While
        Assert.NotNull(pdf)
        Threading.Thread.Sleep(500)
        Dim text = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("pdftotext", $"""{pdf}"" -") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}).StandardOutput.ReadToEnd()
        ' The text is split on line feeds and form feeds. Only the printed lines are kept, so any
        ' other text on a page is ignored.
        Dim printed = text.Split({vbLf, vbFormFeed}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.StartsWith("printed line")).ToArray()
        Assert.Equal(lines, printed)
        ' One form feed ends each page.
        Assert.True(text.Count(Function(c) c = vbFormFeed) >= 2, "the text needs more than one page")
        IO.File.Delete(pdf)
    End Sub
End Class
