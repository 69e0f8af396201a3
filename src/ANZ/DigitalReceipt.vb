Imports System.Data.SqlClient
Imports System.Web
Imports EasyLinkGlobals


Namespace ANZ
Public Class DigitalReceipt

    Private mResponseFieldList As System.Collections.Specialized.NameValueCollection
    Private mSalt As String
    Private mDO As DigitalOrder
    Private mIsSecure As Boolean
    Private mIsValid As Boolean
    Private mIsSuccessful As Boolean

    Protected Friend ReadOnly Property ReceiptNo As String
        Get

            Return mResponseFieldList("vpc_ReceiptNo")

        End Get
    End Property

    Public Sub New(ByVal queryString As System.Collections.Specialized.NameValueCollection, ByVal hashSalt As String)

        mResponseFieldList = queryString
        mSalt = hashSalt
        mIsSecure = False
        mIsSuccessful = False
        mIsValid = False


    End Sub

    Public Function ProcessReceipt() As Enums.DigitalReceiptCompletionState

        Try

            'Retrieve original unaltered DO from transaction log (for processing) using Transaction No.
            'this variable will be checked later to determine if this is new digital order or a second callback on an existing one.
            'the second callback will result in Load() returning True and putting us in the BOOLEAN IF logic below.
            mDO = New DigitalOrder(mResponseFieldList("vpc_MerchTxnRef"))
            If mDO.Load Then

                'Digital Order is already marked Digitally_Complete.
                Return Enums.DigitalReceiptCompletionState.OrderAlreadyExecuted

            Else

                'Get the response back to check the hash.
                mIsSecure = ValidateHash()
                If mIsSecure Then

                    'Validate order matches response on identifying fields - JobID in eGate and unique ref for financial institution.
                    mIsValid = ValidateDO()
                    If mIsValid Then

                        'Success/Fail includes point of no return - Customer credit card is charged, PO_ENQ created, EDSWF PO/PS or SO/SS fires.
                        mIsSuccessful = ProcessDR()
                        If mIsSuccessful Then

                            'DR success: Flag digital order as DIGITALLY_COMPLETE. Update transaction record to show success/fail, validate, success with Processed Digital Receipt data. 
                            'Save processed DR data to DR table
                            UpdateTransRecordWithDR()

                            Return Enums.DigitalReceiptCompletionState.DigitalReceiptSuccess
                        Else

                            'Update transaction record to show success/fail, validate, success with Processed Digital Receipt data and save to transaction log. 
                            'Showing that BACK END Processing has FAILED - Customer credit card IS CHARGED, but EDSWF did not run to completion!
                            'Request a manual transaction through eGate to complete transaction.
                            'Save processed (but incomplete) DR data to DR table
                            'Later in the day, similar logic to Transaction recovery will process there failed transaction on a per second basis.
                            UpdateTransRecordWithDR()

                            'FAIL because couldn't process the digital receipt:
                            Return Enums.DigitalReceiptCompletionState.DigitalReceiptFail
                        End If

                    Else

                        'Update transaction record to show success/fail, validate, success with Processed Digital Receipt data and save to transaction log. 
                        'Showing that BACK END Processing has FAILED - Customer credit card IS CHARGED, but EDSWF did not fire at all as response check failed
                        'Request a manual transaction through eGate to complete transaction.
                        'Save processed (but incomplete) DR data to DR table
                        'Later in the day, similar logic to Transaction recovery will process there failed transaction on a per second basis.
                        UpdateTransRecordWithDR()


                        'Populate Failure reason based on first field to have failed validation:
                        'FAIL because validation of the DO to DR failed overall in some way.
                        Return GetValidationFailReason()
                    End If

                Else

                    'Update transaction record to show success/fail, validate, success with Processed Digital Receipt data and save to transaction log. 
                    'Showing that BACK END Processing has FAILED - Customer credit card IS CHARGED, but EDSWF did not fire at all as response check failed
                    'Request a manual transaction through eGate to complete transaction.
                    'Save processed (but incomplete) DR data to DR table
                    'Later in the day, similar logic to Transaction recovery will process there failed transaction on a per second basis.
                    UpdateTransRecordWithDR()

                    'FAIL because the hash doesn't check out - Potential malicious request.
                    Return Enums.DigitalReceiptCompletionState.ReceiptFromBogusSource
                End If

            End If

        Catch ex As Exception

            'A lot of things could all go wrong here that we can't defend against: proc failures, cant write to folders, cant update db, etc.
            Return Enums.DigitalReceiptCompletionState.OtherException

        End Try


    End Function

    Protected Friend Function ProcessReceiptFromQuery() As Enums.DigitalReceiptCompletionState
        'Use this function when a receipt is processed in a browser, the query string will be magical parameters

        mDO = New DigitalOrder(mResponseFieldList("vpc_MerchTxnRef"))
        If mDO.Load() Then Return Enums.DigitalReceiptCompletionState.OrderAlreadyExecuted

        'FAIL because the hash doesn't check out - Potential malicious request.
        mIsSecure = ValidateHash()
        If Not mIsSecure Then
            UpdateTransRecordWithDR()
            Return Enums.DigitalReceiptCompletionState.ReceiptFromBogusSource
        End If

        'Validate order matches response on identifying fields - JobID in eGate and unique ref for financial institution.
        mIsValid = ValidateDOFromQuery()
        If mIsValid Then

            'Success/Fail includes point of no return - Customer credit card is charged, PO_ENQ created, EDSWF PO/PS or SO/SS fires.
            mIsSuccessful = ProcessDR()
            If mIsSuccessful Then

                'DR success: Flag digital order as DIGITALLY_COMPLETE. Update transaction record to show success/fail, validate, success with Processed Digital Receipt data. 
                'Save processed DR data to DR table
                UpdateTransRecordWithDR()

                Return Enums.DigitalReceiptCompletionState.DigitalReceiptSuccess
            Else

                'Update transaction record to show success/fail, validate, success with Processed Digital Receipt data and save to transaction log. 
                'Showing that BACK END Processing has FAILED - Customer credit card IS CHARGED, but EDSWF did not run to completion!
                'Request a manual transaction through eGate to complete transaction.
                'Save processed (but incomplete) DR data to DR table
                'Later in the day, similar logic to Transaction recovery will process there failed transaction on a per second basis.
                UpdateTransRecordWithDR()

                'FAIL because couldn't process the digital receipt:
                Return Enums.DigitalReceiptCompletionState.DigitalReceiptFail
            End If

        Else

            'Update transaction record to show success/fail, validate, success with Processed Digital Receipt data and save to transaction log. 
            'Showing that BACK END Processing has FAILED - Customer credit card IS CHARGED, but EDSWF did not fire at all as response check failed
            'Request a manual transaction through eGate to complete transaction.
            'Save processed (but incomplete) DR data to DR table
            'Later in the day, similar logic to Transaction recovery will process there failed transaction on a per second basis.
            UpdateTransRecordWithDR()

            'Populate Failure reason based on first field to have failed validation:
            'FAIL because validation of the DO to DR failed overall in some way.
            Return GetValidationFailReason(checkQueryFieldsOnly:=True)
        End If

    End Function

    Private Sub UpdateTransRecordWithDR()
        'Called from ProcessReceipt (also ProcessReceiptFromQuery)

        Using DatabaseConnection As New SqlClient.SqlConnection(DatabaseCore.EasyBuild)

            Using cmd As New SqlClient.SqlCommand("prUPD_PaymentGatewayTransaction", DatabaseConnection)

                cmd.CommandType = Data.CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@RecordID", mDO.ID)

                cmd.Parameters.AddWithValue("@Validated", mIsValid)
                cmd.Parameters.AddWithValue("@Success", mIsSuccessful)

                cmd.Parameters.AddWithValue("@ResponseCode", IIf(mResponseFieldList("vpc_TxnResponseCode") Is Nothing, DBNull.Value, mResponseFieldList("vpc_TxnResponseCode")))
                cmd.Parameters.AddWithValue("@TransactionNo", IIf(mResponseFieldList("vpc_transactionNo") Is Nothing, DBNull.Value, mResponseFieldList("vpc_transactionNo")))
                cmd.Parameters.AddWithValue("@Message", IIf(mResponseFieldList("vpc_Message") Is Nothing, DBNull.Value, mResponseFieldList("vpc_Message")))
                cmd.Parameters.AddWithValue("@ACQResponse", IIf(mResponseFieldList("vpc_AcqResponseCode") Is Nothing, DBNull.Value, mResponseFieldList("vpc_AcqResponseCode")))
                cmd.Parameters.AddWithValue("@ReceiptNo", IIf(mResponseFieldList("vpc_ReceiptNo") Is Nothing, DBNull.Value, mResponseFieldList("vpc_ReceiptNo")))

                cmd.Parameters.AddWithValue("@BatchNo", IIf(mResponseFieldList("vpc_BatchNo") Is Nothing, DBNull.Value, mResponseFieldList("vpc_BatchNo")))
                cmd.Parameters.AddWithValue("@AuthID", IIf(mResponseFieldList("vpc_AuthorizeID") Is Nothing Or mResponseFieldList("vpc_AuthorizeID") = "null", DBNull.Value, mResponseFieldList("vpc_AuthorizeID")))
                cmd.Parameters.AddWithValue("@CardCode", IIf(mResponseFieldList("vpc_Card") Is Nothing, DBNull.Value, mResponseFieldList("vpc_Card")))

                cmd.Parameters.AddWithValue("@AVSResult", IIf(mResponseFieldList("vpc_AVSResultCode") Is Nothing, DBNull.Value, mResponseFieldList("vpc_AVSResultCode")))
                cmd.Parameters.AddWithValue("@ACQAVSResult", IIf(mResponseFieldList("vpc_AcqAVSRespCode") Is Nothing, DBNull.Value, mResponseFieldList("vpc_AcqAVSRespCode")))
                cmd.Parameters.AddWithValue("@CSCResult", IIf(mResponseFieldList("vpc_CSCResultCode") Is Nothing, DBNull.Value, mResponseFieldList("vpc_CSCResultCode")))
                cmd.Parameters.AddWithValue("@ACQCSCResult", IIf(mResponseFieldList("vpc_AcqCSCRespCode") Is Nothing, DBNull.Value, mResponseFieldList("vpc_AcqCSCRespCode")))

                cmd.Connection.Open()
                cmd.ExecuteNonQuery()

            End Using
        End Using

    End Sub

    Private Function ValidateHash() As Boolean

        Dim ReturnValue As Boolean = False

        'Get the secure has from the response
        Dim RespHash As String = mResponseFieldList("vpc_SecureHash")

        'Make sure we actually got a security hash to check against:
        If Not String.IsNullOrEmpty(RespHash) Then

            'Generate a hashed string with the return data appended to the 
            Dim RespToCheck As String = mSalt
            For Each key As String In mResponseFieldList
                If Not key.Equals("vpc_SecureHash") Then
                    RespToCheck += mResponseFieldList(key)
                End If
            Next

            Dim ReceiptHash As String = PaymentGateway.GenerateSHA256String(RespToCheck)

            'Compare the returned hash with the Receipt hash. Return results.
            If RespHash.Equals(ReceiptHash) Then

                ReturnValue = True

            Else

                ReturnValue = False

            End If

        Else
            'If no hash is returned, the receipt cannot be verified against the salt.
            ReturnValue = False

        End If


        Return ReturnValue

    End Function

    Private Function ValidateDO() As Boolean

        Return (mDO.DOFields("vpc_Command").ToString.Equals(mResponseFieldList("vpc_Command")) And
                mDO.DOFields("vpc_MerchTxnRef").ToString.Equals(mResponseFieldList("vpc_MerchTxnRef")) And
                mDO.DOFields("vpc_OrderInfo").ToString.Equals(mResponseFieldList("vpc_OrderInfo")) And
                mDO.DOFields("vpc_Amount").ToString.Equals(mResponseFieldList("vpc_Amount")) And
                mDO.DOFields("vpc_Merchant").ToString.Equals(mResponseFieldList("vpc_Merchant")) And
                mDO.DOFields("vpc_Version").ToString.Equals(mResponseFieldList("vpc_Version")) And
                mDO.JobID.ToString.Equals(mResponseFieldList("JobID")))

    End Function

    Private Function ValidateDOFromQuery() As Boolean

        Return (mDO.DOFields("vpc_MerchTxnRef").ToString.Equals(mResponseFieldList("vpc_MerchTxnRef")) And
                mDO.DOFields("vpc_OrderInfo").ToString.Equals(mResponseFieldList("vpc_OrderInfo")) And
                mDO.DOFields("vpc_Amount").ToString.Equals(mResponseFieldList("vpc_Amount")) And
                mDO.DOFields("vpc_Merchant").ToString.Equals(mResponseFieldList("vpc_Merchant")) And
                mDO.DOFields("vpc_Version").ToString.Equals(mResponseFieldList("vpc_Version")))

    End Function

    Private Function GetValidationFailReason(Optional ByVal checkQueryFieldsOnly As Boolean = False) As EasyLinkGlobals.Enums.DigitalReceiptCompletionState

        If Not mDO.DOFields("vpc_Command").ToString.Equals(mResponseFieldList("vpc_Command")) And Not checkQueryFieldsOnly Then

            Return Enums.DigitalReceiptCompletionState.ValidationFailCmd

        ElseIf Not mDO.DOFields("vpc_MerchTxnRef").ToString.Equals(mResponseFieldList("vpc_MerchTxnRef")) Then

            Return Enums.DigitalReceiptCompletionState.ValidationFailTxnNo

        ElseIf Not mDO.DOFields("vpc_OrderInfo").ToString.Equals(mResponseFieldList("vpc_OrderInfo")) Then

            Return Enums.DigitalReceiptCompletionState.ValidationFailInv

        ElseIf Not mDO.DOFields("vpc_Amount").ToString.Equals(mResponseFieldList("vpc_Amount")) Then

            Return Enums.DigitalReceiptCompletionState.ValidationFailAmount

        ElseIf Not mDO.DOFields("vpc_Merchant").ToString.Equals(mResponseFieldList("vpc_Merchant")) Then

            Return Enums.DigitalReceiptCompletionState.ValidationFailMerchant

        ElseIf Not mDO.DOFields("vpc_Version").ToString.Equals(mResponseFieldList("vpc_Version")) Then

            Return Enums.DigitalReceiptCompletionState.ValidationFailVersion

        ElseIf Not mDO.JobID.ToString.Equals(mResponseFieldList("JobID")) And Not checkQueryFieldsOnly Then

            Return Enums.DigitalReceiptCompletionState.ValidationFailJobID

        End If

    End Function

    Private Function ProcessDR() As Boolean

        'Call eGate PO_ENQ and PO_VEN or SO_ENQ and SO_ACK to credit card or book the order.
        Dim response As PaymentGatewayResponse = PaymentGateway.GetPaymentGatewayResponse(mResponseFieldList("vpc_TxnResponseCode"))

        If response.Code = Enums.PaymentGatewayResponseCode.Approved Then
            Return True
        Else
            Return False
        End If

    End Function
End Class
End Namespace
