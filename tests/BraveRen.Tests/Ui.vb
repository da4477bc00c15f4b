Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Runtime.ExceptionServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the tests' forms on one UI thread, as the program does, and drives them as a user would:
''' keys through the form's KeyDown, dialogs answered by clicking their buttons.
''' </summary>
Friend Module Ui
    ''' <summary>
    ''' The user's home before the tests moved HOME and XDG_CONFIG_HOME to a temporary folder.
    ''' </summary>
    Public ReadOnly RealHome As String = Environment.GetEnvironmentVariable("HOME")
    Public ReadOnly TempRoot As String = MakeTempRoot()
    Private ReadOnly Jobs As New BlockingCollection(Of Action)()
    Private ReadOnly UiThread As Threading.Thread = StartUiThread()

    Private Function MakeTempRoot() As String
        Dim root = Path.Combine(Path.GetTempPath(), "braveren-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(root)
        Environment.SetEnvironmentVariable("HOME", root)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(root, "config"))
        Return root
    End Function

    Private Function StartUiThread() As Threading.Thread
        Dim t As New Threading.Thread(Sub()
                                For Each job In Jobs.GetConsumingEnumerable()
                                    job()
                                Next
                            End Sub) With {.IsBackground = True}
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
        Return t
    End Function

    Public Sub Run(body As Action)
        Dim failure As ExceptionDispatchInfo = Nothing
        Using done As New Threading.ManualResetEventSlim()
            Jobs.Add(Sub()
                         Try
                             body()
                         Catch ex As Exception
                             failure = ExceptionDispatchInfo.Capture(ex)
                         Finally
                             done.Set()
                         End Try
                     End Sub)
            done.Wait()
        End Using
        failure?.Throw()
    End Sub

    Public Function NewFolder() As String
        Dim dir = Path.Combine(TempRoot, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    Public Sub Pump(ms As Integer)
        Dim until = DateTime.Now.AddMilliseconds(ms)
        While DateTime.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    Public Function WaitFor(condition As Func(Of Boolean), Optional timeoutMs As Integer = 8000) As Boolean
        Dim until = DateTime.Now.AddMilliseconds(timeoutMs)
        While DateTime.Now < until
            Application.DoEvents()
            If condition() Then Return True
            Threading.Thread.Sleep(10)
        End While
        Return condition()
    End Function

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Public Function Field(Of T)(obj As Object, name As String) As T
        Return CType(obj.GetType().GetField(name, Flags).GetValue(obj), T)
    End Function

    Public Sub Press(target As Control, keys As Keys)
        GetType(Control).GetMethod("OnKeyDown", Flags).Invoke(target, {New KeyEventArgs(keys)})
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Types keys (SendKeys codes) into target through Mono's own keyboard input: key messages
    ''' and the characters the message loop makes of them. SendKeys alone sends to the window
    ''' manager's active window, and the tests' display has no window manager.
    ''' </summary>
    Public Sub Type(target As Control, keys As String)
        target.Focus()
        Dim statics = BindingFlags.NonPublic Or BindingFlags.Static
        GetType(SendKeys).GetMethod("Parse", statics).Invoke(Nothing, {keys})
        Dim queue = CType(GetType(SendKeys).GetField("keys", statics).GetValue(Nothing), Collections.Queue)
        GetType(SendKeys).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethod("SendInput", statics).Invoke(Nothing, {target.Handle, queue})
        queue.Clear()
        Pump(100)
    End Sub

    ''' <summary>
    ''' Fires a WinForms timer's Tick through the handlers the form attached to it.
    ''' </summary>
    Public Sub Tick(timer As Timer)
        GetType(Timer).GetMethod("OnTick", Flags).Invoke(timer, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' While during runs, the first visible form that matches gets reply.
    ''' </summary>
    Public Sub Answer(match As Func(Of Form, Boolean), reply As Action(Of Form), during As Action)
        Dim answered = False
        Dim failure As ExceptionDispatchInfo = Nothing
        Using poll As New Timer() With {.Interval = 50}
            AddHandler poll.Tick, Sub(s, e)
                                      Dim dlg = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso match(f))
                                      If dlg Is Nothing OrElse answered Then Exit Sub
                                      answered = True
                                      poll.Stop()
                                      Try
                                          reply(dlg)
                                      Catch ex As Exception
                                          ' A failed check closes the dialog so the test ends.
                                          failure = ExceptionDispatchInfo.Capture(ex)
                                          dlg.Close()
                                      End Try
                                  End Sub
            poll.Start()
            during()
        End Using
        failure?.Throw()
    End Sub

    Public Sub Answer(Of T As Form)(reply As Action(Of T), during As Action)
        Answer(Function(f) TypeOf f Is T, Sub(f) reply(CType(f, T)), during)
    End Sub

    Public Function Find(Of T As Control)(parent As Control, Optional text As String = Nothing) As T
        For Each c As Control In parent.Controls
            If TypeOf c Is T AndAlso (text Is Nothing OrElse c.Text = text) Then Return CType(c, T)
            Dim inner = Find(Of T)(c, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    Public Sub Click(parent As Control, text As String)
        Find(Of Button)(parent, text).PerformClick()
    End Sub

    ''' <summary>
    ''' Answers the next RetroMsgBox with the button labelled buttonText while during runs, and
    ''' returns the message it showed, or Nothing when none opened.
    ''' </summary>
    Public Function Reply(buttonText As String, during As Action) As String
        Dim message As String = Nothing
        Answer(Of RetroMsgBox)(Sub(box)
                                   message = String.Join(" ", box.Controls.OfType(Of Label)().Select(Function(l) l.Text))
                                   Click(box, buttonText)
                               End Sub, during)
        Return message
    End Function

    ''' <summary>
    ''' Saves the settings the program will load, then opens Form1 as the program's main form.
    ''' Blackout is off unless prepare turns it on, so a second screen stays untouched. The next
    ''' start keeps the settings the last form left.
    ''' </summary>
    Public Function StartForm1(Optional prepare As Action(Of AppSettings) = Nothing, Optional nextStart As Boolean = False) As Form1
        If Not nextStart Then
            Dim settings As New AppSettings() With {.MultiMonitorBlackout = False}
            prepare?.Invoke(settings)
            settings.Save()
        End If
        Dim form As New Form1()
        form.Show()
        Pump(100)
        Return form
    End Function

    ''' <summary>
    ''' Runs body on the UI thread against a freshly started Form1, which is closed afterwards.
    ''' </summary>
    Public Sub WithForm1(body As Action(Of Form1), Optional prepare As Action(Of AppSettings) = Nothing, Optional nextStart As Boolean = False)
        Run(Sub()
                Dim form = StartForm1(prepare, nextStart)
                Try
                    body(form)
                Finally
                    Quit(form)
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' Closes the form, discarding unsaved work if it asks.
    ''' </summary>
    Public Sub Quit(form As Form1)
        If form.IsDisposed Then Exit Sub
        Reply("NO", Sub() form.Close())
        form.Dispose()
    End Sub

    Public Function Editor(form As Form1) As RichTextBox
        Return Field(Of RichTextBox)(form, "txtEditor")
    End Function

    Public Function LabelText(form As Form1, name As String) As String
        Return Field(Of Label)(form, name).Text
    End Function
End Module
