' Exports a grid shown in the host application's current view into a workbook, then saves the
' workbook in a format chosen by configuration. The form is built with the manager objects and an
' optional record list. On load it starts a timer whose first tick runs Start and then closes the
' form, so the window is already visible while the work happens. Start finds the grid control, on
' the list view or on the selected tab of a detail view, and hands it to ExportGrid. ExportGrid
' exports that grid once, or once per record after showing each record, then asks for a file name
' and saves.
Imports System.IO
Imports System.Windows.Forms


Public Class formMain

    Private AM As ActManager
    Private ViewMode As enumViewMode
    ''' <summary>
    ''' WithEvents lets EM_ProgressBar handle the ProgressBar event raised by this object.
    ''' </summary>
    Private WithEvents EM As ExportManager
    Private Entity As String
    ''' <summary>
    ''' Must hold the list type that matches Entity: a contact, group, company or opportunity list.
    ''' Nothing means the visible grid is exported once.
    ''' </summary>
    Private ActList As Object
    ''' <summary>
    ''' Full type names compared with GetType.ToString, so a grid is recognised among arbitrary
    ''' controls without referencing its type.
    ''' </summary>
    Private C1Grid As String = "C1.Win.C1FlexGrid.C1FlexGrid"
    Private ActFlexGrid As String = "Act.Shared.Windows.Forms.ActFlexGrid"

    Public Sub New(ByVal ActManager As ActManager, ByVal ViewMode As enumViewMode, ByVal Entity As String, ByVal List As Object)

        ' Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        AM = ActManager

        ' Created after InitializeComponent because C1XLBook1 only exists once the designer code
        ' has run; ExportGrid later saves that same workbook.
        EM = New ExportManager(AM, C1XLBook1)
        Me.Entity = Entity
        Me.ActList = List
        Me.ViewMode = ViewMode

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub


    ''' <summary>
    ''' Runs from Timer_Tick. The list branch has no Try block here, while the detail branch reports
    ''' any exception in a message box and stops.
    ''' </summary>
    Public Sub Start()

        AM.Log("Start")

        If ViewMode = enumViewMode.List Then

            'Exists Grid?
            AM.Log("Liste")

            ' Scans only the top-level controls of the current view. The first control passing one
            ' of the three checks is exported and ends Start; if none passes, nothing is exported
            ' and no message appears.
            For Each ctrl As Control In CType(AM.App.CurrentView, Form).Controls

                'MainPanel
                If ctrl.Name.ToUpper = "PANELMAIN" Then
                    Dim Obj As Object
                    ' The grid's child index inside the main panel depends on the reported
                    ' version: 12 or above takes the second child, lower versions the first.
                    If AM.ActVersion >= 12 Then
                        Obj = ctrl.Controls(1)
                    Else
                        Obj = ctrl.Controls(0)
                    End If
                    ExportGrid(Obj)
                    Exit Sub
                End If

                'Activitycontrol
                If ctrl.Name.ToUpper = "ACTIVITYCTRL" Then
                    ExportGrid(ctrl.Controls(0))
                    Exit Sub
                End If

                'C1FlexGrid as control (docked)
                If ctrl.GetType.ToString = C1Grid Or ctrl.GetType.ToString = ActFlexGrid Then
                    ExportGrid(ctrl)
                    Exit Sub
                End If

            Next

        Else

            AM.Log("Keine Liste")

            'Exists TabControl?
            Try
                'Collapsible-Panel??
                Dim ActTabControl As TabControl = AM.GetTabControl
                'Exists Grid?
                For Each TabPage As TabPage In ActTabControl.TabPages
                    ' Only the selected tab is examined, and only when its name is one of the
                    ' listed names.
                    If ActTabControl.SelectedTab Is TabPage Then
                        If TabPage.Name = "contactsTab" Or _
                           TabPage.Name = "notesTab" Or _
                           TabPage.Name = "historyTab" Or _
                           TabPage.Name = "activitiesTab" Or _
                           TabPage.Name = "opportunityTab" Or _
                           TabPage.Name = "groupsTab" Or _
                           TabPage.Name = "secondaryTab" Or _
                           TabPage.Name = "libraryTab" Then
                            Dim Obj As Object = Nothing
                            ' Depth-first search up to six levels below the tab page. Once Obj is
                            ' set, each level exits after its current item, so only the
                            ' first-child chain under the match is still visited. Example: a grid
                            ' directly on the page whose first child contains another grid ends
                            ' with Obj set to that inner grid.
                            For Each ctrl As Control In TabPage.Controls
                                If ctrl.GetType.ToString = C1Grid Or ctrl.GetType.ToString = ActFlexGrid Then Obj = ctrl    'Kontakte,Firmen,Verkaufschancen,Aktivitäten
                                For Each ctrl2 As Control In ctrl.Controls
                                    If ctrl2.GetType.ToString = C1Grid Or ctrl2.GetType.ToString = ActFlexGrid Then Obj = ctrl2   'Notizen
                                    For Each ctrl3 As Control In ctrl2.Controls
                                        If ctrl3.GetType.ToString = C1Grid Or ctrl3.GetType.ToString = ActFlexGrid Then Obj = ctrl3
                                        For Each ctrl4 As Control In ctrl3.Controls
                                            If ctrl4.GetType.ToString = C1Grid Or ctrl4.GetType.ToString = ActFlexGrid Then Obj = ctrl4
                                            For Each ctrl5 As Control In ctrl4.Controls
                                                If ctrl5.GetType.ToString = C1Grid Or ctrl5.GetType.ToString = ActFlexGrid Then Obj = ctrl5
                                                For Each ctrl6 As Control In ctrl5.Controls
                                                    If ctrl6.GetType.ToString = C1Grid Or ctrl6.GetType.ToString = ActFlexGrid Then Obj = ctrl6
                                                    If Not Obj Is Nothing Then Exit For
                                                Next
                                                If Not Obj Is Nothing Then Exit For
                                            Next
                                            If Not Obj Is Nothing Then Exit For
                                        Next
                                        If Not Obj Is Nothing Then Exit For
                                    Next 'ctrl3
                                    If Not Obj Is Nothing Then Exit For
                                Next 'ctrl2
                                If Not Obj Is Nothing Then Exit For
                            Next
                            If Not Obj Is Nothing Then
                                ExportGrid(Obj)
                                Exit Sub
                            End If
                        End If
                    End If
                Next
                ' Reached when the selected tab is not listed or holds no grid.
                AM.Log("Keine Listenansicht")
                If AM.GetLanguage = enumActVersion.German Then
                    MsgBox("In diese Ansicht ist keine Listenansicht sichtbar.", MsgBoxStyle.Information, "Excel Export")
                Else
                    MsgBox("There is no grid visible in this view.", MsgBoxStyle.Information, "Excel Export")
                End If
            Catch ex As System.Exception
                MsgBox("## Export Error -> " & ex.Message)
                Exit Sub
            End Try
        End If


    End Sub


    ''' <summary>
    ''' Exports the given grid into C1XLBook1, once or per record of ActList, then saves. Both
    ''' progress bars are driven from here and from EM's event, and Application.DoEvents keeps the
    ''' form painting during the loop.
    ''' </summary>
    Private Sub ExportGrid(ByVal grid As Object)

        Dim Current As Object = Nothing
        AM.Log("ExportGrid")
        SetProgressBarList(0)

        If ActList Is Nothing Then
            AM.Log("ActList Nothing")
            Try
                ' Maximum is raised to 1 before Value is set to 1, since a value above Maximum
                ' would throw.
                ProgressBarList.Maximum = 1
                SetProgressBarList(1)
                EM.PreExport()
                EM.Export(grid, "", "")
            Catch ex As Exception
                AM.Log("### ExportGrid-> " & ex.Message)
                MsgBox("### ExportGrid ->" & ex.Message)
            End Try
        Else
            AM.Log("ActList OK")

            EM.PreExport()
            AM.App.SuspendLayout()

            Try
                ' An unknown Entity exports nothing in this branch, yet the save dialog below
                ' still appears.
                Select Case Entity

                    Case "CONTACT"
                        Current = AM.AppState.CurrentContact
                        ProgressBarList.Maximum = CType(ActList, Act.Framework.Contacts.ContactList).Count
                        ' Showing each record in the host UI makes the on-screen grid reflect that
                        ' record before it is exported. The label and name passed to Export
                        ' identify the record.
                        For Each C As Act.Framework.Contacts.Contact In ActList
                            SetProgressBarList(ProgressBarList.Value + 1)
                            AM.App.UIContactManager.ShowContact(C)
                            If AM.GetLanguage = enumActVersion.German Then
                                ' Name is FullName plus the company in brackets when present. For
                                ' example, FullName "A" and Company "B" give "A [B]"; an empty
                                ' Company gives "A".
                                EM.Export(grid, "Kontakt", AM.NZ(C.FullName, "") & IIf(AM.NZ(C.Company, "") <> "", " [" & C.Company & "]", ""))
                            Else
                                EM.Export(grid, "Contact", AM.NZ(C.FullName, "") & IIf(AM.NZ(C.Company, "") <> "", " [" & C.Company & "]", ""))
                            End If
                        Next
                        ' Restores the record that was current before the loop, so the user
                        ' returns to where they started.
                        AM.App.UIContactManager.ShowContact(Current)

                    Case "GROUP"
                        Current = AM.AppState.CurrentGroup
                        ProgressBarList.Maximum = CType(ActList, Act.Framework.Groups.GroupList).Count
                        For Each G As Act.Framework.Groups.Group In ActList
                            SetProgressBarList(ProgressBarList.Value + 1)
                            AM.App.UIGroupManager.ShowGroup(G)
                            If AM.GetLanguage = enumActVersion.German Then
                                EM.Export(grid, "Gruppe", AM.NZ(G.Name, ""))
                            Else
                                EM.Export(grid, "Group", AM.NZ(G.Name, ""))
                            End If
                        Next
                        AM.App.UIGroupManager.ShowGroup(Current)

                    Case "COMPANY"
                        Current = AM.AppState.CurrentCompany
                        ProgressBarList.Maximum = CType(ActList, Act.Framework.Companies.CompanyList).Count
                        For Each C As Act.Framework.Companies.Company In ActList
                            SetProgressBarList(ProgressBarList.Value + 1)
                            AM.App.UICompanyManager.ShowCompany(C)
                            If AM.GetLanguage = enumActVersion.German Then
                                EM.Export(grid, "Firma", AM.NZ(C.Name, ""))
                            Else
                                EM.Export(grid, "Company", AM.NZ(C.Name, ""))
                            End If
                        Next
                        AM.App.UICompanyManager.ShowCompany(Current)

                    Case "OPPORTUNITY"
                        ' Opportunities are only iterated in list view; in other views this case
                        ' exports nothing.
                        If ViewMode = enumViewMode.List Then
                            Current = CType(AM.AppState, Object).CurrentOpportunity
                            ProgressBarList.Maximum = CType(ActList, Act.Framework.Opportunities.OpportunityList).Count
                            For Each O As Act.Framework.Opportunities.Opportunity In ActList
                                SetProgressBarList(ProgressBarList.Value + 1)
                                AM.App.UIOpportunityManager.ShowOpportunity(O)
                                If AM.GetLanguage = enumActVersion.German Then
                                    EM.Export(grid, "Verkaufschance", AM.NZ(O.Name, ""))
                                Else
                                    EM.Export(grid, "Opportunity", AM.NZ(O.Name, ""))
                                End If
                            Next
                            AM.App.UIOpportunityManager.ShowOpportunity(Current)
                        End If

                    Case Else
                End Select
            Catch ex As Exception
                MsgBox("### ExportGrid ->" & ex.Message)
            End Try
            ' Outside the Try, so layout resumes even after an exception was caught.
            AM.App.ResumeLayout()
        End If


        'Excel öffnen
        Try
            Dim path As String = ""
            Dim sfd As New SaveFileDialog
            sfd.RestoreDirectory = True
            Try
                ' Errors reading the configured folder are ignored and the dialog uses its default
                ' folder.
                If AM.Config.InitDirectory <> "" Then sfd.InitialDirectory = AM.Config.InitDirectory
            Catch ex As Exception
                'do nothing
            End Try

            ' The configured format is compared as trimmed text. Both "XML" and "OPENXML" save
            ' OpenXml with an .xml extension; unknown values fall back to .xlsx.
            Select Case AM.Config.ExportFormat.ToString.Trim
                Case "XML", "OPENXML"
                    C1XLBook1.CompatibilityMode = C1.C1Excel.CompatibilityMode.NoLimits
                    sfd.DefaultExt = "xml"
                    sfd.Filter = "XML|*.xml"
                    sfd.FileName = ""
                    ' Cancelling leaves ExportGrid without saving; Timer_Tick still closes the
                    ' form afterwards.
                    If sfd.ShowDialog <> DialogResult.OK Then Exit Sub
                    path = sfd.FileName
                    C1XLBook1.Save(path, C1.C1Excel.FileFormat.OpenXml)

                Case "XLSX"
                    C1XLBook1.CompatibilityMode = C1.C1Excel.CompatibilityMode.NoLimits
                    sfd.DefaultExt = "xlsx"
                    sfd.Filter = "XLSX|*.xlsx"
                    sfd.FileName = ""
                    If sfd.ShowDialog <> DialogResult.OK Then Exit Sub
                    path = sfd.FileName
                    C1XLBook1.Save(path, C1.C1Excel.FileFormat.OpenXml)

                Case "XLS"
                    ' Excel2003 compatibility goes with the legacy default file format; the other
                    ' cases use NoLimits.
                    C1XLBook1.CompatibilityMode = C1.C1Excel.CompatibilityMode.Excel2003
                    sfd.DefaultExt = "xls"
                    sfd.Filter = "XLS|*.xls"
                    sfd.FileName = ""
                    If sfd.ShowDialog <> DialogResult.OK Then Exit Sub
                    path = sfd.FileName
                    C1XLBook1.Save(path, C1.C1Excel.FileFormat.Default)

                Case "CSV"
                    C1XLBook1.CompatibilityMode = C1.C1Excel.CompatibilityMode.NoLimits
                    sfd.DefaultExt = "csv"
                    sfd.Filter = "CSV|*.csv"
                    sfd.FileName = ""
                    If sfd.ShowDialog <> DialogResult.OK Then Exit Sub
                    path = sfd.FileName
                    C1XLBook1.Save(path, C1.C1Excel.FileFormat.Csv)

                Case Else
                    C1XLBook1.CompatibilityMode = C1.C1Excel.CompatibilityMode.NoLimits
                    sfd.DefaultExt = "xlsx"
                    sfd.Filter = "XLSX|*.xlsx"
                    sfd.FileName = ""
                    If sfd.ShowDialog <> DialogResult.OK Then Exit Sub
                    path = sfd.FileName
                    C1XLBook1.Save(path, C1.C1Excel.FileFormat.OpenXml)
            End Select

            ' Path stays empty only if no case assigned it; every case that reaches here has saved
            ' the file.
            If path <> "" Then
                If AM.GetLanguage = enumActVersion.German Then
                    If MsgBox("Möchten Sie die exportierte Datei starten?", MsgBoxStyle.YesNo, "Datei starten") = MsgBoxResult.Yes Then
                        ' Process.Start with a file path opens it in the program associated with
                        ' its extension.
                        System.Diagnostics.Process.Start(path)
                    End If
                Else
                    If MsgBox("Open the export file?", MsgBoxStyle.YesNo, "Open export file") = MsgBoxResult.Yes Then
                        System.Diagnostics.Process.Start(path)
                    End If
                End If
            End If

        Catch ex As Exception
            MsgBox("### " & ex.Message, MsgBoxStyle.Exclamation)
        End Try


    End Sub


    Private Sub formMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AM.Log("Open Form")
        ' Work is deferred to the timer so Load finishes and the form is shown before the export
        ' blocks the UI thread.
        Timer.Start()
        If AM.GetLanguage = enumActVersion.German Then
            Me.Text = "Ausgabe wird erstellt..."
        Else
            Me.Text = "Output in progress..."
        End If
    End Sub

    ''' <summary>
    ''' Percent must lie within the bar's Minimum and Maximum, or setting Value throws. DoEvents
    ''' lets the bar repaint while the export runs on the UI thread.
    ''' </summary>
    Private Sub EM_ProgressBar(ByVal Percent As Integer) Handles EM.ProgressBar
        ProgressBar.Value = Percent
        ProgressBar.Refresh()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Same range rule as the other bar. Callers pass ProgressBarList.Value + 1 after setting
    ''' Maximum to the list Count, so values run from 1 to Count.
    ''' </summary>
    Private Sub SetProgressBarList(ByVal Value As Integer)
        ProgressBarList.Value = Value
        ProgressBarList.Refresh()
        Application.DoEvents()
    End Sub


    Private Sub Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer.Tick

        ' Stopped first so Start runs only once, even though DoEvents calls inside it pump
        ' messages and could otherwise deliver further ticks.
        Timer.Stop()
        AM.Log("Timer")
        Me.Cursor = Cursors.WaitCursor
        Start()
        Me.Cursor = Cursors.Default
        EM = Nothing
        ' The form closes after every outcome: success, cancel, error or no grid found.
        Me.Close()
    End Sub

End Class
