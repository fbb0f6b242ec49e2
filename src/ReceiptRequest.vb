' Defines receipt request bodies: a single request names its kind in Type beside three payload
' slots, and a bulk request pairs a list of speed post receipts with one consolidation summary.
Imports System.Text.Json.Serialization

' receipt request model
Public Class ReceiptRequest
    ''' <summary>
    ''' Nothing in this class ties Type to which payload property is filled; unset ones stay
    ''' Nothing.
    ''' </summary>
    <JsonPropertyName("type")>
    Public Property Type As String

    <JsonPropertyName("speedPostData")>
    Public Property SpeedPostData As SpeedPostData

    <JsonPropertyName("moData")>
    Public Property MOData As MOReceiptData

    <JsonPropertyName("retailData")>
    Public Property RetailData As RetailPostData
End Class

Public Class BulkReceiptRequest
    <JsonPropertyName("receipts")>
    Public Property Receipts As List(Of SpeedPostData)

    <JsonPropertyName("consolidation")>
    Public Property Consolidation As ConsolidationData
End Class

Public Class ConsolidationData
    <JsonPropertyName("bookingRefID")>
    Public Property BookingRefID As String

    ''' <summary>
    ''' This count is read as sent and is not derived from Receipts.Count.
    ''' </summary>
    <JsonPropertyName("noOfArticles")>
    Public Property NoOfArticles As Integer

    ''' <summary>
    ''' Integer totals mean that, under default options, a fractional JSON number here fails to
    ''' deserialize.
    ''' </summary>
    <JsonPropertyName("totalBaseTariff")>
    Public Property TotalBaseTariff As Integer

    <JsonPropertyName("totalCGST")>
    Public Property TotalCGST As String

    <JsonPropertyName("totalSGST")>
    Public Property TotalSGST As String

    <JsonPropertyName("totalUTGST")>
    Public Property TotalUTGST As String

    <JsonPropertyName("totalIGST")>
    Public Property TotalIGST As String

    <JsonPropertyName("prepaid")>
    Public Property Prepaid As Integer

    <JsonPropertyName("netAmount")>
    Public Property NetAmount As Integer

    <JsonPropertyName("website")>
    Public Property Website As String
End Class
