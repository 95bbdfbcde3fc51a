' Adds an Excel export button to the host application's contact, group, company, opportunity and
' task toolbars, and opens the export form when one is clicked. Once OnLoad stores the application
' and creates AM, the _App handlers drive everything. AfterLogon reads the configuration and
' checks the license key. Each CurrentViewChanged adds the buttons at once and again from
' ButtonTimer 2.5 seconds later, and BeforeLogoff removes them. Each button goes through
' HasPermission and a license warning before Start shows formMain modally with a view mode, an
' entity name and, for detail views, an optional record list.
Imports Act.UI
Imports Act.Framework.Features

Public Class Plugin
    Implements IPlugin
    ''' <summary>
    ''' Declared WithEvents, so the Handles clauses on the _App handlers below attach only when
    ''' OnLoad assigns it; before that no host event reaches this class.
    ''' </summary>
    Private WithEvents _App As ActApplication
    ''' <summary>
    ''' Created once in OnLoad from the same application object; config, license, language and
    ''' toolbar calls in this class all go through it, so none of them can run before OnLoad.
    ''' </summary>
    Public WithEvents AM As ActManager
    ''' <summary>
    ''' Stays True until AddButtons finishes a whole pass without an exception; while it is True,
    ''' every button is added even if ButtonExists reports it already present.
    ''' </summary>
    Private FirstTime As Boolean = True
    ''' <summary>
    ''' Nothing until the first view change creates it; after that it holds the one pending delayed
    ''' retry of AddButtons.
    ''' </summary>
    Private WithEvents ButtonTimer As System.Windows.Forms.Timer

    ''' <summary>
    ''' Assigning _App is what hooks the logon, logoff and view-change handlers below.
    ''' </summary>
    Public Sub OnLoad(ByVal actApp As ActApplication) Implements IPlugin.OnLoad
        _App = actApp
        Me.AM = New ActManager(actApp)
    End Sub

    Public Sub OnUnLoad() Implements IPlugin.OnUnLoad
    End Sub

#Region "Permission"
    ''' <summary>
    ''' Denies export only when the configuration asks for a check, the feature with the fixed Guid
    ''' is found and the current user's role refuses it. If checking is off or GetFeature returns
    ''' Nothing, control falls through to Return True; if anything in the lookup throws, the result
    ''' is False.
    ''' </summary>
    Public Function HasPermission() As Boolean
        Try
            If AM.Config.CheckPermission = True Then
                Dim F As Feature = AM.AppFramework.Features.GetFeature(New Guid("492b52da-ceb8-493b-a90b-fd5c5d7a5468"))
                If F IsNot Nothing Then
                    Return AM.AppFramework.CurrentUser.Role.CanI(AM.AppFramework.CurrentUser, F)
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "Buttonclick"
    ''' <summary>
    ''' Bound to the contact list toolbar button by AddButtons; Text is not read. The list handlers
    ''' below share this shape and differ only in the entity name passed to Start.
    ''' </summary>
    Public Sub ButtonClick_ContactList(ByVal Text As String)
        If Me.HasPermission = True Then
            ' An invalid key only produces a warning; control continues past the End If to Start,
            ' so the export form still opens.
            If Me.AM.gLicenser.KeyNotValid = True Then
                Dim MyMessage As String
                ' Only German gets the German text; every other enumActVersion value, including
                ' US, Dutch, French and Spanish, gets English.
                If Me.AM.GetLanguage = enumActVersion.German Then
                    MyMessage = "Ihre # Lizenz ist für diese Act Version nicht gültig. Bitte aktualisieren Sie Ihre Lizenz."
                Else
                    MyMessage = "Your # license is not valid for this Act version. Please upgrade your license."
                End If
                ' '#' is a placeholder in both templates, replaced with the product name, e.g.
                ' "Your Current View to Excel license is not valid for this Act version…".
                MsgBox(MyMessage.Replace("#", "Current View to Excel"), MsgBoxStyle.Exclamation, "Current View to Excel")
            End If
            ' List exports pass Nothing as the list, so formMain receives only the mode and the
            ' entity name.
            Me.Start(enumViewMode.List, "CONTACT", Nothing)
        Else
            If Me.AM.GetLanguage = enumActVersion.German Then
                MsgBox("Sie besitzen keine Berechtigung um Daten nach Excel zu exportieren.", MsgBoxStyle.Information, "Export nicht möglich")
            Else
                MsgBox("You have no permission to export data to Excel.", MsgBoxStyle.Information, "Export nicht möglich")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as ButtonClick_ContactList, exporting the "GROUP" entity from the group list
    ''' toolbar.
    ''' </summary>
    Public Sub ButtonClick_GroupList(ByVal Text As String)
        If Me.HasPermission = True Then
            If Me.AM.gLicenser.KeyNotValid = True Then
                Dim MyMessage As String
                If Me.AM.GetLanguage = enumActVersion.German Then
                    MyMessage = "Ihre # Lizenz ist für diese Act Version nicht gültig. Bitte aktualisieren Sie Ihre Lizenz."
                Else
                    MyMessage = "Your # license is not valid for this Act version. Please upgrade your license."
                End If
                MsgBox(MyMessage.Replace("#", "Current View to Excel"), MsgBoxStyle.Exclamation, "Current View to Excel")
            End If
            Me.Start(enumViewMode.List, "GROUP", Nothing)
        Else
            If Me.AM.GetLanguage = enumActVersion.German Then
                MsgBox("Sie besitzen keine Berechtigung um Daten nach Excel zu exportieren.", MsgBoxStyle.Information, "Export nicht möglich")
            Else
                MsgBox("You have no permission to export data to Excel.", MsgBoxStyle.Information, "Export nicht möglich")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as ButtonClick_ContactList, exporting the "OPPORTUNITY" entity from the
    ''' opportunity toolbar.
    ''' </summary>
    Public Sub ButtonClick_Opportunity(ByVal Text As String)
        If Me.HasPermission = True Then
            If Me.AM.gLicenser.KeyNotValid = True Then
                Dim MyMessage As String
                If Me.AM.GetLanguage = enumActVersion.German Then
                    MyMessage = "Ihre # Lizenz ist für diese Act Version nicht gültig. Bitte aktualisieren Sie Ihre Lizenz."
                Else
                    MyMessage = "Your # license is not valid for this Act version. Please upgrade your license."
                End If
                MsgBox(MyMessage.Replace("#", "Current View to Excel"), MsgBoxStyle.Exclamation, "Current View to Excel")
            End If
            Me.Start(enumViewMode.List, "OPPORTUNITY", Nothing)
        Else
            If Me.AM.GetLanguage = enumActVersion.German Then
                MsgBox("Sie besitzen keine Berechtigung um Daten nach Excel zu exportieren.", MsgBoxStyle.Information, "Export nicht möglich")
            Else
                MsgBox("You have no permission to export data to Excel.", MsgBoxStyle.Information, "Export nicht möglich")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as ButtonClick_ContactList, exporting the "TASK" entity from the task toolbar.
    ''' </summary>
    Public Sub ButtonClick_Task(ByVal Text As String)
        If Me.HasPermission = True Then
            If Me.AM.gLicenser.KeyNotValid = True Then
                Dim MyMessage As String
                If Me.AM.GetLanguage = enumActVersion.German Then
                    MyMessage = "Ihre # Lizenz ist für diese Act Version nicht gültig. Bitte aktualisieren Sie Ihre Lizenz."
                Else
                    MyMessage = "Your # license is not valid for this Act version. Please upgrade your license."
                End If
                MsgBox(MyMessage.Replace("#", "Current View to Excel"), MsgBoxStyle.Exclamation, "Current View to Excel")
            End If
            Me.Start(enumViewMode.List, "TASK", Nothing)
        Else
            If Me.AM.GetLanguage = enumActVersion.German Then
                MsgBox("Sie besitzen keine Berechtigung um Daten nach Excel zu exportieren.", MsgBoxStyle.Information, "Export nicht möglich")
            Else
                MsgBox("You have no permission to export data to Excel.", MsgBoxStyle.Information, "Export nicht möglich")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as ButtonClick_ContactList, exporting the "COMPANY" entity from the company list
    ''' toolbar.
    ''' </summary>
    Public Sub ButtonClick_CompanyList(ByVal Text As String)
        If Me.HasPermission = True Then
            If Me.AM.gLicenser.KeyNotValid = True Then
                Dim MyMessage As String
                If Me.AM.GetLanguage = enumActVersion.German Then
                    MyMessage = "Ihre # Lizenz ist für diese Act Version nicht gültig. Bitte aktualisieren Sie Ihre Lizenz."
                Else
                    MyMessage = "Your # license is not valid for this Act version. Please upgrade your license."
                End If
                MsgBox(MyMessage.Replace("#", "Current View to Excel"), MsgBoxStyle.Exclamation, "Current View to Excel")
            End If
            Me.Start(enumViewMode.List, "COMPANY", Nothing)
        Else
            If Me.AM.GetLanguage = enumActVersion.German Then
                MsgBox("Sie besitzen keine Berechtigung um Daten nach Excel zu exportieren.", MsgBoxStyle.Information, "Export nicht möglich")
            Else
                MsgBox("You have no permission to export data to Excel.", MsgBoxStyle.Information, "Export nicht möglich")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Detail handlers add a formQuestion dialog between the license warning and the export,
    ''' choosing whether the current contact list goes along.
    ''' </summary>
    Public Sub ButtonClick_ContactDetail(ByVal Text As String)
        If Me.HasPermission = True Then
            If Me.AM.gLicenser.KeyNotValid = True Then
                Dim MyMessage As String
                If Me.AM.GetLanguage = enumActVersion.German Then
                    MyMessage = "Ihre # Lizenz ist für diese Act Version nicht gültig. Bitte aktualisieren Sie Ihre Lizenz."
                Else
                    MyMessage = "Your # license is not valid for this Act version. Please upgrade your license."
                End If
                MsgBox(MyMessage.Replace("#", "Current View to Excel"), MsgBoxStyle.Exclamation, "Current View to Excel")
            End If
            Dim frmQuestion As New formQuestion(AM)
            ' Yes passes AppState's current contact list to formMain, No passes Nothing; any other
            ' result, such as closing the dialog, skips the export entirely.
            Select Case frmQuestion.ShowDialog()
                Case DialogResult.Yes
                    Me.Start(enumViewMode.Detail, "CONTACT", Me.AM.AppState.CurrentContactList)
                Case DialogResult.No
                    Me.Start(enumViewMode.Detail, "CONTACT", Nothing)
            End Select
        Else
            If Me.AM.GetLanguage = enumActVersion.German Then
                MsgBox("Sie besitzen keine Berechtigung um Daten nach Excel zu exportieren.", MsgBoxStyle.Information, "Export nicht möglich")
            Else
                MsgBox("You have no permission to export data to Excel.", MsgBoxStyle.Information, "Export nicht möglich")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Detail flow as in ButtonClick_ContactDetail, passing AppState.CurrentGroupList on Yes.
    ''' </summary>
    Public Sub ButtonClick_GroupDetail(ByVal Text As String)
        If Me.HasPermission = True Then
            If Me.AM.gLicenser.KeyNotValid = True Then
                Dim MyMessage As String
                If Me.AM.GetLanguage = enumActVersion.German Then
                    MyMessage = "Ihre # Lizenz ist für diese Act Version nicht gültig. Bitte aktualisieren Sie Ihre Lizenz."
                Else
                    MyMessage = "Your # license is not valid for this Act version. Please upgrade your license."
                End If
                MsgBox(MyMessage.Replace("#", "Current View to Excel"), MsgBoxStyle.Exclamation, "Current View to Excel")
            End If
            Dim frmQuestion As New formQuestion(AM)
            Select Case frmQuestion.ShowDialog()
                Case DialogResult.Yes
                    Me.Start(enumViewMode.Detail, "GROUP", Me.AM.AppState.CurrentGroupList)
                Case DialogResult.No
                    Me.Start(enumViewMode.Detail, "GROUP", Nothing)
            End Select
        Else
            If Me.AM.GetLanguage = enumActVersion.German Then
                MsgBox("Sie besitzen keine Berechtigung um Daten nach Excel zu exportieren.", MsgBoxStyle.Information, "Export nicht möglich")
            Else
                MsgBox("You have no permission to export data to Excel.", MsgBoxStyle.Information, "Export nicht möglich")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Detail flow as in ButtonClick_ContactDetail, passing AppState.CurrentCompanyList on Yes.
    ''' </summary>
    Public Sub ButtonClick_CompanyDetail(ByVal Text As String)
        If Me.HasPermission = True Then
            If Me.AM.gLicenser.KeyNotValid = True Then
                Dim MyMessage As String
                If Me.AM.GetLanguage = enumActVersion.German Then
                    MyMessage = "Ihre # Lizenz ist für diese Act Version nicht gültig. Bitte aktualisieren Sie Ihre Lizenz."
                Else
                    MyMessage = "Your # license is not valid for this Act version. Please upgrade your license."
                End If
                MsgBox(MyMessage.Replace("#", "Current View to Excel"), MsgBoxStyle.Exclamation, "Current View to Excel")
            End If
            Dim frmQuestion As New formQuestion(AM)
            Select Case frmQuestion.ShowDialog()
                Case DialogResult.Yes
                    Me.Start(enumViewMode.Detail, "COMPANY", Me.AM.AppState.CurrentCompanyList)
                Case DialogResult.No
                    Me.Start(enumViewMode.Detail, "COMPANY", Nothing)
            End Select
        Else
            If Me.AM.GetLanguage = enumActVersion.German Then
                MsgBox("Sie besitzen keine Berechtigung um Daten nach Excel zu exportieren.", MsgBoxStyle.Information, "Export nicht möglich")
            Else
                MsgBox("You have no permission to export data to Excel.", MsgBoxStyle.Information, "Export nicht möglich")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Detail flow as in ButtonClick_ContactDetail, passing AppState.CurrentOpportunities on Yes;
    ''' its button is only added on version 12 or later.
    ''' </summary>
    Public Sub ButtonClick_OpportunityDetail(ByVal Text As String)
        If Me.HasPermission = True Then
            If Me.AM.gLicenser.KeyNotValid = True Then
                Dim MyMessage As String
                If Me.AM.GetLanguage = enumActVersion.German Then
                    MyMessage = "Ihre # Lizenz ist für diese Act Version nicht gültig. Bitte aktualisieren Sie Ihre Lizenz."
                Else
                    MyMessage = "Your # license is not valid for this Act version. Please upgrade your license."
                End If
                MsgBox(MyMessage.Replace("#", "Current View to Excel"), MsgBoxStyle.Exclamation, "Current View to Excel")
            End If
            Dim frmQuestion As New formQuestion(AM)
            Select Case frmQuestion.ShowDialog()
                Case DialogResult.Yes
                    Me.Start(enumViewMode.Detail, "OPPORTUNITY", Me.AM.AppState.CurrentOpportunities)
                Case DialogResult.No
                    Me.Start(enumViewMode.Detail, "OPPORTUNITY", Nothing)
            End Select
        Else
            If Me.AM.GetLanguage = enumActVersion.German Then
                MsgBox("Sie besitzen keine Berechtigung um Daten nach Excel zu exportieren.", MsgBoxStyle.Information, "Export nicht möglich")
            Else
                MsgBox("You have no permission to export data to Excel.", MsgBoxStyle.Information, "Export nicht möglich")
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' ShowDialog blocks until formMain closes, so the clicked handler waits on the export form;
    ''' MyForm is not kept once it returns.
    ''' </summary>
    Private Sub Start(ByVal ViewMode As enumViewMode, ByVal Entity As String, ByVal List As Object)
        Dim MyForm As New formMain(Me.AM, ViewMode, Entity, List)
        MyForm.ShowDialog()
    End Sub

