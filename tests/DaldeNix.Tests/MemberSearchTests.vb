Imports System.Net
Imports System.Web.Script.Serialization
Imports DaldeNix.SYNOTIA

Public Class MemberSearchTests

    Private Const Url As String = "http://127.0.0.1:8733/MemberSearch.asmx/Search"

    Private Function Criteria(search As MemberSearchContract) As String
        ' The criteria travel as the JSON form of the contract.
        Return New JavaScriptSerializer().Serialize(search)
    End Function

    <Fact>
    Public Sub SearchByLastNameReturnsTheMatchingMembers()
        Dim json = New MemberSearch(Url, Criteria(New MemberSearchContract With {.EmployeeID = 7, .LoginToken = "T", .LastName = "nguyen"})).Search()
        ' The response wraps the member list in a "d" property, which this unwraps.
        Dim found = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, List(Of SYNOTIA_Member)))(json)("d")
        ' The two matches come back in member-number order.
        Assert.Equal({"3100456", "3100789"}, found.Select(Function(m) m.MemberNumber))
        Assert.Equal(3053, found(0).BillingSuburbID)
        Assert.Equal("Home Assist", found(0).AssetData.Single().ProductType)
        Assert.Null(found(1).AssetData)
        ' Matching ignores case, since "nguyen" and "Nguyen" both find members. Adding FirstName
        ' narrows the result to one member.
        Dim one = New MemberSearch(Url, Criteria(New MemberSearchContract With {.LastName = "Nguyen", .FirstName = "Tom"})).Search()
        Assert.Contains("""MemberNumber"":""3100789""", one)
        Assert.DoesNotContain("3100456", one)
    End Sub

    <Fact>
    Public Sub SearchThatMatchesNobodyGivesNothing()
        ' No match gives Nothing, not an empty JSON list.
        Assert.Null(New MemberSearch(Url, Criteria(New MemberSearchContract With {.LastName = "Nobody"})).Search())
    End Sub

    <Fact>
    Public Sub ServiceThatDoesNotAnswerThrows()
        ' The request to an address with no service fails, and Search lets the WebException out.
        Assert.Throws(Of WebException)(Function() New MemberSearch("http://127.0.0.1:9/MemberSearch", "{}").Search())
    End Sub

End Class
