Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The user's settings, loaded at start and saved when the main window closes, as JSON in
''' CoverInfo\settings.json under the application data folder. The two row styles are never saved.
''' </summary>
Public Class clsSettings

    ''' <summary>
    ''' The cover image folder, ending with a separator: CheckParallel adds the file name to it.
    ''' </summary>
    Public Shared Property ImagePath As String = ""
    Public Shared Property DvdMinWidth As Integer = 490
    Public Shared Property DvdMinHeight As Integer = 690
    Public Shared Property BdMinWidth As Integer = 490
    Public Shared Property BdMinHeight As Integer = 560
    Public Shared Property ColorCode As Boolean = True
    ''' <summary>
    ''' The size range in kB that SetFilter always shows.
    ''' </summary>
    Public Shared Property MinSize As Integer = 0
    Public Shared Property MaxSize As Integer = 10000
    Public Shared Property UseSlipCover As Boolean = False
    Public Shared Property MaxTasks As Integer = Environment.ProcessorCount
    ''' <summary>
    ''' The folder of the last loaded XML file.
    ''' </summary>
    Public Shared Property FilePath As String = ""
    Public Shared Property UseHttpJolie As Boolean = False
    Public Shared Property JolieServer As String = "localhost"
    Public Shared Property JoliePort As Integer = 8080
    ''' <summary>
    ''' The grid's own row style, which colours the rows by ImageClass.
    ''' </summary>
    Public Shared Property StandardRowStyle As System.Windows.Style
    ''' <summary>
    ''' The row style the grid shows: StandardRowStyle with ColorCode on, else Nothing.
    ''' </summary>
    Public Shared Property RowStyle As System.Windows.Style

    Private Shared Function SettingsFile() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "CoverInfo", "settings.json")
    End Function

    Public Shared Sub Load()
        ' No file leaves the defaults.
        If File.Exists(SettingsFile) Then
            Dim values As JObject = JObject.Parse(File.ReadAllText(SettingsFile))
            ImagePath = values("ImagePath")
            DvdMinWidth = values("DvdMinWidth")
            DvdMinHeight = values("DvdMinHeight")
            BdMinWidth = values("BdMinWidth")
            BdMinHeight = values("BdMinHeight")
            ColorCode = values("ColorCode")
            MinSize = values("MinSize")
            MaxSize = values("MaxSize")
            UseSlipCover = values("UseSlipCover")
            MaxTasks = values("MaxTasks")
            FilePath = values("FilePath")
            UseHttpJolie = values("UseHttpJolie")
            JolieServer = values("JolieServer")
            JoliePort = values("JoliePort")
        End If
        If ColorCode Then
            RowStyle = StandardRowStyle
        Else
            RowStyle = Nothing
        End If
    End Sub

    Public Shared Sub Save()
        Dim values As New Dictionary(Of String, Object) From {
            {"ImagePath", ImagePath},
            {"DvdMinWidth", DvdMinWidth},
            {"DvdMinHeight", DvdMinHeight},
            {"BdMinWidth", BdMinWidth},
            {"BdMinHeight", BdMinHeight},
            {"ColorCode", ColorCode},
            {"MinSize", MinSize},
            {"MaxSize", MaxSize},
            {"UseSlipCover", UseSlipCover},
            {"MaxTasks", MaxTasks},
            {"FilePath", FilePath},
            {"UseHttpJolie", UseHttpJolie},
            {"JolieServer", JolieServer},
            {"JoliePort", JoliePort}}
        Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile))
        File.WriteAllText(SettingsFile, JsonConvert.SerializeObject(values, Formatting.Indented))
    End Sub

End Class
