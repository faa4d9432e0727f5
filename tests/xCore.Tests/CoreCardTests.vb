Imports Xunit
Imports xCore.solvodexParse
Imports V = xCore.solvodexValidate

' Card and check validation (solvodexValidate) and parsing: EMV TLV, EBT bins, contactless support by cryptogram.
Public Class CoreCardTests

    <Theory>
    <InlineData("4111111111111111", "sale", "")>
    <InlineData("4111111111111112", "sale", "Invalid Card")>
    <InlineData("411111111117", "sale", "Invalid Card Length (12)")>
    <InlineData("4111******1111", "sale", "")>
    <InlineData("5076950000000001", "ebt:sale", "")>
    <InlineData("4111111111111111", "ebtfs", "Invalid EBT Card (411111)")>
    <InlineData("507695000000001", "ebtw", "Invalid eWIC Card Length (15)")>
    Public Sub CreditCard_LuhnLengthAndEbtBins(Card As String, Command As String, Result As String)
        Assert.Equal(Result, V.CreditCard.CreditCard(Card, Command))
    End Sub

    <Fact>
    Public Sub Expiration_FormatsMMYY_AndRefusesExpiredOrInvalid()
        Assert.Equal({"1299", "0199", "0120"}, {V.CreditCard.Exp("12/99"), V.CreditCard.Exp("199"), V.CreditCard.Exp("0120", False)})
        Assert.Equal("Expired Card", Assert.Throws(Of Exception)(Function() V.CreditCard.Exp("0120")).Message)
        Assert.Equal("Invalid Expiration Length (2)", Assert.Throws(Of Exception)(Function() V.CreditCard.Exp("12")).Message)
        Assert.True(V.CreditCard.Exp_Expired("0120"))
        Assert.False(V.CreditCard.Exp_Valid("1399"))
        Assert.Equal({"Expired Card", "", "Invalid Expiration Date"}, {"0120", "1229", "1329"}.Select(Function(e) V.CreditCard.Exp_EBT(e)))
        Assert.Throws(Of Exception)(Function() V.CreditCard.Exp_EBT_Basic("12/9"))
    End Sub

    <Fact>
    Public Sub Cvv_DukptAndToken()
        Assert.Equal({"", "Invalid CVV Length (3)", "", ""}, {V.CreditCard.CVV("123", "4111111111111111"), V.CreditCard.CVV("123", "371449635398431"), V.CreditCard.CVV("1234", "371449635398431"), V.CreditCard.CVV("NA", "")})
        Assert.Equal({True, False}, {V.CreditCard.DUKPT(New String("A"c, 32), True), V.CreditCard.DUKPT(New String("A"c, 33), True)})
        Assert.Equal("Invalid Token Length", V.CreditCard.Token(New String("t"c, 51)))
    End Sub

    <Fact>
    Public Sub Checks_RoutingChecksumAccountAndNumber()
        Assert.Equal({"", "Invalid", "Invalid Length (8)", "Invalid Value"}, {"021000021", "021000022", "02100002", "02100002a"}.Select(Function(r) V.Check.Routing(r)))
        Assert.Equal({"", "Invalid Account Number (CC)", "Invalid Length (3)"}, {"123456789", "4111111111111111", "123"}.Select(Function(a) V.Check.Account(a)))
        Assert.Equal({"", "", "Invalid Value"}, {"", "1001", "0"}.Select(Function(n) V.Check.CheckNum(n)))
        Assert.Equal("Invalid MICR", V.Check.Micr("t0210?"))
    End Sub

    <Fact>
    Public Sub Contactless_SupportedByCryptogram()
        Assert.StartsWith("Card not supported on contactless", V.Misc.ContactlessCardSupported("00"))
        Assert.Equal("", V.Misc.ContactlessCardSupported("80"))
    End Sub

    <Fact>
    Public Sub Tlv_ParsesTagsLengthsRepeatsAndNesting()
        Assert.Equal("xTag5A=4111111111111111&xTag9F27=80&xTagDF8101=414243&xTag9F27_1=40&EndByte=00", EMV.ParseTags("5A084111111111111111 9F270180 DF81018103414243 9F270140 00".HexToBytes, 0).ToString)
        Assert.Equal("Invalid chip read; try again.", Assert.Throws(Of Exception)(Function() EMV.ParseTags("5A08411111".HexToBytes, 0)).Message)
        Assert.Equal("5A=4111111111111111&9F27=80&xTag9F02=000000001000", EMV.FlattenNestedTags(New solvodexDictionary("xTagE1=5A0841111111111111119F270180&xTag9F02=000000001000")).ToString)
    End Sub

    <Fact>
    Public Sub EbtBins_KnowTheirCardLength()
        Assert.Equal({True, False}, {IsEbtBin("507695"), IsEbtBin("411111")})
        Assert.Equal(18, GetEbtLength("600890"))
        Assert.Equal("Invalid Bin (L)", Assert.Throws(Of Exception)(Function() GetEbtLength("411111")).Message)
    End Sub

End Class
