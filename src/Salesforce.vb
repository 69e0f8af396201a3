' Wraps one Salesforce SOAP session. The constructor stores the credentials and the login
' endpoint. Login creates the SforceService binding, then switches it to the server URL and
' session id that the login returns, and every other operation reuses that binding. Login must
' succeed before Describe, UpdateTechnician, AddCertificate or Logout are called, since each of
' them calls mBinding. Each operation returns a Boolean; on failure it writes the reason plus
' GetConfiguration's environment summary into LastErrorMessage.
Option Explicit On 

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Text
Imports DaldeNix.sforce
Imports EasyLinkGlobals
Imports Microsoft.VisualBasic
Imports System.Net

Public Class Salesforce
    Implements IDisposable

    ''' <summary>
    ''' Written only on failure and never cleared by a later success, so read it only after an
    ''' operation has returned False.
    ''' </summary>
    Private mLastErrorMessage As String

    Public ReadOnly Property LastErrorMessage As String
        Get
            Return mLastErrorMessage
        End Get
    End Property

    Private mBinding As DaldeNix.sforce.SforceService
    Private mUsername As String
    Private mPassword As String
    Private mToken As String
    Private mEndPoint As String
    Private mOriginalEndpoint As String
    ''' <summary>
    ''' Empty until a login succeeds, so an error from a failed login shows an empty logged-in
    ''' server.
    ''' </summary>
    Private mLoggedInEndPoint As String

    '#####################################
    ' Login the SalesForce server
    '#####################################

    Public Sub New(ByVal username As String, ByVal password As String, ByVal token As String, ByVal endPoint As String)
        mUsername = username
        mPassword = password
        mToken = token
        mEndPoint = endPoint
        mLoggedInEndPoint = String.Empty
    End Sub

    Protected Friend Function Login() As Boolean


        mBinding = New SforceService()
        ' The timeout is in milliseconds, so each SOAP call may wait up to 60 seconds.
        mBinding.Timeout = 60000
        mBinding.Url = mEndPoint

        Dim cr As LoginResult

        Try
            ' Salesforce expects the security token appended to the password in a single password
            ' argument.
            cr = mBinding.login(mUsername, mPassword & mToken)
        Catch ex As SoapException
            mLastErrorMessage = ex.ToString()
            mLastErrorMessage &= GetConfiguration()
            Return False
        End Try


        mOriginalEndpoint = mBinding.Url
        ' Later calls go to the server URL from the login result, and the session header carries
        ' the session id on each request.
        mBinding.Url = cr.serverUrl
        mLoggedInEndPoint = cr.serverUrl
        mBinding.SessionHeaderValue = New SessionHeader()
        mBinding.SessionHeaderValue.sessionId = cr.sessionId

        Return True
    End Function

    Protected Friend Function Describe() As Boolean

        Try
            ' Returns True when describeGlobal and describeSObjects for the four named objects
            ' both complete without a SoapException.
            Dim dgr As DescribeGlobalResult = mBinding.describeGlobal()

            ' Get the number of items that are in the array that represents the
            ' set of objects in the dgr array variable.
            Dim numberSObjects As Integer = dgr.sobjects.Count

            Dim objectNames As List(Of String) = New List(Of String)
            objectNames.Add("Work_Order__c")
            objectNames.Add("Attachment")
            objectNames.Add("User")
            objectNames.Add("Contact")

            Dim dos() As DescribeSObjectResult = mBinding.describeSObjects(objectNames.ToArray())
            Dim i As Integer = dos.Count()

        Catch ex As SoapException
            mLastErrorMessage = ex.ToString()
            mLastErrorMessage &= GetConfiguration()
            Return False
        End Try

        Return True
    End Function

    '#####################################
    ' Job execute from Norvotix
    '#####################################
    Protected Friend Function UpdateTechnician(ByVal jobExternalID As String, ByVal userExternalID As String, ByVal vendorExternalID As String) As Boolean
        Dim sra() As SaveResult

        Try

            ' Setting Id makes update change the existing Work_Order__c record. Only the fields
            ' supplied as XML elements in Any are sent.
            Dim job As sObject = New sObject()
            job.type = "Work_Order__c"
            job.Id = jobExternalID

            ' The XmlDocument serves only to create the field elements, which are never added to
            ' the document itself.
            Dim xmlDoc As XmlDocument = New XmlDocument
            Dim tech As XmlElement = xmlDoc.CreateElement("Technician_Name__c")
            tech.InnerText = userExternalID
            Dim company As XmlElement = xmlDoc.CreateElement("Company__c")
            company.InnerText = vendorExternalID

            Dim nodes As List(Of XmlElement) = New List(Of XmlElement)
            nodes.Add(tech)
            nodes.Add(company)
            job.Any = nodes.ToArray

            Dim records = New List(Of sObject)
            records.Add(job)
            sra = mBinding.update(records.ToArray())

            ' One record is sent, so one SaveResult comes back. A failure joins all of its errors,
            ' one per line, for example "INVALID_ID message".
            For Each sr As SaveResult In sra.ToList
                If sr.success = False Then
                    mLastErrorMessage = String.Empty
                    For Each err As [Error] In sr.errors.ToList
                        mLastErrorMessage &= err.statusCode.ToString() & " " & err.message & vbCrLf
                    Next
                    mLastErrorMessage &= GetConfiguration()
                    Return False
                End If
            Next

        Catch ex As SoapException
            mLastErrorMessage = ex.ToString()
            mLastErrorMessage &= GetConfiguration()
            Return False
        End Try

        Return True
    End Function

    Protected Friend Function AddCertificate(ByVal jobExternalID As String, ByVal certificates As List(Of EasyLinkKVP(Of String, String))) As Boolean

        Try

            ' Add to List 
            Dim xmlDoc As XmlDocument = New XmlDocument
            ' All attachments go to Salesforce in a single create call, one record per
            ' certificate, each linked to the job through ParentID.
            Dim records = New List(Of sObject)

            For Each cert As EasyLinkKVP(Of String, String) In certificates

                Dim nodes As List(Of XmlElement) = New List(Of XmlElement)

                Dim attachment As sObject = New sObject
                attachment.type = "Attachment"

                Dim parentID As XmlElement = xmlDoc.CreateElement("ParentID")
                parentID.InnerText = jobExternalID
                nodes.Add(parentID)

                Dim name As XmlElement = xmlDoc.CreateElement("Name")
                name.InnerText = cert.Key
                nodes.Add(name)

                Dim contentType As XmlElement = xmlDoc.CreateElement("ContentType")
                ' Every certificate is labelled as a PDF whatever its name.
                contentType.InnerText = "application/pdf"
                nodes.Add(contentType)

                Dim body As XmlElement = xmlDoc.CreateElement("Body")
                ' Body is a base64 field, so cert.Value must already hold base64 text.
                body.InnerText = cert.Value
                nodes.Add(body)

                attachment.Any = nodes.ToArray
                records.Add(attachment)

            Next

            ' Save to Salesforce 
            Dim sra() As SaveResult = mBinding.create(records.ToArray())

            ' Process the returning results
            For Each sr As SaveResult In sra.ToList
                ' The check stops at the first failed result, and any results after it are not
                ' examined.
                If sr.success = False Then
                    mLastErrorMessage = String.Empty
                    For Each err As [Error] In sr.errors.ToList
                        mLastErrorMessage &= err.statusCode.ToString() & " " & err.message & vbCrLf
                    Next
                    mLastErrorMessage &= GetConfiguration()
                    Return False
                End If
            Next

        Catch ex As SoapException
            mLastErrorMessage = ex.ToString()
            mLastErrorMessage &= GetConfiguration()
            Return False
        End Try

        Return True
    End Function

    Protected Friend Function Logout() As Boolean
        Try
            mBinding.logout()

        Catch ex As SoapException
            mLastErrorMessage = ex.ToString()
            mLastErrorMessage &= GetConfiguration()
            Return False
        End Try

        Return True
    End Function

    Private Function GetConfiguration() As String
        ' Starts with a line break so the summary lands on its own line after the error text. The
        ' password and token are written as fixed asterisks, never as their values.
        Dim conString As New StringBuilder(vbCrLf)
        conString.Append("(Environment: [URL: ")
        conString.Append(mEndPoint)
        conString.Append("], [username: ")
        conString.Append(mUsername)
        conString.Append("], [Password: ")
        conString.Append("********")
        conString.Append("], [Token: ")
        conString.Append("********")
        conString.Append("], [Server Logged In: ")
        conString.Append(mLoggedInEndPoint)
        conString.Append("] )")
        Return conString.ToString
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Makes repeated Dispose calls do nothing after the first.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                mBinding.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
