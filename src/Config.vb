''' <summary>
''' Loads settings from the "Config" section of an INI file into public fields and saves the export
''' format back, using the Win32 GetPrivateProfileString and WritePrivateProfileString calls. The
''' fields keep their declared defaults until ReadConfig runs, so it must be called after
''' construction. Each flag becomes True only when its stored text is exactly "1". WriteConfig takes
''' its value from AM.Config rather than from this instance's own field.
''' </summary>
Public Class Config
    Private AM As ActManager
    Private INIFile As String


    Public CheckPermission As Boolean = True
    Public WithGroups As Boolean = False
    Public WithLog As Boolean = False
    Public TrueFalse As Boolean = False

    Public ExportFormat As String = ""
    Public InitDirectory As String = ""


    Public Sub New(ByVal ActManager As ActManager, ByVal IniFileName As String)
        AM = ActManager
        INIFile = IniFileName
    End Sub

    Public Sub ReadConfig()
        ' CheckPermission defaults to "1", so it stays on when the key is absent, while the other
        ' flags default to off.
        CheckPermission = IIf(INIRead("Config", "CheckPermission", "1") = "1", True, False)
        WithGroups = IIf(INIRead("Config", "WithGroups", "0") = "1", True, False)
        ' The key read here is "Log", not "WithLog".
        WithLog = IIf(INIRead("Config", "Log", "0") = "1", True, False)
        TrueFalse = IIf(INIRead("Config", "TrueFalse", "0") = "1", True, False)
        ExportFormat = INIRead("Config", "ExportFormat", "XLS")
        InitDirectory = INIRead("Config", "InitDirectory", "")
    End Sub

    Public Sub WriteConfig()
        ' This saves this object's value only if AM.Config refers to this same instance.
        INIWrite("Config", "ExportFormat", AM.Config.ExportFormat)
    End Sub

    Private Function INIRead(ByVal Section As String, ByVal Title As String, ByVal Standard As String) As String
        Dim ret As Int32
        Dim tmp As String

        ' ret is the number of characters copied, so Substring strips the space padding; a
        ' five-character value gives tmp.Substring(0, 5).
        tmp = Space(1024)
        ret = GetPrivateProfileString(Section, Title, Standard, tmp, 1024, INIFile)
        Return tmp.Substring(0, ret)
    End Function

    Private Sub INIWrite(ByVal Section As String, ByVal Title As String, ByVal Value As String)
        WritePrivateProfileString(Section, Title, Value, INIFile)
    End Sub

    Function IniReadString(ByVal Sektion As String, _
    ByVal Titel As String, _
    ByVal Vorgabe As String, _
    ByVal Laenge As Short, _
    ByVal Datei As String) As String
        Dim tmp As String
        Dim ret As Integer
        ' The buffer holds Laenge + 1 characters, but only Laenge is passed as its size.
        tmp = Space(Laenge + 1)
        ret = GetPrivateProfileString(Sektion, Titel, Vorgabe, tmp, Laenge, Datei)
        Return tmp.Substring(0, ret)
    End Function

    Function IniWriteString(ByVal Sektion As String, _
  ByVal Titel As String, _
  ByVal Inhalt As String, _
  ByVal Datei As String) As Integer
        ' Returns the raw API result, which is nonzero on success.
        Return WritePrivateProfileString(Sektion, Titel, Inhalt, Datei)
    End Function
End Class
