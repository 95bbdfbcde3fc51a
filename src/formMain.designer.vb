<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class formMain
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "

    ' Form überschreibt den Löschvorgang und bereinigt die Komponentenliste.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ProgressBar = New System.Windows.Forms.ProgressBar
        Me.Timer = New System.Windows.Forms.Timer(Me.components)
        Me.ProgressBarList = New System.Windows.Forms.ProgressBar
        Me.C1XLBook1 = New C1.C1Excel.C1XLBook
        Me.SuspendLayout()
        '
        'ProgressBar
        '
        Me.ProgressBar.Location = New System.Drawing.Point(8, 32)
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(384, 16)
        Me.ProgressBar.TabIndex = 0
        '
        'Timer
        '
        '
        'ProgressBarList
        '
        Me.ProgressBarList.Location = New System.Drawing.Point(8, 8)
        Me.ProgressBarList.Name = "ProgressBarList"
        Me.ProgressBarList.Size = New System.Drawing.Size(384, 16)
        Me.ProgressBarList.TabIndex = 1
        '
        'formMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(400, 56)
        Me.ControlBox = False
        Me.Controls.Add(Me.ProgressBarList)
        Me.Controls.Add(Me.ProgressBar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "formMain"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Ausgabe wird erstellt"
        Me.ResumeLayout(False)

    End Sub
	Friend WithEvents ProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents Timer As System.Windows.Forms.Timer
    Friend WithEvents C1XLBook1 As C1.C1Excel.C1XLBook
    Friend WithEvents ProgressBarList As System.Windows.Forms.ProgressBar
#End Region
End Class
