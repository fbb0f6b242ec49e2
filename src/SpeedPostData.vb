' Describes one speed post article receipt, used both as the single-request payload and as each
' entry of a bulk request's list. Only Amount and TotalAmount are numeric and DateTime is a date;
' weight, taxes, insurance, prepaid and COD figures travel as strings, so under default
' System.Text.Json options a bare JSON number will not bind to them.
Imports System.Text.Json.Serialization

' speed post model
Public Class SpeedPostData
    <JsonPropertyName("officeName")>
    Public Property OfficeName As String

    <JsonPropertyName("dateTime")>
    Public Property DateTime As Date

    <JsonPropertyName("serviceName")>
    Public Property ServiceName As String

    <JsonPropertyName("articleNumber")>
    Public Property ArticleNumber As String

    <JsonPropertyName("mailType")>
    Public Property MailType As String

    <JsonPropertyName("weight")>
    Public Property Weight As String

    ''' <summary>
    ''' A missing "amount" or "totalAmount" key deserializes as 0, not Nothing, because Double is a
    ''' value type.
    ''' </summary>
    <JsonPropertyName("amount")>
    Public Property Amount As Double

    <JsonPropertyName("cgst")>
    Public Property CGST As String

    <JsonPropertyName("sgst")>
    Public Property SGST As String

    <JsonPropertyName("totalAmount")>
    Public Property TotalAmount As Double

    <JsonPropertyName("senderName")>
    Public Property SenderName As String

    <JsonPropertyName("senderAddress")>
    Public Property SenderAddress As String

    <JsonPropertyName("receiverName")>
    Public Property ReceiverName As String

    <JsonPropertyName("receiverAddress")>
    Public Property ReceiverAddress As String

    <JsonPropertyName("counterNumber")>
    Public Property CounterNumber As String

    <JsonPropertyName("ivrNumber")>
    Public Property IVRNumber As String

    <JsonPropertyName("paymentMode")>
    Public Property PaymentMode As String

    <JsonPropertyName("fromHub")>
    Public Property FromHub As String

    <JsonPropertyName("toHub")>
    Public Property ToHub As String

    <JsonPropertyName("prepaidValue")>
    Public Property PrepaidValue As String

    <JsonPropertyName("prepaidMode")>
    Public Property PrepaidMode As String

    <JsonPropertyName("insAmount")>
    Public Property InsAmount As String

    <JsonPropertyName("insCharge")>
    Public Property InsCharge As String

    <JsonPropertyName("pod")>
    Public Property POD As String

    <JsonPropertyName("website")>
    Public Property Website As String

    ''' <summary>
    ''' Unlike MOReceiptData, where COD value and charge are Double, these are strings, so the two
    ''' classes cannot share COD handling without conversion.
    ''' </summary>
    <JsonPropertyName("codType")>
    Public Property CODType As String

    <JsonPropertyName("codValue")>
    Public Property CODValue As String

    <JsonPropertyName("codCharge")>
    Public Property CODCharge As String

    <JsonPropertyName("igst")>
    Public Property IGST As String

    <JsonPropertyName("utgst")>
    Public Property UTGST As String

    ''' <summary>
    ''' This is the only snake_case key in the class; an absent key leaves IsBulkPrint False.
    ''' </summary>
    <JsonPropertyName("is_bulk_print")>
    Public Property IsBulkPrint As Boolean
End Class
