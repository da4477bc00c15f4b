Partial Class SplashScreen
    Inherits Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _tmrProgress?.Stop()
            _tmrProgress?.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
