Option Explicit On
Imports System.Threading
Imports System.Runtime.InteropServices

''' <summary>
''' Main installer form. Load only enables Timer1, and the whole install sequence runs from its
''' first tick, after Load has returned.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Declared WithEvents so the handlers below attach to each new instance that DownloadFile
    ''' assigns.
    ''' </summary>
    WithEvents _Downloader As WebFileDownloader

    Dim DownloadStarted As Boolean
    Dim DownloadFinished As Boolean

    Dim ClickCount As Long

    ''' <summary>
    ''' Appends a timestamped line to Logs\InstallLog.txt on every call. SkipForm True, or a TidyQuit
    ''' before, writes only to the file, leaving CurrentLog and Label4 untouched.
    ''' </summary>
    Sub UpdateLog(ByVal UpdateText As String, Optional SkipForm As Boolean = False)
        Try
            ' After TidyQuit the window has closed and nothing may pump messages (see TidyQuit).
            If SkipForm = False And TidyQuitCalled = False Then


                If Len(CurrentLog) > 0 Then
                    CurrentLog = CurrentLog & UpdateText & vbCrLf
                Else
                    CurrentLog = UpdateText & vbCrLf

                End If

                Label4.Text = UpdateText
                ' Lets the label repaint while long synchronous steps run.
                Application.DoEvents()

            End If

            Dim LogFile As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(UpdatesLocationPath & "Logs\InstallLog.txt", True)
            LogFile.WriteLine(Now.ToString & " - " & UpdateText)
            LogFile.Close()

        Catch ex As Exception
            MsgBox("Update Log Failed " & ex.Message)

        End Try
    End Sub

    Private Sub Form1_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        Try

            ' A spawned process is killed on close. Logging here is file-only.
            If SpawnedProcess Is Nothing Then
                UpdateLog("Application Exiting - No other running processes.", True)

            Else
                UpdateLog("Attempt to stop running process", True)
                UpdateLog("Process Name: " & SpawnedProcess.ProcessName, True)

                SpawnedProcess.Kill()


            End If

        Catch ex As Exception
            UpdateLog("Application Exiting Failed - " & ex.Message, True)

        End Try
    End Sub
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Disabled first so the sequence runs once.
        Timer1.Enabled = False
        Label4.Visible = True

        If WeHaveNotGotAnInstallerFile() Then
            MessageBox.Show("You have not got an installer file.  The LM Installer only works with an installer file.", "No Installer File Present")
            Application.Exit()
            Exit Sub

        End If

        UpdateLog("**********************************")
        UpdateLog("LM Installer Starting - Version 3.3")
        UpdateLog("**********************************")


        If HadDownloadedFiles() Then
            Dim DloadResult As DialogResult = MessageBox.Show("You have files in your downloads folder.  Do you want to clear these files?  If you select No, files of the same name will not be downloaded again.", "Download Folder Contains Files", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)

            If DloadResult = DialogResult.Cancel Then
                Application.Exit()
                Exit Sub
            ElseIf DloadResult = DialogResult.Yes Then
                ClearDownloads()
            End If

        End If

        ' Each step is skipped once an earlier step has set TidyQuitCalled.
        If Not TidyQuitCalled Then
            CompleteAnyInstallationActions()
        End If

        If Not TidyQuitCalled Then
            ' Runs whatever was chosen in the earlier prompt, so a No there does not keep
            ' downloads past this point.
            ClearDownloads()
        End If

        If Not TidyQuitCalled Then
            ClearInstalltionsFiles()
        End If

        Application.Exit()
    End Sub



    Private Sub Label1_Click(sender As Object, e As EventArgs) Handles Label1.Click

    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim CmdArgs() As String

        ' Element 0 is the executable path, so Length 1 means no arguments. Only the first
        ' argument is checked, against "AdminMode" exactly.
        CmdArgs = Environment.GetCommandLineArgs
        ' Called before the first UpdateLog, which appends under UpdatesLocationPath & "Logs\".
        CreateDirectories()

        If CmdArgs.Length = 1 Then
            ' Only the first
            UpdateLog("No Arguments")
            RunningAsAdmin = False
        ElseIf CmdArgs(1) = "AdminMode" Then
            UpdateLog("Admin Mode Arguments")
            RunningAsAdmin = True
        Else
            UpdateLog("Other Arguments " & CmdArgs(1))
            RunningAsAdmin = False

        End If

        Timer1.Enabled = True

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        Dim NewForm As frmLog = New frmLog()
        NewForm.Show()

    End Sub

    Private Sub _Downloader_FileDownloadSizeObtained(ByVal iFileSize As Long) Handles _Downloader.FileDownloadSizeObtained
        ''' <summary>
        ''' Called before the DownloadFile procedure exits, after the size of the 
        ''' file to download has been obtained from the server. This is useful 
        ''' in updating user interface elements so they display meaningful data 
        ''' to the user.
        ''' </summary>
        ''' <param name="iFileSize">The size, in bytes, of the file on the web server that 
        ''' will be downloaded.</param>

        ' Set up the progress bar's maximum value and display it to the user
        ProgressBar1.Value = 0
        ' Value is reset first so the bar does not carry a previous file's progress.
        ProgressBar1.Maximum = iFileSize
        ProgressBar1.Visible = True
    End Sub

    Function DownloadFile(FileName As String) As Boolean
        Dim DownloadtoggleCount As Long = 0

        DownloadStarted = True
        DownloadFinished = False

        UpdateLog("Start Download of File: " & FileName)

        ' Create a new instance of WebFileDownloader
        _Downloader = New WebFileDownloader()

        ' Download a file with progress
        _Downloader.DownloadFileWithProgress(Configuration.ConfigurationManager.AppSettings("DownloadLocation") & FileName, downloadLocationPath & FileName)

        DownloadFile = True
        ' Polls every 2 s until a handler sets a flag. 200 polls is 400 s, after which it stops
        ' waiting.
        Do Until DownloadStarted = False Or DownloadFinished = True
            Thread.Sleep(2000)
            DownloadtoggleCount = DownloadtoggleCount + 1

            If DownloadtoggleCount = 200 Then
                DownloadFile = False
                Exit Do
            End If
        Loop

        ' A failure or a timeout both leave DownloadFinished False, so either returns False.
        DownloadFile = DownloadFinished
    End Function

    Private Sub _Downloader_AmountDownloadedChanged(ByVal iNewProgress As Long) Handles _Downloader.AmountDownloadedChanged
        ''' <summary>
        ''' Called when the current number of bytes downloaded changes. 
        ''' This is useful for updating user interface elements so they display
        ''' meaningful data to the user.
        ''' </summary>
        ''' <param name="iNewProgress">The current total number of bytes downloaded.</param>

        ' Keep the progress bar up to date with the download's progress.
        ProgressBar1.Value = iNewProgress

        Label2.Text = WebFileDownloader.FormatFileSize(iNewProgress) & " of " & WebFileDownloader.FormatFileSize(ProgressBar1.Maximum) & " downloaded"

        Application.DoEvents()
    End Sub

    Private Sub _Downloader_FileDownloadComplete() Handles _Downloader.FileDownloadComplete
        ''' <summary> 
        ''' Called after the DownloadFile procedure has exited, indicating that no
        ''' exceptions were thrown, and that the download completed successfully.
        ''' </summary>


        UpdateLog("File Download Completed")
        DownloadFinished = True
    End Sub

    Private Sub _Downloader_FileDownloadFailed(ByVal ex As System.Exception) Handles _Downloader.FileDownloadFailed
        ''' <summary> 
        ''' Called when the DownloadFile procedure has caught an exception and is 
        ''' exiting. This is useful for displaying a useful error message to the
        ''' user.
        ''' </summary>

        UpdateLog("File Download Failed")
        UpdateLog(ex.Message)

        ' Ends the wait loop in DownloadFile with DownloadFinished still False.
        DownloadStarted = False

    End Sub

    ''' <summary>
    '''Handles the Click event of the PictureBox1 control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click

        ClickCount = ClickCount + 1

        ' ClickCount is never reset, so the third click and every later one opens the log.
        If ClickCount < 3 Then
            Exit Sub
        End If

        ' Stops the install sequence if it has not started yet.
        Timer1.Enabled = False
        Dim NewForm As frmLog = New frmLog()
        NewForm.ShowDialog()


    End Sub
End Class
