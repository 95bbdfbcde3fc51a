Imports C1.C1Excel
Imports C1.Win.C1FlexGrid

Public Class ExportManagerTests
    ''' <summary>
    ''' Row 0 holds the captions; data row r holds "Row r", "secret" and r, and the middle column is
    ''' hidden, so exports must skip it.
    ''' </summary>
    Private Shared Function Grid(ByVal DataRows As Integer) As C1FlexGrid
        Dim G As New C1FlexGrid
        G.Cols.Add().Caption = "Name"
        G.Cols.Add().Caption = "Hidden"
        G.Cols.Add().Caption = "Value"
        G.Cols(1).Visible = False
        For r As Integer = 1 To DataRows
            G.Rows.Add()
            G(r, 0) = "Row " & r
            G(r, 1) = "secret"
            G(r, 2) = r
        Next
        Return G
    End Function

    ''' <summary>
    ''' Reads the values of column Col from the first Rows rows of the first sheet.
    ''' </summary>
    Private Shared Function Column(ByVal Book As C1XLBook, ByVal Col As Integer, ByVal Rows As Integer) As Object()
        Return Enumerable.Range(0, Rows).Select(Function(r) Book.Sheets(0)(r, Col).Value).ToArray
    End Function

    <Fact>
    Public Sub ExportWritesTitleCaptionsAndVisibleRowsBelowEachOther()
        Dim P As Plugin = Start()
        Dim Book As New C1XLBook
        Dim EM As New ExportManager(P.AM, Book)
        Dim Percents As New List(Of Integer)
        AddHandler EM.ProgressBar, Sub(Percent) Percents.Add(Percent)
        Dim G As C1FlexGrid = Grid(3)
        G.Rows(2).Visible = False
        EM.PreExport()
        EM.Export(G, "Contact", "Anna")
        EM.Export(G, "", "")
        ' The first export writes its title at row 0, then the captions and the visible rows 1 and
        ' 3; the export with an empty title adds no title line and starts straight below at row 4,
        ' and row 7 stays empty.
        Assert.Equal({"Contact: Anna", "Name", "Row 1", "Row 3", "Name", "Row 1", "Row 3", Nothing}, Column(Book, 0, 8))
        ' The hidden column is left out, so "Value" lands in sheet column 1.
        Assert.Equal({Nothing, "Value", 1, 3, "Value", 1, 3}, Column(Book, 1, 7))
        ' Progress reported to the event starts at 0 and ends at 100.
        Assert.Equal(0, Percents.First)
        Assert.Equal(100, Percents.Last)
        EM.PreExport()
        ' PreExport clears the sheet, so the cell that held "Name" is empty again.
        Assert.Null(Book.Sheets(0)(1, 0).Value)
    End Sub

    <Fact>
    Public Sub UnlicensedExportStopsAfterFiveRows()
        Dim P As Plugin = Start()
        Dim Book As New C1XLBook
        Dim EM As New ExportManager(P.AM, Book)
        EM.PreExport()
        EM.Export(Grid(7), "", "")
        ' Unlicensed, the seven-row grid stops after "Row 5", and row 6 of the sheet stays empty.
        Assert.Equal({"Name", "Row 1", "Row 2", "Row 3", "Row 4", "Row 5", Nothing}, Column(Book, 0, 7))
    End Sub

    <Fact>
    Public Sub ValuesKeepTheirTypeAndRtfOrHtmlBecomesPlain()
        Dim P As Plugin = Start()
        Dim Book As New C1XLBook
        Dim G As New C1FlexGrid
        Dim Values As Object() = {12.5, #1/2/2026#, True, "plain", "<p>Call <b>back</b></p>", "{\rtf1\ansi Prefers email}"}
        G.Rows.Add()
        For c As Integer = 0 To Values.Length - 1
            G.Cols.Add().Caption = "C" & c
            G(1, c) = Values(c)
        Next
        Dim EM As New ExportManager(P.AM, Book)
        EM.PreExport()
        EM.Export(G, "", "")
        ' Numbers, dates and booleans keep their type; HTML matches StripHTML's output and RTF
        ' becomes its plain text.
        Assert.Equal({12.5, #1/2/2026#, True, "plain", P.AM.StripHTML("<p>Call <b>back</b></p>"), "Prefers email"}, Enumerable.Range(0, 6).Select(Function(c) Book.Sheets(0)(1, c).Value).ToArray)
    End Sub
End Class
