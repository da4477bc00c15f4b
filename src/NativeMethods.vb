' Declares the Win32 user32 and gdi32 entry points, message codes and the RECT layout used by the
' application's native calls. Edit-control messages, window show/hide and the caret functions
' share these declarations; each function binds one exported name through its EntryPoint.
Imports System.Runtime.InteropServices

''' <summary>
''' Sequential layout keeps the fields in the native Left, Top, Right, Bottom order, so a RECT can
''' be handed to user32 by reference.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Friend Structure RECT
    Public Left As Integer
    Public Top As Integer
    Public Right As Integer
    Public Bottom As Integer
End Structure

Friend Module NativeMethods
    ''' <summary>
    ''' lParam is ByRef, so the native side receives a pointer to the RECT, which rectangle-carrying
    ''' messages such as EM_SETRECT expect.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Public Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As Integer, ByRef lParam As RECT) As IntPtr
    End Function

    Public Const EM_SETRECT As Integer = &HB3

    Public Const EM_GETLINECOUNT As Integer = &HBA
    Public Const EM_GETFIRSTVISIBLELINE As Integer = &HCE
    Public Const EM_LINESCROLL As Integer = &HB6
    Public Const WM_VSCROLL As Integer = &H115
    Public Const SB_PAGEUP As Integer = 2
    Public Const SB_PAGEDOWN As Integer = 3

    ''' <summary>
    ''' This overload binds the wide-character export directly and passes lParam as a plain integer,
    ''' for messages whose arguments are numbers rather than pointers.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessageW")>
    Public Function SendMsg(hWnd As IntPtr, msg As Integer, wParam As Integer, lParam As Integer) As Integer
    End Function

    ''' <summary>
    ''' SetLastError lets a caller read Marshal.GetLastWin32Error when the returned handle is
    ''' IntPtr.Zero.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="FindWindow", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Function FindWindow(lpClassName As String, lpWindowName As String) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="ShowWindow")>
    Public Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean
    End Function


    ''' <summary>
    ''' Values for the nCmdShow argument of ShowWindow.
    ''' </summary>
    Public Const SW_HIDE As Integer = 0
    Public Const SW_SHOW As Integer = 5

    ' ── Windows Caret API ───────────────────────────────────────────────────────
    ''' <summary>
    ''' A new caret starts hidden until ShowCaret is called. hBitmap IntPtr.Zero gives a solid
    ''' caret.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="CreateCaret")>
    Public Function CreateCaret(hWnd As IntPtr, hBitmap As IntPtr, nWidth As Integer, nHeight As Integer) As Boolean
    End Function
    ''' <summary>
    ''' DestroyCaret takes no window handle; it removes the caret owned by the calling thread.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="DestroyCaret")>
    Public Function DestroyCaret() As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="ShowCaret")>
    Public Function ShowCaret(hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Frees a GDI handle, such as a bitmap that was passed to CreateCaret.
    ''' </summary>
    <DllImport("gdi32.dll", EntryPoint:="DeleteObject")>
    Public Function DeleteObject(hObject As IntPtr) As Boolean
    End Function


End Module
