<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWait
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If WaitingGif IsNot Nothing Then
                    WaitingGif.Image?.Dispose()
                    WaitingGif.Image = Nothing
                    WaitingGif.Dispose()
                End If
                If components IsNot Nothing Then
                    components.Dispose()
                End If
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmWait))
        Me.MessageLbl = New System.Windows.Forms.Label()
        Me.panel2 = New System.Windows.Forms.Panel()
        Me.WaitingGif = New System.Windows.Forms.PictureBox()
        Me.panel2.SuspendLayout()
        CType(Me.WaitingGif, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MessageLbl
        '
        Me.MessageLbl.BackColor = System.Drawing.Color.White
        Me.MessageLbl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MessageLbl.Font = New System.Drawing.Font("Calibri", 13.0!)
        Me.MessageLbl.ForeColor = System.Drawing.SystemColors.ControlText
        Me.MessageLbl.Location = New System.Drawing.Point(0, 0)
        Me.MessageLbl.Name = "MessageLbl"
        Me.MessageLbl.Size = New System.Drawing.Size(372, 158)
        Me.MessageLbl.TabIndex = 2
        Me.MessageLbl.Text = "Please Wait..."
        Me.MessageLbl.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'panel2
        '
        Me.panel2.Controls.Add(Me.WaitingGif)
        Me.panel2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.panel2.Location = New System.Drawing.Point(0, 77)
        Me.panel2.Name = "panel2"
        Me.panel2.Size = New System.Drawing.Size(372, 81)
        Me.panel2.TabIndex = 3
        '
        'WaitingGif
        '
        Me.WaitingGif.BackColor = System.Drawing.Color.White
        Me.WaitingGif.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WaitingGif.Image = CType(resources.GetObject("WaitingGif.Image"), System.Drawing.Image)
        Me.WaitingGif.Location = New System.Drawing.Point(0, 0)
        Me.WaitingGif.Name = "WaitingGif"
        Me.WaitingGif.Size = New System.Drawing.Size(372, 81)
        Me.WaitingGif.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.WaitingGif.TabIndex = 0
        Me.WaitingGif.TabStop = False
        '
        'frmWait
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(372, 158)
        Me.Controls.Add(Me.panel2)
        Me.Controls.Add(Me.MessageLbl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmWait"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.panel2.ResumeLayout(False)
        CType(Me.WaitingGif, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents MessageLbl As System.Windows.Forms.Label
    Private WithEvents panel2 As System.Windows.Forms.Panel
    Private WithEvents WaitingGif As System.Windows.Forms.PictureBox
End Class
