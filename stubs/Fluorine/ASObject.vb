' Stand-in for com.TheSilentGroup.Fluorine.ASObject (the Flash remoting gateway's object type):
' a case-sensitive Hashtable whose indexer gives Nothing for a missing key.
Namespace com.TheSilentGroup.Fluorine
    Public Class ASObject
        Inherits Hashtable
    End Class
End Namespace
