' Stand-in for nsoftware.InPay's Cardvalidator (InPay): checks a card number and expiry locally.
Namespace nsoftware.InPay

    Public Class Cardvalidator
        ''' <summary>
        ''' The vendor's licence is not checked.
        ''' </summary>
        Public Property RuntimeLicense As String
        Public Property CardNumber As String
        Public Property CardExpMonth As Integer
        ''' <summary>
        ''' Two digits are read as 20yy.
        ''' </summary>
        Public Property CardExpYear As Integer

        ''' <summary>
        ''' The number must be 12 to 19 digits with a right check digit (Luhn), the month 1 to 12 and
        ''' the expiry month not past; otherwise an InPayException says which.
        ''' </summary>
        Public Sub ValidateCard()
            Dim number As String = If(CardNumber, "")
            If number.Length < 12 OrElse number.Length > 19 OrElse Not number.All(Function(c) c >= "0"c AndAlso c <= "9"c) Then
                Throw New InPayException("The card number must be 12 to 19 digits")
            End If
            Dim sum As Integer = 0
            For i As Integer = 0 To number.Length - 1
                Dim digit As Integer = AscW(number(number.Length - 1 - i)) - AscW("0"c)
                If i Mod 2 = 1 Then digit = If(digit * 2 > 9, digit * 2 - 9, digit * 2)
                sum += digit
            Next
            If sum Mod 10 <> 0 Then Throw New InPayException("The card number's check digit is wrong")
            If CardExpMonth < 1 OrElse CardExpMonth > 12 Then Throw New InPayException("The expiration month must be 1 to 12")
            Dim year As Integer = If(CardExpYear < 100, 2000 + CardExpYear, CardExpYear)
            If New Date(year, CardExpMonth, 1).AddMonths(1) <= Date.Today Then Throw New InPayException("The card has expired")
        End Sub
    End Class

End Namespace
