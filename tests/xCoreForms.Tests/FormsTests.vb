Imports Xunit

' Wait form, prompts (drop-down box, input boxes); shown under Xvfb and answered by FormDriver.
Public Class FormsTests

    <Fact>
    Public Sub WaitForm_ShownAndClosesItself()
        Dim Shown As Boolean = False
        Using W As New frmWait("Closing", "Closing..." & Environment.NewLine & "Please Wait.", True, 300)
            AddHandler W.Shown, Sub() Shown = True
            Dim Watch = Stopwatch.StartNew
            W.ShowDialog()
            Assert.True(Shown)
            Assert.InRange(Watch.ElapsedMilliseconds, 250, 8000)
            Assert.Equal("Closing", W.Text)
        End Using
    End Sub

    <Fact>
    Public Sub WaitForm_MoreThanTwoLines_Refused()
        Dim Ex = Assert.Throws(Of Exception)(Function() New frmWait("T", "a" & vbCrLf & "b" & vbCrLf & "c"))
        Assert.Equal("Invalid: Message cannot contain more than 2 lines", Ex.Message)
    End Sub

    <Fact>
    Public Sub DropDownBox_DefaultShownAndChosenValueReturned()
        Dim Before As String = ""
        Using FormDriver.Answer(Sub(F)
                                    Dim Combo = FormDriver.Find(Of ComboBox)(F)
                                    Before = Combo.SelectedItem
                                    Combo.SelectedItem = "Lane 3"
                                    FormDriver.Find(Of Button)(F, "Pick").PerformClick()
                                End Sub)
            Assert.Equal("Lane 3", solvodexDropDownBoxEx("Device:", {"Lane 1", "Lane 2", "Lane 3"}, True, "Pick", "Remember", "Devices", "Lane 2"))
        End Using
        Assert.Equal("Lane 2", Before)
    End Sub

    <Fact>
    Public Sub DropDownBox_KeyValuePairs_CancelGivesEmpty()
        Using FormDriver.Answer(Sub(F)
                                    FormDriver.Find(Of ComboBox)(F).SelectedItem = "Back"
                                    FormDriver.Find(Of Button)(F, "Select").PerformClick()
                                End Sub,
                                Sub(F) FormDriver.Find(Of Button)(F, "Cancel").PerformClick())
            Assert.Equal("COM4", solvodexDropDownBoxEx_DefaultValue("Device:", "Front=COM3&Back=COM4", False))
            Assert.Equal("", solvodexDropDownBoxEx_DefaultValue("Device:", "Front=COM3&Back=COM4", False))
        End Using
    End Sub

    <Fact>
    Public Sub DropDownBox_OneValueOrNone_NoPrompt()
        Assert.Equal("COM3", solvodexDropDownBoxEx_DefaultValue("Device:", "COM3", False))
        Dim Ex = Assert.Throws(Of Exception)(Function() solvodexDropDownBoxEx_DefaultValue("Device:", "", False))
        Assert.Equal("Missing Data: Device", Ex.Message)
    End Sub

    <Fact>
    Public Sub Prompts_RefusedOnWebsite()
        IsWebsite = True
        Try
            Assert.Equal("Drop Down Box Prompt: Device:", Assert.Throws(Of Exception)(Function() solvodexDropDownBoxEx("Device:", {"A"}, False)).Message)
            Assert.Equal("Input Box Prompt: Name:", Assert.Throws(Of Exception)(Function() solvodexInputBox("Name:")).Message)
        Finally
            IsWebsite = False
        End Try
    End Sub

    <Fact>
    Public Sub InputBox_TextAndRequired()
        Using FormDriver.Answer(FormDriver.Typing("Front Desk"), FormDriver.Typing("ignored", "Cancel"))
            Assert.Equal("Front Desk", solvodexInputBox("Station:", "Setup"))
            Assert.IsType(Of Exception_Info)(Record.Exception(Function() solvodexInputBox("Station:", "Setup", "", True)))
        End Using
    End Sub

    <Fact>
    Public Sub InputBoxNumeric_ValidAndInvalid()
        Using FormDriver.Answer(FormDriver.Typing("42"), FormDriver.Typing("4x2"))
            Assert.Equal(42, solvodexInputBoxNumeric("Lane:"))
            Assert.Equal(0, solvodexInputBoxNumeric("Lane:"))
        End Using
    End Sub

    <Fact>
    Public Sub InputBoxDecimal_AsksAgainUntilInRange()
        Dim Prompts As New List(Of String)
        Using FormDriver.Answer(FormDriver.Typing("abc", Seen:=Prompts), FormDriver.Typing("5", Seen:=Prompts), FormDriver.Typing("12.50", Seen:=Prompts))
            Assert.Equal(12.5D, solvodexInputBoxDecimal("Amount:", "Tip", "", 10D, 100D))
        End Using
        Assert.Equal("Amount:", Prompts(0).Trim)
        Assert.StartsWith("Invalid Decimal", Prompts(1))
        Assert.StartsWith("Invalid Amount (Minimum: 10)", Prompts(2))
    End Sub

End Class
