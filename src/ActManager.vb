' Wraps the host ActApplication with helpers for the plugin. The constructor reads the host
' version, UI language and product type, and chooses a license. CheckLicense depends on that
' constructor, because it compares the license's major version with ActVersion. ActNames finds
' which localized toolbar caption exists in the running host, and callers pass that caption as the
' ToolBar argument of AddButton. AddButton, RemoveButton and ButtonExists share
' PluginCommandBarControls to track plugin buttons. The remaining helpers cover paths, logging,
' lookups by GUID, tabs and grids of the current view, and RTF/HTML to plain text conversion.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports Act.Framework
Imports Act.Framework.Groups
Imports Act.UI
Imports Act.UI.Core
Imports C1.C1Excel

Imports Microsoft.Win32
Imports Act.Shared
Imports Act
Imports System.Drawing

Public Class ActManager

#Region " Member Variables "
    ''' <summary>
    ''' Set once in New. Every framework, view and command-bar helper below goes through this
    ''' reference.
    ''' </summary>
    Private WithEvents _App As ActApplication
    ''' <summary>
    ''' Chosen in New from the registry Language value. Any value other than DE, NL or FR, including
    ''' a missing one, falls back to US.
    ''' </summary>
    Private _lg As enumActVersion
    ''' <summary>
    ''' Log appends to this file only while Config.WithLog is set.
    ''' </summary>
    Private _LogFileName As String = System.Windows.Forms.Application.StartupPath & "\PlugIns\CurrentViewToExcel.log"
#End Region
#Region " Public Variables "
    ''' <summary>
    ''' Field initializers run before the constructor body, so Config is built with a reference to
    ''' this manager before _App, ActVersion and the language are assigned.
    ''' </summary>
    Public Config As New Config(Me, System.Windows.Forms.Application.StartupPath + "\PlugIns\CurrentViewToExcel.ini")
    Public IsLicensed As Boolean = False
#End Region
#Region " Private Variables "
    Private InitMenuOK As Boolean = False
#End Region

    'Define Event & Eventhandler for Menu-Initialization
    Event MenuInit()

    ''' <summary>
    ''' Stays 0 when Productversion cannot be read. Otherwise Val keeps only the leading numeric
    ''' part, so "12.0.1" gives 12.
    ''' </summary>
    Public ActVersion As Integer
    ''' <summary>
    ''' True when the registry Product value contains "WEB" anywhere, compared case-insensitively.
    ''' </summary>
    Private IsWeb As Boolean = False
    ''' <summary>
    ''' Starts with the plugin's own license file; New may replace it with the suite license.
    ''' </summary>
    Public gLicenser As New Licenser(enumPlugin.CURRENTVIEWTOEXCEL, System.Windows.Forms.Application.StartupPath + "\PlugIns\CurrentViewToExcel.lic")
    ''' <summary>
    ''' Holds the buttons this plugin added, plus any that ButtonExists found already present on a
    ''' toolbar.
    ''' </summary>
    Public PluginCommandBarControls As New ArrayList

    Public Sub New(ByVal App As ActApplication)
        _App = App

        'Get system language
        Dim rootKey As RegistryKey
        Try
            ' Read late-bound through CObj. Any exception leaves ActVersion at 0.
            ActVersion = Val(CObj(App).Productversion)
        Catch ex As Exception
            ' do nothing - error in app.Productversion
        End Try
        ' The suite license replaces the plugin license only when the plugin one is not licensed
        ' and the suite file exists. The replacement is kept even if it is not licensed either.
        If gLicenser.Licensed = False AndAlso File.Exists(System.Windows.Forms.Application.StartupPath + "\PlugIns\A24Office2010.lic") Then gLicenser = New Licenser(enumPlugin.A24OFFICE2010, System.Windows.Forms.Application.StartupPath + "\PlugIns\A24Office2010.lic")

        ' If this key is absent, OpenSubKey returns Nothing and the Language read below throws out
        ' of the constructor. Only the Product read is wrapped in Try.
        rootKey = Registry.LocalMachine.OpenSubKey("Software\Act\Install")
        ' NZ turns a missing value into "", which then goes through trimming and upper-casing. For
        ' example " de " becomes "DE" and selects German.
        Select Case CStr(NZ(rootKey.GetValue("Language"), "")).Trim.ToUpper
            Case "DE" : _lg = enumActVersion.German
            Case "NL" : _lg = enumActVersion.Dutch
            Case "FR" : _lg = enumActVersion.French
            Case Else : _lg = enumActVersion.US
        End Select
        Try
            ' A substring test: any Product value whose upper-cased text contains "WEB", such as
            ' "xyz web", sets IsWeb.
            If CStr(NZ(rootKey.GetValue("Product"), "")).Trim.ToUpper.IndexOf("WEB") > -1 Then
                IsWeb = True
            End If
        Catch ex As Exception
            ' do nothing - error in rootkey.getvalue("Product")
        End Try
        ' Closed only after both values are read, because both reads use this key.
        rootKey.Close()
    End Sub
    ''' <summary>
    ''' Revokes only suite licenses (ProductID A24OFFICE2010) issued for an older major version.
    ''' Example: VersionMajor 11 with ActVersion 12 is revoked, while 12 with 12 passes. If
    ''' ActVersion stayed 0, no license is revoked.
    ''' </summary>
    Public Sub CheckLicense()
        If gLicenser.Licensed And gLicenser.KeyData.ProductID = enumPlugin.A24OFFICE2010 AndAlso gLicenser.KeyData.VersionMajor < ActVersion Then
            gLicenser.Licensed = False
            ' The German message is shown only for a German host language; every other language
            ' gets the English text.
            If GetLanguage = enumActVersion.German Then
                MsgBox("Achtung! Ihre Lizenz ist für diese ACT! Version nicht gültig, bitte kontaktieren Sie den Hersteller.", MsgBoxStyle.Information, "ACT!-Excel Export")
            Else
                MsgBox("Attention! Your license is not valid for this ACT! version, please contact the publisher.", MsgBoxStyle.Information, "ACT!-Excel Export")
            End If
            ' Set together with Licensed = False so callers can tell a version mismatch apart from
            ' a license that was never valid.
            gLicenser.KeyNotValid = True
        End If
    End Sub

