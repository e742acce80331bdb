''' <summary>
''' Plain holder for one item's full barcode, product EAN and serial number.
''' </summary>
Public Class PendingDeliveryItem
    Public Property FullBarcode As String
    Public Property ProductEAN As String
    Public Property SerialNo As String
End Class
