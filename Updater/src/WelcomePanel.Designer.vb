<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WelcomePanel
    Inherits StepPanels.StepPanel

    'Component overrides dispose to clean up the component list.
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

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.tableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.InstallingLbl = New System.Windows.Forms.Label()
        Me.WelcomeLbl = New System.Windows.Forms.Label()
        Me.label1 = New System.Windows.Forms.Label()
        Me.Panel1.SuspendLayout()
        Me.tableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.tableLayoutPanel1)
        Me.Panel1.Controls.Add(Me.label1)
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(576, 438)
        Me.Panel1.TabIndex = 8
        '
        'tableLayoutPanel1
        '
        Me.tableLayoutPanel1.ColumnCount = 1
        Me.tableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tableLayoutPanel1.Controls.Add(Me.InstallingLbl, 0, 1)
        Me.tableLayoutPanel1.Controls.Add(Me.WelcomeLbl, 0, 0)
        Me.tableLayoutPanel1.Location = New System.Drawing.Point(29, 24)
        Me.tableLayoutPanel1.Name = "tableLayoutPanel1"
        Me.tableLayoutPanel1.RowCount = 2
        Me.tableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tableLayoutPanel1.Size = New System.Drawing.Size(497, 139)
        Me.tableLayoutPanel1.TabIndex = 3
        '
        'InstallingLbl
        '
        Me.InstallingLbl.AutoSize = True
        Me.InstallingLbl.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.InstallingLbl.Location = New System.Drawing.Point(3, 69)
        Me.InstallingLbl.MaximumSize = New System.Drawing.Size(550, 0)
        Me.InstallingLbl.Name = "InstallingLbl"
        Me.InstallingLbl.Padding = New System.Windows.Forms.Padding(2, 10, 0, 0)
        Me.InstallingLbl.Size = New System.Drawing.Size(309, 29)
        Me.InstallingLbl.TabIndex = 1
        Me.InstallingLbl.Text = "This will install {PROGRAM} on your computer"
        '
        'WelcomeLbl
        '
        Me.WelcomeLbl.AutoSize = True
        Me.WelcomeLbl.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.WelcomeLbl.Font = New System.Drawing.Font("Calibri", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.WelcomeLbl.Location = New System.Drawing.Point(3, 40)
        Me.WelcomeLbl.MaximumSize = New System.Drawing.Size(550, 0)
        Me.WelcomeLbl.Name = "WelcomeLbl"
        Me.WelcomeLbl.Size = New System.Drawing.Size(491, 29)
        Me.WelcomeLbl.TabIndex = 0
        Me.WelcomeLbl.Text = "Welcome to the Belvilix {PROGRAM} Installer"
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.label1.Location = New System.Drawing.Point(34, 202)
        Me.label1.MaximumSize = New System.Drawing.Size(550, 0)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(305, 19)
        Me.label1.TabIndex = 2
        Me.label1.Text = "Click Next to continue or Cancel to exit setup."
        '
        'WelcomePanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.Panel1)
        Me.Name = "WelcomePanel"
        Me.Size = New System.Drawing.Size(576, 438)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.tableLayoutPanel1.ResumeLayout(False)
        Me.tableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents Panel1 As System.Windows.Forms.Panel
    Private WithEvents tableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Private WithEvents InstallingLbl As System.Windows.Forms.Label
    Private WithEvents WelcomeLbl As System.Windows.Forms.Label
    Private WithEvents label1 As System.Windows.Forms.Label
End Class
