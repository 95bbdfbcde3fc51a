''' <summary>
''' Asks the user whether to export the current lookup or the current record, and in which file
''' format. Yes means the current lookup and No means the current record. Either button saves the
''' chosen format to the shared configuration before the dialog closes. On load it sets the button
''' captions for the language, fills the format list, selects the stored format and shows licence or
''' demo details. Every handler reads the ActManager's configuration, language or licenser, so the
''' constructor's argument must be supplied.
''' </summary>
Public Class formQuestion

    Private AM As ActManager
    Public Sub New(ActManager As ActManager)

        InitializeComponent()
        AM = ActManager
    End Sub

    Private Sub cmdCurrentLookup_Click(sender As System.Object, e As System.EventArgs) Handles cmdCurrentLookup.Click
        ReMap()
        ' ReMap runs before DialogResult is set, so the format is already written when the caller
        ' sees the result.
        Me.DialogResult = System.Windows.Forms.DialogResult.Yes
    End Sub

    Private Sub cmdCurrentRecord_Click(sender As System.Object, e As System.EventArgs) Handles cmdCurrentRecord.Click
        ReMap()
        Me.DialogResult = System.Windows.Forms.DialogResult.No
    End Sub

    ''' <summary>
    ''' The display strings must match those added in Load exactly; any other text, such as an empty
    ''' selection, falls back to "XLS".
    ''' </summary>
    Private Sub ReMap()
        Select Case comboFormat.Text
            Case "Open XML (xml)"
                AM.Config.ExportFormat = "XML"
            Case "Excel 2007-2013 (xlsx)"
                AM.Config.ExportFormat = "XLSX"
            Case "Excel 1997-2003 (xls)"
                AM.Config.ExportFormat = "XLS"
            Case "CSV (csv)"
                AM.Config.ExportFormat = "CSV"
            Case Else
                AM.Config.ExportFormat = "XLS"
        End Select
        AM.Config.WriteConfig()
    End Sub

    Private Sub formQuestion_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        ' Only non-German languages replace the captions; German keeps the captions set in the
        ' designer.
        If AM.GetLanguage <> enumActVersion.German Then
            cmdCurrentLookup.Text = "Export current lookup"
            cmdCurrentRecord.Text = "Export current record"
        End If

        comboFormat.Items.Clear()
        comboFormat.Items.Add("Excel 1997-2003 (xls)")
        comboFormat.Items.Add("Excel 2007-2013 (xlsx)")
        comboFormat.Items.Add("Open XML (xml)")
        comboFormat.Items.Add("CSV (csv)")


        ' A stored "OPENXML" selects Open XML too, but ReMap writes it back as "XML".
        Select Case AM.Config.ExportFormat
            Case "XML", "OPENXML"
                comboFormat.SelectedItem = "Open XML (xml)"
            Case "XLSX"
                comboFormat.SelectedItem = "Excel 2007-2013 (xlsx)"
            Case "XLS"
                comboFormat.SelectedItem = "Excel 1997-2003 (xls)"
            Case "CSV"
                comboFormat.SelectedItem = "CSV (csv)"
            Case Else
                comboFormat.SelectedItem = "Excel 1997-2003 (xls)"
        End Select


        ' The seat word is singular only when Licenses equals 1, giving "[1 seat]" but "[3
        ' seats]".
        If AM.gLicenser.Licensed Then
            ' Licensed
            lblInfo.Text = AM.gLicenser.KeyData.Name1 & " [" & AM.gLicenser.KeyData.Licenses & " " & IIf(AM.gLicenser.KeyData.Licenses = 1, IIf(AM.GetLanguage = enumActVersion.German, "Platz", "seat"), IIf(AM.GetLanguage = enumActVersion.German, "Plätze", "seats")) & "]"
            ' The three names are joined and upper-cased, so "NFR" in any of them, in any case,
            ' replaces the licensee text.
            If (AM.gLicenser.KeyData.Name1 + "|" + AM.gLicenser.KeyData.Name2 + "|" + AM.gLicenser.KeyData.Name3).ToUpper.Trim.IndexOf("NFR") > -1 Then
                If AM.GetLanguage = enumActVersion.German Then
                    lblInfo.Text = "NFR-Lizenz - Nicht zum Weiterverkauf bestimmt"
                Else
                    lblInfo.Text = "NFR-License - Is not for resale(only for test)"
                End If
            End If

        Else
            ' DEMO
            If AM.GetLanguage = enumActVersion.German Then
                lblInfo.Text = "(DEMO) Ausgabe eingeschränkt auf 5 Zeilen."
            Else
                lblInfo.Text = "(DEMO) Output limited to 5 rows."
            End If
        End If
    End Sub

End Class
