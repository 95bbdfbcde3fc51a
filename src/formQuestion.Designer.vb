<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class formQuestion
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(formQuestion))
        Me.cmdCurrentRecord = New System.Windows.Forms.Button()
        Me.cmdCurrentLookup = New System.Windows.Forms.Button()
        Me.comboFormat = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'cmdCurrentRecord
        '
        Me.cmdCurrentRecord.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCurrentRecord.Location = New System.Drawing.Point(16, 14)
        Me.cmdCurrentRecord.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmdCurrentRecord.Name = "cmdCurrentRecord"
        Me.cmdCurrentRecord.Size = New System.Drawing.Size(328, 38)
        Me.cmdCurrentRecord.TabIndex = 0
        Me.cmdCurrentRecord.Text = "Aktuellen Datensatz exportieren"
        Me.cmdCurrentRecord.UseVisualStyleBackColor = True
        '
        'cmdCurrentLookup
        '
        Me.cmdCurrentLookup.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCurrentLookup.Location = New System.Drawing.Point(16, 59)
        Me.cmdCurrentLookup.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmdCurrentLookup.Name = "cmdCurrentLookup"
        Me.cmdCurrentLookup.Size = New System.Drawing.Size(328, 38)
        Me.cmdCurrentLookup.TabIndex = 1
        Me.cmdCurrentLookup.Text = "Aktuelle Suche exportieren"
        Me.cmdCurrentLookup.UseVisualStyleBackColor = True
        '
        'comboFormat
        '
        Me.comboFormat.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.comboFormat.FormattingEnabled = True
        Me.comboFormat.Location = New System.Drawing.Point(123, 122)
        Me.comboFormat.Name = "comboFormat"
        Me.comboFormat.Size = New System.Drawing.Size(221, 23)
        Me.comboFormat.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 125)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(105, 15)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Export Format :"
        '
        'lblInfo
        '
        Me.lblInfo.AutoSize = True
        Me.lblInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInfo.ForeColor = System.Drawing.Color.Blue
        Me.lblInfo.Location = New System.Drawing.Point(13, 101)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(219, 13)
        Me.lblInfo.TabIndex = 4
        Me.lblInfo.Text = "(DEMO) Ausgabe eingeschränkt auf 5 Zeilen"
        '
        'formQuestion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(359, 152)
        Me.Controls.Add(Me.lblInfo)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.comboFormat)
        Me.Controls.Add(Me.cmdCurrentLookup)
        Me.Controls.Add(Me.cmdCurrentRecord)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "formQuestion"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Export"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdCurrentRecord As System.Windows.Forms.Button
    Friend WithEvents cmdCurrentLookup As System.Windows.Forms.Button
    Friend WithEvents comboFormat As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblInfo As System.Windows.Forms.Label
End Class
