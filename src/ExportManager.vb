Imports C1.C1Excel
Imports C1.Win.C1FlexGrid

''' <summary>
''' Writes grids one below the other into the first sheet of the book: an optional title row, the
''' captions of the visible columns, then the visible data rows.
''' </summary>
Public Class ExportManager
    Private AM As ActManager
    Private Book As C1XLBook
    Private NextRow As Integer

    Public Event ProgressBar(ByVal Percent As Integer)

    Public Sub New(ByVal ActManager As ActManager, ByVal Book As C1XLBook)
        AM = ActManager
        Me.Book = Book
    End Sub

    ''' <summary>
    ''' Starts a new export: the book is emptied and writing starts at its top.
    ''' </summary>
    Public Sub PreExport()
        Book.Clear()
        NextRow = 0
    End Sub

    ''' <summary>
    ''' Without a licence at most 5 data rows are written, as formQuestion's demo label says.
    ''' </summary>
    Public Sub Export(ByVal grid As C1FlexGrid, ByVal Entity As String, ByVal Title As String)
        Dim Sheet As XLSheet = Book.Sheets(0)
        Dim Cols As New List(Of Integer)
        For c As Integer = 0 To grid.Cols.Count - 1
            If grid.Cols(c).Visible Then Cols.Add(c)
        Next

        If Entity <> "" Then
            Sheet(NextRow, 0).Value = Entity & ": " & Title
            NextRow += 1
        End If
        For i As Integer = 0 To Cols.Count - 1
            Sheet(NextRow, i).Value = grid.Cols(Cols(i)).Caption
        Next
        NextRow += 1

        RaiseEvent ProgressBar(0)
        Dim Written As Integer = 0
        Dim DataRows As Integer = grid.Rows.Count - grid.Rows.Fixed
        For r As Integer = grid.Rows.Fixed To grid.Rows.Count - 1
            If AM.gLicenser.Licensed = False And Written >= 5 Then Exit For
            If grid.Rows(r).Visible Then
                For i As Integer = 0 To Cols.Count - 1
                    Sheet(NextRow, i).Value = CellValue(grid(r, Cols(i)))
                Next
                NextRow += 1
                Written += 1
            End If
            RaiseEvent ProgressBar((r - grid.Rows.Fixed + 1) * 100 \ DataRows)
        Next
        RaiseEvent ProgressBar(100)
    End Sub

    ''' <summary>
    ''' Text holding RTF or HTML is made plain; every other value keeps its type.
    ''' </summary>
    Private Function CellValue(ByVal Value As Object) As Object
        If TypeOf Value Is String AndAlso (AM.IsRTF(Value) Or AM.IsHTML(Value)) Then Return AM.ConvertRTFHTML(Value)
        Return Value
    End Function
End Class
