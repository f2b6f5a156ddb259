Partial Public Class LDAPS

    ''' <summary>
    ''' The IPWorks SSL Ldaps component, which the class's own name would otherwise hide (names ignore case).
    ''' </summary>
    Public Class Ldaps
        Inherits Global.nsoftware.IPWorksSSL.Ldaps
    End Class

End Class
