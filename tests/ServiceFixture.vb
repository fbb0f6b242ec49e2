' Starts the built service once for the whole run, as its users do, in a fresh working directory
' where it writes LPT1 (the receipt) and its log files.
Public Class ServiceFixture
    Implements IDisposable

    Public ReadOnly Client As New HttpClient With {.BaseAddress = New Uri("http://localhost:5001/")}
    Public ReadOnly WorkDir As String = Directory.CreateTempSubdirectory("receipt-printer-").FullName
    ''' <summary>
    ''' The queue is concurrent because OutputDataReceived fires on a background thread, and the
    ''' closing null from end of stream is queued too.
    ''' </summary>
    Public ReadOnly Output As New Concurrent.ConcurrentQueue(Of String)
    Private ReadOnly _service As Process

    Public Sub New()
        ' WorkDir is the working directory, so files the service writes by relative path, such as
        ' LPT1, land there.
        Dim startInfo As New ProcessStartInfo("dotnet") With {.WorkingDirectory = WorkDir, .RedirectStandardOutput = True}
        startInfo.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "ReceiptPrinterReceiptPrinter.dll"))
        _service = Process.Start(startInfo)
        ' The handler is attached before BeginOutputReadLine, which starts raising the events, so
        ' no line is lost.
        AddHandler _service.OutputDataReceived, Sub(sender, e) Output.Enqueue(e.Data)
        _service.BeginOutputReadLine()
        ' Polls up to 60 times at 500 ms, about 30 seconds. .Result wraps connection failures in
        ' AggregateException, which is ignored while the service starts.
        For attempt As Integer = 1 To 60
            Try
                If Client.GetAsync("test").Result.IsSuccessStatusCode Then Return
            Catch ex As AggregateException
            End Try
            Threading.Thread.Sleep(500)
        Next
        ' Kills the process and removes the directory before throwing, so a failed start leaves
        ' neither behind.
        Dispose()
        Throw New TimeoutException("The service did not answer GET /test")
    End Sub

    Public Function Send(method As String, path As String, Optional body As String = Nothing) As (Status As Integer, Json As JsonElement, Response As HttpResponseMessage)
        Dim request As New HttpRequestMessage(New HttpMethod(method), path)
        If body IsNot Nothing Then request.Content = New StringContent(body, Encoding.UTF8, "application/json")
        Dim response = Client.SendAsync(request).Result
        Dim text = response.Content.ReadAsStringAsync().Result
        Dim json As JsonElement = Nothing
        If text.Length > 0 Then json = JsonDocument.Parse(text).RootElement
        Return (CInt(response.StatusCode), json, response)
    End Function

    ' The bytes as the printer gets them, with nothing such as a byte-order mark taken away.
    Public Function Receipt() As String
        Return Encoding.Latin1.GetString(File.ReadAllBytes(Path.Combine(WorkDir, "LPT1")))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill(True) ends the whole process tree, and waiting for exit comes before the directory
        ' is deleted.
        _service.Kill(True)
        _service.WaitForExit()
        Directory.Delete(WorkDir, True)
    End Sub
End Class

''' <summary>
''' Binds the "Service" name to ServiceFixture, so both test classes share one instance and xUnit
''' runs their tests one at a time.
''' </summary>
<CollectionDefinition("Service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class
