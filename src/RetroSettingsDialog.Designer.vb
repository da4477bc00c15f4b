Partial Class RetroSettingsDialog
    Inherits Form

End Class
