<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Dialog1
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Csv_Button = New System.Windows.Forms.Button()
        Me.Excel_Button = New System.Windows.Forms.Button()
        Me.Calc_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "In welches Format soll die MSCONS-Datei konvertiert werden?"
        '
        'Csv_Button
        '
        Me.Csv_Button.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Csv_Button.Location = New System.Drawing.Point(12, 45)
        Me.Csv_Button.Name = "Csv_Button"
        Me.Csv_Button.Size = New System.Drawing.Size(75, 23)
        Me.Csv_Button.TabIndex = 1
        Me.Csv_Button.Text = "CSV"
        '
        'Excel_Button
        '
        Me.Excel_Button.DialogResult = System.Windows.Forms.DialogResult.Yes
        Me.Excel_Button.Location = New System.Drawing.Point(93, 45)
        Me.Excel_Button.Name = "Excel_Button"
        Me.Excel_Button.Size = New System.Drawing.Size(75, 23)
        Me.Excel_Button.TabIndex = 2
        Me.Excel_Button.Text = "Excel"
        '
        'Calc_Button
        '
        Me.Calc_Button.DialogResult = System.Windows.Forms.DialogResult.No
        Me.Calc_Button.Location = New System.Drawing.Point(174, 45)
        Me.Calc_Button.Name = "Calc_Button"
        Me.Calc_Button.Size = New System.Drawing.Size(75, 23)
        Me.Calc_Button.TabIndex = 3
        Me.Calc_Button.Text = "Calc"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(255, 45)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(75, 23)
        Me.Cancel_Button.TabIndex = 4
        Me.Cancel_Button.Text = "Abbrechen"
        '
        'Dialog1
        '
        Me.AcceptButton = Me.Csv_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(342, 80)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Csv_Button)
        Me.Controls.Add(Me.Excel_Button)
        Me.Controls.Add(Me.Calc_Button)
        Me.Controls.Add(Me.Cancel_Button)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Dialog1"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Format wählen"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Csv_Button As System.Windows.Forms.Button
    Friend WithEvents Excel_Button As System.Windows.Forms.Button
    Friend WithEvents Calc_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
End Class
