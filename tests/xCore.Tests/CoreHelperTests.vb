Imports System.IO
Imports System.Threading
Imports Xunit

' Core helpers (solvodexCore): Nz*, F, dates, random, hashes, STX/ETX/LRC framing, MaskSensitiveData, InvokeTimeout, Base64ToFile, XMLToReadableString.
Public Class CoreHelperTests

    <Fact>
    Public Sub Nz_TurnsEmptyValuesIntoTheDefault()
        Assert.Equal({"d", "d", "d", "12"}, {Nz(CObj(Nothing), "d"), Nz(DBNull.Value, "d"), Nz("", "d"), Nz(12, "d")})
        Assert.Equal(7, NzInt("", 7))
        Assert.Equal(1234.5D, NzDec("1,234.50"))
        Assert.Equal(1.24D, NzDec_RoundUp(1.231D, 2))
        Assert.Equal(1.23D, NzDec_RoundDown(1.239D, 2))
        Assert.Equal({True, True, False, True, False}, {NzBool("TRUE"), NzBool("yes", True), NzBool("yes"), NzBool(EnumBoolean.True), NzBool(EnumBoolean.NotSet)})
    End Sub

    <Theory>
    <InlineData("12,34", "Invalid Value")>
    <InlineData("abc", "abc is not a valid integer")>
    Public Sub NzNumbers_RefuseWhatIsNoNumber(Value As String, Message As String)
        Assert.Equal(Message, Assert.ThrowsAny(Of Exception)(Function() NzDec(Value)).Message)
    End Sub

    <Fact>
    Public Sub F_FormatsAndExpandsItsNames()
        Assert.Equal("a" & vbTab & "b" & vbCrLf, "{0}{TAB}{1}{CR}".F("a", "b"))
        Assert.Equal("{x}", F("{x}"))
    End Sub

    <Fact>
    Public Sub Dates_EmptyDatesEpochAndEastern()
        Assert.Equal({#1/2/2000#, #6/8/2021#, #1/2/1970#}, {NzDate("0000-00-00", #1/2/2000#), NzDate("2021-06-08"), EpochToDate(Epoch(#1/2/1970#))})
        Assert.Equal({#1/15/2021 7:00:00 AM#, #7/15/2021 8:00:00 AM#}, {UtcToEastern(#1/15/2021 12:00:00 PM#), UtcToEastern(#7/15/2021 12:00:00 PM#)})
        Assert.InRange(NowEastern(), Date.UtcNow.AddHours(-6), Date.UtcNow.AddHours(-3))
        Dim Culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fi-FI") ' "." between hours and minutes
        Try
            Assert.Equal("2021-06-08T10:30:00", #6/8/2021 10:30:00 AM#.ToISO8601(True, False))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
    End Sub

    <Fact>
    Public Sub RandomAndHashes()
        Assert.Matches("^[0-9]{12}$", RandomNumber(12))
        Assert.Matches("^[A-Za-z0-9]{40}$", RandomString(40, False))
        Assert.Equal("900150983CD24FB0D6963F7D28E17F72", MD5("abc"))
        Dim FileName = Path.GetTempFileName
        File.WriteAllText(FileName, "abc")
        Assert.Equal("a9993e364706816aba3e25717850c26c9cd0d89d", SHA1(FileName))
        Assert.Equal("ba7816bf8f01cfea414140de5dae2223b00361a396177a9cb410ff61f20015ad", SHA256(FileName))
        File.Delete(FileName)
    End Sub

    <Fact>
    Public Sub Framing_AddsChecksAndRemovesStxEtxLrc()
        Dim Framed = STX_ETX_LRC({&H41, &H43})
        Assert.Equal(New Byte() {2, &H41, &H43, 3, &H41 Xor &H43 Xor 3}, Framed)
        Assert.Equal(New Byte() {&H41, &H43}, RemoveSTX_ETX_LRC(Framed))
        Assert.Equal(New Byte() {2, &H41, &H17, &H41 Xor &H17}, STX_ETB_LRC({&H41}))
        Assert.False(IsSTX_ETX_LRC(STX_ETB_LRC({&H41})))
        Assert.Empty(STX_ETX_LRC({}))
        Framed(4) = 9
        Assert.Equal("Invalid Data Framing", Assert.Throws(Of Exception)(Function() RemoveSTX_ETX_LRC(Framed)).Message)
    End Sub

    <Theory>
    <InlineData(False, "pan 4111111111111111 cvv=123", "pan 411111xxxxxx1111 cvv=xxx")>
    <InlineData(False, "ref 4111111111111112 cvv=", "ref 4111111111111112 cvv=")>
    <InlineData(True, "pan 4111 1111 1111 1111 cvv=123", "pan 411111xxxxxx1111 cvv=123")>
    <InlineData(False, "pan 4111111111111111 ref 1234567890123456", "pan 411111xxxxxx1111 ref xxxxxxxxxxxxxxxx")>
    Public Sub MaskSensitiveData_MasksCardsThatPassLuhnAndCvvs(BasicOnly As Boolean, Text As String, Masked As String)
        Assert.Equal(Masked, MaskSensitiveData(Text, BasicOnly))
    End Sub

    <Fact>
    Public Sub InvokeTimeout_ReturnsInTime_OrCancelsAndThrows()
        Dim Sum As Integer
        InvokeTimeout(Sub(a As Integer, b As Integer, t As CancellationToken) Sum = a + b, 2, 3, 5000)
        Assert.Equal(5, Sum)

        Dim Cancelled As New ManualResetEventSlim
        Assert.Equal("Operation timed out (I200)", Assert.Throws(Of Exception_Info)(Sub() InvokeTimeout(Sub(t As CancellationToken)
            If t.WaitHandle.WaitOne(10000) Then Cancelled.Set()
        End Sub, 200)).Message)
        Assert.True(Cancelled.Wait(5000))
    End Sub

    <Fact>
    Public Sub Base64ToFile_WritesTheBytes_AndKeepsAFileWhenAsked()
        Dim FileName = Path.GetTempFileName
        Base64ToFile("aGVsbG8=", FileName)
        Assert.ThrowsAny(Of IOException)(Sub() Base64ToFile("eA==", FileName, False))
        Assert.Equal("hello", File.ReadAllText(FileName))
        File.Delete(FileName)
    End Sub

    <Fact>
    Public Sub XMLToReadableString_IndentsAndRefusesADtdUnlessAsked()
        Assert.Equal({"<a>", "  <b>x</b>", "  <!--c-->", "</a>"}, XMLToReadableString("<a><b>x</b><!--c--></a>").Split(ChrW(10)).Select(Function(l) l.TrimEnd(ChrW(13))).Skip(1))
        Dim WithDtd = "<!DOCTYPE a [<!ENTITY e ""y"">]><a>&e;</a>"
        Assert.ThrowsAny(Of Xml.XmlException)(Function() XMLToReadableString(WithDtd))
        Assert.Equal(WithDtd, TryXMLToReadableString(WithDtd))
        Assert.Contains("<a>y</a>", XMLToReadableString(WithDtd, True))
    End Sub

End Class
