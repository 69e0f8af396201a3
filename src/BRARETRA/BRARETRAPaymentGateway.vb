' Holds the query field names for a payment request and its reply, builds the HTML that embeds the
' payment page, and interprets the outcome code. GetPaymentGatewaySource turns a URL and a
' name/value dictionary into an iframe whose src carries those values as a query string.
' CheckSuccess maps a reply's code to pass or fail.
Namespace BRARETRA
    Public Class BRARETRAPaymentGateway

        ''' <summary>
        ''' Query-string keys sent to the gateway. The job number goes out as "incidentid" but comes
        ''' back under Response.JobID as "jobid".
        ''' </summary>
        Public Class Request
            Public Const SubscriberID As String = "subscriberid"
            Public Const ClaimID As String = "claimid"
            Public Const SubsProductID As String = "subscriptionproductid"
            Public Const JobID As String = "incidentid"
            Public Const Price As String = "price"
            Public Const ReturnURL As String = "returnurl"
        End Class

        Public Class Response
            Public Const ClaimID As String = "claimid"
            Public Const JobID As String = "jobid"
            Public Const Receipt As String = "ref"
            Public Const Code As String = "code"
        End Class

        ''' <summary>
        ''' Only 1 counts as success in CheckSuccess. Declined, Cancelled and any other integer cast
        ''' to this enum all give False.
        ''' </summary>
        Public Enum SuccessCode
            Successful = 1
            Declined = 2
            Cancelled = 3
        End Enum

        Public Shared Function CheckSuccess(ByVal code As SuccessCode) As Boolean
            If code = SuccessCode.Successful Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Values are URL-encoded, so their own "&amp;", "?", "=" and quotes stay inside them. The
        ''' final Left removes the trailing "&amp;", for example "pay.aspx?claimid=7&amp;price=10".
        ''' With no params it removes the "?" and leaves just the URL.
        ''' </summary>
        Public Shared Function GetPaymentGatewaySource(url As String, params As Dictionary(Of String, String)) As String
            Dim src As String = url & "?"
            For Each param As KeyValuePair(Of String, String) In params
                ' Only the value is escaped, and Uri.EscapeDataString throws ArgumentNullException
                ' for a Nothing value.
                src &= param.Key & "=" & Uri.EscapeDataString(param.Value) & "&"
            Next
            src = Left(src, src.Length - 1)

            Return String.Format("<iframe ID='ifmBraretraPaymentGateway' src='{0}' frameBorder='0' width='880px' height='610px'></iframe>", src)
        End Function

    End Class
End Namespace
