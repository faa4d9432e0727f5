Public Module modFormInputBox

    ''' <summary>
    ''' Input box form: returns the text entered, or "" when cancelled.
    ''' NumericInput takes digits, sign and decimal separator only (right aligned); PasswordInput hides the text.
    ''' </summary>
    Public Function solvodexFormInputBox(Prompt As String, Title As String, DefaultResponse As String, FormWidth As Int32, NumericInput As Boolean, PasswordInput As Boolean) As String
        Using InputForm As New Form, PromptLbl As New Label, InputTxt As New TextBox, OkBtn As New Button, CancelBtn As New Button
            InputForm.Text = Nz(Title, ApplicationTitle)
            InputForm.FormBorderStyle = FormBorderStyle.FixedDialog
            InputForm.MaximizeBox = False
            InputForm.MinimizeBox = False
            InputForm.StartPosition = FormStartPosition.CenterScreen
            InputForm.ClientSize = New Size(FormWidth, 100)

            PromptLbl.AutoSize = True
            PromptLbl.MaximumSize = New Size(FormWidth - 24, 0)
            PromptLbl.Location = New Point(12, 9)
            PromptLbl.Text = Prompt
            InputForm.Controls.Add(PromptLbl)

            InputTxt.SetBounds(12, PromptLbl.Bottom + 8, FormWidth - 24, 23)
            InputTxt.Text = DefaultResponse
            InputTxt.UseSystemPasswordChar = PasswordInput
            If NumericInput Then
                InputTxt.TextAlign = HorizontalAlignment.Right
                AddHandler InputTxt.KeyPress, Sub(s, e) e.Handled = Not (Char.IsControl(e.KeyChar) OrElse Char.IsDigit(e.KeyChar) OrElse "-+.,".Contains(e.KeyChar))
            End If

            OkBtn.Text = "OK"
            OkBtn.DialogResult = DialogResult.OK
            OkBtn.SetBounds(FormWidth - 168, InputTxt.Bottom + 12, 75, 25)
            CancelBtn.Text = "Cancel"
            CancelBtn.DialogResult = DialogResult.Cancel
            CancelBtn.SetBounds(FormWidth - 87, OkBtn.Top, 75, 25)
            InputForm.Controls.AddRange(New Control() {InputTxt, OkBtn, CancelBtn})
            InputForm.AcceptButton = OkBtn
            InputForm.CancelButton = CancelBtn
            InputForm.ClientSize = New Size(FormWidth, OkBtn.Bottom + 12)

            If InputForm.ShowDialog() <> DialogResult.OK Then Return ""
            Return InputTxt.Text
        End Using
    End Function

End Module
