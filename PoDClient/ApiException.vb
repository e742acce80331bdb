''' <summary>
''' ApiException is the base of a set of exception types, so callers can catch one kind by its type
''' or catch every kind through the base. All constructors are Friend, so only this assembly can
''' create these exceptions.
''' </summary>
Public Class ApiException
    Inherits Exception
    Friend Sub New(strMessage As String)
        MyBase.New(strMessage)
    End Sub
End Class

Public Class ApiExceptionBadRequest
    Inherits ApiException
    Friend Sub New(strMessage As String)
        MyBase.New(strMessage)
    End Sub

End Class

Public Class ApiExceptionInternalServerError
    Inherits ApiException
    ''' <summary>
    ''' Holds extra category text beside the message. It is set once in the constructor and is
    ''' read-only after that.
    ''' </summary>
    Public ReadOnly Property Type As String
    Friend Sub New(strType As String, strMessage As String)
        MyBase.New(strMessage)
        Me.Type = strType
    End Sub

End Class

Public Class ApiExceptionNotFound
    Inherits ApiException
    Friend Sub New(strMessage As String)
        MyBase.New(strMessage)
    End Sub

End Class

Public Class ApiExceptionOther
    Inherits ApiException
    Friend Sub New(strMessage As String)
        MyBase.New(strMessage)
    End Sub

End Class

Public Class ApiExceptionUnauthorized
    Inherits ApiException
    Friend Sub New(strMessage As String)
        MyBase.New(strMessage)
    End Sub
End Class