#Region " Public Properties "
    Public ReadOnly Property GetLanguage() As enumActVersion
        Get
            Return _lg
        End Get
    End Property
    Public ReadOnly Property App() As ActApplication
        Get
            Return _App
        End Get
    End Property
    Public ReadOnly Property AppFramework() As Act.Framework.ActFramework
        Get
            Return _App.ActFramework
        End Get
    End Property
    Public ReadOnly Property AppState() As Act.UI.ActApplicationState
        Get
            Return _App.ApplicationState
        End Get
    End Property
    ''' <summary>
    ''' Default property, so the manager can be indexed directly: manager(True) yields "v." plus the
    ''' assembly version, for example "v.1.2.0.0".
    ''' </summary>
    Default Public ReadOnly Property Version(ByVal WithPrefix As Boolean) As String
        Get
            Dim V As System.Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
            If WithPrefix Then
                Return "v." & V.ToString()
            Else
                Return V.ToString()
            End If
        End Get
    End Property
    Public Function GetActPath(ByVal PathType As enumPath) As String
        ' Every folder except InstallPath is built from the workgroup path and ends with a
        ' backslash. PAD gives just the root plus a backslash. An enum value not listed falls
        ' through and returns Nothing.
        Dim sAPP As String = _App.ActFramework.SupplementalFileManager.Workgroup.Path
        Select Case PathType
            Case enumPath.Attachments : Return sAPP & "\Attachments\"
            Case enumPath.Backup : Return sAPP & "\Backup\"
            Case enumPath.Layouts : Return sAPP & "\Layouts\"
            Case enumPath.PAD : Return sAPP & "\"
            Case enumPath.Queries : Return sAPP & "\Queries\"
            Case enumPath.Reports : Return sAPP & "\Reports\"
            Case enumPath.Templates : Return sAPP & "\Templates\"
            Case enumPath.InstallPath
                ' InstallPath comes from the registry rather than the workgroup path and gets no
                ' trailing backslash.
                Dim rootKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Act\Install")
                sAPP = CStr(rootKey.GetValue("InstallPath"))
                rootKey.Close()
                Return sAPP
        End Select
    End Function
    ''' <summary>
    ''' Opens, appends and closes the file on each call, so the file is not held open between
    ''' messages. Write failures are swallowed.
    ''' </summary>
    Public Sub Log(ByVal Message As String)
        If Me.Config.WithLog Then
            Try
                Dim sw As StreamWriter = New StreamWriter(_LogFileName, True, System.Text.Encoding.UTF8)
                ' Now.ToString uses the current culture's date format, so log timestamps differ
                ' between machines.
                sw.WriteLine(Now.ToString + " : " + Message)
                sw.Close()
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Nothing and DBNull both map to ReplaceValue. Anything else, including an empty string, is
    ''' returned unchanged.
    ''' </summary>
    Public Function NZ(ByVal Value As Object, ByVal ReplaceValue As Object) As Object
        If Value Is Nothing Then Return ReplaceValue
        If Value.GetType Is GetType(System.DBNull) Then
            Return ReplaceValue
        Else
            Return Value
        End If
    End Function
    ''' <summary>
    ''' Only DBNull counts here. Passing Nothing throws a NullReferenceException at GetType.
    ''' </summary>
    Public Function IsNull(ByVal Value As Object) As Boolean
        If Value.GetType Is GetType(System.DBNull) Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' True for Nothing, DBNull or "". A string holding only spaces, such as " ", is not empty by
    ''' this test.
    ''' </summary>
    Public Function IsEmpty(ByVal Value As Object) As Boolean
        If Value Is Nothing Then Return True
        If Value.GetType Is GetType(System.DBNull) Then
            Return True
        ElseIf Value.GetType Is GetType(String) Then
            If Value = "" Then Return True
        End If
        Return False
    End Function
#End Region
    ''' <summary>
    ''' Toolbar cases list the same toolbar's caption in several UI languages and return whichever
    ''' one the running host actually has. The result is "" when none matches. View cases return
    ''' fixed interface type names, and unlisted values return Nothing.
    ''' </summary>
    Public ReadOnly Property ActNames(ByVal Names As enumNames) As String
        Get
            Dim colNames As New ArrayList
            Select Case Names
                Case enumNames.ContactDetailToolBar
                    colNames.Add("Symboll. Kontaktdetail") : colNames.Add("Kontaktdetail-Symb.") : colNames.Add("Symbolleiste Kontaktdetail") : colNames.Add("Contact Detail Toolbar") : colNames.Add("Balk Contactpersonen") : colNames.Add("Knoppenbalk Contactpersonen") : colNames.Add("Barre d'outils Détails du contact") : colNames.Add("Barra de herramientas de detalle del contacto") : Return GetCommandBar(colNames)
                Case enumNames.GroupDetailToolBar
                    colNames.Add("Gruppendetail Symbolleiste") : colNames.Add("Group Detail Toolbar") : colNames.Add("Barra de herramientas Detalles del grupo") : colNames.Add("Barre d'outils Détails du groupe") : Return GetCommandBar(colNames)
                Case enumNames.CompanyDetailToolBar
                    colNames.Add("Firmendetails - Symbolleiste") : colNames.Add("Firmenlistedetail Symbolleiste") : colNames.Add("Company Detail Toolbar") : colNames.Add("Barra de herramientas Detalles de empresa") : colNames.Add("Barre d'outils détails de la Société") : Return GetCommandBar(colNames)


                Case enumNames.ContactListToolBar
                    colNames.Add("Symbolleiste Kontaktliste") : colNames.Add("Contact List Toolbar") : colNames.Add("Barra de herramientas de lista de contactos") : colNames.Add("Barre d'outils de liste des contacts") : Return GetCommandBar(colNames)
                Case enumNames.GroupListToolBar
                    colNames.Add("Gruppenliste Symbolleiste") : colNames.Add("Group List Toolbar") : colNames.Add("Barre d'outils liste des groupes") : Return GetCommandBar(colNames)
                Case enumNames.CompanyListToolBar
                    colNames.Add("Firmenliste - Symbolleiste") : colNames.Add("Firmenliste Toolbar") : colNames.Add("Company List Toolbar") : colNames.Add("Knoppenbalk Bedrijvenlijst") : colNames.Add("Barra de herramientas Lista de empresas") : colNames.Add("Barre d'outils liste des Sociétés") : Return GetCommandBar(colNames)

                Case enumNames.OpportunityToolBar
                    colNames.Add("Symboll. Verk.chance") : colNames.Add("Verk.chancen-Symb.") : colNames.Add("Symbol. pot. Aufträge") : colNames.Add("Opportunity List Toolbar") : colNames.Add("Barra de herramientas Lista de oportunidades") : colNames.Add("Outils Liste d'opportunités") : Return GetCommandBar(colNames)
                Case enumNames.OpportunityDetailToolBar
                    colNames.Add("Symbolleiste ""Verkaufschancendetails""") : colNames.Add("Barre d'outils des détails des opportunités") : Return GetCommandBar(colNames)


                Case enumNames.TaskToolBar
                    colNames.Add("Task List Toolbar") : colNames.Add("Symbol. Aufgabenliste") : colNames.Add("Barre d'outils liste des tâches") : Return GetCommandBar(colNames)

                Case enumNames.CompanyDetailView     : Return "Act.UI.ICompanyDetailView"
                Case enumNames.CompanyListView       : Return "Act.UI.ICompanyListView"
                Case enumNames.ContactDetailView     : Return "Act.UI.IContactDetailView"
                Case enumNames.ContactListView       : Return "Act.UI.IContactListView"
                Case enumNames.GroupDetailView       : Return "Act.UI.IGroupDetailView"
                Case enumNames.GroupListView         : Return "Act.UI.IGroupListView"
                Case enumNames.CalendarView          : Return "Act.UI.ICalendarView"
                Case enumNames.OpportunityView       : Return "Act.UI.IOpportunityView"
                Case enumNames.TaskView              : Return "Act.UI.ITaskView"
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Walks the host's command bars in their own order and returns the first whose name is in the
    ''' list. ArrayList.Contains compares strings exactly, including case.
    ''' </summary>
    Private Function GetCommandBar(ByVal CommandBarNames As ArrayList) As String
        For Each cb As CommandBar In App.Explorer.CommandBarCollection
            If CommandBarNames.Contains(cb.Name) Then Return cb.Name
        Next
        Return ""
    End Function
