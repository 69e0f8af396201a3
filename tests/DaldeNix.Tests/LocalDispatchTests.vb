Imports DaldeNix

Public Class LocalDispatchTests

    Public Sub New()
        ' In local mode, status calls write to JOBVIEWYC in the dispatch database instead of
        ' calling a service.
        ExternalServices.Initialize("Local")
    End Sub

    <Fact>
    Public Sub ExternalJobStatusCallsAreStored()
        ' Client 314 with the external source and a dispatch row is the combination that
        ' IsExternalJob accepts.
        Dim job = NewJob(314, Enums.JobCreationSource.DDCNorvoTix)
        Assert.True(ExternalServices.IsExternalJob(job))
        Assert.Equal("", ExternalServices.Dispatch(job))
        Assert.Equal("", ExternalServices.Enroute(job))
        Assert.Equal("", ExternalServices.Arrived(job))
        Assert.Equal("", ExternalServices.FinishJob(job, "ehaa", "R1"))
        Assert.Equal("", ExternalServices.UpdateETA(job, 25))
        Assert.Equal("", ExternalServices.AddComment(job, "at the gate"))
        ' Each status call stamps its own datetime column with the current time, checked within
        ' one minute either side.
        For Each column In {"DP_DATETIME", "ER_DATETIME", "AR_DATETIME", "JC_DATETIME"}
            Assert.InRange(CDate(Stored(job, column)), Date.Now.AddMinutes(-1), Date.Now.AddMinutes(1))
        Next
        ' The lowercase code "ehaa" is accepted and stored as sent.
        Assert.Equal("ehaa", Stored(job, "JC_Code"))
        Assert.Equal(25, CInt(Stored(job, "ETA")))
        Assert.Equal("at the gate", Stored(job, "MDTCOMMENT"))
        ' A whitespace-only comment still returns success, but it sets MDTCOMMENT back to null.
        Assert.Equal("", ExternalServices.AddComment(job, "  "))
        Assert.Equal(DBNull.Value, Stored(job, "MDTCOMMENT"))
    End Sub

    <Fact>
    Public Sub OnlyClient314FromNorvoTixIsExternal()
        ' Neither a null source nor client 315 counts as external. Status calls on such jobs
        ' return empty text and write nothing, so DP_DATETIME stays null.
        For Each job In {NewJob(314, DBNull.Value), NewJob(315, Enums.JobCreationSource.DDCNorvoTix)}
            Assert.False(ExternalServices.IsExternalJob(job))
            Assert.Equal("", ExternalServices.Dispatch(job))
            Assert.Equal("", ExternalServices.FinishJob(job, "NOPE", ""))
            Assert.Equal(DBNull.Value, Stored(job, "DP_DATETIME"))
        Next
    End Sub

    <Fact>
    Public Sub ExternalJobUnknownToTheDispatchTable()
        Dim job = NewJob(314, Enums.JobCreationSource.DDCNorvoTix, inDispatchTable:=False)
        ' An external job with no JOBVIEWYC row gets this text from each call instead of success.
        Assert.Equal("Local - Unit Unknown", ExternalServices.Dispatch(job))
        Assert.Equal("Local - Unit Unknown", ExternalServices.AddComment(job, "x"))
    End Sub

    <Fact>
    Public Sub UnknownCompletionCodeIsNotStored()
        Dim job = NewJob(314, Enums.JobCreationSource.DDCNorvoTix)
        Assert.Equal("Completion code unknown to NorvoTix: EHAX", ExternalServices.FinishJob(job, "EHAX", "R1"))
        ' An empty code is rejected too, with nothing after the colon. Neither attempt writes
        ' JC_Code.
        Assert.Equal("Completion code unknown to NorvoTix: ", ExternalServices.FinishJob(job, "", "R1"))
        Assert.Equal(DBNull.Value, Stored(job, "JC_Code"))
    End Sub

    <Fact>
    Public Sub MissingJobHasNoClientAndKeepsTheSource()
        Dim source = Enums.JobCreationSource.DDCNorvoTix
        ' A missing job gives client 0, and the source passed in is left as it was. A job with a
        ' null source returns its client and also leaves the source unchanged.
        Assert.Equal(0, ExternalServices.GetJobClientCompany("no such job", source))
        Assert.Equal(Enums.JobCreationSource.DDCNorvoTix, source)
        Assert.Equal(315, ExternalServices.GetJobClientCompany(NewJob(315, DBNull.Value), source))
        Assert.Equal(Enums.JobCreationSource.DDCNorvoTix, source)
    End Sub

End Class
