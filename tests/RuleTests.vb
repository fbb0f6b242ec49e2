' The rules and error paths that the jobs rest on.
<Collection("Service")>
Public Class RuleTests
    ''' <summary>
    ''' This is the same shared instance JobTests receives.
    ''' </summary>
    Private ReadOnly _service As ServiceFixture

    Public Sub New(service As ServiceFixture)
        _service = service
    End Sub

    <Theory>
    <InlineData("print-receipt")>
    <InlineData("print-bulk-receipts")>
    <InlineData("print-consolidation")>
    Public Sub EmptyBodyIsRefused(path As String)
        ' With no body argument the request carries no content, and each of the three POST routes
        ' must answer 400 with this same message.
        Dim reply = _service.Send("POST", path)
        Assert.Equal(400, reply.Status)
        Assert.Equal("Empty request body", reply.Json.GetProperty("message").GetString())
    End Sub

    <Fact>
    Public Sub BadRequestsAreRefused()
        ' Valid JSON with an unsupported type is refused, and the message lists the accepted
        ' types.
        Dim unknownType = _service.Send("POST", "print-receipt", "{""type"":""parcel""}")
        Assert.Equal(400, unknownType.Status)
        Assert.Contains("speed-post, mo-receipt, or retail-post", unknownType.Json.GetProperty("message").GetString())

        ' An empty receipts array is also a bad request, but only the status and the success flag
        ' are checked.
        Dim noReceipts = _service.Send("POST", "print-bulk-receipts", "{""receipts"":[]}")
        Assert.Equal(400, noReceipts.Status)
        Assert.False(noReceipts.Json.GetProperty("success").GetBoolean())

        ' Malformed JSON gives 500 rather than 400, and the message carries the System.Text.Json
        ' parser text with its Path: $ location.
        Dim malformed = _service.Send("POST", "print-receipt", "{type:")
        Assert.Equal(500, malformed.Status)
        Assert.Contains("Path: $", malformed.Json.GetProperty("message").GetString())

        Dim unknownPath = _service.Send("GET", "nowhere")
        Assert.Equal(404, unknownPath.Status)
        Assert.Equal("Unknown endpoint", unknownPath.Json.GetProperty("message").GetString())
    End Sub

    <Fact>
    Public Sub PreflightAnswersWithCorsHeaders()
        ' The preflight answer has no body, so Json stays default and only the headers are read.
        Dim reply = _service.Send("OPTIONS", "print-receipt")
        Assert.Equal(204, reply.Status)
        ' Single also asserts that each CORS header is sent exactly once.
        Assert.Equal("*", reply.Response.Headers.GetValues("Access-Control-Allow-Origin").Single())
        Assert.Equal("POST, GET, OPTIONS", reply.Response.Headers.GetValues("Access-Control-Allow-Methods").Single())
        Assert.Equal("Content-Type", reply.Response.Headers.GetValues("Access-Control-Allow-Headers").Single())
    End Sub

    <Fact>
    Public Sub SpeedPostCodPrepaidAndInsuranceLinesAppearWhenSet()
        Dim reply = _service.Send("POST", "print-receipt", JsonSerializer.Serialize(New With {
            .type = "speed-post",
            .speedPostData = New With {.articleNumber = "EC1", .codValue = "500", .codCharge = "20", .prepaidValue = "10",
                                       .prepaidMode = "Stamp", .insAmount = "1000", .insCharge = "15"}}))
        Assert.Equal(200, reply.Status)
        Dim receipt = _service.Receipt()
        ' Each optional value adds its line when set: codValue 500 with codCharge 20 gives
        ' COD:500(chg-20).
        Assert.Contains("COD:500(chg-20)", receipt)
        Assert.Contains("P.Mode: Cash, Prepaid: 10 (Stamp)", receipt)
        Assert.Contains("Ins.Amt:1000 - Ins.Chg:15", receipt)
    End Sub
End Class
