''' <summary>
''' Tests Config against an INI file in the temp folder, deleted at the start of each test;
''' IniWriteString and IniReadString keep one value per section and key, and ReadConfig falls back
''' to defaults for any key the file lacks.
''' </summary>
Public Class ConfigTests
    Private ReadOnly IniFile As String = Path.Combine(Path.GetTempPath(), "ConfigTests.ini")

    <Fact>
    Public Sub IniWriteStringAndIniReadStringKeepEachKeyInItsSection()
        File.Delete(IniFile)
        Dim Config As New Config(Nothing, IniFile)
        Assert.Equal(1, Config.IniWriteString("Config", "ExportFormat", "CSV", IniFile))
        Config.IniWriteString("Other", "ExportFormat", "XLS", IniFile)
        ' Section and key match regardless of case, so this overwrites the entry written under
        ' "Config" while "Other" keeps "XLS".
        Config.IniWriteString("config", "exportformat", "XLSX", IniFile)
        Assert.Equal("XLSX", Config.IniReadString("Config", "ExportFormat", "", 255, IniFile))
        Assert.Equal("XLS", Config.IniReadString("Other", "ExportFormat", "", 255, IniFile))
        Assert.Equal("none", Config.IniReadString("Config", "Missing", "none", 255, IniFile))
        ' A size of 3 leaves room for at most 2 characters, so "XLSX" is cut to "XL".
        Assert.Equal("XL", Config.IniReadString("Config", "ExportFormat", "", 3, IniFile))
    End Sub

    <Fact>
    Public Sub ReadConfigTakesDefaultsAndOnlyOneAsTrue()
        File.Delete(IniFile)
        Dim Config As New Config(Nothing, IniFile)
        Config.ReadConfig()
        Assert.True(Config.CheckPermission)
        Assert.False(Config.WithLog)
        Assert.Equal("XLS", Config.ExportFormat)
        Assert.Equal("", Config.InitDirectory)
        File.WriteAllText(IniFile, "[Config]" & vbLf & "CheckPermission=true" & vbLf & "Log = 1" & vbLf & "WithGroups=1" & vbLf & "InitDirectory=/tmp/x" & vbLf)
        Config.ReadConfig()
        ' Only "1" turns a flag on: "true" leaves CheckPermission False, while "Log = 1" counts
        ' because key and value are trimmed around "=".
        Assert.False(Config.CheckPermission)
        Assert.True(Config.WithLog)
        Assert.True(Config.WithGroups)
        Assert.Equal("/tmp/x", Config.InitDirectory)
    End Sub
End Class
