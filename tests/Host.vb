Imports Microsoft.Win32
Imports NPOI.SS.UserModel

''' <summary>
''' Does the host's part as the example does: the install key, the PlugIns folder, the host
''' stand-in on the sample data, the plug-in loaded and logged on.
''' </summary>
Module Host
    Public ReadOnly PlugIns As String = Path.Combine(Application.StartupPath, "PlugIns")
    Public ReadOnly Output As String = Path.Combine(Application.StartupPath, "out")

    Public Function Start(Optional ByVal Language As String = "US", Optional ByVal Ini As String = "CheckPermission=0", Optional ByVal MayExport As String = "1", Optional ByVal Licence As String = Nothing, Optional ByVal LicenceFile As String = "CurrentViewToExcel.lic") As Plugin
        Dim Install As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Act\Install")
        Install.SetValue("Language", Language)
        Install.SetValue("Product", "Act Premium")
        Install.SetValue("InstallPath", "/opt/act")
        Install.Close()
        For Each Folder As String In {PlugIns, Output}
            If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
            Directory.CreateDirectory(Folder)
        Next
        File.WriteAllText(Path.Combine(PlugIns, "CurrentViewToExcel.ini"), "[Config]" & vbLf & Ini & vbLf)
        If Licence IsNot Nothing Then File.WriteAllText(Path.Combine(PlugIns, LicenceFile), Licence)
        Dim Data As String = Path.Combine(Output, "data.txt")
        File.WriteAllText(Data, File.ReadAllText(Path.Combine(Application.StartupPath, "sample.txt")).Replace("Administrator|1", "Administrator|" & MayExport))
        Dim App As New ActApplication(Data)
        Dim PlugIn As New Plugin
        PlugIn.OnLoad(App)
        App.Show()
        App.Logon()
        Return PlugIn
    End Function

    ''' <summary>Shows the view and clicks the plug-in's button on its toolbar.</summary>
    Public Sub Click(ByVal PlugIn As Plugin, ByVal View As String, ByVal Button As String)
        PlugIn.AM.App.ShowView(View)
        PlugIn.AM.App.Views(View).Toolbar.ControlCollection(Button).DNBBaseItem.PerformClick()
    End Sub

    ''' <summary>The first sheet of a saved book, a string array a row.</summary>
    Public Function ReadBook(ByVal FileName As String) As List(Of String())
        Dim Rows As New List(Of String())
        Using Book As IWorkbook = WorkbookFactory.Create(FileName)
            For Each Row As IRow In Book.GetSheetAt(0)
                Rows.Add(Row.Cells.Select(Function(c) c.ToString).ToArray)
            Next
        End Using
        Return Rows
    End Function
End Module

''' <summary>
''' Answers the modal dialogs that open while an action runs: formQuestion with Choice (and
''' Format), the save dialog with SaveAs (Nothing cancels), each message box with No or OK.
''' </summary>
Public Class Dialogs
    Public SaveAs As String
    Public Choice As String = "cmdCurrentRecord"
    Public Format As String
    Public ReadOnly Seen As New List(Of String)

    Public Sub Run(ByVal Action As Action)
        Dim Ticker As New Timer With {.Interval = 100}
        AddHandler Ticker.Tick, AddressOf Answer
        Ticker.Start()
        Action()
        Ticker.Stop()
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        For Each Dialog As Form In Application.OpenForms.Cast(Of Form).ToList
            If TypeOf Dialog Is formQuestion Then
                Seen.Add("Question: " & Dialog.Controls("lblInfo").Text & " | " & Dialog.Controls("cmdCurrentRecord").Text)
                If Format IsNot Nothing Then Dialog.Controls("comboFormat").Text = Format
                CType(Dialog.Controls(Choice), Button).PerformClick()
            ElseIf Dialog.Text = "Save As" Then
                Seen.Add("Save in: " & Dialog.Controls.OfType(Of Control).First(Function(c) c.GetType.Name = "DirComboBox").Text)
                Dialog.Controls.OfType(Of ComboBox).Last(Function(c) c.GetType Is GetType(ComboBox)).Text = SaveAs
                Dialog.Controls.OfType(Of Button).First(Function(b) b.Text = If(SaveAs Is Nothing, "Cancel", "Save")).PerformClick()
            ElseIf Dialog.GetType.Name = "MessageBoxForm" Then
                Seen.Add("Message: " & Dialog.Text)
                Dialog.Controls.OfType(Of Button).OrderBy(Function(b) b.Text <> "No").First.PerformClick()
            End If
        Next
    End Sub
End Class
