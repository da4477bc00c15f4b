''' <summary>
''' A focusable panel that handles navigation keys itself rather than leaving them to the dialog.
''' The constructor makes it selectable and a tab stop, IsInputKey claims Enter, arrows, paging keys
''' and Backspace, and WM_GETDLGCODE is answered with the want-arrows code.
''' </summary>
Friend Class KeyablePanel
    Inherits Panel

    Private Const WM_GETDLGCODE As Integer = &H87
    Private Const DLGC_WANTARROWS As Integer = &H1

    Public Sub New()
        SetStyle(ControlStyles.Selectable, True)
        TabStop = True
    End Sub

    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        Select Case keyData And Keys.KeyCode
            Case Keys.Enter, Keys.Up, Keys.Down, Keys.Left, Keys.Right, Keys.PageUp, Keys.PageDown, Keys.Back
                Return True
            Case Else
                Return MyBase.IsInputKey(keyData)
        End Select
    End Function

    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_GETDLGCODE Then
            m.Result = New IntPtr(DLGC_WANTARROWS)
            Return
        End If
        MyBase.WndProc(m)
    End Sub
End Class
