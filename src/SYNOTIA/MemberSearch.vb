' Posts a fixed JSON search request to a URL and returns the raw JSON reply. The constructor
' stores the URL and body, and Search sends them through CallWebService. Search maps the empty
' result {"d":[]} to Nothing, so callers can test for no matches.
Imports System.Text
Imports System.IO
Imports System.Net

Namespace SYNOTIA
    Public Class MemberSearch

        Private easyBuildURL As String
        Private requestJSON As String

        Public Sub New(ByVal url As String, ByVal searchRequestJSON As String)
            easyBuildURL = url
            requestJSON = searchRequestJSON
        End Sub

        Public Function Search() As String

            Dim responseJSON As String = CallWebService()

            ' Only case is ignored in this comparison, so an empty reply with extra whitespace,
            ' such as {"d": []}, is returned as text rather than Nothing.
            If responseJSON.Equals("{""d"":[]}", StringComparison.CurrentCultureIgnoreCase) Then
                Return Nothing
            Else
                Return responseJSON
            End If

        End Function

        Private Function CallWebService() As String

            Dim responseJSON As String = String.Empty
            Dim oRequest As HttpWebRequest = CType(WebRequest.Create(easyBuildURL), HttpWebRequest)

            oRequest.Accept = "application/json"
            oRequest.ContentType = "application/json"
            oRequest.UserAgent = "EasyLink"
            oRequest.Method = "POST"

            Dim encoding As New UTF8Encoding
            ' GetBytes writes no byte-order mark. ContentLength is the byte count rather than the
            ' character count, so "é" adds 2.
            Dim requestBytes() As Byte = encoding.GetBytes(requestJSON)

            oRequest.ContentLength = requestBytes.Length

            Using Stream As IO.Stream = oRequest.GetRequestStream
                Stream.Write(requestBytes, 0, requestBytes.Length)
            End Using

            ' Calls the EB Web Service and returns the JSON result
            Using oResponse As HttpWebResponse = CType(oRequest.GetResponse, HttpWebResponse)
                ' GetResponse already throws a WebException for 4xx and 5xx replies, so this check
                ' only turns other non-200 statuses, such as 204, into an error.
                If Not oResponse.StatusCode = HttpStatusCode.OK Then
                    Throw New WebException("EasyBuild Web Service call for member search failed with a staus of " & oResponse.StatusCode.ToString() & " - " & oResponse.StatusDescription)
                End If
                Using oResponseStream As New StreamReader(oResponse.GetResponseStream)
                    responseJSON = oResponseStream.ReadToEnd()
                End Using
            End Using

            Return responseJSON

        End Function

    End Class

End Namespace
