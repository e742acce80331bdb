''' <summary>
''' A payment type's numeric ID paired with its name.
''' </summary>
Public Class PaymentType
	Public Property PaymentTypeID As Integer
	Public Property Name As String
End Class
