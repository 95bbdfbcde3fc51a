Imports Act.Framework.Phones

''' <summary>
''' Each test calls Start, which rebuilds the PlugIns and out folders, writes a new INI and sample
''' data, then loads the plug-in and logs on, so no test sees files left by another.
''' </summary>
Public Class ActManagerTests
    <Fact>
    Public Sub PathsTeamsRolesAndRecordsComeFromTheHost()
        Dim AM As ActManager = Start().AM
        ' Combining Output with "data.txt" and taking the directory gives Output back, so the
        ' paths below are expected under the out folder, joined with backslashes and ending in
        ' one.
        Dim Workgroup As String = Path.GetDirectoryName(Path.Combine(Output, "data.txt"))
        Assert.Equal(Workgroup & "\Attachments\", AM.GetActPath(enumPath.Attachments))
        Assert.Equal(Workgroup & "\", AM.GetActPath(enumPath.PAD))
        ' This is the InstallPath value that Start writes to the install registry key.
        Assert.Equal("/opt/act", AM.GetActPath(enumPath.InstallPath))
        ' Team names are matched after trimming and ignoring case, so " SALES team " matches,
        ' while a name that is only whitespace matches nothing.
        Assert.True(AM.IsCurrenUserInTeam(" SALES team "))
        Assert.False(AM.IsCurrenUserInTeam("Support"))
        Assert.False(AM.IsCurrenUserInTeam(" "))
        Assert.True(AM.IsAdmin)
        ' The IDs are passed as the third list entry and then the first, and the names come back
        ' in that order rather than in list order.
        Dim Contacts As New ArrayList From {AM.AppState.CurrentContactList(2).ID, AM.AppState.CurrentContactList(0).ID}
        Assert.Equal({"Clara Vogt", "Anna Meier"}, AM.GetContactsByID(Contacts).Select(Function(c) c.FullName))
        Assert.Equal("Ben Schulz", AM.GetContactByID(AM.AppState.CurrentContactList(1).ID).FullName)
        ' An unknown ID gives Nothing instead of throwing, and an empty ID list gives an empty
        ' result.
        Assert.Null(AM.GetContactByID(Guid.NewGuid))
        Assert.Equal("Newsletter", AM.GetGroupsByID(New ArrayList From {AM.AppState.CurrentGroupList(1).ID}).Single.Name)
        Assert.Null(AM.GetGroupByID(Guid.NewGuid))
        Assert.Equal("Vogt AG", AM.GetCompanyByID(AM.AppState.CurrentCompanyList(1).ID).Name)
        Assert.Empty(AM.GetCompaniesByID(New ArrayList))
        ' The two strings differ only by the Provider prefix and the casing of "User Id".
        Assert.Equal("Data Source=localhost\ACT7;Initial Catalog=DemoDb;User ID=sa;Password=secret;", AM.GetConnectionString)
        Assert.Equal("Provider=sqloledb;Data Source=localhost\ACT7;Initial Catalog=DemoDb;User Id=sa;Password=secret;", AM.GetOLEDBConnectionString)
    End Sub

    <Fact>
    Public Sub RefreshThroughTheViewMenuReadsTheViewAnew()
        Dim AM As ActManager = Start(Ini:="Log=1").AM
        ' The view's grid is the second control inside "PanelMain"; three of its rows are removed
        ' so the refresh has something to restore.
        Dim Grid As C1.Win.C1FlexGrid.C1FlexGrid = AM.App.CurrentView.Controls("PanelMain").Controls(1)
        Grid.Rows.RemoveRange(1, 3)
        AM.RefreshCurrentView()
        Assert.Equal(8, Grid.Rows.Count)
        ' Log=1 in the INI makes the refresh write a "RefreshView URN" entry to the log in the
        ' PlugIns folder.
        Assert.Contains("RefreshView URN", File.ReadAllText(Path.Combine(PlugIns, "CurrentViewToExcel.log")))
    End Sub

    <Fact>
    Public Sub TabsAndElementsOfADetailView()
        Dim AM As ActManager = Start().AM
        ' No detail view is shown yet, so there is no tab control.
        Assert.Null(AM.GetTabControl)
        AM.App.ShowView("contact")
        Assert.Equal("notesTab", AM.GetTab("Notes").Name)
        ' Tabs are found by their exact text, so the lower-case name finds nothing.
        Assert.Null(AM.GetTab("notes"))
        Assert.False(AM.TabWithTagExists("extra"))
        Dim Added As TabPage = AM.AddUITab("Extra", "extra")
        ' The tab is found again by its tag, and it is the same TabPage that AddUITab returned.
        Assert.Same(Added, AM.GetTabWithTag("extra"))
        Assert.True(AM.TabWithTagExists("extra"))
        Dim Notes As ArrayList = AM.GetElements(enumActElementType.Notes, False)
        ' Each element is an object array for one grid row; index 1 holds the note's raw HTML or
        ' RTF, not converted text.
        Assert.Equal({"<p>Call <b>back</b> on Monday</p>", "{\rtf1\ansi Prefers email}"}, Notes.Cast(Of Object()).Select(Function(v) v(1)))
        ' With only selected rows asked for and none selected, the list is empty.
        Assert.Empty(AM.GetElements(enumActElementType.Notes, True))
        CType(AM.GetTab("Notes").Controls(0).Controls(0), C1.Win.C1FlexGrid.C1FlexGrid).Rows(2).Selected = True
        ' Selecting grid row 2 returns the very array already held in Notes(1), not a copy.
        Assert.Same(Notes(1), AM.GetElements(enumActElementType.Notes, True).Item(0))
        Assert.Equal("Key Accounts", AM.GetElements(enumActElementType.Companies, False).Cast(Of Object()).Single()(0))
        AM.App.ShowView("group")
        ' After switching to the group view, the contacts are that group's members.
        Assert.Equal({"Anna Meier", "Clara Vogt"}, AM.GetElements(enumActElementType.Contacts, False).Cast(Of Object()).Select(Function(v) v(0)))
    End Sub

    <Fact>
    Public Sub PhoneNumbersTakeTheCountryCodeInsteadOfTheLeadingZero()
        Dim AM As ActManager = Start().AM
        ' The leading zero of the area code is dropped and "+49 " is put in front: "(0221) 12345"
        ' gives "+49 (221) 12345".
        Assert.Equal("+49 (221) 12345", AM.GetFormattedPhoneNumber(New PhoneNumber("(0221) 12345", 49)))
        ' The input is trimmed, the "[+49]" already present is kept, and only the zero before 221
        ' is dropped.
        Assert.Equal("+49 [+49] 221", AM.GetFormattedPhoneNumber(New PhoneNumber(" [+49] 0221 ", 49)))
        Assert.Equal("+49 123", AM.GetFormattedPhoneNumber(New PhoneNumber("123", 49)))
        ' A number with no leading zero still gets the prefix, and Nothing gives "".
        Assert.Equal("", AM.GetFormattedPhoneNumber(Nothing))
    End Sub

    <Fact>
    Public Sub TextFromHtmlAndRtfBecomesPlain()
        Dim AM As ActManager = Start().AM
        ' The title and script contents vanish, <br> becomes a line feed and the entity run ends
        ' as "<3>" in the expected text.
        Assert.Equal("Hi" & vbLf & "you <3>", AM.StripHTML("<html><head><title>x</title></head><script>a()</script>Hi<br>you &amp;&lt;3&gt;</html>"))
        ' A <td> cell boundary becomes a tab; Trim removes the tab produced by the first <td>.
        Assert.Equal("a" & vbTab & "b", AM.StripHTML("<td>a<td>b").Trim)
        Assert.Equal("Prefers email", AM.ConvertRTFtoTXT("{\rtf1\ansi Prefers email}"))
        Assert.Equal("not rtf", AM.ConvertRTFtoTXT("not rtf"))
        ' A CR LF pair becomes a single space, and Nothing gives "".
        Assert.Equal("line one line two", AM.ConvertRTFHTML("line one" & vbCrLf & "line two"))
        Assert.Equal("", AM.ConvertRTFHTML(Nothing))
        Assert.True(AM.IsHTML("<p>x</p>"))
        Assert.False(AM.IsHTML("<p>x"))
        ' Text counts as RTF only when "{\rtf" is its very first part, so a leading space fails.
        Assert.False(AM.IsRTF(" {\rtf1"))
    End Sub

    <Fact>
    Public Sub EmptyValuesNamesAndVersion()
        Dim AM As ActManager = Start().AM
        Assert.Equal("x", AM.NZ(DBNull.Value, "x"))
        ' Only DBNull is replaced; a zero is kept as it is.
        Assert.Equal(0, AM.NZ(0, "x"))
        Assert.True(AM.IsNull(DBNull.Value))
        Assert.True(AM.IsEmpty(""))
        ' A single space is not empty.
        Assert.False(AM.IsEmpty(" "))
        ' With True the default property gives the same text with "v." in front.
        Assert.Equal("v." & AM(False), AM(True))
        Assert.Equal("Contact List Toolbar", AM.ActNames(enumNames.ContactListToolBar))
        ' No toolbar name is known for the opportunity detail view in this host language, so ""
        ' comes back.
        Assert.Equal("", AM.ActNames(enumNames.OpportunityDetailToolBar))
        Assert.Equal("Act.UI.ITaskView", AM.ActNames(enumNames.TaskView))
    End Sub

    <Fact>
    Public Sub ButtonsAddedWithIconOrImageRunAndGo()
        Dim AM As ActManager = Start().AM
        Dim Clicked As New List(Of String)
        Dim Bar As String = AM.ActNames(enumNames.TaskToolBar)
        AM.AddButton(Bar, "IconButton", "Icon", "tip", AM.GetIconFromRessource("CurrentViewToExcel.ico"), Sub(c) Clicked.Add(c))
        AM.AddButton(Bar, "ImageButton", "Image", "tip", AM.GetImageFromRessource("CurrentViewToExcel.ico"), Sub(c) Clicked.Add(c))
        ' A second button with the same name replaces the first handler: the one click on
        ' ImageButton records only "again ImageButton".
        AM.AddButton(Bar, "ImageButton", "Image", "tip", AM.GetImageFromRessource("CurrentViewToExcel.ico"), Sub(c) Clicked.Add("again " & c))
        Assert.False(AM.ButtonExists("No such bar", "IconButton"))
        For Each Name As String In {"IconButton", "ImageButton"}
            Assert.True(AM.ButtonExists(Bar, Name))
            ' Each handler receives the button's name, which is what Clicked collects.
            AM.App.Explorer.CommandBarCollection(Bar).ControlCollection(Name).DNBBaseItem.PerformClick()
            AM.RemoveButton(Bar, Name)
            Assert.False(AM.ButtonExists(Bar, Name))
        Next
        Assert.Equal({"IconButton", "again ImageButton"}, Clicked)
        ' A resource name that is not found raises ArgumentException or a subclass of it.
        Assert.ThrowsAny(Of ArgumentException)(Function() AM.GetIconFromRessource("missing.ico"))
    End Sub
End Class
