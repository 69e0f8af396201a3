' Defines a job-status contract keyed by job number and gives two interchangeable implementations
' of it. RACVDDCServiceClient is a WCF proxy that hands each call to the remote service.
' LocalRACVDDCServiceClient does the same work directly against the JOBVIEWYC table in SQL Server.
' In the local client, each database operation first calls CheckUnit to confirm the job row
' exists, then opens its own short-lived connection to write one column set. Failures come back as
' text in the response's LastError instead of being thrown. The only shared state is the
' connection string, which is re-read from configuration on every use.
Option Strict On
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlClient

Namespace NorvoTix.RACVDDC
    ''' <summary>
    ''' The dispatch service's contract, as the service reference generated it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="RACVDDC.IRACVDDCService")>  _
    Public Interface IRACVDDCService

        ''' <summary>
        ''' The Action and ReplyAction strings must match the service's own contract, because the
        ''' SOAP action header is what routes each message. Renaming a method here does not change
        ''' what goes over the wire, and editing these strings will break matching.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRACVDDCService/Dispatch", ReplyAction:="http://tempuri.org/IRACVDDCService/DispatchResponse")>  _
        Function Dispatch(ByVal JobNumber As String) As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse

        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRACVDDCService/Enroute", ReplyAction:="http://tempuri.org/IRACVDDCService/EnrouteResponse")>  _
        Function Enroute(ByVal JobNumber As String) As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse

        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRACVDDCService/Arrived", ReplyAction:="http://tempuri.org/IRACVDDCService/ArrivedResponse")>  _
        Function Arrived(ByVal JobNumber As String) As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse

        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRACVDDCService/Transport", ReplyAction:="http://tempuri.org/IRACVDDCService/TransportResponse")>  _
        Function Transport(ByVal JobNumber As String) As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse

        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRACVDDCService/TransportArrived", ReplyAction:="http://tempuri.org/IRACVDDCService/TransportArrivedResponse")>  _
        Function TransportArrived(ByVal JobNumber As String) As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse

        ''' <summary>
        ''' Takes three strings in the order job number, completion code, reference, so positional
        ''' callers must keep that order.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRACVDDCService/FinishJob", ReplyAction:="http://tempuri.org/IRACVDDCService/FinishJobResponse")>  _
        Function FinishJob(ByVal JobNumber As String, ByVal Code As String, ByVal Ref As String) As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse

        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRACVDDCService/PreemptJob", ReplyAction:="http://tempuri.org/IRACVDDCService/PreemptJobResponse")>  _
        Function PreemptJob(ByVal JobNumber As String) As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse

        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRACVDDCService/GetDestination", ReplyAction:="http://tempuri.org/IRACVDDCService/GetDestinationResponse")>  _
        Function GetDestination(ByVal JobNumber As String) As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse

        ''' <summary>
        ''' The ETA travels as a plain integer. Nothing in the contract constrains its range.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRACVDDCService/UpdateETA", ReplyAction:="http://tempuri.org/IRACVDDCService/UpdateETAResponse")>  _
        Function UpdateETA(ByVal JobNumber As String, ByVal Eta As Integer) As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse

        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRACVDDCService/AddComment", ReplyAction:="http://tempuri.org/IRACVDDCService/AddCommentResponse")>  _
        Function AddComment(ByVal JobNumber As String, ByVal Comment As String) As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse

        ''' <summary>
        ''' This is the only operation in the contract that takes no job number.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRACVDDCService/RefreshAll", ReplyAction:="http://tempuri.org/IRACVDDCService/RefreshAllResponse")>  _
        Function RefreshAll() As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse

        ''' <summary>
        ''' Unlike every other operation, this one returns a bare list of code entries rather than a
        ''' RACVDDCResponse, so there is no LastError to inspect.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRACVDDCService/JobCompletionCodes", ReplyAction:="http://tempuri.org/IRACVDDCService/JobCompletionCodesResponse")>  _
        Function JobCompletionCodes() As System.Collections.Generic.List(Of DaldeNix.NorvoTix.RACVDDC.RACVDDCJCC)
    End Interface
    ''' <summary>
    ''' DebuggerStepThrough makes the debugger step over these one-line forwarders rather than into
    ''' them.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")>  _
    Public Class RACVDDCServiceClient
        Inherits System.ServiceModel.ClientBase(Of DaldeNix.NorvoTix.RACVDDC.IRACVDDCService)
        Implements DaldeNix.NorvoTix.RACVDDC.IRACVDDCService

        ''' <summary>
        ''' With no arguments, ClientBase looks up the one client endpoint in configuration whose
        ''' contract matches. It fails if there is no such endpoint or more than one.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub

        ''' <summary>
        ''' The name selects a specific endpoint element from configuration, which is needed when
        ''' several endpoints share this contract.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub

        ''' <summary>
        ''' Uses the binding from the named endpoint but replaces its address with the one given, so
        ''' the same configuration can point at different hosts.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub

        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub

        ''' <summary>
        ''' Needs no configuration at all, since the binding and address are both supplied in code.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub

        ''' <summary>
        ''' Every member forwards to MyBase.Channel, which ClientBase creates on first use.
        ''' Communication failures and service faults surface here as exceptions, unlike the local
        ''' client, which swallows them into LastError.
        ''' </summary>
        Public Function Dispatch(ByVal JobNumber As String) As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse Implements DaldeNix.NorvoTix.RACVDDC.IRACVDDCService.Dispatch
            Return MyBase.Channel.Dispatch(JobNumber)
        End Function

        Public Function Enroute(ByVal JobNumber As String) As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse Implements DaldeNix.NorvoTix.RACVDDC.IRACVDDCService.Enroute
            Return MyBase.Channel.Enroute(JobNumber)
        End Function

        Public Function Arrived(ByVal JobNumber As String) As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse Implements DaldeNix.NorvoTix.RACVDDC.IRACVDDCService.Arrived
            Return MyBase.Channel.Arrived(JobNumber)
        End Function

        Public Function Transport(ByVal JobNumber As String) As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse Implements DaldeNix.NorvoTix.RACVDDC.IRACVDDCService.Transport
            Return MyBase.Channel.Transport(JobNumber)
        End Function

        Public Function TransportArrived(ByVal JobNumber As String) As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse Implements DaldeNix.NorvoTix.RACVDDC.IRACVDDCService.TransportArrived
            Return MyBase.Channel.TransportArrived(JobNumber)
        End Function

        ''' <summary>
        ''' The arguments are passed through unchanged, so the remote service decides how the code
        ''' and reference are validated.
        ''' </summary>
        Public Function FinishJob(ByVal JobNumber As String, ByVal Code As String, ByVal Ref As String) As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse Implements DaldeNix.NorvoTix.RACVDDC.IRACVDDCService.FinishJob
            Return MyBase.Channel.FinishJob(JobNumber, Code, Ref)
        End Function

        Public Function PreemptJob(ByVal JobNumber As String) As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse Implements DaldeNix.NorvoTix.RACVDDC.IRACVDDCService.PreemptJob
            Return MyBase.Channel.PreemptJob(JobNumber)
        End Function

        Public Function GetDestination(ByVal JobNumber As String) As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse Implements DaldeNix.NorvoTix.RACVDDC.IRACVDDCService.GetDestination
            Return MyBase.Channel.GetDestination(JobNumber)
        End Function

        Public Function UpdateETA(ByVal JobNumber As String, ByVal Eta As Integer) As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse Implements DaldeNix.NorvoTix.RACVDDC.IRACVDDCService.UpdateETA
            Return MyBase.Channel.UpdateETA(JobNumber, Eta)
        End Function

        Public Function AddComment(ByVal JobNumber As String, ByVal Comment As String) As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse Implements DaldeNix.NorvoTix.RACVDDC.IRACVDDCService.AddComment
            Return MyBase.Channel.AddComment(JobNumber, Comment)
        End Function

        Public Function RefreshAll() As DaldeNix.NorvoTix.RACVDDC.RACVDDCResponse Implements DaldeNix.NorvoTix.RACVDDC.IRACVDDCService.RefreshAll
            Return MyBase.Channel.RefreshAll()
        End Function

        ''' <summary>
        ''' The code list comes from the service on each call. Nothing here caches it.
        ''' </summary>
        Public Function JobCompletionCodes() As System.Collections.Generic.List(Of DaldeNix.NorvoTix.RACVDDC.RACVDDCJCC) Implements DaldeNix.NorvoTix.RACVDDC.IRACVDDCService.JobCompletionCodes
            Return MyBase.Channel.JobCompletionCodes()
        End Function
    End Class

    ''' <summary>
    ''' Implements the same contract with direct SQL against JOBVIEWYC and no WCF channel. It does
    ''' not implement IDisposable, so code that treats both clients alike cannot rely on disposing
    ''' it. Every updating method follows the same shape: clear LastError, check the job exists, run
    ''' one parameterised UPDATE, and catch everything.
    ''' </summary>
    Public Class LocalRACVDDCServiceClient
        Implements IRACVDDCService

        ''' <summary>
        ''' The host program's connectionStrings entry "LRM_JALREBEX_YC".
        ''' </summary>
        Public Shared ReadOnly Property RACVconnectionString As String
            Get
                ' The value is read from configuration on each access. If the entry is missing,
                ' the lookup yields Nothing and reading ConnectionString throws; inside the
                ' methods below that exception lands in LastError.
                Return System.Configuration.ConfigurationManager.ConnectionStrings("LRM_JALREBEX_YC").ConnectionString
            End Get
        End Property

        ''' <summary>
        ''' Stamps DP_DATETIME on the job's row with the current time and returns a response whose
        ''' LastError is empty on success or holds a message on failure.
        ''' </summary>
        Public Function Dispatch(JobNumber As String) As RACVDDCResponse Implements IRACVDDCService.Dispatch
            Dim res As New RACVDDCResponse
            ' Starting with an empty string gives callers a simple rule: an empty LastError means
            ' the update ran.
            res.LastError = String.Empty
            Try
                ' CheckUnit counts rows with this job number. Zero means no update is attempted
                ' and the caller gets "Local - Unit Unknown". A count of two or more still passes,
                ' and the UPDATE then touches every matching row.
                If CheckUnit(JobNumber) > 0 Then
                    ' The existence check and the update use separate connections, so they are two
                    ' round trips with no transaction between them. The Using blocks close each
                    ' connection before the method returns.
                    Using conn As New SqlClient.SqlConnection(RACVconnectionString)
                        Using cmd As SqlClient.SqlCommand = conn.CreateCommand
                            cmd.CommandType = CommandType.Text
                            cmd.CommandText = "UPDATE JOBVIEWYC SET DP_DATETIME = @DP WHERE JOB_NO = @JobNo"
                            ' Date.Now is the clock of the machine running this code, not the
                            ' database server's clock.
                            cmd.Parameters.AddWithValue("@DP", Date.Now)
                            cmd.Parameters.AddWithValue("@JobNo", JobNumber)
                            cmd.Connection.Open()
                            ' The affected-row count is not examined. If the row disappears
                            ' between the check and the update, zero rows change and LastError
                            ' stays empty.
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                Else
                    ' This message is shared by all the local update methods, so callers can
                    ' recognise an unknown job the same way for every operation.
                    res.LastError = "Local - Unit Unknown"
                End If
            Catch ex As Exception
                ' Exceptions from CheckUnit, from opening the connection and from the UPDATE all
                ' end up here. For example, a dropped connection yields "Error updating Dispatch
                ' Time : " followed by the exception message, and nothing is thrown to the caller.
                res.LastError = "Error updating Dispatch Time : " & ex.Message
            End Try
            Return res
        End Function

        ''' <summary>
        ''' Follows the same check-then-update flow as Dispatch, but writes ER_DATETIME and uses its
        ''' own error prefix.
        ''' </summary>
        Public Function Enroute(JobNumber As String) As RACVDDCResponse Implements IRACVDDCService.Enroute
            Dim res As New RACVDDCResponse
            res.LastError = String.Empty
            Try
                If CheckUnit(JobNumber) > 0 Then
                    Using conn As New SqlClient.SqlConnection(RACVconnectionString)
                        Using cmd As SqlClient.SqlCommand = conn.CreateCommand
                            cmd.CommandType = CommandType.Text
                            cmd.CommandText = "UPDATE JOBVIEWYC SET ER_DATETIME = @DP WHERE JOB_NO = @JobNo"
                            cmd.Parameters.AddWithValue("@DP", Date.Now)
                            cmd.Parameters.AddWithValue("@JobNo", JobNumber)
                            cmd.Connection.Open()
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                Else
                    res.LastError = "Local - Unit Unknown"
                End If
            Catch ex As Exception
                res.LastError = "Error updating Enroute Time : " & ex.Message
            End Try
            Return res
        End Function

        ''' <summary>
        ''' Follows the same flow as Dispatch, but writes AR_DATETIME. Its error prefix reads
        ''' "Arrive Time".
        ''' </summary>
        Public Function Arrived(JobNumber As String) As RACVDDCResponse Implements IRACVDDCService.Arrived
            Dim res As New RACVDDCResponse
            res.LastError = String.Empty
            Try
                If CheckUnit(JobNumber) > 0 Then
                    Using conn As New SqlClient.SqlConnection(RACVconnectionString)
                        Using cmd As SqlClient.SqlCommand = conn.CreateCommand
                            cmd.CommandType = CommandType.Text
                            cmd.CommandText = "UPDATE JOBVIEWYC SET AR_DATETIME = @DP WHERE JOB_NO = @JobNo"
                            cmd.Parameters.AddWithValue("@DP", Date.Now)
                            cmd.Parameters.AddWithValue("@JobNo", JobNumber)
                            cmd.Connection.Open()
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                Else
                    res.LastError = "Local - Unit Unknown"
                End If
            Catch ex As Exception
                res.LastError = "Error updating Arrive Time : " & ex.Message
            End Try
            Return res
        End Function

        Public Function Transport(JobNumber As String) As RACVDDCResponse Implements IRACVDDCService.Transport
            Dim res As New RACVDDCResponse
            Return res
        End Function

        Public Function TransportArrived(JobNumber As String) As RACVDDCResponse Implements IRACVDDCService.TransportArrived
            Dim res As New RACVDDCResponse
            res.LastError = String.Empty
            Return res
        End Function

        ''' <summary>
        ''' The parameter is named CompletionCode here while the interface calls it Code. VB matches
        ''' Implements by signature, so named arguments must use Code when calling through the
        ''' interface and CompletionCode when calling this class directly.
        ''' </summary>
        Public Function FinishJob(JobNumber As String, CompletionCode As String, Ref As String) As RACVDDCResponse Implements IRACVDDCService.FinishJob
            Dim res As New RACVDDCResponse
            res.LastError = String.Empty
            Try
                If CheckUnit(JobNumber) > 0 Then
                    Using conn As New SqlClient.SqlConnection(RACVconnectionString)
                        Using cmd As SqlClient.SqlCommand = conn.CreateCommand
                            cmd.CommandType = CommandType.Text
                            ' The timestamp and the completion code are set in one statement, so
                            ' they change together or not at all.
                            cmd.CommandText = "UPDATE JOBVIEWYC SET JC_DATETIME = @DP, JC_Code = @JCCode WHERE JOB_NO = @JobNo"
                            cmd.Parameters.AddWithValue("@DP", Date.Now)
                            cmd.Parameters.AddWithValue("@JCCode", CompletionCode)
                            cmd.Parameters.AddWithValue("@JobNo", JobNumber)
                            cmd.Connection.Open()
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                Else
                    res.LastError = "Local - Unit Unknown"
                End If
            Catch ex As Exception
                res.LastError = "Error updating completion : " & ex.Message
            End Try
            Return res
        End Function

        Public Function PreemptJob(JobNumber As String) As RACVDDCResponse Implements IRACVDDCService.PreemptJob
            Dim res As New RACVDDCResponse
            Return res
        End Function

        Public Function GetDestination(JobNumber As String) As RACVDDCResponse Implements IRACVDDCService.GetDestination
            Dim res As New RACVDDCResponse
            Return res
        End Function

        ''' <summary>
        ''' Writes the integer ETA as given. Zero or negative values are stored unchanged because
        ''' nothing checks the range.
        ''' </summary>
        Public Function UpdateETA(JobNumber As String, Eta As Integer) As RACVDDCResponse Implements IRACVDDCService.UpdateETA
            Dim res As New RACVDDCResponse
            res.LastError = String.Empty
            Try
                If CheckUnit(JobNumber) > 0 Then
                    Using conn As New SqlClient.SqlConnection(RACVconnectionString)
                        Using cmd As SqlClient.SqlCommand = conn.CreateCommand
                            cmd.CommandType = CommandType.Text
                            cmd.CommandText = "UPDATE JOBVIEWYC SET ETA = @ETA WHERE JOB_NO = @JobNo"
                            ' Because Eta is an Integer, AddWithValue infers an int parameter, and
                            ' no conversion happens in SQL.
                            cmd.Parameters.AddWithValue("@ETA", Eta)
                            cmd.Parameters.AddWithValue("@JobNo", JobNumber)
                            cmd.Connection.Open()
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                Else
                    res.LastError = "Local - Unit Unknown"
                End If
            Catch ex As Exception
                res.LastError = "Error updating ETA : " & ex.Message
            End Try
            Return res
        End Function

        ''' <summary>
        ''' Replaces MDTCOMMENT rather than appending to it, so each call overwrites the previous
        ''' comment.
        ''' </summary>
        Public Function AddComment(JobNumber As String, Comment As String) As RACVDDCResponse Implements IRACVDDCService.AddComment
            Dim res As New RACVDDCResponse
            res.LastError = String.Empty
            Try
                If CheckUnit(JobNumber) > 0 Then
                    Using conn As New SqlClient.SqlConnection(RACVconnectionString)
                        Using cmd As SqlClient.SqlCommand = conn.CreateCommand
                            cmd.CommandType = CommandType.Text
                            cmd.CommandText = "UPDATE JOBVIEWYC SET MDTCOMMENT = @Com WHERE JOB_NO = @JobNo"
                            ' A Nothing, empty or whitespace-only comment, such as "   ", is sent
                            ' as DBNull.Value, which clears the column to SQL NULL. ADO.NET needs
                            ' DBNull rather than Nothing to send an actual NULL.
                            If String.IsNullOrWhiteSpace(Comment) Then
                                cmd.Parameters.AddWithValue("@Com", DBNull.Value)
                            Else
                                cmd.Parameters.AddWithValue("@Com", Comment)
                            End If

                            cmd.Parameters.AddWithValue("@JobNo", JobNumber)
                            cmd.Connection.Open()
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                Else
                    res.LastError = "Local - Unit Unknown"
                End If
            Catch ex As Exception
                res.LastError = "Error updating Comment : " & ex.Message
            End Try
            Return res
        End Function

        Public Function RefreshAll() As RACVDDCResponse Implements IRACVDDCService.RefreshAll
            Dim res As New RACVDDCResponse
            Return res
        End Function

        ''' <summary>
        ''' Builds a fixed list of nine codes in a set order, each with Desc equal to Code, without
        ''' touching the database. A new list is made on every call, so callers may change it
        ''' freely.
        ''' </summary>
        Public Function JobCompletionCodes() As List(Of RACVDDCJCC) Implements IRACVDDCService.JobCompletionCodes
            Dim codes As New List(Of RACVDDCJCC)()
            Dim cc As New RACVDDCJCC
            cc.Code = "CANCEL"
            cc.Desc = "CANCEL"
            codes.Add(cc)
            ' A fresh instance is made before each entry, which keeps every list element distinct
            ' whether RACVDDCJCC is a class or a structure.
            cc = New RACVDDCJCC
            cc.Code = "EHAA"
            cc.Desc = "EHAA"
            codes.Add(cc)
            cc = New RACVDDCJCC
            cc.Code = "EHFR"
            cc.Desc = "EHFR"
            codes.Add(cc)
            cc = New RACVDDCJCC
            cc.Code = "EHMS"
            cc.Desc = "EHMS"
            codes.Add(cc)
            cc = New RACVDDCJCC
            cc.Code = "MEMABSNT"
            cc.Desc = "MEMABSNT"
            codes.Add(cc)
            cc = New RACVDDCJCC
            cc.Code = "OWNARR"
            cc.Desc = "OWNARR"
            codes.Add(cc)
            cc = New RACVDDCJCC
            cc.Code = "REFUSED"
            cc.Desc = "REFUSED"
            codes.Add(cc)
            cc = New RACVDDCJCC
            cc.Code = "EHFRP"
            cc.Desc = "EHFRP"
            codes.Add(cc)
            cc = New RACVDDCJCC
            cc.Code = "REALLOC"
            cc.Desc = "REALLOC"
            codes.Add(cc)
            Return codes
        End Function

        ''' <summary>
        ''' Returns the number of JOBVIEWYC rows whose JOB_NO equals jobNo. Every local update
        ''' method requires a result above zero. Exceptions are not caught here; they propagate to
        ''' the caller's Try block.
        ''' </summary>
        Private Function CheckUnit(jobNo As String) As Integer
            Using conn As New SqlClient.SqlConnection(RACVconnectionString)
                Using cmd As SqlClient.SqlCommand = conn.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' COUNT without GROUP BY always yields exactly one row, so ExecuteScalar
                    ' returns an integer even when nothing matches. For example, an unknown job
                    ' gives 0, not Nothing.
                    cmd.CommandText = "SELECT COUNT(JOB_NO) FROM JOBVIEWYC WHERE JOB_NO = @JobNo"
                    cmd.Parameters.AddWithValue("@JobNo", jobNo)
                    cmd.Connection.Open()
                    ' Returning from inside the Using blocks still disposes the command and the
                    ' connection. If jobNo is Nothing, AddWithValue leaves the parameter without a
                    ' value, SQL Server rejects the query, and the calling method reports that as
                    ' LastError.
                    Return CInt(cmd.ExecuteScalar)
                End Using
            End Using
        End Function
    End Class
End Namespace
