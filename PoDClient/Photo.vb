' Data holder for one photo: its image bytes, plus who took it, when, and optionally which vehicle
' and where.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Xml.Serialization

Public Class Photo

    Public Property PhotoID() As Integer

    Public Property EmployeeID() As Integer

    Public Property VehicleID() As Nullable(Of Integer)

    Public Property VehicleName() As String

    Public Property TimestampUTC() As Date

    ''' <summary>
    ''' These are nullable, so a missing position stays Nothing rather than zero.
    ''' </summary>
    Public Property Latitude() As Nullable(Of Decimal)

    Public Property Longitude() As Nullable(Of Decimal)

    Public Property ImageData() As Byte()
End Class
