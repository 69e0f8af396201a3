Imports System.Configuration

' The host program's shared library: the enums, the key/value pair and the settings that
' DaldeNix reads. It sits in the global namespace so that "Imports EasyLinkGlobals" finds it.
Namespace Global.EasyLinkGlobals

    ''' <summary>
    ''' A class rather than a namespace groups the enums, so callers reach them as Enums.Name, as
    ''' example/Program.vb does.
    ''' </summary>
    Public Class Enums

        ''' <summary>
        ''' 0 means "no source", so no member takes it.
        ''' </summary>
        Public Enum JobCreationSource
            ''' <summary>
            ''' DDCNorvoTix is the only member. A value of 0 or any other number still fits the
            ''' type, and ToString on it gives the digits rather than a name.
            ''' </summary>
            DDCNorvoTix = 1
        End Enum

        ''' <summary>
        ''' Approved is the name DigitalReceipt reads for the state GetPaymentGatewayResponse
        ''' sets as TransactionSuccessful (code "0").
        ''' </summary>
        Public Enum PaymentGatewayResponseCode
            ''' <summary>
            ''' Numbering starts at 1, which leaves 0 as unset. The members after Approved count on
            ''' from it, so TransactionDeclined is 2, BankDeclinedTransaction is 3, and so on up to
            ''' Unabletobedetermined at 25.
            ''' </summary>
            TransactionSuccessful = 1
            ''' <summary>
            ''' Approved is an alias, not a new value: the two names compare equal. Which name
            ''' ToString returns for 1 is not fixed, and example/Program.vb prints that text, so
            ''' code should compare values rather than names.
            ''' </summary>
            Approved = TransactionSuccessful
            TransactionDeclined
            BankDeclinedTransaction
            NoReplyFromBank
            ExpiredCard
            InsufficientFunds
            ErrorCommunicatingWithBank
            PaymentServerdetectedanerror
            TransactionTypeNotSupported
            BankdeclinedtransactionDonotcontactBank
            TransactionAborted
            TransactionDeclined_ContacttheBank
            TransactionCancelled
            Deferredtransactionhasbeenreceivedandisawaitingprocessing
            _3_DSecureAuthenticationfailed
            CardSecurityCodeverificationfailed
            ShoppingTransactionLocked
            CardholderisnotenrolledinAuthenticationscheme
            TransactionhasbeenreceivedbythePaymentAdaptorandisbeingprocessed
            TransactionwasnotprocessedReachedlimitofretryattemptsallowed
            DuplicateSessionID
            AddressVerificationFailed
            CardSecurityCodeFailed
            AddressVerificationandCardSecurityCodeFailed
            Unabletobedetermined
        End Enum

        ''' <summary>
        ''' GetCompletionMessage names the states one way and DigitalReceipt another: each pair is
        ''' one value. 0 is no state.
        ''' </summary>
        Public Enum DigitalReceiptCompletionState
            ''' <summary>
            ''' Succeeded to CheckJobIDFailed take 1 to 14 in order. Every later name reuses one of
            ''' these values, so the type has 14 distinct states.
            ''' </summary>
            Succeeded = 1
            Failed
            Duplicated
            PGTransactionNotFound
            PGMultipleTransactionsFound
            UnrecoverableError
            BadSecurityResponse
            CheckAmountFailed
            CheckCommandFailed
            CheckMerchTxnRefFailed
            CheckOrderRefFailed
            CheckTransactionNumberFailed
            CheckVersionFailed
            CheckJobIDFailed
            ''' <summary>
            ''' Each alias needs its explicit "= member". Without it, a name takes the previous
            ''' member plus one; for example, ReceiptFromBogusSource would become 4
            ''' (PGTransactionNotFound) instead of 7.
            ''' </summary>
            DigitalReceiptSuccess = Succeeded
            DigitalReceiptFail = Failed
            OrderAlreadyExecuted = Duplicated
            ReceiptFromBogusSource = BadSecurityResponse
            OtherException = UnrecoverableError
            ''' <summary>
            ''' The ValidationFail names follow the check states out of numeric order:
            ''' ValidationFailInv is CheckOrderRefFailed (11) and ValidationFailMerchant is
            ''' CheckMerchTxnRefFailed (10). PGTransactionNotFound and PGMultipleTransactionsFound
            ''' (4 and 5) have no second name.
            ''' </summary>
            ValidationFailCmd = CheckCommandFailed
            ValidationFailTxnNo = CheckTransactionNumberFailed
            ValidationFailInv = CheckOrderRefFailed
            ValidationFailAmount = CheckAmountFailed
            ValidationFailMerchant = CheckMerchTxnRefFailed
            ValidationFailVersion = CheckVersionFailed
            ValidationFailJobID = CheckJobIDFailed
        End Enum

        ''' <summary>
        ''' This enum also starts at 1, so 0 means no code; Unabletobedetermined ends it at 13.
        ''' </summary>
        Public Enum PaymentGatewayAVSCode
            ExactmatchAddressand9digitZIP_postalcode = 1
            ExactmatchAddressand5digitZIP_postalcode
            ServicenotsupportedoraddressnotverifiedInternationaltransaction
            IssuerdoesnotparticipateinAVSInternationaltransaction
            Addressmatchonly
            _9digitZIP_postalcodematchedAddressnotMatched
            _5digitZIP_postalcodematchedAddressnotMatched
            IssuersystemisunavailableRetry
            Addressunavailableornotverified
            AddressandZIP_postalcodenotprovided
            AddressandZIP_postalcodenotmatched
            AVSnotrequested
            Unabletobedetermined
        End Enum

        ''' <summary>
        ''' Numbering starts at 1 and Unabletobedetermined is 6. The name Unabletobedetermined has a
        ''' different number in each of the three gateway enums, so convert values between these
        ''' types only through their names.
        ''' </summary>
        Public Enum PaymentGatewayCSCCode
            ExactcodematchNone = 1
            MerchanthasindicatedthatCSCisnotpresentonthecardMOTOsituation
            Codenotprocessed
            CardissuerisnotregisteredandOrcertified
            CodeinvalidornotmatchedSecuritycodemismatchNone
            Unabletobedetermined
        End Enum

    End Class

    ''' <summary>
    ''' A plain mutable pair: Key and Value can both be reassigned after construction. Equals and
    ''' GetHashCode are not overridden, so two pairs holding the same key and value are not equal.
    ''' </summary>
    Public Class EasyLinkKVP(Of TKey, TValue)

        Public Sub New(ByVal key As TKey, ByVal value As TValue)
            Me.Key = key
            Me.Value = value
        End Sub

        Public Property Key As TKey
        Public Property Value As TValue

    End Class

    Public Class DatabaseCore

        ''' <summary>
        ''' The host program's connectionStrings entry "EasyBuild".
        ''' </summary>
        Public Shared ReadOnly Property EasyBuild As String
            Get
                ' The value is read afresh on each access. If the host's config lacks the
                ' "EasyBuild" entry, the indexer gives Nothing and reading ConnectionString on it
                ' throws NullReferenceException.
                Return ConfigurationManager.ConnectionStrings("EasyBuild").ConnectionString
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The CRM's settings, from the host program's appSettings.
    ''' </summary>
    Public Class ExternalSettings

        Public Shared ReadOnly Property SalesForceID As String
            Get
                ' AppSettings gives Nothing for a missing key, so each of these four properties
                ' returns Nothing rather than failing when its setting is absent.
                Return ConfigurationManager.AppSettings("SalesForceID")
            End Get
        End Property

        Public Shared ReadOnly Property SalesforcePwd As String
            Get
                Return ConfigurationManager.AppSettings("SalesforcePwd")
            End Get
        End Property

        Public Shared ReadOnly Property SalesForceToken As String
            Get
                Return ConfigurationManager.AppSettings("SalesForceToken")
            End Get
        End Property

        Public Shared ReadOnly Property SalesForceEndpoint As String
            Get
                Return ConfigurationManager.AppSettings("SalesForceEndpoint")
            End Get
        End Property

    End Class

End Namespace
