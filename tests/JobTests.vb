' One test a job, each through the running service.
<Collection("Service")>
Public Class JobTests
    ''' <summary>
    ''' Injected by xUnit through the "Service" collection, so every test here talks to the same
    ''' running process and reads the same LPT1 file.
    ''' </summary>
    Private ReadOnly _service As ServiceFixture

    Public Sub New(service As ServiceFixture)
        _service = service
    End Sub

    <Fact>
    Public Sub TestEndpointAnswers()
        Dim reply = _service.Send("GET", "test")
        Assert.Equal(200, reply.Status)
        Assert.True(reply.Json.GetProperty("success").GetBoolean())
        Assert.Equal("Service is working!", reply.Json.GetProperty("message").GetString())
    End Sub

    <Fact>
    Public Sub SpeedPostReceiptShowsArticleAmountsTaxesAboveZeroAndDefaults()
        ' The anonymous object serializes with its property names as written, giving
        ' {"type":"speed-post","speedPostData":{...}}. sgst is "0", so that tax line is expected
        ' to be omitted, while cgst "9" is printed.
        Dim reply = _service.Send("POST", "print-receipt", JsonSerializer.Serialize(New With {
            .type = "speed-post",
            .speedPostData = New With {.articleNumber = "EA123456789IN", .amount = 100, .cgst = "9", .sgst = "0", .totalAmount = 118}}))
        Assert.Equal(200, reply.Status)
        ' Output holds the service's stdout lines, and joining them lets one Contains search all
        ' of them.
        Assert.Contains("Initializing printer on: LPT1", String.Join(vbLf, _service.Output))
        Dim receipt = _service.Receipt()
        ' No office name is sent, so the header is expected to start with this default.
        Assert.StartsWith("UNKNOWN OFFICE ", receipt)
        Assert.Contains("**EA123456789IN**", receipt)
        ' Amounts gain two decimals: totalAmount 118 prints as 118.00, amount 100 as 100.00, and
        ' the string cgst "9" as 9.00.
        Assert.Contains("Coll. Amt: 118.00", receipt)
        Assert.Contains("Base Amt: 100.00, CGST:9.00", receipt)
        Assert.DoesNotContain("SGST", receipt)
        Assert.Contains("From: SENDER NAME", receipt)
        ' The trailing space separates the plain cash line from the prepaid form checked in
        ' RuleTests, which continues with a comma.
        Assert.Contains("P.Mode: Cash ", receipt)
        ' Without codValue or insAmount, the COD and insurance lines must be absent.
        Assert.DoesNotContain("COD:", receipt)
        Assert.DoesNotContain("Ins.", receipt)
    End Sub

    <Fact>
    Public Sub MoneyOrderReceiptShowsPnrAmountsAndDefaults()
        Dim reply = _service.Send("POST", "print-receipt", JsonSerializer.Serialize(New With {
            .type = "mo-receipt",
            .moData = New With {.pnr = "MO1234", .emoValue = 500, .emoComm = 25, .totalAmt = 525}}))
        Assert.Equal(200, reply.Status)
        Dim receipt = _service.Receipt()
        Assert.Contains("PNR: MO1234", receipt)
        Assert.Contains("Val : 500.00 Comm: 25.00", receipt)
        Assert.Contains("Total : 525.00, Payment Mode Cash", receipt)
        Assert.Contains("Receiver : RECEIVER NAME", receipt)
    End Sub

    <Fact>
    Public Sub RetailReceiptShowsReferenceServiceAndAmounts()
        Dim reply = _service.Send("POST", "print-receipt", JsonSerializer.Serialize(New With {
            .type = "retail-post",
            .retailData = New With {.retailSerRefNo = "RS42", .serviceName = "Stamps", .amount = 50, .comm = 2, .total = 52}}))
        Assert.Equal(200, reply.Status)
        Dim receipt = _service.Receipt()
        Assert.Contains("Retail Ser.-Ref No.RS42", receipt)
        Assert.Contains("Service-Stamps", receipt)
        ' Retail amounts print as sent, 50 and 2 with no decimals, and Discount shows 0 when none
        ' is given.
        Assert.Contains("Amount:50,Comm:2,Discount:0", receipt)
        Assert.Contains("Total:52,Payment Mode: CA", receipt)
        Assert.Contains("Please visit <www.indiapost.gov.in>", receipt)
    End Sub

    <Fact>
    Public Sub BulkPrintsEachReceiptInBulkForm()
        ' Bulk items carry no type field, and only the second sets weight, so the Wt line can be
        ' traced to it.
        Dim reply = _service.Send("POST", "print-bulk-receipts", JsonSerializer.Serialize(New With {
            .receipts = New Object() {New With {.articleNumber = "EB1", .amount = 40}, New With {.articleNumber = "EB2", .amount = 60, .weight = "300g"}}}))
        Assert.Equal(200, reply.Status)
        Assert.Equal(2, reply.Json.GetProperty("printed").GetInt32())
        Assert.Equal(2, reply.Json.GetProperty("total").GetInt32())
        Dim receipt = _service.Receipt()
        Assert.Contains("**EB2**", receipt)
        Assert.Contains("Wt:300g", receipt)
        ' The bulk form drops the Coll. Amt line that a single speed-post receipt prints.
        Assert.DoesNotContain("Coll. Amt", receipt)
    End Sub

    <Fact>
    Public Sub ConsolidationReceiptShowsBookingAndTotals()
        ' Consolidation fields sit at the top level of the body rather than inside a typed
        ' wrapper.
        Dim reply = _service.Send("POST", "print-consolidation", JsonSerializer.Serialize(New With {
            .bookingRefID = "BR77", .noOfArticles = 3, .totalBaseTariff = 300, .totalCGST = "27", .totalSGST = "27",
            .netAmount = 354, .website = "www.indiapost.gov.in"}))
        Assert.Equal(200, reply.Status)
        Assert.Equal("BR77", reply.Json.GetProperty("bookingRefID").GetString())
        Dim receipt = _service.Receipt()
        Assert.Contains("Booking Ref.ID: BR77", receipt)
        Assert.Contains("No of Articles: 3", receipt)
        Assert.Contains("Total Base Tariff: 300", receipt)
        ' These values print as sent: the strings "27" and the number 300 gain no decimals.
        Assert.Contains("Total CGST: 27 Total SGST: 27", receipt)
        Assert.Contains("Net Amount: 354", receipt)
    End Sub
End Class
