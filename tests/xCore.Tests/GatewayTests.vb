Imports Xunit
Imports xCore.xGateway

' Gateway helpers and GenerateShortUrl; the web calls go to stubs/webhost (bash stubs/start.sh).
Public Class GatewayTests

    ' Rows of stubs/webhost/data/transactions.csv
    Private Const Key As String = "stubkey_1"
    Private Const Invoice As String = "INV1002"  ' declined at 10:20:03, approved at 10:21:40

    <Fact>
    Public Sub Url_PerHost()
        Assert.Equal("https://x2.belvilix.com/report", UrlReport(eHost.X1))
        Assert.Equal("https://b1.belvilix.com/gateway", UrlGateway(eHost.B1))
        Assert.Equal("https://x1.belvilix.com:60443/gate", UrlGate(eHost.X1_STANDBY))
        Assert.Equal("https://cdn.belvilix.com/dl/", Url(eHost.DL, "dl/"))
        Assert.Equal("abc", Url(eHost.None, "abc"))
        Assert.Equal("Host type not supported", Assert.Throws(Of Exception)(Function() Url(CType(99, eHost), "x")).Message)
    End Sub

    <Fact>
    Public Sub Avs_Conversions()
        For Each One In {"Y", "Z", "A", "N", "X", "W", "R", "S", "G", "B", "D", "P"}
            Assert.Equal(One, AVS_3to1(AVS_1to3(One)))
        Next
        Assert.Equal("YYY", AVS_1to3("Y"))
        Assert.Equal("R", AVS_3to1("U"))
        Assert.Equal("Q", AVS_3to1("Q"))
    End Sub

    <Fact>
    Public Sub BatchNumbers()
        Assert.Equal("300012", CalculatedBatchNumber(3, "12"))
        Assert.Equal("12", GetBatchNumberFromCalculated("300012"))
        Assert.Equal("3", GetPlatformFromCalculatedBatch("300012"))
        Assert.Equal("12345", CalculatedBatchNumber(3, "12345"))
        Assert.Equal("12", CalculatedBatchNumber(-1, "12"))
        Assert.Equal("0", GetPlatformFromCalculatedBatch("12"))
        Assert.Equal("0", GetPlatformFromCalculatedBatch("12345"))
        Assert.Equal("12", GetPlatformFromCalculatedBatch("1200001"))
    End Sub

    <Fact>
    Public Sub ExceptionResponse_DeclinedOrError()
        Dim D = ExceptionResponse(New Exception_Declined("Insufficient funds"))
        Assert.Equal("D", D("xResult"))
        Assert.Equal(xStatus_Declined, D("xStatus"))
        Assert.Equal("Insufficient funds", D("xError"))
        Assert.Equal(xStatus_Error, ExceptionResponse(New Exception("boom"))("xStatus"))
    End Sub

    <Fact>
    Public Sub ReportBatch_MappingAndTotals()
        Dim Row As New solvodexDictionary("xBatch=77&xVisaSaleCount=3&xVisaSaleAmount=30.00&xVisaCreditCount=1&xVisaCreditAmount=5.00" &
                                          "&xMCSaleCount=2&xMCSaleAmount=20.50&xAmexCreditCount=1&xAmexCreditAmount=10.00")
        Dim Data As New solvodexDictionary
        For Each KVP In ReportBatch.Response.ReportBatchResponseMapping()
            Data.Add(KVP.Value, Row.TryGetValue(KVP.Key))
        Next
        ReportBatch.Response.AddBatchTotals(Data)

        Assert.Equal("77", Data("Batch"))
        Assert.Equal("2", Data("Visa_Total_Count"))
        Assert.Equal(FormatCurrency(25D), Data("Visa_Total_Amount"))
        Assert.Equal("5", Data("Sale_Count"))
        Assert.Equal("2", Data("Credit_Count"))
        Assert.Equal("7", Data("Total_Count"))
        Assert.Equal(FormatCurrency(35.5D), Data("Total_Amount"))
    End Sub

    Private Function NewReport(ByVal ReportKey As String) As Report.Request
        Dim R As New Report.Request(New RequestSettings(ReportKey, "4.5.4", "xCore.Tests", "1.0"))
        R.xCommandType = EnumCommandType.Report_Transactions
        R.xFields = "xInvoice,xRefNum,xAmount,xResponseResult,xEnteredDate"
        R.xBeginDate_Set(New Date(2000, 1, 1))
        R.xEndDate_Set(New Date(2100, 1, 1))
        Return R
    End Function

    <Fact>
    Public Sub Report_Refused()
        Dim Response = NewReport("no-such-key").Process(eHost.X1, 20000)
        Assert.False(Response.Approved())
        Assert.Equal("Error: Invalid xKey", Response.FormattedResponse())

        ' a request that cannot be sent comes back as an error response
        Response = NewReport(Key).Process(eHost.None, 20000)
        Assert.Equal("E", Response.xResult)
        Assert.Equal(xStatus_Error, Response.xStatus)
    End Sub

    <Fact>
    Public Sub Recovery_FindsTransactionByInvoice()
        Dim Request As New Transaction.Request With {.xKey = Key, .xInvoice = Invoice, .xCommand = "cc:sale", .xCommandType = EnumCommandType.CC_Sale}
        Dim Status As New List(Of String)

        Dim Found = RequestFailedToConnect_Recovery(Request, Nothing, New Date(2024, 3, 5, 10, 20, 0), eHost.X1, AddressOf Status.Add)

        ' the latest of the invoice's rows
        Assert.Equal("A", Found.xResult)
        Assert.Equal("Approved", Found.xStatus)
        Assert.Equal("654321", Found.xAuthCode)
        Assert.Equal("40.00", Found.xAuthAmount)
        Assert.Equal("501", Found.xBatch)
        Assert.Equal("3100000103", Found.xRefNum)
        Assert.Equal("Validating Transaction (1)...", Status.Last.Trim)
    End Sub

    <Fact>
    Public Sub Recovery_Refused()
        Dim Request As New Transaction.Request With {.xKey = Key, .xCommandType = EnumCommandType.CC_Sale}
        Assert.Equal("Requires Invoice", Assert.Throws(Of Exception)(Function() RequestFailedToConnect_Recovery(Request, Nothing, Date.Now, eHost.X1, Nothing)).Message)

        Request.xInvoice = Invoice
        Request.xCommand = "cc:balance"
        Request.xCommandType = EnumCommandType.CC_Balance
        Assert.Equal("Command excluded: cc:balance", Assert.Throws(Of Exception)(Function() RequestFailedToConnect_Recovery(Request, Nothing, Date.Now, eHost.X1, Nothing)).Message)

        ' INV1006's only row is voided: every one of the 7 tries finds none
        Request.xInvoice = "INV1006"
        Request.xCommandType = EnumCommandType.CC_Sale
        Dim Status As New List(Of String)
        Assert.Equal("Recovery Attempts Failed", Assert.Throws(Of Exception)(Function() RequestFailedToConnect_Recovery(Request, Nothing, New Date(2024, 3, 6, 9, 30, 0), eHost.X1, AddressOf Status.Add)).Message)
        Assert.Equal("Validating Transaction (7)...", Status.Last.Trim)
    End Sub

    <Fact>
    Public Sub ShortUrl_CreatedAndResolved()
        Dim Target = "https://www.example.com/receipt?id=" & Guid.NewGuid.ToString("N")
        Dim ShortUrl = GenerateShortUrl("https://api.belvilix.com/", Target)

        Assert.StartsWith("https://api.belvilix.com/s/", ShortUrl)
        Assert.Equal(Target, xWeb.DownloadString(ShortUrl))
        Assert.Contains("Invalid TargetUrl", Assert.Throws(Of Exception)(Function() GenerateShortUrl("https://api.belvilix.com/", "no url")).Message)
    End Sub

End Class
