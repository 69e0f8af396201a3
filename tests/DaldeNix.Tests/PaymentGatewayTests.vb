Imports DaldeNix.ANZ
Imports DaldeNix.BRARETRA
Imports State = EasyLinkGlobals.Enums.DigitalReceiptCompletionState

Public Class PaymentGatewayTests

    <Fact>
    Public Sub ResponseCodeMapsToStatusAndText()
        ' Each code maps to a status enum plus text: "0" is approved, "2" is bank-declined, and
        ' "P" is not approved.
        Dim approved = PaymentGateway.GetPaymentGatewayResponse("0")
        Assert.Equal(Enums.PaymentGatewayResponseCode.Approved, approved.Code)
        Assert.Equal("Transaction Successful", approved.Description)
        Assert.Equal(Enums.PaymentGatewayResponseCode.BankDeclinedTransaction, PaymentGateway.GetPaymentGatewayResponse("2").Code)
        Assert.NotEqual(Enums.PaymentGatewayResponseCode.Approved, PaymentGateway.GetPaymentGatewayResponse("P").Code)
        ' Codes are matched whole, so "00" is not read as "0" and gives "Unable to be determined",
        ' while empty input gives "Unknown".
        Assert.Equal("Unable to be determined", PaymentGateway.GetPaymentGatewayResponse("00").Description)
        Assert.Equal("Unknown", PaymentGateway.GetPaymentGatewayResponse("").Description)
    End Sub

    <Fact>
    Public Sub EachReceiptStateGivesItsTwinsMessage()
        ' Each completion state paired with its message. The loop checks all twelve pairs.
        Dim twins = {
            (State.DigitalReceiptSuccess, "Payment Processed Successfully"),
            (State.DigitalReceiptFail, "Payment could not be processed"),
            (State.OrderAlreadyExecuted, "The digital receipt for this order has already been processed"),
            (State.ReceiptFromBogusSource, "The eGate response failed the security check"),
            (State.OtherException, "An unrecoverable error occurred"),
            (State.ValidationFailCmd, "The command in the receipt does not match the command in the order"),
            (State.ValidationFailTxnNo, "The transaction reference in the receipt does not match the transaction reference in the order"),
            (State.ValidationFailInv, "The order reference in the receipt does not match the order reference in the order"),
            (State.ValidationFailAmount, "The payment amount in the receipt does not match the amount in the order"),
            (State.ValidationFailMerchant, "The merchant in the receipt does not match the merchant in the order"),
            (State.ValidationFailVersion, "The version in the receipt does not match the version in the order"),
            (State.ValidationFailJobID, "The job reference in the receipt does not match the job in the order")}
        For Each twin In twins
            Assert.Equal(twin.Item2, PaymentGateway.GetCompletionMessage(twin.Item1))
        Next
        ' The value 0 cast to the state type maps to "Unknown".
        Assert.Equal("Unknown", PaymentGateway.GetCompletionMessage(CType(0, State)))
    End Sub

    <Fact>
    Public Sub CardAndAcquirerCodesMatchWholeAndExact()
        ' Card codes match exactly, case included: "vc" is undetermined, and empty input is
        ' "Unknown".
        Assert.Equal("Visa Card", PaymentGateway.GetCardType("VC"))
        Assert.Equal("Unable to be determined", PaymentGateway.GetCardType("vc"))
        Assert.Equal("Unknown", PaymentGateway.GetCardType(""))
        Assert.Equal("Approved", PaymentGateway.GetACQResponseDesc("00"))
        Assert.Equal("Expired Card", PaymentGateway.GetACQResponseDesc("54"))
        ' Acquirer codes match the same way, so "0" is not "00".
        Assert.Equal("Unable to be determined", PaymentGateway.GetACQResponseDesc("0"))
        Assert.Equal("Unknown", PaymentGateway.GetACQResponseDesc(""))
    End Sub

    <Fact>
    Public Sub AvsAndCscTellUnsupportedApart()
        ' "S" and the word "Unsupported" map to the same AVS status.
        Assert.Equal(PaymentGateway.GetAVSResponse("S").Code, PaymentGateway.GetAVSResponse("Unsupported").Code)
        Assert.Equal(Enums.PaymentGatewayAVSCode.Addressmatchonly, PaymentGateway.GetAVSResponse("A").Code)
        ' Lowercase "a" is not matched to "A" and falls to undetermined.
        Assert.Equal(Enums.PaymentGatewayAVSCode.Unabletobedetermined, PaymentGateway.GetAVSResponse("a").Code)
        Assert.Equal("Unknown", PaymentGateway.GetAVSResponse("").Description)
        Assert.Equal(Enums.PaymentGatewayCSCCode.ExactcodematchNone, PaymentGateway.GetCSCResponse("M").Code)
        ' For CSC, "Unsupported" gets the undetermined code but its own description, which sets it
        ' apart from an unknown code.
        Dim unsupported = PaymentGateway.GetCSCResponse("Unsupported")
        Assert.Equal(Enums.PaymentGatewayCSCCode.Unabletobedetermined, unsupported.Code)
        Assert.Equal("CSC not supported or there was no CSC data provided", unsupported.Description)
        Assert.Equal("Unknown", PaymentGateway.GetCSCResponse("").Description)
    End Sub

    <Fact>
    Public Sub SignaturesAreUppercaseHexOfTheirEncoding()
        Const abcSha256 = "BA7816BF8F01CFEA414140DE5DAE2223B00361A396177A9CB410FF61F20015AD"
        ' Both SHA-256 helpers give the same uppercase hex for plain ASCII input, and the MD5
        ' helper gives uppercase hex too.
        Assert.Equal(abcSha256, PaymentGateway.GenerateSHA256String("abc"))
        Assert.Equal(abcSha256, PaymentGateway.CreateSHA256Signature("abc"))
        Assert.Equal("900150983CD24FB0D6963F7D28E17F72", PaymentGateway.CreateMD5Signature("abc"))
        ' ASCII turns "é" into "?", UTF-8 keeps it.
        Assert.Equal(PaymentGateway.CreateSHA256Signature("?"), PaymentGateway.CreateSHA256Signature("é"))
        ' The two SHA-256 helpers disagree on "é", so both sides of a signature over non-ASCII
        ' text must use the same helper.
        Assert.NotEqual(PaymentGateway.CreateSHA256Signature("é"), PaymentGateway.GenerateSHA256String("é"))
    End Sub

    <Fact>
    Public Sub BraretraSuccessAndIframeSource()
        ' Successful counts as success and Declined does not.
        Assert.True(BRARETRAPaymentGateway.CheckSuccess(BRARETRAPaymentGateway.SuccessCode.Successful))
        Assert.False(BRARETRAPaymentGateway.CheckSuccess(BRARETRAPaymentGateway.SuccessCode.Declined))
        Dim params As New Dictionary(Of String, String) From {{"claimid", "7"}, {"price", "10"}}
        ' Parameters are appended as a query string in the order they were added, joined by "&",
        ' inside a single-quoted src attribute.
        Assert.Contains("src='pay.aspx?claimid=7&price=10'", BRARETRAPaymentGateway.GetPaymentGatewaySource("pay.aspx", params))
        ' An empty dictionary leaves the bare page, with no "?".
        Assert.Contains("src='pay.aspx'", BRARETRAPaymentGateway.GetPaymentGatewaySource("pay.aspx", New Dictionary(Of String, String)))
        params = New Dictionary(Of String, String) From {{"returnurl", "http://x/done.aspx?job=7&ok='1'"}, {"price", "10"}}
        ' Values are URL-encoded, including ':', '/', '?', '=', '&' and the single quote (%27). A
        ' value therefore cannot close the src attribute or add parameters of its own.
        Assert.Contains("src='pay.aspx?returnurl=http%3A%2F%2Fx%2Fdone.aspx%3Fjob%3D7%26ok%3D%271%27&price=10'", BRARETRAPaymentGateway.GetPaymentGatewaySource("pay.aspx", params))
    End Sub

End Class
