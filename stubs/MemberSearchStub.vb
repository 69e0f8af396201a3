Imports System.Net
Imports System.Web.Script.Serialization

' Stand-in for the EasyBuild member-search web service: a POST of a JSON search (the fields of
' MemberSearchContract) is answered {"d":[...]} with the members of Data/Members.json that match
' every criterion set, in any letter case; {"d":[]} when none does.
Public Class MemberSearchStub

    Private Shared ReadOnly Criteria As String() = {"MemberNumber", "FirstName", "LastName", "DOB", "MemberStatus", "AddressLine1"}
    Private Shared members As List(Of Dictionary(Of String, Object))

    Public Shared Sub Start(port As Integer)
        members = New JavaScriptSerializer().Deserialize(Of List(Of Dictionary(Of String, Object)))(IO.File.ReadAllText(IO.Path.Combine("stubs", "Data", "Members.json")))
        HttpStub.Listen(port, AddressOf Handle)
    End Sub

    Private Shared Sub Handle(context As HttpListenerContext, body As String)
        Dim json As New JavaScriptSerializer
        Dim search = json.Deserialize(Of Dictionary(Of String, Object))(body)
        Dim given = Criteria.Where(Function(c) search.ContainsKey(c) AndAlso Not String.IsNullOrEmpty(CStr(search(c))))
        Dim found = members.Where(Function(m) given.All(Function(c) String.Equals(CStr(search(c)), If(m.ContainsKey(c), CStr(m(c)), Nothing), StringComparison.OrdinalIgnoreCase))).ToList()
        HttpStub.Reply(context, 200, "application/json", json.Serialize(New Dictionary(Of String, Object) From {{"d", found}}))
    End Sub

End Class
