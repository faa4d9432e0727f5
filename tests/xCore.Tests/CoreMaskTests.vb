Imports System.Xml.Linq
Imports Xunit

' Masking (xMask): card numbers, tracks, DUKPT, TLV, request dictionaries and XML.
Public Class CoreMaskTests

    Private Const Track2 As String = ";4111111111111111=25121011234567890?"

    <Fact>
    Public Sub Cards_ShowBinAndLastFour()
        Assert.Equal({"411111xxxxxx1111", "123456xx", "123"}, {MaskCreditCard("4111111111111111"), MaskCreditCard("12345678"), MaskCreditCard("123")})
        Assert.Equal("xx-xx-5678", MaskNumeric("12-34-5678", True))
        Assert.Equal("abx-123", MaskString("abc-123", 2, 3))
        Assert.Equal({"xxxxxxxxxxxx1111", "411111xxxxxx1111"}, {MaskedCCorAccountNumber("4111111111111111", False), MaskedCCorAccountNumber("4111111111111111", False, True)})
    End Sub

    <Theory>
    <InlineData(Track2, ";411111xxxxxx1111=2512101xxxxxxxxxx?")>
    <InlineData("%B4111111111111111^DOE/JOHN^2512101000000123?", "%B411111xxxxxx1111^DOE/JOHN^2512101xxxxxxxxx?")>
    <InlineData("ref 4111111111111111", "ref 411111xxxxxx1111")>
    Public Sub Tracks_KeepExpiryAndServiceCode(Track As String, Masked As String)
        Assert.Equal(Masked, MaskTrackData(Track, True))
    End Sub

    <Fact>
    Public Sub Dukpt_MasksThePinBlockAndKeepsTheKsn()
        Assert.Equal("xxxxxxxxxxABCDEF" & "FFFF9876543210E00001", MaskDUPKT("1234567890ABCDEF" & "FFFF9876543210E00001"))
        Assert.Equal("12 34", MaskDUPKT("12 34"))
    End Sub

    <Fact>
    Public Sub MaskData_MasksEachKnownKeyItsOwnWay()
        Dim D As New solvodexDictionary("xKey=abcdef1234&xCardNum=4111111111111111&xCVV=123&ksn=FFFF0001&xCheckImageFront=AAAA&xError=card 4111111111111111")
        D.Add("xMagstripe", Track2)
        D.Add("xEMVData", "5A0841111111111111119F270180")
        Assert.Equal({"abcdefxxxx", "411111xxxxxx1111", "xxx", "FFFF0001", "Length=4", "card 4111111111111111", ";411111xxxxxx1111=2512101xxxxxxxxxx?", "5A08411111xxxxxx11119F270180"}, MaskData(New solvodexDictionary().Add(D)).Values)
        Assert.Equal("card 411111xxxxxx1111", MaskData(New solvodexDictionary().Add(D), False, True)("xError"))
        Assert.Equal("abcdef1234|4111111111111111", String.Join("|", MaskData(New solvodexDictionary().Add(D), True).Values.Take(2)))
    End Sub

    <Fact>
    Public Sub Xml_MasksTheNamedElements()
        Dim Xml = "<r><cc>4111111111111111</cc><trk>B4111111111111111^A/B^2512101000?</trk><e/><pin>1234</pin><n>12</n></r>"
        Dim Masked = XElement.Parse(MaskXML(New Dictionary(Of String, MaskType) From {{"cc", MaskType.CreditCard}, {"trk", MaskType.TrackData}, {"pin", MaskType.Numeric}}, Xml))
        Assert.Equal({"411111xxxxxx1111", "B411111xxxxxx1111^A/B^2512101xxx?", "", "xxxx", "12"}, Masked.Elements.Select(Function(e) e.Value))
        Assert.Equal("##", XElement.Parse(MaskXML({"n"}, Xml)).Element("n").Value)
    End Sub

End Class
