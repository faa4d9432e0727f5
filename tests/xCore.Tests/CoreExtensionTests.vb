Imports System.ComponentModel
Imports Xunit

' Extensions: hex/Base64/gzip/bits, strings, JSON/XML, DataTable CSV/text, enum parsing, SecureString, ExecuteWithRetry
' (ExecuteWithRetryAndBackup's e-mail is in EmailTests).
Public Class CoreExtensionTests

    <xEnumValueIfNotFound(Value:=Colour.Unknown)>
    Public Enum Colour
        Unknown
        Red
    End Enum

    Public Enum Grade
        A
        <Description("Bee")> B
    End Enum

    Public Class Item
        Public Name As String
        Public Qty As Integer
    End Class

    <Fact>
    Public Sub Hex_Base64_Gzip()
        Assert.Equal(New Byte() {10, 27}, "0a 1B".HexToBytes)
        Assert.Equal("0A-1B", New Byte() {10, 27}.ToHex)
        Assert.Equal("<41-42 00-00>", "AB".ToHexNullPadRight(4))
        Assert.Throws(Of Exception)(Function() "ABCDE".ToHexNullPadRight(4))
        Assert.Throws(Of ArgumentException)(Function() "ABC".HexToBytes)
        Dim R As Byte() = Nothing
        Assert.Equal({False, True, False}, {"zz".TryHexToBytes(R), IsHex("0a1b"), IsHex("0a1")})

        Assert.Equal("hello", "hello".ToBase64String.TrimEnd("="c).PadBase64.Base64ToString)
        Assert.False("***".TryBase64ToBytes(R))
        Assert.True("aGVsbG8%3D".TryBase64UrlDecode(R))
        Assert.Equal("hello", R.GetString)

        Dim Data = Enumerable.Repeat(CByte(65), 1000).ToArray
        Dim Zipped = Data.Compress
        Assert.Equal(New Byte() {&H1F, &H8B}, Zipped.Take(2))
        Assert.Equal(Data, Zipped.Decompress)
        Assert.ThrowsAny(Of Exception)(Function() Data.Decompress)
    End Sub

    <Fact>
    Public Sub Bits_CountFromTheLeftUnlessLittleEndian()
        Dim B As Byte = 0
        B.TurnBitOn(1)
        B.TurnBitOn(1, True)
        Assert.Equal(&H81, B)
        B.TurnBitOff(1)
        Assert.True(B.HasBitSet(8) AndAlso B.HasBitSet(1, True))
        B.AddBits(&H30)
        B.RemoveBits(&H10)
        Assert.Equal(&H21, B)
        Assert.True(B.ContainsBits(&H21))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() B.HasBitSet(9))
    End Sub

    <Fact>
    Public Sub Strings_CutCleanCompare()
        Assert.Equal({"bcd", "ef", "abcdef", "b", "", "1.5", "a_b_c.txt", "a-a.a", "abc", "a,b"}, {"abcdef".xMid(2, 3), "abcdef".xRight(2), "abcdef".xRight(10), "a[b]c".BetweenString("[", "]"), "a[b".BetweenString("[", "]"),
            "1.5a".RemoveNonNumerics(True), "a/b:c.txt".ConformFileName("_"), "a.a.a".xReplaceFirst(".", "-"), "abc".xReplaceFirst(".", "-"), "a, b,a".RemoveDuplicates(",")})
        Assert.True("Visa".In("AMEX", "visa"))
        Assert.True({"a", "b", "c"}.ToList.ContainsAll("a"))
        Assert.False({"a", "b", "c"}.ToList.ContainsAll("a", "d"))
        Assert.Equal({True, True, True, False}, {"", "0", "false", "x"}.Select(Function(s) s.IsEmptyZeroFalse))
        Assert.Equal("f7bc83f430538424b13298e6aa6fb143ef4d59a14946175997479dbc2d1a3cd8", "The quick brown fox jumps over the lazy dog".ToHash_SHA256("key".GetBytes))
    End Sub

    <Fact>
    Public Sub Json_WriteReadFlattenAndTabulate()
        Assert.Equal("{""A"":1}", solvodexExtensions.ToJSON(CObj(New With {.A = 1, .B = CStr(Nothing), .C = 0})))
        Assert.Equal("{""Name"":""a""}", New Item With {.Name = "a"}.ToJSON(Newtonsoft.Json.NullValueHandling.Ignore, Newtonsoft.Json.DefaultValueHandling.Ignore, True))
        Assert.Equal(2, DeserializeJSON(Of Dictionary(Of String, Integer))("{""a"":2}")("a"))
        Assert.Equal("a_b=1&a_c=2&d=x", DeserializeJsonToDictionary("{""a"":{""b"":""1"",""c"":2},""d"":"" x ""}").ToString)
        Assert.Equal("[1,2]", "{""a"":{""b"":[1,2]}}".DeserializeAndFlatten()("b"))
        Dim T = "{""id"":1,""amt"":""2.5""}{""id"":2,""amt"":""3""}".JsonToDataTable(Nothing, {"amt"})
        Assert.Equal(5.5D, T.AsEnumerable.Sum(Function(r) r.Field(Of Decimal)("amt")))
        Assert.Equal(GetType(Integer), {New With {.Qty = New Integer?(1)}}.ToList.JsonToDataTable.Columns("Qty").DataType)
    End Sub

    <Fact>
    Public Sub Xml_SerializeEscapeAndReadIntoPairs()
        Dim X = New Item With {.Name = "a&b", .Qty = 2}.ToXML(True, True)
        Assert.Equal("<Item><Name>a&amp;b</Name><Qty>2</Qty></Item>", X)
        Assert.Equal("a&b", DeserializeXML(Of Item)(X).Name)
        Assert.Equal("&lt;a &amp; &apos;b&apos;&gt;", "<a & 'b'>".XmlEscape)
        Assert.Equal("<a & 'b'> &lt;", "&lt;a &amp; &apos;b&apos;&gt; &amp;lt;".XmlEscapeDecode)
        Assert.Equal("a=1&b=2", "<r><a>1</a><b>2</b></r>".XMLToDictionary.ToString)
        Assert.Equal("<a>1 &lt; 2 &amp; 3</a>", DictionaryToXML(New solvodexDictionary("a", "1 < 2 & 3")))
        Assert.Equal("a=1&a_1=2", "<r><a>1</a><g><a>2</a></g></r>".XMLToDictionary_AllDescendants(False).ToString)
    End Sub

    <Fact>
    Public Sub DataTable_ToCsvAndTextTable()
        Dim T As New DataTable
        T.Columns.Add("Name")
        T.Columns.Add("Amount", GetType(Decimal))
        T.Rows.Add("Pen ""blue""", 1234.5D)
        T.Rows.Add("Ink", 2D)
        T.Rows.Add("Cap", 0D)
        Dim Lines = Function(s As String) s.Replace(vbCr, "").TrimEnd(ChrW(10)).Split(ChrW(10))
        Assert.Equal({"Name,Amount", """Pen """"blue"""""",""1234.5""", """Ink"",""2""", """Cap"",""0"""}, Lines(T.ToCSV))
        Assert.Equal({"+----------+-------+", "|Name      |Amount |", "+----------+-------+", "|Pen ""blue""|1,234.5|", "|Ink       |      2|", "|Cap       |      0|", "+----------+-------+"}, Lines(T.ToTextTable(True)))
    End Sub

    <Fact>
    Public Sub Enums_ParseByNameWithTheirFallback()
        Assert.Equal(Colour.Red, xEnumParse(Of Colour)("RED"))
        Assert.Equal(Colour.Unknown, xEnumParse(Of Colour)("teal"))
        Assert.Throws(Of ArgumentException)(Function() xEnumParse(Of Grade)("z"))
        Assert.Equal(Grade.B, GetType(Grade).xEnumParse("b"))
        Assert.Equal({"Bee", "A"}, {Grade.B.Description, Grade.A.Description})
    End Sub

    <Fact>
    Public Sub SecureString_IsReadOnlyAndTrimmed()
        Dim S = " pw1 ".ToSecureString
        Assert.True(S.IsReadOnly)
        Assert.Equal("pw1", S.ToUnsecureString)
        Assert.Equal("", ToUnsecureString(Nothing))
    End Sub

    <Fact>
    Public Sub ExecuteWithRetry_TriesUntilItWorksOrTheAttemptsRunOut()
        Dim Tries = 0
        Dim FailTwice = Sub()
            Tries += 1
            If Tries Mod 3 <> 0 Then Throw New Exception("again")
        End Sub
        ExecuteWithRetry(3, 0, FailTwice)
        Assert.Equal(3, Tries)
        Assert.Equal(3, ExecuteWithRetry_ReturnAttempts(FailTwice, 3, 0))
        Assert.Equal("again", Assert.Throws(Of Exception)(Sub() ExecuteWithRetry(2, 0, FailTwice)).Message)
        Assert.Equal(8, Tries)

        Assert.Throws(Of Exception)(Function() ExecuteWithRetry(Of Integer)(Function()
            Tries += 1
            Throw New Exception("stop")
        End Function, Function(ex) ex.Message <> "stop", 5, 0))
        Assert.Equal(9, Tries)
    End Sub

End Class
