<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SetupRMSPanel
    Inherits StepPanels.StepPanel

    'Form overrides dispose to clean up the component list.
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
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Private WithEvents SetupInfoTxtBox As System.Windows.Forms.TextBox
    Private WithEvents tableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Private WithEvents SetupProgressBar As System.Windows.Forms.ProgressBar
    Private WithEvents SetupProgressLbl As System.Windows.Forms.Label
    Private WithEvents SetupHeaderLbl As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.SetupPanel = New System.Windows.Forms.Panel()
        Me.StartRetrySetupBtn = New System.Windows.Forms.Button()
        Me.tableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.SetupProgressBar = New System.Windows.Forms.ProgressBar()
        Me.SetupProgressLbl = New System.Windows.Forms.Label()
        Me.SetupInfoTxtBox = New System.Windows.Forms.TextBox()
        Me.OptionsGB = New System.Windows.Forms.GroupBox()
        Me.HooksCB = New System.Windows.Forms.CheckBox()
        Me.ReportsCB = New System.Windows.Forms.CheckBox()
        Me.RegisterRMSCB = New System.Windows.Forms.CheckBox()
        Me.StatusCB = New System.Windows.Forms.CheckBox()
        Me.SetupHeaderLbl = New System.Windows.Forms.Label()
        Me.Panel1.SuspendLayout()
        Me.SetupPanel.SuspendLayout()
        Me.tableLayoutPanel1.SuspendLayout()
        Me.OptionsGB.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Controls.Add(Me.SetupPanel)
        Me.Panel1.Controls.Add(Me.OptionsGB)
        Me.Panel1.Controls.Add(Me.SetupHeaderLbl)
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(576, 438)
        Me.Panel1.TabIndex = 0
        '
        'SetupPanel
        '
        Me.SetupPanel.Controls.Add(Me.StartRetrySetupBtn)
        Me.SetupPanel.Controls.Add(Me.tableLayoutPanel1)
        Me.SetupPanel.Controls.Add(Me.SetupInfoTxtBox)
        Me.SetupPanel.Location = New System.Drawing.Point(32, 170)
        Me.SetupPanel.Name = "SetupPanel"
        Me.SetupPanel.Size = New System.Drawing.Size(446, 254)
        Me.SetupPanel.TabIndex = 36
        '
        'StartRetrySetupBtn
        '
        Me.StartRetrySetupBtn.BackColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(22, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.StartRetrySetupBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.StartRetrySetupBtn.Font = New System.Drawing.Font("MS Reference Sans Serif", 9.0!)
        Me.StartRetrySetupBtn.ForeColor = System.Drawing.Color.White
        Me.StartRetrySetupBtn.Location = New System.Drawing.Point(0, 223)
        Me.StartRetrySetupBtn.Name = "StartRetrySetupBtn"
        Me.StartRetrySetupBtn.Size = New System.Drawing.Size(104, 31)
        Me.StartRetrySetupBtn.TabIndex = 28
        Me.StartRetrySetupBtn.Text = "Start"
        Me.StartRetrySetupBtn.UseVisualStyleBackColor = False
        '
        'tableLayoutPanel1
        '
        Me.tableLayoutPanel1.ColumnCount = 1
        Me.tableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tableLayoutPanel1.Controls.Add(Me.SetupProgressBar, 0, 1)
        Me.tableLayoutPanel1.Controls.Add(Me.SetupProgressLbl, 0, 0)
        Me.tableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.tableLayoutPanel1.Name = "tableLayoutPanel1"
        Me.tableLayoutPanel1.RowCount = 2
        Me.tableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tableLayoutPanel1.Size = New System.Drawing.Size(446, 81)
        Me.tableLayoutPanel1.TabIndex = 26
        '
        'SetupProgressBar
        '
        Me.SetupProgressBar.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.SetupProgressBar.Location = New System.Drawing.Point(3, 50)
        Me.SetupProgressBar.Name = "SetupProgressBar"
        Me.SetupProgressBar.Size = New System.Drawing.Size(440, 28)
        Me.SetupProgressBar.TabIndex = 2
        '
        'SetupProgressLbl
        '
        Me.SetupProgressLbl.AutoSize = True
        Me.SetupProgressLbl.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.SetupProgressLbl.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SetupProgressLbl.Location = New System.Drawing.Point(3, 21)
        Me.SetupProgressLbl.MaximumSize = New System.Drawing.Size(550, 0)
        Me.SetupProgressLbl.Name = "SetupProgressLbl"
        Me.SetupProgressLbl.Size = New System.Drawing.Size(440, 19)
        Me.SetupProgressLbl.TabIndex = 1
        Me.SetupProgressLbl.Text = "Click 'Start' To Begin"
        '
        'SetupInfoTxtBox
        '
        Me.SetupInfoTxtBox.Location = New System.Drawing.Point(0, 87)
        Me.SetupInfoTxtBox.Multiline = True
        Me.SetupInfoTxtBox.Name = "SetupInfoTxtBox"
        Me.SetupInfoTxtBox.ReadOnly = True
        Me.SetupInfoTxtBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.SetupInfoTxtBox.Size = New System.Drawing.Size(446, 130)
        Me.SetupInfoTxtBox.TabIndex = 27
        '
        'OptionsGB
        '
        Me.OptionsGB.Controls.Add(Me.HooksCB)
        Me.OptionsGB.Controls.Add(Me.ReportsCB)
        Me.OptionsGB.Controls.Add(Me.RegisterRMSCB)
        Me.OptionsGB.Controls.Add(Me.StatusCB)
        Me.OptionsGB.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OptionsGB.Location = New System.Drawing.Point(32, 64)
        Me.OptionsGB.Name = "OptionsGB"
        Me.OptionsGB.Size = New System.Drawing.Size(446, 100)
        Me.OptionsGB.TabIndex = 35
        Me.OptionsGB.TabStop = False
        Me.OptionsGB.Text = "Options"
        '
        'HooksCB
        '
        Me.HooksCB.AutoSize = True
        Me.HooksCB.Checked = True
        Me.HooksCB.CheckState = System.Windows.Forms.CheckState.Checked
        Me.HooksCB.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HooksCB.Location = New System.Drawing.Point(6, 65)
        Me.HooksCB.Name = "HooksCB"
        Me.HooksCB.Size = New System.Drawing.Size(97, 23)
        Me.HooksCB.TabIndex = 30
        Me.HooksCB.Text = "Add Hooks"
        Me.HooksCB.UseVisualStyleBackColor = True
        '
        'ReportsCB
        '
        Me.ReportsCB.AutoSize = True
        Me.ReportsCB.Checked = True
        Me.ReportsCB.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ReportsCB.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReportsCB.Location = New System.Drawing.Point(223, 26)
        Me.ReportsCB.Name = "ReportsCB"
        Me.ReportsCB.Size = New System.Drawing.Size(107, 23)
        Me.ReportsCB.TabIndex = 32
        Me.ReportsCB.Text = "Add Reports"
        Me.ReportsCB.UseVisualStyleBackColor = True
        '
        'RegisterRMSCB
        '
        Me.RegisterRMSCB.AutoSize = True
        Me.RegisterRMSCB.Checked = True
        Me.RegisterRMSCB.CheckState = System.Windows.Forms.CheckState.Checked
        Me.RegisterRMSCB.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RegisterRMSCB.Location = New System.Drawing.Point(7, 26)
        Me.RegisterRMSCB.Name = "RegisterRMSCB"
        Me.RegisterRMSCB.Size = New System.Drawing.Size(115, 23)
        Me.RegisterRMSCB.TabIndex = 31
        Me.RegisterRMSCB.Text = "Register RMS"
        Me.RegisterRMSCB.UseVisualStyleBackColor = True
        '
        'StatusCB
        '
        Me.StatusCB.AutoSize = True
        Me.StatusCB.Checked = True
        Me.StatusCB.CheckState = System.Windows.Forms.CheckState.Checked
        Me.StatusCB.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StatusCB.Location = New System.Drawing.Point(223, 65)
        Me.StatusCB.Name = "StatusCB"
        Me.StatusCB.Size = New System.Drawing.Size(97, 23)
        Me.StatusCB.TabIndex = 33
        Me.StatusCB.Text = "Add Status"
        Me.StatusCB.UseVisualStyleBackColor = True
        '
        'SetupHeaderLbl
        '
        Me.SetupHeaderLbl.AutoSize = True
        Me.SetupHeaderLbl.Font = New System.Drawing.Font("Calibri", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SetupHeaderLbl.Location = New System.Drawing.Point(27, 17)
        Me.SetupHeaderLbl.MaximumSize = New System.Drawing.Size(550, 0)
        Me.SetupHeaderLbl.Name = "SetupHeaderLbl"
        Me.SetupHeaderLbl.Size = New System.Drawing.Size(237, 29)
        Me.SetupHeaderLbl.TabIndex = 20
        Me.SetupHeaderLbl.Text = "Setting up {PROGRAM}"
        '
        'SetupRMSPanel
        '
        Me.Controls.Add(Me.Panel1)
        Me.Name = "SetupRMSPanel"
        Me.Size = New System.Drawing.Size(576, 438)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.SetupPanel.ResumeLayout(False)
        Me.SetupPanel.PerformLayout()
        Me.tableLayoutPanel1.ResumeLayout(False)
        Me.tableLayoutPanel1.PerformLayout()
        Me.OptionsGB.ResumeLayout(False)
        Me.OptionsGB.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ReportsCB As System.Windows.Forms.CheckBox
    Friend WithEvents HooksCB As System.Windows.Forms.CheckBox
    Friend WithEvents RegisterRMSCB As System.Windows.Forms.CheckBox
    Friend WithEvents StatusCB As System.Windows.Forms.CheckBox
    Friend WithEvents OptionsGB As System.Windows.Forms.GroupBox
    Friend WithEvents SetupPanel As System.Windows.Forms.Panel
    Private WithEvents StartRetrySetupBtn As System.Windows.Forms.Button
End Class
