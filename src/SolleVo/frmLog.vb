''' <summary>
''' Shows the shared CurrentLog text on Timer1's first tick, then places the caret at its end.
''' </summary>
Public Class frmLog
    Private Sub frmLog_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Timer1.Enabled = False
        txtMainLog.Text = CurrentLog
        txtMainLog.SelectionStart = txtMainLog.Text.Length + 1
        Application.DoEvents()
    End Sub
End Class
