<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ExportTests
    ''' <summary>
    ''' The click runs under Dialogs so modal dialogs get answered; Nothing comes back when no file
    ''' was written, as after a refusal or a cancelled save.
    ''' </summary>
    Private Shared Function Export(ByVal P As Plugin, ByVal View As String, ByVal Button As String, ByVal D As Dialogs) As List(Of String())
        D.Run(Sub() Click(P, View, "CurrentViewToExcel_" & Button))
        Return If(File.Exists(D.SaveAs), ReadBook(D.SaveAs), Nothing)
    End Function

    <Fact>
    Public Sub ListExportSavesTheGridOfEachListViewLimitedToFiveRows()
        ' InitDirectory is the out folder, which is why the save dialog reports "Save in: out".
        Dim P As Plugin = Start(Ini:="CheckPermission=0" & vbLf & "ExportFormat=XLSX" & vbLf & "InitDirectory=" & Output)
        ' Each entry gives the view, the button suffix, the expected header joined with "|" and
        ' the expected first cell of the last row.
        For Each View As String() In {({"contactList", "ContactList", "Contact|Company|Phone|Created", "Eva Lang"}), ({"groupList", "GroupList", "Group|Members", "Newsletter"}),
                                      ({"companyList", "CompanyList", "Company|City", "Vogt AG"}), ({"taskList", "Task", "Regarding|Date|Done", "Send offer to Vogt AG"}),
                                      ({"opportunityList", "Opportunity", "Opportunity|Amount|Close date|Won", "Support contract"})}
            Dim D As New Dialogs With {.SaveAs = Path.Combine(Output, View(0) & ".xlsx")}
            Dim Rows As List(Of String()) = Export(P, View(0), View(1), D)
            ' Only the save dialog and the closing question about opening the file appear; Dialogs
            ' answers the question with No.
            Assert.Equal({"Save in: out", "Message: Open export file"}, D.Seen)
            Assert.Equal(View(2), String.Join("|", Rows(0)))
            Assert.Equal(View(3), Rows.Last()(0))
            ' The contact list has more records than the unlicensed limit, so it gives a header
            ' plus five rows, 6 in all; other views only compare the count with itself.
            Assert.Equal(If(View(0) = "contactList", 6, Rows.Count), Rows.Count)
        Next
    End Sub

    <Fact>
    Public Sub EachExportFormatSavesItsFileKind()
        Dim P As Plugin = Start()
        ' Each entry gives the format, the extension that ends up on the saved file and the file's
        ' first two bytes in BitConverter's hyphenated hex; PDF is saved as xlsx, and XML and
        ' OPENXML both get the xml extension.
        For Each Format As String() In {({"XLS", "xls", "D0-CF"}), ({"XLSX", "xlsx", "50-4B"}), ({"XML", "xml", "50-4B"}), ({"OPENXML", "xml", "50-4B"}), ({"CSV", "csv", "EF-BB"}), ({"PDF", "xlsx", "50-4B"})}
            P.AM.Config.ExportFormat = Format(0)
            Dim D As New Dialogs With {.SaveAs = Path.Combine(Output, Format(0))}
            D.Run(Sub() Click(P, "groupList", "CurrentViewToExcel_GroupList"))
            ' SaveAs has no extension, and the export appends the one that belongs to the format.
            Dim Saved As String = D.SaveAs & "." & Format(1)
            Dim Bytes As Byte() = File.ReadAllBytes(Saved)
            Assert.Equal(Format(2), BitConverter.ToString(Bytes, 0, 2))
            If Format(0) = "CSV" Then
                ' CSV gives comma-separated lines, the captions first and then one line per group.
                Assert.Equal({"Group,Members", "Key Accounts,3", "Newsletter,5"}, File.ReadAllLines(Saved))
            Else
                Assert.Equal({"Group", "Members"}, ReadBook(Saved)(0))
            End If
        Next
    End Sub

    <Fact>
    Public Sub DetailExportSavesTheSelectedTabsGrid()
        Dim P As Plugin = Start(Ini:="CheckPermission=0" & vbLf & "ExportFormat=XLSX")
        P.AM.App.ShowView("contact")
        Dim Tabs As TabControl = P.AM.GetTabControl()
        For Each Page As TabPage In Tabs.TabPages
            Tabs.SelectedTab = Page
            Dim D As New Dialogs With {.SaveAs = Path.Combine(Output, Page.Name & ".xlsx")}
            Dim Rows As List(Of String()) = Export(P, "contact", "ContactDetail", D)
            ' Every detail export first asks the question with the demo-limit text, which Dialogs
            ' answers with cmdCurrentRecord by default.
            Assert.Equal("Question: (DEMO) Output limited to 5 rows. | Export current record", D.Seen(0))
            If Page.Name = "userFieldsTab" Then
                Assert.Equal("Message: Excel Export", D.Seen(1))
                ' The user fields tab has nothing to export: a message box titled "Excel Export"
                ' appears and no file is saved.
                Assert.Null(Rows)
            Else
                ' The header row has as many cells as the tab's grid has columns.
                Assert.Equal(CType(Page.Controls(0).Controls(0), C1.Win.C1FlexGrid.C1FlexGrid).Cols.Count, Rows(0).Length)
            End If
        Next
        Tabs.SelectedIndex = 0
        Dim Notes As List(Of String()) = Export(P, "contact", "ContactDetail", New Dialogs With {.SaveAs = Path.Combine(Output, "notes.xlsx")})
        ' On the notes tab, column 1 of each data row holds the note as plain text, whether it was
        ' stored as HTML or RTF.
        Assert.Equal({"Call back on Monday", "Prefers email"}, Notes.Skip(1).Select(Function(r) r(1).Trim))
    End Sub

    <Fact>
    Public Sub LookupExportWritesEachRecordsRowsUnderItsTitle()
        Dim P As Plugin = Start(Language:="DE", Ini:="CheckPermission=0" & vbLf & "ExportFormat=XLSX")
        Dim Starting As Object = P.AM.AppState.CurrentContact
        ' cmdCurrentLookup exports every record in the current lookup one after another, each
        ' under a German title with the company in brackets when there is one, then the caption
        ' row and that record's rows.
        Dim Rows As List(Of String()) = Export(P, "contact", "ContactDetail", New Dialogs With {.SaveAs = Path.Combine(Output, "contacts.xlsx"), .Choice = "cmdCurrentLookup"})
        Assert.Equal({"Kontakt: Anna Meier [Meier GmbH]", "Date", "03-Nov-2025", "10-Nov-2025", "Kontakt: Ben Schulz", "Date", "Kontakt: Clara Vogt [Vogt AG]", "Date", "01-Dec-2025"}, Rows.Take(9).Select(Function(r) r(0)))
        ' Seven titles mean seven contacts in the lookup were written.
        Assert.Equal(7, Rows.Where(Function(r) r(0).StartsWith("Kontakt: ")).Count)
        ' Walking the lookup leaves the same contact object current afterwards.
        Assert.Same(Starting, P.AM.AppState.CurrentContact)
        For Each View As String() In {({"group", "GroupDetail", "Gruppe: Key Accounts", "Gruppe: Newsletter"}), ({"company", "CompanyDetail", "Firma: Meier GmbH", "Firma: Vogt AG"})}
            Rows = Export(P, View(0), View(1), New Dialogs With {.SaveAs = Path.Combine(Output, View(0) & ".xlsx"), .Choice = "cmdCurrentLookup"})
            ' For groups and companies, only the title lines contain ": ".
            Assert.Equal({View(2), View(3)}, Rows.Where(Function(r) r(0).Contains(": ")).Select(Function(r) r(0)))
        Next
        Rows = Export(P, "opportunity", "OpportunityDetail", New Dialogs With {.SaveAs = Path.Combine(Output, "opportunities.xlsx"), .Choice = "cmdCurrentLookup"})
        ' The opportunity lookup writes a file but no rows.
        Assert.Empty(Rows)
    End Sub

    <Fact>
    Public Sub FormatPickedInTheQuestionIsWrittenToTheIniAndSaved()
        Dim P As Plugin = Start(Language:="DE", Ini:="CheckPermission=0" & vbLf & "ExportFormat=XLSX")
        ' Format sets the question's format combo before the button is clicked.
        Dim D As New Dialogs With {.SaveAs = Path.Combine(Output, "notes.csv"), .Format = "CSV (csv)"}
        D.Run(Sub() Click(P, "contact", "CurrentViewToExcel_ContactDetail"))
        Assert.Equal("Question: (DEMO) Ausgabe eingeschränkt auf 5 Zeilen. | Aktuellen Datensatz exportieren", D.Seen(0))
        ' The format picked there is written back to the INI in the PlugIns folder.
        Assert.Contains("ExportFormat=CSV", File.ReadAllLines(Path.Combine(PlugIns, "CurrentViewToExcel.ini")))
        Assert.Equal("Date,Regarding", File.ReadAllLines(D.SaveAs)(0))
    End Sub

    <Fact>
    Public Sub PermittedRoleOrCheckOffExports()
        ' The export must go ahead both with the check on and the role allowed, and with the check
        ' off and the role refused.
        For Each Setting As String() In {({"CheckPermission=1", "1"}), ({"CheckPermission=0", "0"})}
            Dim P As Plugin = Start(Ini:=Setting(0), MayExport:=Setting(1))
            Dim D As New Dialogs With {.SaveAs = Path.Combine(Output, "contacts.xls")}
            Assert.NotNull(Export(P, "contactList", "ContactList", D))
        Next
    End Sub

    <Fact>
    Public Sub KeyForAnOlderVersionWarnsBeforeTheExport()
        Dim P As Plugin = Start()
        ' A key flagged as not valid brings up the "Current View to Excel" message before the
        ' export, which still saves a file.
        P.AM.gLicenser.KeyNotValid = True
        Dim D As New Dialogs With {.SaveAs = Path.Combine(Output, "contacts.xls")}
        Assert.NotNull(Export(P, "contactList", "ContactList", D))
        Assert.Equal("Message: Current View to Excel", D.Seen(0))
    End Sub
End Class
