' Stand-in for the host program (Act.UI): a main window with a View menu, the current view and
' its toolbar. The views hold the grids that the plug-in exports, laid out where it looks for them.
Imports Act.Framework
Imports Act.UI.Core
Imports Microsoft.Win32

Namespace Act.UI
    Public Interface IPlugin
        Sub OnLoad(ByVal actApp As ActApplication)
        Sub OnUnLoad()
    End Interface

    Public Delegate Sub CommandHandler(ByVal Command As String)

    Public Class ActApplication
        Inherits Form

        Public Event AfterLogon As EventHandler
        Public Event CurrentViewChanged As EventHandler
        Public Event BeforeLogoff As EventHandler

        Public Const ViewMenu As String = "act-ui://com.act/application/menu/view/"
        ''' <summary>
        ''' Each view: menu caption, key (its grid's or its record kind's name), German, English and
        ''' Spanish toolbar names.
        ''' </summary>
        Private Shared ReadOnly ViewTable As String(,) = {
            {"Contact List", "contactList", "Symbolleiste Kontaktliste", "Contact List Toolbar", "Barra de herramientas de lista de contactos"},
            {"Group List", "groupList", "Gruppenliste Symbolleiste", "Group List Toolbar", "Barra de herramientas Lista de grupos"},
            {"Company List", "companyList", "Firmenliste - Symbolleiste", "Company List Toolbar", "Barra de herramientas Lista de empresas"},
            {"Opportunity List", "opportunityList", "Symboll. Verk.chance", "Opportunity List Toolbar", "Barra de herramientas Lista de oportunidades"},
            {"Task List", "taskList", "Symbol. Aufgabenliste", "Task List Toolbar", "Barra de herramientas Lista de tareas"},
            {"Contact Detail", "contact", "Symbolleiste Kontaktdetail", "Contact Detail Toolbar", "Barra de herramientas de detalle del contacto"},
            {"Group Detail", "group", "Gruppendetail Symbolleiste", "Group Detail Toolbar", "Barra de herramientas Detalles del grupo"},
            {"Company Detail", "company", "Firmendetails - Symbolleiste", "Company Detail Toolbar", "Barra de herramientas Detalles de empresa"},
            {"Opportunity Detail", "opportunity", "Symbolleiste ""Verkaufschancendetails""", "Opportunity Detail Toolbar", "Barra de herramientas Detalles de oportunidad"}}

        Public Shared Property isAppDeactivated As Boolean = True
        ''' <summary>
        ''' Shadows the read-only Control.ProductVersion, which reports the version of the assembly
        ''' that contains the control; this stub's property is settable and returns the fixed "20.1"
        ''' instead.
        ''' </summary>
        Public Shadows Property Productversion As String = "20.1"
        Public ReadOnly Property ActFramework As ActFramework
        Public ReadOnly Property ApplicationState As New ActApplicationState
        Public ReadOnly Property Explorer As New Explorer
        Public ReadOnly Property CurrentView As ActView
        Public ReadOnly Property Views As New Dictionary(Of String, ActView)
        Private ReadOnly Commands As New Dictionary(Of String, CommandHandler)
        Private ReadOnly ViewArea As New Panel With {.Dock = DockStyle.Fill}

        Public Sub New(ByVal DataFile As String)
            ActFramework = New ActFramework(DataFile)
            ApplicationState.Load(ActFramework)
            Text = "Act - " & Path.GetFileName(DataFile)
            Size = New Size(1000, 600)
            Controls.Add(ViewArea)
            Dim Install As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Act\Install")
            Dim Language As String = If(Install Is Nothing, "", CStr(Install.GetValue("Language", "")).Trim.ToUpper)
            Dim Column As Integer = If(Language = "DE", 2, If(Language = "ES", 4, 3))
            Dim MenuItems As New List(Of CommandBarControl)
            For v As Integer = 0 To ViewTable.GetLength(0) - 1
                Dim Bar As New CommandBar(ViewTable(v, Column), AddressOf RunCommand) With {.Visible = False}
                Bar.Items.Add(ViewTable(v, 0))
                Explorer.CommandBarCollection.Add(Bar)
                Controls.Add(Bar)
                Views(ViewTable(v, 1)) = New ActView(Me, ViewTable(v, 1), Bar)
                MenuItems.Add(New CommandBarControl(ViewTable(v, 0), ViewMenu & ViewTable(v, 1), ViewTable(v, 1)))
                RegisterCommand(ViewMenu & ViewTable(v, 1), Sub(c) ShowView(c.Substring(ViewMenu.Length)))
            Next
            MenuItems.Add(New CommandBarControl("Refresh", ViewMenu & "refresh", "refresh"))
            RegisterCommand(ViewMenu & "refresh", Sub(c) CurrentView.RefreshView())
            Dim MenuBar As New CommandBar("Menu Bar", AddressOf RunCommand)
            MenuBar.ControlCollection.Add(New CommandBarControl("View", Nothing, "view", MenuItems.ToArray))
            Explorer.CommandBarCollection.Add(MenuBar)
            Controls.Add(MenuBar)
        End Sub

        Public ReadOnly Property UIContactManager As UIManager
            Get
                Return New UIManager(Me)
            End Get
        End Property
        Public ReadOnly Property UIGroupManager As UIManager
            Get
                Return New UIManager(Me)
            End Get
        End Property
        Public ReadOnly Property UICompanyManager As UIManager
            Get
                Return New UIManager(Me)
            End Get
        End Property
        Public ReadOnly Property UIOpportunityManager As UIManager
            Get
                Return New UIManager(Me)
            End Get
        End Property

        Public Sub RegisterCommand(ByVal Command As String, ByVal Handler As CommandHandler)
            Commands(Command) = Handler
        End Sub

        Public Sub RevokeCommand(ByVal Command As String)
            Commands.Remove(Command)
        End Sub

        ''' <summary>Runs the handler registered under Command, handing it that name.</summary>
        Public Sub RunCommand(ByVal Command As String)
            If Commands.ContainsKey(Command) Then Commands(Command)(Command)
        End Sub

        ''' <summary>Logs the user on and shows the first view.</summary>
        Public Sub Logon()
            RaiseEvent AfterLogon(Me, EventArgs.Empty)
            ShowView("contactList")
        End Sub

        Public Sub ShowView(ByVal Key As String)
            If CurrentView IsNot Nothing Then
                ViewArea.Controls.Remove(CurrentView)
                CurrentView.Toolbar.Visible = False
            End If
            _CurrentView = Views(Key)
            CurrentView.RefreshView()
            ViewArea.Controls.Add(CurrentView)
            CurrentView.Show()
            CurrentView.Toolbar.Visible = True
            RaiseEvent CurrentViewChanged(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            RaiseEvent BeforeLogoff(Me, EventArgs.Empty)
            MyBase.OnFormClosing(e)
        End Sub

        Protected Overrides Sub OnActivated(ByVal e As EventArgs)
            isAppDeactivated = False
            MyBase.OnActivated(e)
        End Sub

        Protected Overrides Sub OnDeactivate(ByVal e As EventArgs)
            isAppDeactivated = True
            MyBase.OnDeactivate(e)
        End Sub
    End Class

    Public Class Explorer
        Public ReadOnly Property CommandBarCollection As New CommandBarCollection
    End Class

    Public Class ActApplicationState
        Public Property CurrentContact As Contacts.Contact
        Public Property CurrentGroup As Groups.Group
        Public Property CurrentCompany As Companies.Company
        Public Property CurrentOpportunity As Opportunities.Opportunity
        Public ReadOnly Property CurrentContactList As New Contacts.ContactList
        Public ReadOnly Property CurrentGroupList As New Groups.GroupList
        Public ReadOnly Property CurrentCompanyList As New Companies.CompanyList
        Public ReadOnly Property CurrentOpportunities As New Opportunities.OpportunityList

        ''' <summary>The lookups hold every record; the first of each is current.</summary>
        Friend Sub Load(ByVal Framework As ActFramework)
            CurrentContactList.AddRange(Framework.Contacts.All)
            CurrentGroupList.AddRange(Framework.Groups.All)
            CurrentCompanyList.AddRange(Framework.Companies.All)
            CurrentOpportunities.AddRange(Framework.Opportunities)
            CurrentContact = CurrentContactList.FirstOrDefault
            CurrentGroup = CurrentGroupList.FirstOrDefault
            CurrentCompany = CurrentCompanyList.FirstOrDefault
            CurrentOpportunity = CurrentOpportunities.FirstOrDefault
        End Sub

        Friend Function Current(ByVal Kind As String) As Record
            Select Case Kind
                Case "contact" : Return CurrentContact
                Case "group" : Return CurrentGroup
                Case "company" : Return CurrentCompany
                Case Else : Return CurrentOpportunity
            End Select
        End Function
    End Class

    ''' <summary>Shows a record: makes it current and fills its detail view's grids with its rows.</summary>
    Public Class UIManager
        Private ReadOnly App As ActApplication

        Friend Sub New(ByVal App As ActApplication)
            Me.App = App
        End Sub

        Public Sub ShowContact(ByVal Contact As Contacts.Contact)
            App.ApplicationState.CurrentContact = Contact
            App.Views("contact").RefreshView()
        End Sub

        Public Sub ShowGroup(ByVal Group As Groups.Group)
            App.ApplicationState.CurrentGroup = Group
            App.Views("group").RefreshView()
        End Sub

        Public Sub ShowCompany(ByVal Company As Companies.Company)
            App.ApplicationState.CurrentCompany = Company
            App.Views("company").RefreshView()
        End Sub

        Public Sub ShowOpportunity(ByVal Opportunity As Opportunities.Opportunity)
            App.ApplicationState.CurrentOpportunity = Opportunity
            App.Views("opportunity").RefreshView()
        End Sub
    End Class

    ''' <summary>
    ''' A view. Contact, group and company lists: the grid is PanelMain's second control; tasks: the
    ''' first control of ActivityCtrl; opportunities: the grid docked on the view. Detail views: the
    ''' TabControl Tabs in PanelTabs, the grid inside each tab page's first control.
    ''' </summary>
    Public Class ActView
        Inherits Form
        Public ReadOnly Property Toolbar As CommandBar
        Private ReadOnly App As ActApplication
        Private ReadOnly Key As String
        Private ReadOnly Title As New Label With {.Dock = DockStyle.Top, .Height = 24}

        Friend Sub New(ByVal App As ActApplication, ByVal Key As String, ByVal Toolbar As CommandBar)
            Me.App = App
            Me.Key = Key
            Me.Toolbar = Toolbar
            TopLevel = False
            FormBorderStyle = FormBorderStyle.None
            Dock = DockStyle.Fill
            Dim Grid As New Act.Shared.Windows.Forms.ActFlexGrid With {.Dock = DockStyle.Fill}
            Select Case Key
                Case "contactList", "groupList", "companyList"
                    Dim PanelMain As New Panel With {.Name = "PanelMain", .Dock = DockStyle.Fill, .Padding = New Padding(0, 24, 0, 0)}
                    PanelMain.Controls.Add(New Label With {.Text = Toolbar.Items(0).Text, .AutoSize = True})
                    PanelMain.Controls.Add(Grid)
                    Controls.Add(PanelMain)
                Case "taskList"
                    Dim ActivityCtrl As New Panel With {.Name = "ActivityCtrl", .Dock = DockStyle.Fill}
                    ActivityCtrl.Controls.Add(Grid)
                    Controls.Add(ActivityCtrl)
                Case "opportunityList"
                    Controls.Add(Grid)
                Case Else
                    Dim Tabs As New TabControl With {.Name = "Tabs", .Dock = DockStyle.Fill}
                    For Each TabName As String In App.ActFramework.TabNames
                        Dim Page As New TabPage(Char.ToUpper(TabName(0)) & TabName.Substring(1, TabName.Length - 4)) With {.Name = TabName}
                        Page.Controls.Add(New Panel With {.Dock = DockStyle.Fill})
                        Page.Controls(0).Controls.Add(New Act.Shared.Windows.Forms.ActFlexGrid With {.Dock = DockStyle.Fill})
                        Tabs.TabPages.Add(Page)
                    Next
                    Dim Fields As New TabPage("User Fields") With {.Name = "userFieldsTab"}
                    Fields.Controls.Add(New Label With {.Text = "No grid on this tab.", .AutoSize = True})
                    Tabs.TabPages.Add(Fields)
                    Dim PanelTabs As New Panel With {.Name = "PanelTabs", .Dock = DockStyle.Fill}
                    PanelTabs.Controls.Add(Tabs)
                    Controls.Add(PanelTabs)
                    Controls.Add(Title)
            End Select
        End Sub

        ''' <summary>Reads the view's grids anew from the host's data.</summary>
        Public Sub RefreshView()
            Dim Current As Record = App.ApplicationState.Current(Key)
            For Each Grid As C1.Win.C1FlexGrid.C1FlexGrid In FindGrids(Me)
                If Key.EndsWith("List") Then
                    App.ActFramework.FillGrid(Grid, Key, Nothing)
                Else
                    App.ActFramework.FillGrid(Grid, Grid.Parent.Parent.Name, Current)
                End If
            Next
            Title.Text = If(Current Is Nothing, "", Current.Name)
        End Sub

        Private Shared Function FindGrids(ByVal Parent As Control) As IEnumerable(Of C1.Win.C1FlexGrid.C1FlexGrid)
            Return Parent.Controls.OfType(Of C1.Win.C1FlexGrid.C1FlexGrid).Concat(Parent.Controls.Cast(Of Control).SelectMany(AddressOf FindGrids))
        End Function
    End Class
End Namespace
