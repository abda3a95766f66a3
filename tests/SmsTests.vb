Imports IXLAREN.Messaging

' The SMS gateway stand-in that test.sh starts has the accounts acme (credit 10 ILS) and
' SMS_USERNAME (credit 1 ILS), and prices 0.25 ILS to 972 and 0.05 ILS to 1.
Public Class SmsTests

    <Fact>
    Public Sub SendsThroughTheHttpGatewayAndTakesTheCredit()
        Dim sms As New SMS("acme", "Pa55", provider.cardBoardFish)
        Dim before As Double = sms.currentCredit.a
        ' Two comma-separated numbers to prefix 972 make two SMS at 0.25 ILS each, so the credit
        ' should fall by 0.5; the text also carries an ampersand.
        Dim result As smsSendingResult = sms.send("972", "0501234567,0527654321", "Shop", "Your order & more", False, False)
        Assert.Equal(2, result.totalSmsSent)
        Assert.NotEmpty(result.userReference)
        Assert.Equal(before - 0.5, sms.currentCredit.a, 6)
        ' This 200-character send passes True as the fifth argument, and the next assertion
        ' expects the credit to stay where the first send left it.
        sms.send("972", "0501234567", "Shop", New String("x"c, 200), True, False)
        Assert.Equal(before - 0.5, sms.currentCredit.a, 6)
    End Sub

    <Fact>
    Public Sub ReadsTheCreditAndAPrice()
        Dim sms As New SMS("acme", "Pa55", provider.cardBoardFish)
        Assert.EndsWith(" ILS", sms.currentCredit.ToString())
        ' The default indexer takes a country prefix; its a member is the bare price, and ToString
        ' adds the currency.
        Assert.Equal(0.25, sms(972).a)
        Assert.Equal("0.05 ILS", sms(1).ToString())
        Assert.Equal("No price for country 44", Assert.Throws(Of Exception)(Function() sms(44)).Message)
    End Sub

    <Fact>
    Public Sub GivesTheGatewaysErrorForAWrongPassword()
        Dim sms As New SMS("acme", "wrong", provider.cardBoardFish)
        ' Both a credit read and a send surface the gateway's login error text as a plain
        ' Exception.
        Assert.Equal("Wrong user name or password", Assert.Throws(Of Exception)(Function() sms.currentCredit).Message)
        Assert.Equal("Wrong user name or password", Assert.Throws(Of Exception)(Function() sms.send("972", "0501234567", "Shop", "Hi", False, False)).Message)
    End Sub

    <Fact>
    Public Sub SendsThroughTheSoapServiceAndFailsWithoutCredit()
        Dim account As New SMS("SMS_USERNAME", "SMS_PASSWORD", provider.cardBoardFish)
        ' The officeCore send is charged to the SMS_USERNAME account, which the test reads through
        ' cardBoardFish before and after.
        Dim before As Double = account.currentCredit.a
        Dim sms As New SMS("any", "any", provider.officeCore)
        sms.send("972", "0501234567", "Shop", "Hello", False, False)
        Assert.Equal(before - 0.25, New SMS("SMS_USERNAME", "SMS_PASSWORD", provider.cardBoardFish).currentCredit.a, 6)
        ' Four numbers at 0.25 ILS cost 1 ILS, more than the 0.75 left after the first send, so
        ' the service answers Failed.
        Assert.Equal("Failed", Assert.Throws(Of Exception)(Function() sms.send("972", "0501,0502,0503,0504", "Shop", "Hello", False, False)).Message)
    End Sub

    <Fact>
    Public Sub CountsMessagePartsWithinLimits()
        Assert.Equal(0, SMS.getSMSCountForMessage("", False))
        Assert.Equal(1, SMS.getSMSCountForMessage(New String("a"c, 160), False))
        ' Past 160 plain characters a message splits into parts of 153, so 161 needs two parts and
        ' 459 is the most three parts hold.
        Assert.Equal(2, SMS.getSMSCountForMessage(New String("a"c, 161), False))
        Assert.Equal(3, SMS.getSMSCountForMessage(New String("a"c, 459), False))
        Assert.Equal(1, SMS.getSMSCountForMessage(New String("א"c, 70), True))
        ' With True as the second argument a single part holds 70 characters and split parts 67
        ' each, so three parts reach 201.
        Assert.Equal(2, SMS.getSMSCountForMessage(New String("א"c, 71), True))
        Assert.Equal(3, SMS.getSMSCountForMessage(New String("א"c, 201), True))
        ' Three parts is the ceiling: one character over either limit throws instead of returning
        ' 4.
        Assert.Equal("The message is too long to be sent as 3 SMS messages", Assert.Throws(Of Exception)(Function() SMS.getSMSCountForMessage(New String("a"c, 460), False)).Message)
        Assert.Throws(Of Exception)(Function() SMS.getSMSCountForMessage(New String("א"c, 202), True))
    End Sub

    <Fact>
    Public Sub FindsProvidersByLetterWithTheDefaultAsFallback()
        Assert.Equal(provider.officeCore, SMS.providers("O"))
        Assert.Equal(provider.cardBoardFish, SMS.providers("C"))
        Assert.Equal(provider.cardBoardFish, SMS.providers(Nothing))
        Assert.Equal(provider.cardBoardFish, SMS.providers("OC"))
        ' Lookup matches the whole string and its case, so Nothing, "OC" and lowercase "o" all get
        ' the cardBoardFish default.
        Assert.Equal(provider.cardBoardFish, SMS.providers("o"))
    End Sub

    <Fact>
    Public Sub KeepsMinutesToExpireWithinAWeek()
        Dim sms As New SMS("acme", "Pa55", provider.cardBoardFish)
        sms.miutesToExpire = 10080
        sms.miutesToExpire = 0
        Assert.Equal(0, sms.miutesToExpire)
        ' The allowed range is 0 to 10080 minutes inclusive, one week, with separate messages for
        ' values above and below it.
        Assert.Equal("Minutes-to-expire cannot be larger than 10080", Assert.Throws(Of Exception)(Sub() sms.miutesToExpire = 10081).Message)
        Assert.Equal("Minutes-to-expire must be a positive number between 0 and 10080", Assert.Throws(Of Exception)(Sub() sms.miutesToExpire = -1).Message)
    End Sub

End Class
