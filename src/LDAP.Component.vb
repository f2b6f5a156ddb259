Partial Public Class LDAP

    ''' <summary>
    ''' The IPWorks Ldap component, which the class's own name would otherwise hide (names ignore case).
    ''' </summary>
    Public Class Ldap
        Inherits Global.nsoftware.IPWorks.Ldap
    End Class

End Class
