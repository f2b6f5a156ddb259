' Charges a credit card through the InPay Icharge component for one of three gateways, with a
' Cardvalidator check run before the sale. Callers set card, customer and gateway values through
' mostly write-only properties, then call ProcessCharge. ProcessCharge first calls ValidateCharge,
' which checks the fields and also rewrites some of them (first and last name, padded expiry month
' and year). It then copies the fields onto the charge, adds gateway-specific fields and calls
' Sale. An approval stores AuthCode and TransactionID; a failure is passed to u.ErrorAdd, and the
' Boolean result depends only on u.ErrorCount.
Imports nsoftware.InPay

Public Class ChargeMgr

    Private mlCheckKey As Long ' pk linking back to the DB
    Private mlClientKey As Long ' fk into tUserE
    Private msReferenceNumber As String = ""
    Private mdAmount As Double
    Private msCardHolderName As String = ""
    Private msFirstName As String = ""
    Private msLastName As String = ""
    Private msAddress As String = ""
    Private msCity As String = ""
    Private msState As String = ""
    Private msPostalCode As String = ""
    Private msComment As String = ""
    Private msCCNumber As String = ""
    Private msExpMonth As String = ""
    Private msExpYear As String = ""
    Private msCVV As String = ""
    Private msAuthCode As String = ""
    Private msCustomerEmail As String = ""
    Private msCustomerPhone As String = ""
    Private msCustomerCountry As String = ""
    Private msCustomerID As String = ""

    ''' <summary>
    ''' Compared against enumCCProcessors values in both ProcessCharge and ValidateCharge, and also
    ''' assigned to Icharge.Gateway before the gateway-specific branch runs.
    ''' </summary>
    Private mlCCProcessor As Long
    ''' <summary>
    ''' Stays "verisign" unless CCPartner is set or CCLoginID is given in the partner|login form; it
    ''' is sent only when the PayFlow gateway is chosen.
    ''' </summary>
    Private msCCPartner As String = "verisign"
    Private msCCLoginID As String = ""
    Private msCCPassword As String = ""
    Private msCCAltURL As String = ""

    Private msANTranKey As String = ""
    Private msANHashSecret As String = ""

    ''' <summary>
    ''' Only the Authorize.Net and PayFlow branches read this, by switching GatewayURL; the iATS
    ''' branch ignores it.
    ''' </summary>
    Private mbTestMode As Boolean = False
    Private msInvoiceNumber As String = ""
    Private msTransactionID As String = ""
    ''' <summary>
    ''' Stays 0 unless a declined sale gives a code that fails the gateway's success test.
    ''' </summary>
    Private mlResponseCode As Long = 0

    Private u As New Utilities


    Public WriteOnly Property CheckKey() As Long
        Set(ByVal Value As Long)
            mlCheckKey = Value
        End Set
    End Property

    Public WriteOnly Property ClientKey() As Long
        Set(ByVal Value As Long)
            mlClientKey = Value
        End Set
    End Property

    Public WriteOnly Property ReferenceNumber() As String
        Set(ByVal Value As String)
            msReferenceNumber = Value
        End Set
    End Property


    Public WriteOnly Property Amount() As Double
        Set(ByVal Value As Double)
            mdAmount = Value
        End Set
    End Property

    Public WriteOnly Property CardHolderName() As String
        Set(ByVal Value As String)
            msCardHolderName = Value
        End Set
    End Property

    Public WriteOnly Property FirstName() As String
        Set(ByVal Value As String)
            msFirstName = Value
        End Set
    End Property

    Public WriteOnly Property LastName() As String
        Set(ByVal Value As String)
            msLastName = Value
        End Set
    End Property

    Public WriteOnly Property Address() As String
        Set(ByVal Value As String)
            msAddress = Value
        End Set
    End Property

    Public WriteOnly Property City() As String
        Set(ByVal Value As String)
            msCity = Value
        End Set
    End Property

    Public WriteOnly Property State() As String
        Set(ByVal Value As String)
            msState = Value
        End Set
    End Property

    Public WriteOnly Property PostalCode() As String
        Set(ByVal Value As String)
            msPostalCode = Value
        End Set
    End Property

    Public WriteOnly Property Comment() As String
        Set(ByVal Value As String)
            msComment = Value
        End Set
    End Property

    Public WriteOnly Property CCNumber() As String
        Set(ByVal Value As String)
            msCCNumber = Value
        End Set
    End Property
    Public WriteOnly Property ExpMonth() As String
        Set(ByVal Value As String)
            msExpMonth = Value
        End Set
    End Property
    Public WriteOnly Property ExpYear() As String
        Set(ByVal Value As String)
            msExpYear = Value
        End Set
    End Property
    Public WriteOnly Property CVV() As String
        Set(ByVal Value As String)
            msCVV = Value
        End Set
    End Property

    ''' <summary>
    ''' Filled from the gateway's approval code on a successful sale. ValidateCharge rejects any
    ''' non-empty value, so it must be cleared before this instance can charge again.
    ''' </summary>
    Public Property AuthCode() As String
        Get
            Return msAuthCode
        End Get
        Set(ByVal Value As String)
            msAuthCode = Value
        End Set
    End Property

    Public WriteOnly Property CustomerEmail() As String
        Set(ByVal Value As String)
            msCustomerEmail = Value
        End Set
    End Property

    Public WriteOnly Property CustomerPhone() As String
        Set(ByVal Value As String)
            msCustomerPhone = Value
        End Set
    End Property


    Public WriteOnly Property CustomerCountry() As String
        Set(ByVal Value As String)
            msCustomerCountry = Value
        End Set
    End Property

    Public WriteOnly Property CustomerID() As String
        Set(ByVal Value As String)
            msCustomerID = Value
        End Set
    End Property

    Public WriteOnly Property CCProcessor() As Long
        Set(ByVal Value As Long)
            mlCCProcessor = Value
        End Set
    End Property

    Public WriteOnly Property CCLoginID() As String
        Set(ByVal Value As String)
            ' look for the "partner" in the loginID (format "partner|loginID") in case of tUserE.CCLoginID values formatted as partner|loginID
            If InStr(Value, "|") > 0 Then
                ' For "acme|bob" the partner becomes "acme" and the login "bob"; for "a|b|c" only
                ' "a" and "b" are kept. Whichever of CCLoginID or CCPartner is set last decides
                ' the partner.
                msCCPartner = Value.Split(Chr(124))(0)
                msCCLoginID = Value.Split(Chr(124))(1)
            Else
                msCCLoginID = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Overwrites any partner parsed earlier from CCLoginID, and is itself overwritten if CCLoginID
    ''' is later set with a pipe.
    ''' </summary>
    Public WriteOnly Property CCPartner() As String
        Set(ByVal Value As String)
            msCCPartner = Value
        End Set
    End Property
    Public WriteOnly Property CCPassword() As String
        Set(ByVal Value As String)
            msCCPassword = Value
        End Set
    End Property
    Public WriteOnly Property CCAltURL() As String
        Set(ByVal Value As String)
            msCCAltURL = Value
        End Set
    End Property


    Public WriteOnly Property ANTranKey() As String
        Set(ByVal Value As String)
            msANTranKey = Value
        End Set
    End Property
    Public WriteOnly Property ANHashSecret() As String
        Set(ByVal Value As String)
            msANHashSecret = Value
        End Set
    End Property


    Public ReadOnly Property ErrorHTML(Optional ByVal NormalString As Boolean = False) As String
        Get
            Return u.OverrideBlank(u.ErrorGetHTML(NormalString))
        End Get
    End Property

    Public WriteOnly Property TestMode() As Boolean
        Set(ByVal Value As Boolean)
            mbTestMode = Value
        End Set
    End Property
    Public WriteOnly Property InvoiceNumber() As String
        Set(ByVal Value As String)
            msInvoiceNumber = Value
        End Set
    End Property

    Public Property TransactionID() As String
        Get
            Return msTransactionID
        End Get
        Set(ByVal Value As String)
            msTransactionID = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the Long field as a String, so the result is "0" until a declined sale stores a
    ''' code.
    ''' </summary>
    Public ReadOnly Property ResponseCode() As String
        Get
            Return mlResponseCode
        End Get
    End Property

    ''' <summary>
    ''' Returns True only if u.ErrorCount is 0 at the end, so validation, card validation and
    ''' gateway failures all yield False. The Icharge and Cardvalidator instances are created fresh
    ''' on each call.
    ''' </summary>
    Public Function ProcessCharge() As Boolean
        Dim oCharge As New Icharge
        Dim obj As New Cardvalidator

        oCharge.RuntimeLicense = "YOUR_INPAY_RUNTIME_LICENSE"
        obj.RuntimeLicense = oCharge.RuntimeLicense

        With oCharge
            ' Sets the raw processor number first; the Select below replaces it for the three
            ' known processors, and any other value is left as the gateway.
            .Gateway = mlCCProcessor
            .MerchantLogin = msCCLoginID
            .MerchantPassword = msCCPassword

            ' This call must come before the fields below are copied, because it overwrites
            ' msFirstName and msLastName from the card holder name and pads single-digit expiry
            ' values.
            If ValidateCharge() Then
                .Customer.FirstName = msFirstName
                .Customer.LastName = msLastName
                .Customer.Address = msAddress
                .Customer.City = msCity
                .Customer.State = msState
                .Customer.Zip = msPostalCode

                .Card.Number = msCCNumber
                .Card.ExpMonth = msExpMonth
                .Card.ExpYear = msExpYear

                ' The amount is sent as text with two decimals, for example 12.5 becomes "12.50".
                .TransactionAmount = Format(mdAmount, "0.00")
                u.logDebug("Credit card transaction amount: " & mdAmount & ";  Credit card transaction amount with decimal formatting: " & Format(mdAmount, "0.00"))

                .TransactionDesc = msComment

                ' ReferenceNumber goes to the gateway's invoice number, while the InvoiceNumber
                ' property is sent only as the PayFlow Comment2 field.
                .InvoiceNumber = msReferenceNumber

                ' CVV is optional; an empty value leaves CVVData unset.
                If Len(msCVV) > 0 Then
                    .Card.CVVData = msCVV
                End If

                Select Case mlCCProcessor
                    Case enumCCProcessors._AuthorizeDotNet
                        .Gateway = IchargeGateways.gwAuthorizeNet
                        ' Both keys are sent as special fields; ValidateCharge has already
                        ' required them for this processor.
                        .AddSpecialField("x_tran_key", msANTranKey)
                        .AddSpecialField("AIMHashSecret", msANHashSecret)

                        If mbTestMode = True Then
                            .GatewayURL = "https://test.authorize.net/gateway/transact.dll"
                        End If

                    Case enumCCProcessors._VeriSign_PayFlow
                        .Gateway = IchargeGateways.gwPayFlowPro
                        ' The partner is sent only when not empty, and the login is sent again as
                        ' "user".
                        If msCCPartner.Length > 0 Then
                            .AddSpecialField("PARTNER", msCCPartner)
                        End If
                        .AddSpecialField("user", msCCLoginID)
                        .AddSpecialField("Comment2", msInvoiceNumber)

                        If mbTestMode = True Then
                            .GatewayURL = "https://pilot-payflowpro.paypal.com"
                        End If

                    Case enumCCProcessors._iATS
                        .Gateway = IchargeGateways.gwIATS
                        ' These four customer values are sent only for iATS, and ValidateCharge
                        ' requires all of them for that processor.
                        .Customer.Email = msCustomerEmail
                        .Customer.Id = msCustomerID
                        .Customer.Phone = msCustomerPhone
                        .Customer.Country = msCustomerCountry
                End Select

                Try
                    ' The card values are read back from oCharge.Card, so the validator sees the
                    ' expiry month and year after padding. An InPayException here is recorded, and
                    ' that error makes the ErrorCount test below skip Sale.
                    obj.CardNumber = .Card.Number
                    obj.CardExpYear = .Card.ExpYear
                    obj.CardExpMonth = .Card.ExpMonth
                    obj.ValidateCard()
                Catch ex As InPayException
                    u.ErrorAdd("Preauthorization Failed: " & ex.Message)
                End Try

                If u.ErrorCount = 0 Then
                    Try

                        .Sale()

                        ' A decline is recorded only when the response code differs from the
                        ' gateway's success value. If Approved is False but the code equals that
                        ' value, nothing is recorded and the method returns True with AuthCode and
                        ' TransactionID unchanged.
                        If .Response.Approved = False Then

                            Select Case mlCCProcessor
                                Case enumCCProcessors._AuthorizeDotNet
                                    ' Authorize.Net uses 1 as its success code; PayFlow and iATS
                                    ' below use 0.
                                    If CDbl(.Response.Code) <> 1 Then
                                        u.ErrorAdd("Authorization Failed (Authorize.Net):  Code=" & .Response.Code & " - " & .Response.Text & " (" & .Response.ErrorCode & " - " & .Response.ErrorText & ")")
                                        mlResponseCode = CLng(.Response.Code)
                                    End If

                                Case enumCCProcessors._VeriSign_PayFlow
                                    If CDbl(.Response.Code) <> 0 Then
                                        u.ErrorAdd("Authorization Failed (Payflow Pro):  Code=" & .Response.Code & " - " & .Response.Text & " (" & .Response.ErrorCode & " - " & .Response.ErrorText & ")")
                                        mlResponseCode = CLng(.Response.Code)
                                    End If

                                Case enumCCProcessors._iATS
                                    If CDbl(.Response.Code) <> 0 Then
                                        u.ErrorAdd("Authorization Failed (Payflow Link):  Code=" & .Response.Code & " - " & .Response.Text & " (" & .Response.ErrorCode & " - " & .Response.ErrorText & ")")
                                        mlResponseCode = CLng(.Response.Code)
                                    End If
                            End Select

                        Else
                            ' Only an approved sale sets these two values, which callers read back
                            ' through AuthCode and TransactionID.
                            msAuthCode = oCharge.Response.ApprovalCode
                            msTransactionID = oCharge.Response.TransactionId

                        End If

                    Catch ex As InPayException
                        ' Gateway exceptions from Sale are recorded together with the raw response
                        ' data, and the method then returns False.
                        u.ErrorAdd("The Authorization Failed: " & ex.Message & " " & .Response.Data)
                    End Try

                End If



            End If

        End With

        oCharge = Nothing

        If u.ErrorCount = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Always charges through PayFlow Pro with fixed merchant login, password, partner and user,
    ''' and ignores the processor, CCLoginID, CCPassword and CCPartner values. isForAdminSite is not
    ''' read.
    ''' </summary>
    Public Function ProcessCharge(ByVal isForAdminSite As Boolean) As Boolean
        Dim oCharge As New Icharge
        Dim obj As New Cardvalidator

        oCharge.RuntimeLicense = "YOUR_INPAY_RUNTIME_LICENSE"
        obj.RuntimeLicense = oCharge.RuntimeLicense

        With oCharge
            .Gateway = IchargeGateways.gwPayFlowPro
            .MerchantLogin = "YOUR_MERCHANT_LOGIN"
            .MerchantPassword = "YOUR_MERCHANT_PASSWORD"

            ' ValidateCharge still applies checks based on mlCCProcessor, so if that field is set
            ' to Authorize.Net or iATS, those required fields must be set even though this path
            ' uses PayFlow.
            If ValidateCharge() Then
                .Customer.FirstName = msFirstName
                .Customer.LastName = msLastName
                .Customer.Address = msAddress
                .Customer.City = msCity
                .Customer.State = msState
                .Customer.Zip = msPostalCode

                .Card.Number = msCCNumber
                .Card.ExpMonth = msExpMonth
                .Card.ExpYear = msExpYear

                .TransactionAmount = Format(mdAmount, "0.00")
                .TransactionDesc = msComment

                ' Each sale sent by this overload is marked tax exempt with a zero tax amount.
                .AddSpecialField("TAXAMT", "0.00")
                .AddSpecialField("TAXEXEMPT", "Y")
                If Len(msCVV) > 0 Then
                    .Card.CVVData = msCVV
                End If

                .AddSpecialField("PARTNER", "VeriSign")
                .AddSpecialField("USER", "YOUR_PAYFLOW_USER")

                .AddSpecialField("Comment2", msInvoiceNumber)
                If mbTestMode = True Then
                    .GatewayURL = "https://pilot-payflowpro.paypal.com"
                End If


                Try
                    obj.CardNumber = .Card.Number
                    obj.CardExpYear = .Card.ExpYear
                    obj.CardExpMonth = .Card.ExpMonth
                    obj.ValidateCard()
                Catch ex As InPayException
                    u.ErrorAdd("Preauthorization Failed: " & ex.Message)
                End Try

                If u.ErrorCount = 0 Then
                    Try

                        .Sale()

                        If .Response.Approved = False Then
                            ' Same rule as the PayFlow branch in the first overload: a declined
                            ' response counts as a failure only when its code is non-zero.
                            If CDbl(.Response.Code) <> 0 Then
                                u.ErrorAdd("Authorization Failed (Payflow Pro):  Code=" & .Response.Code & " - " & .Response.Text & " (" & .Response.ErrorCode & " - " & .Response.ErrorText & ")")
                                mlResponseCode = CLng(.Response.Code)
                            End If
                        Else
                            msAuthCode = oCharge.Response.ApprovalCode
                            msTransactionID = oCharge.Response.TransactionId
                        End If

                    Catch ex As InPayException
                        u.ErrorAdd("The Authorization Failed: " & ex.Message & " " & .Response.Data)
                    End Try

                End If

            End If

        End With

        oCharge = Nothing

        If u.ErrorCount = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Adds one error for each failed check rather than stopping at the first. The result is True
    ''' only when u.ErrorCount is 0, so any error already counted before this call also makes it
    ''' return False.
    ''' </summary>
    Private Function ValidateCharge() As Boolean

        Dim lnPos As Int16

        ' break card holder name into first/last
        lnPos = InStr(msCardHolderName, " ")
        ' InStr gives the 1-based position of the first space. For "Mary Ann Smith", lnPos is 5,
        ' the first name is "Mary" and the last name is "Ann Smith". A name with no space is
        ' rejected, and the FirstName and LastName values are left as they were.
        If lnPos > 0 Then
            msFirstName = Left(msCardHolderName, lnPos).Trim
            msLastName = Mid(msCardHolderName, lnPos + 1).Trim
        Else
            u.ErrorAdd("The card holder name must have a first and last name")
        End If

        ' Amount
        If mdAmount = 0 Then
            u.ErrorAdd("The amount charged must not be 0")
        End If

        ' Card Holder name
        u.Required(msCardHolderName, "A Card Holder Name is required")

        ' Billing Address
        u.Required(msAddress, "An address is required")

        ' Card holder's postal code   
        u.Required(msPostalCode, "A Zip Code is required")

        ' Card Number - don't validate, because it could be American Express.

        ' Expire month 
        If msExpMonth.Length = 0 Then
            u.ErrorAdd("An expiration month is required")
        Else
            ' For example, "7" becomes "07", "12" passes, "13" is rejected, and "123" is rejected
            ' as too long.
            If u.ValidateNumber(msExpMonth, "") Then
                If msExpMonth.Length = 2 Then
                    If CInt(msExpMonth) > 12 Then
                        u.ErrorAdd("You have entered an invalid expense month")
                    End If
                ElseIf msExpMonth.Length = 1 Then
                    msExpMonth = "0" & msExpMonth
                Else
                    u.ErrorAdd("The expense month number is too large")
                End If
            Else
                u.ErrorAdd("The expiration month contains invalid characters")
            End If
        End If

        ' Expire Year
        If msExpYear.Length = 0 Then
            u.ErrorAdd("An expiration Year is required")
        Else
            ' For example, "5" becomes "05", "27" is kept, and a four-digit year such as "2027" is
            ' rejected as too long.
            If u.ValidateNumber(msExpYear, "") Then
                If msExpYear.Length = 1 Then
                    msExpYear = "0" & msExpYear
                ElseIf msExpYear.Length > 2 Then
                    u.ErrorAdd("The expense Year number is too large")
                End If
            Else
                u.ErrorAdd("The expiration Year contains invalid characters")
            End If
        End If

        ' Auth Code - We should not have one
        If msAuthCode.Length > 0 Then
            ' This stops a second charge on an instance that already holds an approval code from
            ' an earlier successful sale.
            u.ErrorAdd("You can not authorize a charge with an existing authorization code")
        End If

        ' Only Authorize.Net and iATS have extra required fields; PayFlow and any other processor
        ' value add no checks here.
        Select Case mlCCProcessor
            Case enumCCProcessors._AuthorizeDotNet
                u.Required(msANTranKey, "A Transaction Key is required for processing")
                u.Required(msANHashSecret, "A Secret Hash Value is required for processing")

            Case enumCCProcessors._iATS
                u.Required(msCustomerCountry, "A Country is required for the customer")
                u.Required(msCustomerEmail, "An Email is required for the customer")
                u.Required(msCustomerID, "A Customer ID is required")
                u.Required(msCustomerPhone, "A Phone number is required")

        End Select


        If u.ErrorCount > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

End Class
