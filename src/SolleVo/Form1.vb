''' <summary>
''' Runs a launcher window that logs, queues upgrade steps and starts a process. On load it creates
''' directories, clears installation files, logs a banner and sets SiteCode. If CCIsNotRunning
''' passes, it turns each "Upgrade" command-line argument into queued remove, download and install
''' entries, then enables Timer1; otherwise it exits. Timer1_Tick calls StartProcess once, passing
''' whether the triple-click on PictureBox1 has revealed Label2. UpdateLog feeds CurrentLog, which
''' frmLog displays. Closing the form kills SpawnedProcess if one was set.
''' </summary>
Public Class Form1
    Dim DownloadStarted As Boolean
    ''' <summary>
    ''' Counts clicks on PictureBox1; from the third click on, Label2 is shown.
    ''' </summary>
    Dim ClickCount As Long


    ''' <summary>
    ''' Adds the line to CurrentLog and Label4 unless SkipForm is True or TidyQuit has run; the
    ''' timestamped file line is written either way.
    ''' </summary>
    Public Sub UpdateLog(UpdateText As String, Optional SkipForm As Boolean = False)
        Dim MyLogFile As IO.StreamWriter
        Try
            ' After TidyQuit the window has closed and nothing may pump messages (see TidyQuit).
            If SkipForm = False And TidyQuitCalled = False Then
                If Len(CurrentLog) > 0 Then
                    CurrentLog = CurrentLog & UpdateText & vbCrLf
                Else
                    CurrentLog = UpdateText & vbCrLf
                End If
                Label4.Text = UpdateText
                Application.DoEvents()

            End If

            ' The file is opened in append mode, so each run adds to the same InstallLog.txt.
            MyLogFile = My.Computer.FileSystem.OpenTextFileWriter(UpdatesLocationPath & "Logs\InstallLog.txt", True)
            MyLogFile.WriteLine(Now.ToString & " - " & UpdateText)
            MyLogFile.Close()
        Catch ex As Exception
            MsgBox("Update Log Failed " & ex.Message)
            Exit Sub
        End Try


    End Sub
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        ' Disabling the timer first means StartProcess runs once per enabling rather than on every
        ' interval.
        Timer1.Enabled = False
        StartProcess(Label2.Visible)

    End Sub

    Private Sub Label1_Click(sender As Object, e As EventArgs) Handles Label1.Click

    End Sub

    Private Sub Form1_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            If SpawnedProcess Is Nothing Then
                ' SkipForm is True here because the window is closing, so only the log file gets
                ' these lines.
                UpdateLog("Application Exiting - No other running processes.", True)
            Else
                UpdateLog("Attempt to stop running process", True)
                UpdateLog("Process Name: " & SpawnedProcess.ProcessName, True)
                ' Kill throws if the process has already exited; the Catch below logs that instead
                ' of failing the close.
                SpawnedProcess.Kill()
            End If

        Catch ex As Exception
            UpdateLog("Application Exiting Failed - " & ex.Message, True)


        End Try


    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Element 0 is the executable path, so the loop below also checks it for "Upgrade".
        Dim CmdArgs() As String = Environment.GetCommandLineArgs
        Dim ArgumentParts() As String

        ClickCount = 0
        CreateDirectories()
        ClearInstalltionsFiles()

        Me.Text = "Care Control Windows - Launcher Version 3.4"
        UpdateLog("**********************************")
        UpdateLog("CC Launcher Starting - Version 3.4")
        UpdateLog("**********************************")
        SiteCode = "SITCCTRAIN11"
        ' Installation files are cleared above before this check, so an exit here still clears
        ' them.
        If CCIsNotRunning() Then
            UpdateLog("Launching CC Windows...")
            Label4.Visible = True

            For i = 0 To UBound(CmdArgs)
                If InStr(CmdArgs(i), "Upgrade") > 0 Then
                    UpdateLog("Upgrade command argument passed: " & CmdArgs(i))
                    ' For an argument "Upgrade: 5.2", ArgumentParts(1) is " 5.2", and trimming
                    ' queues "Download 5.2" and "Install CC Windows 5.2".
                    ArgumentParts = Split(CmdArgs(i), ":")
                    WriteInstalltionLog("Remove CC Windows")
                    WriteInstalltionLog("Download " & RTrim(LTrim(ArgumentParts(1))))
                    WriteInstalltionLog("Install CC Windows " & RTrim(LTrim(ArgumentParts(1))))

                End If

            Next

            ' The launch happens in Timer1_Tick, after Load has finished.
            Timer1.Enabled = True
        Else
            UpdateLog("CC Launcher Ending - CC Running")
            Application.Exit()
        End If
    End Sub





    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim LogForm As New frmLog
        LogForm.ShowDialog()
    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click
        ClickCount = ClickCount + 1
        If ClickCount >= 3 Then
            ' Switching the timer off and on restarts its interval, so Label2 is visible before
            ' the pending tick reads it.
            Timer1.Enabled = False
            Label2.Visible = True
            Timer1.Enabled = True
        End If

    End Sub

    Private Sub Label2_Click(sender As Object, e As EventArgs) Handles Label2.Click

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs)
        CheckLocalDBConnection()
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs)
        WriteInstalltionLog("Remove CC Windows")
        WriteInstalltionLog("Stop SQL LocalDB")
        WriteInstalltionLog("Remove SQL LocalDB")
        WriteInstalltionLog("Create SQL LocalDB")
        WriteInstalltionLog("Start SQL LocalDB")
        WriteInstalltionLog("Create SQL Account")
        ' Button3 and Button4 queue the same six steps and differ only in the flag passed to
        ' LaunchMeldaRo.
        LaunchMeldaRo(False)
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs)
        WriteInstalltionLog("Remove CC Windows")
        WriteInstalltionLog("Stop SQL LocalDB")
        WriteInstalltionLog("Remove SQL LocalDB")
        WriteInstalltionLog("Create SQL LocalDB")
        WriteInstalltionLog("Start SQL LocalDB")
        WriteInstalltionLog("Create SQL Account")
        LaunchMeldaRo(True)
    End Sub
End Class
