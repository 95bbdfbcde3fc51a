' Stand-in for the grid control C1.Win.C1FlexGrid.C1FlexGrid and the host's ActFlexGrid: columns,
' rows (the fixed header rows first) and cell values, drawn as plain text.
Namespace C1.Win.C1FlexGrid
    Public Class C1FlexGrid
        Inherits Control

        Public ReadOnly Property Rows As New RowCollection
        ''' <summary>
        ''' Columns have no Fixed count here, so column 0 holds data and Cols.Clear leaves none;
        ''' C1FlexGrid also keeps fixed header columns, one by default.
        ''' </summary>
        Public ReadOnly Property Cols As New ColumnCollection

        Public Sub New()
            Rows.Add()
            DoubleBuffered = True
        End Sub

        Default Public Property Item(ByVal Row As Integer, ByVal Col As Integer) As Object
            Get
                Return Rows(Row)(Col)
            End Get
            Set(ByVal Value As Object)
                Rows(Row)(Col) = Value
            End Set
        End Property

        ''' <summary>
        ''' Every cell is drawn as a 120 by 20 pixel box of plain text, with no scrolling, sizing or
        ''' styles, unlike C1FlexGrid.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim Y As Integer = 0
            For r As Integer = 0 To Rows.Count - 1
                If Not Rows(r).Visible Then Continue For
                Dim X As Integer = 0
                For c As Integer = 0 To Cols.Count - 1
                    If Not Cols(c).Visible Then Continue For
                    Dim Text As String = If(r < Rows.Fixed, Cols(c).Caption, Convert.ToString(Me(r, c)))
                    e.Graphics.DrawRectangle(Pens.LightGray, X, Y, 120, 20)
                    e.Graphics.DrawString(Text, Font, Brushes.Black, New RectangleF(X + 2, Y + 3, 116, 16))
                    X += 120
                Next
                Y += 20
            Next
        End Sub
    End Class

    Public Class Row
        Private ReadOnly Values As New Dictionary(Of Integer, Object)
        Public Property Visible As Boolean = True
        Public Property Selected As Boolean
        Public Property DataSource As Object

        Default Public Property Item(ByVal Col As Integer) As Object
            Get
                Return If(Values.ContainsKey(Col), Values(Col), Nothing)
            End Get
            Set(ByVal Value As Object)
                Values(Col) = Value
            End Set
        End Property
    End Class

    Public Class RowCollection
        Inherits List(Of Row)
        ''' <summary>The number of header rows at the top.</summary>
        Public Property Fixed As Integer = 1

        Public Overloads Function Add() As Row
            Dim NewRow As New Row
            Add(NewRow)
            Return NewRow
        End Function

        Public ReadOnly Property Selected As List(Of Row)
            Get
                Return FindAll(Function(r) r.Selected)
            End Get
        End Property
    End Class

    Public Class Column
        Public Property Caption As String = ""
        Public Property Visible As Boolean = True
    End Class

    Public Class ColumnCollection
        Inherits List(Of Column)

        Public Overloads Function Add() As Column
            Dim NewColumn As New Column
            Add(NewColumn)
            Return NewColumn
        End Function
    End Class
End Namespace

Namespace Act.Shared.Windows.Forms
    Public Class ActFlexGrid
        Inherits C1.Win.C1FlexGrid.C1FlexGrid
    End Class
End Namespace
