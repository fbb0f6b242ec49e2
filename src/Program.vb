' Starts a Windows-service host that runs ReceiptPrinterService on a port chosen at startup. Main
' tries each serial port name and takes the first one that opens. If none opens, it falls back to
' LPT1. The chosen name is then registered in the host as a String singleton.
Imports System.Text
Imports Microsoft.Extensions.Hosting
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Logging
Imports System.IO.Ports

Partial Public Class Program
    <STAThread>
    Public Shared Sub Main(args As String())
        ' Register the provider before any encoding lookup so that code-page encodings resolve
        ' later.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)

        Dim portName As String = AutoDetectPrinterPort()
        If String.IsNullOrEmpty(portName) Then
            System.Console.WriteLine("No printer port found; defaulting to LPT1")
            portName = "LPT1"
        Else
            System.Console.WriteLine($"Auto-detected printer port: {portName}")
        End If

        CreateHostBuilder(args, portName).Build().Run()
    End Sub

    Private Shared Function AutoDetectPrinterPort() As String
        ' Ports are tried in the order GetPortNames returns them, so if COM1 is busy and COM3 is
        ' free, COM3 is chosen.
        For Each name As String In SerialPort.GetPortNames()
            If IsPortAvailable(name) Then Return name
        Next
        Return Nothing
    End Function

    Private Shared Function IsPortAvailable(portName As String) As Boolean
        Try
            Using port As New SerialPort(portName, 9600)
                port.Open()
                port.Close()
                Return True
            End Using
        Catch
            ' Any exception on open, such as a port held by another process, counts as
            ' unavailable.
            Return False
        End Try
    End Function

    Public Shared Function CreateHostBuilder(args As String(), portName As String) As IHostBuilder
        Return Host.CreateDefaultBuilder(args) _
            .UseWindowsService() _
            .ConfigureLogging(Sub(lb)
                                  lb.ClearProviders()
                                  lb.AddConsole()
                                  lb.AddEventLog()
                              End Sub) _
            .ConfigureServices(Sub(services)
                                   ' Registered as a bare String, so any constructor asking for a
                                   ' String receives the port name.
                                   services.AddSingleton(Of String)(portName)
                                   services.AddHostedService(Of ReceiptPrinterService)()
                               End Sub)
    End Function
End Class
