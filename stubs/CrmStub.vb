Imports System.Net
Imports System.Security
Imports System.Xml

' Stand-in for the CRM's SOAP 1.1 partner API: login against its own user, password and token
' (Data/Crm.xml), then describeGlobal, describeSObjects, update, create and logout on the records
' of that file, with the session id that login gave. A GET shows its records.
Public Class CrmStub

    Private Const Partner As String = "urn:partner.soap.sforce.com"
    Private Shared ReadOnly Store As New XmlDocument
    Private Shared ReadOnly Sessions As New HashSet(Of String)
    Private Shared url As String

    Public Shared Sub Start(port As Integer)
        url = "http://127.0.0.1:" & port & "/services/Soap/u/30.0"
        HttpStub.ListenSoap(port, Store, "Crm.xml", AddressOf Handle)
    End Sub

    Private Shared Sub Handle(context As HttpListenerContext, request As XmlDocument)
        Dim call_ = request.GetElementsByTagName("Body", "http://schemas.xmlsoap.org/soap/envelope/")(0).FirstChild
        Dim crm = Store.DocumentElement
        Dim result As String = ""
        If call_.LocalName = "login" Then
            If call_("username", Partner).InnerText <> crm.GetAttribute("user") OrElse
               call_("password", Partner).InnerText <> crm.GetAttribute("password") & crm.GetAttribute("token") Then
                Fault(context, "INVALID_LOGIN", "INVALID_LOGIN: Invalid username, password, security token; or user locked out.")
                Return
            End If
            Dim session = Guid.NewGuid().ToString("N")
            Sessions.Add(session)
            result = "<result><serverUrl>" & url & "/org</serverUrl><sessionId>" & session & "</sessionId></result>"
        Else
            Dim header = request.GetElementsByTagName("sessionId", Partner)
            ' A session here stays valid until logout or until the process ends, whereas
            ' Salesforce also ends a session after its inactivity timeout.
            If header.Count = 0 OrElse Not Sessions.Contains(header(0).InnerText) Then
                Fault(context, "INVALID_SESSION_ID", "INVALID_SESSION_ID: Invalid Session ID found in SessionHeader")
                Return
            End If
            Select Case call_.LocalName
                Case "logout"
                    Sessions.Remove(header(0).InnerText)
                Case "describeGlobal"
                    result = "<result>"
                    ' Each type gives only its name, whereas Salesforce's describeGlobal also
                    ' reports the encoding, the batch size and each type's flags.
                    For Each type As XmlElement In crm.SelectNodes("sobject")
                        result &= "<sobjects><name>" & type.GetAttribute("name") & "</name></sobjects>"
                    Next
                    result &= "</result>"
                Case "describeSObjects"
                    For Each name As XmlNode In call_.ChildNodes
                        If crm.SelectSingleNode("sobject[@name='" & name.InnerText & "']") Is Nothing Then
                            Fault(context, "INVALID_TYPE", "INVALID_TYPE: sObject type '" & name.InnerText & "' is not supported.")
                            Return
                        End If
                        ' Only the name comes back here; Salesforce also describes each type's
                        ' fields.
                        result &= "<result><name>" & name.InnerText & "</name></result>"
                    Next
                Case "update", "create"
                    For Each record As XmlElement In call_.ChildNodes
                        result &= Save(call_.LocalName, record)
                    Next
            End Select
        End If
        HttpStub.Reply(context, 200, "text/xml", "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/""><soapenv:Body><" &
                       call_.LocalName & "Response xmlns=""" & Partner & """>" & result & "</" & call_.LocalName & "Response></soapenv:Body></soapenv:Envelope>")
    End Sub

    ''' <summary>
    ''' Update sets the fields of a record it holds, by Id; create adds a record whose ParentID it
    ''' holds. Either way the SaveResult says how it went.
    ''' </summary>
    Private Shared Function Save(operation As String, sent As XmlElement) As String
        Dim type = sent("type", "urn:sobject.partner.soap.sforce.com").InnerText
        Dim target As XmlElement
        If operation = "update" Then
            target = Store.DocumentElement.SelectSingleNode("sobject[@name='" & type & "']/record[@Id='" & sent("Id", "urn:sobject.partner.soap.sforce.com")?.InnerText & "']")
            If target Is Nothing Then Return Failed("INVALID_ID_FIELD", "invalid record id")
        Else
            Dim parent = sent.SelectSingleNode("*[local-name()='ParentID']")
            If parent Is Nothing OrElse Store.DocumentElement.SelectSingleNode("sobject/record[@Id='" & parent.InnerText & "']") Is Nothing Then
                Return Failed("INVALID_CROSS_REFERENCE_KEY", "invalid cross reference id")
            End If
            target = Store.CreateElement("record")
            target.SetAttribute("Id", "00P" & Guid.NewGuid().ToString("N").Substring(0, 15))
            Store.DocumentElement.SelectSingleNode("sobject[@name='" & type & "']").AppendChild(target)
        End If
        For Each field As XmlElement In sent.ChildNodes
            ' Any field name is stored just as it was sent, whereas Salesforce rejects a field
            ' that the type lacks with INVALID_FIELD.
            If field.LocalName <> "type" AndAlso field.LocalName <> "Id" Then target.SetAttribute(field.LocalName, field.InnerText)
        Next
        Return "<result><id>" & target.GetAttribute("Id") & "</id><success>true</success></result>"
    End Function

    Private Shared Function Failed(code As String, message As String) As String
        Return "<result><errors><message>" & message & "</message><statusCode>" & code & "</statusCode></errors><success>false</success></result>"
    End Function

    Private Shared Sub Fault(context As HttpListenerContext, code As String, message As String)
        HttpStub.Reply(context, 500, "text/xml", "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/""><soapenv:Body><soapenv:Fault><faultcode>" &
                       code & "</faultcode><faultstring>" & SecurityElement.Escape(message) & "</faultstring></soapenv:Fault></soapenv:Body></soapenv:Envelope>")
    End Sub

End Class