#Region " - Teams&Roles "
    Public Function IsCurrenUserInTeam(ByVal TeamName As String) As Boolean
        Return IsInTeam(AppFramework.CurrentUser, TeamName)
    End Function
    Public Function IsInTeam(ByVal User As Act.Framework.Users.User, ByVal TeamName As String) As Boolean
        ' A blank or whitespace-only team name never matches. Nothing would throw at Trim.
        If TeamName.Trim = "" Then Return False

        For Each team As Act.Framework.Teams.Team In AppFramework.Teams.Teams
            ' Names are compared after trimming and lower-casing, so " Sales " matches "sales". If
            ' several teams share a name, the rosters of all of them are searched.
            If TeamName.Trim.ToLower = team.Name.Trim.ToLower Then
                For Each member As Act.Framework.Users.User In team.Roster
                    ' Users are matched by ID rather than by object reference, so a separately
                    ' loaded User object for the same person still counts.
                    If member.ID.Equals(User.ID) Then Return True
                Next
            End If
        Next
        Return False
    End Function
  Public ReadOnly Property IsAdmin() As Boolean
        Get
            ' Exact, case-sensitive match against two literal role names. Any other role, such as
            ' "administrator" in lower case, is not treated as admin.
            If AppFramework.CurrentUser.Role.Name = "Administrator" Or _
                AppFramework.CurrentUser.Role.Name = "Verwalter" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
