''' <summary>
''' One GPS position sample from a device, with its UTC time and employee number.
''' </summary>
Public Class GpsEntry
	Public Property GpsDataID As Integer
	Public Property DeviceID As Integer
	Public Property TimestampUTC As DateTime
	Public Property EmployeeNumber As Integer
	Public Property Latitude As Decimal
	Public Property Longitude As Decimal
End Class
