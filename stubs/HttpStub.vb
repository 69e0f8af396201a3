Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

''' <summary>
''' The HTTP listener that the web-service stand-ins share: one handler a port, on 127.0.0.1.
''' </summary>
Public Module HttpStub

    Public Sub Listen(port As Integer, handle As Action(Of HttpListenerContext, String))
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim loopThread As New Threading.Thread(
            Sub()
                Do
                    Dim context = listener.GetContext()
                    Dim body As String
                    Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                        body = reader.ReadToEnd()
                    End Using
                    Try
                        handle(context, body)
                    Catch ex As Exception
                        ' A handler exception is answered as a plain-text 500 carrying only the
                        ' exception's message, not the SOAP fault envelope that a real SOAP
                        ' service sends.
                        Reply(context, 500, "text/plain", ex.Message)
                    End Try
                Loop
            End Sub)
        loopThread.IsBackground = True
        loopThread.Start()
    End Sub

    ''' <summary>
    ''' A SOAP stand-in over the records of its data file: a GET shows them, and each POST's
    ''' envelope goes to handle, one request at a time.
    ''' </summary>
    Public Sub ListenSoap(port As Integer, store As XmlDocument, dataFile As String, handle As Action(Of HttpListenerContext, XmlDocument))
        store.Load(Path.Combine("stubs", "Data", dataFile))
        Listen(port,
            Sub(context, body)
                SyncLock store
                    If context.Request.HttpMethod = "GET" Then
                        Reply(context, 200, "text/xml", store.OuterXml)
                    Else
                        Dim request As New XmlDocument
                        request.LoadXml(body)
                        handle(context, request)
                    End If
                End SyncLock
            End Sub)
    End Sub

    Public Sub Reply(context As HttpListenerContext, status As Integer, contentType As String, text As String)
        Dim bytes = Encoding.UTF8.GetBytes(text)
        context.Response.StatusCode = status
        context.Response.ContentType = contentType & "; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

End Module