#End Region
#Region " Queries & Updates "
  Public Function GetContactsByID(ByVal ContactIDs As ArrayList) As Framework.Contacts.ContactList
        ' Upper bound is Count - 1, so an empty list gives a zero-length array rather than an
        ' error.
        Dim ContactGUIDs(ContactIDs.Count - 1) As System.Guid
        For x As Integer = 0 To ContactIDs.Count - 1
            ' Each item is unboxed to Guid. An item of any other type throws InvalidCastException
            ' out of this method.
            ContactGUIDs(x) = ContactIDs.Item(x)
        Next
        Return AppFramework.Contacts.GetContactsByID(Nothing, ContactGUIDs)
    End Function
    Public Function GetContactByID(ByVal ContactID As System.Guid) As Framework.Contacts.Contact
        Dim ContactGUIDs() As System.Guid = {ContactID}
        Try
            ' Index 0 is taken from the result. Any exception, such as indexing an empty result,
            ' yields Nothing instead.
            Return AppFramework.Contacts.GetContactsByID(Nothing, ContactGUIDs)(0)
        Catch
            Return Nothing
        End Try
    End Function
    Public Function GetGroupsByID(ByVal GroupIDs As ArrayList) As Framework.Groups.GroupList
        ' Same conversion as GetContactsByID: zero items give an empty array, and a non-Guid item
        ' throws.
        Dim GroupGUIDs(GroupIDs.Count - 1) As System.Guid
        For x As Integer = 0 To GroupIDs.Count - 1
            GroupGUIDs(x) = GroupIDs.Item(x)
        Next
        Return AppFramework.Groups.GetGroupsByID(Nothing, GroupGUIDs)
    End Function
    Public Function GetGroupByID(ByVal GroupID As System.Guid) As Framework.Groups.Group
        Dim GroupGUIDs() As System.Guid = {GroupID}
        Try
            ' Any exception while fetching or indexing the first group returns Nothing.
            Return AppFramework.Groups.GetGroupsByID(Nothing, GroupGUIDs)(0)
        Catch
            Return Nothing
        End Try
    End Function
    Public Function GetCompaniesByID(ByVal CompanyIDs As ArrayList) As Framework.Companies.CompanyList
        ' Same conversion as the contact and group lists. Non-Guid items throw.
        Dim CompanyGUIDs(CompanyIDs.Count - 1) As System.Guid
        For x As Integer = 0 To CompanyIDs.Count - 1
            CompanyGUIDs(x) = CompanyIDs.Item(x)
        Next
        Return AppFramework.Companies.GetCompaniesByID(Nothing, CompanyGUIDs)
    End Function
    Public Function GetCompanyByID(ByVal CompanyID As System.Guid) As Framework.Companies.Company
        Dim CompanyGUIDs() As System.Guid = {CompanyID}
        Try
            ' Any exception while fetching or indexing the first company returns Nothing.
            Return AppFramework.Companies.GetCompaniesByID(Nothing, CompanyGUIDs)(0)
        Catch
            Return Nothing
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Tries three routes in order. First it clicks the host's own refresh menu control if one is
    ''' bound to the refresh URN. If there is none, it calls the SDK RefreshView while the host is
    ''' flagged as deactivated. Otherwise it sends Ctrl+F5 as keystrokes. All exceptions are
    ''' swallowed.
    ''' </summary>
    Public Sub RefreshCurrentView()
        Try
            Dim ctrl As CommandBarControl = GetUICommandItem("act-ui://com.act/application/menu/view/refresh")
            If Not ctrl Is Nothing Then
                Log("------------ RefreshView URN")
                ' The click is raised late-bound through DNBBaseItem, so the host runs its normal
                ' refresh command.
                CObj(ctrl).DNBBaseItem.RaiseClick()
            Else
                ' SendKeys targets whichever window is active, so the keystroke route is taken
                ' only while the host is not flagged as deactivated.
                If ActApplication.isAppDeactivated Then
                    Log("------------ Refresh SDK")
                    _App.CurrentView.RefreshView()
                Else
                    Log("------------ Refresh F5")
                    ' "^{F5}" is Ctrl+F5; the surrounding parentheses group the keys into one
                    ' chord.
                    SendKeys.SendWait("(^{F5})")
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Depth-first search over every command bar and its nested sub-items. It returns the first
    ''' control whose Command equals the URN exactly, or Nothing if none does. Exceptions propagate
    ''' to the caller.
    ''' </summary>
    Private Function GetUICommandItem(ByVal URN As String) As CommandBarControl
        For Each cb As CommandBar In App.Explorer.CommandBarCollection
            Dim S As CommandBarControl
            For Each ctrl As CommandBarControl In cb.ControlCollection
                If ctrl.Command = URN Then Return ctrl
                If ctrl.SubItems.GetLength(0) > 0 Then
                    S = GetUICommandItem(ctrl.SubItems, URN)
                    If S IsNot Nothing Then Return S
                End If
            Next
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Recursive overload for sub-item arrays. Recursion depth equals the menu nesting depth.
    ''' </summary>
    Private Function GetUICommandItem(ByVal ACs() As CommandBarControl, ByVal URN As String) As CommandBarControl
        Dim S As CommandBarControl
        For Each ctrl As CommandBarControl In ACs
            If ctrl.Command = URN Then Return ctrl
            If ctrl.SubItems.GetLength(0) > 0 Then
                S = GetUICommandItem(ctrl.SubItems, URN)
                If S IsNot Nothing Then Return S
            End If
        Next
        Return Nothing
    End Function
