Imports System.Text
Imports nsoftware.InPay

''' <summary>
''' Card charges through the InPay stand-in, which declines every sale unless the test sets
''' Icharge.Approve, and vPayment requests answered by a listener on web.config's vPaymentAddress,
''' logged for users 16001 and 16002.
''' </summary>
Public Class PaymentTests

    ''' <summary>A charge with the address, postal code and hash secret that ValidateCharge also asks for.</summary>
    Private Shared Function Charge(ByVal processor As enumCCProcessors) As ChargeMgr
        ' Every field that validation checks is filled, so each validation case changes a single
        ' field to trip a single rule.
        Dim c As New ChargeMgr
        c.CCProcessor = processor
        c.CCLoginID = "login"
        c.ANTranKey = "key"
        c.ANHashSecret = "secret"
        c.CustomerCountry = "US"
        c.CustomerEmail = "ann@demo.example"
        c.CustomerID = "C16001"
        c.CustomerPhone = "555-0100"
        c.TestMode = True
        c.Amount = 12.5
        ' This number passes the Luhn check digit test; the validation case ending in 2 fails it.
        c.CCNumber = "4111111111111111"
        c.ExpMonth = "7"
        ' Two-digit year; the validation cases show a four-digit "2030" is rejected.
        c.ExpYear = "30"
        c.CardHolderName = "Ann Lee"
        c.Address = "1 Main St"
        c.PostalCode = "94110"
        Return c
    End Function

    ''' <summary>
    ''' Each processor value must report its own response code and gateway label when declined.
    ''' </summary>
    <Theory>
    <InlineData(enumCCProcessors._AuthorizeDotNet, "2", "Authorization Failed (Authorize.Net):  Code=2 - Declined")>
    <InlineData(enumCCProcessors._VeriSign_PayFlow, "12", "Authorization Failed (Payflow Pro):  Code=12 - Declined")>
    <InlineData(enumCCProcessors._iATS, "12", "Authorization Failed (Payflow Link):  Code=12 - Declined")>
    Public Sub EachGatewayReportsTheDecline(ByVal processor As enumCCProcessors, ByVal code As String, ByVal message As String)
        Dim c As ChargeMgr = Charge(processor)
        Assert.False(c.ProcessCharge())
        Assert.Equal(code, c.ResponseCode)
        Assert.StartsWith(message, c.ErrorHTML(True))
        ' A declined sale leaves both the auth code and the transaction ID empty.
        Assert.Equal("", c.AuthCode)
        Assert.Equal("", c.TransactionID)
    End Sub

    <Fact>
    Public Sub AnApprovedSaleGivesAuthCodeAndTransactionIDAndChargesOnce()
        ' Approve is shared across tests, so it is reset in Finally to keep later tests declining
        ' even if an assert fails.
        Icharge.Approve = True
        Try
            Dim c As ChargeMgr = Charge(enumCCProcessors._AuthorizeDotNet)
            Assert.True(c.ProcessCharge())
            Assert.NotEmpty(c.AuthCode)
            Assert.NotEmpty(c.TransactionID)
            Assert.Equal("0", c.ResponseCode)
            ' A second ProcessCharge on the same ChargeMgr is refused because an auth code is
            ' already set, so one object charges at most once.
            Assert.False(c.ProcessCharge())
            Assert.Equal("You can not authorize a charge with an existing authorization code", c.ErrorHTML(True))
        Finally
            Icharge.Approve = False
        End Try
    End Sub

    ''' <summary>The admin site's charge goes to Payflow Pro whatever the processor set.</summary>
    <Fact>
    Public Sub AdminSiteChargeReportsThePayflowDecline()
        Dim c As ChargeMgr = Charge(enumCCProcessors._AuthorizeDotNet)
        c.Amount = 99
        ' Passing True takes the admin site path, which reports code 12 even though another
        ' processor is set.
        Assert.False(c.ProcessCharge(True))
        Assert.Equal("12", c.ResponseCode)
        Assert.StartsWith("Authorization Failed (Payflow Pro):  Code=12 - Declined", c.ErrorHTML(True))
    End Sub

    ''' <summary>Each stops before the sale (ResponseCode stays 0) with the code's own message.</summary>
    <Theory>
    <InlineData("CardHolderName", "Ann", "The card holder name must have a first and last name")>
    <InlineData("ExpMonth", "13", "You have entered an invalid expense month")>
    <InlineData("ExpMonth", "123", "The expense month number is too large")>
    <InlineData("ExpYear", "2030", "The expense Year number is too large")>
    <InlineData("ExpYear", "3O", "The expiration Year contains invalid characters")>
    <InlineData("ANHashSecret", "", "A Secret Hash Value is required for processing")>
    <InlineData("CCNumber", "4111111111111112", "Preauthorization Failed: The card number's check digit is wrong")>
    Public Sub ValidationStopsTheChargeBeforeTheGateway(ByVal field As String, ByVal value As String, ByVal message As String)
        Dim c As ChargeMgr = Charge(enumCCProcessors._AuthorizeDotNet)
        ' CallByName with CallType.Let sets the property named by the test data, so one theory
        ' covers every field.
        CallByName(c, field, CallType.Let, value)
        Assert.False(c.ProcessCharge())
        Assert.Equal("0", c.ResponseCode)
        Assert.Equal(message, c.ErrorHTML(True))
    End Sub

    ''' <summary>Runs post while the vPayment listener answers one request with reply; payload is that request's decrypted QS.</summary>
    Private Shared Function Answer(ByVal reply As String, ByVal post As Func(Of Object), ByRef payload As String) As Object
        ' The web context is set up before Utilities reads vPaymentAddress.
        WebContext(registered:=False)
        Dim u As New Utilities
        Using listener As New Net.HttpListener
            ' Only the scheme, host and port of the setting are kept, so a request to any path on
            ' that address reaches the listener.
            listener.Prefixes.Add(New Uri(u.GetAppSetting("vPaymentAddress")).GetLeftPart(UriPartial.Authority) & "/")
            listener.Start()
            ' The task answers exactly one request with reply and hands back that request's raw QS
            ' query value.
            Dim serve As Threading.Tasks.Task(Of String) = Threading.Tasks.Task.Run(Function()
                                                                                        Dim c As Net.HttpListenerContext = listener.GetContext()
                                                                                        Dim body As Byte() = Encoding.UTF8.GetBytes(reply)
                                                                                        c.Response.OutputStream.Write(body, 0, body.Length)
                                                                                        c.Response.Close()
                                                                                        Return c.Request.QueryString("QS")
                                                                                    End Function)
            ' post runs on the test thread while the task waits for the request.
            Dim result As Object = post()
            ' The wait is capped at 10 seconds, so a post that never calls the service fails the
            ' test instead of hanging it.
            Assert.True(serve.Wait(10000), "No request reached the vPayment listener")
            payload = u.Decrypt(serve.Result, True, True)
            Return result
        End Using
    End Function

    <Fact>
    Public Sub vPaymentCardRequestIsLoggedAndReportsTheDecline()
        Sql("DELETE FROM tVPaymentLog WHERE UserKey = 16001")
        Dim declined As String = "{""hasError"":true,""errorMessage"":""Declined""}"
        Dim payload As String = Nothing
        Dim r As vPaymentResponse = Answer(declined, Function() New Functions().vPaymentPost(Functions.vPaymentMethod.VCard_CreateCard, "tok", New Hashtable From {{"Amount", "25.00"}}, 16001), payload)
        Assert.True(r.hasError)
        Assert.Equal("Declined", r.errorMessage)
        ' The decrypted payload is pipe-separated key=value pairs: service, method, the token,
        ' each Hashtable entry, then "a=".
        Assert.StartsWith("service=vc|m=CreateCard|AuthToken=tok|Amount=25.00|a=", payload)
        ' The token appears again, encrypted, after the first "x" that follows "|a="; decrypting
        ' from the character after that "x" gives "tok" back.
        Assert.Equal("tok", New Utilities().Decrypt(payload.Substring(payload.IndexOf("x"c, payload.IndexOf("|a=")) + 1), True, True))
        ' The log keeps the service's raw JSON reply as the Response.
        Assert.Equal(declined, Scalar("SELECT Response FROM tVPaymentLog WHERE UserKey = 16001 AND Method = 'CreateCard'"))
    End Sub

    <Fact>
    Public Sub AnAnsweredTokenAndCardComeBackDecrypted()
        Dim u As New Utilities
        Dim payload As String = Nothing
        ' The service sends the token encrypted, and vPaymentGetAuthToken returns it decrypted.
        Dim token As String = Answer("{""authToken"":""" & u.Encrypt("T16", True, True) & """}", Function() New Functions().vPaymentGetAuthToken("ann", "pw", 16001), payload)
        Assert.Equal("T16", token)
        Assert.StartsWith("service=vc|m=GetAuthToken|", payload)
        Assert.Contains("|UserID=ann|", payload)
        ' The account number and CCV arrive encrypted and are decrypted into the response, while
        ' the month and year strings become the numbers 11 and 2031.
        Dim card As vPaymentResponse = Answer("{""hasError"":false,""accountNumber"":""" & u.Encrypt("4000123412341234", True, True) & """,""CCV"":""" & u.Encrypt("321", True, True) & """,""expMonth"":""11"",""expYear"":""2031""}",
                                              Function() New Functions().vPaymentPost(Functions.vPaymentMethod.VCard_CreateCard, token, New Hashtable, 16001), payload)
        Assert.False(card.hasError)
        Assert.Equal("4000123412341234", card.accountNumber)
        Assert.Equal("321", card.CCV)
        Assert.Equal(11, card.expMonth)
        Assert.Equal(2031, card.expYear)
    End Sub

    <Fact>
    Public Sub AnUnreachableServiceIsReportedAsAnErrorAndLeavesTheRequestLogged()
        Sql("DELETE FROM tVPaymentLog WHERE UserKey = 16002")
        WebContext(registered:=False)
        ' No listener is running in this test, so the post cannot reach the service and reports
        ' the generic error.
        Dim r As vPaymentResponse = New Functions().vPaymentPost(Functions.vPaymentMethod.PreAuth, "pool", "sender", New Hashtable, 16002)
        Assert.Equal("Error processing vPayment", r.errorMessage)
        ' The log row is written before the request is sent, so with no answer its Response stays
        ' NULL.
        Dim qs As Object = Scalar("SELECT QS FROM tVPaymentLog WHERE UserKey = 16002 AND Method = 'PreAuth' AND Response IS NULL")
        ' QS is stored encrypted, and for PreAuth it starts with m= instead of service=.
        Assert.StartsWith("m=PreAuth|CardPoolID=pool|SenderID=sender|a=", New Utilities().Decrypt(qs, True, True))
    End Sub

End Class
