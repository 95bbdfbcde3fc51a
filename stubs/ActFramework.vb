' Stand-in for the host SDK's data side (Act.Framework, Act.Data): the logged-on user, teams,
' features, records and the rows of each grid, all read from the data file that the host is
' started with (one record or row a line, fields split by "|", "#" starts a comment).
Imports System.Globalization
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Features
Imports Act.Framework.Groups
Imports Act.Framework.Opportunities
Imports Act.Framework.Users

Namespace Act.Framework
    Public Class ActFramework
        ''' <summary>The host's feature that allows exporting to Excel.</summary>
        Public Shared ReadOnly ExportFeature As New Feature(New Guid("492b52da-ceb8-493b-a90b-fd5c5d7a5468"))

        Public ReadOnly Property SupplementalFileManager As New SupplementalFileManager
        Public ReadOnly Property CurrentUser As User
        Public ReadOnly Property Teams As New Teams.TeamManager
        Public ReadOnly Property Contacts As New ContactManager
        Public ReadOnly Property Groups As New GroupManager
        Public ReadOnly Property Companies As New CompanyManager
        Public ReadOnly Property Opportunities As New OpportunityList
        Public ReadOnly Property Features As New FeatureManager
        Public ReadOnly Property SessionManager As SessionManager
        Private ReadOnly Users As New List(Of User)
        Private ReadOnly Columns As New Dictionary(Of String, String())
        Private ReadOnly Rows As New List(Of String())

        Public Sub New(ByVal DataFile As String)
            SupplementalFileManager.Workgroup.Path = Path.GetDirectoryName(Path.GetFullPath(DataFile))
            For Each Line As String In File.ReadAllLines(DataFile)
                If Line.Trim = "" OrElse Line.TrimStart.StartsWith("#") Then Continue For
                Dim F() As String = Line.Split("|"c)
                Select Case F(0)
                    Case "user" : Users.Add(New User(F(1), New Role(F(2), F(3) = "1")))
                    Case "team" : Teams.Teams.Add(New Teams.Team(F(1), Users.FindAll(Function(u) F.Skip(2).Contains(u.Name))))
                    Case "connection" : SessionManager = New SessionManager(New Data.CommandLoader(F(1), F(2), F(3), F(4)))
                    Case "contact" : Contacts.All.Add(New Contact(F(1), F(2), F(3)))
                    Case "group" : Groups.All.Add(New Group(F(1), F(2)))
                    Case "company" : Companies.All.Add(New Company(F(1), F(2)))
                    Case "opportunity" : Opportunities.Add(New Opportunity(F(1), F(2)))
                    Case "columns" : Columns(F(1)) = F.Skip(2).ToArray
                    Case "row" : Rows.Add(F)
                End Select
            Next
            ' CurrentUser is the first "user" line of the data file, not a logged-on user as in
            ' the host SDK, and a file with no "user" line throws here.
            CurrentUser = Users(0)
        End Sub

        ''' <summary>The names of the grids on a detail view's tabs, in the file's order.</summary>
        Friend ReadOnly Property TabNames As IEnumerable(Of String)
            Get
                Return Columns.Keys.Where(Function(k) k.EndsWith("Tab"))
            End Get
        End Property

        ''' <summary>
        ''' Fills a grid with the rows of GridName: all of them, each backed by its record, when Owner
        ''' is Nothing; else only the owner's, each backed by its values.
        ''' </summary>
        Friend Sub FillGrid(ByVal Grid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal GridName As String, ByVal Owner As Record)
            Grid.Rows.RemoveRange(Grid.Rows.Fixed, Grid.Rows.Count - Grid.Rows.Fixed)
            Grid.Cols.Clear()
            If Columns.ContainsKey(GridName) Then
                For Each Caption As String In Columns(GridName)
                    Grid.Cols.Add().Caption = Caption
                Next
            End If
            For Each F As String() In Rows
                If F(1) <> GridName OrElse (Owner IsNot Nothing AndAlso F(2) <> Owner.Key) Then Continue For
                Dim Row As C1.Win.C1FlexGrid.Row = Grid.Rows.Add()
                Dim Values As Object() = F.Skip(3).Select(AddressOf Typed).ToArray
                For c As Integer = 0 To Values.Length - 1
                    Row(c) = Values(c)
                Next
                Row.DataSource = If(Owner Is Nothing, FindRecord(F(2)), CObj(Values))
            Next
            Grid.Invalidate()
        End Sub

        Private Function FindRecord(ByVal Key As String) As Record
            Dim All As IEnumerable(Of Record) = Contacts.All.Cast(Of Record).Concat(Groups.All).Concat(Companies.All).Concat(Opportunities)
            Return All.FirstOrDefault(Function(r) r.Key = Key)
        End Function

        Private Shared Function Typed(ByVal Text As String) As Object
            Dim Number As Double, Day As Date, Flag As Boolean
            If Double.TryParse(Text, NumberStyles.Float, CultureInfo.InvariantCulture, Number) Then Return Number
            If Date.TryParseExact(Text, {"yyyy-MM-dd", "yyyy-MM-dd HH:mm"}, CultureInfo.InvariantCulture, DateTimeStyles.None, Day) Then Return Day
            If Boolean.TryParse(Text, Flag) Then Return Flag
            Return Text
        End Function
    End Class

    ''' <summary>A contact, group, company or opportunity.</summary>
    Public MustInherit Class Record
        ''' <summary>
        ''' ID is a new Guid each time the data file is loaded, so it changes between runs, unlike
        ''' the stored ID of a record in the host's database.
        ''' </summary>
        Public ReadOnly Property ID As Guid = Guid.NewGuid
        Public ReadOnly Property Name As String
        Friend ReadOnly Key As String

        Protected Sub New(ByVal Key As String, ByVal Name As String)
            Me.Key = Key
            Me.Name = Name
        End Sub
    End Class

    Public Class SupplementalFileManager
        Public ReadOnly Property Workgroup As New Workgroup
    End Class

    Public Class Workgroup
        Public Property Path As String
    End Class

    Public Class SessionManager
        Private ReadOnly Loader As Data.CommandLoader

        Public Sub New(ByVal Loader As Data.CommandLoader)
            Me.Loader = Loader
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Users
    Public Class User
        Public ReadOnly Property ID As Guid = Guid.NewGuid
        Public ReadOnly Property Name As String
        Public ReadOnly Property Role As Role

        Public Sub New(ByVal Name As String, ByVal Role As Role)
            Me.Name = Name
            Me.Role = Role
        End Sub
    End Class

    Public Class Role
        Public ReadOnly Property Name As String
        Private ReadOnly MayExport As Boolean

        Public Sub New(ByVal Name As String, ByVal MayExport As Boolean)
            Me.Name = Name
            Me.MayExport = MayExport
        End Sub

        Public Function CanI(ByVal User As User, ByVal Feature As Feature) As Boolean
            Return MayExport AndAlso Feature.ID = ActFramework.ExportFeature.ID
        End Function
    End Class
End Namespace

Namespace Act.Framework.Teams
    Public Class TeamManager
        Public ReadOnly Property Teams As New List(Of Team)
    End Class

    Public Class Team
        Public ReadOnly Property Name As String
        Public ReadOnly Property Roster As List(Of User)

        Public Sub New(ByVal Name As String, ByVal Roster As List(Of User))
            Me.Name = Name
            Me.Roster = Roster
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Features
    Public Class Feature
        Public ReadOnly Property ID As Guid

        Public Sub New(ByVal ID As Guid)
            Me.ID = ID
        End Sub
    End Class

    Public Class FeatureManager
        Public Function GetFeature(ByVal ID As Guid) As Feature
            Return If(ID = ActFramework.ExportFeature.ID, ActFramework.ExportFeature, Nothing)
        End Function
    End Class
End Namespace

Namespace Act.Framework.Contacts
    Public Class Contact
        Inherits Record
        Public ReadOnly Property Company As String

        Public Sub New(ByVal Key As String, ByVal FullName As String, ByVal Company As String)
            MyBase.New(Key, FullName)
            Me.Company = Company
        End Sub

        Public ReadOnly Property FullName As String
            Get
                Return Name
            End Get
        End Property
    End Class

    Public Class ContactList
        Inherits List(Of Contact)
    End Class

    Public Class ContactManager
        Friend ReadOnly All As New ContactList

        Public Function GetContactsByID(ByVal SortCriteria As Object, ByVal IDs() As Guid) As ContactList
            Dim Found As New ContactList
            Found.AddRange(IDs.SelectMany(Function(ID) All.FindAll(Function(r) r.ID = ID)))
            Return Found
        End Function
    End Class
End Namespace

Namespace Act.Framework.Groups
    Public Class Group
        Inherits Record

        Public Sub New(ByVal Key As String, ByVal Name As String)
            MyBase.New(Key, Name)
        End Sub
    End Class

    Public Class GroupList
        Inherits List(Of Group)
    End Class

    Public Class GroupManager
        Friend ReadOnly All As New GroupList

        Public Function GetGroupsByID(ByVal SortCriteria As Object, ByVal IDs() As Guid) As GroupList
            Dim Found As New GroupList
            Found.AddRange(IDs.SelectMany(Function(ID) All.FindAll(Function(r) r.ID = ID)))
            Return Found
        End Function
    End Class
End Namespace

Namespace Act.Framework.Companies
    Public Class Company
        Inherits Record

        Public Sub New(ByVal Key As String, ByVal Name As String)
            MyBase.New(Key, Name)
        End Sub
    End Class

    Public Class CompanyList
        Inherits List(Of Company)
    End Class

    Public Class CompanyManager
        Friend ReadOnly All As New CompanyList

        Public Function GetCompaniesByID(ByVal SortCriteria As Object, ByVal IDs() As Guid) As CompanyList
            Dim Found As New CompanyList
            Found.AddRange(IDs.SelectMany(Function(ID) All.FindAll(Function(r) r.ID = ID)))
            Return Found
        End Function
    End Class
End Namespace

Namespace Act.Framework.Opportunities
    Public Class Opportunity
        Inherits Record

        Public Sub New(ByVal Key As String, ByVal Name As String)
            MyBase.New(Key, Name)
        End Sub
    End Class

    Public Class OpportunityList
        Inherits List(Of Opportunity)
    End Class
End Namespace

Namespace Act.Framework.Phones
    Public Class PhoneNumber
        Public ReadOnly Property FormattedNumber As String
        Public ReadOnly Property CountryCode As Integer

        Public Sub New(ByVal FormattedNumber As String, ByVal CountryCode As Integer)
            Me.FormattedNumber = FormattedNumber
            Me.CountryCode = CountryCode
        End Sub
    End Class
End Namespace

Namespace Act.Data
    Public Class CommandLoader
        Public ReadOnly Property DataSource As String
        Public ReadOnly Property InitialCatalog As String
        Public ReadOnly Property UserId As String
        Public ReadOnly Property Password As String

        Public Sub New(ByVal DataSource As String, ByVal InitialCatalog As String, ByVal UserId As String, ByVal Password As String)
            Me.DataSource = DataSource
            Me.InitialCatalog = InitialCatalog
            Me.UserId = UserId
            Me.Password = Password
        End Sub

        Public ReadOnly Property ConnectionString As String
            Get
                Return "provider=Sql;Data Source=" & DataSource & ";Initial Catalog=" & InitialCatalog & ";User ID=" & UserId & ";Password=" & Password & ";"
            End Get
        End Property
    End Class
End Namespace
