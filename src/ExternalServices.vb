' Forwards job status changes to the dispatch service and pushes technician and certificate data
' to Salesforce. Each dispatch-service method first runs IsExternalJob, which reads EHAJobView
' through GetJobClientCompany and LookupClientCompany. A job that is not external gets an empty
' string back and the service is not contacted. For an external job the caller gets the response's
' LastError text. The Salesforce methods check their inputs, then log in, run one operation and
' log out inside a Using block, returning an empty string or the session's LastErrorMessage.
Imports System.Data.SqlClient
Imports System.Web.Services.Protocols
Imports System.Linq
Imports DaldeNix.sforce
Imports DaldeNix.NorvoTix.RACVDDC
Imports EasyLinkGlobals

''' <summary>
''' Static entry point for the dispatch service, the CRM and the job lookups. Initialize must
''' run before any dispatch-service call, since JALREBEX_Service stays Nothing until then.
''' </summary>
Public Class ExternalServices

    ''' <summary>
    ''' One client for the whole process. Every dispatch method and CheckKnownCompletionCode call
    ''' through it, and each Initialize call replaces it.
    ''' </summary>
    Public Shared JALREBEX_Service As DaldeNix.NorvoTix.RACVDDC.IRACVDDCService

    Public Shared Sub Initialize(Mode As String)

        ' The match ignores case, so "live" and "Live" both select the client built with the named
        ' binding. Every other mode value selects the local client class.
        Select Case UCase(Mode)
            Case "LIVE"
                JALREBEX_Service = New DaldeNix.NorvoTix.RACVDDC.RACVDDCServiceClient("WSHttpBinding_IRACVDDCService")
            Case Else
                JALREBEX_Service = New DaldeNix.NorvoTix.RACVDDC.LocalRACVDDCServiceClient()
        End Select

    End Sub

    ''' <summary>
    ''' Sends the dispatch status only for an external job and returns the service's LastError.
    ''' Enroute, Arrived, UpdateETA and AddComment below follow the same pattern.
    ''' </summary>
    Public Shared Function Dispatch(ByVal JobNo As String) As String

        If ExternalServices.IsExternalJob(JobNo) = True Then
            Dim resp As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse = JALREBEX_Service.Dispatch(JobNo)
            Return resp.LastError
        End If

        Return String.Empty

    End Function

    Public Shared Function Enroute(ByVal JobNo As String) As String

        If ExternalServices.IsExternalJob(JobNo) = True Then
            Dim resp As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse = JALREBEX_Service.Enroute(JobNo)
            Return resp.LastError
        End If

        Return String.Empty

    End Function

    Public Shared Function Arrived(ByVal JobNo As String) As String

        If ExternalServices.IsExternalJob(JobNo) = True Then
            Dim resp As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse = JALREBEX_Service.Arrived(JobNo)
            Return resp.LastError
        End If

        Return String.Empty

    End Function


    Public Class CompletionCodes
        Inherits RACVDDCJCC
    End Class

    ''' <summary>
    ''' Fetches the full code list from the service on each call, so FinishJob makes two remote
    ''' calls for a known code. A blank or whitespace code is rejected before any remote call.
    ''' </summary>
    Private Shared Function CheckKnownCompletionCode(ByVal completionCode As String) As Boolean

        If String.IsNullOrWhiteSpace(completionCode) Then Return False
        Dim codes As List(Of DaldeNix.NorvoTix.RACVDDC.RACVDDCJCC) = ExternalServices.JALREBEX_Service.JobCompletionCodes()
        ' The match ignores case under the current culture, so "abc" matches a service code "ABC".
        ' FirstOrDefault gives Nothing when no code matches.
        Dim code As DaldeNix.NorvoTix.RACVDDC.RACVDDCJCC = (From p In codes
                                                                              Where completionCode.Equals(p.Code, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault

        If code Is Nothing Then
            Return False
        Else
            Return True
        End If

    End Function

    Public Shared Function FinishJob(ByVal JobNo As String, ByVal CompletionCode As String, ByVal Reference As String) As String

        If ExternalServices.IsExternalJob(JobNo) = True Then

            ' The job must be external before the code is checked. An unknown code returns this
            ' message without calling FinishJob on the service.
            If CheckKnownCompletionCode(CompletionCode) = True Then
                Dim resp As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse = JALREBEX_Service.FinishJob(JobNo, CompletionCode, Reference)
                Return resp.LastError
            Else
                Return "Completion code unknown to NorvoTix: " & CompletionCode
            End If
        End If

        Return String.Empty

    End Function

    Public Shared Function UpdateETA(ByVal JobNo As String, ByVal ETA As Integer) As String

        If ExternalServices.IsExternalJob(JobNo) = True Then

            ' The ETA integer is passed through unchanged, with no range check here.
            Dim resp As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse = JALREBEX_Service.UpdateETA(JobNo, ETA)
            Return resp.LastError

        End If

        Return String.Empty

    End Function

    Public Shared Function AddComment(ByVal JobNo As String, ByVal Comment As String) As String

        If ExternalServices.IsExternalJob(JobNo) = True Then

            Dim resp As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse = JALREBEX_Service.AddComment(JobNo, Comment)
            Return resp.LastError

        End If

        Return String.Empty

    End Function

    ''' <summary>
    ''' A job counts as external only when both checks hold: client company 314 and creation
    ''' source DDCNorvoTix. A job that is not found gives client 0, so it is never external.
    ''' </summary>
    Public Shared Function IsExternalJob(ByVal jobNo As String) As Boolean

        Dim clientID As Integer = 0
        Dim jobSource As EasyLinkGlobals.Enums.JobCreationSource

        ' jobSource is filled ByRef. If the lookup finds no source, it keeps its default value,
        ' which is not DDCNorvoTix.
        clientID = DaldeNix.ExternalServices.GetJobClientCompany(jobNo, jobSource)

        If clientID = 314 And jobSource = Enums.JobCreationSource.DDCNorvoTix Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Lookup external job to find client company to see if it is the NorvoTix JALREBEX client ID
    ''' </summary>
    ''' <param name="JobNo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetJobClientCompany(ByVal JobNo As String, ByRef jobSource As EasyLinkGlobals.Enums.JobCreationSource) As Integer

        Dim strSQL As String
        Dim p As SqlClient.SqlParameter
        Dim clientID As Integer
        Dim tempJobSource As Integer

        strSQL = "SELECT ClientCompanyID, JobSource " & _
                    "FROM EHAJobView " & _
                    "WHERE Job_No = @JobNo"

        ' The job number travels as a VarChar(40) parameter rather than being joined into the SQL
        ' text.
        p = New SqlClient.SqlParameter("@JobNo", SqlDbType.VarChar, 40)
        p.Value = JobNo

        clientID = ExternalServices.LookupClientCompany(strSQL, p, tempJobSource)

        ' For an Integer, Nothing is 0, so jobSource is overwritten only when the lookup returned
        ' a nonzero source. A missing row or a DBNull source leaves the caller's value as it was.
        If Not tempJobSource = Nothing Then
            jobSource = tempJobSource
        End If

        Return clientID

    End Function

    Public Shared Function UpdateJobTechnician(ByVal externalJobID As String, ByVal externalUserID As String, ByVal externalVendorID As String) As String

        Dim errorMsg As String = String.Empty

        ' Checks run in order and return the first problem found. The job and user IDs use
        ' IsNullOrEmpty, so a whitespace-only user ID passes, while a whitespace-only vendor ID is
        ' rejected.
        If String.IsNullOrEmpty(externalJobID) Then
            Return "Job is marked as external but has no external ID"
        End If

        If String.IsNullOrEmpty(externalUserID) Then
            Return "Vendor employee does not have an external system ID defined"
        End If

        If String.IsNullOrWhiteSpace(externalVendorID) Then
            Return "Vendor does not have an external system ID defined"
        End If

        Using sf As New Salesforce(ExternalSettings.SalesForceID, ExternalSettings.SalesforcePwd, ExternalSettings.SalesForceToken, ExternalSettings.SalesForceEndpoint)
            If sf.Login() = True Then
                If sf.UpdateTechnician(externalJobID, externalUserID, externalVendorID) = False Then
                    errorMsg = sf.LastErrorMessage
                End If
                ' Logout's result is not checked, so a logout failure never reaches errorMsg.
                sf.Logout()
            Else
                errorMsg = sf.LastErrorMessage
            End If
        End Using

        Return errorMsg

    End Function

    Public Shared Function AddJobCertificate(ByVal externalJobID As String, ByVal certificates As List(Of EasyLinkKVP(Of String, String))) As String

        Dim errorMsg As String = String.Empty

        If String.IsNullOrEmpty(externalJobID) Then
            Return "Job is marked as external but has no external ID"
        End If

        ' certificates must not be Nothing, because Count is read directly.
        If certificates.Count = 0 Then
            Return "No certificates to upload"
        End If

        ' Every pair is checked before logging in, so one empty key or value means nothing is
        ' uploaded.
        For Each cert As EasyLinkKVP(Of String, String) In certificates
            If String.IsNullOrEmpty(cert.Key) OrElse String.IsNullOrEmpty(cert.Value) Then
                Return "Invalid certificate data"
            End If
        Next

        Using sf As New Salesforce(ExternalSettings.SalesForceID, ExternalSettings.SalesforcePwd, ExternalSettings.SalesForceToken, ExternalSettings.SalesForceEndpoint)
            If sf.Login() = True Then
                If sf.AddCertificate(externalJobID, certificates) = False Then
                    errorMsg = sf.LastErrorMessage
                End If
                sf.Logout()
            Else
                errorMsg = sf.LastErrorMessage
            End If
        End Using

        Return errorMsg

    End Function

    ''' <summary>
    ''' Returns an empty string when login and both describe calls succeed. Otherwise it returns the
    ''' login or describe error text.
    ''' </summary>
    Public Shared Function DescribeAPI() As String

        Dim errorMsg As String = String.Empty

        Using sf As New Salesforce(ExternalSettings.SalesForceID, ExternalSettings.SalesforcePwd, ExternalSettings.SalesForceToken, ExternalSettings.SalesForceEndpoint)
            If sf.Login() = True Then
                If sf.Describe() = False Then
                    errorMsg = sf.LastErrorMessage
                End If
                sf.Logout()
            Else
                errorMsg = sf.LastErrorMessage
            End If
        End Using

        Return errorMsg

    End Function

    ''' <summary>
    ''' Runs the query on the EasyBuild connection and returns the company ID, with the source
    ''' handed back ByRef. With no rows it returns 0 and leaves JobSource untouched. With several
    ''' rows the last row read wins.
    ''' </summary>
    Private Shared Function LookupClientCompany(ByVal strSQL As String, ByVal p As SqlClient.SqlParameter, ByRef JobSource As Integer) As Integer

        Dim ClientCompanyID As Integer = 0

        Using conn As New SqlConnection(DatabaseCore.EasyBuild)
            Using cmd As New SqlCommand(strSQL, conn)

                cmd.Parameters.Add(p)
                cmd.Connection.Open()
                cmd.CommandType = CommandType.Text

                ' CloseConnection closes the connection as soon as the reader is disposed.
                Using dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    While dr.Read
                        ' A DBNull column becomes 0. Any other value is converted implicitly from
                        ' Object to Integer.
                        ClientCompanyID = IIf(IsDBNull(dr("ClientCompanyID")) = True, 0, dr("ClientCompanyID"))
                        JobSource = IIf(IsDBNull(dr("JobSource")) = True, 0, dr("JobSource"))
                    End While
                End Using
            End Using
        End Using

        Return ClientCompanyID

    End Function


End Class
