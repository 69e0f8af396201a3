Imports System.Net
Imports System.Xml
Imports DaldeNix
Imports DaldeNix.NorvoTix.RACVDDC

Public Class LiveDispatchTests

    Public Sub New()
        ' xUnit makes a new instance for each test, so each test re-selects live mode whatever
        ' another class chose. Tests run one at a time because Database turns off parallel runs.
        ExternalServices.Initialize("live")
    End Sub

    ''' <summary>
    ''' The dispatch-service stand-in's job, read back through its GET.
    ''' </summary>
    Private Function Held(jobNo As String) As XmlElement
        Dim store As New XmlDocument
        store.LoadXml(New WebClient().DownloadString("http://127.0.0.1:8731/"))
        ' Returns Nothing when the service holds no job with that number.
        Return store.SelectSingleNode("//job[@JobNumber='" & jobNo & "']")
    End Function

    <Fact>
    Public Sub StatusCallsReachTheDispatchService()
        Assert.IsType(Of RACVDDCServiceClient)(ExternalServices.JALREBEX_Service)
        ' NTX1001 is a job the service already holds. Each call returns empty text on success.
        Assert.Equal("", ExternalServices.Dispatch("NTX1001"))
        Assert.Equal("", ExternalServices.FinishJob("NTX1001", "ehfr", "REF-9"))
        Assert.Equal("", ExternalServices.UpdateETA("NTX1001", 35))
        Assert.Equal("", ExternalServices.AddComment("NTX1001", "member waiting"))
        Dim job = Held("NTX1001")
        ' Dispatch is stamped with the current time, so only a window of one minute either side is
        ' checked.
        Assert.InRange(CDate(job.GetAttribute("Dispatch")), Date.Now.AddMinutes(-1), Date.Now.AddMinutes(1))
        ' The code is kept in the lowercase it was sent in.
        Assert.Equal("ehfr", job.GetAttribute("Code"))
        Assert.Equal("REF-9", job.GetAttribute("Ref"))
        Assert.Equal("35", job.GetAttribute("Eta"))
        Assert.Equal("member waiting", job.GetAttribute("Comment"))
    End Sub

    <Fact>
    Public Sub JobTheServiceDoesNotHoldGivesItsLastError()
        ' The job has client 314 and the external source but no dispatch row. The error text the
        ' call returns names the job.
        Dim job = NewJob(314, Enums.JobCreationSource.DDCNorvoTix, inDispatchTable:=False)
        Assert.Equal("Job " & job & " is not held by NorvoTix", ExternalServices.Enroute(job))
    End Sub

    <Fact>
    Public Sub CodeMissingFromTheServicesListIsNotSent()
        ' EHMS is on the local client's list, not on the service's.
        Assert.Equal("Completion code unknown to NorvoTix: EHMS", ExternalServices.FinishJob("NTX1002", "EHMS", "R"))
        ' The code was rejected before sending, so the held job's Code attribute stays empty.
        Assert.Equal("", Held("NTX1002").GetAttribute("Code"))
    End Sub

    <Fact>
    Public Sub EveryOperationComesBackWithTheServicesAnswer()
        ' The cast holds because Initialize("live") installs this client type, as the first test
        ' checks.
        Dim client = CType(ExternalServices.JALREBEX_Service, RACVDDCServiceClient)
        Assert.Equal("", client.Arrived("NTX1002").LastError)
        Assert.Equal("", client.Transport("NTX1002").LastError)
        Assert.Equal("", client.TransportArrived("NTX1002").LastError)
        Assert.Equal("", client.PreemptJob("NTX1002").LastError)
        Assert.Equal("", client.GetDestination("NTX1002").LastError)
        Assert.Equal("", client.RefreshAll().LastError)
        ' Codes come back in the service's order, in uppercase.
        Assert.Equal({"EHAA", "EHFR", "CANCEL", "TOWED"}, client.JobCompletionCodes().Select(Function(c) c.Code))
        ' Each of these four calls leaves a timestamp attribute on the held job.
        For Each stamp In {"Arrived", "Transport", "TransportArrived", "PreemptJob"}
            Assert.NotEqual("", Held("NTX1002").GetAttribute(stamp))
        Next
    End Sub

End Class
