' Two simple classes, each pairing an integer ID with a name.
Imports System.Web.UI.WebControls

Public Class Vehicle

    Public Property VehicleID() As Integer

    Public Property Name() As String

End Class

Public Class Warehouse

    Public Property WarehouseID() As Integer

    Public Property Name() As String

End Class
