' Holds the money-order receipt fields that System.Text.Json reads from or writes to the "moData"
' object of a receipt request, with each JsonPropertyName attribute fixing the exact JSON key.
Imports System.Text.Json.Serialization

Public Class MOReceiptData
    <JsonPropertyName("bookingOfficeName")>
    Public Property BookingOfficeName As String

    ''' <summary>
    ''' The JSON key differs from the property name here and at pnr, pincode and indiapostWebsite,
    ''' so a property can be renamed without touching the JSON, but the attribute string must stay
    ''' as the other side sends it.
    ''' </summary>
    <JsonPropertyName("bookingPincode")>
    Public Property BkgPincode As String

    ''' <summary>
    ''' Under default serializer options this expects an ISO 8601 date-time string.
    ''' </summary>
    <JsonPropertyName("dateTime")>
    Public Property DateTime As Date

    <JsonPropertyName("counterNo")>
    Public Property CounterNo As String

    <JsonPropertyName("moType")>
    Public Property MOType As String

    <JsonPropertyName("pnr")>
    Public Property EmoNum As String

    <JsonPropertyName("toAddressee")>
    Public Property ToAddressee As String

    <JsonPropertyName("address1")>
    Public Property Address1 As String

    <JsonPropertyName("state")>
    Public Property State As String

    <JsonPropertyName("mobileNo")>
    Public Property MobileNo As String

    <JsonPropertyName("pincode")>
    Public Property PIN As String

    <JsonPropertyName("address2")>
    Public Property Address2 As String

    <JsonPropertyName("senderAddress1")>
    Public Property SenderAddress1 As String

    <JsonPropertyName("cityName")>
    Public Property CityName As String

    <JsonPropertyName("senderPin")>
    Public Property SenderPIN As String

    ''' <summary>
    ''' Amounts are Double, so a missing key leaves 0 rather than Nothing, while the tax fields
    ''' below are strings and default to Nothing.
    ''' </summary>
    <JsonPropertyName("emoValue")>
    Public Property EmoValue As Double

    <JsonPropertyName("emoComm")>
    Public Property EmoComm As Double

    <JsonPropertyName("totalAmt")>
    Public Property TotalAmt As Double

    <JsonPropertyName("paymentMode")>
    Public Property PaymentMode As String

    <JsonPropertyName("indiapostWebsite")>
    Public Property IndiaPostWebsite As String

    <JsonPropertyName("codType")>
    Public Property CODType As String

    <JsonPropertyName("codValue")>
    Public Property CODValue As Double

    <JsonPropertyName("codCharge")>
    Public Property CODCharge As Double

    <JsonPropertyName("igst")>
    Public Property IGST As String

    <JsonPropertyName("utgst")>
    Public Property UTGST As String
End Class
