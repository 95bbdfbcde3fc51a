' Stand-in for the host SDK's toolbars (Act.UI.Core): each CommandBar is a strip of items, and an
' item's click runs the command registered under the item's command name.
Namespace Act.UI.Core
    Public Class CommandBar
        Inherits ToolStrip
        Public Shadows ReadOnly Property ControlCollection As CommandBarControlCollection
        Friend ReadOnly Run As CommandHandler

        Public Sub New(ByVal Name As String, ByVal Run As CommandHandler)
            MyBase.New()
            Me.Name = Name
            Me.Run = Run
            ControlCollection = New CommandBarControlCollection(Me)
        End Sub

        Friend Sub Wire(ByVal Control As CommandBarControl)
            AddHandler Control.DNBBaseItem.Click, Sub(s, e) If Control.Command IsNot Nothing Then Run(Control.Command)
            For Each SubItem As CommandBarControl In Control.SubItems
                Control.DNBBaseItem.DropDownItems.Add(SubItem.DNBBaseItem)
                Wire(SubItem)
            Next
        End Sub
    End Class

    Public Class CommandBarCollection
        Inherits Collection(Of CommandBar)

        Default Public Overloads ReadOnly Property Item(ByVal Name As String) As CommandBar
            Get
                Return Me.FirstOrDefault(Function(b) b.Name = Name)
            End Get
        End Property
    End Class

    Public Class CommandBarControlCollection
        Inherits Collection(Of CommandBarControl)
        Private ReadOnly Bar As CommandBar

        Friend Sub New(ByVal Bar As CommandBar)
            Me.Bar = Bar
        End Sub

        Default Public Overloads ReadOnly Property Item(ByVal Name As String) As CommandBarControl
            Get
                Return Me.FirstOrDefault(Function(c) c.DNBBaseItem.Name = Name)
            End Get
        End Property

        Protected Overrides Sub InsertItem(ByVal Index As Integer, ByVal Control As CommandBarControl)
            MyBase.InsertItem(Index, Control)
            Bar.Items.Insert(Index, Control.DNBBaseItem)
            Bar.Wire(Control)
        End Sub

        Protected Overrides Sub RemoveItem(ByVal Index As Integer)
            Bar.Items.Remove(Me(Index).DNBBaseItem)
            MyBase.RemoveItem(Index)
        End Sub
    End Class

    Public Class CommandBarControl
        Public Enum ItemDisplayStyle
            Text = 1
            Image = 2
            ImageAndText = 3
        End Enum

        ''' <summary>The strip item that shows this control.</summary>
        Public ReadOnly Property DNBBaseItem As New BaseItem
        ''' <summary>The name of the command that a click runs.</summary>
        Public ReadOnly Property Command As String
        Public ReadOnly Property SubItems As CommandBarControl()

        Public Sub New(ByVal Caption As String, ByVal Command As String, ByVal Name As String, ByVal ParamArray SubItems As CommandBarControl())
            DNBBaseItem.Text = Caption
            DNBBaseItem.Name = Name
            Me.Command = Command
            Me.SubItems = SubItems
        End Sub

        Public Property DisplayStyle As ItemDisplayStyle
            Get
                Return CType(DNBBaseItem.DisplayStyle, ItemDisplayStyle)
            End Get
            Set(ByVal Value As ItemDisplayStyle)
                DNBBaseItem.DisplayStyle = CType(Value, ToolStripItemDisplayStyle)
            End Set
        End Property
    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl

        ''' <summary>Command Nothing: the button runs the command registered under its name.</summary>
        Public Sub New(ByVal Caption As String, ByVal ToolTip As String, ByVal Command As String, ByVal Name As String, ByVal Icon As Icon)
            Me.New(Caption, ToolTip, Command, Name, Icon.ToBitmap, Nothing)
        End Sub

        Public Sub New(ByVal Caption As String, ByVal ToolTip As String, ByVal Command As String, ByVal Name As String, ByVal Image As Image, ByVal HotImage As Image)
            MyBase.New(Caption, If(Command, Name), Name)
            DNBBaseItem.ToolTipText = ToolTip
            DNBBaseItem.Image = Image
        End Sub
    End Class

    Public Class BaseItem
        Inherits ToolStripMenuItem

        Public Sub RaiseClick()
            OnClick(EventArgs.Empty)
        End Sub
    End Class
End Namespace
