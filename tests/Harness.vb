Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Logo_Changer

''' <summary>
''' Runs the program's own code as the program joins it: state as a fresh start leaves it, and each
''' step on a thread of its own, like the program's single thread.
''' </summary>
Module Harness
    ''' <summary>
    ''' Clears what the site lookup and the form leave in General and gives the run a new log file.
    ''' </summary>
    Public Sub Reset()
        For Each oField In GetType(General).GetFields()
            If oField.FieldType Is GetType(String) Then
                oField.SetValue(Nothing, Nothing)
            End If
        Next
        gsLogFileName = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".log")
    End Sub

    Public Function LogText() As String
        Return If(File.Exists(gsLogFileName), File.ReadAllText(gsLogFileName), "")
    End Function

    ''' <summary>
    ''' Runs Steps on a new UI thread while a timer there hands each open modal window to Answer
    ''' (by default, close it) on every tick until it is gone, and returns how many windows it
    ''' handed on. The thread's windows are disposed there, and its message queue, with the quit
    ''' that Application.Exit posts to it, ends with the thread.
    ''' </summary>
    Public Function Run(ByVal Steps As Action, Optional ByVal Answer As Action(Of Form) = Nothing) As Integer
        Dim oDialogs As New HashSet(Of Form)
        Dim oFailure As Exception = Nothing
        Dim oThread As New Thread(
            Sub()
                Dim oTimer As New System.Windows.Forms.Timer With {.Interval = 100}
                AddHandler oTimer.Tick,
                    Sub()
                        For Each oForm As Form In Application.OpenForms.Cast(Of Form).ToArray()
                            If oForm.Modal AndAlso oForm.Visible Then
                                oDialogs.Add(oForm)
                                If Answer Is Nothing Then oForm.Close() Else Answer(oForm)
                            End If
                        Next
                    End Sub
                oTimer.Start()
                Try
                    Steps()
                Catch ex As Exception
                    oFailure = ex
                End Try
                oTimer.Dispose()
                For Each oForm As Form In oDialogs.Concat(Application.OpenForms.Cast(Of Form)).ToArray()
                    oForm.Dispose()
                Next
            End Sub)
        oThread.IsBackground = True
        oThread.SetApartmentState(ApartmentState.STA)
        oThread.Start()
        If Not oThread.Join(60000) Then Throw New TimeoutException("The program did not finish.")
        If oFailure IsNot Nothing Then Throw New Exception(oFailure.Message, oFailure)
        Return oDialogs.Count
    End Function
End Module
