Imports System.Configuration
Imports System.Net
Imports System.Reflection
Imports System.Xml
Imports DaldeNix

Public Class CrmTests

    Private Const WorkOrder As String = "a0W000000000001AAA"

    ''' <summary>
    ''' Reads ConfigurationManager's private static field that holds the active configuration
    ''' system. Because it is read when the class is first used, it captures the runner's own
    ''' configuration before any CRM call replaces it.
    ''' </summary>
    Private Shared ReadOnly configSystem As FieldInfo = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.Static Or BindingFlags.NonPublic)
    ''' <summary>
    ''' The runner's configuration object, captured once. Crm writes this object back, so code after
    ''' a CRM call reads the same settings the runner started with.
    ''' </summary>
    Private Shared ReadOnly runnerConfig As Object = configSystem.GetValue(Nothing)

    ''' <summary>
    ''' The CRM proxy loads Mono's System.Web, which swaps ConfigurationManager's configuration
    ''' system for its own; in a host without an entry assembly (this test runner, unlike a
    ''' program) that one finds no settings, so each CRM call's result passes here to put the
    ''' runner's back.
    ''' </summary>
    Private Function Crm(Of T)(result As T) As T
        ' The argument, and so the CRM call, is evaluated before this runs. The call therefore
        ' runs under whatever configuration it installs, and only afterwards is the runner's put
        ' back.
        configSystem.SetValue(Nothing, runnerConfig)
        Return result
    End Function

    ''' <summary>
    ''' The CRM stand-in's records, read back through its GET.
    ''' </summary>
    Private Function Store() As XmlDocument
        Dim records As New XmlDocument
        ' The whole store comes back as one XML document. Each lookup downloads it again, so it
        ' sees writes made by calls just before.
        records.LoadXml(New WebClient().DownloadString("http://127.0.0.1:8732/"))
        Return records
    End Function

    Private Function Record(id As String) As XmlElement
        ' The id goes into the XPath literal as it stands, so it must not contain a single quote.
        ' When no record has that Id the result is Nothing, and the caller's GetAttribute then
        ' fails.
        Return Store().SelectSingleNode("//record[@Id='" & id & "']")
    End Function

    <Fact>
    Public Sub UpdateJobTechnicianSetsTechnicianAndCompany()
        ' A fresh technician id for each run, "005" plus 12 hex digits, so the assertion cannot
        ' pass on a value left over from an earlier run.
        Dim tech = "005" & Guid.NewGuid().ToString("N").Substring(0, 12)
        ' UpdateJobTechnician returns an empty string on success and error text otherwise.
        Assert.Equal("", Crm(ExternalServices.UpdateJobTechnician(WorkOrder, tech, "001000000000009AAA")))
        Assert.Equal(tech, Record(WorkOrder).GetAttribute("Technician_Name__c"))
        Assert.Equal("001000000000009AAA", Record(WorkOrder).GetAttribute("Company__c"))
    End Sub

    <Fact>
    Public Sub UpdateOfAnUnknownWorkOrderGivesTheCrmsErrorMasked()
        Dim message = Crm(ExternalServices.UpdateJobTechnician("a0W999999999999AAA", "005000000000001AAA", "001000000000009AAA"))
        ' The CRM's error code leads the message, followed by the credentials with password and
        ' token replaced by asterisks. The DoesNotContain checks pin that neither raw value
        ' appears.
        Assert.StartsWith("INVALID_ID_FIELD invalid record id", message)
        Assert.Contains("[username: integration@daldenix.example], [Password: ********], [Token: ********]", message)
        Assert.DoesNotContain("crm-pass", message)
        Assert.DoesNotContain("CRMTOKEN", message)
    End Sub

    <Fact>
    Public Sub MissingIdsAreReportedInOrder()
        ' These calls return before any login, so they are not wrapped in Crm. The checks run in
        ' order: work order, then employee id (Nothing counts as missing), then vendor id (a
        ' single space counts as missing).
        Assert.Equal("Job is marked as external but has no external ID", ExternalServices.UpdateJobTechnician("", "", ""))
        Assert.Equal("Vendor employee does not have an external system ID defined", ExternalServices.UpdateJobTechnician(WorkOrder, Nothing, ""))
        Assert.Equal("Vendor does not have an external system ID defined", ExternalServices.UpdateJobTechnician(WorkOrder, "005000000000001AAA", " "))
    End Sub

    <Fact>
    Public Sub EachCertificateBecomesAPdfAttachmentOfTheWorkOrder()
        ' A GUID-based name, so the attachment lookup matches only this run's record.
        Dim name = "Compliance-" & Guid.NewGuid().ToString("N") & ".pdf"
        Dim certificates As New List(Of EasyLinkKVP(Of String, String)) From {
            New EasyLinkKVP(Of String, String)(name, "JVBERi0xLjQK"), New EasyLinkKVP(Of String, String)("Gas-" & name, "JVBERi0xLjUK")}
        Assert.Equal("", Crm(ExternalServices.AddJobCertificate("a0W000000000002AAA", certificates)))
        Dim records = Store()
        Dim attachment = CType(records.SelectSingleNode("//sobject[@name='Attachment']/record[@Name='" & name & "']"), XmlElement)
        Assert.Equal("a0W000000000002AAA", attachment.GetAttribute("ParentID"))
        Assert.Equal("application/pdf", attachment.GetAttribute("ContentType"))
        Assert.Equal("JVBERi0xLjQK", attachment.GetAttribute("Body"))
        Assert.NotNull(records.SelectSingleNode("//record[@Name='Gas-" & name & "']"))
        ' Sending the same list to an unknown parent returns the CRM's error code as text rather
        ' than throwing.
        Assert.StartsWith("INVALID_CROSS_REFERENCE_KEY", Crm(ExternalServices.AddJobCertificate("a0W999999999999AAA", certificates)))
    End Sub

    <Fact>
    Public Sub CertificateListsAreCheckedBeforeLogin()
        ' Both checks happen before login, so Crm is not needed. An empty list is rejected, and so
        ' is a list in which one entry has a blank name.
        Assert.Equal("No certificates to upload", ExternalServices.AddJobCertificate(WorkOrder, New List(Of EasyLinkKVP(Of String, String))))
        Dim certificates As New List(Of EasyLinkKVP(Of String, String)) From {
            New EasyLinkKVP(Of String, String)("a.pdf", "JVBERi0xLjQK"), New EasyLinkKVP(Of String, String)("", "JVBERi0xLjQK")}
        Assert.Equal("Invalid certificate data", ExternalServices.AddJobCertificate(WorkOrder, certificates))
    End Sub

    <Fact>
    Public Sub DescribeApiLogsInAndDescribes()
        ' DescribeAPI logs in first, and success is again the empty string.
        Assert.Equal("", Crm(ExternalServices.DescribeAPI()))
    End Sub

    <Fact>
    Public Sub WrongPasswordGivesTheLoginFaultMasked()
        ' Uses the configured id, token and endpoint with a wrong password, so Login returns False
        ' and LastErrorMessage carries the fault with the password masked. Using disposes the
        ' client afterwards.
        Using sf As New Salesforce(ExternalSettings.SalesForceID, "wrong-pass", ExternalSettings.SalesForceToken, ExternalSettings.SalesForceEndpoint)
            Assert.False(Crm(sf.Login()))
            Assert.Contains("INVALID_LOGIN", sf.LastErrorMessage)
            Assert.Contains("[Password: ********]", sf.LastErrorMessage)
            Assert.DoesNotContain("wrong-pass", sf.LastErrorMessage)
        End Using
    End Sub

End Class
