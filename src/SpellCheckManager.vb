' Wraps the Windows Spell Checking COM API for US English. The constructor creates the factory
' coclass and asks it for an "en-US" checker, and records success in _available. CheckText and
' GetSuggestions return empty lists while that flag is false, and Dispose releases both COM
' objects and clears the flag, so calls made afterwards also return empty lists. Every interface
' method is PreserveSig, so HRESULTs come back as integers to compare with 0 instead of being
' thrown as exceptions.
Imports System.Runtime.InteropServices

' ═══════════════════════════════════════════════════════════════════════════════
'  COM interfaces for Windows Spell Checking API
' ═══════════════════════════════════════════════════════════════════════════════
Friend Class SpellCheckManager
    Implements IDisposable

    ''' <summary>
    ''' The factory is held alongside the checker and released with it in Dispose.
    ''' </summary>
    Private _factory As ISpellCheckerFactory = Nothing
    Private _checker As ISpellChecker = Nothing
    Private _available As Boolean = False

    ' ── COM Interfaces ───────────────────────────────────────────────────────

    <ComImport>
    <Guid("00000101-0000-0000-C000-000000000046")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IEnumString
        ''' <summary>
        ''' COM dispatches by slot position, so methods must appear in native vtable order. The
        ''' interfaces here declare only a leading run of methods, which is enough for the slots
        ''' they call.
        ''' </summary>
        <PreserveSig> Function [Next](celt As UInteger, rgelt As IntPtr, <Out> ByRef pceltFetched As UInteger) As Integer
        <PreserveSig> Function Skip(celt As UInteger) As Integer
        <PreserveSig> Function Reset() As Integer
        <PreserveSig> Function Clone(<Out> ByRef ppEnum As IEnumString) As Integer
    End Interface

    <ComImport>
    <Guid("8E018A9D-2415-4677-BF08-794EA61F94BB")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface ISpellCheckerFactory
        <PreserveSig> Function get_SupportedLanguages(<Out> ByRef value As IntPtr) As Integer
        <PreserveSig> Function IsSupported(<MarshalAs(UnmanagedType.LPWStr)> languageTag As String, <Out> ByRef value As Boolean) As Integer
        <PreserveSig> Function CreateSpellChecker(<MarshalAs(UnmanagedType.LPWStr)> languageTag As String, <Out> ByRef value As ISpellChecker) As Integer
    End Interface

    <ComImport>
    <Guid("B6FD0B71-E2BC-4653-8D05-F197E412770B")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface ISpellChecker
        <PreserveSig> Function get_LanguageTag(<Out, MarshalAs(UnmanagedType.LPWStr)> ByRef value As String) As Integer
        <PreserveSig> Function Check(<MarshalAs(UnmanagedType.LPWStr)> text As String, <Out> ByRef value As IEnumSpellingError) As Integer
        <PreserveSig> Function Suggest(<MarshalAs(UnmanagedType.LPWStr)> word As String, <Out> ByRef value As IEnumString) As Integer
    End Interface

    <ComImport>
    <Guid("803E3BD4-2828-4410-8290-418D1D73C762")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IEnumSpellingError
        ''' <summary>
        ''' Returns 0 together with an error object while errors remain; any other result ends the
        ''' loop in CheckText.
        ''' </summary>
        <PreserveSig> Function [Next](<Out> ByRef value As ISpellingError) As Integer
    End Interface

    <ComImport>
    <Guid("B7C82D61-FBE8-4B47-9B27-6C0D2E0DE0A3")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface ISpellingError
        ''' <summary>
        ''' The start index and length are positions in the string passed to Check.
        ''' </summary>
        <PreserveSig> Function get_StartIndex(<Out> ByRef value As UInteger) As Integer
        <PreserveSig> Function get_Length(<Out> ByRef value As UInteger) As Integer
    End Interface

    ' ── CoClass placeholders for COM instantiation ────────────────────────────

    <ComImport>
    <Guid("7AB36653-1796-484B-BDFA-E74F1DB7C1DC")>
    <ClassInterface(ClassInterfaceType.None)>
    Private Class SpellCheckerFactoryCoClass
    End Class

    ' ── Public Interface ─────────────────────────────────────────────────────

    Public Sub New()
        Try
            ' Creating a ComImport class instantiates the COM object registered under its Guid,
            ' and the CType cast obtains the factory interface from it.
            _factory = CType(New SpellCheckerFactoryCoClass(), ISpellCheckerFactory)
            ' Both checks are needed: a non-zero HRESULT, or a success that leaves _checker as
            ' Nothing, each leaves the manager unavailable.
            Dim hr As Integer = _factory.CreateSpellChecker("en-US", _checker)
            _available = (hr = 0 AndAlso _checker IsNot Nothing)
        Catch
            ' Reached when the COM class cannot be created, for example when it is not registered
            ' on the machine.
            _available = False
        End Try
    End Sub

    Public ReadOnly Property IsAvailable As Boolean
        Get
            Return _available
        End Get
    End Property

    Public Structure SpellingErrorInfo
        Public StartIndex As Integer
        Public Length As Integer
    End Structure

    ''' <summary>
    ''' Returns one entry per flagged range. For example, if the checker flags "teh" at the start of
    ''' "teh cat", the entry is StartIndex 0, Length 3. An exception partway through ends the scan
    ''' and returns the ranges collected so far.
    ''' </summary>
    Public Function CheckText(text As String) As List(Of SpellingErrorInfo)
        Dim results As New List(Of SpellingErrorInfo)
        If Not _available OrElse String.IsNullOrEmpty(text) Then Return results

        Try
            Dim enumerator As IEnumSpellingError = Nothing
            If _checker.Check(text, enumerator) <> 0 OrElse enumerator Is Nothing Then Return results

            Dim err As ISpellingError = Nothing
            Do While enumerator.Next(err) = 0 AndAlso err IsNot Nothing
                Dim startIdx As UInteger = 0
                Dim len As UInteger = 0
                ' Return codes are ignored here. If a getter fails, its value stays 0, and a zero
                ' length drops the entry.
                err.get_StartIndex(startIdx)
                err.get_Length(len)
                ' Skip empty ranges
                If len > 0 Then
                    results.Add(New SpellingErrorInfo With {
                        .StartIndex = CInt(startIdx),
                        .Length = CInt(len)})
                End If
                ' Each error object is released at once instead of waiting for garbage collection.
                Marshal.ReleaseComObject(err)
                err = Nothing
            Loop
            Marshal.ReleaseComObject(enumerator)
        Catch
            ' Spell check not available or failed
        End Try

        Return results
    End Function

    ''' <summary>
    ''' Returns at most maxCount suggestions for word. The list is empty when the checker is
    ''' unavailable or word is empty. If a later call throws, suggestions already gathered are
    ''' still returned.
    ''' </summary>
    Public Function GetSuggestions(word As String, maxCount As Integer) As List(Of String)
        Dim results As New List(Of String)
        If Not _available OrElse String.IsNullOrEmpty(word) Then Return results

        Dim enumerator As IEnumString = Nothing
        ' Next writes one string pointer into this slot for each string it hands back.
        Dim slot As IntPtr = Marshal.AllocCoTaskMem(IntPtr.Size)
        Try
            ' Returning from inside the Try still runs Finally, so the slot is freed.
            If _checker.Suggest(word, enumerator) <> 0 OrElse enumerator Is Nothing Then Return results
            Dim fetched As UInteger = 0
            ' The loop stops at maxCount, at a non-zero HRESULT, or when Next fetches nothing.
            ' With maxCount 3 and five suggestions, it exits with Count = 3 before calling Next
            ' again; a maxCount of 0 or less yields an empty list.
            Do While results.Count < maxCount AndAlso enumerator.Next(1, slot, fetched) = 0 AndAlso fetched = 1
                ' Reads the string pointer that Next wrote into the slot.
                Dim strPtr As IntPtr = Marshal.ReadIntPtr(slot)
                results.Add(Marshal.PtrToStringUni(strPtr))
                ' Each string belongs to the caller once Next has handed it over.
                Marshal.FreeCoTaskMem(strPtr)
            Loop
        Catch
            ' Suggestions not available or failed
        Finally
            ' Runs on every path, including early returns and caught exceptions.
            If enumerator IsNot Nothing Then Marshal.ReleaseComObject(enumerator)
            Marshal.FreeCoTaskMem(slot)
        End Try

        Return results
    End Function

    ''' <summary>
    ''' The checker is released before the factory, and each release is wrapped in its own Try so a
    ''' failure cannot skip the rest. Calling Dispose again finds both fields Nothing and only
    ''' clears the flag.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _checker IsNot Nothing Then
            Try
                Marshal.ReleaseComObject(_checker)
            Catch
            End Try
            _checker = Nothing
        End If
        If _factory IsNot Nothing Then
            Try
                Marshal.ReleaseComObject(_factory)
            Catch
            End Try
            _factory = Nothing
        End If
        _available = False
    End Sub

End Class
