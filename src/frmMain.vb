' Drives a Windows Forms tool that uploads up to three PNG header images (center, left and right)
' to a Report Resources folder on a Reporting Services server through the ReportService2005 web
' service. Main_Load fills the connection boxes from shared settings, and the Upload click then
' runs OrganizeFiles, CheckForSSRSDetails, SetSRSCredentials, CheckForResourcesFolder and
' UploadNewFiles in that order. The steps share the mbContinue flag, which a failing step clears
' so that the later steps are skipped. They also share the per-slot flags and file paths that
' OrganizeFiles fills and UploadNewFiles reads. The Browse buttons only put a chosen file's path
' into the matching text box.
Imports System.IO


Public Class frmMain
    ''' <summary>
    ''' The mbMove flags start False. Only OrganizeFiles sets them, anew on each Upload, and
    ''' UploadNewFiles sends a slot's image only when its flag is True.
    ''' </summary>
    Private mbMoveLeft As Boolean = False
    Private mbMoveRight As Boolean = False
    Private mbMoveCenter As Boolean = False
    ''' <summary>
    ''' OrganizeFiles copies these paths from the text boxes, but only when a box names an existing
    ''' file, so a path can be left over from an earlier Upload. UploadNewFiles reads a path only
    ''' when that slot's flag is True.
    ''' </summary>
    Private msLeftFile As String
    Private msCenterFile As String
    Private msRightFile As String
    ''' <summary>
    ''' MoveFilesToBackup moves nothing while this is False.
    ''' </summary>
    Private mbBackupRequired As Boolean
    ''' <summary>
    ''' CheckForSSRSDetails sets this to True again on every Upload, each step that fails sets it to
    ''' False, and btnUpload_Click checks it between steps.
    ''' </summary>
    Private mbContinue As Boolean = True


    ''' <summary>
    ''' Builds a new one-element array on each call. The array holds the same buildInfo object, so
    ''' the Name and Value set after the array is built are what each CreateResource call receives.
    ''' </summary>
    Private Function CreateStandardProperties() As ReportService2005.Property()
        Dim buildInfo As New ReportService2005.Property()
        Dim properties() As ReportService2005.Property = {buildInfo}
        buildInfo.Name = "Demo"
        buildInfo.Value = "Sample"
        Return properties
    End Function

    ''' <summary>
    ''' Tries the URL as entered, and if that fails, tries it again with "https:" changed to
    ''' "http:". GetSystemPermissions is used only as a test call, and any exception it throws
    ''' counts as a failed connection.
    ''' </summary>
    Private Sub SetSRSCredentials()
        Dim blnConfirm As Boolean = False

        AddLine("Setting up SRS Credentials", 1)
        blnConfirm = True
        Dim perms() As String
        Try
            rs.Url = gsSRSConnect
            rs.Credentials = System.Net.CredentialCache.DefaultCredentials
            perms = rs.GetSystemPermissions()
        Catch ex As Exception
            AddLine("Error when connecting to SRS URL: " & gsSRSConnect & " " & ex.Message, 3)
            blnConfirm = False
        End Try

        If blnConfirm Then
            ' When the first try succeeds, gsSRSConnect stays exactly as the user gave it.
            Exit Sub
        End If


        '-- First Issue is when a site is only connected via http and not https. We change the string so we can confirm no https is available but http is.
        Try
            gsSRSConnect = gsSRSConnect.Replace("https:", "http:")
            AddLine("Trying http: " & gsSRSConnect, 1)
            rs.Url = gsSRSConnect
            rs.Credentials = System.Net.CredentialCache.DefaultCredentials
            perms = rs.GetSystemPermissions()
            '-- Http connection successful.
            blnConfirm = True
        Catch ex As Exception
            AddLine("Error when connecting to SRS URL: " & gsSRSConnect & " " & ex.Message, 3)
        End Try

        If blnConfirm = False Then
            AddLine("Unable to connect to SSRS. Logo will not be changed.", 3)
            mbContinue = False
            ' Application.Exit returns to the caller, so it is mbContinue = False that keeps
            ' btnUpload_Click from going on to the next steps.
            Application.Exit()
        End If

    End Sub
    ''' <summary>
    ''' Searches under "/" &amp; gsSRSFolder for an item whose name equals "Report Resources", and
    ''' proceeds only if at least one match is a folder.
    ''' </summary>
    Private Sub CheckForResourcesFolder()
        Dim reportItems As ReportService2005.CatalogItem()
        Dim ReportItem As ReportService2005.CatalogItem
        Dim blnFound As Boolean
        Dim sc As ReportService2005.SearchCondition

        Try
            '-- Find if the Report Resources Folder Exists.
            sc = New ReportService2005.SearchCondition()
            With sc
                .Condition = ReportService2005.ConditionEnum.Equals
                .Name = "Name"
                .Value = "Report Resources"
            End With

            blnFound = False
            reportItems = rs.FindItems("/" & gsSRSFolder, _
                ReportService2005.BooleanOperatorEnum.And, New ReportService2005.SearchCondition() {sc})
            If reportItems.Length > 0 Then
                For Each ReportItem In reportItems
                    ' Only a folder counts, so an item of any other type named Report Resources
                    ' leaves blnFound False.
                    If ReportItem.Type = ReportService2005.ItemTypeEnum.Folder Then
                        blnFound = True
                    End If
                Next ReportItem
            End If

            If blnFound Then
                AddLine("Report Resources folder found.", 1)
            Else
                AddLine("Report Resources folder not found. Unable to proceed.", 3)
                mbContinue = False
                Application.Exit()
            End If
        Catch ex As Exception
            ' A failure of the search itself ends the run just as a missing folder does.
            AddLine("Error handle triggered in CheckForResourcesFolder: " & ex.Message, 3)
            mbContinue = False
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' With gsSRSFolder "Reports", the center image moves from /Reports/Report
    ''' Resources/Report_Header_Center.png to /Reports/Report
    ''' Resources/Backup/Report_Header_Center.png. Each move has its own Try, so one failed move is
    ''' logged and the other two are still attempted.
    ''' </summary>
    Private Sub MoveFilesToBackup()
        Dim sItem As String
        Dim sTo As String
        Dim sRoot As String = "/" & gsSRSFolder & "/Report Resources/"
        Dim sBackupFolder As String = "/" & gsSRSFolder & "/Report Resources/Backup/"

        If mbBackupRequired Then
            '-- Move Center
            sItem = sRoot & "Report_Header_Center.png"
            sTo = sBackupFolder & "Report_Header_Center.png"
            Try
                rs.MoveItem(sItem, sTo)
            Catch ex As Exception
                AddLine("Error in MoveFilesToBackup: " & ex.Message, 3)
            End Try

            '-- Move Left
            sItem = sRoot & "Report_Header_Left.png"
            sTo = sBackupFolder & "Report_Header_Left.png"
            Try
                rs.MoveItem(sItem, sTo)
            Catch ex As Exception
                AddLine("Error in MoveFilesToBackup: " & ex.Message, 3)
            End Try

            '-- Move Right
            sItem = sRoot & "Report_Header_Right.png"
            sTo = sBackupFolder & "Report_Header_Right.png"
            Try
                rs.MoveItem(sItem, sTo)
            Catch ex As Exception
                AddLine("Error in MoveFilesToBackup: " & ex.Message, 3)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Reads each flagged file into a byte array and sends it with CreateResource to the Report
    ''' Resources folder under a fixed name per slot. Each slot has its own Try, so a failed center
    ''' upload still lets the left and right uploads run. It does set mbContinue to False, which
    ''' suppresses the success message.
    ''' </summary>
    Private Sub UploadNewFiles()
        Dim bytes() As Byte
        Dim sLoc As String = "/" & gsSRSFolder & "/Report Resources"

        Try
            If mbMoveCenter Then
                Dim f As FileStream = File.OpenRead(msCenterFile)
                ' The array is sized to the file length, so a 2048-byte file gives indices 0 to
                ' 2047.
                ReDim bytes(CInt(f.Length) - 1)
                f.Read(bytes, 0, CInt(f.Length))
                f.Close()
                ' The True argument lets CreateResource overwrite an existing resource of the same
                ' name, so repeated uploads replace the header images in place.
                rs.CreateResource("Report_Header_Center.png", sLoc, True, bytes, "image/png", _
                CreateStandardProperties)
                AddLine("Center Logo successfully uploaded.", 1)
            End If
        Catch ex As Exception
            AddLine("Error in uploading Center Logo: " & ex.Message, 2)
            mbContinue = False
        End Try

        Try
            If mbMoveLeft Then
                Dim f As FileStream = File.OpenRead(msLeftFile)
                ReDim bytes(CInt(f.Length) - 1)
                f.Read(bytes, 0, CInt(f.Length))
                f.Close()
                rs.CreateResource("Report_Header_Left.png", sLoc, True, bytes, "image/png", _
                CreateStandardProperties)
                AddLine("Left Logo successfully uploaded.", 1)
            End If
        Catch ex As Exception
            AddLine("Error in uploading Left Logo: " & ex.Message, 2)
            mbContinue = False
        End Try

        Try
            If mbMoveRight Then
                Dim f As FileStream = File.OpenRead(msRightFile)
                ReDim bytes(CInt(f.Length) - 1)
                f.Read(bytes, 0, CInt(f.Length))
                f.Close()
                rs.CreateResource("Report_Header_Right.png", sLoc, True, bytes, "image/png", _
                CreateStandardProperties)
                AddLine("Right Logo successfully uploaded.", 1)
            End If
        Catch ex As Exception
            AddLine("Error in uploading Right Logo: " & ex.Message, 2)
            mbContinue = False
        End Try

    End Sub


    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Each later step runs only while mbContinue is still True, and a False value stops the
    ''' sequence without exiting at this level.
    ''' </summary>
    Private Sub btnUpload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpload.Click
        Me.Cursor = Cursors.WaitCursor

        ' OrganizeFiles never touches mbContinue, so a missing or non-PNG file only leaves its
        ' slot unsent and doesn't stop the upload.
        OrganizeFiles()
        CheckForSSRSDetails()

        If mbContinue Then
            SetSRSCredentials()
            If mbContinue Then
                CheckForResourcesFolder()
            End If
            If mbContinue Then
                UploadNewFiles()
                ' The cursor goes back to the default before the message box so the user isn't
                ' left with a wait cursor.
                Me.Cursor = Cursors.Default
                If mbContinue Then
                    MsgBox("The logo files have been successfully updated.")
                    AddLine("Logo files have been successfully updated.", 1)
                End If
                ' The application exits after any upload attempt, whether or not every slot
                ' succeeded, and failures are reported only through AddLine.
                Application.Exit()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Copies the form's URL and folder into the shared gsSRSConnect and gsSRSFolder that the later
    ''' steps read. The port is only logged.
    ''' </summary>
    Private Sub CheckForSSRSDetails()
        AddLine("Reporting Services String: " & txtSRSConnect.Text, 1)
        AddLine("Report Folder: " & txtSRSFolder.Text, 1)
        AddLine("Port: " & txtPort.Text, 1)
        mbContinue = True
        '-- Reporting Services URL is an important variable.
        If txtSRSConnect.Text = "https://" Or txtSRSConnect.Text = "" Then
            Me.Cursor = Cursors.Default
            MsgBox("You must enter a Reporting Service String to upload files.")
            mbContinue = False
            Exit Sub
        Else
            gsSRSConnect = txtSRSConnect.Text & "/ReportService2005.asmx"
            gsSRSFolder = txtSRSFolder.Text
            AddLine("gsSRSConnect: " & gsSRSConnect, 1)
        End If

    End Sub
    ''' <summary>
    ''' Runs MoveFilesToBackup, which does its work only when mbBackupRequired is True.
    ''' </summary>
    Private Sub BackUpExistingPNG()
        MoveFilesToBackup()
    End Sub

    ''' <summary>
    ''' Clears all three flags first, so a slot emptied since the last Upload isn't sent again. A
    ''' flag is set only when its box names an existing file whose path ends in png.
    ''' </summary>
    Private Sub OrganizeFiles()

        '- Sort files for existence and file types.
        mbMoveCenter = False
        mbMoveLeft = False
        mbMoveRight = False
        Try

            '-- Center Logo
            If txtCenter.Text <> "" Then
                If File.Exists(txtCenter.Text) Then
                    msCenterFile = txtCenter.Text
                    ' A "png" ending in any case sets the flag, so "logo.PNG" is uploaded too.
                    If LCase(msCenterFile.Substring(msCenterFile.Length - 3, 3)) = "png" Then
                        mbMoveCenter = True
                    End If
                Else
                    AddLine("The file path you wish to upload to the Center doesn't exist.", 1)
                End If
            End If

            '-- Left Logo
            If txtLeft.Text <> "" Then
                If File.Exists(txtLeft.Text) Then
                    msLeftFile = txtLeft.Text
                    If LCase(msLeftFile.Substring(msLeftFile.Length - 3, 3)) = "png" Then
                        mbMoveLeft = True
                    End If
                Else
                    AddLine("The file path you wish to upload to the Left doesn't exist.", 1)
                End If
            End If

            '-- Right Logo
            If txtRight.Text <> "" Then
                If File.Exists(txtRight.Text) Then
                    msRightFile = txtRight.Text
                    If LCase(msRightFile.Substring(msRightFile.Length - 3, 3)) = "png" Then
                        mbMoveRight = True
                    End If
                Else
                    AddLine("The file path you wish to upload to the Right doesn't exist.", 1)
                End If
            End If

        Catch ex As Exception
            AddLine("Error in OrganizeFiles: " & ex.Message, 3)
        End Try

    End Sub

    Private Sub Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            If gsSCCMVer = "CM12" Or gsSCCMVer = "CM12R2" Then
                txtSRSConnect.Text = gsReportServerURI
            Else
                If gsSRSServerName <> "" Then
                    txtSRSConnect.Text = "https://" & gsSRSServerName & "/reportserver"
                Else
                    If gsServer <> "" Then
                        txtSRSConnect.Text = "https://" & gsServer & "/reportserver"
                    Else
                        ' When neither name is known, the box keeps only the scheme, and
                        ' CheckForSSRSDetails refuses to run with it until the user completes the
                        ' URL.
                        txtSRSConnect.Text = "https://"
                        MsgBox("Please enter the SSRS details. Reporting Services String should be: https://%servername%/reportserver")
                    End If
                End If
            End If
            txtSRSFolder.Text = gsSRSFolder
            txtPort.Text = gsPort
        Catch ex As Exception
            AddLine("Error in frmMain_Load: " & ex.Message, 3)
        End Try
    End Sub

    ''' <summary>
    ''' The filter lists only *.png files, and the path is copied only when the chosen file exists.
    ''' A cancelled dialog leaves txtLeft unchanged.
    ''' </summary>
    Private Sub btnBrowseLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseLeft.Click
        Dim ofdLogoFile As New OpenFileDialog
        Dim sFile As String

        '-- set the caption.
        ofdLogoFile.Title = "Select the png file you wish to upload to be displayed on the Left."
        ofdLogoFile.InitialDirectory = txtLeft.Text
        ofdLogoFile.Filter = "png Files|*.png"

        If ofdLogoFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
            sFile = ofdLogoFile.FileName
            If My.Computer.FileSystem.FileExists(sFile) Then
                '-- Place file path in the textbox
                txtLeft.Text = sFile
            End If
        End If
        ofdLogoFile.Dispose()

    End Sub

    ''' <summary>
    ''' Works like btnBrowseLeft_Click, but fills txtCenter.
    ''' </summary>
    Private Sub btnBrowseCenter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseCenter.Click
        Dim ofdLogoFile As New OpenFileDialog
        Dim sFile As String

        '-- set the caption.
        ofdLogoFile.Title = "Select the png file you wish to upload to be displayed on the Center."
        ofdLogoFile.InitialDirectory = txtCenter.Text
        ofdLogoFile.Filter = "png Files|*.png"

        If ofdLogoFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
            sFile = ofdLogoFile.FileName
            If My.Computer.FileSystem.FileExists(sFile) Then
                '-- Place file path in the textbox
                txtCenter.Text = sFile
            End If
        End If
        ofdLogoFile.Dispose()
    End Sub

    ''' <summary>
    ''' Works like btnBrowseLeft_Click, but fills txtRight.
    ''' </summary>
    Private Sub btnBrowseRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseRight.Click
        Dim ofdLogoFile As New OpenFileDialog
        Dim sFile As String

        '-- set the caption.
        ofdLogoFile.Title = "Select the png file you wish to upload to be displayed on the Right."
        ofdLogoFile.InitialDirectory = txtRight.Text
        ofdLogoFile.Filter = "png Files|*.png"

        If ofdLogoFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
            sFile = ofdLogoFile.FileName
            If My.Computer.FileSystem.FileExists(sFile) Then
                '-- Place file path in the textbox
                txtRight.Text = sFile
            End If
        End If
        ofdLogoFile.Dispose()
    End Sub
End Class
