Public Class frmSplash

    ''' <summary>
    ''' Sub Main refreshes the splash before any message loop runs. Pending window messages are
    ''' handled first, so that the window is shown and painted where Refresh alone does not do it.
    ''' </summary>
    Public Overrides Sub Refresh()
        Application.DoEvents()
        MyBase.Refresh()
    End Sub

End Class