#Region " Toolbars "
    ''' <summary>
    ''' Replaces any existing button with the same UniqueName first, so calling this twice does not
    ''' duplicate it. UniqueName serves as both the control name and the command key, which is how
    ''' RemoveButton and ButtonExists find the button. Failures, such as a ToolBar of "" from
    ''' ActNames, are swallowed; by then RegisterCommand may already have run.
    ''' </summary>
    Public Sub AddButton(ByVal ToolBar As String, ByVal UniqueName As String, ByVal Caption As String, ByVal ToolTip As String, ByVal Icon As Drawing.Icon, ByVal ButtonClick As CommandHandler)
        Try
            If ButtonExists(ToolBar, UniqueName) Then Me.RemoveButton(ToolBar, UniqueName)
            Dim cbb As New CommandBarButton(Caption, ToolTip, Nothing, UniqueName, Icon)
            cbb.DisplayStyle = CommandBarControl.ItemDisplayStyle.ImageAndText
            _App.RegisterCommand(UniqueName, ButtonClick)
            _App.Explorer.CommandBarCollection.Item(ToolBar).ControlCollection.Add(cbb)
            PluginCommandBarControls.Add(cbb)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Same sequence as the Icon overload; the one Image is passed for both image arguments.
    ''' </summary>
    Public Sub AddButton(ByVal ToolBar As String, ByVal UniqueName As String, ByVal Caption As String, ByVal ToolTip As String, ByVal Image As Drawing.Image, ByVal ButtonClick As CommandHandler)
        Try
            If ButtonExists(ToolBar, UniqueName) Then Me.RemoveButton(ToolBar, UniqueName)
            Dim cbb As New CommandBarButton(Caption, ToolTip, Nothing, UniqueName, Image, Image)
            cbb.DisplayStyle = CommandBarControl.ItemDisplayStyle.ImageAndText
            _App.RegisterCommand(UniqueName, ButtonClick)
            _App.Explorer.CommandBarCollection.Item(ToolBar).ControlCollection.Add(cbb)
            PluginCommandBarControls.Add(cbb)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Looks the resource up through GetFromRessource. A missing resource yields a Nothing stream,
    ''' and constructing the Icon from it throws to the caller.
    ''' </summary>
    Public Function GetIconFromRessource(ByVal IconName As String) As Drawing.Icon
        Return New Drawing.Icon(Me.GetFromRessource(IconName))
    End Function
    ''' <summary>
    ''' A missing resource makes Image.FromStream throw to the caller.
    ''' </summary>
    Public Function GetImageFromRessource(ByVal ImageName As String) As Drawing.Image
        Return Drawing.Image.FromStream(Me.GetFromRessource(ImageName))
    End Function
    Private Function GetFromRessource(ByVal Name As String) As IO.Stream
        Dim myAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        ' Manifest resource names are prefixed with the assembly name. For example, assembly "Foo"
        ' and Name "excel.ico" give "Foo.excel.ico". The lookup is case-sensitive.
        Return myAssembly.GetManifestResourceStream(myAssembly.GetName().Name & "." & Name)
    End Function
    Public Sub RemoveButton(ByVal ToolBar As String, ByVal UniqueName As String)
        Try
            ' ButtonExists also adopts the found button into PluginCommandBarControls, so the
            ' Remove on the tracking list below finds it.
            If Not ButtonExists(ToolBar, UniqueName) Then Exit Sub
            ' The command is revoked before the control is removed, so the handler registered by
            ' AddButton is released as well.
            _App.RevokeCommand(UniqueName)
            Dim btn As CommandBarControl = _App.Explorer.CommandBarCollection.Item(ToolBar).ControlCollection.Item(UniqueName)
            _App.Explorer.CommandBarCollection.Item(ToolBar).ControlCollection.Remove(btn)
            PluginCommandBarControls.Remove(btn)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Besides answering the question, this adds a found button to PluginCommandBarControls. An
    ''' unknown toolbar, a missing name, or a control that is not a CommandBarButton all end in the
    ''' Catch and return False.
    ''' </summary>
    Public Function ButtonExists(ByVal ToolBar As String, ByVal UniqueName As String) As Boolean
        Try
            Dim btn As CommandBarButton = _App.Explorer.CommandBarCollection.Item(ToolBar).ControlCollection.Item(UniqueName)
            If btn Is Nothing Then Return False
            If Not PluginCommandBarControls.Contains(btn) Then PluginCommandBarControls.Add(btn)
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
#End Region
#Region " ActTab & ActElements "
    Public Function GetConnectionString() As String
        ' Removes the exact, case-sensitive text "provider=Sql;" from the loader's connection
        ' string. On failure the private overload's "" passes through unchanged.
        Return GetConnectionString(AppFramework).Replace("provider=Sql;", "")
    End Function
    ''' <summary>
    ''' Reads the SessionManager's non-public instance fields by reflection and returns the
    ''' ConnectionString of the first field holding a CommandLoader. If no field matches or anything
    ''' throws, the result is "". The ReflectionPermission assert grants the reflection permission
    ''' for this call under code access security.
    ''' </summary>
    Private Function GetConnectionString(ByVal AF As ActFramework) As String
        Try
            Dim perm As New Security.Permissions.ReflectionPermission(Security.Permissions.ReflectionPermissionFlag.AllFlags)
            perm.Assert()
            For Each oFI As Reflection.FieldInfo In AF.SessionManager.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                If TypeOf oFI.GetValue(AF.SessionManager) Is Act.Data.CommandLoader Then
                    Return CType(oFI.GetValue(AF.SessionManager), Act.Data.CommandLoader).ConnectionString
                End If
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Uses the same reflection search as GetConnectionString. It builds an OLE DB string from the
    ''' loader's DataSource, InitialCatalog, UserId and Password, and returns "" when no loader is
    ''' found or an exception occurs.
    ''' </summary>
    Public Function GetOLEDBConnectionString() As String
        Try
            Dim perm As New Security.Permissions.ReflectionPermission(Security.Permissions.ReflectionPermissionFlag.AllFlags)
            perm.Assert()
            Dim oFI As Reflection.FieldInfo
            For Each oFI In AppFramework.SessionManager.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                If TypeOf oFI.GetValue(AppFramework.SessionManager) Is Act.Data.CommandLoader Then
                    Return "Provider=sqloledb;" & _
                    "Data Source=" & CType(oFI.GetValue(AppFramework.SessionManager), Act.Data.CommandLoader).DataSource & ";" & _
                    "Initial Catalog=" & CType(oFI.GetValue(AppFramework.SessionManager), Act.Data.CommandLoader).InitialCatalog & ";" & _
                    "User Id=" & CType(oFI.GetValue(AppFramework.SessionManager), Act.Data.CommandLoader).UserId & ";" & _
                    "Password=" & CType(oFI.GetValue(AppFramework.SessionManager), Act.Data.CommandLoader).Password & ";"
                End If
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Exact, case-sensitive caption match. If GetTabControl finds no tab control, Tabs is Nothing
    ''' and the loop throws to the caller.
    ''' </summary>
    Public Function GetTab(ByVal TabCaption As String) As TabPage
        Dim Tabs As TabControl = GetTabControl()
        For Each Tab As TabPage In Tabs.TabPages
            If Tab.Text = TabCaption Then Return Tab
        Next
        Return Nothing
    End Function
    Public Function GetTabWithTag(ByVal TagString As String) As TabPage
        Dim Tabs As TabControl = GetTabControl()
        For Each Tab As TabPage In Tabs.TabPages
            ' A tab with no Tag converts to Nothing, which VB string comparison treats as "". So
            ' TagString "" matches untagged tabs.
            If CType(Tab.Tag, String) = TagString Then Return Tab
        Next
        Return Nothing
    End Function
    Public Function TabWithTagExists(ByVal TagString As String) As Boolean
        Return (GetTabWithTag(TagString) IsNot Nothing)
    End Function
    ''' <summary>
    ''' The new tab is appended after the existing tabs. The tag is what GetTabWithTag and
    ''' TabWithTagExists later search for.
    ''' </summary>
    Public Function AddUITab(ByVal TabCaption As String, ByVal TagEntry As String) As TabPage
        Dim Tab As New TabPage(TabCaption)
        Dim Tabs As TabControl = GetTabControl()
        Tabs.TabPages.Add(Tab)
        Tab.Tag = TagEntry
        Return Tab
    End Function
    ''' <summary>
    ''' First looks in the current view form for a child named "PanelTabs" containing a TabControl
    ''' named "Tabs". Failing that, it tries a fixed child-index path and checks the runtime type
    ''' name. Returns Nothing when neither is found. The cast of CurrentView to Form sits outside
    ''' the Try, so a view that is not a Form throws.
    ''' </summary>
    Public Function GetTabControl() As TabControl
        For Each ctrl As Control In CType(_App.CurrentView, System.Windows.Forms.Form).Controls
            If ctrl.Name = "PanelTabs" Then
                For Each subCtrl As Control In ctrl.Controls
                    If subCtrl.Name = "Tabs" And TypeOf subCtrl Is TabControl Then Return CType(subCtrl, TabControl)
                Next
            End If
        Next

        'Get UI Component level TabControl
        'Alternate way to get at details control
        Try
            ' This index path depends on the exact control layout of the current view. Any index
            ' out of range or null child is caught and ends the search.
            Dim ctrlView As Control = CObj(_App.CurrentView).controls(4).controls(1).controls(0).controls(0)
            If ctrlView.GetType.ToString = "Act.UI.TabPage.ActTabControl" Then Return CType(ctrlView, TabControl)
        Catch ex As Exception
            'do nothing - error in _App.CurrentView()...
        End Try
    End Function
    ''' <summary>
    ''' Maps the element type to the internal Name of a detail tab. It then collects the data source
    ''' object of every row, or only the selected rows, from the grid that is assumed to be the
    ''' first control inside the tab's first control. Rows with no data source are skipped.
    ''' </summary>
    Public Function GetElements(ByVal ActElementType As enumActElementType, ByVal OnlySelected As Boolean) As ArrayList
        Dim TabName As String
        Dim ResultCollection As New ArrayList
        Dim Tabs As TabControl = GetTabControl()
        Select Case ActElementType
            Case enumActElementType.Notes : TabName = "notesTab"
            Case enumActElementType.Histories : TabName = "historyTab"
            Case enumActElementType.Activities : TabName = "activitiesTab"
            Case enumActElementType.Opportunities : TabName = "opportunityTab"
            Case enumActElementType.Contacts : TabName = "contactsTab"
            ' Groups and Companies read the same tab.
            Case enumActElementType.Groups, enumActElementType.Companies : TabName = "groupsTab"
            Case enumActElementType.SecondaryContacts : TabName = "secondaryTab"
            Case enumActElementType.Documents : TabName = "libraryTab"
        End Select
        For Each Tab As TabPage In Tabs.TabPages
            ' Compares the tab's control Name, not its caption, case-insensitively. An element
            ' type not listed above leaves TabName as Nothing, and ToUpper then throws.
            If Tab.Name.ToUpper = TabName.ToUpper Then
                Dim grid As Object = Tab.Controls.Item(0).Controls(0)
                If OnlySelected Then
                    ' The grid is accessed late-bound; rows and rows.selected are enumerated
                    ' through IEnumerable.
                    For Each obj As Object In CType(grid.rows.selected, IEnumerable)
                        If obj.datasource IsNot Nothing Then ResultCollection.Add(obj.datasource)
                    Next
                Else
                    For Each obj As Object In CType(grid.rows, IEnumerable)
                        If obj.datasource IsNot Nothing Then ResultCollection.Add(obj.datasource)
                    Next
                End If
                ' Only the first matching tab is read.
                Exit For
            End If
        Next
        Return ResultCollection
    End Function

#End Region
#Region " Stringfunctions "
    ''' <summary>
    ''' Drops the first zero among the digits that follow any "]" prefix, provided that zero is the
    ''' first digit found, and prefixes "+CountryCode ". Example: "(0711) 12345" with CountryCode
    ''' 49: "(" is skipped, the 0 is removed, giving "+49 (711) 12345". A number whose first digit
    ''' is non-zero is left alone.
    ''' </summary>
    Public Function GetFormattedPhoneNumber(ByVal PhoneNumber As Framework.Phones.PhoneNumber) As String
        Try
            If PhoneNumber Is Nothing Then Return ""
            Dim FormatedNumber As String = PhoneNumber.FormattedNumber.Trim
            ' IndexOf returns -1 when there is no "]", so Pos becomes 0 and the scan starts at the
            ' first character.
            Dim Pos As Integer = FormatedNumber.IndexOf("]") + 1
            If FormatedNumber.Length > 0 Then
                For x As Integer = Pos To FormatedNumber.Length - 1
                    If IsNumeric(FormatedNumber.Substring(x, 1)) Then
                        If FormatedNumber.Substring(x, 1) <> "0" Then
                            Exit For
                        Else
                            If FormatedNumber.Length - 1 > x Then
                                FormatedNumber = FormatedNumber.Substring(0, x) & FormatedNumber.Substring(x + 1)
                                Exit For
                            Else
                                ' When the zero is the last character, only the text before it is
                                ' kept. For example, "0" alone becomes "".
                                FormatedNumber = FormatedNumber.Substring(0, x)
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If
            ' The country code is added even when the number became empty, giving for example "+49
            ' ".
            FormatedNumber = "+" & PhoneNumber.CountryCode.ToString() & " " & FormatedNumber
            Return FormatedNumber
        Catch ex As Exception
            ' Any exception, such as a null FormattedNumber, yields "".
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Flattens line breaks and spaces, drops head, script and style blocks, and turns table, line
    ''' and block tags into tabs and CRs. It then removes every other tag, replaces a few named
    ''' entities, tidies whitespace runs, and ends with LF line breaks. On any exception, including
    ''' a Nothing source, the input is returned unchanged.
    ''' </summary>
    Public Function StripHTML(ByVal source As String) As String
        Try
            Dim output As String

            'remove line breaks and tabs
            output = source.Replace(vbCr, " ")
            ' A CR followed by LF becomes two spaces here, which the next line collapses to one.
            ' So plain text "a" CR LF "b" comes out as "a b".
            output = output.Replace(vbLf, " ")
            output = output.Replace(vbTab, String.Empty)
            ' Collapses runs of spaces to one before the tag patterns below run.
            output = System.Text.RegularExpressions.Regex.Replace(output, "( )+", " ")

            'remove head, script and style sections
            output = System.Text.RegularExpressions.Regex.Replace(output, "<( )*head([^>])*>", "<head>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            output = System.Text.RegularExpressions.Regex.Replace(output, "(<( )*(/)( )*head( )*>)", "</head>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' The .* is greedy and line breaks are already spaces, so everything from the first
            ' <head> to the last </head> is removed in one match. The same applies to script and
            ' style below.
            output = System.Text.RegularExpressions.Regex.Replace(output, "(<head>).*(</head>)", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            output = System.Text.RegularExpressions.Regex.Replace(output, "<( )*script([^>])*>", "<script>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            output = System.Text.RegularExpressions.Regex.Replace(output, "(<( )*(/)( )*script( )*>)", "</script>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            output = System.Text.RegularExpressions.Regex.Replace(output, "(<script>).*(</script>)", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            output = System.Text.RegularExpressions.Regex.Replace(output, "<( )*style([^>])*>", "<style>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            output = System.Text.RegularExpressions.Regex.Replace(output, "(<( )*(/)( )*style( )*>)", "</style>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            output = System.Text.RegularExpressions.Regex.Replace(output, "(<style>).*(</style>)", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            ' Each opening td tag becomes a tab. Closing tags like "</td>" do not match this
            ' pattern and are removed by the general tag removal further down.
            output = System.Text.RegularExpressions.Regex.Replace(output, "<( )*td ?/?([^>])*>", vbTab, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Both "<br>" and "<br/>" become one CR.
            output = System.Text.RegularExpressions.Regex.Replace(output, "<( )*br ?/?( )*>", vbCr, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Only a bare "<li>" without attributes becomes a CR; other li tags are simply removed
            ' later.
            output = System.Text.RegularExpressions.Regex.Replace(output, "<( )*li( )*>", vbCr, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            output = System.Text.RegularExpressions.Regex.Replace(output, "<( )*div ?/?([^>])*>", vbCr & vbCr, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            output = System.Text.RegularExpressions.Regex.Replace(output, "<( )*tr ?/?([^>])*>", vbCr & vbCr, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' The pattern also matches any tag starting with "p", such as "<pre>", which likewise
            ' becomes two CRs.
            output = System.Text.RegularExpressions.Regex.Replace(output, "<( )*p ?/?([^>])*>", vbCr & vbCr, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            ' Removes every remaining tag, including all closing tags.
            output = System.Text.RegularExpressions.Regex.Replace(output, "<[^>]*>", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            output = System.Text.RegularExpressions.Regex.Replace(output, " ", " ", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' A bullet becomes space-asterisk-space so list markers stay visible in the text.
            output = System.Text.RegularExpressions.Regex.Replace(output, "&bull;", " * ", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            output = System.Text.RegularExpressions.Regex.Replace(output, "&lsaquo;", "<", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            output = System.Text.RegularExpressions.Regex.Replace(output, "&rsaquo;", ">", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            output = System.Text.RegularExpressions.Regex.Replace(output, "&trade;", "(tm)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            output = System.Text.RegularExpressions.Regex.Replace(output, "&frasl;", "/", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            output = System.Text.RegularExpressions.Regex.Replace(output, "&lt;", "<", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            output = System.Text.RegularExpressions.Regex.Replace(output, "&gt;", ">", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            output = System.Text.RegularExpressions.Regex.Replace(output, "&copy;", "(c)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            output = System.Text.RegularExpressions.Regex.Replace(output, "&reg;", "(r)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Any other entity with 2 to 6 characters between "&" and ";" is deleted, not decoded.
            ' For example, "&amp;" and "&#160;" both vanish. Entities that should survive must be
            ' replaced above this line.
            output = System.Text.RegularExpressions.Regex.Replace(output, "&(.{2,6});", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Unifies line breaks to CR so the cleanup passes below need only match CR.
            output = output.Replace(vbLf, vbCr)

            ' Removes spaces between two line breaks, for example CR, three spaces, CR becomes CR
            ' CR. The next three lines do the same for tab/tab, tab/CR and CR/tab pairs.
            output = System.Text.RegularExpressions.Regex.Replace(output, "(" & vbCr & ")( )+(" & vbCr & ")", vbCr & vbCr, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            output = System.Text.RegularExpressions.Regex.Replace(output, "(" & vbTab & ")( )+(" & vbTab & ")", vbTab & vbTab, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            output = System.Text.RegularExpressions.Regex.Replace(output, "(" & vbTab & ")( )+(" & vbCr & ")", vbTab & vbCr, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            output = System.Text.RegularExpressions.Regex.Replace(output, "(" & vbCr & ")( )+(" & vbTab & ")", vbCr & vbTab, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' A line made only of tabs between two CRs collapses to an empty line.
            output = System.Text.RegularExpressions.Regex.Replace(output, "(" & vbCr & ")(" & vbTab & ")+(" & vbCr & ")", vbCr & vbCr, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' A line starting with several tabs keeps just one of them.
            output = System.Text.RegularExpressions.Regex.Replace(output, "(" & vbCr & ")(" & vbTab & ")+", vbCr & vbTab, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            ' The first pass shortens every run of three or more CRs to two, and of five or more
            ' tabs to four, replacing until none is left; the later passes, with needles one
            ' character longer each time, find nothing more. The number of passes is fixed by the
            ' length at loop start.
            Dim crRun As String = vbCr & vbCr & vbCr
            Dim tabRun As String = vbTab & vbTab & vbTab & vbTab & vbTab
            For x As Integer = 0 To output.Length - 1
                Do While output.Contains(crRun) : output = output.Replace(crRun, vbCr & vbCr) : Loop
                Do While output.Contains(tabRun) : output = output.Replace(tabRun, vbTab & vbTab & vbTab & vbTab) : Loop
                crRun = crRun & vbCr
                tabRun = tabRun & vbTab
            Next

            ' The result uses LF only, so callers get "\n" line breaks.
            output = output.Replace(vbCr, vbLf)

            Return output
        Catch ex As Exception
            Return source
        End Try
    End Function

    ''' <summary>
    ''' Only text starting with "{\rtf1" is converted. The shared RTFBox parses it, and its Text
    ''' gives the plain text. If parsing fails, V is returned as given. A Nothing V throws in IsRTF,
    ''' outside the Try.
    ''' </summary>
    Public Function ConvertRTFtoTXT(ByVal V As String) As String
        If CBool(IsRTF(V)) = True Then
            Try
                RTFBox.Rtf = V
                V = RTFBox.Text
            Catch ex As Exception
                'do nothing
            End Try
        End If
        Return V
    End Function
    ''' <summary>
    ''' Created once with the manager and reused by every ConvertRTFtoTXT call.
    ''' </summary>
    Public RTFBox As New RichTextBox
    Public Function IsRTF(ByVal V As String) As Object
        ' Exact prefix test returning a boxed Boolean. Text with leading whitespace before the
        ' prefix is not recognised.
        Return V.StartsWith("{\rtf1")
    End Function
    Public Function IsHTML(ByVal V As String) As Object
        ' True only when the trimmed-free text starts with "<" and ends with ">". For example
        ' "<b>x</b>" is True, while " <b>x</b>" is False.
        Return V.EndsWith(">") And V.StartsWith("<")
    End Function
    ''' <summary>
    ''' Nothing becomes "". RTF is converted first, then every result goes through StripHTML. Even
    ''' plain text therefore loses its line breaks, because StripHTML turns CR and LF into spaces.
    ''' </summary>
    Public Function ConvertRTFHTML(ByVal V As String) As String
        If V Is Nothing Then Return ""
        Return StripHTML(ConvertRTFtoTXT(V))
    End Function
#End Region

End Class
