Imports Microsoft.Extensions.Hosting
Imports Microsoft.Extensions.Logging
Imports System.IO
Imports System.IO.Ports
Imports System.Net
Imports System.Text.Json
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Management
Imports System.Threading

''' <summary>
''' Hosted background worker that listens on HTTP port 5001, turns posted JSON into fixed-width
''' two-column receipt text, and writes it to a printer chosen by the configured port name.
''' ExecuteAsync opens the printer, binds the listener (falling back to localhost if the wildcard
''' prefix is refused) and then serves one request at a time. Each handler deserializes the body,
''' fills defaults, renders through FormatTwoColumns and awaits SendToPrinter before answering
''' through WriteJson. The serial port and the listener are shared fields, and StopAsync releases
''' them.
''' </summary>
Public Class ReceiptPrinterService
    Inherits BackgroundService

    <DllImport("winspool.Drv", EntryPoint:="OpenPrinterA", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function OpenPrinter(<MarshalAs(UnmanagedType.LPStr)> ByVal szPrinter As String, ByRef hPrinter As IntPtr, ByVal pd As IntPtr) As Boolean
    End Function
    <DllImport("winspool.Drv", EntryPoint:="ClosePrinter", SetLastError:=True, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function ClosePrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function
    <DllImport("winspool.Drv", EntryPoint:="StartDocPrinterA", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function StartDocPrinter(ByVal hPrinter As IntPtr, ByVal level As Integer, <[In], MarshalAs(UnmanagedType.LPStruct)> ByVal di As DOCINFOA) As Boolean
    End Function
    <DllImport("winspool.Drv", EntryPoint:="EndDocPrinter", SetLastError:=True, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function EndDocPrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function
    <DllImport("winspool.Drv", EntryPoint:="StartPagePrinter", SetLastError:=True, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function StartPagePrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function
    <DllImport("winspool.Drv", EntryPoint:="EndPagePrinter", SetLastError:=True, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function EndPagePrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function
    <DllImport("winspool.Drv", EntryPoint:="WritePrinter", SetLastError:=True, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function WritePrinter(ByVal hPrinter As IntPtr, ByVal pBytes As IntPtr, ByVal dwCount As Integer, ByRef dwWritten As Integer) As Boolean
    End Function
    Private ReadOnly _logger As ILogger(Of ReceiptPrinterService)
    ''' <summary>
    ''' Selects the output route. Names starting with "COM" use serialPort, exactly "USB" uses the
    ''' spooler with an LPT fallback, and anything else is opened as a file path.
    ''' </summary>
    Private ReadOnly _portName As String
    ''' <summary>
    ''' Opened once by InitializePrinter for COM names and reused for every job; StopAsync closes
    ''' it.
    ''' </summary>
    Private serialPort As SerialPort
    ''' <summary>
    ''' Replaced with a fresh instance on each bind attempt in ExecuteAsync, because a failed
    ''' instance is closed before the retry.
    ''' </summary>
    Private httpListener As HttpListener

    ''' <summary>
    ''' Only stores its arguments; the port is opened later in ExecuteAsync.
    ''' </summary>
    Public Sub New(logger As ILogger(Of ReceiptPrinterService), portName As String)
        _logger = logger
        _portName = portName
    End Sub

    Public Structure DOCINFOA
        <MarshalAs(UnmanagedType.LPStr)> Public pDocName As String
        <MarshalAs(UnmanagedType.LPStr)> Public pOutputFile As String
        <MarshalAs(UnmanagedType.LPStr)> Public pDataType As String
    End Structure

    ''' <summary>
    ''' Reports whether the current process identity is in the local Administrators role. Any
    ''' failure while reading the identity counts as not admin.
    ''' </summary>
    Private Function IsRunningAsAdmin() As Boolean
        Try
            Dim identity = System.Security.Principal.WindowsIdentity.GetCurrent()
            Dim principal = New System.Security.Principal.WindowsPrincipal(identity)
            Return principal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs netsh to add a URL reservation for the current Windows user, using the shell with the
    ''' runas verb so Windows can prompt for elevation. Returns True only when netsh exits with code
    ''' 0. A declined prompt, a start failure, or reading ExitCode on a process still running after
    ''' the 10-second wait each end in the Catch or fall through to False.
    ''' </summary>
    Private Function ReserveUrlNamespace(url As String) As Boolean
        Try
            _logger.LogInformation($"Attempting to reserve URL namespace: {url}")

            ' The user name is wrapped in quotes so a name containing spaces stays a single
            ' argument.
            Dim startInfo As New System.Diagnostics.ProcessStartInfo() With {
                .FileName = "netsh",
                .Arguments = $"http add urlacl url={url} user=""{System.Security.Principal.WindowsIdentity.GetCurrent().Name}""",
                .UseShellExecute = True,
                .Verb = "runas", ' Request elevation
                .WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden,
                .CreateNoWindow = True
            }

            Using process = System.Diagnostics.Process.Start(startInfo)
                If process IsNot Nothing Then
                    process.WaitForExit(10000) ' Wait up to 10 seconds

                    If process.ExitCode = 0 Then
                        _logger.LogInformation("URL namespace reserved successfully")
                        Return True
                    Else
                        _logger.LogWarning($"netsh command failed with exit code: {process.ExitCode}")
                    End If
                End If
            End Using
        Catch ex As Exception
            _logger.LogWarning($"Failed to reserve URL namespace: {ex.Message}")
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Lists every URL reservation and returns True when the raw netsh output contains the URL as a
    ''' substring; entries are not parsed. Output is read to the end before WaitForExit so a full
    ''' output pipe cannot stall the child process. Any failure returns False, which the caller
    ''' treats as not reserved.
    ''' </summary>
    Private Function CheckIfUrlReserved(url As String) As Boolean
        Try
            Dim startInfo As New System.Diagnostics.ProcessStartInfo() With {
                .FileName = "netsh",
                .Arguments = "http show urlacl",
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden,
                .CreateNoWindow = True
            }

            Using process = System.Diagnostics.Process.Start(startInfo)
                If process IsNot Nothing Then
                    Dim output As String = process.StandardOutput.ReadToEnd()
                    process.WaitForExit()

                    Return output.Contains(url)
                End If
            End Using
        Catch ex As Exception
            _logger.LogWarning($"Failed to check URL reservation: {ex.Message}")
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Replaces null or empty strings with placeholder text in place, but keeps whitespace-only
    ''' values. The DateTime and Decimal fields stay as deserialized. Runs before GenerateMOReceipt
    ''' so every printed row has text.
    ''' </summary>
    Private Sub SetDefaultValuesForMO(data As MOReceiptData)
        If data Is Nothing Then Return

        ' Set default values for missing fields in MO data
        If String.IsNullOrEmpty(data.BookingOfficeName) Then data.BookingOfficeName = "UNKNOWN OFFICE"
        If String.IsNullOrEmpty(data.BkgPincode) Then data.BkgPincode = "000000"
        If String.IsNullOrEmpty(data.CounterNo) Then data.CounterNo = "1"
        If String.IsNullOrEmpty(data.MOType) Then data.MOType = "EMONEYORDER"
        If String.IsNullOrEmpty(data.EmoNum) Then data.EmoNum = "NO PNR"
        If String.IsNullOrEmpty(data.ToAddressee) Then data.ToAddressee = "RECEIVER NAME"
        If String.IsNullOrEmpty(data.Address1) Then data.Address1 = "RECEIVER ADDRESS"
        If String.IsNullOrEmpty(data.State) Then data.State = "STATE"
        If String.IsNullOrEmpty(data.MobileNo) Then data.MobileNo = "0000000000"
        If String.IsNullOrEmpty(data.PIN) Then data.PIN = "000000"
        If String.IsNullOrEmpty(data.Address2) Then data.Address2 = "SENDER ADDRESS LINE 2"
        If String.IsNullOrEmpty(data.SenderAddress1) Then data.SenderAddress1 = "SENDER NAME"
        If String.IsNullOrEmpty(data.CityName) Then data.CityName = "CITY"
        If String.IsNullOrEmpty(data.SenderPIN) Then data.SenderPIN = "000000"
        If String.IsNullOrEmpty(data.PaymentMode) Then data.PaymentMode = "Cash"
        If String.IsNullOrEmpty(data.IndiaPostWebsite) Then data.IndiaPostWebsite = "www.indiapost.gov.in"
    End Sub

    ''' <summary>
    ''' Builds the consolidation summary with the same text in both columns: each column is 40 wide,
    ''' with an 8-space gap between them. No defaults are applied, so a missing field prints as its
    ''' label followed by nothing.
    ''' </summary>
    Private Function GenerateConsolidationReceipt(data As ConsolidationData) As String
        Dim sb As New StringBuilder()

        ' Format: Two columns per line
        sb.Append(FormatTwoColumns($"Booking Ref.ID: {data.BookingRefID}", $"Booking Ref.ID: {data.BookingRefID}", 40, 8) & vbCrLf)
        sb.Append(FormatTwoColumns($"No of Articles: {data.NoOfArticles}", $"No of Articles: {data.NoOfArticles}", 40, 8) & vbCrLf)
        sb.Append(FormatTwoColumns($"Total Base Tariff: {data.TotalBaseTariff}", $"Total Base Tariff: {data.TotalBaseTariff}", 40, 8) & vbCrLf)

        ' Total CGST Total SGST on same line
        If Not String.IsNullOrEmpty(data.TotalCGST) OrElse Not String.IsNullOrEmpty(data.TotalSGST) Then
            ' The row appears when either tax is set, and the missing one prints as 0. For
            ' example, TotalCGST "45" with no SGST gives "Total CGST: 45 Total SGST: 0".
            sb.Append(FormatTwoColumns($"Total CGST: {If(String.IsNullOrEmpty(data.TotalCGST), "0", data.TotalCGST)} Total SGST: {If(String.IsNullOrEmpty(data.TotalSGST), "0", data.TotalSGST)}", $"Total CGST: {If(String.IsNullOrEmpty(data.TotalCGST), "0", data.TotalCGST)} Total SGST: {If(String.IsNullOrEmpty(data.TotalSGST), "0", data.TotalSGST)}", 40, 8) & vbCrLf)
        End If

        ' IGST and UTGST rows are left out entirely when empty, so the summary's height varies.
        If Not String.IsNullOrEmpty(data.TotalIGST) Then
            sb.Append(FormatTwoColumns($"Total IGST: {data.TotalIGST}", $"Total IGST: {data.TotalIGST}", 40, 8) & vbCrLf)
        End If

        If Not String.IsNullOrEmpty(data.TotalUTGST) Then
            sb.Append(FormatTwoColumns($"Total UTGST: {data.TotalUTGST}", $"Total UTGST: {data.TotalUTGST}", 40, 8) & vbCrLf)
        End If

        sb.Append(FormatTwoColumns($"Prepaid: {data.Prepaid}", $"Prepaid: {data.Prepaid}", 40, 8) & vbCrLf)
        sb.Append(FormatTwoColumns($"Net Amount: {data.NetAmount}", $"Net Amount: {data.NetAmount}", 40, 8) & vbCrLf)
        sb.Append(FormatTwoColumns($"Track @ {data.Website}", $"Track @ {data.Website}", 40, 8) & vbCrLf)

        ' Add blank lines for dot matrix cutting
        For i As Integer = 1 To 5
            sb.Append(vbCrLf)
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Fills null or empty strings in place with placeholders: "0" for the numeric-text fields and
    ''' fixed words for POD and COD type. Because those zero placeholders are the exact string "0",
    ''' the renderer later treats them as absent and hides the prepaid, COD and insurance text. The
    ''' final reset means IsBulkPrint must be set after this call.
    ''' </summary>
    Private Sub SetDefaultValuesForSpeedPost(data As SpeedPostData)
        If data Is Nothing Then Return

        ' Set default values for missing fields (like MO/Retail services do)
        If String.IsNullOrEmpty(data.OfficeName) Then data.OfficeName = "UNKNOWN OFFICE"
        If String.IsNullOrEmpty(data.ServiceName) Then data.ServiceName = "SPEED POST"
        If String.IsNullOrEmpty(data.ArticleNumber) Then data.ArticleNumber = "NO ARTICLE"
        If String.IsNullOrEmpty(data.MailType) Then data.MailType = ""
        If String.IsNullOrEmpty(data.Weight) Then data.Weight = "0g"
        If String.IsNullOrEmpty(data.SenderName) Then data.SenderName = "SENDER NAME"
        If String.IsNullOrEmpty(data.SenderAddress) Then data.SenderAddress = "SENDER ADDRESS"
        If String.IsNullOrEmpty(data.ReceiverName) Then data.ReceiverName = "RECEIVER NAME"
        If String.IsNullOrEmpty(data.ReceiverAddress) Then data.ReceiverAddress = "RECEIVER ADDRESS"
        If String.IsNullOrEmpty(data.CounterNumber) Then data.CounterNumber = "1"
        If String.IsNullOrEmpty(data.IVRNumber) Then data.IVRNumber = "18002666868"
        If String.IsNullOrEmpty(data.PaymentMode) Then data.PaymentMode = "Cash"
        If String.IsNullOrEmpty(data.FromHub) Then data.FromHub = "Hub"
        If String.IsNullOrEmpty(data.ToHub) Then data.ToHub = "Hub"
        If String.IsNullOrEmpty(data.Website) Then data.Website = "www.indiapost.gov.in"
        If String.IsNullOrEmpty(data.PrepaidValue) Then data.PrepaidValue = "0"
        If String.IsNullOrEmpty(data.PrepaidMode) Then data.PrepaidMode = "Cash"
        If String.IsNullOrEmpty(data.InsAmount) Then data.InsAmount = "0"
        If String.IsNullOrEmpty(data.InsCharge) Then data.InsCharge = "0"
        If String.IsNullOrEmpty(data.POD) Then data.POD = "POD"
        If String.IsNullOrEmpty(data.CODType) Then data.CODType = "COD"
        If String.IsNullOrEmpty(data.CODValue) Then data.CODValue = "0"
        If String.IsNullOrEmpty(data.CODCharge) Then data.CODCharge = "0"

        ' Default to single print unless explicitly set by bulk processing
        data.IsBulkPrint = False
    End Sub

    ''' <summary>
    ''' Renders one Speed Post article as paired columns whose contents are staggered rather than
    ''' mirrored. The right column carries a different field sequence from the left, and
    ''' combinedRightText is printed on the right of one row and again on the left three rows later.
    ''' Assumes SetDefaultValuesForSpeedPost has run; a null data object throws on the first field
    ''' access.
    ''' </summary>
    Private Function GenerateSpeedPostReceipt(data As SpeedPostData) As String
        Dim sb As New StringBuilder()

        ' CGST, SGST IGST, UTGST charges - only show if not zero
        Dim cgstValue As Decimal, sgstValue As Decimal, igstValue As Decimal, utgstValue As Decimal
        ' TryParse leaves the value at 0 when the text is null, empty or not a number in the
        ' current culture. Such taxes are then silently left off instead of failing the job.
        Decimal.TryParse(data.CGST, cgstValue)
        Decimal.TryParse(data.SGST, sgstValue)
        Decimal.TryParse(data.IGST, igstValue)
        Decimal.TryParse(data.UTGST, utgstValue)

        sb.Append(FormatTwoColumns(data.OfficeName, data.OfficeName, 40, 8) & vbCrLf)
        sb.Append(FormatTwoColumns($"{data.MailType} {data.ArticleNumber}, IVR No1: {data.IVRNumber}", $"{data.DateTime:dd/MM/yyyy HH:mm:ss}, Counter No. {data.CounterNumber}", 40, 8) & vbCrLf)
        sb.Append(FormatTwoColumns($"{data.DateTime:dd/MM/yyyy HH:mm:ss}, Counter No. {data.CounterNumber}", New String("-"c, 40), 40, 8) & vbCrLf)
        ' Bulk receipts drop the collected amount and show only the weight. The same switch
        ' repeats on the later To row.
        If Not data.IsBulkPrint Then
            sb.Append(FormatTwoColumns($"To: {data.ReceiverName}", $"Coll. Amt: {data.TotalAmount:F2}, Wt:{data.Weight}", 40, 8) & vbCrLf)
        Else
            sb.Append(FormatTwoColumns($"To: {data.ReceiverName}", $"Wt:{data.Weight}", 40, 8) & vbCrLf)
        End If

        ' Example: Amount 100, CGST "9", SGST "9", IGST "" and UTGST "0" give "Base Amt: 100.00,
        ' CGST:9.00, SGST:9.00".
        Dim combinedRightText As String = $"Base Amt: {data.Amount:F2}"
        If cgstValue > 0 Then
            combinedRightText &= $", CGST:{cgstValue:F2}"
        End If
        If sgstValue > 0 Then
            combinedRightText &= $", SGST:{sgstValue:F2}"
        End If
        If igstValue > 0 Then
            combinedRightText &= $", IGST:{igstValue:F2}"
        End If
        If utgstValue > 0 Then
            combinedRightText &= $", UTGST:{utgstValue:F2}"
        End If


        sb.Append(FormatTwoColumns(data.ReceiverAddress, combinedRightText, 40, 8) & vbCrLf)
        sb.Append(FormatTwoColumns($"From: {data.SenderName}", New String("-"c, 40), 40, 8) & vbCrLf)
        sb.Append(FormatTwoColumns(data.SenderAddress, $"**{data.ArticleNumber}**, IVR NO: {data.IVRNumber}", 40, 8) & vbCrLf)

        sb.Append(FormatTwoColumns(combinedRightText, $"From:{data.FromHub}", 40, 8) & vbCrLf)
        If Not data.IsBulkPrint Then
            sb.Append(FormatTwoColumns($"To: {data.ReceiverName}", $"Coll. Amt: {data.TotalAmount:F2}, Wt:{data.Weight}", 40, 8) & vbCrLf)
        Else
            sb.Append(FormatTwoColumns($"To: {data.ReceiverName}", $"Wt:{data.Weight}", 40, 8) & vbCrLf)
        End If
        Dim paymentLine As String = $"P.Mode: {data.PaymentMode}"
        ' Prepaid is compared as text, so only the exact value "0" hides it. Example: PrepaidValue
        ' "50" with PrepaidMode "Cash" gives "P.Mode: Cash, Prepaid: 50 (Cash)".
        If Not String.IsNullOrEmpty(data.PrepaidValue) AndAlso data.PrepaidValue <> "0" Then
            paymentLine += $", Prepaid: {data.PrepaidValue}"
            If Not String.IsNullOrEmpty(data.PrepaidMode) Then
                paymentLine += $" ({data.PrepaidMode})"
            End If
        End If
        sb.Append(FormatTwoColumns(paymentLine, $"Del PO: {data.ReceiverAddress}", 40, 8) & vbCrLf)
        ' Joins POD and website with ", " or uses whichever is present. After defaults both are
        ' non-empty, so this row normally prints, and its empty right side pads to 40 spaces.
        Dim websitePodLine As String = ""
        If Not String.IsNullOrEmpty(data.POD) Then
            websitePodLine += $"POD:{data.POD}"
        End If
        If Not String.IsNullOrEmpty(data.Website) Then
            If websitePodLine.Length > 0 Then
                websitePodLine += $", {data.Website}"
            Else
                websitePodLine = data.Website
            End If
        End If
        If websitePodLine.Length > 0 Then
            sb.Append(FormatTwoColumns(websitePodLine, "", 40, 8) & vbCrLf)
        End If
        ' COD text is trimmed before testing, so " 0 " counts as zero. Example: CODType "COD",
        ' CODValue " 500 " and CODCharge "20" give "COD:500(chg-20)"; a charge of "0" drops the
        ' bracket.
        If Not String.IsNullOrWhiteSpace(data.CODType) AndAlso Not String.IsNullOrWhiteSpace(data.CODValue) AndAlso data.CODValue.Trim() <> "0" Then
            Dim codLine As String = $"{data.CODType}:{data.CODValue.Trim()}"
            If Not String.IsNullOrWhiteSpace(data.CODCharge) AndAlso data.CODCharge.Trim() <> "0" Then
                codLine += $"(chg-{data.CODCharge.Trim()})"
            End If
            sb.Append(FormatTwoColumns(codLine, "", 40, 8) & vbCrLf)
        End If
        ' An insurance row appears when either amount or charge is non-zero text. InsAmount "1000"
        ' with InsCharge "0" gives "Ins.Amt:1000", and both set gives "Ins.Amt:1000 - Ins.Chg:20".
        If (Not String.IsNullOrEmpty(data.InsAmount) AndAlso data.InsAmount <> "0") OrElse
       (Not String.IsNullOrEmpty(data.InsCharge) AndAlso data.InsCharge <> "0") Then
            Dim insuranceLine As String = ""
            If Not String.IsNullOrEmpty(data.InsAmount) AndAlso data.InsAmount <> "0" Then
                insuranceLine += $"Ins.Amt:{data.InsAmount}"
            End If
            If Not String.IsNullOrEmpty(data.InsCharge) AndAlso data.InsCharge <> "0" Then
                If insuranceLine.Length > 0 Then insuranceLine += " - "
                insuranceLine += $"Ins.Chg:{data.InsCharge}"
            End If
            sb.Append(FormatTwoColumns(insuranceLine, "", 40, 8) & vbCrLf)
        End If

        ' Same five blank feed lines that the other receipt builders append.
        For i As Integer = 1 To 5
            sb.Append(vbCrLf)
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Renders the money order receipt with the same text in both columns on every row, apart from
    ''' a trailing comma difference on the receiver and sender rows. Money is shown with two
    ''' decimals. Assumes SetDefaultValuesForMO has run; a null object throws.
    ''' </summary>
    Private Function GenerateMOReceipt(data As MOReceiptData) As String
        Dim sb As New StringBuilder()

        ' Format: Two columns per line in MO format
        ' Line 1: Booking office with pincode
        sb.Append(FormatTwoColumns($"{data.BookingOfficeName} ({data.BkgPincode})", $"{data.BookingOfficeName} ({data.BkgPincode})", 40, 8) & vbCrLf)

        ' Line 2: Date/time with counter number
        sb.Append(FormatTwoColumns($"{data.DateTime:dd/MM/yyyy HH:mm:ss}, Counter No {data.CounterNo}", $"{data.DateTime:dd/MM/yyyy HH:mm:ss}, Counter No {data.CounterNo}", 40, 8) & vbCrLf)

        ' Line 3: MO type and EMO number
        sb.Append(FormatTwoColumns($"MO Type : {data.MOType}, PNR: {data.EmoNum}", $"MO Type : {data.MOType}, PNR: {data.EmoNum}", 40, 8) & vbCrLf)

        ' Line 4: Receiver information
        sb.Append(FormatTwoColumns($"Receiver : {data.ToAddressee}", $"Receiver : {data.ToAddressee},", 40, 8) & vbCrLf)
        sb.Append(FormatTwoColumns($"Address : {data.Address1}", $"Address : {data.Address1}", 40, 8) & vbCrLf)
        sb.Append(FormatTwoColumns($"{data.State} {data.MobileNo} {data.PIN}", $"{data.State} {data.MobileNo} {data.PIN}", 40, 8) & vbCrLf)

        ' Line 5: Sender information  
        sb.Append(FormatTwoColumns($"Sender : {data.SenderAddress1},", $"Sender : {data.SenderAddress1}", 40, 8) & vbCrLf)
        sb.Append(FormatTwoColumns($"Address : {data.Address2},", $"Address : {data.Address2},", 40, 8) & vbCrLf)
        sb.Append(FormatTwoColumns($"{data.CityName}, {data.SenderPIN}", $"{data.CityName}, {data.SenderPIN}", 40, 8) & vbCrLf)

        ' Line 6: Financial details
        sb.Append(FormatTwoColumns($"Val : {data.EmoValue:F2} Comm: {data.EmoComm:F2}", $"Val : {data.EmoValue:F2} Comm: {data.EmoComm:F2}", 40, 8) & vbCrLf)

        ' Line 7: Total and payment mode
        sb.Append(FormatTwoColumns($"Total : {data.TotalAmt:F2}, Payment Mode {data.PaymentMode}", $"Total : {data.TotalAmt:F2}, Payment Mode {data.PaymentMode}", 40, 8) & vbCrLf)

        ' Line 8: Website
        sb.Append(FormatTwoColumns($"Please Visit - {data.IndiaPostWebsite}", $"Please Visit - {data.IndiaPostWebsite}", 40, 8) & vbCrLf)

        ' Add blank lines for dot matrix cutting
        For i As Integer = 1 To 5
            sb.Append(vbCrLf)
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Same in-place defaulting as the other types, but only for the string fields. Amounts and
    ''' taxes are Decimal and stay at whatever the JSON gave, or zero when absent.
    ''' </summary>
    Private Sub SetDefaultValuesForRetail(data As RetailPostData)
        If data Is Nothing Then Return

        ' Set default values for missing fields in Retail data
        If String.IsNullOrEmpty(data.OfficeName) Then data.OfficeName = "UNKNOWN OFFICE"
        If String.IsNullOrEmpty(data.CounterNo) Then data.CounterNo = "12"
        If String.IsNullOrEmpty(data.RetailSerRefNo) Then data.RetailSerRefNo = "NO REF NO"
        If String.IsNullOrEmpty(data.ServiceName) Then data.ServiceName = "UNKNOWN SERVICE"
        If String.IsNullOrEmpty(data.PaymentMode) Then data.PaymentMode = "CA"
        If String.IsNullOrEmpty(data.Website) Then data.Website = "www.indiapost.gov.in"
    End Sub

    ''' <summary>
    ''' Uses narrower 35-character columns with a 12-space gap, so each row that fits is 82
    ''' characters instead of 88. Every amount is formatted with F0, so no fractions appear; for
    ''' example, 12.40 prints as 12.
    ''' </summary>
    Private Function GenerateRetailPostReceipt(data As RetailPostData) As String
        Dim sb As New StringBuilder()

        ' Format: Two columns per line in Retail format
        ' Line 1: Office name
        sb.Append(FormatTwoColumns(data.OfficeName, data.OfficeName, 35, 12) & vbCrLf)

        ' Line 2: Date/time and counter number
        sb.Append(FormatTwoColumns($"{data.DateTime:dd/MM/yyyy HH:mm:ss}-Counter No:{data.CounterNo}", $"{data.DateTime:dd/MM/yyyy HH:mm:ss}-Counter No:{data.CounterNo}", 35, 12) & vbCrLf)

        ' Line 3: Reference number
        sb.Append(FormatTwoColumns($"Retail Ser.-Ref No.{data.RetailSerRefNo}", $"Retail Ser.-Ref No.{data.RetailSerRefNo}", 35, 12) & vbCrLf)

        ' Line 4: Service name
        sb.Append(FormatTwoColumns($"Service-{data.ServiceName}", $"Service-{data.ServiceName}", 35, 12) & vbCrLf)

        ' Line 5: Amount details
        sb.Append(FormatTwoColumns($"Amount:{data.Amount:F0},Comm:{data.Comm:F0},Discount:{data.Discount:F0}", $"Amount:{data.Amount:F0},Comm:{data.Comm:F0},Discount:{data.Discount:F0}", 35, 12) & vbCrLf)

        ' Line 6: Tax details
        sb.Append(FormatTwoColumns($"CGST:{data.CGST:F0},SGST:{data.SGST:F0},IGST:{data.IGST:F0},UTGST:{data.UTGST:F0}", $"CGST:{data.CGST:F0},SGST:{data.SGST:F0},IGST:{data.IGST:F0},UTGST:{data.UTGST:F0}", 35, 12) & vbCrLf)

        ' Line 7: Total and payment mode
        sb.Append(FormatTwoColumns($"Total:{data.Total:F0},Payment Mode: {data.PaymentMode}", $"Total:{data.Total:F0},Payment Mode: {data.PaymentMode}", 35, 12) & vbCrLf)

        ' Line 8: Website
        sb.Append(FormatTwoColumns($"Please visit <{data.Website}>", $"Please visit <{data.Website}>", 35, 12) & vbCrLf)

        ' Add blank lines for dot matrix cutting
        For i As Integer = 1 To 5
            sb.Append(vbCrLf)
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Pads each side to columnWidth and joins them with gapWidth spaces, treating null as empty.
    ''' Text longer than the column is kept whole and shifts the rest of the row right by the
    ''' overflow. With 40/8, left "ABC" becomes 40 characters, then 8 spaces, then the right side
    ''' padded to 40, for 88 in all; a 45-character left pushes the gap to start at position 45.
    ''' </summary>
    Private Function FormatTwoColumns(leftText As String, rightText As String, columnWidth As Integer, gapWidth As Integer) As String
        Dim leftColumn As String = If(leftText, "")
        If leftColumn.Length > columnWidth Then
            leftColumn = leftColumn  ' Don't truncate
        Else
            leftColumn = leftColumn.PadRight(columnWidth)
        End If

        Dim gap As String = New String(" "c, gapWidth)

        Dim rightColumn As String = If(rightText, "")
        If rightColumn.Length > columnWidth Then
            rightColumn = rightColumn  ' Don't truncate
        Else
            rightColumn = rightColumn.PadRight(columnWidth)
        End If

        Return leftColumn & gap & rightColumn
    End Function

    ''' <summary>
    ''' Prepares the output route chosen by _portName. Returns False only when an exception occurs,
    ''' and ExecuteAsync then exits without opening any endpoint. The "COM" test is case-sensitive,
    ''' so "com1" is not opened as serial and later goes to the file-path route.
    ''' </summary>
    Private Function InitializePrinter() As Boolean
        Try
            _logger.LogInformation($"Initializing printer on: {_portName}")

            If _portName.StartsWith("COM") Then
                ' Serial port connection with optimized settings
                serialPort = New SerialPort(_portName, 9600, Parity.None, 8, StopBits.One)
                ' The port runs at 9600 baud, no parity, 8 data bits and one stop bit. A write
                ' that cannot finish within 2 seconds throws, and that surfaces as a failed print
                ' in the calling handler.
                serialPort.WriteTimeout = 2000
                serialPort.ReadTimeout = 2000

                ' Set DTR/RTS for some printers that need handshaking
                serialPort.DtrEnable = True
                serialPort.RtsEnable = True

                serialPort.Open()

                _logger.LogInformation($"Serial port opened: {_portName}")
            ElseIf _portName = "USB" Then
                ' USB direct printing
                _logger.LogInformation("Using USB direct printing mode")
            Else
                ' Parallel port
                _logger.LogInformation($"Using parallel port: {_portName}")
            End If

            Return True
        Catch ex As Exception
            _logger.LogError(ex, $"Failed to initialize printer on: {_portName}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stops the listener first so the pending GetContextAsync in ExecuteAsync fails and its loop
    ''' ends. It then closes the serial port, and only after that lets the base class cancel the
    ''' token and wait for ExecuteAsync. Cleanup errors are logged and do not block the base stop.
    ''' </summary>
    Public Overrides Function StopAsync(ByVal cancellationToken As System.Threading.CancellationToken) As System.Threading.Tasks.Task
        _logger.LogInformation("Receipt Printer Service stopping")
        Try
            If httpListener IsNot Nothing Then
                httpListener.Stop()
            End If
            If Not serialPort Is Nothing AndAlso serialPort.IsOpen Then
                serialPort.Close()
            End If
        Catch ex As Exception
            _logger.LogError(ex, "Error during StopAsync cleanup")
        End Try
        Return MyBase.StopAsync(cancellationToken)
    End Function

    ''' <summary>
    ''' Sends rendered text down one of three routes chosen by _portName, and rethrows any failure
    ''' so the calling handler reports it. With "USB", the spooler is tried first and LPT1 to LPT3
    ''' second, and an exception is raised only if both fail. If the serial port is not open, for
    ''' example after StopAsync closed it, the port name itself is opened as a file and written in
    ''' code page 437.
    ''' </summary>
    Private Sub SendToPrinter(content As String)
        Try
            If _portName = "USB" Then
                ' Use PrintDocument approach
                If Not SendViaPrintDocument(content) Then
                    ' Fallback to LPT if .NET printing fails
                    If Not SendToLPT(content) Then
                        Throw New Exception("All printing methods failed")
                    End If
                End If
            ElseIf Not serialPort Is Nothing AndAlso serialPort.IsOpen Then
                ' Serial port with optimized timing
                serialPort.Write(content)

                ' Single buffer wait only
                Thread.Sleep(200)

                ' Send null terminator if needed
                Try
                    ' The trailing null character is best effort: by this point the receipt text
                    ' has already been written, so a failure here does not fail the job.
                    serialPort.Write(vbNullChar)
                Catch
                    ' Ignore errors on additional writes
                End Try
            Else
                ' Direct write to the configured port
                Using sw As New StreamWriter(_portName, False, System.Text.Encoding.GetEncoding(437))
                    sw.Write(content)
                    sw.Flush()
                End Using
            End If
        Catch ex As Exception
            _logger.LogError(ex, "Error sending to printer")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Prints through the Windows spooler: picks a printer with GetPrinterName, checks that it is
    ''' valid, and draws every line on a single page in an 8.5-point monospaced font. The fixed
    ''' pitch keeps the space padding from FormatTwoColumns aligned. Returns False instead of
    ''' throwing on any failure, so SendToPrinter can fall back to the LPT ports.
    ''' </summary>
    Private Function SendViaPrintDocument(content As String) As Boolean
        Try
            Using printDoc As New PrintDocument()
                ' Get the correct printer name
                Dim printerName = GetPrinterName()
                If String.IsNullOrEmpty(printerName) Then
                    _logger.LogError("No printer name found for PrintDocument")
                    Return False
                End If

                _logger.LogInformation($"Attempting to print to: {printerName}")

                ' Set the printer
                printDoc.PrinterSettings.PrinterName = printerName

                ' Check if printer is valid
                If Not printDoc.PrinterSettings.IsValid Then
                    _logger.LogError($"Printer {printerName} is not valid or not accessible")
                    Return False
                End If

                ' Split content into lines for the print event
                Dim lines = content.Split({vbCrLf}, System.StringSplitOptions.None)

                ' Set up the print event handler
                AddHandler printDoc.PrintPage, Sub(sender, e)
                                                   _logger.LogInformation("PrintPage event triggered - starting to render content")

                                                   ' Draw all lines
                                                   Using courierFont As New Font("Courier New", 8.5F, FontStyle.Regular)
                                                       Dim lineHeight As Single = courierFont.GetHeight(e.Graphics)

                                                       _logger.LogInformation($"Font height: {lineHeight}, rendering {lines.Length} lines")

                                                       For i As Integer = 0 To lines.Length - 1
                                                           If Not String.IsNullOrEmpty(lines(i)) Then
                                                               ' The split on CRLF keeps empty entries, and line i
                                                               ' is drawn at y = i × lineHeight. With a height of
                                                               ' 13.5, the fourth line (i = 3) sits at 40.5, and
                                                               ' empty lines are skipped but still keep their
                                                               ' vertical slot.
                                                               e.Graphics.DrawString(lines(i), courierFont, Brushes.Black, 0, i * lineHeight)
                                                           End If
                                                       Next
                                                   End Using

                                                   ' Important: Set HasMorePages to false to complete the job
                                                   e.HasMorePages = False
                                                   _logger.LogInformation("PrintPage event completed")
                                               End Sub

                ' Start printing
                _logger.LogInformation("Starting print job...")
                ' Any exception from Print or from the page handler is caught below and turned
                ' into False.
                printDoc.Print()
                _logger.LogInformation("Print job sent successfully")

                Return True
            End Using

        Catch ex As Exception
            _logger.LogError(ex, $"Error in SendViaPrintDocument: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tries LPT1, LPT2 and LPT3 in order and returns True at the first one that opens and accepts
    ''' the write. A port that throws is skipped silently; False means none worked.
    ''' </summary>
    Private Function SendToLPT(content As String) As Boolean
        Try
            ' Try multiple LPT ports
            For port As Integer = 1 To 3
                Dim lptPort = $"LPT{port}"
                Try
                    Using sw As New StreamWriter(lptPort, False, System.Text.Encoding.GetEncoding(437))
                        sw.Write(content)
                        sw.Flush()
                    End Using

                    Return True
                Catch
                    ' Continue to next LPT port
                End Try
            Next

            Return False
        Catch ex As Exception
            _logger.LogError(ex, "Error in SendToLPT")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Picks the first installed printer, in the order the system lists them, whose upper-cased
    ''' name contains one of the keywords. With no match it uses the default printer from a fresh
    ''' PrinterSettings, and it returns Nothing when there is none or enumeration fails. Short
    ''' keywords match anywhere in a name, so any printer containing those letters qualifies.
    ''' </summary>
    Private Function GetPrinterName() As String
        Try
            ' First, let's list all available printers for debugging
            _logger.LogInformation("Searching for available printers...")

            For Each printerName As String In PrinterSettings.InstalledPrinters
                _logger.LogInformation($"Found printer: {printerName}")

                ' Look for likely dot matrix printer names
                If printerName.ToUpper().Contains("TVS") OrElse
                   printerName.ToUpper().Contains("EPSON") OrElse
                   printerName.ToUpper().Contains("LX") OrElse
                   printerName.ToUpper().Contains("RECEIPT") OrElse
                   printerName.ToUpper().Contains("DOT") OrElse
                   printerName.ToUpper().Contains("MATRIX") Then
                    _logger.LogInformation($"Selected printer: {printerName}")
                    Return printerName
                End If
            Next

            ' If no dot matrix printer found, try the default printer
            Dim settings As New PrinterSettings()
            If Not String.IsNullOrEmpty(settings.PrinterName) Then
                _logger.LogInformation($"Using default printer: {settings.PrinterName}")
                Return settings.PrinterName
            End If

            _logger.LogWarning("No suitable printer found")
            Return Nothing

        Catch ex As Exception
            _logger.LogError(ex, "Error getting printer name")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens the printer, binds the HTTP listener, then serves requests until cancellation or until
    ''' the listener stops. If InitializePrinter fails, the method simply returns and no endpoint is
    ''' ever opened.
    ''' </summary>
    Protected Overrides Async Function ExecuteAsync(ct As CancellationToken) As Task
        If Not InitializePrinter() Then Return

        httpListener = New HttpListener()
        ' We'll try multiple approaches to bind the listener

        ' First try the preferred URL
        Dim preferredUrl = "http://*:5001/"
        Dim resolvedUrl As String = Nothing

        Try
            httpListener.Prefixes.Add(preferredUrl)
            httpListener.Start()
            resolvedUrl = preferredUrl
            _logger.LogInformation($"Receipt Printer HTTP listener started successfully on {preferredUrl}")
        Catch accessDeniedEx As HttpListenerException When accessDeniedEx.ErrorCode = 5 ' Access denied
            _logger.LogInformation("Access denied for preferred URL, attempting to resolve...")

            ' Close the failed listener
            httpListener.Close()

            ' Check if URL is already reserved
            If Not CheckIfUrlReserved(preferredUrl) Then
                ' Reached only when no reservation matched. If one already exists, reservation is
                ' skipped and control goes straight to the localhost fallback below.
                _logger.LogInformation("URL not reserved, attempting automatic reservation...")

                ' Try to reserve the URL if running as admin
                If IsRunningAsAdmin() Then
                    ' Both branches run the same netsh call with the runas verb and differ only in
                    ' their log text. On success, a new listener is created for the retry.
                    If ReserveUrlNamespace(preferredUrl) Then
                        ' Try again after reservation
                        Try
                            httpListener = New HttpListener()
                            httpListener.Prefixes.Add(preferredUrl)
                            httpListener.Start()
                            resolvedUrl = preferredUrl
                            _logger.LogInformation("Successfully started after URL reservation")
                        Catch ex As Exception
                            _logger.LogWarning($"Still failed after reservation: {ex.Message}")
                        End Try
                    End If
                Else
                    _logger.LogInformation("Not running as administrator, attempting elevation...")
                    If ReserveUrlNamespace(preferredUrl) Then
                        ' Try again after reservation
                        Try
                            httpListener = New HttpListener()
                            httpListener.Prefixes.Add(preferredUrl)
                            httpListener.Start()
                            resolvedUrl = preferredUrl
                            _logger.LogInformation("Successfully started after elevated URL reservation")
                        Catch ex As Exception
                            _logger.LogWarning($"Still failed after elevated reservation: {ex.Message}")
                        End Try
                    End If
                End If
            End If

            ' If we're still not bound, fall back to localhost-only mode
            If resolvedUrl Is Nothing Then
                ' Reached when reservation was skipped or failed. The localhost prefix normally
                ' binds without a reservation, but it limits the service to requests from this
                ' machine.
                _logger.LogInformation("Falling back to localhost-only mode...")
                Try
                    httpListener = New HttpListener()
                    httpListener.Prefixes.Add("http://localhost:5001/")
                    httpListener.Start()
                    resolvedUrl = "http://localhost:5001/"
                    _logger.LogInformation("Started in localhost-only mode")
                    _logger.LogInformation("To enable network access, run the service as administrator")
                Catch finalEx As Exception
                    _logger.LogError($"Even localhost fallback failed: {finalEx.Message}")
                    ' A failure here is rethrown and stops the worker.
                    Throw
                End Try
            End If
        End Try

        If resolvedUrl Is Nothing Then
            Throw New InvalidOperationException("Failed to start HTTP listener")
        End If

        ' Each request is fully handled, including the printer write, before the next one is
        ' accepted. Print jobs therefore never interleave, but a slow printer delays every waiting
        ' request. When StopAsync stops the listener, GetContextAsync throws; the exception is
        ' either swallowed as cancellation or logged, and the IsListening check then ends the
        ' loop.
        While Not ct.IsCancellationRequested AndAlso httpListener.IsListening
            Try
                Dim ctx = Await httpListener.GetContextAsync()
                Await HandleRequestAsync(ctx)
            Catch ex As Exception When ct.IsCancellationRequested
                Exit While
            Catch ex As Exception
                _logger.LogError(ex, "Error in HTTP listener")
            End Try
        End While
    End Function

    ''' <summary>
    ''' Adds permissive cross-origin headers to every response, answers preflight requests with 204,
    ''' reads the whole body in the request's declared encoding, and routes on the lower-cased path.
    ''' The HTTP method is not checked, so GET and POST to a print path behave the same. Every
    ''' branch closes the response through WriteJson.
    ''' </summary>
    Private Async Function HandleRequestAsync(ctx As HttpListenerContext) As Task
        Dim req = ctx.Request, resp = ctx.Response

        ' Add CORS headers to allow requests from the web viewer
        resp.AddHeader("Access-Control-Allow-Origin", "*")
        resp.AddHeader("Access-Control-Allow-Methods", "POST, GET, OPTIONS")
        resp.AddHeader("Access-Control-Allow-Headers", "Content-Type")

        ' Handle preflight OPTIONS request
        If req.HttpMethod = "OPTIONS" Then
            resp.StatusCode = 204
            resp.Close()
            Return
        End If

        Dim body As String = ""
        If req.HasEntityBody Then
            Using sr = New StreamReader(req.InputStream, req.ContentEncoding)
                body = Await sr.ReadToEndAsync()
            End Using
        End If

        Select Case req.Url.AbsolutePath.ToLower()
            Case "/print-receipt"
                Await PrintReceiptAsync(body, resp)
            Case "/print-bulk-receipts"
                Await PrintBulkReceiptsAsync(body, resp)
            Case "/print-consolidation"
                Await PrintConsolidationAsync(body, resp)
            Case "/test"
                ' Test endpoint to verify CORS works
                WriteJson(resp, 200, New With {.success = True, .message = "Service is working!", .timestamp = DateTime.Now})
            Case Else
                WriteJson(resp, 404, New With {.success = False, .message = "Unknown endpoint"})
        End Select
    End Function

    ''' <summary>
    ''' Deserializes a single-print request, fills defaults for the chosen payload, renders it, and
    ''' awaits the print on a pool thread so serial sleeps and blocking writes stay off the
    ''' listener's path. The 200 reply is written only after SendToPrinter returns. Malformed JSON,
    ''' a missing Type, or a payload absent for the chosen type all throw and are answered with 500
    ''' and the exception message.
    ''' </summary>
    Private Async Function PrintReceiptAsync(body As String, resp As HttpListenerResponse) As Task
        Try
            If String.IsNullOrEmpty(body) Then
                WriteJson(resp, 400, New With {.success = False, .message = "Empty request body"})
                Return
            End If

            Dim req = JsonSerializer.Deserialize(Of ReceiptRequest)(body)
            If req Is Nothing Then
                WriteJson(resp, 400, New With {.success = False, .message = "Invalid receipt request"})
                Return
            End If

            Dim content As String = ""
            Dim successMessage As String = ""

            ' Type is matched case-insensitively, so "Speed-Post" selects the first branch. Only
            ' the payload named by Type is read.
            Select Case req.Type.ToLower()
                Case "speed-post"
                    SetDefaultValuesForSpeedPost(req.SpeedPostData)
                    content = GenerateSpeedPostReceipt(req.SpeedPostData)
                    successMessage = "Speed Post receipt printed successfully"
                Case "mo-receipt"
                    SetDefaultValuesForMO(req.MOData)
                    content = GenerateMOReceipt(req.MOData)
                    successMessage = "MO receipt printed successfully"
                Case "retail-post"
                    SetDefaultValuesForRetail(req.RetailData)
                    content = GenerateRetailPostReceipt(req.RetailData)
                    successMessage = "Retail Post receipt printed successfully"
                Case Else
                    WriteJson(resp, 400, New With {.success = False, .message = "Invalid receipt type. Use: speed-post, mo-receipt, or retail-post"})
                    Return
            End Select


            ' Send to printer in background
            Await Task.Run(Sub() SendToPrinter(content))


            _logger.LogInformation($"Receipt printed: {req.Type}")
            WriteJson(resp, 200, New With {.success = True, .message = successMessage})
        Catch ex As Exception
            _logger.LogError(ex, "Error printing receipt")
            WriteJson(resp, 500, New With {.success = False, .message = ex.Message})
        End Try
    End Function

    ''' <summary>
    ''' Prints each Speed Post entry in list order as a bulk receipt, catching failures per entry so
    ''' one bad print does not stop the rest, and answers 200 once the loop finishes. Example: three
    ''' entries where the second fails give "2 of 3 receipts printed successfully", success True,
    ''' printed 2, total 3 and one failures entry. Success is False only when none printed.
    ''' </summary>
    Private Async Function PrintBulkReceiptsAsync(body As String, resp As HttpListenerResponse) As Task
        Try
            If String.IsNullOrEmpty(body) Then
                WriteJson(resp, 400, New With {.success = False, .message = "Empty request body"})
                Return
            End If

            ' Only the first 200 characters of the body are logged; Math.Min keeps Substring in
            ' range for shorter bodies.
            _logger.LogInformation($"Received bulk request body: {body.Substring(0, Math.Min(200, body.Length))}...")

            Dim req = JsonSerializer.Deserialize(Of BulkReceiptRequest)(body)
            If req Is Nothing OrElse req.Receipts Is Nothing OrElse req.Receipts.Count = 0 Then
                WriteJson(resp, 400, New With {.success = False, .message = "Invalid bulk receipt request or no receipts provided"})
                Return
            End If

            _logger.LogInformation($"Bulk request contains {req.Receipts.Count} receipts")

            Dim successCount As Integer = 0
            Dim errors As New List(Of String)()

            ' Process each receipt
            For i As Integer = 0 To req.Receipts.Count - 1
                Dim receipt = req.Receipts(i)
                ' Defaults must run first because they reset IsBulkPrint to False. The flag and
                ' TotalAmount are overwritten afterward, so the bulk layout omits the collected
                ' amount and any client TotalAmount is replaced with Amount.
                SetDefaultValuesForSpeedPost(receipt)

                ' Mark this as a bulk print
                receipt.IsBulkPrint = True

                ' Set bulk-specific defaults
                receipt.TotalAmount = receipt.Amount

                _logger.LogInformation($"Printing receipt {i + 1} of {req.Receipts.Count}: Article={receipt.ArticleNumber}, Sender={receipt.SenderName}, Amount={receipt.Amount}")

                Try
                    Dim content = GenerateSpeedPostReceipt(receipt)

                    ' Send to printer in background
                    Await Task.Run(Sub() SendToPrinter(content))

                    _logger.LogInformation($"Receipt {i + 1} printed successfully: {receipt.ArticleNumber}")
                    successCount += 1

                    ' Minimal delay between bulk prints for printer distinction
                    Await Task.Delay(500) ' 0.5 second delay
                Catch receiptEx As Exception
                    ' A failure skips the pause between prints and records the entry's position,
                    ' article number and message for the response.
                    _logger.LogError(receiptEx, $"Failed to print receipt {i + 1}: {receipt.ArticleNumber}")
                    errors.Add($"Receipt {i + 1} ({receipt.ArticleNumber}): {receiptEx.Message}")
                End Try
            Next

            Dim responseMessage As String
            If errors.Count = 0 Then
                responseMessage = $"All {req.Receipts.Count} receipts printed successfully"
                WriteJson(resp, 200, New With {.success = True, .message = responseMessage, .printed = successCount, .total = req.Receipts.Count})
            Else
                responseMessage = $"{successCount} of {req.Receipts.Count} receipts printed successfully"
                WriteJson(resp, 200, New With {.success = successCount > 0, .message = responseMessage, .printed = successCount, .total = req.Receipts.Count, .failures = errors})
            End If
        Catch ex As Exception
            _logger.LogError(ex, "Error printing bulk receipts")
            WriteJson(resp, 500, New With {.success = False, .message = ex.Message})
        End Try
    End Function

    ''' <summary>
    ''' Prints one consolidation summary with no defaults applied. The inner Try gives render and
    ''' print failures a "Failed to print consolidation" message, while the outer one catches body
    ''' and JSON problems; both answer 500. A JSON body of null deserializes to Nothing and gets
    ''' 400.
    ''' </summary>
    Private Async Function PrintConsolidationAsync(body As String, resp As HttpListenerResponse) As Task
        Try
            If String.IsNullOrEmpty(body) Then
                WriteJson(resp, 400, New With {.success = False, .message = "Empty request body"})
                Return
            End If

            _logger.LogInformation("Received consolidation print request")
            Dim consolidationData = JsonSerializer.Deserialize(Of ConsolidationData)(body)

            If consolidationData Is Nothing Then
                WriteJson(resp, 400, New With {.success = False, .message = "Invalid consolidation data"})
                Return
            End If

            _logger.LogInformation($"Printing consolidation summary for booking: {consolidationData.BookingRefID}")

            Try
                Dim consolidationReceipt As String = GenerateConsolidationReceipt(consolidationData)

                ' Send to printer in background
                Await Task.Run(Sub() SendToPrinter(consolidationReceipt))
                _logger.LogInformation("Consolidation summary printed successfully")
                WriteJson(resp, 200, New With {.success = True, .message = "Consolidation summary printed successfully", .bookingRefID = consolidationData.BookingRefID})
            Catch ex As Exception
                _logger.LogError(ex, $"Failed to print consolidation: {ex.Message}")
                WriteJson(resp, 500, New With {.success = False, .message = $"Failed to print consolidation: {ex.Message}"})
            End Try

        Catch ex As Exception
            _logger.LogError(ex, "Error in consolidation printing")
            WriteJson(resp, 500, New With {.success = False, .message = ex.Message})
        End Try
    End Function
    ''' <summary>
    ''' Serializes the result object with its property names exactly as written. Sets the status,
    ''' content type and exact byte length before writing the body, then closes the response, so the
    ''' response cannot be used after this call.
    ''' </summary>
    Private Sub WriteJson(resp As HttpListenerResponse, statusCode As Integer, data As Object)
        Dim json = JsonSerializer.Serialize(data)
        Dim bytes = Encoding.UTF8.GetBytes(json)
        resp.StatusCode = statusCode
        resp.ContentType = "application/json"
        resp.ContentLength64 = bytes.Length
        resp.OutputStream.Write(bytes, 0, bytes.Length)
        resp.Close()
    End Sub
End Class
