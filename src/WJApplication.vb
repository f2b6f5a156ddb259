''' <summary>
''' The web application (web/Global.asax): on start it keeps the time-zone rules in Application("xmlTimeZones").
''' </summary>
Public Class WJApplication
    Inherits HttpApplication

    Protected Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        Application("xmlTimeZones") = TimeZones.GetXmlTimeZones()
    End Sub

End Class
