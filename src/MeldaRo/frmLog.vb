''' <summary>
''' Loads InstallationActions.txt from the working directory into txtMainLog on Timer1's first tick.
''' </summary>
Public Class frmLog
    Private Sub frmLog_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Turned off first so the file is read only once.
        Timer1.Enabled = False
        txtMainLog.Text = My.Computer.FileSystem.ReadAllText(GetWorkingdDir() & "\InstallationActions.txt")
        Application.DoEvents()
    End Sub
End Class
