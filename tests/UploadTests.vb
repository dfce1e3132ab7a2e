Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms
Imports Logo_Changer
Imports Xunit

''' <summary>
''' Each test starts the report-server stand-in on a free port of this machine, over a catalog of
''' its own, and opens the main window as the site lookup leaves it for a CM12 R2 site.
''' </summary>
Public Class UploadTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets a fresh random catalog folder
    ''' and server.
    ''' </summary>
    Private ReadOnly msCatalog As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' The server maps the catalog path "/ConfigMgr_PS1/Report Resources" to this folder on disk.
    ''' </summary>
    Private ReadOnly msResources As String = Path.Combine(msCatalog, "ConfigMgr_PS1", "Report Resources")
    Private ReadOnly msAddress As String

    Public Sub New()
        Dim iPort As Integer = FreePort()
        Directory.CreateDirectory(msResources)
        ' The server listens on plain http, so an upload to this https address must fall back to
        ' http, and one test checks for that in the log.
        msAddress = "https://127.0.0.1:" & iPort & "/ReportServer"
        ' The Stubs assembly's entry point is the report server's Main, given the port and catalog
        ' folder. The thread is a background thread so it does not keep the test process alive.
        Dim oServer As New Thread(Sub() GetType(Stubs.SWbemLocator).Assembly.EntryPoint.Invoke(Nothing, {New String() {CStr(iPort), msCatalog}}))
        oServer.IsBackground = True
        oServer.Start()
        ' This polls up to 50 times at 100 ms, about five seconds, until a TCP connection
        ' succeeds. If none succeeds, the loop ends and the upload fails later.
        For iTry As Integer = 1 To 50
            Try
                Using New TcpClient("127.0.0.1", iPort)
                End Using
                Exit For
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next

        ' After Reset, only the fields that a CM12 R2 lookup would fill for uploading are set.
        Reset()
        gsSCCMVer = "CM12R2"
        gsReportServerURI = msAddress
        gsSRSFolder = "ConfigMgr_PS1"
    End Sub

    ''' <summary>
    ''' Port 0 lets the system choose a free port. Stopping releases it, leaving a port that nothing
    ''' is listening on.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function

    Private Shared Function Logo(ByVal sName As String, Optional ByVal sExtension As String = ".png") As String
        ' The random prefix keeps names unique, and the file still ends in sName and the
        ' extension, for example "….center.PNG".
        Dim sFile As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & sName & sExtension)
        ' The content is plain text, not an image. The tests compare the uploaded bytes with the
        ' source file byte for byte.
        File.WriteAllText(sFile, "PNG bytes of " & sName)
        Return sFile
    End Function

    ''' <summary>
    ''' Opens the main window, lets Fill set its fields, presses Upload, and again after Again when
    ''' given; returns how many message boxes it showed.
    ''' </summary>
    Private Shared Function Upload(ByVal Fill As Action(Of frmMain), Optional ByVal Again As Action(Of frmMain) = Nothing) As Integer
        ' Run returns the number of modal windows, which here are message boxes, because frmMain
        ' is opened with Show.
        Return Run(Sub()
                       Dim oMain As New frmMain
                       oMain.Show()
                       Fill(oMain)
                       oMain.btnUpload.PerformClick()
                       If Again IsNot Nothing Then
                           Again(oMain)
                           oMain.btnUpload.PerformClick()
                       End If
                   End Sub)
    End Function

    <Fact>
    Public Sub UploadSendsTheThreeLogosIntoReportResourcesOverwritingOldOnes()
        Dim sLeft As String = Logo("left"), sCenter As String = Logo("center"), sRight As String = Logo("right")
        File.WriteAllText(Path.Combine(msResources, "Report_Header_Center.png"), "old logo")

        ' An old center logo is already in place. The expected single message is the success
        ' notice, and the old file is overwritten.
        Assert.Equal(1, Upload(Sub(oMain)
                                   oMain.txtLeft.Text = sLeft
                                   oMain.txtCenter.Text = sCenter
                                   oMain.txtRight.Text = sRight
                               End Sub))

        Assert.Equal(File.ReadAllBytes(sLeft), File.ReadAllBytes(Path.Combine(msResources, "Report_Header_Left.png")))
        Assert.Equal(File.ReadAllBytes(sCenter), File.ReadAllBytes(Path.Combine(msResources, "Report_Header_Center.png")))
        Assert.Equal(File.ReadAllBytes(sRight), File.ReadAllBytes(Path.Combine(msResources, "Report_Header_Right.png")))
        Assert.Contains("Trying http: http://127.0.0.1:", LogText())
        Assert.Contains("Logo files have been successfully updated.", LogText())
    End Sub

    <Fact>
    Public Sub UploadSendsOnlyTheFilledSlotsWhateverTheCaseOfTheirExtension()
        Dim sCenter As String = Logo("center", ".PNG")

        ' The source file ends in ".PNG", yet the only file that must exist is named
        ' Report_Header_Center.png.
        Upload(Sub(oMain) oMain.txtCenter.Text = sCenter)

        Assert.Equal({Path.Combine(msResources, "Report_Header_Center.png")}, Directory.GetFiles(msResources))
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("https://")>
    Public Sub UploadWithNoAddressSendsNothingAndAsksForItThenSendsWhatIsFilledOnceItIsTyped(ByVal sAddress As String)
        Dim sCenter As String = Logo("center")
        Dim bSentBeforeTyping As Boolean = True
        Dim oCursorWhileTyping As Cursor = Nothing

        ' The first press sends nothing and shows one message. After Again clears the left slot
        ' and types the address, the second press sends only the center logo, for two messages in
        ' all.
        Assert.Equal(2, Upload(Sub(oMain)
                                   oMain.txtCenter.Text = sCenter
                                   oMain.txtLeft.Text = Logo("left")
                                   oMain.txtSRSConnect.Text = sAddress
                               End Sub,
                               Sub(oMain)
                                   bSentBeforeTyping = Directory.GetFiles(msResources).Length > 0
                                   ' Again runs after the refused first press has returned, so
                                   ' this checks that the cursor was put back.
                                   oCursorWhileTyping = oMain.Cursor
                                   oMain.txtLeft.Text = ""
                                   oMain.txtSRSConnect.Text = msAddress
                               End Sub))

        Assert.False(bSentBeforeTyping)
        Assert.Equal(Cursors.Default, oCursorWhileTyping)
        Assert.Equal({Path.Combine(msResources, "Report_Header_Center.png")}, Directory.GetFiles(msResources))
    End Sub

    <Theory>
    <InlineData("server", "Unable to connect to SSRS.")>
    <InlineData("Report Resources", "Unable to proceed.")>
    <InlineData("report folder", "Error handle triggered in CheckForResourcesFolder")>
    Public Sub UploadStopsWithNoServerOrNoReportResourcesFolderOrNoReportFolder(ByVal sMissing As String, ByVal sReason As String)
        Dim sCenter As String = Logo("center")
        ' Each case breaks a different step: a port with no listener, a missing Report Resources
        ' folder, or a report folder the catalog does not hold. The expected result is the
        ' matching log line, no upload and no message box.
        Select Case sMissing
            Case "server"
                gsReportServerURI = "https://127.0.0.1:" & FreePort() & "/ReportServer"
            Case "Report Resources"
                Directory.Delete(msResources)
            Case Else
                gsSRSFolder = "Missing"
        End Select

        Assert.Equal(0, Upload(Sub(oMain) oMain.txtCenter.Text = sCenter))

        Assert.Contains(sReason, LogText())
        Assert.DoesNotContain("Error in uploading", LogText())
        Assert.DoesNotContain("successfully updated", LogText())
    End Sub

    <Fact>
    Public Sub UploadThatTheServerRefusesIsNotReportedAsSuccess()
        Dim sCenter As String = Logo("center")
        ' A folder with the target file's name makes the server's write fail, and the fault it
        ' returns must be logged as a failed upload, not a success.
        Directory.CreateDirectory(Path.Combine(msResources, "Report_Header_Center.png"))

        Assert.Equal(0, Upload(Sub(oMain) oMain.txtCenter.Text = sCenter))

        Assert.Contains("Error in uploading Center Logo", LogText())
        Assert.DoesNotContain("successfully updated", LogText())
    End Sub

    <Fact>
    Public Sub UploadUsesTheReportFolderThatTheUserTyped()
        Dim sCenter As String = Logo("center")
        ' With the looked-up folder empty, the upload can reach ConfigMgr_PS1 only through the
        ' text box.
        gsSRSFolder = ""

        Upload(Sub(oMain)
                   oMain.txtCenter.Text = sCenter
                   oMain.txtSRSFolder.Text = "ConfigMgr_PS1"
               End Sub)

        Assert.True(File.Exists(Path.Combine(msResources, "Report_Header_Center.png")))
    End Sub

    <Fact>
    Public Sub BrowsePutsTheChosenPngIntoTheSlotThatItsDialogNames()
        Dim sFile As String = Logo("chosen")
        Dim sTitles As New List(Of String)
        Dim sChosen() As String = Nothing

        Run(Sub()
                Dim oMain As New frmMain
                oMain.Show()
                oMain.btnBrowseLeft.PerformClick()
                oMain.btnBrowseCenter.PerformClick()
                oMain.btnBrowseRight.PerformClick()
                sChosen = {oMain.txtLeft.Text, oMain.txtCenter.Text, oMain.txtRight.Text}
            End Sub,
            Sub(oDialog)
                sTitles.Add(oDialog.Text)
                ' The file dialog's editable combo box takes the file name, and its accept button
                ' chooses the file.
                oDialog.Controls.OfType(Of ComboBox)().First(Function(oBox) oBox.DropDownStyle = ComboBoxStyle.DropDown).Text = sFile
                CType(oDialog.AcceptButton, Button).PerformClick()
            End Sub)

        Assert.Equal({sFile, sFile, sFile}, sChosen)
        ' The timer can hand a dialog to Answer more than once before it closes, so titles are
        ' made distinct first. The last word of each title names the slot, for example "Left.".
        Assert.Equal({"Left.", "Center.", "Right."}, sTitles.Distinct().Select(Function(sTitle) sTitle.Split(" "c).Last()))
    End Sub

    <Fact>
    Public Sub CancelClosesTheProgram()
        Dim bClosed As Boolean

        Run(Sub()
                Dim oMain As New frmMain
                oMain.Show()
                oMain.btnCancel.PerformClick()
                ' Closing a form opened with Show disposes it, so IsDisposed shows that Cancel
                ' closed the window.
                bClosed = oMain.IsDisposed
            End Sub)

        Assert.True(bClosed)
    End Sub
End Class
