' Stand-in for the Excel book C1.C1Excel.C1XLBook: sheets of cells, saved as .xls or .xlsx through
' NPOI, or as CSV of the first sheet.
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

Namespace C1.C1Excel
    Public Enum CompatibilityMode
        Excel2003
        NoLimits
    End Enum

    Public Enum FileFormat
        [Default]
        OpenXml
        Csv
    End Enum

    Public Class C1XLBook
        ''' <summary>
        ''' CompatibilityMode is stored but never read, so Save checks no row or column limit,
        ''' unlike C1Excel, where Excel2003 limits a sheet's size.
        ''' </summary>
        Public Property CompatibilityMode As CompatibilityMode = CompatibilityMode.Excel2003
        Public ReadOnly Property Sheets As New List(Of XLSheet) From {New XLSheet("Sheet1")}

        ''' <summary>Empties the book down to one blank sheet.</summary>
        Public Sub Clear()
            Sheets.Clear()
            Sheets.Add(New XLSheet("Sheet1"))
        End Sub

        Public Sub Save(ByVal FileName As String, ByVal Format As FileFormat)
            If Format = FileFormat.Csv Then
                SaveCsv(FileName)
                Exit Sub
            End If
            Dim Book As IWorkbook = If(Format = FileFormat.OpenXml, CType(New XSSFWorkbook(), IWorkbook), New HSSFWorkbook())
            Dim DateStyle As ICellStyle = Book.CreateCellStyle()
            DateStyle.DataFormat = Book.CreateDataFormat().GetFormat("yyyy-mm-dd hh:mm")
            For Each Sheet As XLSheet In Sheets
                Dim Target As ISheet = Book.CreateSheet(Sheet.Name)
                For Each Row As KeyValuePair(Of Integer, SortedDictionary(Of Integer, XLCell)) In Sheet.Cells
                    Dim TargetRow As IRow = Target.CreateRow(Row.Key)
                    For Each Cell As KeyValuePair(Of Integer, XLCell) In Row.Value
                        Dim Value As Object = Cell.Value.Value
                        If Value Is Nothing OrElse TypeOf Value Is DBNull Then Continue For
                        Dim TargetCell As ICell = TargetRow.CreateCell(Cell.Key)
                        If TypeOf Value Is Boolean Then
                            TargetCell.SetCellValue(CBool(Value))
                        ElseIf TypeOf Value Is Date Then
                            TargetCell.SetCellValue(CDate(Value))
                            TargetCell.CellStyle = DateStyle
                        ElseIf TypeOf Value Is String OrElse Not IsNumeric(Value) Then
                            TargetCell.SetCellValue(Value.ToString)
                        Else
                            TargetCell.SetCellValue(CDbl(Value))
                        End If
                    Next
                Next
            Next
            Using Stream As New FileStream(FileName, FileMode.Create)
                Book.Write(Stream)
            End Using
        End Sub

        Private Sub SaveCsv(ByVal FileName As String)
            Dim Lines As New List(Of String)
            Dim Sheet As XLSheet = Sheets(0)
            Dim LastRow As Integer = If(Sheet.Cells.Count = 0, -1, Sheet.Cells.Keys.Max)
            Dim LastCol As Integer = If(Sheet.Cells.Count = 0, -1, Sheet.Cells.Values.Max(Function(r) If(r.Count = 0, -1, r.Keys.Max)))
            For r As Integer = 0 To LastRow
                Dim Fields As New List(Of String)
                For c As Integer = 0 To LastCol
                    Dim Text As String = If(Sheet.Cells.ContainsKey(r) AndAlso Sheet.Cells(r).ContainsKey(c), Convert.ToString(Sheet.Cells(r)(c).Value), "")
                    If Text.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then Text = """" & Text.Replace("""", """""") & """"
                    Fields.Add(Text)
                Next
                Lines.Add(String.Join(",", Fields))
            Next
            File.WriteAllLines(FileName, Lines, System.Text.Encoding.UTF8)
        End Sub
    End Class

    Public Class XLSheet
        Public Property Name As String
        Friend ReadOnly Cells As New SortedDictionary(Of Integer, SortedDictionary(Of Integer, XLCell))

        Public Sub New(ByVal Name As String)
            Me.Name = Name
        End Sub

        Default Public ReadOnly Property Item(ByVal Row As Integer, ByVal Col As Integer) As XLCell
            Get
                If Not Cells.ContainsKey(Row) Then Cells(Row) = New SortedDictionary(Of Integer, XLCell)
                If Not Cells(Row).ContainsKey(Col) Then Cells(Row)(Col) = New XLCell
                Return Cells(Row)(Col)
            End Get
        End Property
    End Class

    Public Class XLCell
        Public Property Value As Object
    End Class
End Namespace
