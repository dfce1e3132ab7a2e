' Gathers details about a site through WMI and writes them to a trace-style log. Main shows a
' splash screen and picks the log path, trying the client's registry path first and the temp
' folder second. It then writes a header block, and GatherInformation fills the module-level
' strings in order: the site code, a version label, the database server, name and port with a
' connection string, and the reporting folder and server. Every step writes through AddLine, which
' needs gsLogFileName set first. The version label must be known before GetDatabaseName, because
' that method only queries the port for the CM12 labels, and errors in the query steps are logged
' rather than raised.
Imports Microsoft.Win32
Imports System.IO

Module General

    Dim gsVersion As String = "1.01"

    Public rs As New ReportService2005.ReportingService2005
    ''' <summary>
    ''' Holds the late-bound WMI services object returned by Connect, or an empty string when
    ''' Connect fails; every query method calls ExecQuery on it, so a failed connection surfaces as
    ''' an exception that each method catches and logs.
    ''' </summary>
    Public goConnection As Object
    Public gsServer As String
    Public gsSRSConnect As String
    Public gsSiteCode As String
    Public gsDB As String
    Public gsSCCMVer As String
    Public gsPort As String
    Public gsConnectionString As String
    Public gsSRSFolder As String
    Public gsSRSServerName As String
    Public gsReportServerURI As String
    Public gsLogFileName As String
    Public gsComputerName As String

    ''' <summary>
    ''' Passed as the flags argument to each ExecQuery so the call returns at once and the results
    ''' are read while enumerating them.
    ''' </summary>
    Public Const wbemFlagReturnImmediately As Integer = &H10

    <STAThread>
    Public Sub Main()
        ' The splash stays up while GatherInformation runs its WMI queries and is closed before
        ' the modal main form is shown.
        frmSplash.Show()
        frmSplash.Refresh()

        ' Must run first: AddIntroToLogFile and every later step write through AddLine, which
        ' opens gsLogFileName.
        GetLogFilePath()

        AddIntroToLogFile()

        GatherInformation()

        frmSplash.Close()

        frmMain.ShowDialog()

    End Sub

    ''' <summary>
    ''' Appends one line in a bracketed LOG[...] format with time, date, component, type, thread and
    ''' file attributes, then rotates the file once it passes 2,000,000 bytes. The file is opened
    ''' and closed on each call, so no handle is held between calls. Callers here pass Type 1 for
    ''' routine lines, 2 when the version is unknown and 3 from exception handlers.
    ''' </summary>
    Public Sub AddLine(ByVal Line As String, ByVal Type As Integer)
        Dim sComponent As String

        Dim swMyLogFile As StreamWriter  'Used to Write to the Filestream
        Dim fsMyLogFile As New FileStream(gsLogFileName, FileMode.OpenOrCreate, FileAccess.Write)
        Dim iMaxSize As Integer ' Maximum logfile size
        Dim sThread As String   ' Process or File#
        Dim sSource As String   ' Path of file

        swMyLogFile = New StreamWriter(fsMyLogFile)
        ' OpenOrCreate starts at position zero, so seeking to the end is what makes this an append
        ' rather than an overwrite of earlier lines.
        swMyLogFile.BaseStream.Seek(0, SeekOrigin.End)

        sComponent = Application.ProductName 'Name of the application writing the entry
        sThread = "0" ' Not much use
        sSource = Application.ExecutablePath
        iMaxSize = 2000000

        ' Each time part is padded to two digits, so hour 7 becomes "07". The offset is the local
        ' UTC offset in minutes, negated and always signed, so a zone two hours ahead of UTC
        ' writes -120 and one five hours behind writes +300.
        swMyLogFile.WriteLine("<![LOG[" & Line & "]LOG]!><time=""" & Right("0" & Hour(Now()), 2) & ":" & Right("0" & Minute(Now()), 2) & ":" & Right("0" & Second(Now()), 2) & ".000" & Format(-TimeZoneInfo.Local.GetUtcOffset(Now).TotalMinutes, "+0;-0") & """ date=""" & LogDate(Today) & """ component=""" & sComponent & """ context="""" type=""" & Type & """ thread=""" & sThread & """ file=""" & sSource & """>")

        swMyLogFile.Close()

        ' Checked after the write, so the file can exceed the limit by the last line before it is
        ' moved aside.
        CheckLogfile(iMaxSize)

    End Sub

    ''' <summary>
    ''' Rebuilds a date string as month-day-year with no zero padding, so month 3 day 5 gives 3-5-
    ''' followed by the year; the input goes through CDate, so it must parse under the current
    ''' culture.
    ''' </summary>
    Public Function LogDate(ByVal sDate As String) As String
        Dim sDay As String
        Dim sMonth As String
        Dim sYear As String

        sDay = Day(CDate(sDate))
        sMonth = Month(CDate(sDate))
        sYear = Year(CDate(sDate))

        LogDate = sMonth & "-" & sDay & "-" & sYear

    End Function

    ''' <summary>
    ''' Keeps one backup: when the log is larger than logsize bytes, it is renamed to the same name
    ''' with its last character replaced by an underscore, so Logo_Changer.log becomes
    ''' Logo_Changer.lo_, and the next AddLine starts a fresh file.
    ''' </summary>
    Public Sub CheckLogfile(ByVal logsize As Long)
        Dim LogFile As New FileInfo(gsLogFileName)
        Dim BackupFile As FileInfo
        Dim sBackupFileName As String = gsLogFileName

        If LogFile.Length > logsize Then ' You can increase if you want bigger files!

            'Strips the last character of the filename and replaces it with an underscore
            sBackupFileName = sBackupFileName.Remove(sBackupFileName.Length - 1) & "_"

            'Creates a FileInfo object for the new backup file that deletes the old one if it exist.
            BackupFile = New FileInfo(sBackupFileName)
            ' The old backup is removed first because FileInfo.MoveTo throws when the destination
            ' already exists.
            BackupFile.Delete()

            'Moves the existing file to the backup.
            LogFile.MoveTo(sBackupFileName)

        End If
    End Sub

    ''' <summary>
    ''' Puts the log in the logs folder under the client's Local SMS Path registry value, and the
    ''' concatenation assumes that value ends in a separator. Without the key, it falls back to the
    ''' temp directory; a missing value yields the empty default and so a relative path.
    ''' </summary>
    Public Sub GetLogFilePath()
        Dim SoftwareKey As String = "Software\Microsoft\SMS\Client\Configuration\Client Properties"
        Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(SoftwareKey, False)

        If Not regKey Is Nothing Then
            gsLogFileName = regKey.GetValue("Local SMS Path", "") & "logs\Logo_Changer.log"

            ' Opening the file here tests write access; on failure, the path is replaced with the
            ' temp one.
            CheckForDirectoryAccess()

            regKey.Close()
        Else
            FindTempDirectory()
        End If

    End Sub

    Private Sub CheckForDirectoryAccess()
        Try
            Dim fsMyLogFile As New FileStream(gsLogFileName, FileMode.OpenOrCreate, FileAccess.Write)
            fsMyLogFile.Close()
        Catch ex As Exception
            FindTempDirectory()
            ' Logged only after FindTempDirectory has changed gsLogFileName, so this line lands in
            ' the temp log instead of retrying the denied path.
            AddLine("Current User does not have permissions to Local SMS Path.", 1)
        End Try

    End Sub

    Private Sub FindTempDirectory()
        Dim sHold As String = ""
        ' Only the directory part of this temp file path is kept.
        Dim sTempFileName As String = My.Computer.FileSystem.GetTempFileName
        Dim iCharWorking As Integer = sTempFileName.Length
        Dim iTotalChar As Integer

        ' Scans back to the last directory separator. For "C:\T\tmp1.tmp" it stops at index 4 with
        ' a count of 9, and Remove leaves "C:\T".
        Do Until sHold = Path.DirectorySeparatorChar Or iCharWorking = 1
            iCharWorking = iCharWorking - 1
            sHold = sTempFileName.Substring(iCharWorking, 1)
            iTotalChar = iTotalChar + 1
        Loop

        ' Remove cuts from the separator to the end, so the log name is appended with its own
        ' separator.
        gsLogFileName = sTempFileName.Remove(iCharWorking, iTotalChar) & "\Logo_Changer.log"

    End Sub

    ''' <summary>
    ''' Writes a header block at start-up and also sets gsComputerName, so anything reading that
    ''' field needs this to have run first. The line labelled OS carries Environment.Version, the
    ''' runtime's version.
    ''' </summary>
    Public Sub AddIntroToLogFile()
        Dim sCurrentUser As String = ""

        AddLine("::::::::::::::::::::::::::::::::::", 1)
        AddLine("Ralrato's Logo Changer", 1)
        AddLine("Writen by Ralrato Inc.", 1)
        AddLine("Version: " & gsVersion, 1)
        AddLine(" ", 1)
        AddLine("Date: " & Now, 1)
        AddLine("Current User: " & sCurrentUser, 1)
        gsComputerName = My.Computer.Name
        AddLine("Computer Name: " & gsComputerName, 1)
        AddLine("OS (Enviroment): " & Environment.Version.ToString, 1)

    End Sub

    ''' <summary>
    ''' With On Error Resume Next, every late-bound call carries on after a failure, so Err.Number
    ''' is checked after each ConnectServer. It connects to root\sms on server, takes the first
    ''' SMS_ProviderLocation whose ProviderForLocalSite is True, connects to that machine's
    ''' root\sms\site_&lt;code&gt; namespace and records the code in gsSiteCode. It returns that
    ''' connection, or an empty string when a connect fails or no provider is for the local site.
    ''' </summary>
    Public Function Connect(ByVal server, ByVal userName, ByVal userPassword)
        On Error Resume Next

        AddLine("Starting Connect", 1)

        Dim wbemLocator
        Dim Connection
        Dim Instance
        Dim Instances
        Dim Connections
        Dim WshNetwork
        Dim Current

        wbemLocator = CreateObject("WbemScripting.SWbemLocator")

        wbemLocator.Security_.AuthenticationLevel = 6

        WshNetwork = CreateObject("WScript.Network")

        If UCase(WshNetwork.ComputerName) = UCase(server) Then
            Current = True
        End If

        ' An empty server name makes SWbemLocator connect to the local machine, which is how
        ' GatherInformation calls it.
        Connections = wbemLocator.ConnectServer(server, "root\sms", userName, userPassword)

        If Err.Number <> 0 Then
            AddLine("Couldn't connect: " & Err.Description, 1)
            Connect = ""
            Exit Function
        End If

        Instances = Connections.InstancesOf("SMS_ProviderLocation")

        For Each Instance In Instances
            If Instance.ProviderForLocalSite = True Then

                Connection = wbemLocator.ConnectServer(Instance.Machine, "root\sms\site_" & Instance.SiteCode, userName, userPassword)
                gsSiteCode = Instance.sitecode
                If Err.Number <> 0 Then
                    AddLine("Couldn't connect:" & Err.Description, 1)
                    Connect = ""
                    Exit Function
                End If

                Connect = Connection
                WshNetwork = Nothing
                Current = Nothing
                wbemLocator = Nothing
                Connection = Nothing
                Instances = Nothing
                Instance = Nothing
                Exit Function
            End If
        Next

        Connect = ""

    End Function

    ''' <summary>
    ''' Reduces the site version to a label in gsSCCMVer: a leading 4 gives CM07, a leading 5 leads
    ''' to a build-number query, and no version at all defaults to CM12. Any other leading digit, or
    ''' a non-numeric build number, leaves gsSCCMVer as it was.
    ''' </summary>
    Public Sub DetermineSCCMVersion()
        Dim iBNResult As Integer
        Dim oInstances As Object = Nothing
        Dim sQuery As String = ""
        Dim sVersionResult As String = ""
        Dim oVersion As Object
        Dim oVersionInst As Object
        Dim oBNInst As Object

        Try
            AddLine("Determining SCCM Version", 1)
            sQuery = "Select Version from sms_site"
            oInstances = goConnection.ExecQuery(sQuery, , wbemFlagReturnImmediately)

            ' When several rows come back, the last one's version wins.
            For Each oVersion In oInstances
                sVersionResult = oVersion.version
            Next

            'secondary sites do not have a version attribute in WMI, run a different query
            If sVersionResult = "" Then
                sQuery = "Select version from sms_siteandsubsites"
                oInstances = goConnection.ExecQuery(sQuery, , wbemFlagReturnImmediately)
                For Each oVersionInst In oInstances
                    sVersionResult = oVersionInst.version
                Next
            End If

            If sVersionResult = "" Then
                AddLine("Unable to determine version of Configuration Manager", 2)
                gsSCCMVer = "CM12"
                Exit Sub
            End If

            ' Only the first character is compared. For a version of 5.00.7958 the case is 5; a
            ' build number of 7958 is above 7804 and gives CM12R2, while 7804 itself gives CM12.
            Select Case sVersionResult.Substring(0, 1)
                Case "4"
                    gsSCCMVer = "CM07"
                    AddLine("This is CM07", 1)
                    Exit Sub
                Case "5"

                    'figure out whether we are CM12 or CM12 R2
                    sQuery = "Select BuildNumber from sms_site"
                    oInstances = goConnection.ExecQuery(sQuery, , wbemFlagReturnImmediately)

                    For Each oBNInst In oInstances
                        sVersionResult = oBNInst.buildnumber
                    Next

                    If IsNumeric(sVersionResult) Then
                        iBNResult = CType(sVersionResult, Integer)
                        If iBNResult > 7804 Then
                            AddLine("This is CM12R2", 1)
                            gsSCCMVer = "CM12R2"
                        Else
                            AddLine("This is CM12", 1)
                            gsSCCMVer = "CM12"
                        End If
                    End If
            End Select

        Catch ex As Exception

            AddLine("Error in DetermineSCCMVersion: " & ex.Message, 3)

        End Try
    End Sub

    ''' <summary>
    ''' Reads the database server and name from the SiteObject string of the site's database role,
    ''' then the port for the CM12 labels, and builds gsConnectionString with a trusted connection.
    ''' With several rows, the last one's values win.
    ''' </summary>
    Public Sub GetDatabaseName()
        Dim i As Integer
        Dim j As Integer
        Dim strDBResult As String = Nothing
        Dim oSQL As String
        Dim sState As String
        Dim strCurChar As String
        Dim SQLSystems As Object
        Dim SQLSystem As Object
        Dim SQLPort As Object
        Dim strQuery As String
        Dim k As Integer

        Try
            strQuery = "Select SiteSystem, SiteObject from SMS_SiteSystemSummarizer where role = 'SMS SQL Server' and objecttype = '1' and sitecode = '" & gsSiteCode & "'"
            SQLSystems = goConnection.ExecQuery(strQuery, , wbemFlagReturnImmediately)

            For Each SQLSystem In SQLSystems
                oSQL = SQLSystem.siteobject
                j = oSQL.Length
                sState = "End"

                ' Scans right to left with a small state machine. End skips trailing backslashes
                ' and starts the name at the first other character; DB collects until the next
                ' backslash, which stores gsDB and moves to Middle. Middle skips further
                ' backslashes and starts the server text, and Bracket collects every character,
                ' backslashes included, until a ]. For a value ending in X]\\SRV\CM_ABC\ this
                ' gives gsDB CM_ABC and gsServer SRV.
                For i = j - 1 To 0 Step -1
                    strCurChar = oSQL.Substring(i, 1)
                    If strCurChar <> "\" Or sState = "Bracket" Then
                        Select Case sState
                            Case "End"
                                sState = "DB"
                                strDBResult = strCurChar
                            Case "DB"
                                strDBResult = strCurChar & strDBResult
                            Case "Middle"
                                sState = "Bracket"
                                strDBResult = strCurChar
                            Case "Bracket"
                                If strCurChar = "]" Then
                                    j = 0
                                    For k = 0 To strDBResult.Length - 1
                                        strCurChar = strDBResult.Substring(k, 1)
                                        If strCurChar = "\" Then
                                            j = j + 1
                                        Else
                                            Exit For
                                        End If
                                    Next
                                    gsServer = strDBResult.Substring(j)
                                    AddLine("Report Server: " & gsServer, 1)
                                    ' Leaves only the character loop; the next row, if any, is
                                    ' still parsed.
                                    Exit For
                                Else
                                    strDBResult = strCurChar & strDBResult
                                End If
                        End Select
                    Else
                        If sState = "DB" Then
                            gsDB = strDBResult
                            AddLine("Report DB: " & gsDB, 1)
                            strDBResult = ""
                            sState = "Middle"
                        End If
                    End If
                Next
            Next

            ' The port lookup depends on gsSCCMVer, so DetermineSCCMVersion has to run first; for
            ' CM07, gsPort keeps whatever it held.
            If gsSCCMVer = "CM12" Or gsSCCMVer = "CM12R2" Then
                strQuery = "Select * from SMS_CMSiteConfiguration where RoleID = '3'  and sitecode = '" & gsSiteCode & "'"

                SQLSystems = goConnection.ExecQuery(strQuery, , wbemFlagReturnImmediately)
                For Each SQLPort In SQLSystems
                    gsPort = SQLPort.configuration
                    AddLine("SQL Port: " & gsPort, 1)
                Next

            End If

            ' 1433 is the SQL Server default port, so only a different port is added after a
            ' comma. With no port found, the default is used.
            If gsPort <> "1433" And gsPort <> "" Then
                gsConnectionString = "Server=" & gsServer & "," & gsPort & ";Database=" & gsDB & "; Trusted_Connection=True;"
            Else
                gsConnectionString = "Server=" & gsServer & ";Database=" & gsDB & "; Trusted_Connection=True;"
            End If

        Catch ex As Exception

            AddLine("Error in GetDatabaseName: " & ex.Message, 3)

        End Try

    End Sub

    ''' <summary>
    ''' Scans the property list of the site's reporting-point role for the report folder (under
    ''' either of two property names), the remote server name and the report server URI, matching
    ''' names case-insensitively. Only gsSRSFolder is cleared first, so the other two keep earlier
    ''' values when nothing matches. The folder and URI come from Value2, and the server name from
    ''' Value1.
    ''' </summary>
    Public Sub GetBaseFolder()
        Dim oInstances As Object
        Dim sQuery As String
        Dim oInstance As Object
        Dim oProps As Object
        Dim oProp As Object

        Try
            gsSRSFolder = ""
            sQuery = "Select Props from SMS_SCI_SysResUse where sitecode='" & gsSiteCode & "' and rolename='SMS SRS Reporting Point'"
            oInstances = goConnection.ExecQuery(sQuery, , wbemFlagReturnImmediately)

            For Each oInstance In oInstances

                For Each oProp In oInstance.props
                    If UCase(oProp.propertyname) = "REPORT FOLDER" Or UCase(oProp.propertyname) = "ROOTFOLDER" Then
                        gsSRSFolder = oProp.value2.ToString
                    End If

                    If UCase(oProp.propertyname) = "SERVER REMOTE NAME" Then
                        gsSRSServerName = oProp.value1.ToString
                    End If

                    If UCase(oProp.propertyname) = "REPORTSERVERURI" Then
                        gsReportServerURI = oProp.value2.ToString
                    End If
                Next
            Next

            AddLine("Base folder: " & gsSRSFolder, 1)
            AddLine("Report Server URI: " & gsReportServerURI, 1)
            AddLine("SRS Report Server: " & gsSRSServerName, 1)

        Catch ex As Exception

            AddLine("Error handler triggered in GetBaseFolder: " & ex.Message, 3)

        End Try
    End Sub

    ''' <summary>
    ''' Order matters: Connect sets goConnection and gsSiteCode, which every query uses, and
    ''' DetermineSCCMVersion sets the gsSCCMVer that GetDatabaseName checks.
    ''' </summary>
    Private Sub GatherInformation()
        goConnection = Connect("", "", "")

        DetermineSCCMVersion()
        GetDatabaseName()
        GetBaseFolder()

    End Sub

End Module
