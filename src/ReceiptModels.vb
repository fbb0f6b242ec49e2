''' <summary>
''' Plain data carriers that the printer service fills from JSON request bodies and renders as
''' fixed-width receipt text. A single-print request names its kind in Type and carries the matching
''' payload, while bulk requests carry a list of Speed Post entries and consolidation summaries are
''' posted on their own. Before rendering, the service fills empty string fields with placeholders
''' in place, so these objects change after deserialization. The service deserializes without
''' options, so JSON property names must match these names exactly, including case.
''' </summary>
Public Class ReceiptRequest
    Public Property Type As String
    Public Property SpeedPostData As SpeedPostData
    Public Property MOData As MOReceiptData
    Public Property RetailData As RetailPostData
End Class

Public Class SpeedPostData
    Public Property OfficeName As String
    Public Property MailType As String
    Public Property ArticleNumber As String
    Public Property DateTime As DateTime
    Public Property Weight As String
    Public Property SenderName As String
    Public Property SenderAddress As String
    Public Property ReceiverName As String
    Public Property ReceiverAddress As String
    Public Property IVRNumber As String
    Public Property PaymentMode As String
    Public Property FromHub As String
    Public Property ToHub As String
    Public Property CounterNumber As String
    Public Property ServiceName As String
    ''' <summary>
    ''' Amount and TotalAmount are Decimal and must arrive as JSON numbers. The tax, prepaid,
    ''' insurance and COD fields are strings and must arrive as JSON strings, because the renderer
    ''' parses or compares them as text.
    ''' </summary>
    Public Property TotalAmount As Decimal
    Public Property Amount As Decimal
    Public Property CGST As String
    Public Property SGST As String
    Public Property IGST As String
    Public Property UTGST As String
    Public Property Website As String

    Public Property PrepaidValue As String
    Public Property PrepaidMode As String
    Public Property InsAmount As String
    Public Property InsCharge As String
    Public Property POD As String
    Public Property CODType As String
    Public Property CODValue As String
    Public Property CODCharge As String

    ''' <summary>
    ''' Whatever the client sends here is overwritten. The default-filling step resets it to False,
    ''' and only the bulk path sets it True afterward, which drops the collected-amount text from
    ''' the receipt.
    ''' </summary>
    Public Property IsBulkPrint As Boolean = False
End Class

''' <summary>
''' Every field is a string that is printed as received, with no defaults applied. Empty tax totals
''' either hide their row or print as 0.
''' </summary>
Public Class ConsolidationData
    Public Property BookingRefID As String
    Public Property NoOfArticles As String
    Public Property TotalBaseTariff As String
    Public Property TotalCGST As String
    Public Property TotalSGST As String
    Public Property TotalIGST As String
    Public Property TotalUTGST As String
    Public Property Prepaid As String
    Public Property NetAmount As String
    Public Property Website As String
End Class

Public Class MOReceiptData
    Public Property BookingOfficeName As String
    Public Property BkgPincode As String
    Public Property DateTime As DateTime
    Public Property CounterNo As String
    Public Property MOType As String
    Public Property EmoNum As String
    Public Property ToAddressee As String
    Public Property Address1 As String
    Public Property State As String
    Public Property MobileNo As String
    Public Property PIN As String
    Public Property SenderAddress1 As String
    Public Property Address2 As String
    Public Property CityName As String
    Public Property SenderPIN As String
    Public Property EmoValue As Decimal
    Public Property EmoComm As Decimal
    Public Property TotalAmt As Decimal
    Public Property PaymentMode As String
    Public Property IndiaPostWebsite As String
End Class

Public Class RetailPostData
    Public Property OfficeName As String
    Public Property CounterNo As String
    Public Property DateTime As DateTime
    Public Property RetailSerRefNo As String
    Public Property ServiceName As String
    Public Property Amount As Decimal
    Public Property Discount As Decimal
    Public Property Comm As Decimal
    Public Property CGST As Decimal
    Public Property SGST As Decimal
    Public Property IGST As Decimal
    Public Property UTGST As Decimal
    Public Property Total As Decimal
    Public Property PaymentMode As String
    Public Property Website As String
End Class

Public Class BulkReceiptRequest
    Public Property Receipts As List(Of SpeedPostData)
End Class
