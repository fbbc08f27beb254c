Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Xunit

Public Class SettingsTests

    <Fact>
    Public Sub SaveWritesEverySettingButTheStyles()
        ' ApplicationData is XDG_CONFIG_HOME on Linux.
        Dim Folder As String = Directory.CreateTempSubdirectory().FullName
        ' Save resolves ApplicationData on each call, so setting the variable first puts the file
        ' into the temp folder.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Folder)
        clsSettings.ImagePath = "C:\Covers\"
        clsSettings.MaxSize = 1234
        clsSettings.Save()

        Dim Saved As JObject = JObject.Parse(File.ReadAllText(Path.Combine(Folder, "CoverInfo", "settings.json")))
        Assert.Equal("C:\Covers\", CStr(Saved("ImagePath")))
        Assert.Equal(1234, CInt(Saved("MaxSize")))
        ' Fourteen keys match the saved settings; a style key would raise the count.
        Assert.Equal(14, Saved.Count)
        Assert.Null(Saved("RowStyle"))
    End Sub

End Class
