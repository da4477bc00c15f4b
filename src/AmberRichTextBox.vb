''' <summary>
''' The editor. Its caret is drawn in the mode's colour, amber in Writer Mode and green in Editor
''' Mode, and it tells its owner when the text scrolls vertically.
''' </summary>
Friend Class AmberRichTextBox
    Inherits RichTextBox

    Private Const WM_MOUSEWHEEL As Integer = &H20A
    Private ReadOnly ClrAmber As Color = Color.FromArgb(255, 176, 0)
    Private ReadOnly ClrEditorGreen As Color = Color.FromArgb(0, 210, 90)
    Private _editorMode As Boolean = False
    ''' <summary>
    ''' GDI handle of the current caret bitmap, or IntPtr.Zero when no caret of ours exists.
    ''' </summary>
    Private _caretBitmap As IntPtr = IntPtr.Zero

    Public Event ScrollChanged As EventHandler

    ''' <summary>
    ''' A change recolours the caret at once when the editor has focus.
    ''' </summary>
    Public Property EditorMode As Boolean
        Get
            Return _editorMode
        End Get
        Set(value As Boolean)
            _editorMode = value
            If Focused Then MakeCaret()
        End Set
    End Property

    ''' <summary>
    ''' The base handler lets the control create its own caret first; this one replaces it.
    ''' </summary>
    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e)
        MakeCaret()
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        DropCaret()
        MyBase.OnLostFocus(e)
    End Sub

    Protected Overrides Sub OnVScroll(e As EventArgs)
        MyBase.OnVScroll(e)
        RaiseEvent ScrollChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Scroll messages sent to the control, such as the custom scrollbar's page jumps, and the
    ''' mouse wheel also scroll the text.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
        If m.Msg = NativeMethods.WM_VSCROLL OrElse m.Msg = WM_MOUSEWHEEL OrElse m.Msg = NativeMethods.EM_LINESCROLL Then
            RaiseEvent ScrollChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' A 2 px wide caret as tall as a line of the current font, in the mode's colour. Any caret of
    ''' ours is destroyed first, so its bitmap is freed before it is replaced.
    ''' </summary>
    Private Sub MakeCaret()
        DropCaret()
        Using bmp As New Bitmap(2, Font.Height)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(If(_editorMode, ClrEditorGreen, ClrAmber))
            End Using
            _caretBitmap = bmp.GetHbitmap()
        End Using
        NativeMethods.CreateCaret(Handle, _caretBitmap, 2, Font.Height)
        NativeMethods.ShowCaret(Handle)
    End Sub

    Private Sub DropCaret()
        If _caretBitmap = IntPtr.Zero Then Exit Sub
        NativeMethods.DestroyCaret()
        NativeMethods.DeleteObject(_caretBitmap)
        _caretBitmap = IntPtr.Zero
    End Sub
End Class