#Region "_App Events"
    ''' <summary>
    ''' Removes the buttons under the same toolbar names and ids AddButtons uses; an id that does
    ''' not match leaves its button on the toolbar after logoff. Only the last removal is wrapped in
    ''' Try, so an exception from an earlier RemoveButton leaves this handler.
    ''' </summary>
    Private Sub _App_BeforeLogoff(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _App.BeforeLogoff
        Me.AM.RemoveButton(Me.AM.ActNames(enumNames.ContactListToolBar), "CurrentViewToExcel_ContactList")
        Me.AM.RemoveButton(Me.AM.ActNames(enumNames.GroupListToolBar), "CurrentViewToExcel_GroupList")
        Me.AM.RemoveButton(Me.AM.ActNames(enumNames.CompanyListToolBar), "CurrentViewToExcel_CompanyList")
        Me.AM.RemoveButton(Me.AM.ActNames(enumNames.OpportunityToolBar), "CurrentViewToExcel_Opportunity")
        Me.AM.RemoveButton(Me.AM.ActNames(enumNames.TaskToolBar), "CurrentViewToExcel_Task")

        Me.AM.RemoveButton(Me.AM.ActNames(enumNames.ContactDetailToolBar), "CurrentViewToExcel_ContactDetail")
        Me.AM.RemoveButton(Me.AM.ActNames(enumNames.GroupDetailToolBar), "CurrentViewToExcel_GroupDetail")
        Me.AM.RemoveButton(Me.AM.ActNames(enumNames.CompanyDetailToolBar), "CurrentViewToExcel_CompanyDetail")
        Try
            ' The opportunity detail button exists only from version 12, matching the condition in
            ' AddButtons; a failure here is ignored.
            If Me.AM.ActVersion >= 12 Then Me.AM.RemoveButton(Me.AM.ActNames(enumNames.OpportunityDetailToolBar), "CurrentViewToExcel_OpportunityDetail")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Called directly on each view change and again from the timer. A button is added when
    ''' ButtonExists reports it absent, or on the first pass regardless. The whole pass sits in one
    ''' Try, so an exception at any button skips the rest and leaves FirstTime True, and the next
    ''' call adds all of them again.
    ''' </summary>
    Private Sub AddButtons()
        Try
            ' VB's Or evaluates both sides, so ButtonExists is still called even when FirstTime is
            ' already True.
            If Me.AM.ButtonExists(Me.AM.ActNames(enumNames.ContactListToolBar), "CurrentViewToExcel_ContactList") = False Or Me.FirstTime = True Then
                ' Each button gets its own CommandHandler bound to the matching ButtonClick
                ' method; the toolbar name comes from ActNames indexed by an enumNames value.
                Me.AM.AddButton(Me.AM.ActNames(enumNames.ContactListToolBar), "CurrentViewToExcel_ContactList", "Excel Export", "Excel Export", Me.AM.GetIconFromRessource("CurrentViewToExcel.ico"), New CommandHandler(AddressOf ButtonClick_ContactList))
            End If
            If Me.AM.ButtonExists(Me.AM.ActNames(enumNames.GroupListToolBar), "CurrentViewToExcel_GroupList") = False Or Me.FirstTime = True Then
                Me.AM.AddButton(Me.AM.ActNames(enumNames.GroupListToolBar), "CurrentViewToExcel_GroupList", "Excel Export", "Excel Export", Me.AM.GetIconFromRessource("CurrentViewToExcel.ico"), New CommandHandler(AddressOf ButtonClick_GroupList))
            End If
            If Me.AM.ButtonExists(Me.AM.ActNames(enumNames.CompanyListToolBar), "CurrentViewToExcel_CompanyList") = False Or Me.FirstTime = True Then
                Me.AM.AddButton(Me.AM.ActNames(enumNames.CompanyListToolBar), "CurrentViewToExcel_CompanyList", "Excel Export", "Excel Export", Me.AM.GetIconFromRessource("CurrentViewToExcel.ico"), New CommandHandler(AddressOf ButtonClick_CompanyList))
            End If
            If Me.AM.ButtonExists(Me.AM.ActNames(enumNames.OpportunityToolBar), "CurrentViewToExcel_Opportunity") = False Or Me.FirstTime = True Then
                Me.AM.AddButton(Me.AM.ActNames(enumNames.OpportunityToolBar), "CurrentViewToExcel_Opportunity", "Excel Export", "Excel Export", Me.AM.GetIconFromRessource("CurrentViewToExcel.ico"), New CommandHandler(AddressOf ButtonClick_Opportunity))
            End If
            If Me.AM.ButtonExists(Me.AM.ActNames(enumNames.TaskToolBar), "CurrentViewToExcel_Task") = False Or Me.FirstTime = True Then
                Me.AM.AddButton(Me.AM.ActNames(enumNames.TaskToolBar), "CurrentViewToExcel_Task", "Excel Export", "Excel Export", Me.AM.GetIconFromRessource("CurrentViewToExcel.ico"), New CommandHandler(AddressOf ButtonClick_Task))
            End If

            If Me.AM.ButtonExists(Me.AM.ActNames(enumNames.ContactDetailToolBar), "CurrentViewToExcel_ContactDetail") = False Or Me.FirstTime = True Then
                Me.AM.AddButton(Me.AM.ActNames(enumNames.ContactDetailToolBar), "CurrentViewToExcel_ContactDetail", "Excel Export", "Excel Export", Me.AM.GetIconFromRessource("CurrentViewToExcel.ico"), New CommandHandler(AddressOf ButtonClick_ContactDetail))
            End If
            If Me.AM.ButtonExists(Me.AM.ActNames(enumNames.GroupDetailToolBar), "CurrentViewToExcel_GroupDetail") = False Or Me.FirstTime = True Then
                Me.AM.AddButton(Me.AM.ActNames(enumNames.GroupDetailToolBar), "CurrentViewToExcel_GroupDetail", "Excel Export", "Excel Export", Me.AM.GetIconFromRessource("CurrentViewToExcel.ico"), New CommandHandler(AddressOf ButtonClick_GroupDetail))
            End If
            If Me.AM.ButtonExists(Me.AM.ActNames(enumNames.CompanyDetailToolBar), "CurrentViewToExcel_CompanyDetail") = False Or Me.FirstTime = True Then
                Me.AM.AddButton(Me.AM.ActNames(enumNames.CompanyDetailToolBar), "CurrentViewToExcel_CompanyDetail", "Excel Export", "Excel Export", Me.AM.GetIconFromRessource("CurrentViewToExcel.ico"), New CommandHandler(AddressOf ButtonClick_CompanyDetail))
            End If
            ' Only hosts whose ActVersion is 12 or higher get the opportunity detail button.
            If Me.AM.ActVersion >= 12 Then
                If Me.AM.ButtonExists(Me.AM.ActNames(enumNames.OpportunityDetailToolBar), "CurrentViewToExcel_OpportunityDetail") = False Or Me.FirstTime = True Then
                    Me.AM.AddButton(Me.AM.ActNames(enumNames.OpportunityDetailToolBar), "CurrentViewToExcel_OpportunityDetail", "Excel Export", "Excel Export", Me.AM.GetIconFromRessource("CurrentViewToExcel.ico"), New CommandHandler(AddressOf ButtonClick_OpportunityDetail))
                End If
            End If
            ' Reached only if no ButtonExists or AddButton call threw, so later passes switch to
            ' adding missing buttons only.
            FirstTime = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stopping first makes the timer one-shot: AddButtons runs once more, 2500 ms after the latest
    ''' view change, and a second pass picks up any button the immediate call did not add.
    ''' </summary>
    Private Sub ButtonTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonTimer.Tick
        Me.ButtonTimer.Stop()
        Me.AddButtons()
    End Sub

    ''' <summary>
    ''' Adds the buttons immediately, then arms the delayed retry.
    ''' </summary>
    Private Sub _App_CurrentViewChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _App.CurrentViewChanged
        Me.AddButtons()
        Try
            ' A new timer is created on every view change; the earlier one is disposed, which stops
            ' it. Because ButtonTimer is declared WithEvents, assigning it moves the Tick handler to
            ' the new instance.
            If Me.ButtonTimer IsNot Nothing Then Me.ButtonTimer.Dispose()
            Me.ButtonTimer = New System.Windows.Forms.Timer
            ' Interval is in milliseconds. Since each view change replaces the timer, a burst of
            ' view changes within 2.5 seconds ends in a single retry after the last one.
            Me.ButtonTimer.Interval = 2500
            ' Setting Enabled to True already starts a Windows Forms timer; the Start call that
            ' follows has the same effect.
            Me.ButtonTimer.Enabled = True
            Me.ButtonTimer.Start()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub _App_AfterLogon(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _App.AfterLogon
        ' The configuration is reread on each logon, before the license checks.
        Me.AM.Config.ReadConfig()
        ' A licensed key is demoted when the host is version 11 or newer and either the key's
        ' major version is below both the host version and 11, or the host is 15 or newer and the
        ' key is below 15. Host 12, key 10: 10 < 12 and 10 < 11, demoted. Host 14, key 11: 11 < 11
        ' fails and 14 >= 15 fails, kept. Host 15, key 14: second part holds, demoted. Hosts below
        ' 11 skip the check.
        If Me.AM.ActVersion >= 11 AndAlso Me.AM.gLicenser.Licensed = True AndAlso ((Me.AM.gLicenser.KeyData.VersionMajor < Me.AM.ActVersion And Me.AM.gLicenser.KeyData.VersionMajor < 11) Or (Me.AM.ActVersion >= 15 And Me.AM.gLicenser.KeyData.VersionMajor < 15)) Then
            ' Licensed becomes False and KeyNotValid becomes True; KeyNotValid is what makes the
            ' button handlers show the upgrade warning.
            Me.AM.gLicenser.Licensed = False
            Me.AM.Log("Key Version not valid for App. Version")
            Me.AM.gLicenser.KeyNotValid = True
        End If

        ' Runs whether or not the key was demoted above.
        Me.AM.CheckLicense()
    End Sub

#End Region

End Class

''' <summary>
''' Of these fields, this class reads only VersionMajor, through gLicenser.KeyData, comparing it
''' with ActVersion at logon.
''' </summary>
Public Structure LicKeyData
    Public Name1 As String
    Public Name2 As String
    Public Name3 As String
    Public OrgName3 As String
    Public Key As String
    Public ProductID As Integer
    Public Licenses As Integer
    Public Serial As Integer
    Public VersionMajor As Integer
    Public VersionMinor As Integer
End Structure

''' <summary>
''' Explicit values tie each member to a fixed Integer, so reordering the members does not change
''' what a stored or compared number means.
''' </summary>
Public Enum enumActElementType As Integer
    Notes = 0
    Histories = 1
    Activities = 2
    Opportunities = 3
    Contacts = 4
    Groups = 5
    Companies = 6
    SecondaryContacts = 7
    Documents = 8
End Enum

''' <summary>
''' GetLanguage returns this type; the handlers here compare it only against German to choose the
''' message language.
''' </summary>
Public Enum enumActVersion As Integer
    German = 0
    US = 1
    Dutch = 2
    French = 3
    Spanish = 4
End Enum

''' <summary>
''' Used as the index into ActNames; AddButtons and BeforeLogoff use only the ToolBar members, each
''' paired with one button id.
''' </summary>
Public Enum enumNames As Integer
    ContactDetailView = 0
    ContactDetailToolBar = 1
    ContactListView = 2
    ContactListToolBar = 3
    GroupDetailView = 4
    GroupDetailToolBar = 5
    GroupListView = 6
    GroupListToolBar = 7
    CompanyDetailView = 8
    CompanyDetailToolBar = 9
    CompanyListView = 10
    CompanyListToolBar = 11
    OpportunityToolBar = 12
    OpportunityDetailToolBar = 13
    OpportunityView = 14
    TaskView = 15
    CalendarView = 16
    TaskToolBar = 17
End Enum

Public Enum enumPath As Integer
    Attachments = 0
    Backup = 1
    Layouts = 2
    Queries = 3
    Reports = 4
    Templates = 5
    PAD = 6
    InstallPath = 7
End Enum

''' <summary>
''' Start passes it on to formMain: List for the list toolbars, Detail for the detail toolbars.
''' </summary>
Public Enum enumViewMode As Integer
    Detail = 0
    List = 1
End Enum

''' <summary>
''' The product ids that Licenser checks a key against.
''' </summary>
Public Enum enumPlugin As Integer
    CURRENTVIEWTOEXCEL = 1
    A24OFFICE2010 = 2
End Enum
