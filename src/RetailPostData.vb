' Holds one retail service transaction as a plain data record with no behavior or validation; each
' JsonPropertyName attribute maps a property to a camel-case key for System.Text.Json
' serialization.
Imports System.Text.Json.Serialization
Public Class RetailPostData

        <JsonPropertyName("officeName")>
        Public Property OfficeName As String

        ''' <summary>
        ''' DateTime is a value type, so if the key is missing on deserialization this stays at
        ''' DateTime.MinValue rather than Nothing.
        ''' </summary>
        <JsonPropertyName("dateTime")>
        Public Property DateTime As DateTime

        <JsonPropertyName("counterNo")>
        Public Property CounterNo As String

        <JsonPropertyName("retailSerRefNo")>
        Public Property RetailSerRefNo As String

        <JsonPropertyName("serviceName")>
        Public Property ServiceName As String

        ''' <summary>
        ''' Amount, Comm, Discount and Total are Doubles, serialized as JSON numbers; Total is not
        ''' computed from the others here.
        ''' </summary>
        <JsonPropertyName("amount")>
        Public Property Amount As Double

        <JsonPropertyName("comm")>
        Public Property Comm As Double

        <JsonPropertyName("discount")>
        Public Property Discount As Double

        ''' <summary>
        ''' The four GST fields are Strings, so they serialize as JSON strings, not numbers.
        ''' </summary>
        <JsonPropertyName("cgst")>
        Public Property CGST As String

        <JsonPropertyName("sgst")>
        Public Property SGST As String

        <JsonPropertyName("igst")>
        Public Property IGST As String

        <JsonPropertyName("utgst")>
        Public Property UTGST As String

        <JsonPropertyName("total")>
        Public Property Total As Double

        <JsonPropertyName("paymentMode")>
        Public Property PaymentMode As String

        <JsonPropertyName("website")>
        Public Property Website As String

        ''' <summary>
        ''' The COD fields are also Strings, including value and charge.
        ''' </summary>
        <JsonPropertyName("codType")>
        Public Property CODType As String

        <JsonPropertyName("codValue")>
        Public Property CODValue As String

        <JsonPropertyName("codCharge")>
        Public Property CODCharge As String

    End Class
