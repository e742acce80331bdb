Imports System.Web.Script.Serialization

''' <summary>
''' Describes an order waiting to be delivered: its address, instructions, ordered hook, carton,
''' tray and other counts, priority, group name and whether a signature is required.
''' </summary>
Public Class PendingDelivery
	Public Property PendingDeliveryID As Integer
	Public Property WarehouseID As Integer
	Public Property VehicleID As Integer?
	Public Property VehicleName As String
	Public Property OrderDate As DateTime
	Public Property Priority As Integer
	Public Property CompanyName As String
	Public Property DeliveryAddress As String
	Public Property Instructions As String
	Public Property OrderNumber As String
	Public Property InvoiceNumber As String
	Public Property OrderHookCount As Integer
	Public Property OrderCartonCount As Integer
	Public Property OrderTrayCount As Integer
	Public Property OrderOtherCount As Integer
	Public Property SignatureRequired As Boolean
	Public Property GroupName As String
	''' <summary>
	''' ReadOnly with an initializer, so the list object is fixed at construction and never Nothing,
	''' though items can still be added.
	''' </summary>
	Public ReadOnly Property Items As New List(Of PendingDeliveryItem)
	Public Property Hash As Byte()
End Class
Public Class PendingDeliveryHash
	Public Property ID As Integer
	Public Property Hash As Byte()
End Class
