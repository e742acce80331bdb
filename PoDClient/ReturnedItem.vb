' Data holders for returns. ReturnedItem records one return with its counts, item list and
' signature. ReturnedItemPhoto holds an image linked to a return through ReturnedItemID.
' ReturnNotesTemplate pairs an ID with a text.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Xml.Serialization

Public Class ReturnedItem

    Public Property ReturnedItemID() As Integer

    Public Property WarehouseID() As Integer

    Public Property EmployeeID() As Integer

    Public Property VehicleID() As Nullable(Of Integer)

    Public Property VehicleName() As String

    Public Property CompanyName() As String

    Public Property InvoiceNumber() As String

    Public Property Notes() As String

    Public Property TimestampUTC() As Date

    Public Property Latitude() As Nullable(Of Decimal)

    Public Property Longitude() As Nullable(Of Decimal)

    ''' <summary>
    ''' Starts as an empty list, so code can add entries to a new instance without creating the list
    ''' first.
    ''' </summary>
    Public Property ReturnedItems() As New List(Of String)

    Public Property ReturnedCartonCount() As Integer

    Public Property ReturnedHookCount() As Integer

    Public Property ReturnedTrayCount() As Integer

    Public Property ReturnedOtherCount() As Integer

    Public Property Signature() As Byte()


End Class

Public Class ReturnedItemPhoto

    Public Property ReturnedItemPhotoID() As Integer

    Public Property ReturnedItemID() As Integer

    ''' <summary>
    ''' Unlike Photo.EmployeeID, this is nullable, so a photo here may have no employee.
    ''' </summary>
    Public Property EmployeeID() As Nullable(Of Integer)

    Public Property VehicleID() As Nullable(Of Integer)

    Public Property VehicleName() As String

    Public Property TimestampUTC() As Date

    Public Property Latitude() As Nullable(Of Decimal)

    Public Property Longitude() As Nullable(Of Decimal)

    Public Property ImageData() As Byte()

End Class

Public Class ReturnNotesTemplate

    Public Property ReturnNotesTemplateID() As Integer

    Public Property Text() As String

End Class
