Partial Class RetroSaveDialog
    Inherits Form

    Private listPanel As Panel
    Private lblPath As Label
    Private txtName As TextBox
    Private lblError As Label
    Private btnFmtTxt As Button
    Private btnFmtRtf As Button
    Private btnFmtDocx As Button

End Class
