Imports com.TheSilentGroup.Fluorine

''' <summary>
''' One answer of the Box API: the JSON body and the HTTP status.
''' </summary>
Public Class BoxResponse
    ''' <summary>
    ''' Never Nothing: callers index it even when no body came back.
    ''' </summary>
    Public resp As ASObject
    Public statusCode As Integer

    Public Sub New(ByVal resp As ASObject, ByVal statusCode As Integer)
        Me.resp = If(resp, New ASObject)
        Me.statusCode = statusCode
    End Sub

    Public ReadOnly Property unauthorized As Boolean
        Get
            Return statusCode = 401
        End Get
    End Property

    ''' <summary>
    ''' A 401 is not counted here: callers test unauthorized separately and retry with a new token.
    ''' </summary>
    Public ReadOnly Property hasError As Boolean
        Get
            Return statusCode >= 300 AndAlso Not unauthorized
        End Get
    End Property
End Class
