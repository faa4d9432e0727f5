<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class InstallationCompletedPanel
    Inherits StepPanels.StepPanel

    'UserControl overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.tableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.HeaderLabel = New System.Windows.Forms.Label()
        Me.label1 = New System.Windows.Forms.Label()
        Me.RunProgramChkBox = New System.Windows.Forms.CheckBox()
        Me.Panel1.SuspendLayout
        Me.tableLayoutPanel1.SuspendLayout
        Me.SuspendLayout
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.RunProgramChkBox)
        Me.Panel1.Controls.Add(Me.tableLayoutPanel1)
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(576, 438)
        Me.Panel1.TabIndex = 9
        '
        'tableLayoutPanel1
        '
        Me.tableLayoutPanel1.ColumnCount = 1
        Me.tableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50!))
        Me.tableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50!))
        Me.tableLayoutPanel1.Controls.Add(Me.HeaderLabel, 0, 0)
        Me.tableLayoutPanel1.Controls.Add(Me.label1, 0, 1)
        Me.tableLayoutPanel1.Location = New System.Drawing.Point(19, 31)
        Me.tableLayoutPanel1.Name = "tableLayoutPanel1"
        Me.tableLayoutPanel1.RowCount = 2
        Me.tableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50!))
        Me.tableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50!))
        Me.tableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20!))
        Me.tableLayoutPanel1.Size = New System.Drawing.Size(550, 110)
        Me.tableLayoutPanel1.TabIndex = 4
        '
        'HeaderLabel
        '
        Me.HeaderLabel.AutoSize = true
        Me.HeaderLabel.Font = New System.Drawing.Font("Calibri", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.HeaderLabel.Location = New System.Drawing.Point(3, 0)
        Me.HeaderLabel.MaximumSize = New System.Drawing.Size(500, 0)
        Me.HeaderLabel.Name = "HeaderLabel"
        Me.HeaderLabel.Size = New System.Drawing.Size(348, 26)
        Me.HeaderLabel.TabIndex = 2
        Me.HeaderLabel.Text = "Installation Has Successfully Completed"
        '
        'label1
        '
        Me.label1.AutoSize = true
        Me.label1.Font = New System.Drawing.Font("Calibri", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.label1.Location = New System.Drawing.Point(3, 55)
        Me.label1.MaximumSize = New System.Drawing.Size(550, 0)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(224, 19)
        Me.label1.TabIndex = 3
        Me.label1.Text = "Click 'Finish' to close the window"
        '
        'RunProgramChkBox
        '
        Me.RunProgramChkBox.AutoSize = true
        Me.RunProgramChkBox.Checked = true
        Me.RunProgramChkBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.RunProgramChkBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.25!)
        Me.RunProgramChkBox.Location = New System.Drawing.Point(27, 147)
        Me.RunProgramChkBox.Name = "RunProgramChkBox"
        Me.RunProgramChkBox.Size = New System.Drawing.Size(111, 21)
        Me.RunProgramChkBox.TabIndex = 5
        Me.RunProgramChkBox.Text = "Run Program"
        Me.RunProgramChkBox.UseVisualStyleBackColor = true
        '
        'InstallationCompletedPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.Panel1)
        Me.Name = "InstallationCompletedPanel"
        Me.Size = New System.Drawing.Size(576, 438)
        Me.Panel1.ResumeLayout(false)
        Me.Panel1.PerformLayout
        Me.tableLayoutPanel1.ResumeLayout(false)
        Me.tableLayoutPanel1.PerformLayout
        Me.ResumeLayout(false)

End Sub
    Private WithEvents Panel1 As Panel
    Private WithEvents tableLayoutPanel1 As TableLayoutPanel
    Private WithEvents HeaderLabel As Label
    Private WithEvents label1 As Label
    Friend WithEvents RunProgramChkBox As CheckBox
End Class
