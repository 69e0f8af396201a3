' Turns payment gateway response fields into hash signatures and readable results. Three hashing
' helpers turn a string into an uppercase hexadecimal digest. Five lookups map one raw response
' field each (transaction code, AVS result, CSC result, card code, acquirer code) to an
' enum-and-text pair or to plain text, and a sixth maps a receipt completion state to a message.
' Every function is Shared and reads only its argument, so they can be called in any order and no
' state carries between calls. Each string lookup reports an empty field as "Unknown" and a
' present but unlisted value as "Unable to be determined".
Imports System.Security.Cryptography
Imports System.Text

Namespace ANZ
''' <summary>
''' Holds no fields. Every member is Shared, so the class is used through its name rather than
''' through an instance.
''' </summary>
Public Class PaymentGateway

#Region "Constants"

#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Indicated if a transaction has been Declined, if it was successful, or if it was cancelled
    ''' </summary>
    ''' <remarks>
    ''' Part of the vpc_TxnResponseCode response value. 
    ''' Represented by the first digit of the vpc_TxnResponseCode short response.
    ''' </remarks>
    Public Enum SuccessCode
        ''' <summary>
        ''' Successful is fixed at 1 and the following members count on from it, so Declined is 2
        ''' and Cancelled is 3. The value 0 names no member.
        ''' </summary>
        Successful = 1
        Declined
        Cancelled
    End Enum
#End Region

#Region "Properties"

#End Region

#Region "Functions"

    ''' <summary>
    ''' Creates an MD5 signature for a given rawData string
    ''' </summary>
    ''' <param name="rawData">The string (usually a checksum string) to create a signature from</param>
    ''' <returns>An MD5 signature</returns>
    Protected Friend Shared Function CreateMD5Signature(rawData As String) As String
        Dim hash As Byte()
        ' Encoding.ASCII replaces each character outside 7-bit ASCII with '?', so two inputs that
        ' differ only in such characters hash to the same value. The 16-byte MD5 hash becomes a
        ' 32-character string.
        Dim md5Hasher As MD5 = MD5.Create()
        hash = md5Hasher.ComputeHash(Encoding.ASCII.GetBytes(rawData))
        Dim strHex As String = String.Empty
        For Each hashByte As Byte In hash
            ' Each byte becomes exactly two lowercase hex digits, and the "x2" format keeps the
            ' leading zero, so byte 10 appends "0a". The digits follow the byte order of the hash.
            strHex += hashByte.ToString("x2")
        Next
        ' Because the result is always uppercase, a lowercase signature from elsewhere will only
        ' match through a case-insensitive comparison.
        Return strHex.ToUpper 'matches the required case
    End Function


    ''' <summary>
    ''' Creates a SHA-256 signature for a given rawData string
    ''' </summary>
    ''' <param name="rawData">The string (usually a checksum string) to create a signature from</param>
    ''' <returns>An SHA-256 signature</returns>
    Protected Friend Shared Function CreateSHA256Signature(rawData As String) As String
        Dim hash As Byte()
        ' The same ASCII replacement rule applies as for the MD5 helper. The 32-byte SHA-256 hash
        ' gives a 64-character string.
        Dim sha256Hasher As SHA256 = SHA256.Create()
        hash = sha256Hasher.ComputeHash(Encoding.ASCII.GetBytes(rawData))
        Dim strHex As String = String.Empty
        For Each hashByte As Byte In hash
            strHex += hashByte.ToString("x2")
        Next
        Return strHex.ToUpper 'matches the required case
    End Function


    ''' <summary>
    ''' Returns the same 64-character uppercase digest as CreateSHA256Signature when the input is
    ''' made only of ASCII characters, since UTF-8 and ASCII encode those identically. For other
    ''' characters, UTF-8 emits multi-byte sequences instead of '?', so the two functions then give
    ''' different digests. Unlike the two signature helpers, this one is Public.
    ''' </summary>
    Public Shared Function GenerateSHA256String(
                                    ByVal inputString As String) _
                                    As String

        Dim sha256Hasher As SHA256 = SHA256.Create()
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(inputString)
        Dim hash As Byte() = sha256Hasher.ComputeHash(bytes)

        Dim hexBuilder As New StringBuilder()
        For i As Integer = 0 To hash.Length - 1
            ' The "X2" format writes uppercase directly, so no ToUpper pass is needed; byte 171
            ' appends "AB".
            hexBuilder.Append(hash(i).ToString("X2"))
        Next

        Return hexBuilder.ToString()

    End Function

    ''' <summary>
    ''' Maps the single-character transaction response code to a PaymentGatewayResponse holding an
    ''' enum value and a description. The argument must not be Nothing, because its Length is read
    ''' first. Matching is on the whole string, so "0" gives TransactionSuccessful, while "00" falls
    ''' to Case Else.
    ''' </summary>
    Public Shared Function GetPaymentGatewayResponse(vpc_TxnResponseCode As String) As PaymentGatewayResponse
        'Transaction response codes are populated when validation has been set to "Superficial" in the gateway configuration page. 
        'A string is populated to describe the underlying issue when superficial checks have failed.

        Dim gatewayResponse As PaymentGatewayResponse

        ' An empty string and an unlisted code both carry Unabletobedetermined. Only the text
        ' tells them apart: "Unknown" for empty, "Unable to be determined" for unlisted.
        If vpc_TxnResponseCode.Length > 0 Then 'This field is present in the vpc response

            ' Digits 0 to 9 and the letters A, B, C, D, F, I, L, N, P, R, S, T, U and V each have
            ' their own case. A letter such as E, G, H or M falls to Case Else.
            Select Case vpc_TxnResponseCode
                ' Only "0" is reported as a success. Every other listed code describes a decline,
                ' an error, a pending state or a failed verification.
                Case "0"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.TransactionSuccessful, "Transaction Successful")
                Case "1"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.TransactionDeclined, "Transaction Declined")
                Case "2"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.BankDeclinedTransaction, "Bank Declined Transaction")
                Case "3"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.NoReplyFromBank, "No Reply from Bank")
                Case "4"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.ExpiredCard, "Expired Card")
                Case "5"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.InsufficientFunds, "Insufficient Funds")
                Case "6"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.ErrorCommunicatingWithBank, "Error Communicating with Bank")
                Case "7"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.PaymentServerdetectedanerror, "Payment Server detected an error")
                Case "8"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.TransactionTypeNotSupported, "Transaction Type Not Supported")
                Case "9"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.BankdeclinedtransactionDonotcontactBank, "Bank declined transaction (Do not contact Bank)")
                Case "A"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.TransactionAborted, "Transaction Aborted")
                Case "B"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.TransactionDeclined_ContacttheBank, "Transaction Declined - Contact the Bank")
                Case "C"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.TransactionCancelled, "Transaction Cancelled")
                Case "D"
                    ' "D" and "P" describe transactions still awaiting or under processing rather
                    ' than a final outcome.
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.Deferredtransactionhasbeenreceivedandisawaitingprocessing, "Deferred transaction has been received and is awaiting processing")
                Case "F"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode._3_DSecureAuthenticationfailed, "3-D Secure Authentication failed")

                Case "I"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.CardSecurityCodeverificationfailed, "Card Security Code verification failed")
                Case "L"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.ShoppingTransactionLocked, "Shopping Transaction Locked (Please try the transaction again later)")
                Case "N"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.CardholderisnotenrolledinAuthenticationscheme, "Cardholder is not enrolled in Authentication scheme")
                Case "P"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.TransactionhasbeenreceivedbythePaymentAdaptorandisbeingprocessed, "Transaction has been received by the Payment Adaptor and is being processed")
                Case "R"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.TransactionwasnotprocessedReachedlimitofretryattemptsallowed, "Transaction was not processed - Reached limit of retry attempts allowed")
                Case "S"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.DuplicateSessionID, "Duplicate SessionID")
                Case "T"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.AddressVerificationFailed, "Address Verification Failed")
                Case "U"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.CardSecurityCodeFailed, "Card Security Code Failed")
                Case "V"
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.AddressVerificationandCardSecurityCodeFailed, "Address Verification and Card Security Code Failed")
                Case Else
                    gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.Unabletobedetermined, "Unable to be determined")

            End Select
        Else 'This field was not present in the vpc response
            gatewayResponse = New PaymentGatewayResponse(EasyLinkGlobals.Enums.PaymentGatewayResponseCode.Unabletobedetermined, "Unknown")
        End If

        Return gatewayResponse

    End Function

    ''' <summary>
    ''' Converts a receipt completion state into the sentence shown for it. Each named state has its
    ''' own text. Any other value of the enum, including a number that names no member, returns
    ''' "Unknown". The result is never empty, because every branch overwrites the initial
    ''' String.Empty.
    ''' </summary>
    Public Shared Function GetCompletionMessage(completeState As EasyLinkGlobals.Enums.DigitalReceiptCompletionState) As String
        Dim completionMessage As String = String.Empty

        Select Case completeState
            Case EasyLinkGlobals.Enums.DigitalReceiptCompletionState.Succeeded
                completionMessage = "Payment Processed Successfully"
            Case EasyLinkGlobals.Enums.DigitalReceiptCompletionState.Failed
                completionMessage = "Payment could not be processed"
            Case EasyLinkGlobals.Enums.DigitalReceiptCompletionState.Duplicated
                completionMessage = "The digital receipt for this order has already been processed"
            ' The two PG states describe looking up the transaction at ANZ eGate and finding none
            ' or more than one. The Check states below each describe one field of the receipt that
            ' disagrees with the stored order.
            Case EasyLinkGlobals.Enums.DigitalReceiptCompletionState.PGTransactionNotFound
                completionMessage = "The transaction could not be found in the ANZ eGate system"
            Case EasyLinkGlobals.Enums.DigitalReceiptCompletionState.PGMultipleTransactionsFound
                completionMessage = "ANZ eGate reports that multiple transactions exist for this reference"
            Case EasyLinkGlobals.Enums.DigitalReceiptCompletionState.UnrecoverableError
                completionMessage = "An unrecoverable error occurred"
            Case EasyLinkGlobals.Enums.DigitalReceiptCompletionState.BadSecurityResponse
                completionMessage = "The eGate response failed the security check"
            Case EasyLinkGlobals.Enums.DigitalReceiptCompletionState.CheckAmountFailed
                completionMessage = "The payment amount in the receipt does not match the amount in the order"
            Case EasyLinkGlobals.Enums.DigitalReceiptCompletionState.CheckCommandFailed
                completionMessage = "The command in the receipt does not match the command in the order"
            Case EasyLinkGlobals.Enums.DigitalReceiptCompletionState.CheckMerchTxnRefFailed
                completionMessage = "The merchant in the receipt does not match the merchant in the order"
            Case EasyLinkGlobals.Enums.DigitalReceiptCompletionState.CheckOrderRefFailed
                completionMessage = "The order reference in the receipt does not match the order reference in the order"
            Case EasyLinkGlobals.Enums.DigitalReceiptCompletionState.CheckTransactionNumberFailed
                completionMessage = "The transaction reference in the receipt does not match the transaction reference in the order"
            Case EasyLinkGlobals.Enums.DigitalReceiptCompletionState.CheckVersionFailed
                completionMessage = "The version in the receipt does not match the version in the order"
            Case EasyLinkGlobals.Enums.DigitalReceiptCompletionState.CheckJobIDFailed
                completionMessage = "The job reference in the receipt does not match the job in the order"
            Case Else
                completionMessage = "Unknown"
        End Select

        Return completionMessage

    End Function

    ''' <summary>
    ''' Maps the address verification result code to a PaymentGatewayAVSResponse. Protected Friend
    ''' limits callers to this assembly and to derived classes. Nothing is not accepted, since
    ''' Length is read first.
    ''' </summary>
    Protected Friend Shared Function GetAVSResponse(vpc_AVSResultCode As String) As PaymentGatewayAVSResponse
        'See if there is a response
        Dim avsStatus As PaymentGatewayAVSResponse
        ' An empty code gives Unabletobedetermined with the text "Unknown", so it differs from an
        ' unlisted code only in its description.
        If vpc_AVSResultCode.Length > 0 Then
            ' The literal "Unsupported" is tested before the single-letter codes. It shares the
            ' enum value of "S" but has its own text, so a caller that needs to tell them apart
            ' must compare the description. For example, "S" gives the international-transaction
            ' text, while "Unsupported" gives the no-AVS-data text.
            If vpc_AVSResultCode.Equals("Unsupported") Then
                avsStatus = New PaymentGatewayAVSResponse(EasyLinkGlobals.Enums.PaymentGatewayAVSCode.ServicenotsupportedoraddressnotverifiedInternationaltransaction, "AVS not supported or there was no AVS data provided")
            Else
                ' "X" and "Y" are both exact matches and differ only in 9- versus 5-digit postal
                ' code. "W" and "Z" are the matching pair for a postal-code-only match. Any
                ' unlisted code, for example "B", returns Unabletobedetermined with "Unable to be
                ' determined".
                Select Case vpc_AVSResultCode
                    Case "X"
                        avsStatus = New PaymentGatewayAVSResponse(EasyLinkGlobals.Enums.PaymentGatewayAVSCode.ExactmatchAddressand9digitZIP_postalcode, "Exact match - address and 9 digit ZIP/postal code")
                    Case "Y"
                        avsStatus = New PaymentGatewayAVSResponse(EasyLinkGlobals.Enums.PaymentGatewayAVSCode.ExactmatchAddressand5digitZIP_postalcode, "Exact match - address and 5 digit ZIP/postal code")
                    Case "S"
                        avsStatus = New PaymentGatewayAVSResponse(EasyLinkGlobals.Enums.PaymentGatewayAVSCode.ServicenotsupportedoraddressnotverifiedInternationaltransaction, "Service not supported or address not verified (international transaction)")
                    Case "G"
                        avsStatus = New PaymentGatewayAVSResponse(EasyLinkGlobals.Enums.PaymentGatewayAVSCode.IssuerdoesnotparticipateinAVSInternationaltransaction, "Issuer does not participate in AVS (international transaction)")
                    Case "A"
                        avsStatus = New PaymentGatewayAVSResponse(EasyLinkGlobals.Enums.PaymentGatewayAVSCode.Addressmatchonly, "Address match only")
                    Case "W"
                        avsStatus = New PaymentGatewayAVSResponse(EasyLinkGlobals.Enums.PaymentGatewayAVSCode._9digitZIP_postalcodematchedAddressnotMatched, "9 digit ZIP/postal code matched, Address not Matched")
                    Case "Z"
                        avsStatus = New PaymentGatewayAVSResponse(EasyLinkGlobals.Enums.PaymentGatewayAVSCode._5digitZIP_postalcodematchedAddressnotMatched, "5 digit ZIP/postal code matched, Address not Matched")
                    Case "R"
                        avsStatus = New PaymentGatewayAVSResponse(EasyLinkGlobals.Enums.PaymentGatewayAVSCode.IssuersystemisunavailableRetry, "Issuer system is unavailable")
                    Case "U"
                        avsStatus = New PaymentGatewayAVSResponse(EasyLinkGlobals.Enums.PaymentGatewayAVSCode.Addressunavailableornotverified, "Address unavailable or not verified")
                    Case "E"
                        avsStatus = New PaymentGatewayAVSResponse(EasyLinkGlobals.Enums.PaymentGatewayAVSCode.AddressandZIP_postalcodenotprovided, "Address and ZIP/postal code not provided")
                    Case "N"
                        avsStatus = New PaymentGatewayAVSResponse(EasyLinkGlobals.Enums.PaymentGatewayAVSCode.AddressandZIP_postalcodenotmatched, "Address and ZIP/postal code not matched")
                    ' "0" is the digit zero, not the letter O, and means address verification was
                    ' not requested.
                    Case "0"
                        avsStatus = New PaymentGatewayAVSResponse(EasyLinkGlobals.Enums.PaymentGatewayAVSCode.AVSnotrequested, "AVS not requested")
                    Case Else
                        avsStatus = New PaymentGatewayAVSResponse(EasyLinkGlobals.Enums.PaymentGatewayAVSCode.Unabletobedetermined, "Unable to be determined")
                End Select
            End If
        Else
            'Return the default
            avsStatus = New PaymentGatewayAVSResponse(EasyLinkGlobals.Enums.PaymentGatewayAVSCode.Unabletobedetermined, "Unknown")
        End If

        Return avsStatus
    End Function

    ''' <summary>
    ''' Maps the card security code result to a PaymentGatewayCSCResponse. Among the recognised
    ''' codes, only "M" reports a match. As with the AVS lookup, Nothing is not accepted because
    ''' Length is read first.
    ''' </summary>
    Protected Friend Shared Function GetCSCResponse(vpc_CSCResultCode As String) As PaymentGatewayCSCResponse
        'See if there is a response
        Dim cscStatus As PaymentGatewayCSCResponse
        If vpc_CSCResultCode.Length > 0 Then
            ' "Unsupported" returns Unabletobedetermined, the same enum value as an empty or
            ' unlisted code. The three cases therefore differ only in text: "CSC not supported…",
            ' "Unknown" and "Unable to be determined".
            If vpc_CSCResultCode.Equals("Unsupported") Then
                cscStatus = New PaymentGatewayCSCResponse(EasyLinkGlobals.Enums.PaymentGatewayCSCCode.Unabletobedetermined, "CSC not supported or there was no CSC data provided")
            Else
                ' Five single-letter codes are recognised. "S" records that the merchant declared
                ' no code on the card, which is different from "N", a code that was supplied and
                ' did not match.
                Select Case vpc_CSCResultCode
                    Case "M"
                        cscStatus = New PaymentGatewayCSCResponse(EasyLinkGlobals.Enums.PaymentGatewayCSCCode.ExactcodematchNone, "Exact code match")
                    Case "S"
                        cscStatus = New PaymentGatewayCSCResponse(EasyLinkGlobals.Enums.PaymentGatewayCSCCode.MerchanthasindicatedthatCSCisnotpresentonthecardMOTOsituation, "Merchant has indicated that CSC is not present on the card (MOTO situation)")
                    Case "P"
                        cscStatus = New PaymentGatewayCSCResponse(EasyLinkGlobals.Enums.PaymentGatewayCSCCode.Codenotprocessed, "Code not processed")
                    Case "U"
                        cscStatus = New PaymentGatewayCSCResponse(EasyLinkGlobals.Enums.PaymentGatewayCSCCode.CardissuerisnotregisteredandOrcertified, "Card issuer is not registered and/or certified")
                    Case "N"
                        cscStatus = New PaymentGatewayCSCResponse(EasyLinkGlobals.Enums.PaymentGatewayCSCCode.CodeinvalidornotmatchedSecuritycodemismatchNone, "Code invalid or not matched")
                    Case Else
                        cscStatus = New PaymentGatewayCSCResponse(EasyLinkGlobals.Enums.PaymentGatewayCSCCode.Unabletobedetermined, "Unable to be determined")
                End Select
            End If
        Else
            'Return the default
            cscStatus = New PaymentGatewayCSCResponse(EasyLinkGlobals.Enums.PaymentGatewayCSCCode.Unabletobedetermined, "Unknown")
        End If

        Return cscStatus

    End Function

    ''' <summary>
    ''' Returns a display name for the two-character card code rather than an enum, so callers can
    ''' only compare the text. Five codes are named: for example, "VC" gives "Visa Card" and "MC"
    ''' gives "Mastercard". Any other code gives "Unable to be determined", an empty string gives
    ''' "Unknown", and Nothing is not accepted.
    ''' </summary>
    Public Shared Function GetCardType(vpc_CardCode As String) As String

        'This is a 2 character code             
        'Not all card codes are represented here. Just a select few.
            Dim cardType As String = String.Empty

            If vpc_CardCode.Length > 0 Then
                Select Case vpc_CardCode
                    Case "AE"
                        cardType = "American Express"
                    Case "DC"
                        cardType = "Diners Club"
                    Case "JC"
                        cardType = "JCB Card"
                    Case "MC"
                        cardType = "Mastercard"
                    Case "VC"
                        cardType = "Visa Card"
                    Case Else
                        cardType = "Unable to be determined"
                End Select
            Else
                cardType = "Unknown"
            End If

            Return cardType
    End Function

    ''' <summary>
    ''' Turns the two-digit acquirer response code into text. Codes are matched as whole strings, so
    ''' "5" does not match "05" and returns "Unable to be determined". Only "00" gives "Approved".
    ''' </summary>
    Public Shared Function GetACQResponseDesc(vpc_ACQResponse As String) As String
        Dim acqResponseDesc As String = String.Empty
        ' An empty code returns "Unknown". Nothing is not accepted, since Length is read first.
        If vpc_ACQResponse.Length > 0 Then
            ' Several codes share one text: "01" and "02", "04" and "07", "33" and "54", "34" and
            ' "59", and "36" and "62". The description therefore cannot be mapped back to a single
            ' code.
            Select Case vpc_ACQResponse
                Case "00"
                    acqResponseDesc = "Approved"
                Case "01"
                    acqResponseDesc = "Refer to Card Issuer"
                Case "02"
                    acqResponseDesc = "Refer to Card Issuer"
                Case "03"
                    acqResponseDesc = "Invalid Merchant"
                Case "04"
                    acqResponseDesc = "Pick Up Card"
                Case "05"
                    acqResponseDesc = "Do Not Honor"
                Case "07"
                    acqResponseDesc = "Pick Up Card"
                Case "12"
                    acqResponseDesc = "Invalid Transaction"
                Case "14"
                    acqResponseDesc = "Invalid Card Number (No such Number)"
                Case "15"
                    acqResponseDesc = "No Such Issuer"
                Case "33"
                    acqResponseDesc = "Expired Card"
                Case "34"
                    acqResponseDesc = "Suspected Fraud"
                Case "36"
                    acqResponseDesc = "Restricted Card"
                Case "39"
                    acqResponseDesc = "No Credit Account"
                Case "41"
                    acqResponseDesc = "Card Reported Lost"
                Case "43"
                    acqResponseDesc = "Stolen Card"
                Case "51"
                    acqResponseDesc = "Insufficient Funds"
                Case "54"
                    acqResponseDesc = "Expired Card"
                Case "57"
                    acqResponseDesc = "Transaction Not Permitted"
                Case "59"
                    acqResponseDesc = "Suspected Fraud"
                Case "62"
                    acqResponseDesc = "Restricted Card"
                Case "65"
                    acqResponseDesc = "Exceeds withdrawal frequency limit"
                ' "91" is the only listed code describing a failure to reach the issuer. The other
                ' listed non-"00" codes describe the card, the account or the merchant.
                Case "91"
                    acqResponseDesc = "Cannot Contact Issuer"
                Case Else
                    acqResponseDesc = "Unable to be determined"
            End Select
        Else
            'Return the default
            acqResponseDesc = "Unknown"
        End If

        Return acqResponseDesc

    End Function

#End Region

End Class
End Namespace
