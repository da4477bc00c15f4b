Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The user's choices, kept as XML in a BraveRen folder under the application-data folder.
''' </summary>
Public Class AppSettings
    Public Property FontSize As Single = 16
    ''' <summary>
    ''' One of "narrow", "standard", "wide" or "full".
    ''' </summary>
    Public Property PageWidth As String = "standard"
    ''' <summary>
    ''' 0 turns autosave off.
    ''' </summary>
    Public Property AutoSaveMinutes As Integer = 5
    Public Property MultiMonitorBlackout As Boolean = True
    Public Property LastFilePath As String = ""

    Private Shared ReadOnly Property FilePath As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "BraveRen", "settings.xml")
        End Get
    End Property

    ''' <summary>
    ''' A missing or unreadable file gives the defaults.
    ''' </summary>
    Public Shared Function Load() As AppSettings
        Try
            Using stream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
                Return CType(New XmlSerializer(GetType(AppSettings)).Deserialize(stream), AppSettings)
            End Using
        Catch
            Return New AppSettings()
        End Try
    End Function

    Public Sub Save()
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
        Using stream As New FileStream(FilePath, FileMode.Create, FileAccess.Write)
            Call New XmlSerializer(GetType(AppSettings)).Serialize(stream, Me)
        End Using
    End Sub
End Class
