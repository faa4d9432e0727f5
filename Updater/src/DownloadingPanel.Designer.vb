<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DownloadingPanel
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
        Me.DownloadInfoTxtBox = New System.Windows.Forms.TextBox()
        Me.tableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.DownloadProgressBar = New System.Windows.Forms.ProgressBar()
        Me.DownloadProgressLbl = New System.Windows.Forms.Label()
        Me.OsBitVersionLbl = New System.Windows.Forms.Label()
        Me.DotNetVersionLbl = New System.Windows.Forms.Label()
        Me.ReleaseVersionLbl = New System.Windows.Forms.Label()
        Me.label1 = New System.Windows.Forms.Label()
        Me.DownloadHeaderLbl = New System.Windows.Forms.Label()
        Me.StartDownloadBtn = New System.Windows.Forms.Button()
        Me.Panel1.SuspendLayout()
        Me.tableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Controls.Add(Me.DownloadInfoTxtBox)
        Me.Panel1.Controls.Add(Me.tableLayoutPanel1)
        Me.Panel1.Controls.Add(Me.OsBitVersionLbl)
        Me.Panel1.Controls.Add(Me.DotNetVersionLbl)
        Me.Panel1.Controls.Add(Me.ReleaseVersionLbl)
        Me.Panel1.Controls.Add(Me.label1)
        Me.Panel1.Controls.Add(Me.DownloadHeaderLbl)
        Me.Panel1.Controls.Add(Me.StartDownloadBtn)
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(576, 438)
        Me.Panel1.TabIndex = 9
        '
        'DownloadInfoTxtBox
        '
        Me.DownloadInfoTxtBox.Location = New System.Drawing.Point(28, 257)
        Me.DownloadInfoTxtBox.Multiline = True
        Me.DownloadInfoTxtBox.Name = "DownloadInfoTxtBox"
        Me.DownloadInfoTxtBox.ReadOnly = True
        Me.DownloadInfoTxtBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.DownloadInfoTxtBox.Size = New System.Drawing.Size(446, 130)
        Me.DownloadInfoTxtBox.TabIndex = 9
        '
        'tableLayoutPanel1
        '
        Me.tableLayoutPanel1.ColumnCount = 1
        Me.tableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tableLayoutPanel1.Controls.Add(Me.DownloadProgressBar, 0, 1)
        Me.tableLayoutPanel1.Controls.Add(Me.DownloadProgressLbl, 0, 0)
        Me.tableLayoutPanel1.Location = New System.Drawing.Point(28, 169)
        Me.tableLayoutPanel1.Name = "tableLayoutPanel1"
        Me.tableLayoutPanel1.RowCount = 2
        Me.tableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tableLayoutPanel1.Size = New System.Drawing.Size(446, 81)
        Me.tableLayoutPanel1.TabIndex = 8
        '
        'DownloadProgressBar
        '
        Me.DownloadProgressBar.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.DownloadProgressBar.ForeColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(22, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.DownloadProgressBar.Location = New System.Drawing.Point(3, 50)
        Me.DownloadProgressBar.Name = "DownloadProgressBar"
        Me.DownloadProgressBar.Size = New System.Drawing.Size(440, 28)
        Me.DownloadProgressBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.DownloadProgressBar.TabIndex = 2
        '
        'DownloadProgressLbl
        '
        Me.DownloadProgressLbl.AutoSize = True
        Me.DownloadProgressLbl.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.DownloadProgressLbl.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DownloadProgressLbl.Location = New System.Drawing.Point(3, 21)
        Me.DownloadProgressLbl.MaximumSize = New System.Drawing.Size(550, 0)
        Me.DownloadProgressLbl.Name = "DownloadProgressLbl"
        Me.DownloadProgressLbl.Size = New System.Drawing.Size(440, 19)
        Me.DownloadProgressLbl.TabIndex = 1
        Me.DownloadProgressLbl.Text = "Click 'Start' To Begin Download"
        '
        'OsBitVersionLbl
        '
        Me.OsBitVersionLbl.AutoSize = True
        Me.OsBitVersionLbl.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OsBitVersionLbl.Location = New System.Drawing.Point(54, 132)
        Me.OsBitVersionLbl.Name = "OsBitVersionLbl"
        Me.OsBitVersionLbl.Size = New System.Drawing.Size(78, 15)
        Me.OsBitVersionLbl.TabIndex = 6
        Me.OsBitVersionLbl.Text = "OsBitVersion"
        '
        'DotNetVersionLbl
        '
        Me.DotNetVersionLbl.AutoSize = True
        Me.DotNetVersionLbl.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DotNetVersionLbl.Location = New System.Drawing.Point(54, 151)
        Me.DotNetVersionLbl.Name = "DotNetVersionLbl"
        Me.DotNetVersionLbl.Size = New System.Drawing.Size(85, 15)
        Me.DotNetVersionLbl.TabIndex = 5
        Me.DotNetVersionLbl.Text = "DotNetVersion"
        '
        'ReleaseVersionLbl
        '
        Me.ReleaseVersionLbl.AutoSize = True
        Me.ReleaseVersionLbl.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReleaseVersionLbl.Location = New System.Drawing.Point(54, 113)
        Me.ReleaseVersionLbl.Name = "ReleaseVersionLbl"
        Me.ReleaseVersionLbl.Size = New System.Drawing.Size(90, 15)
        Me.ReleaseVersionLbl.TabIndex = 4
        Me.ReleaseVersionLbl.Text = "ReleaseVersion"
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.label1.Location = New System.Drawing.Point(28, 90)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(123, 19)
        Me.label1.TabIndex = 3
        Me.label1.Text = "Selected Options:"
        '
        'DownloadHeaderLbl
        '
        Me.DownloadHeaderLbl.AutoSize = True
        Me.DownloadHeaderLbl.Font = New System.Drawing.Font("Calibri", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DownloadHeaderLbl.Location = New System.Drawing.Point(23, 41)
        Me.DownloadHeaderLbl.MaximumSize = New System.Drawing.Size(550, 0)
        Me.DownloadHeaderLbl.Name = "DownloadHeaderLbl"
        Me.DownloadHeaderLbl.Size = New System.Drawing.Size(379, 29)
        Me.DownloadHeaderLbl.TabIndex = 0
        Me.DownloadHeaderLbl.Text = "Downloading {PROGRAM} {VERSION}"
        '
        'StartDownloadBtn
        '
        Me.StartDownloadBtn.BackColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(22, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.StartDownloadBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.StartDownloadBtn.Font = New System.Drawing.Font("MS Reference Sans Serif", 9.0!)
        Me.StartDownloadBtn.ForeColor = System.Drawing.Color.White
        Me.StartDownloadBtn.Location = New System.Drawing.Point(28, 393)
        Me.StartDownloadBtn.Name = "StartDownloadBtn"
        Me.StartDownloadBtn.Size = New System.Drawing.Size(104, 31)
        Me.StartDownloadBtn.TabIndex = 10
        Me.StartDownloadBtn.Text = "Start Download"
        Me.StartDownloadBtn.UseVisualStyleBackColor = False
        '
        'DownloadingPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Panel1)
        Me.Name = "DownloadingPanel"
        Me.Size = New System.Drawing.Size(576, 438)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.tableLayoutPanel1.ResumeLayout(False)
        Me.tableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents Panel1 As System.Windows.Forms.Panel
    Private WithEvents DownloadInfoTxtBox As System.Windows.Forms.TextBox
    Private WithEvents tableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Private WithEvents DownloadProgressBar As System.Windows.Forms.ProgressBar
    Private WithEvents DownloadProgressLbl As System.Windows.Forms.Label
    Private WithEvents OsBitVersionLbl As System.Windows.Forms.Label
    Private WithEvents DotNetVersionLbl As System.Windows.Forms.Label
    Private WithEvents ReleaseVersionLbl As System.Windows.Forms.Label
    Private WithEvents label1 As System.Windows.Forms.Label
    Private WithEvents DownloadHeaderLbl As System.Windows.Forms.Label
    Private WithEvents StartDownloadBtn As System.Windows.Forms.Button
End Class
