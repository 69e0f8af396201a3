Imports System.Data.SqlClient

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Rows the tests put into, and read back from, the SQL Server stand-in's databases.
''' </summary>
Module Database

    ''' <summary>
    ''' Taken from the local dispatch client, so the tests read and write the same database that
    ''' client uses.
    ''' </summary>
    Public ReadOnly DispatchDb As String = DaldeNix.NorvoTix.RACVDDC.LocalRACVDDCServiceClient.RACVconnectionString

    Public Function Exec(connectionString As String, sql As String, ParamArray values() As Object) As Object
        Using conn As New SqlConnection(connectionString)
            Using cmd As New SqlCommand(sql, conn)
                For i = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                conn.Open()
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Function NewJob(clientCompany As Object, source As Object, Optional inDispatchTable As Boolean = True) As String
        Dim jobNo = "J" & Guid.NewGuid().ToString("N").Substring(0, 10)
        ' Passing DBNull.Value for the client or the source leaves that column null in the Job
        ' row.
        Exec(EasyLinkGlobals.DatabaseCore.EasyBuild, "INSERT INTO Job (Job_No, ClientCompanyID, JobSource) VALUES (@p0, @p1, @p2)", jobNo, clientCompany, source)
        ' With inDispatchTable False the job has no JOBVIEWYC row, which gives a job the dispatch
        ' side does not know.
        If inDispatchTable Then Exec(DispatchDb, "INSERT INTO JOBVIEWYC (JOB_NO) VALUES (@p0)", jobNo)
        Return jobNo
    End Function

    Public Function Stored(jobNo As String, column As String) As Object
        ' The column name is joined into the SQL text, so callers pass only fixed column names.
        Return Exec(DispatchDb, "SELECT " & column & " FROM JOBVIEWYC WHERE JOB_NO = @p0", jobNo)
    End Function

End Module
