' Stand-in for the WMI scripting objects of a Configuration Manager site server (SMS Provider).
' CreateObject finds these classes by their ProgId when this assembly lies beside the program.
' They answer from the site data file that the environment variable SCCM_SITE_FILE names (a sample
' is site.xml): each Namespace element is one WMI namespace on one machine (Machine "" is the local
' computer), and each element in it is an instance of the class it is named after, its attributes
' and child elements being the instance's properties. No file, or a machine or namespace that the
' file does not hold, is a connection error.
Imports System.Dynamic
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Xml

<ProgId("WbemScripting.SWbemLocator")> _
Public Class SWbemLocator
    Public Security_ As New SWbemSecurity

    Public Function ConnectServer(ByVal Server As String, ByVal NamespacePath As String, ByVal User As String, ByVal Password As String) As SWbemServices
        Dim sFile As String = Environment.GetEnvironmentVariable("SCCM_SITE_FILE")
        If String.IsNullOrEmpty(sFile) OrElse Not IO.File.Exists(sFile) Then
            Throw New COMException("The RPC server is unavailable.")
        End If

        Dim oSite As New XmlDocument
        oSite.Load(sFile)
        For Each oNamespace As XmlElement In oSite.DocumentElement.SelectNodes("Namespace")
            If String.Equals(oNamespace.GetAttribute("Machine"), Server, StringComparison.OrdinalIgnoreCase) AndAlso _
                String.Equals(oNamespace.GetAttribute("Path"), NamespacePath, StringComparison.OrdinalIgnoreCase) Then
                Return New SWbemServices(oNamespace)
            End If
        Next
        Throw New COMException("Invalid namespace " & NamespacePath & " on '" & Server & "'.")
    End Function
End Class

Public Class SWbemSecurity
    Public AuthenticationLevel As Integer
End Class

<ProgId("WScript.Network")> _
Public Class WshNetwork
    Public ReadOnly Property ComputerName As String
        Get
            Return Environment.MachineName
        End Get
    End Property
End Class

Public Class SWbemServices
    Private ReadOnly moNamespace As XmlElement

    Public Sub New(ByVal oNamespace As XmlElement)
        moNamespace = oNamespace
    End Sub

    Public Function InstancesOf(ByVal ClassName As String) As List(Of SWbemObject)
        Return ExecQuery("Select * from " & ClassName)
    End Function

    ''' <summary>
    ''' Answers "Select ... from Class" with an optional "where a = 'x' and b = 'y'" clause. Class,
    ''' property names and values compare case-insensitively, as in WQL.
    ''' </summary>
    Public Function ExecQuery(ByVal Query As String, Optional ByVal QueryLanguage As String = "WQL", Optional ByVal Flags As Integer = 0) As List(Of SWbemObject)
        Dim oQuery As Match = Regex.Match(Query, "^\s*select\s+.+?\s+from\s+(\w+)(\s+where\s+(.*))?$", RegexOptions.IgnoreCase)
        If Not oQuery.Success Then
            Throw New COMException("Invalid query: " & Query)
        End If

        Dim oInstances As New List(Of SWbemObject)
        For Each oElement As XmlElement In moNamespace.SelectNodes("*")
            Dim oInstance As New SWbemObject(oElement)
            Dim bMatch As Boolean = String.Equals(oElement.LocalName, oQuery.Groups(1).Value, StringComparison.OrdinalIgnoreCase)
            For Each oCondition As Match In Regex.Matches(oQuery.Groups(3).Value, "(\w+)\s*=\s*'([^']*)'")
                bMatch = bMatch AndAlso String.Equals(oInstance.Value(oCondition.Groups(1).Value), oCondition.Groups(2).Value, StringComparison.OrdinalIgnoreCase)
            Next
            If bMatch Then
                oInstances.Add(oInstance)
            End If
        Next
        Return oInstances
    End Function
End Class

''' <summary>
''' One instance. Its properties are read late-bound under any casing: an attribute gives a value,
''' child elements of that name give a list of instances, and a missing property is Null.
''' </summary>
Public Class SWbemObject
    Inherits DynamicObject

    Private ReadOnly moInstance As XmlElement

    Public Sub New(ByVal oInstance As XmlElement)
        moInstance = oInstance
    End Sub

    Public Function Value(ByVal Name As String) As String
        For Each oAttribute As XmlAttribute In moInstance.Attributes
            If String.Equals(oAttribute.Name, Name, StringComparison.OrdinalIgnoreCase) Then
                Return oAttribute.Value
            End If
        Next
        Return Nothing
    End Function

    Public Overrides Function TryGetMember(ByVal binder As GetMemberBinder, ByRef result As Object) As Boolean
        Dim oChildren As New List(Of SWbemObject)
        For Each oChild As XmlElement In moInstance.SelectNodes("*")
            If String.Equals(oChild.LocalName, binder.Name, StringComparison.OrdinalIgnoreCase) Then
                oChildren.Add(New SWbemObject(oChild))
            End If
        Next
        If oChildren.Count > 0 Then
            result = oChildren
        Else
            result = Value(binder.Name)
        End If
        Return True
    End Function
End Class
