''' <summary>
''' Plain data holders for a device's ID and name, the settings it runs with (GPS intervals,
''' temperature limits, grouping and contractor flags), and the key, password and name used to
''' provision it.
''' </summary>
Public Class Device
	Public Property DeviceID As Integer
	Public Property Name As String
End Class

Public Class DeviceParameters
	Public Property DeviceName As String
	Public Property CompanyName As String
	Public Property GpsSampleInterval As Integer
	Public Property GpsUploadInterval As Integer
	Public Property ContractorMode As Boolean
	Public Property MonitorTemperature As Boolean
	Public Property AlertTemperature As Decimal
	Public Property MaximumTemperature As Decimal
	Public Property EnableDeliveryGrouping As Boolean
End Class

Public Class DeviceProvisionData
	Public Property ApiKey As String
	Public Property ApiPassword As String
	Public Property DeviceName As String
End Class
