Imports System.IO
Imports System.Web
Imports Xunit

' GenericHttpRequest, unique IDs (service: stubs/webhost POST uniqueid), local credential,
' Data/image/HTML helpers, SaveSignature.
Public Class HelperTests

    Private Const UniqueIdUrl As String = "https://api.belvilix.com/uniqueid"

    Private Shared Function TempFolder() As String
        Dim Dir = Path.Combine(Path.GetTempPath, "xcf_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Dir)
        Return Dir
    End Function

    <Fact>
    Public Sub GenericHttpRequest_FromUrlAndFromHttpRequest()
        Dim G As New GenericHttpRequest("https://x1.belvilix.com:8443/gate/sale?xAmount=1.00", "xAmount=1.00")
        Assert.Equal({"/gate/sale", "GET", "GET", "xAmount=1.00"}, {G.Path, G.HttpMethod, G.RequestType, G.QueryString})
        Assert.Equal(8443, G.UrlPort_Forwarded)

        Dim R = New HttpRequest("", "http://localhost:8080/report/list?xKey=k1&xCommand=report:all", "xKey=k1&xCommand=report:all").ToGeneric
        Assert.Equal({"/report/list", "xKey=k1&xCommand=report:all"}, {R.Path, R.QueryString})
        Assert.Equal(8080, R.UrlPort_Forwarded)
        R.InputStream = New MemoryStream(Text.Encoding.UTF8.GetBytes("  xAmount=2  "))
        Assert.Equal("xAmount=2", R.GetInputStream)
    End Sub

    <Fact>
    Public Sub DailyUniqueID_Local()
        Dim Tenths = CInt(Date.Now.TimeOfDay.TotalSeconds * 10)
        Dim ID = GetDailyUniqueID()
        Assert.Equal(7, ID.Length)
        Assert.InRange(CInt(ID.Substring(0, 6)), Tenths - 20, Tenths + 20)
        Assert.Equal(xRight(Threading.Thread.CurrentThread.ManagedThreadId.ToString, 1), ID.Substring(6))
    End Sub

    <Fact>
    Public Sub UniqueID_FromService()
        Dim Service = "xcf" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Assert.Equal("00000001", GetDailyUniqueID(Service, 8, UniqueIdUrl))
        Assert.Equal("00000002", GetDailyUniqueID(Service, 8, UniqueIdUrl))
        ' Another counter name: the daily one is "<service>_<yyyyMMdd>".
        Assert.Equal("0001", GetServiceUniqueID(Service, 4, UniqueIdUrl))
    End Sub

    <Fact>
    Public Sub UniqueID_NotANumber()
        ' The versions API answers a comma list, not a number.
        Dim Ex = Assert.Throws(Of Exception)(Function() GetServiceUniqueID("svc", 6, xGateway.Url(xGateway.eHost.API, "versions/paymentform")))
        Assert.Equal("Unable to obtain ID (1)", Ex.Message)
    End Sub

    <Fact>
    Public Sub LocalCredential_StoredEncryptedAndReadBack()
        Dim Root = TempFolder()
        Dim Handoff = Path.Combine(Path.GetTempPath, "temp.log")
        File.WriteAllText(Handoff, "s3cret-pass")
        Assert.Equal("s3cret-pass", GetLocalCredential("Password:", Root, "cred.dat", "salt.dat", "pw"))
        Assert.False(File.Exists(Handoff))
        Assert.DoesNotContain("s3cret", File.ReadAllText(Path.Combine(Root, "cred.dat")))
        Assert.Equal(20, File.ReadAllText(Path.Combine(Root, "salt.dat")).Length)
        Assert.Equal("s3cret-pass", GetLocalCredential("Password:", Root, "cred.dat", "salt.dat", "pw"))
        ' Another salt gives another key: the stored data no longer opens.
        File.WriteAllText(Path.Combine(Root, "salt.dat"), "another-salt")
        Assert.ThrowsAny(Of Exception)(Function() GetLocalCredential("Password:", Root, "cred.dat", "salt.dat", "pw"))
        Directory.Delete(Root, True)
    End Sub

    <Fact>
    Public Sub LocalCredential_NothingToStore()
        Dim Root = TempFolder()
        File.Delete(Path.Combine(Path.GetTempPath, "temp.log"))
        Assert.Equal("Local Credential Required", Assert.Throws(Of Exception)(Function() GetLocalCredential("Password:", Root, "cred.dat", "salt.dat", "pw")).Message)
        Directory.Delete(Root, True)
    End Sub

    <Fact>
    Public Sub CSVToDataTable_QuotedFieldsAndExtraFields()
        Dim FilePath = Path.Combine(TempFolder(), "data.csv")
        File.WriteAllText(FilePath, "Report 1" & vbCrLf & "Name,Note" & vbCrLf & "O'Neil,""a, b""" & vbCrLf & "Smith,one,two" & vbCrLf)
        Dim DT = CSVToDataTable(FilePath, True, True)
        Assert.Equal({"Name", "Note"}, DT.Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName))
        Assert.Equal({"ONeil", "a, b"}, DT.Rows(0).ItemArray.Cast(Of String))
        Assert.Equal({"Smith", "one, two"}, DT.Rows(1).ItemArray.Cast(Of String))
        Assert.ThrowsAny(Of Exception)(Function() CSVToDataTable(FilePath, True, False))
        Directory.Delete(Path.GetDirectoryName(FilePath), True)
    End Sub

    <Fact>
    Public Sub ImageBase64AndSignaturePoints()
        Dim Bm = PointsToBitmap("10,10^60,10^~^30,120^30,130^0,65535^5,5")
        Assert.Equal(New Size(101, 131), Bm.Size) ' at least 100 x 100
        Assert.Equal(Color.Black.ToArgb, Bm.GetPixel(35, 10).ToArgb)
        Assert.Equal(Color.White.ToArgb, Bm.GetPixel(35, 60).ToArgb)

        Dim Back = CType(solvodexCoreF.Base64ToImage(ImageToBase64(CType(Bm.Clone, Image), Imaging.ImageFormat.Png)), Bitmap)
        Assert.Equal(Bm.Size, Back.Size)
        Assert.Equal(Color.Black.ToArgb, Back.GetPixel(30, 125).ToArgb)
        Assert.ThrowsAny(Of Exception)(Function() ImageToBase64(Path.Combine(Path.GetTempPath, "none.png"), Imaging.ImageFormat.Png))
    End Sub

    <Fact>
    Public Sub TablesToHtml()
        Dim DT As New DataTable
        DT.Columns.Add("Card") : DT.Columns.Add("Amount") : DT.Columns.Add("Secret")
        DT.Rows.Add("Visa", "12.5", "x")
        Dim Html = DataTableToHTML(DT, {"Secret"}, False, {"Amount"}, TableHeaderText:="Batch")
        Assert.Contains("<th colspan=""3"">Batch</th>", Html)
        Assert.Contains("<td ><b>Amount</b></td>", Html)
        Assert.Contains(">" & FormatCurrency("12.5") & "</td>", Html)
        Assert.DoesNotContain("Secret", Html)
        Assert.Contains("background-color:Gray", GetSummaryTableHtml_GrayTheme(DT, "Totals"))
    End Sub

    <Fact>
    Public Sub SaveSignature_WritesTheJpgOnlyWhenSigned()
        Dim Folder = Path.Combine(TempFolder(), "sig")
        Dim Png = ImageToBase64(PointsToBitmap("1,1^50,50"), Imaging.ImageFormat.Png)
        SaveSignature(New xGateway.Transaction.Response(New solvodexDictionary) With {.xRefNum = "3100000103", .xSignature = Png}, Folder)
        Assert.Equal(Convert.FromBase64String(Png), File.ReadAllBytes(Path.Combine(Folder, "3100000103.jpg")))
        ' No signature: nothing written.
        SaveSignature(New xGateway.Transaction.Response(New solvodexDictionary) With {.xRefNum = "3100000104", .xSignature = ""}, Folder)
        Assert.False(File.Exists(Path.Combine(Folder, "3100000104.jpg")))
        Directory.Delete(Path.GetDirectoryName(Folder), True)
    End Sub

End Class
