''' <summary>
''' Attribute carrying a name set once in its constructor and exposed read-only.
''' </summary>
Public Class ServiceTaskAttribute
    Inherits Attribute

    Private _Name As String
    ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public Sub New(ByVal strName As String)
        _Name = strName
    End Sub
End Class
