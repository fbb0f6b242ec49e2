' Models a JSON request body that holds up to ten labelled text entries for a receipt. The outer
' object nests one data object under "genericData", and each keyNameN pairs with keyValueN by
' shared number.
Imports System.Text.Json.Serialization

Public Class GenericReceiptRequest
    ''' <summary>
    ''' If the JSON has no genericData key, deserialization leaves this Nothing.
    ''' </summary>
    <JsonPropertyName("genericData")>
    Public Property GenericData As GenericReceiptData
End Class

Public Class GenericReceiptData

    ''' <summary>
    ''' A name and its value are linked only by their shared digit. Nothing checks that both are
    ''' present, and any key absent from the JSON stays Nothing.
    ''' </summary>
    <JsonPropertyName("keyName1")>
    Public Property KeyName1 As String

    <JsonPropertyName("keyValue1")>
    Public Property KeyValue1 As String

    <JsonPropertyName("keyName2")>
    Public Property KeyName2 As String

    <JsonPropertyName("keyValue2")>
    Public Property KeyValue2 As String

    <JsonPropertyName("keyName3")>
    Public Property KeyName3 As String

    <JsonPropertyName("keyValue3")>
    Public Property KeyValue3 As String

    <JsonPropertyName("keyName4")>
    Public Property KeyName4 As String

    <JsonPropertyName("keyValue4")>
    Public Property KeyValue4 As String

    <JsonPropertyName("keyName5")>
    Public Property KeyName5 As String

    <JsonPropertyName("keyValue5")>
    Public Property KeyValue5 As String

    <JsonPropertyName("keyName6")>
    Public Property KeyName6 As String

    <JsonPropertyName("keyValue6")>
    Public Property KeyValue6 As String

    <JsonPropertyName("keyName7")>
    Public Property KeyName7 As String

    <JsonPropertyName("keyValue7")>
    Public Property KeyValue7 As String

    <JsonPropertyName("keyName8")>
    Public Property KeyName8 As String

    <JsonPropertyName("keyValue8")>
    Public Property KeyValue8 As String

    <JsonPropertyName("keyName9")>
    Public Property KeyName9 As String

    <JsonPropertyName("keyValue9")>
    Public Property KeyValue9 As String

    ''' <summary>
    ''' Ten pairs is a fixed limit. By default, System.Text.Json skips a key such as keyName11
    ''' because no property matches it.
    ''' </summary>
    <JsonPropertyName("keyName10")>
    Public Property KeyName10 As String

    <JsonPropertyName("keyValue10")>
    Public Property KeyValue10 As String

End Class
