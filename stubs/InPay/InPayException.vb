' Stand-in for nsoftware.InPay's InPayException (InPay): the error its components throw.
Namespace nsoftware.InPay

    Public Class InPayException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
