<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DownloadSelectionPanel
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
        Me.HeaderLbl = New System.Windows.Forms.Label()
        Me.label1 = New System.Windows.Forms.Label()
        Me.ReleaseLbl = New System.Windows.Forms.Label()
        Me.ReleaseCmb = New System.Windows.Forms.ComboBox()
        Me.VersionLbl = New System.Windows.Forms.Label()
        Me.VersionCmb = New System.Windows.Forms.ComboBox()
        Me.OsLbl = New System.Windows.Forms.Label()
        Me.OsCmb = New System.Windows.Forms.ComboBox()
        Me.DotNetLbl = New System.Windows.Forms.Label()
        Me.DotNetCmb = New System.Windows.Forms.ComboBox()
        Me.InfoLbl = New System.Windows.Forms.Label()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Controls.Add(Me.HeaderLbl)
        Me.Panel1.Controls.Add(Me.label1)
        Me.Panel1.Controls.Add(Me.ReleaseLbl)
        Me.Panel1.Controls.Add(Me.ReleaseCmb)
        Me.Panel1.Controls.Add(Me.VersionLbl)
        Me.Panel1.Controls.Add(Me.VersionCmb)
        Me.Panel1.Controls.Add(Me.OsLbl)
        Me.Panel1.Controls.Add(Me.OsCmb)
        Me.Panel1.Controls.Add(Me.DotNetLbl)
        Me.Panel1.Controls.Add(Me.DotNetCmb)
        Me.Panel1.Controls.Add(Me.InfoLbl)
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(576, 438)
        Me.Panel1.TabIndex = 9
        '
        'HeaderLbl
        '
        Me.HeaderLbl.AutoSize = True
        Me.HeaderLbl.Font = New System.Drawing.Font("Calibri", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HeaderLbl.Location = New System.Drawing.Point(23, 41)
        Me.HeaderLbl.MaximumSize = New System.Drawing.Size(550, 0)
        Me.HeaderLbl.Name = "HeaderLbl"
        Me.HeaderLbl.Size = New System.Drawing.Size(379, 29)
        Me.HeaderLbl.TabIndex = 0
        Me.HeaderLbl.Text = "Select the {PROGRAM} version to install"
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.label1.Location = New System.Drawing.Point(28, 90)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(123, 19)
        Me.label1.TabIndex = 1
        Me.label1.Text = "Options:"
        '
        'ReleaseLbl
        '
        Me.ReleaseLbl.AutoSize = True
        Me.ReleaseLbl.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReleaseLbl.Location = New System.Drawing.Point(54, 128)
        Me.ReleaseLbl.Name = "ReleaseLbl"
        Me.ReleaseLbl.Size = New System.Drawing.Size(110, 15)
        Me.ReleaseLbl.TabIndex = 2
        Me.ReleaseLbl.Text = "Release:"
        '
        'ReleaseCmb
        '
        Me.ReleaseCmb.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ReleaseCmb.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReleaseCmb.FormattingEnabled = True
        Me.ReleaseCmb.Location = New System.Drawing.Point(180, 125)
        Me.ReleaseCmb.Name = "ReleaseCmb"
        Me.ReleaseCmb.Size = New System.Drawing.Size(200, 23)
        Me.ReleaseCmb.TabIndex = 3
        '
        'VersionLbl
        '
        Me.VersionLbl.AutoSize = True
        Me.VersionLbl.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.VersionLbl.Location = New System.Drawing.Point(54, 163)
        Me.VersionLbl.Name = "VersionLbl"
        Me.VersionLbl.Size = New System.Drawing.Size(110, 15)
        Me.VersionLbl.TabIndex = 4
        Me.VersionLbl.Text = "Version:"
        '
        'VersionCmb
        '
        Me.VersionCmb.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.VersionCmb.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.VersionCmb.FormattingEnabled = True
        Me.VersionCmb.Location = New System.Drawing.Point(180, 160)
        Me.VersionCmb.Name = "VersionCmb"
        Me.VersionCmb.Size = New System.Drawing.Size(200, 23)
        Me.VersionCmb.TabIndex = 5
        '
        'OsLbl
        '
        Me.OsLbl.AutoSize = True
        Me.OsLbl.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OsLbl.Location = New System.Drawing.Point(54, 198)
        Me.OsLbl.Name = "OsLbl"
        Me.OsLbl.Size = New System.Drawing.Size(110, 15)
        Me.OsLbl.TabIndex = 6
        Me.OsLbl.Text = "Operating System:"
        '
        'OsCmb
        '
        Me.OsCmb.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.OsCmb.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OsCmb.FormattingEnabled = True
        Me.OsCmb.Location = New System.Drawing.Point(180, 195)
        Me.OsCmb.Name = "OsCmb"
        Me.OsCmb.Size = New System.Drawing.Size(200, 23)
        Me.OsCmb.TabIndex = 7
        '
        'DotNetLbl
        '
        Me.DotNetLbl.AutoSize = True
        Me.DotNetLbl.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DotNetLbl.Location = New System.Drawing.Point(54, 233)
        Me.DotNetLbl.Name = "DotNetLbl"
        Me.DotNetLbl.Size = New System.Drawing.Size(110, 15)
        Me.DotNetLbl.TabIndex = 8
        Me.DotNetLbl.Text = ".NET Framework:"
        '
        'DotNetCmb
        '
        Me.DotNetCmb.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DotNetCmb.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DotNetCmb.FormattingEnabled = True
        Me.DotNetCmb.Location = New System.Drawing.Point(180, 230)
        Me.DotNetCmb.Name = "DotNetCmb"
        Me.DotNetCmb.Size = New System.Drawing.Size(200, 23)
        Me.DotNetCmb.TabIndex = 9
        '
        'InfoLbl
        '
        Me.InfoLbl.AutoSize = True
        Me.InfoLbl.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.InfoLbl.Location = New System.Drawing.Point(28, 275)
        Me.InfoLbl.MaximumSize = New System.Drawing.Size(520, 0)
        Me.InfoLbl.Name = "InfoLbl"
        Me.InfoLbl.Size = New System.Drawing.Size(0, 15)
        Me.InfoLbl.TabIndex = 10
        '
        'DownloadSelectionPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Panel1)
        Me.Name = "DownloadSelectionPanel"
        Me.Size = New System.Drawing.Size(576, 438)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents Panel1 As System.Windows.Forms.Panel
    Private WithEvents HeaderLbl As System.Windows.Forms.Label
    Private WithEvents label1 As System.Windows.Forms.Label
    Private WithEvents ReleaseLbl As System.Windows.Forms.Label
    Friend WithEvents ReleaseCmb As System.Windows.Forms.ComboBox
    Private WithEvents VersionLbl As System.Windows.Forms.Label
    Friend WithEvents VersionCmb As System.Windows.Forms.ComboBox
    Private WithEvents OsLbl As System.Windows.Forms.Label
    Friend WithEvents OsCmb As System.Windows.Forms.ComboBox
    Private WithEvents DotNetLbl As System.Windows.Forms.Label
    Friend WithEvents DotNetCmb As System.Windows.Forms.ComboBox
    Private WithEvents InfoLbl As System.Windows.Forms.Label
End Class
