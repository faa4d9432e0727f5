<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmInstaller
    Inherits System.Windows.Forms.Form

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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmInstaller))
        Me.CurrentStepPanel = New System.Windows.Forms.Panel()
        Me.SkipBtn = New System.Windows.Forms.Button()
        Me.CancelFinishBtn = New System.Windows.Forms.Button()
        Me.NextBtn = New System.Windows.Forms.Button()
        Me.BackBtn = New System.Windows.Forms.Button()
        Me.SidebarPanel = New System.Windows.Forms.Panel()
        Me.SidebarImg = New System.Windows.Forms.PictureBox()
        Me.SidebarPanel.SuspendLayout()
        CType(Me.SidebarImg, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'CurrentStepPanel
        '
        Me.CurrentStepPanel.BackColor = System.Drawing.Color.White
        Me.CurrentStepPanel.Location = New System.Drawing.Point(200, 0)
        Me.CurrentStepPanel.Name = "CurrentStepPanel"
        Me.CurrentStepPanel.Size = New System.Drawing.Size(576, 438)
        Me.CurrentStepPanel.TabIndex = 3
        '
        'SkipBtn
        '
        Me.SkipBtn.BackColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(22, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.SkipBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.SkipBtn.Font = New System.Drawing.Font("MS Reference Sans Serif", 9.0!)
        Me.SkipBtn.ForeColor = System.Drawing.Color.White
        Me.SkipBtn.Location = New System.Drawing.Point(329, 444)
        Me.SkipBtn.Name = "SkipBtn"
        Me.SkipBtn.Size = New System.Drawing.Size(104, 31)
        Me.SkipBtn.TabIndex = 4
        Me.SkipBtn.Text = "Skip"
        Me.SkipBtn.UseVisualStyleBackColor = False
        Me.SkipBtn.Visible = False
        '
        'CancelFinishBtn
        '
        Me.CancelFinishBtn.BackColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.CancelFinishBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CancelFinishBtn.Font = New System.Drawing.Font("MS Reference Sans Serif", 9.0!)
        Me.CancelFinishBtn.ForeColor = System.Drawing.Color.White
        Me.CancelFinishBtn.Location = New System.Drawing.Point(659, 444)
        Me.CancelFinishBtn.Name = "CancelFinishBtn"
        Me.CancelFinishBtn.Size = New System.Drawing.Size(104, 31)
        Me.CancelFinishBtn.TabIndex = 2
        Me.CancelFinishBtn.Text = "Cancel"
        Me.CancelFinishBtn.UseVisualStyleBackColor = False
        '
        'NextBtn
        '
        Me.NextBtn.BackColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.NextBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.NextBtn.Font = New System.Drawing.Font("MS Reference Sans Serif", 9.0!)
        Me.NextBtn.ForeColor = System.Drawing.Color.White
        Me.NextBtn.Location = New System.Drawing.Point(549, 444)
        Me.NextBtn.Name = "NextBtn"
        Me.NextBtn.Size = New System.Drawing.Size(104, 31)
        Me.NextBtn.TabIndex = 1
        Me.NextBtn.Text = "Next"
        Me.NextBtn.UseVisualStyleBackColor = False
        '
        'BackBtn
        '
        Me.BackBtn.BackColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BackBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BackBtn.Font = New System.Drawing.Font("MS Reference Sans Serif", 9.0!)
        Me.BackBtn.ForeColor = System.Drawing.Color.White
        Me.BackBtn.Location = New System.Drawing.Point(439, 444)
        Me.BackBtn.Name = "BackBtn"
        Me.BackBtn.Size = New System.Drawing.Size(104, 31)
        Me.BackBtn.TabIndex = 5
        Me.BackBtn.Text = "Back"
        Me.BackBtn.UseVisualStyleBackColor = False
        '
        'SidebarPanel
        '
        Me.SidebarPanel.BackColor = System.Drawing.Color.Indigo
        Me.SidebarPanel.Controls.Add(Me.SidebarImg)
        Me.SidebarPanel.Location = New System.Drawing.Point(-3, 0)
        Me.SidebarPanel.Name = "SidebarPanel"
        Me.SidebarPanel.Size = New System.Drawing.Size(200, 488)
        Me.SidebarPanel.TabIndex = 8
        '
        'SidebarImg
        '
        Me.SidebarImg.BackColor = System.Drawing.Color.White
        Me.SidebarImg.Image = CType(resources.GetObject("SidebarImg.Image"), System.Drawing.Image)
        Me.SidebarImg.Location = New System.Drawing.Point(2, 0)
        Me.SidebarImg.Name = "SidebarImg"
        Me.SidebarImg.Size = New System.Drawing.Size(200, 488)
        Me.SidebarImg.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.SidebarImg.TabIndex = 1
        Me.SidebarImg.TabStop = False
        '
        'frmInstaller
        '
        Me.AcceptButton = Me.NextBtn
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.CancelButton = Me.CancelFinishBtn
        Me.ClientSize = New System.Drawing.Size(773, 487)
        Me.Controls.Add(Me.SidebarPanel)
        Me.Controls.Add(Me.CurrentStepPanel)
        Me.Controls.Add(Me.SkipBtn)
        Me.Controls.Add(Me.CancelFinishBtn)
        Me.Controls.Add(Me.NextBtn)
        Me.Controls.Add(Me.BackBtn)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = Me.Size
        Me.MinimumSize = Me.Size
        Me.Name = "frmInstaller"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "InstallerForm"
        Me.SidebarPanel.ResumeLayout(False)
        CType(Me.SidebarImg, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents CurrentStepPanel As System.Windows.Forms.Panel
    Private WithEvents SkipBtn As System.Windows.Forms.Button
    Private WithEvents CancelFinishBtn As System.Windows.Forms.Button
    Private WithEvents NextBtn As System.Windows.Forms.Button
    Private WithEvents BackBtn As System.Windows.Forms.Button
    Friend WithEvents SidebarImg As System.Windows.Forms.PictureBox
    Private WithEvents SidebarPanel As System.Windows.Forms.Panel
End Class
