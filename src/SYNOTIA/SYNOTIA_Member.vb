' Plain data shapes for member search. MemberSearchContract holds the search criteria along with
' the employee ID and login token that go with them. SYNOTIA_Member holds one member's contact
' details, billing address, consent flags, status and outcome messages. SYNOTIA_Asset describes
' one product held, with its status and date range.
Namespace SYNOTIA

    Public Class SYNOTIA_Member

        Public MemberNumber As String
        Public Salutation As String
        Public FirstName As String
        Public LastName As String
        Public Gender As String
        Public CoSign As String
        ''' <summary>
        ''' Dates are kept as strings here and in the other classes, so no date parsing or format
        ''' check happens in these types.
        ''' </summary>
        Public DOB As String
        Public BillingStreetNumber As String
        Public BillingStreetName As String
        Public BillingStreetType As String
        Public BillingSuburb As String
        ''' <summary>
        ''' The only numeric address field. It sits beside the suburb name in BillingSuburb and
        ''' OriginalSuburbName.
        ''' </summary>
        Public BillingSuburbID As Integer
        Public AfterHoursPhone As String
        Public Phone As String
        Public Mobile As String
        Public Email As String
        Public PrimaryContactMethod As String
        Public AcceptedCompanyTandC As Boolean
        Public AcceptedProductTandC As Boolean
        Public MarketingConsent As Boolean
        Public ElectronicMarketingConsent As Boolean
        Public SuburbIsCovered As String
        Public MemberStatus As String
        Public AddressLine1 As String
        Public MembershipOutcome As String
        Public WarmTransferMessage As String
        Public AJAXErrorMessage As String
        Public OriginalSuburbName As String
        ''' <summary>
        ''' Starts as Nothing because no list is created here. Code must assign a list before adding
        ''' assets.
        ''' </summary>
        Public AssetData As List(Of DaldeNix.SYNOTIA.SYNOTIA_Asset)
        Public DebugData As String
        Public OriginalJSONData As String

    End Class

    Public Class SYNOTIA_Asset
        Public Property ProductType As String
        Public Property AssetStatus As String
        Public Property AssetFromDate As String
        Public Property AssetToDate As String
    End Class

    Public Class MemberSearchContract
        Public Property EmployeeID As Integer
        Public Property LoginToken As String
        Public Property MemberNumber As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property DOB As String
        Public Property MemberStatus As String
        Public Property AddressLine1 As String
    End Class

End Namespace
