' Stand-in for a SQL Server Reporting Services report server. It serves the ReportService2005 SOAP
' calls that the Logo Changer makes (GetSystemPermissions, FindItems, CreateResource) over plain
' http on 127.0.0.1, with a catalog kept as folders and files on disk: a folder is a catalog folder,
' a file is a resource. An error, such as a folder that does not exist, is a SOAP fault.
' Usage: mono Stubs.exe <port> <catalog folder>
Imports System.IO
Imports System.Net
Imports System.Security
Imports System.Text
Imports System.Xml

Module ReportServer
    Const Ns As String = "http://schemas.microsoft.com/sqlserver/2005/06/30/reporting/reportingservices"
    Private msCatalog As String

    Sub Main(ByVal args() As String)
        msCatalog = Path.GetFullPath(args(1))
        Dim oListener As New HttpListener
        oListener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        oListener.Start()
        Console.WriteLine("Report server stand-in on http://127.0.0.1:" & args(0) & "/ serving " & msCatalog)
        Do
            Dim oContext As HttpListenerContext = oListener.GetContext()
            Dim sBody As String
            Try
                Dim oRequest As New XmlDocument
                oRequest.Load(oContext.Request.InputStream)
                Dim oCall As XmlElement = oRequest.DocumentElement("Body", "http://schemas.xmlsoap.org/soap/envelope/").FirstChild
                sBody = "<" & oCall.LocalName & "Response xmlns=""" & Ns & """>" & Answer(oCall) & "</" & oCall.LocalName & "Response>"
            Catch ex As Exception
                oContext.Response.StatusCode = 500
                sBody = "<soap:Fault><faultcode>soap:Server</faultcode><faultstring>" & SecurityElement.Escape(ex.Message) & "</faultstring></soap:Fault>"
            End Try
            Dim bytes() As Byte = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & sBody & "</soap:Body></soap:Envelope>")
            oContext.Response.ContentType = "text/xml; charset=utf-8"
            oContext.Response.OutputStream.Write(bytes, 0, bytes.Length)
            oContext.Response.Close()
        Loop
    End Sub

    Private Function Answer(ByVal oCall As XmlElement) As String
        Select Case oCall.LocalName
            Case "GetSystemPermissions"
                Return "<Permissions />"
            Case "FindItems"
                Dim sFolder As String = CatalogFolder(oCall("Folder", Ns).InnerText)
                Dim bOr As Boolean = oCall("BooleanOperator", Ns).InnerText = "Or"
                Dim sItems As New StringBuilder
                For Each sItem As String In Directory.GetFileSystemEntries(sFolder, "*", SearchOption.AllDirectories)
                    If Matches(Path.GetFileName(sItem), oCall("Conditions", Ns), bOr) Then
                        sItems.Append("<CatalogItem><Name>" & SecurityElement.Escape(Path.GetFileName(sItem)) & "</Name><Path>" & _
                            SecurityElement.Escape(sItem.Substring(msCatalog.Length).Replace("\", "/")) & "</Path><Type>" & _
                            If(Directory.Exists(sItem), "Folder", "Resource") & "</Type></CatalogItem>")
                    End If
                Next
                Return "<Items>" & sItems.ToString & "</Items>"
            Case "CreateResource"
                Dim sFile As String = Path.Combine(CatalogFolder(oCall("Parent", Ns).InnerText), oCall("Resource", Ns).InnerText)
                If File.Exists(sFile) AndAlso Not XmlConvert.ToBoolean(oCall("Overwrite", Ns).InnerText) Then
                    Throw New IOException("The item '" & sFile.Substring(msCatalog.Length) & "' already exists.")
                End If
                File.WriteAllBytes(sFile, Convert.FromBase64String(oCall("Contents", Ns).InnerText))
                Return ""
        End Select
        Throw New NotSupportedException("The stand-in does not serve " & oCall.LocalName & ".")
    End Function

    ''' <summary>
    ''' Maps a catalog path such as "/Folder/Sub" to its folder on disk.
    ''' </summary>
    Private Function CatalogFolder(ByVal sPath As String) As String
        Dim sFolder As String = Path.Combine(msCatalog, sPath.Substring(1))
        If Not Directory.Exists(sFolder) Then
            Throw New DirectoryNotFoundException("The item '" & sPath & "' cannot be found.")
        End If
        Return sFolder
    End Function

    ''' <summary>
    ''' Joins the name conditions with And or Or. Only the Name property is searched; a condition on
    ''' another property matches nothing.
    ''' </summary>
    Private Function Matches(ByVal sName As String, ByVal oConditions As XmlElement, ByVal bOr As Boolean) As Boolean
        For Each oCondition As XmlElement In oConditions.ChildNodes
            Dim sValue As String = oCondition("Value", Ns).InnerText
            Dim bHit As Boolean
            If oCondition("Name", Ns).InnerText <> "Name" Then
                bHit = False
            ElseIf oCondition("Condition", Ns) IsNot Nothing AndAlso oCondition("Condition", Ns).InnerText = "Equals" Then
                bHit = String.Equals(sName, sValue, StringComparison.OrdinalIgnoreCase)
            Else
                bHit = sName.IndexOf(sValue, StringComparison.OrdinalIgnoreCase) >= 0
            End If
            If bHit = bOr Then
                Return bOr
            End If
        Next
        Return Not bOr
    End Function
End Module
