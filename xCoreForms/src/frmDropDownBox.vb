''' <summary>
''' Prompt with a drop-down list of values (and an optional check box); the chosen value is in ReturnValue ("" when cancelled).
''' </summary>
Public Class frmDropDownBox
    Inherits Form

    Public ReturnValue As String = ""

    Private PromptLbl As New Label
    Private ValuesCmb As New ComboBox
    Private OptionChk As New CheckBox
    Private WithEvents SelectBtn As New Button
    Private CancelBtn As New Button

    Public Sub New(TopMost As Boolean, ShowMaximizeBox As Boolean, ShowInTaskbar As Boolean)
        Me.TopMost = TopMost
        Me.MaximizeBox = ShowMaximizeBox
        Me.ShowInTaskbar = ShowInTaskbar
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen

        ValuesCmb.DropDownStyle = ComboBoxStyle.DropDownList
        ValuesCmb.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        PromptLbl.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        OptionChk.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        SelectBtn.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        CancelBtn.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        CancelBtn.Text = "Cancel"
        CancelBtn.DialogResult = DialogResult.Cancel
        AcceptButton = SelectBtn
        CancelButton = CancelBtn
        Controls.AddRange(New Control() {PromptLbl, ValuesCmb, OptionChk, SelectBtn, CancelBtn})
    End Sub

    Public Overloads Function ShowDialog(Prompt As String, ComboBoxValues As String(), ShowCheckBox As Boolean, SelectText As String, CheckBoxText As String, Title As String, DefaultSelectedValue As String, FormHeight As Int32, LabelHeight As Int32, FormWidth As Int32) As DialogResult
        Text = Nz(Title, ApplicationTitle)
        Size = New Size(FormWidth, FormHeight)

        PromptLbl.Text = Prompt
        PromptLbl.SetBounds(12, 9, ClientSize.Width - 24, LabelHeight)
        ValuesCmb.SetBounds(12, PromptLbl.Bottom + 6, ClientSize.Width - 24, 21)
        ValuesCmb.Items.AddRange(ComboBoxValues)
        ValuesCmb.SelectedIndex = Array.IndexOf(ComboBoxValues, DefaultSelectedValue)

        OptionChk.SetBounds(12, ValuesCmb.Bottom + 6, ClientSize.Width - 24, 20)
        OptionChk.Text = CheckBoxText
        OptionChk.Visible = ShowCheckBox
        CancelBtn.SetBounds(ClientSize.Width - 87, ClientSize.Height - 35, 75, 25)
        SelectBtn.SetBounds(CancelBtn.Left - 81, CancelBtn.Top, 75, 25)
        SelectBtn.Text = SelectText

        Return MyBase.ShowDialog()
    End Function

    Private Sub SelectBtn_Click(sender As Object, e As EventArgs) Handles SelectBtn.Click
        ReturnValue = Nz(ValuesCmb.SelectedItem, "")
        DialogResult = DialogResult.OK
    End Sub

End Class
