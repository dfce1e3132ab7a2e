Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports Logo_Changer
Imports Xunit

''' <summary>
''' Each lookup starts from a temp copy of site.xml, so a change made by one test never reaches the
''' next.
''' </summary>
Public Class SiteTests
    ''' <summary>
    ''' Looks the site up as Sub Main does, through the WMI stand-in, from the sample site data with
    ''' Change made to it, or with no site data at all.
    ''' </summary>
    Private Shared Sub LookUp(Optional ByVal Change As Action(Of XmlDocument) = Nothing, Optional ByVal bNoSite As Boolean = False)
        Dim sFile As String = Nothing
        If Not bNoSite Then
            Dim oSite As New XmlDocument
            oSite.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "site.xml"))
            If Change IsNot Nothing Then Change(oSite)
            sFile = Path.GetTempFileName()
            oSite.Save(sFile)
        End If
        ' Nothing clears the variable, which makes ConnectServer throw before any query runs.
        Environment.SetEnvironmentVariable("SCCM_SITE_FILE", sFile)
        ' Reset comes after the file is set up and clears every string in General, so values from
        ' an earlier test cannot pass for lookup results.
        Reset()
        ' GatherInformation is private and shared, so it is called through reflection with no
        ' arguments, as Sub Main calls it.
        GetType(General).GetMethod("GatherInformation", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
    End Sub

    Private Shared Sub SetValue(ByVal oSite As XmlDocument, ByVal sClass As String, ByVal sName As String, ByVal sValue As String)
        ' This finds the first element of that class anywhere in the document. A Nothing value
        ' removes the attribute, so a query on it reads Nothing.
        Dim oInstance As XmlElement = oSite.SelectSingleNode("//" & sClass)
        If sValue Is Nothing Then oInstance.RemoveAttribute(sName) Else oInstance.SetAttribute(sName, sValue)
    End Sub

    <Fact>
    Public Sub LookupOfACM12R2SiteFindsItsDatabaseAndReportServer()
        LookUp()

        ' The expected values come from the sample site data. At the default port 1433 the
        ' connection string carries no port.
        Assert.Equal("PS1", gsSiteCode)
        Assert.Equal("CM12R2", gsSCCMVer)
        Assert.Equal("SQL01", gsServer)
        Assert.Equal("CM_PS1", gsDB)
        Assert.Equal("1433", gsPort)
        Assert.Equal("Server=SQL01;Database=CM_PS1; Trusted_Connection=True;", gsConnectionString)
        Assert.Equal("ConfigMgr_PS1", gsSRSFolder)
        Assert.Equal("CM01.contoso.com", gsSRSServerName)
        Assert.Equal("https://127.0.0.1:8531/ReportServer", gsReportServerURI)
        Assert.Contains("Report DB: CM_PS1", LogText())
    End Sub

    ''' <summary>
    ''' The rows expect: a Version starting "4." is CM07 and keeps no port, even with Configuration
    ''' 4022. Build 7804 is CM12. A missing Version with an SMS_SiteAndSubsites version of 5.00.7958
    ''' is CM12R2. Missing both falls back to CM12 and logs that the version is unknown.
    ''' </summary>
    <Theory>
    <InlineData("4.00.6487.2000", "6487", Nothing, "CM07", Nothing)>
    <InlineData("5.00.7804.1000", "7804", Nothing, "CM12", "4022")>
    <InlineData(Nothing, "7958", "5.00.7958.1000", "CM12R2", "4022")>
    <InlineData(Nothing, "7958", Nothing, "CM12", "4022")>
    Public Sub LookupTellsTheVersionsApartAndReadsANonDefaultPortForCM12Only(ByVal sVersion As String, ByVal sBuild As String, _
        ByVal sSubsitesVersion As String, ByVal sExpected As String, ByVal sExpectedPort As String)
        LookUp(Sub(oSite)
                   SetValue(oSite, "SMS_Site", "Version", sVersion)
                   SetValue(oSite, "SMS_Site", "BuildNumber", sBuild)
                   SetValue(oSite, "SMS_CMSiteConfiguration", "Configuration", "4022")
                   If sSubsitesVersion IsNot Nothing Then
                       ' The new instance sits in the same Namespace element as SMS_Site, so
                       ' ExecQuery on that namespace returns it.
                       Dim oSubsites As XmlElement = oSite.SelectSingleNode("//SMS_Site").ParentNode.AppendChild(oSite.CreateElement("SMS_SiteAndSubsites"))
                       oSubsites.SetAttribute("Version", sSubsitesVersion)
                   End If
               End Sub)

        Assert.Equal(sExpected, gsSCCMVer)
        Assert.Equal(sExpectedPort, gsPort)
        ' When a port is read, it joins the server name after a comma, for example "SQL01,4022".
        Assert.Equal("Server=SQL01" & If(sExpectedPort Is Nothing, "", ",4022") & ";Database=CM_PS1; Trusted_Connection=True;", gsConnectionString)
        ' The log line is expected only when neither version attribute is present.
        Assert.Equal(sVersion Is Nothing And sSubsitesVersion Is Nothing, LogText().Contains("Unable to determine version of Configuration Manager"))
    End Sub

    <Fact>
    Public Sub ConnectToThisComputerByNameReachesItsSite()
        ' This sets the Machine attribute on the first Namespace element, so the site is held
        ' under this computer's name instead of "".
        LookUp(Sub(oSite) SetValue(oSite, "Namespace", "Machine", Environment.MachineName))

        ' Connect returns the SWbemServices built by the Stubs assembly's locator.
        Assert.IsType(Of Stubs.SWbemServices)(Connect(Environment.MachineName, "", ""))
        Assert.Equal("PS1", gsSiteCode)
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub LookupWithNoSiteToAnswerLogsTheErrorOfEachStep(ByVal bNoSite As Boolean)
        ' Both cases leave the lookup with nothing to connect to. False points the provider at a
        ' machine the site file does not hold, and True supplies no site file at all.
        LookUp(Sub(oSite) SetValue(oSite, "SMS_ProviderLocation", "Machine", "CM02"), bNoSite)

        ' Each step logs its own failure and the lookup goes on, so all four messages appear in
        ' one run.
        Assert.Contains("Couldn't connect", LogText())
        Assert.Contains("Error in DetermineSCCMVersion", LogText())
        Assert.Contains("Error in GetDatabaseName", LogText())
        Assert.Contains("Error handler triggered in GetBaseFolder", LogText())
        Assert.Null(gsSCCMVer)
        Assert.Null(gsReportServerURI)
    End Sub

    <Theory>
    <InlineData("CM12R2", "https://cm01/ReportServer", "SRS01", "SQL01", "https://cm01/ReportServer", 0)>
    <InlineData("CM07", Nothing, "SRS01", "SQL01", "https://SRS01/reportserver", 0)>
    <InlineData("CM07", Nothing, Nothing, "SQL01", "https://SQL01/reportserver", 0)>
    <InlineData(Nothing, Nothing, Nothing, Nothing, "https://", 1)>
    Public Sub MainWindowPrefillsTheSSRSDetailsFromTheLookup(ByVal sVersion As String, ByVal sUri As String, ByVal sSRSServer As String, _
        ByVal sSQLServer As String, ByVal sExpected As String, ByVal iMessages As Integer)
        Dim sShown() As String = Nothing
        Reset()
        gsSCCMVer = sVersion
        gsReportServerURI = sUri
        gsSRSServerName = sSRSServer
        gsServer = sSQLServer
        gsSRSFolder = "ConfigMgr_PS1"
        gsPort = "1433"

        ' frmMain is opened with Show, not modally, so Run counts only the message boxes it
        ' raises.
        Assert.Equal(iMessages, Run(Sub()
                                        Dim oMain As New frmMain
                                        oMain.Show()
                                        sShown = {oMain.txtSRSConnect.Text, oMain.txtSRSFolder.Text, oMain.txtPort.Text}
                                    End Sub))
        Assert.Equal({sExpected, "ConfigMgr_PS1", "1433"}, sShown)
    End Sub
End Class
