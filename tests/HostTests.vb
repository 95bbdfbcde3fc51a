''' <summary>
''' Tests what the plug-in sets up on load and logon: language and version from the install key,
''' licence files, settings from the INI, one "Excel Export" button on each toolbar listed in
''' Buttons, and the log file. Buttons are clicked under Dialogs, which records every dialog it
''' answers, and each test begins with a fresh Start.
''' </summary>
Public Class HostTests
    ''' <summary>
    ''' Each row gives a view name and the suffix that follows "CurrentViewToExcel_" for the button
    ''' on that view's toolbar.
    ''' </summary>
    Private Shared ReadOnly Buttons As String(,) = {
        {"contactList", "ContactList"}, {"groupList", "GroupList"}, {"companyList", "CompanyList"},
        {"opportunityList", "Opportunity"}, {"taskList", "Task"}, {"contact", "ContactDetail"},
        {"group", "GroupDetail"}, {"company", "CompanyDetail"}, {"opportunity", "OpportunityDetail"}}

    Private Shared Function Button(ByVal P As Plugin, ByVal Index As Integer) As Act.UI.Core.CommandBarControl
        Return P.AM.App.Views(Buttons(Index, 0)).Toolbar.ControlCollection("CurrentViewToExcel_" & Buttons(Index, 1))
    End Function

    <Fact>
    Public Sub LoadReadsLanguageVersionAndConfigAtLogon()
        ' " de " is trimmed and matched regardless of case; CheckPermission is missing from this
        ' INI, so it defaults to True.
        Dim P As Plugin = Start(Language:=" de ", Ini:="Log=1" & vbLf & "ExportFormat=CSV")
        Assert.Equal(enumActVersion.German, P.AM.GetLanguage)
        Assert.Equal(20, P.AM.ActVersion)
        Assert.False(P.AM.gLicenser.Licensed)
        Assert.True(P.AM.Config.CheckPermission)
        Assert.True(P.AM.Config.WithLog)
        Assert.Equal("CSV", P.AM.Config.ExportFormat)
        ' An unknown language code such as ES falls back to US.
        For Each Language As Object() In {({"NL", enumActVersion.Dutch}), ({"fr", enumActVersion.French}), ({"ES", enumActVersion.US})}
            Assert.Equal(Language(1), Start(Language:=CStr(Language(0))).AM.GetLanguage)
        Next
    End Sub

    <Fact>
    Public Sub GarbageLicenceFilesAreRefused()
        Dim Garbage As String = "<license><name1>Someone</name1><name2>X</name2><name3>Y</name3><regkey>ABCD-01000-00001-03E8</regkey></license>"
        Dim P As Plugin = Start(Licence:=Garbage)
        Assert.False(P.AM.gLicenser.Licensed)
        Assert.False(P.AM.gLicenser.KeyNotValid)
        ' With this file name the key data is still read into KeyData, but the plug-in stays
        ' unlicensed.
        P = Start(Licence:=Garbage.Replace("Someone", "Office"), LicenceFile:="A24Office2010.lic")
        Assert.Equal("Office", P.AM.gLicenser.KeyData.Name1)
        Assert.False(P.AM.gLicenser.Licensed)
    End Sub

    <Fact>
    Public Sub ButtonsJoinEachToolbarRunTheirHandlerAndLeaveAtLogoff()
        ' The permission check is on and the role is refused, so each button shows only the German
        ' "export not possible" message.
        Dim P As Plugin = Start(Language:="DE", Ini:="CheckPermission=1", MayExport:="0")
        For i As Integer = 0 To Buttons.GetLength(0) - 1
            Assert.Equal("Excel Export", Button(P, i).DNBBaseItem.Text)
            Dim D As New Dialogs
            D.Run(Sub() Click(P, Buttons(i, 0), "CurrentViewToExcel_" & Buttons(i, 1)))
            Assert.Equal({"Message: Export nicht möglich"}, D.Seen)
        Next
        ' After the host closes, every button is gone, and running a command by its name opens no
        ' dialog.
        P.AM.App.Close()
        For i As Integer = 0 To Buttons.GetLength(0) - 1
            Assert.Null(Button(P, i))
            Dim D As New Dialogs
            D.Run(Sub() P.AM.App.RunCommand("CurrentViewToExcel_" & Buttons(i, 1)))
            Assert.Empty(D.Seen)
        Next
    End Sub

    <Fact>
    Public Sub ToolbarsAreFoundByTheirNamesInTheHostsLanguage()
        Dim P As Plugin = Start()
        Assert.NotNull(Button(P, 7))
        ' In the US host no opportunity detail toolbar name is known, so no button is found there.
        Assert.Null(Button(P, 8))
        P = Start(Language:="ES")
        Assert.NotNull(Button(P, 2))
        Assert.NotNull(Button(P, 7))
    End Sub

    <Fact>
    Public Sub LogIsAppendedOnlyWithLogOne()
        For Each LogOn As String In {"1", "0"}
            ' SaveAs is left as Nothing, so the save is cancelled and the save dialog is the only
            ' one seen; the log file exists only when Log=1 and then holds an " : ExportGrid"
            ' entry.
            Dim P As Plugin = Start(Ini:="CheckPermission=0" & vbLf & "Log=" & LogOn)
            Dim D As New Dialogs
            D.Run(Sub() Click(P, "contactList", "CurrentViewToExcel_ContactList"))
            Assert.StartsWith("Save in:", D.Seen.Single)
            Dim LogFile As String = Path.Combine(PlugIns, "CurrentViewToExcel.log")
            Assert.Equal(LogOn = "1", File.Exists(LogFile))
            If LogOn = "1" Then Assert.Contains(" : ExportGrid", File.ReadAllText(LogFile))
        Next
    End Sub
End Class
