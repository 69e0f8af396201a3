Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Xml.Serialization

' The CRM's SOAP proxy (partner API), as its web reference gives it: only the calls and types
' that Salesforce.vb uses.
Namespace sforce

    <System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Web.Services.WebServiceBindingAttribute(Name:="SoapBinding", [Namespace]:="urn:partner.soap.sforce.com")>
    Partial Public Class SforceService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Every method marked SoapHeader("SessionHeaderValue") sends this as a SOAP header, which
        ''' is every method except login. Nothing in this class fills it from login's result, so the
        ''' caller must set it to a SessionHeader holding LoginResult.sessionId before making the
        ''' other calls.
        ''' </summary>
        Public SessionHeaderValue As SessionHeader

        ''' <summary>
        ''' This is the only call without the session header. Wrapped, literal style sends username
        ''' and password as child elements of a single login element in the partner namespace.
        ''' </summary>
        <SoapDocumentMethod("", RequestNamespace:="urn:partner.soap.sforce.com", ResponseNamespace:="urn:partner.soap.sforce.com", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function login(ByVal username As String, ByVal password As String) As <XmlElement("result")> LoginResult
            ' Invoke serializes the arguments in order and returns the reply's parts as an array,
            ' with the result element at item 0. A SOAP fault, such as a rejected login, is raised
            ' as a SoapException instead of being returned.
            Dim results() As Object = Me.Invoke("login", New Object() {username, password})
            Return CType(results(0), LoginResult)
        End Function

        <SoapHeader("SessionHeaderValue"),
         SoapDocumentMethod("", RequestNamespace:="urn:partner.soap.sforce.com", ResponseNamespace:="urn:partner.soap.sforce.com", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function describeGlobal() As <XmlElement("result")> DescribeGlobalResult
            ' New Object(-1) {} is an empty argument array, so describeGlobal sends an empty
            ' element that carries only the session header.
            Dim results() As Object = Me.Invoke("describeGlobal", New Object(-1) {})
            Return CType(results(0), DescribeGlobalResult)
        End Function

        <SoapHeader("SessionHeaderValue"),
         SoapDocumentMethod("", RequestNamespace:="urn:partner.soap.sforce.com", ResponseNamespace:="urn:partner.soap.sforce.com", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function describeSObjects(<XmlElement("sObjectType")> ByVal sObjectType() As String) As <XmlElement("result")> DescribeSObjectResult()
            ' The whole array is passed as a single argument. The XmlElement attribute on the
            ' parameter writes each name as its own sibling sObjectType element, with no wrapping
            ' element.
            Dim results() As Object = Me.Invoke("describeSObjects", New Object() {sObjectType})
            Return CType(results(0), DescribeSObjectResult())
        End Function

        <SoapHeader("SessionHeaderValue"),
         SoapDocumentMethod("", RequestNamespace:="urn:partner.soap.sforce.com", ResponseNamespace:="urn:partner.soap.sforce.com", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function update(<XmlElement("sObjects")> ByVal sObjects() As sObject) As <XmlElement("result")> SaveResult()
            ' A record the server refuses comes back as a SaveResult with success False and its
            ' errors, not as an exception, so each result in the array needs checking.
            Dim results() As Object = Me.Invoke("update", New Object() {sObjects})
            Return CType(results(0), SaveResult())
        End Function

        <SoapHeader("SessionHeaderValue"),
         SoapDocumentMethod("", RequestNamespace:="urn:partner.soap.sforce.com", ResponseNamespace:="urn:partner.soap.sforce.com", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function create(<XmlElement("sObjects")> ByVal sObjects() As sObject) As <XmlElement("result")> SaveResult()
            Dim results() As Object = Me.Invoke("create", New Object() {sObjects})
            Return CType(results(0), SaveResult())
        End Function

        <SoapHeader("SessionHeaderValue"),
         SoapDocumentMethod("", RequestNamespace:="urn:partner.soap.sforce.com", ResponseNamespace:="urn:partner.soap.sforce.com", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Sub logout()
            ' logout's reply is discarded, and SessionHeaderValue is left holding the ended
            ' session.
            Me.Invoke("logout", New Object(-1) {})
        End Sub

    End Class

    <XmlType([Namespace]:="urn:partner.soap.sforce.com"),
     XmlRoot([Namespace]:="urn:partner.soap.sforce.com", IsNullable:=False)>
    Partial Public Class SessionHeader
        Inherits System.Web.Services.Protocols.SoapHeader

        Public sessionId As String
    End Class

    <XmlType([Namespace]:="urn:partner.soap.sforce.com")>
    Partial Public Class LoginResult
        Public serverUrl As String
        Public sessionId As String
    End Class

    <XmlType([Namespace]:="urn:partner.soap.sforce.com")>
    Partial Public Class DescribeGlobalResult
        ''' <summary>
        ''' DescribeSObjectResult declares no members, so whatever each sobjects element holds is
        ''' dropped on reading; only the number of entries can be used.
        ''' </summary>
        <XmlElement("sobjects")>
        Public sobjects() As DescribeSObjectResult
    End Class

    <XmlType([Namespace]:="urn:partner.soap.sforce.com")>
    Partial Public Class DescribeSObjectResult
    End Class

    <XmlType([Namespace]:="urn:sobject.partner.soap.sforce.com")>
    Partial Public Class sObject
        Public type As String
        Public Id As String
        ''' <summary>
        ''' Every field other than type and Id travels here as a raw XmlElement that the caller
        ''' builds. XmlAnyElement writes these elements out unchanged after type and Id.
        ''' </summary>
        <XmlAnyElement()>
        Public Any() As XmlElement
    End Class

    <XmlType([Namespace]:="urn:partner.soap.sforce.com")>
    Partial Public Class SaveResult
        <XmlElement("errors")>
        Public errors() As [Error]
        Public id As String
        Public success As Boolean
    End Class

    <XmlType([Namespace]:="urn:partner.soap.sforce.com")>
    Partial Public Class [Error]
        Public message As String
        Public statusCode As StatusCode
    End Class

    ''' <summary>
    ''' Only two codes are declared. XmlSerializer throws InvalidOperationException when a reply
    ''' carries any other statusCode, so such a SaveResult cannot be read at all.
    ''' </summary>
    <XmlType([Namespace]:="urn:partner.soap.sforce.com")>
    Public Enum StatusCode
        INVALID_CROSS_REFERENCE_KEY
        INVALID_ID_FIELD
    End Enum

End Namespace
