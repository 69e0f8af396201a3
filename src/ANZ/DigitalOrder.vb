Imports System.Data.SqlClient
Imports EasyLinkGlobals

Namespace ANZ

    ''' <summary>
    ''' The original digital order, as the payment-gateway transaction log in EasyBuild holds it.
    ''' </summary>
    Public Class DigitalOrder

        Private mMerchTxnRef As String

        Public Sub New(ByVal vpc_MerchTxnRef As String)
            mMerchTxnRef = vpc_MerchTxnRef
        End Sub

        Public Property ID As Integer
        Public Property JobID As Integer
        Public ReadOnly Property DOFields As New System.Collections.Specialized.NameValueCollection

        ''' <summary>
        ''' Fills the order's fields from its log row. Returns True when the order is already
        ''' digitally complete, and False otherwise, also when no row has this MerchTxnRef.
        ''' </summary>
        Public Function Load() As Boolean

            Using conn As New SqlConnection(DatabaseCore.EasyBuild)
                Using cmd As New SqlCommand("SELECT * FROM PaymentGatewayTransaction WHERE vpc_MerchTxnRef = @MerchTxnRef", conn)
                    cmd.Parameters.AddWithValue("@MerchTxnRef", mMerchTxnRef)
                    conn.Open()
                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        If Not dr.Read Then Return False
                        ID = dr("ID")
                        JobID = dr("JobID")
                        For Each name As String In {"vpc_Command", "vpc_MerchTxnRef", "vpc_OrderInfo", "vpc_Amount", "vpc_Merchant", "vpc_Version"}
                            DOFields(name) = dr(name).ToString
                        Next
                        Return CBool(dr("DigitallyComplete"))
                    End Using
                End Using
            End Using

        End Function

    End Class

End Namespace
