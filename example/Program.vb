Imports DaldeNix
Imports DaldeNix.ANZ
Imports EasyLinkGlobals

' Calls DaldeNix as its host program would: Example.exe JOBNO [GATEWAYCODE]
Module Program

    Sub Main(args() As String)
        ' The job number is required: run with no arguments, args(0) throws
        ' IndexOutOfRangeException before anything is printed.
        Dim jobNo = args(0)
        ExternalServices.Initialize("LIVE")
        Console.WriteLine("IsExternalJob(" & jobNo & "): " & ExternalServices.IsExternalJob(jobNo))
        Console.WriteLine("Dispatch(" & jobNo & "): """ & ExternalServices.Dispatch(jobNo) & """")

        ' With no second argument the code is "0", the code that the Enums comment ties to
        ' TransactionSuccessful.
        Dim code = If(args.Length > 1, args(1), "0")
        Dim response = PaymentGateway.GetPaymentGatewayResponse(code)
        ' Approved is the same value as TransactionSuccessful, so only that status gives
        ' DigitalReceiptSuccess; every other code prints the completion message for
        ' DigitalReceiptFail.
        Dim state = If(response.Code = Enums.PaymentGatewayResponseCode.Approved, Enums.DigitalReceiptCompletionState.DigitalReceiptSuccess, Enums.DigitalReceiptCompletionState.DigitalReceiptFail)
        Console.WriteLine("GetPaymentGatewayResponse(" & code & "): " & response.Code.ToString() & ", " & response.Description)
        Console.WriteLine("GetCompletionMessage: " & PaymentGateway.GetCompletionMessage(state))
    End Sub

End Module
