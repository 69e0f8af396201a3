Imports System.Net
Imports System.Security
Imports System.Xml

' Stand-in for the NorvoTix dispatch service (IRACVDDCService): SOAP 1.2 with WS-Addressing, as
' Mono's WCF client sends it over wsHttpBinding without security. It keeps the status of its own
' jobs (Data/Dispatch.xml): the times of each step, completion code and reference, ETA and comment,
' and answers LastError for a job it does not hold. A GET shows its jobs.
Public Class DispatchServiceStub

    Private Shared ReadOnly Store As New XmlDocument

    Public Shared Sub Start(port As Integer)
        HttpStub.ListenSoap(port, Store, "Dispatch.xml", AddressOf Handle)
    End Sub

    Private Shared Sub Handle(context As HttpListenerContext, request As XmlDocument)
        Dim operation = request.GetElementsByTagName("Body", "http://www.w3.org/2003/05/soap-envelope")(0).FirstChild
        Dim messageId = request.GetElementsByTagName("MessageID", "http://www.w3.org/2005/08/addressing")
        Dim result As String
        If operation.LocalName = "JobCompletionCodes" Then
            result = ""
            For Each code As XmlElement In Store.DocumentElement.SelectNodes("code")
                result &= "<b:RACVDDCJCC><b:Code>" & SecurityElement.Escape(code.GetAttribute("Code")) & "</b:Code><b:Desc>" & SecurityElement.Escape(code.GetAttribute("Desc")) & "</b:Desc></b:RACVDDCJCC>"
            Next
        Else
            result = "<b:LastError>" & SecurityElement.Escape(Apply(operation)) & "</b:LastError><b:Result>0</b:Result>"
        End If
        HttpStub.Reply(context, 200, "application/soap+xml",
            "<s:Envelope xmlns:s=""http://www.w3.org/2003/05/soap-envelope"" xmlns:a=""http://www.w3.org/2005/08/addressing""><s:Header>" &
            "<a:Action s:mustUnderstand=""1"">http://tempuri.org/IRACVDDCService/" & operation.LocalName & "Response</a:Action>" &
            If(messageId.Count > 0, "<a:RelatesTo>" & messageId(0).InnerText & "</a:RelatesTo>", "") & "</s:Header><s:Body>" &
            "<" & operation.LocalName & "Response xmlns=""http://tempuri.org/""><" & operation.LocalName & "Result xmlns:b=""http://schemas.datacontract.org/2004/07/NorvoTix.Manager.RACVDDC"" xmlns:i=""http://www.w3.org/2001/XMLSchema-instance"">" &
            result & "</" & operation.LocalName & "Result></" & operation.LocalName & "Response></s:Body></s:Envelope>")
    End Sub

    ''' <summary>
    ''' Stores what the operation reports on its job; returns the LastError, "" when it went well.
    ''' </summary>
    Private Shared Function Apply(operation As XmlNode) As String
        If operation.LocalName = "RefreshAll" Then Return ""
        Dim jobNumber = operation("JobNumber", "http://tempuri.org/").InnerText
        Dim job = CType(Store.DocumentElement.SelectSingleNode("job[@JobNumber='" & jobNumber & "']"), XmlElement)
        If job Is Nothing Then Return "Job " & jobNumber & " is not held by NorvoTix"
        Dim now = Date.Now.ToString("s")
        Select Case operation.LocalName
            Case "FinishJob"
                job.SetAttribute("FinishJob", now)
                job.SetAttribute("Code", operation("Code", "http://tempuri.org/").InnerText)
                job.SetAttribute("Ref", operation("Ref", "http://tempuri.org/").InnerText)
            Case "UpdateETA"
                job.SetAttribute("Eta", operation("Eta", "http://tempuri.org/").InnerText)
            Case "AddComment"
                job.SetAttribute("Comment", operation("Comment", "http://tempuri.org/").InnerText)
            Case "GetDestination"
            Case Else
                job.SetAttribute(operation.LocalName, now)
        End Select
        Return ""
    End Function

End Class
