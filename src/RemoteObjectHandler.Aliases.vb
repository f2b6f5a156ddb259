''' <summary>
''' Other names that the services use for the handler's DAL (d) and Utilities (u).
''' </summary>
Partial Public Class RemoteObjectHandler

    Protected ReadOnly Property getData As DAL
        Get
            Return d
        End Get
    End Property

    Protected ReadOnly Property oData As DAL
        Get
            Return d
        End Get
    End Property

    Protected ReadOnly Property db As DAL
        Get
            Return d
        End Get
    End Property

    Protected ReadOnly Property utils As Utilities
        Get
            Return u
        End Get
    End Property

End Class
