Imports System.Web.Services
Imports System.Web.Services.Description
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

''' <summary>
''' Web-service proxy for the report server's ReportService2005.asmx endpoint: SOAP 1.1,
''' document/literal, wrapped. Only the calls and types that the forms use are here.
''' </summary>
Namespace ReportService2005

    ''' <summary>
    ''' The binding name and namespace must match the service description, and every action and
    ''' element below is qualified by the same Ns constant.
    ''' </summary>
    <WebServiceBinding(Name:="ReportingService2005Soap", [Namespace]:=ReportingService2005.Ns)> _
    Public Class ReportingService2005
        Inherits SoapHttpClientProtocol

        ''' <summary>
        ''' Each SOAP action is this string plus "/" and the method name, for example Ns &amp;
        ''' "/FindItems". The report server in stubs/ReportServer.vb reads request elements and
        ''' writes its response in this same namespace.
        ''' </summary>
        Public Const Ns As String = "http://schemas.microsoft.com/sqlserver/2005/06/30/reporting/reportingservices"

        <SoapDocumentMethod(Ns & "/GetSystemPermissions", RequestNamespace:=Ns, ResponseNamespace:=Ns, _
            Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Function GetSystemPermissions() As <XmlArray("Permissions"), XmlArrayItem("Operation")> String()
            ' Invoke serializes a wrapped request with no parameters and returns the response
            ' parts as an object array. Element 0 is the Permissions element, and each Operation
            ' child in it becomes one string.
            Return CType(Me.Invoke("GetSystemPermissions", New Object() {})(0), String())
        End Function

        <SoapDocumentMethod(Ns & "/FindItems", RequestNamespace:=Ns, ResponseNamespace:=Ns, _
            Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Function FindItems(ByVal Folder As String, ByVal BooleanOperator As BooleanOperatorEnum, _
            ByVal Conditions() As SearchCondition) As <XmlArray("Items")> CatalogItem()
            ' Invoke writes the arguments in this order as the Folder, BooleanOperator and
            ' Conditions elements. Element 0 of its result is the deserialized Items array.
            Return CType(Me.Invoke("FindItems", New Object() {Folder, BooleanOperator, Conditions})(0), CatalogItem())
        End Function

        <SoapDocumentMethod(Ns & "/CreateResource", RequestNamespace:=Ns, ResponseNamespace:=Ns, _
            Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Sub CreateResource(ByVal Resource As String, ByVal Parent As String, ByVal Overwrite As Boolean, _
            ByVal Contents() As Byte, ByVal MimeType As String, _
            ByVal Properties() As [Property])
            ' The byte array goes over the wire as base64 text, which the server decodes with
            ' Convert.FromBase64String. A SOAP fault in the reply, such as an existing item with
            ' Overwrite False, is raised here as a SoapException.
            Me.Invoke("CreateResource", New Object() {Resource, Parent, Overwrite, Contents, MimeType, Properties})
        End Sub

        <SoapDocumentMethod(Ns & "/MoveItem", RequestNamespace:=Ns, ResponseNamespace:=Ns, _
            Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Sub MoveItem(ByVal Item As String, ByVal Target As String)
            ' The reply carries no parts, so Invoke's result is discarded. The server in
            ' stubs/ReportServer.vb has no case for MoveItem and answers it with a fault.
            Me.Invoke("MoveItem", New Object() {Item, Target})
        End Sub

    End Class

    ''' <summary>
    ''' Name and Value serialize as child elements in Ns. SearchCondition reuses them, so the server
    ''' reads a condition's Name, Value and Condition from one element.
    ''' </summary>
    <XmlType([Namespace]:=ReportingService2005.Ns)> _
    Public Class [Property]
        Public Name As String
        Public Value As String
    End Class

    <XmlType([Namespace]:=ReportingService2005.Ns)> _
    Public Class CatalogItem
        ''' <summary>
        ''' Only Type is mapped here. XmlSerializer skips the Name and Path elements that the server
        ''' also sends for each item.
        ''' </summary>
        Public Type As ItemTypeEnum
    End Class

    <XmlType([Namespace]:=ReportingService2005.Ns)> _
    Public Class SearchCondition
        Inherits [Property]
        ''' <summary>
        ''' The server treats the text "Equals" as a whole-name match. Any other value, or no
        ''' Condition element at all, is a substring match.
        ''' </summary>
        Public Condition As ConditionEnum
    End Class

    <XmlType([Namespace]:=ReportingService2005.Ns)> _
    Public Enum ConditionEnum
        ''' <summary>
        ''' Members serialize by name, so renaming one changes the text that the server compares.
        ''' </summary>
        Contains
        [Equals]
    End Enum

    <XmlType([Namespace]:=ReportingService2005.Ns)> _
    Public Enum BooleanOperatorEnum
        ''' <summary>
        ''' The server checks only for the text "Or" and joins the conditions with And otherwise.
        ''' </summary>
        [And]
        [Or]
    End Enum

    <XmlType([Namespace]:=ReportingService2005.Ns)> _
    Public Enum ItemTypeEnum
        ''' <summary>
        ''' Member names must match the Type text that the server writes, for example "Folder" or
        ''' "Resource". XmlSerializer throws on a name it does not know.
        ''' </summary>
        Unknown
        Folder
        Report
        Resource
        LinkedReport
        DataSource
        Model
    End Enum

End Namespace
