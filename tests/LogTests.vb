Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Logo_Changer
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' These tests share General's fields, the log file and a machine registry key, which is why the
''' assembly turns off parallel test runs.
''' </summary>
Public Class LogTests
    ''' <summary>
    ''' GetLogFilePath reads "Local SMS Path" under this machine key. The third test creates the key
    ''' and removes it again.
    ''' </summary>
    Private Const SmsKey As String = "Software\Microsoft\SMS\Client\Configuration\Client Properties"

    <Fact>
    Public Sub StartShowsTheSplashThenTheMainWindowWithItsIconAndAsksForSSRSWithNoSite()
        ' No site lookup has moved the log yet, so Main writes to this file in the temp folder.
        Dim sTempLog As String = Path.Combine(Path.GetTempPath(), "Logo_Changer.log")
        Dim oMain As frmMain = Nothing
        Dim sConnect As String = Nothing
        File.Delete(sTempLog)
        ' With the variable unset, ConnectServer throws, so Main finds no site.
        Environment.SetEnvironmentVariable("SCCM_SITE_FILE", Nothing)

        ' Answer captures the main window and its address text before closing each modal window,
        ' because the window is disposed once Run ends.
        Dim iDialogs As Integer = Run(AddressOf General.Main,
            Sub(oForm)
                If TypeOf oForm Is frmMain Then
                    oMain = oForm
                    sConnect = oMain.txtSRSConnect.Text
                End If
                oForm.Close()
            End Sub)

        Assert.NotNull(oMain.Icon)
        Assert.Equal("https://", sConnect)
        ' The main window is one modal window, and the message asking for a report server address
        ' is the other.
        Assert.Equal(2, iDialogs)
        ' Both strings come from AddLine lines that Main writes before the window closes.
        ' "]LOG]!>" is the marker every line carries.
        Assert.Contains("]LOG]!>", File.ReadAllText(sTempLog))
        Assert.Contains("Version: 1.01", File.ReadAllText(sTempLog))
    End Sub

    <Fact>
    Public Sub AddLineAppendsOneCMTraceLinePerCall()
        Reset()

        AddLine("First entry", 1)
        AddLine("Second entry", 3)

        Dim sLines() As String = File.ReadAllLines(gsLogFileName)
        ' The bias is UTC minus local time in minutes. At UTC+2 it is -120, written "-120"; at
        ' UTC-5 it is 300, written "+300".
        Dim iBias As Integer = Math.Round((Date.UtcNow - Date.Now).TotalMinutes)
        Assert.Equal(2, sLines.Length)
        ' Only the second line is checked: type 3 is AddLine's second argument, the month and day
        ' are not zero-padded, and the milliseconds are always 000.
        Assert.Matches("^<!\[LOG\[Second entry\]LOG\]!><time=""\d\d:\d\d:\d\d\.000" & If(iBias < 0, "", "\+") & iBias & """ date=""" &
            Today.Month & "-" & Today.Day & "-" & Today.Year & """ component=""[^""]+"" context="""" type=""3"" thread=""0"" file=""" &
            Regex.Escape(Application.ExecutablePath) & """>$", sLines(1))
    End Sub

    <Fact>
    Public Sub AddLineRollsTheLogOverToLo_PastTwoMillionBytes()
        Reset()
        ' The backup name replaces the log name's last character, for example "abc.log" becomes
        ' "abc.lo_".
        Dim sBackup As String = gsLogFileName.Remove(gsLogFileName.Length - 1) & "_"
        File.WriteAllText(sBackup, "older backup")
        ' At 2,000,000 bytes the first AddLine still appends. The second call finds the file past
        ' the limit and renames it over the older backup before writing its own line.
        File.WriteAllText(gsLogFileName, New String("x"c, 2000000))

        AddLine("Last entry before the rollover", 1)
        AddLine("First entry after it", 1)

        Assert.Contains("Last entry before the rollover", File.ReadAllText(sBackup))
        Assert.DoesNotContain("older backup", File.ReadAllText(sBackup))
        Assert.Single(File.ReadAllLines(gsLogFileName))
    End Sub

    <Fact>
    Public Sub GetLogFilePathUsesTheSMSClientLogsFolderElseTheTempFolder()
        ' The trailing "/" is needed because the tested code appends "logs" straight onto this
        ' value.
        Dim sSmsPath As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
        Dim sTempLog As String = Path.Combine(Path.GetTempPath(), "Logo_Changer.log")
        File.Delete(sTempLog)
        Try
            ' The client's logs folder, when it can be written.
            Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey(SmsKey)
                oKey.SetValue("Local SMS Path", sSmsPath)
                oKey.Flush()
            End Using
            Directory.CreateDirectory(sSmsPath & "logs")
            ' GetLogFilePath sets gsLogFileName, so the AddLine calls that follow write to the
            ' folder it chose.
            GetLogFilePath()
            AddLine("Client folder", 1)
            Assert.Contains("Client folder", File.ReadAllText(sSmsPath & "logs/Logo_Changer.log"))

            ' A logs folder that cannot be opened: the temp folder, with the reason.
            Directory.Delete(sSmsPath & "logs", True)
            GetLogFilePath()
            ' The fallback writes its reason into the temp log, so the message is found there
            ' without another AddLine.
            Assert.Contains("Current User does not have permissions to Local SMS Path.", File.ReadAllText(sTempLog))

            ' No SMS client: the temp folder.
            Registry.LocalMachine.DeleteSubKeyTree("Software\Microsoft\SMS")
            GetLogFilePath()
            AddLine("No client", 1)
            Assert.Contains("No client", File.ReadAllText(sTempLog))
        Finally
            ' False suppresses the error when the last case has already removed the key.
            Registry.LocalMachine.DeleteSubKeyTree("Software\Microsoft\SMS", False)
        End Try
    End Sub
End Class
