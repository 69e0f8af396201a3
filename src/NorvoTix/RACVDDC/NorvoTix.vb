' Data contracts for the dispatch service's replies. RACVDDCResponse carries a result number and
' an error text from each status call, and RACVDDCJCC carries one job completion code with its
' description. The DataContractSerializer maps both types under the contract name and namespace in
' their attributes. Incoming members that these classes do not declare are kept in ExtensionData,
' so they survive a round trip.
Option Explicit On


Namespace NorvoTix.RACVDDC

    ''' <summary>
    ''' Data structure to return status data
    ''' </summary>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"), _
     System.Runtime.Serialization.DataContractAttribute(Name:="RACVDDCResponse", [Namespace]:="http://schemas.datacontract.org/2004/07/NorvoTix.Manager.RACVDDC")> _
    Public Class RACVDDCResponse
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject


        ''' <summary>
        ''' Receives members of the incoming message that this class does not declare, so they are
        ''' written back out on reserialization.
        ''' </summary>
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        Private LastErrorField As String

        Private ResultField As Integer

        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(ByVal value As System.Runtime.Serialization.ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' IsRequired makes deserialization throw a SerializationException when the LastError
        ''' element is missing from a reply. ExternalServices returns this text to its callers.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True)> _
        Public Property LastError() As String
            Get
                Return Me.LastErrorField
            End Get
            Set(ByVal value As String)
                Me.LastErrorField = value
            End Set
        End Property

        ''' <summary>
        ''' Also required, so a reply without a Result element fails deserialization rather than
        ''' defaulting to 0.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True)> _
        Public Property Result() As Integer
            Get
                Return Me.ResultField
            End Get
            Set(ByVal value As Integer)
                Me.ResultField = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Object to hold Job Completion code details
    ''' </summary>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"), _
     System.Runtime.Serialization.DataContractAttribute(Name:="RACVDDCJCC", [Namespace]:="http://schemas.datacontract.org/2004/07/NorvoTix.Manager.RACVDDC")> _
    Public Class RACVDDCJCC
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject


        ''' <summary>
        ''' Same role as in RACVDDCResponse: it keeps undeclared members of a completion-code entry.
        ''' </summary>
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        Private CodeField As String

        Private DescField As String

        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(ByVal value As System.Runtime.Serialization.ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' ExternalServices.CheckKnownCompletionCode compares this value to the caller's code,
        ''' ignoring case. A Nothing Code never matches.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True)> _
        Public Property Code() As String
            Get
                Return Me.CodeField
            End Get
            Set(ByVal value As String)
                Me.CodeField = value
            End Set
        End Property

        ''' <summary>
        ''' Required like Code, and carried for display, since the lookup by code does not read it.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True)> _
        Public Property Desc() As String
            Get
                Return Me.DescField
            End Get
            Set(ByVal value As String)
                Me.DescField = value
            End Set
        End Property

    End Class

End Namespace
