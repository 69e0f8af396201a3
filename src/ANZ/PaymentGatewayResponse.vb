Imports EasyLinkGlobals

Namespace ANZ

    ''' <summary>
    ''' A gateway status and its text, as PaymentGateway maps them.
    ''' </summary>
    Public Class PaymentGatewayResponse

        ''' <summary>
        ''' Both values are fixed here. The properties are read-only, so a response never changes
        ''' once built, and nothing checks that the description fits the code.
        ''' </summary>
        Public Sub New(ByVal code As Enums.PaymentGatewayResponseCode, ByVal description As String)
            Me.Code = code
            Me.Description = description
        End Sub

        Public ReadOnly Property Code As Enums.PaymentGatewayResponseCode
        Public ReadOnly Property Description As String

    End Class

    ''' <summary>
    ''' Same read-only pair as PaymentGatewayResponse, but holding a PaymentGatewayAVSCode with its
    ''' text.
    ''' </summary>
    Public Class PaymentGatewayAVSResponse

        Public Sub New(ByVal code As Enums.PaymentGatewayAVSCode, ByVal description As String)
            Me.Code = code
            Me.Description = description
        End Sub

        Public ReadOnly Property Code As Enums.PaymentGatewayAVSCode
        Public ReadOnly Property Description As String

    End Class

    ''' <summary>
    ''' Same pair again, for a PaymentGatewayCSCCode. The three classes share no base type or
    ''' interface, so none of them can be passed where another is expected.
    ''' </summary>
    Public Class PaymentGatewayCSCResponse

        Public Sub New(ByVal code As Enums.PaymentGatewayCSCCode, ByVal description As String)
            Me.Code = code
            Me.Description = description
        End Sub

        Public ReadOnly Property Code As Enums.PaymentGatewayCSCCode
        Public ReadOnly Property Description As String

    End Class

End Namespace
