' Stand-in for nsoftware.InPay's Icharge (InPay): a card sale through a payment gateway. Billing is
' not rebuilt and no gateway is called: every sale is declined unless a test has set Approve.
Namespace nsoftware.InPay

    Public Enum IchargeGateways
        gwAuthorizeNet
        gwPayFlowPro
        gwIATS
    End Enum

    Public Class Icharge
        ''' <summary>
        ''' Only a test sets this, so that the sales it makes itself are approved.
        ''' </summary>
        Public Shared Approve As Boolean

        ''' <summary>
        ''' The vendor's licence is not checked.
        ''' </summary>
        Public Property RuntimeLicense As String
        Public Property Gateway As IchargeGateways
        Public Property GatewayURL As String
        Public Property MerchantLogin As String
        Public Property MerchantPassword As String
        Public Property TransactionAmount As String
        Public Property TransactionDesc As String
        Public Property InvoiceNumber As String
        Public ReadOnly Property Customer As New IchargeCustomer
        Public ReadOnly Property Card As New IchargeCard
        Public ReadOnly Property Response As New IchargeResponse
        Private ReadOnly specialFields As New Specialized.NameValueCollection

        Public Sub AddSpecialField(ByVal name As String, ByVal value As String)
            specialFields.Add(name, value)
        End Sub

        ''' <summary>
        ''' Fills Response with the gateway's own codes: Authorize.Net answers 1 for approved and 2 for
        ''' declined, Payflow Pro and iATS 0 and 12.
        ''' </summary>
        Public Sub Sale()
            Dim authorizeNet As Boolean = Gateway = IchargeGateways.gwAuthorizeNet
            Response.Approved = Approve
            If Approve Then
                Response.Code = If(authorizeNet, "1", "0")
                Response.Text = "Approved"
                Response.ApprovalCode = Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper()
                Response.TransactionId = DateTime.UtcNow.Ticks.ToString()
            Else
                Response.Code = If(authorizeNet, "2", "12")
                Response.Text = "Declined"
                Response.ErrorCode = Response.Code
                Response.ErrorText = "The billing stand-in declines every sale"
            End If
            Response.Data = "RESULT=" & Response.Code & "&RESPMSG=" & Response.Text & "&AMT=" & TransactionAmount
        End Sub
    End Class

    Public Class IchargeCustomer
        Public Property FirstName As String
        Public Property LastName As String
        Public Property Address As String
        Public Property City As String
        Public Property State As String
        Public Property Zip As String
        Public Property Email As String
        Public Property Id As String
        Public Property Phone As String
        Public Property Country As String
    End Class

    Public Class IchargeCard
        Public Property Number As String
        Public Property ExpMonth As Integer
        Public Property ExpYear As Integer
        Public Property CVVData As String
    End Class

    Public Class IchargeResponse
        Public Property Approved As Boolean
        Public Property Code As String
        Public Property Text As String
        Public Property ErrorCode As String
        Public Property ErrorText As String
        Public Property ApprovalCode As String
        Public Property TransactionId As String
        Public Property Data As String
    End Class

End Namespace
