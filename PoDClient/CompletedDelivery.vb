Imports System.Web.Script.Serialization
Imports System.Drawing.Imaging

''' <summary>
''' Records one finished delivery against its PendingDeliveryID: who made it, where and when, the
''' counts delivered, hooks given and returned, payments and the signature bytes; nullable fields
''' may be left empty.
''' </summary>
<Serializable()> _
Public Class CompletedDelivery
	Public Property CompletedDeliveryID As Integer
	Public Property PendingDeliveryID As Integer
	Public Property DeviceID As Integer
	Public Property WarehouseID As Integer
	Public Property EmployeeID As Integer
	Public Property VehicleID As Integer?
	Public Property VehicleName As String
	Public Property TimestampUTC As DateTime
	Public Property Latitude As Decimal?
	Public Property Longitude As Decimal?
	''' <summary>
	''' The list is created with the object, so DeliveredItems starts empty rather than Nothing.
	''' </summary>
	Public Property DeliveredItems As New List(Of String)
	Public Property DeliveredCartonCount As Integer
	Public Property DeliveredHookCount As Integer
	Public Property DeliveredTrayCount As Integer
	Public Property DeliveredOtherCount As Integer
	Public Property HooksGiven As Integer
	Public Property HooksReturned As Integer
	Public Property PaymentType As String
	Public Property PaymentAmount As Decimal
	''' <summary>
	''' Under XmlSerializer, each entry is written as a Payment element inside the Payments element.
	''' </summary>
	<Xml.Serialization.XmlArrayItem("Payment")>
	Public Property Payments As New List(Of CompletedDeliveryPayment)
	Public Property AcceptPerson As String
	Public Property Signature As Byte()
	Public Property Temperature As Decimal?
End Class
<Serializable()> _
Public Class CompletedDeliveryPayment
	Public Property PaymentType As String
	Public Property PaymentAmount As Decimal
End Class

''' <summary>
''' A photo taken for a delivery, tied to it by CompletedDeliveryID; EmployeeID is nullable here,
''' unlike on CompletedDelivery.
''' </summary>
Public Class CompletedDeliveryPhoto
	Public Property CompletedDeliveryPhotoID As Integer
	Public Property CompletedDeliveryID As Integer
	Public Property EmployeeID As Integer?
	Public Property VehicleID As Integer?
	Public Property VehicleName As String
	Public Property TimestampUTC As DateTime
	Public Property Latitude As Decimal?
	Public Property Longitude As Decimal?
	Public Property ImageData As Byte()
End Class
