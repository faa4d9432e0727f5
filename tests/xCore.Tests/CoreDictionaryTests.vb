Imports System.Collections.Specialized
Imports System.Xml.Linq
Imports Xunit

' Dictionaries: solvodexDictionary (query string, NameValueCollection, DataRow/DataView, reflection, ToXML, ToDataTable, ToClass); solvodexDictionaryLines.
Public Class CoreDictionaryTests

    Public Enum Kinds
        None
        Card
        Cash
    End Enum

    Public Class Sale
        Public Name As String
        Public Qty As Integer
        Public Paid As Boolean
        Public Amount As Decimal
        <xEnumAsString> Public Kind As Kinds
        Public Plain As Kinds
        <xNonSerialized> Public Secret As String = "s"
    End Class

    Public Class CardInfo
        Implements IymwDictionary
        Public Property AdditionalParameters As New solvodexDictionary Implements IymwDictionary_Core.AdditionalParameters
        Public Property ListType As solvodexDictionary.EnumListTypes = solvodexDictionary.EnumListTypes.Properties Implements IymwDictionary.ListType
        Public Property Number As String
        Public Property Month As Integer
    End Class

    <Fact>
    Public Sub QueryStringAndNameValueCollection_BothWays()
        Dim D As New solvodexDictionary("a=1&b=x+y%26z&flag&zero=0")
        Assert.Equal({"1", "x y&z", ""}, {D("A"), D("b"), D("flag")})
        Assert.Equal("a=1&b=x+y%26z&flag=&zero=0", D.ToString)
        Assert.Equal("a=1&b=x+y%26z", New solvodexDictionary(D.ToBytes).ToString(True))
        Assert.Equal("1", D.TryGetValue("missing", "a"))
        D.AddOrUpdate("a", "2", True)
        D.AddOrUpdate("flag", "3", True)
        Assert.Equal("a=1&b=x+y%26z&flag=3&zero=0", D.ToString)
        Dim NVC = D.ToNameValueCollection
        Assert.Equal("x y&z", NVC("B"))
        Assert.Equal("a=1&b=x+y%26z&flag=3&zero=0", NVC.ToDictionary(False, True).ToString)
        Assert.Null(New NameValueCollection().ToDictionary)
        Assert.Equal("b=1", New NameValueCollection From {{Nothing, "flag"}, {"B", "1"}}.ToDictionary(True, True).ToString)
    End Sub

    <Fact>
    Public Sub Add_IgnoresTheSamePair_RefusesAnotherValueAndRepeatedKeys()
        Dim D As New solvodexDictionary("a", "1")
        D.Add("A", "1")
        Assert.Single(D)
        Assert.Contains("(Key: a)", Assert.Throws(Of xDuplicateKeyException)(Sub() D.Add("a", "2")).Message)
        Assert.Equal("Duplicate Keys Found: [a]", Assert.ThrowsAny(Of Exception)(Function() New solvodexDictionary("a=1&a=2")).Message)
    End Sub

    <Fact>
    Public Sub DataRowsAndViews_BecomePairs_AndPairsBecomeTables()
        Dim T As New DataTable
        T.Columns.Add("K")
        T.Columns.Add("V")
        T.Columns.Add("Note")
        T.Rows.Add("a", "1", DBNull.Value)
        T.Rows.Add("b", "2", "n")
        Assert.Equal("K=a&V=1&Note=", New solvodexDictionary(T.Rows(0)).ToString)
        Dim D As New solvodexDictionary(T, "K", "V")
        Assert.Equal("a=1&b=2", New solvodexDictionary(D.ToDataView("Key", "Value"), "Key", "Value").ToString)
        Assert.Equal({"1", "2"}, D.ToDataTable_SingleRow.Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub Fields_BothWays_WithConversionsEnumsAndUnknownKeys()
        Dim S As New Sale With {.Name = "Pen", .Qty = 3, .Paid = True, .Amount = 2.5D, .Kind = Kinds.Cash, .Plain = Kinds.Card}
        Assert.Equal("Name=Pen&Qty=3&Paid=True&Amount=2.5&Kind=Cash", New solvodexDictionary(S, solvodexDictionary.EnumListTypes.Fields).ToString)

        Dim NotFound As New solvodexDictionary
        S = New solvodexDictionary("name=Ink&qty=4&paid=0&amount=1,234.50&kind=card&plain=2&extra=x").ToClass(Of Sale)(NotFound, solvodexDictionary.EnumListTypes.Fields)
        Assert.Equal("Ink 4 False 1234.50 Card Cash", String.Join(" ", S.Name, S.Qty, S.Paid, S.Amount, S.Kind, S.Plain))
        Assert.Equal("extra=x", NotFound.ToString)
    End Sub

    <Fact>
    Public Sub IymwDictionary_PropertiesBothWays()
        Dim C = New solvodexDictionary("number=4111&month=7&note=hi").ToClass(Of CardInfo)()
        Assert.Equal("4111 7 note=hi", String.Join(" ", C.Number, C.Month, C.AdditionalParameters))
        Assert.Equal("note=hi&Number=4111&Month=7", C.ToDictionary.ToString)
        Assert.StartsWith("Unknown Property: Link", Assert.ThrowsAny(Of Exception)(Function() New solvodexDictionary(New With {.Link = New Uri("http://x/")}, solvodexDictionary.EnumListTypes.Properties)).Message)
    End Sub

    <Fact>
    Public Sub ToXML_OneOrTwoLevels()
        Dim D As New solvodexDictionary("a=1&b=x")
        Assert.Equal("<root><a>1</a><b>x</b></root>", D.ToXML("root").ToString(SaveOptions.DisableFormatting))
        Assert.Equal("<p><c id=""7""><a>1</a><b>x</b></c></p>", D.ToXML_TwoNodes("p", "c", "id", "7").ToString(SaveOptions.DisableFormatting))
    End Sub

    <Fact>
    Public Sub Lines_LabelCenterWrapAndTranslate()
        Dim L As New solvodexDictionaryLines
        L.AddLine("12.50", "Total: ")
        L.AddLine("")
        L.AddLine("THANK YOU", , True)
        L.AddLine(New String("x"c, 45))
        Assert.Equal("Total: 12.50|" & Space(15) & "THANK YOU|" & New String("x"c, 40) & "|xxxxx", L.ToString.Replace(vbCrLf, "|"))

        L = New solvodexDictionaryLines
        L.Localization(xGateway.Receipt.EnumLanguage.Spanish, Function(Text, Language) If(Text = "Total: ", Language.ToString & ": ", Text))
        L.AddLine("1", "Total: ")
        Assert.Equal("Spanish: 1", L("0"))
    End Sub

End Class
