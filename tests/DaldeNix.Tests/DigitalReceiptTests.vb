Imports System.Collections.Specialized
Imports DaldeNix.ANZ
Imports State = EasyLinkGlobals.Enums.DigitalReceiptCompletionState

Public Class DigitalReceiptTests

    ''' <summary>
    ''' The prefix that Receipt hashes with and that DigitalReceipt is given. A different value
    ''' makes the hash check fail, as the "other salt" case shows.
    ''' </summary>
    Private Const Salt As String = "S4LT"

    ''' <summary>
    ''' Logs a digital order and returns its MerchTxnRef.
    ''' </summary>
    Private Function NewOrder() As String
        Dim ref = "M" & Guid.NewGuid().ToString("N").Substring(0, 12)
        ' These values mirror Receipt's defaults (job 42, INV42, 1500, ANZTEST, version 1, pay),
        ' so an unchanged receipt matches the logged order field for field.
        Exec(EasyLinkGlobals.DatabaseCore.EasyBuild, "INSERT INTO PaymentGatewayTransaction (JobID, vpc_Command, vpc_MerchTxnRef, vpc_OrderInfo, vpc_Amount, vpc_Merchant, vpc_Version) VALUES (42, 'pay', @p0, 'INV42', '1500', 'ANZTEST', '1')", ref)
        Return ref
    End Function

    ''' <summary>
    ''' The gateway's receipt for the order, signed as ValidateHash checks it; changes override fields.
    ''' </summary>
    Private Function Receipt(ref As String, ParamArray changes() As String) As NameValueCollection
        Dim q As New NameValueCollection From {
            {"vpc_Command", "pay"}, {"vpc_MerchTxnRef", ref}, {"vpc_OrderInfo", "INV42"}, {"vpc_Amount", "1500"},
            {"vpc_Merchant", "ANZTEST"}, {"vpc_Version", "1"}, {"JobID", "42"}, {"vpc_TxnResponseCode", "0"},
            {"vpc_ReceiptNo", "R" & ref}, {"vpc_Message", "Approved"}, {"vpc_AcqResponseCode", "00"}, {"vpc_Card", "VC"}}
        ' Changes are read as name/value pairs: Receipt(ref, "JobID", "7") sets JobID to 7. An odd
        ' count would index past the end.
        For i = 0 To changes.Length - 1 Step 2
            q(changes(i)) = changes(i + 1)
        Next
        ' The hash input is the salt followed by each field's value in collection order, with no
        ' separators. A replaced key keeps its position, and a new key is appended last.
        Dim signed = Salt
        For Each key As String In q
            signed &= q(key)
        Next
        ' Set after hashing, so the hash is not part of its own input. Any field changed after
        ' this line leaves a receipt whose hash no longer matches.
        q("vpc_SecureHash") = PaymentGateway.GenerateSHA256String(signed)
        Return q
    End Function

    Private Function Logged(ref As String, column As String) As Object
        ' The column name is joined into the SQL text, so pass only fixed names.
        Return Exec(EasyLinkGlobals.DatabaseCore.EasyBuild, "SELECT " & column & " FROM PaymentGatewayTransaction WHERE vpc_MerchTxnRef = @p0", ref)
    End Function

    <Fact>
    Public Sub ApprovedReceiptCompletesTheOrderOnce()
        Dim ref = NewOrder()
        Dim result = New DigitalReceipt(Receipt(ref), Salt).ProcessReceipt()
        Assert.Equal(State.DigitalReceiptSuccess, result)
        Assert.Equal("Payment Processed Successfully", PaymentGateway.GetCompletionMessage(result))
        Assert.Equal("R" & ref, Logged(ref, "ReceiptNo"))
        Assert.Equal("VC", Logged(ref, "CardCode"))
        Assert.True(CBool(Logged(ref, "Validated")))
        Assert.True(CBool(Logged(ref, "Success")))
        Assert.True(CBool(Logged(ref, "DigitallyComplete")))
        ' The same signed receipt sent a second time is refused, so the order is not completed
        ' twice.
        result = New DigitalReceipt(Receipt(ref), Salt).ProcessReceipt()
        Assert.Equal(State.OrderAlreadyExecuted, result)
        Assert.Equal("The digital receipt for this order has already been processed", PaymentGateway.GetCompletionMessage(result))
    End Sub

    <Fact>
    Public Sub DeclinedReceiptIsRecordedAsFailed()
        Dim ref = NewOrder()
        ' A validly signed receipt with a non-zero response code is still marked Validated, but
        ' neither Success nor DigitallyComplete is set.
        Assert.Equal(State.DigitalReceiptFail, New DigitalReceipt(Receipt(ref, "vpc_TxnResponseCode", "2"), Salt).ProcessReceipt())
        Assert.Equal("2", Logged(ref, "ResponseCode"))
        Assert.True(CBool(Logged(ref, "Validated")))
        Assert.False(CBool(Logged(ref, "Success")))
        Assert.False(CBool(Logged(ref, "DigitallyComplete")))
    End Sub

    <Fact>
    Public Sub BadHashAndMismatchedFieldsAreRejected()
        Dim forged = Receipt(NewOrder())
        ' The amount is changed after signing, so the hash check fails first and the result is
        ' ReceiptFromBogusSource, not ValidationFailAmount.
        forged("vpc_Amount") = "1"
        Assert.Equal(State.ReceiptFromBogusSource, New DigitalReceipt(forged, Salt).ProcessReceipt())
        Assert.Equal(State.ReceiptFromBogusSource, New DigitalReceipt(Receipt(NewOrder()), "other salt").ProcessReceipt())
        Dim unsigned = Receipt(NewOrder())
        unsigned.Remove("vpc_SecureHash")
        Assert.Equal(State.ReceiptFromBogusSource, New DigitalReceipt(unsigned, Salt).ProcessReceipt())
        Dim ref = NewOrder()
        ' Here the amount is changed before signing. The hash holds, so the receipt reaches the
        ' comparison with the logged order, and Validated stays false.
        Assert.Equal(State.ValidationFailAmount, New DigitalReceipt(Receipt(ref, "vpc_Amount", "1"), Salt).ProcessReceipt())
        Assert.False(CBool(Logged(ref, "Validated")))
        ' Mismatched JobID and command each get their own state.
        Assert.Equal(State.ValidationFailJobID, New DigitalReceipt(Receipt(NewOrder(), "JobID", "43"), Salt).ProcessReceipt())
        Assert.Equal(State.ValidationFailCmd, New DigitalReceipt(Receipt(NewOrder(), "vpc_Command", "refund"), Salt).ProcessReceipt())
    End Sub

    <Fact>
    Public Sub ReceiptForAnUnknownOrderIsAnError()
        ' A correctly signed receipt whose MerchTxnRef has no logged order ends in OtherException,
        ' not in a validation state.
        Assert.Equal(State.OtherException, New DigitalReceipt(Receipt("no such order"), Salt).ProcessReceipt())
    End Sub

    <Fact>
    Public Sub QueryReceiptChecksItsHashAndTheQueryFieldsAlone()
        Dim ref = NewOrder()
        ' The query path accepts a "query" command and a JobID of 7 against the order's 42, so it
        ' does not compare those fields. It does compare the merchant, as the next assertion
        ' shows.
        Assert.Equal(State.DigitalReceiptSuccess, New DigitalReceipt(Receipt(ref, "vpc_Command", "query", "JobID", "7"), Salt).ProcessReceiptFromQuery())
        Assert.True(CBool(Logged(ref, "DigitallyComplete")))
        Assert.Equal(State.ValidationFailMerchant, New DigitalReceipt(Receipt(NewOrder(), "vpc_Merchant", "X"), Salt).ProcessReceiptFromQuery())
        ref = NewOrder()
        Dim unsigned = Receipt(ref, "vpc_Command", "query")
        unsigned.Remove("vpc_SecureHash")
        ' An unsigned query receipt is rejected and leaves DigitallyComplete unset.
        Assert.Equal(State.ReceiptFromBogusSource, New DigitalReceipt(unsigned, Salt).ProcessReceiptFromQuery())
        Assert.False(CBool(Logged(ref, "DigitallyComplete")))
    End Sub

End Class
