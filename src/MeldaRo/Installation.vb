Option Compare Text

Imports System.Data.OleDb

''' <summary>
''' Runs a scripted install and removal sequence read from InstallationActions.txt in the working
''' directory, and holds the helpers that each script line calls. CompleteAnyInstallationActions
''' reads the script four times in a fixed order: removals first, then downloads into
''' downloadLocationPath, then installs from those downloads, then the remaining setup steps such as
''' LocalDB instance control, COM registration through regasm and registry settings. Each helper
''' reports success as a Boolean, and the first False ends the current pass and the whole run
''' through TidyQuit. Child processes run one at a time through the shared SpawnedProcess variable,
''' and each is awaited before the next starts.
''' </summary>
Module Installation
    ''' <summary>
    ''' When True, the LocalDB stop, delete, create, start and login actions in the last pass are
    ''' skipped and count as succeeded. No other action reads it.
    ''' </summary>
    Public RunningAsAdmin As Boolean

    ''' <summary>
    ''' Drives the whole script. Each pass reads lines until ReadLine returns Nothing at end of file
    ''' or an action returns False. A False result closes the reader, calls TidyQuit with a message
    ''' for that pass and exits, so later passes never run. A pass that finishes has always reached
    ''' end of file, so setting the base stream back to 0 lets the next pass reread the script from
    ''' its first line. Lines that no pass recognises are ignored.
    ''' </summary>
    Sub CompleteAnyInstallationActions()
        Dim ErrorGenerated As String
        Dim ActionSucceeded As Boolean
        Dim sr As System.IO.StreamReader
        Dim line As String
        Dim fName As String
        Try
            Form1.UpdateLog("Check Installer Actions - Starting", False)
            sr = My.Computer.FileSystem.OpenTextFileReader(GetWorkingdDir() & "\InstallationActions.txt")
            'Step thru deletes first
            ActionSucceeded = True
            ' Removal pass: only the four exact removal lines act. ActionSucceeded starts True, so
            ' a script with no removal lines goes straight on to the downloads. ErrorGenerated is
            ' filled only when a removal helper catches an exception in its own outermost handler.
            Do
                line = sr.ReadLine()
                ' With Option Compare Text these Case comparisons ignore letter case, so "remove
                ' cc dll" also matches. Extra spaces or trailing text still make a line fail the
                ' exact match.
                Select Case line
                    Case Is = "Remove All of CC"
                        ActionSucceeded = RemoveCC(ErrorGenerated)
                    Case Is = "Remove CC Windows"
                        ActionSucceeded = RemoveCCWindows(ErrorGenerated)
                    Case Is = "Remove CC DLL"
                        ActionSucceeded = RemoveCCDll(ErrorGenerated)
                    Case Is = "Remove CC LocalDB"
                        ActionSucceeded = RemoveCCLocalDB(ErrorGenerated)
                    Case Else
                End Select
            Loop Until line Is Nothing Or ActionSucceeded = False
            If ActionSucceeded = False Then
                ' ErrorGenerated can still be Nothing here when the helper failed through one of
                ' its inner handlers. Those handlers call TidyQuit themselves and return False
                ' without setting it.
                TidyQuit("We need to remove CC and something has gone wrong.", "CompleteAnyInstallationActions", ErrorGenerated)
                sr.Close()
                Exit Sub
            End If
            ' Now step thru downloads
            sr.BaseStream.Position = 0
            ' Download pass: any line containing "Download" anywhere is handled. ActionSucceeded
            ' carries the result of the last download into the loop test.
            Do
                line = sr.ReadLine()
                If InStr(1, line, "Download", CompareMethod.Text) > 0 Then
                    Form1.UpdateLog("Download Action: " & line, False)
                    ' Known lines map to fixed file names, and these must match the names the
                    ' install pass opens from downloadLocationPath. For example, "Download Config
                    ' 64 Bit" saves CCO365Access64.xml, which "Install Access Runtime 64" later
                    ' hands to the setup program.
                    Select Case line
                        Case Is = "Download SQL Server 32Bit"
                            fName = "SqlLocaLDBx86.MSI"
                        Case Is = "Download SQL Server 64Bit"
                            fName = "SqlLocaLDBx64.MSI"
                        Case Is = "Download SQL Client 32Bit"
                            fName = "sqlncli32.MSI"
                        Case Is = "Download SQL Client 64Bit"
                            fName = "sqlncli.MSI"
                        Case Is = "Download DotNetFix"
                            fName = "NDP40-KB2544514-x86-x64.exe"
                        Case Is = "Download Config 32 Bit"
                            fName = "CCO365Access32.xml"
                        Case Is = "Download Config 64 Bit"
                            fName = "CCO365Access64.xml"
                        Case Is = "Download Access Runtime"
                            fName = "Access365Setup.exe"
                        Case Else
                            ' Any other download line names its file directly. "Download
                            ' Front.accdb.gz" becomes "Front.accdb.gz", the same name an install
                            ' line must give after its own prefix.
                            fName = Replace(line, "Download ", "")
                    End Select
                    ' Let's check the file is not already in the downloads folder.  It could be left over from a failed install.
                    If My.Computer.FileSystem.FileExists(downloadLocationPath & fName) Then
                        ' A file already present counts as downloaded, and its contents are not
                        ' checked.
                        Form1.UpdateLog("Skipping " & fName & " as file already exists in downloads folder.", False)
                        ActionSucceeded = True
                    Else
                        ' The Boolean from Form1.DownloadFile decides whether the pass goes on. On
                        ' False the loop ends and fName is passed to TidyQuit as the detail.
                        ActionSucceeded = Form1.DownloadFile(fName)
                    End If
                End If
            Loop Until line Is Nothing Or ActionSucceeded = False
            If ActionSucceeded = False Then
                TidyQuit("A file download has failed and so the install cannot continue.", "CompleteAnyInstallationActions", fName)
                sr.Close()
                Exit Sub
            End If
            ' Final step thru install commands
            sr.BaseStream.Position = 0
            ' Install pass: it runs only after every download succeeded. ActionSucceeded is reset
            ' to True for each line, so an install line that no case recognises is logged and then
            ' skipped rather than treated as a failure.
            Do
                line = sr.ReadLine()
                If InStr(1, line, "Install", CompareMethod.Text) > 0 Then
                    Form1.UpdateLog("Install Action: " & line, False)
                    ActionSucceeded = True
                    Select Case line
                        Case Is = "Install SQL Server 32Bit"
                            ActionSucceeded = InstallSQLServer("SqlLocaLDBx86.MSI")
                        Case Is = "Install SQL Server 64Bit"
                            ActionSucceeded = InstallSQLServer("SqlLocaLDBx64.MSI")
                        Case Is = "Install SQL Client 32Bit"
                            ActionSucceeded = InstallSQLClientTools("sqlncli32.MSI")
                        Case Is = "Install SQL Client 64Bit"
                            ActionSucceeded = InstallSQLClientTools("sqlncli.MSI")
                        Case Is = "Install DotNetFix"
                            ActionSucceeded = InstallDotNetFix()
                        Case Else
                            ' The three checks below are separate Ifs, each acting on the suffix
                            ' after a fixed prefix. "Install Access Runtime 32" passes "32", and
                            ' "Install CC Windows Front.accdb.gz" passes the downloaded file name
                            ' to be decompressed.
                            If InStr(1, line, "Install Access Runtime", CompareMethod.Text) > 0 Then
                                fName = Replace(line, "Install Access Runtime ", "")
                                ActionSucceeded = InstallAccessRuntime(fName)
                            End If
                            If InStr(1, line, "Install CC Windows", CompareMethod.Text) > 0 Then
                                fName = Replace(line, "Install CC Windows ", "")
                                ActionSucceeded = InstallCCWindowsFile(fName)
                            End If
                            ' This prefix keeps its trailing space, so a bare "Install CC DLL"
                            ' line with nothing after it matches nothing and is skipped.
                            If InStr(1, line, "Install CC DLL ", CompareMethod.Text) > 0 Then
                                fName = Replace(line, "Install CC DLL ", "")
                                ActionSucceeded = InstallCCDLLFile(fName)
                            End If
                    End Select
                End If
            Loop Until line Is Nothing Or ActionSucceeded = False
            If ActionSucceeded = False Then
                ' line still holds the script line that failed, and it is passed to TidyQuit as
                ' the detail.
                TidyQuit("An installation has failed.  Please check the logs for more details.", "CompleteAnyInstallationActions", line)
                sr.Close()
                Exit Sub
            End If
            ' Step thru other actions that are not installs or downloads or launches
            sr.BaseStream.Position = 0
            ' Last pass: it handles every line containing none of "Install", "Download" or
            ' "Launch", so Launch lines are never acted on here. The order of lines in the script
            ' sets the order of these actions, for example stop, remove, create and start the
            ' LocalDB instance, then create the login.
            Do
                line = sr.ReadLine()
                ' At end of file line is Nothing, and InStr returns 0 for it. The end-of-file read
                ' therefore also enters this block, matches no case and leaves ActionSucceeded
                ' True.
                If InStr(1, line, "Install", CompareMethod.Text) = 0 And InStr(1, line, "Download", CompareMethod.Text) = 0 And InStr(1, line, "Launch", CompareMethod.Text) = 0 Then
                    Form1.UpdateLog("Other Action: " & line, False)
                    ActionSucceeded = True
                    Select Case line
                        Case Is = "Stop SQL LocalDB"
                            ' The LocalDB actions run only when RunningAsAdmin is False. Otherwise
                            ' ActionSucceeded stays True and the line is passed over.
                            If RunningAsAdmin = False Then ActionSucceeded = StopSQLLocalDB()
                        Case Is = "Remove SQL LocalDB"
                            If RunningAsAdmin = False Then ActionSucceeded = DeleteSQLLocalDB()
                        Case Is = "Create SQL LocalDB"
                            If RunningAsAdmin = False Then ActionSucceeded = CreateSQLLocalDB()
                        Case Is = "Start SQL LocalDB"
                            If RunningAsAdmin = False Then ActionSucceeded = StartSQLLocalDB()
                        Case Is = "Create SQL Account"
                            If RunningAsAdmin = False Then ActionSucceeded = CreateSQLAccount()
                        Case Is = "Register CC Windows"
                            ActionSucceeded = RegisterCCWindows()
                        Case Is = "Create Local Settings File"
                            ActionSucceeded = CopyLocalSettings()
                        Case Else
                            ' For example, "Register CC DLL 64" passes "64". RegisterCCDLL picks
                            ' the 32-bit regasm only when the suffix contains "32".
                            If InStr(1, line, "Register CC DLL", CompareMethod.Text) > 0 Then
                                fName = Replace(line, "Register CC DLL ", "")
                                ActionSucceeded = RegisterCCDLL(fName)
                            End If
                    End Select
                End If
            Loop Until line Is Nothing Or ActionSucceeded = False
            If ActionSucceeded = False Then
                TidyQuit("An installation has failed.  Please check the logs for more details.", "CompleteAnyInstallationActions", line)
                sr.Close()
                Exit Sub
            End If
            sr.Close()
        Catch ex As Exception
            ' Exceptions that no helper caught, including failure to open the script file, end the
            ' run here with an empty detail.
            TidyQuit(ex.Message, "CompleteAnyInstallationActions", "")
        Finally
            ' This Close runs even after the explicit closes above, and closing a StreamReader
            ' twice does not throw. sr is still Nothing if the exception came before the file was
            ' opened.
            If Not sr Is Nothing Then sr.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Unpacks a downloaded compressed DLL and moves it into the working directory as
    ''' RenveRiaSystems.dll, the path that RegisterCCDLL and RemoveCCDll use. The move relies on
    ''' CloudStuff.Decompress leaving the unpacked copy beside the download, under the same name
    ''' without ".gz". The compressed download is deleted afterwards, and any exception goes to
    ''' TidyQuit and returns False.
    ''' </summary>
    Public Function InstallCCDLLFile(fName As String) As Boolean
        Dim UnpackedFile As String
        Try
            Dim DownloadedFile As String = downloadLocationPath & fName
            'Decompress stage
            Form1.UpdateLog("Start Decompression of CC DLL", False)
            ' Get the stream of the source file.
            Dim fi As New System.IO.FileInfo(DownloadedFile)
            ' Decompress the file.
            CloudStuff.Decompress(fi)
            'Store where we can refer back to it later
            Form1.UpdateLog("Move CC DLL to Working Folder", False)
            ' A count of 1 removes only the first ".gz", matched regardless of case.
            ' "C:\Dl\Systems.dll.gz" becomes "C:\Dl\Systems.dll".
            UnpackedFile = Replace(DownloadedFile, ".gz", "", , , 1)
            ' File.Move throws if the target already exists, so any earlier RenveRiaSystems.dll
            ' must already be gone, as RemoveCCDll leaves it.
            IO.File.Move(UnpackedFile, GetWorkingdDir() & "\RenveRiaSystems.dll")
            If System.IO.File.Exists(DownloadedFile) Then System.IO.File.Delete(DownloadedFile)
            InstallCCDLLFile = True
        Catch ex As Exception
            TidyQuit(ex.Message, "InstallCCDLLFile", "")
            InstallCCDLLFile = False
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Follows the same unpack-and-move sequence as InstallCCDLLFile. Here the result replaces
    ''' FrontEnd\RenveRia.accdb under the working directory, the same file that RemoveCCWindows
    ''' deletes.
    ''' </summary>
    Public Function InstallCCWindowsFile(fName) As Boolean
        Dim DownloadedFile As String
        Dim UnpackedFile As String
        Dim FrontEndFile As String
        Try
            Form1.UpdateLog("Copy CC Windows File: " & fName, False)
            'Decompress stage
            DownloadedFile = downloadLocationPath & fName
            Form1.UpdateLog("Start Decompression of CC Windows", False)
            ' Get the stream of the source file.
            Dim fi As New System.IO.FileInfo(DownloadedFile)
            ' Decompress the file.
            CloudStuff.Decompress(fi)
            ' Delete old CC Windows file
            Form1.UpdateLog("Delete CC Windows from Front End Folder", False)
            FrontEndFile = GetWorkingdDir() & "\FrontEnd\RenveRia.accdb"
            ' The old front end is deleted before the move because File.Move will not overwrite an
            ' existing target.
            If IO.File.Exists(FrontEndFile) Then System.IO.File.Delete(FrontEndFile)
            'Store where we can refer back to it later
            Form1.UpdateLog("Move CC Windows to Front End Folder", False)
            UnpackedFile = Replace(DownloadedFile, ".gz", "", , , 1)
            IO.File.Move(UnpackedFile, FrontEndFile)
            If System.IO.File.Exists(DownloadedFile) Then System.IO.File.Delete(DownloadedFile)
            InstallCCWindowsFile = True
        Catch ex As Exception
            TidyQuit(ex.Message, "InstallCCWindowsFile", "")
            InstallCCWindowsFile = False
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Creates FrontEnd\LocalSettings.txt from the blank template. Overwrite is True, so an
    ''' existing settings file is replaced instead of causing a failure.
    ''' </summary>
    Public Function CopyLocalSettings() As Boolean
        Try
            Form1.UpdateLog("Attempting to Copy Local Settings", False)
            ' Both paths sit under GetWorkingdDir()\FrontEnd. A missing template throws, which
            ' sends the message to TidyQuit and returns False.
            IO.File.Copy(GetWorkingdDir() & "\FrontEnd\BlankLocalSettings.txt", GetWorkingdDir() & "\FrontEnd\LocalSettings.txt", True)
            Form1.UpdateLog("Copy Successful", False)
            CopyLocalSettings = True
        Catch ex As Exception
            TidyQuit(ex.Message, "CopyLocalSettings", "")
            CopyLocalSettings = False
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Ensures the current user's Access settings have a trusted location entry under Location0.
    ''' Only that one entry is read. If it holds any path at all it is left as it is; otherwise the
    ''' key is created and the FrontEnd folder path is written to it.
    ''' </summary>
    Public Function RegisterCCWindows() As Boolean
        Dim regtrust As String
        Try
            'Check if CC is a trusted location in Access.  If not set it here.
            Form1.UpdateLog("Check if Care Control is Trusted Location", False)
            ' Registry.GetValue returns Nothing when the key is absent, and the given default "Not
            ' There" when the key exists without a Path value. Both cases lead to creating the
            ' entry.
            regtrust = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Office\16.0\Access\Security\Trusted Locations\Location0", "Path", "Not There")
            If regtrust Is Nothing Or regtrust = "Not There" Then
                Form1.UpdateLog("Care Control not trusted - set Reg Key", False)
                My.Computer.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\16.0\Access\Security\Trusted Locations\Location0").Close()
                ' The path comes from UpdatesLocationPath with "Update\" swapped for "FrontEnd\",
                ' ignoring case. "C:\App\Update\" becomes "C:\App\FrontEnd\".
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Office\16.0\Access\Security\Trusted Locations\Location0", "Path", Replace(UpdatesLocationPath, "Update\", "FrontEnd\", , , CompareMethod.Text))
            Else
                Form1.UpdateLog("Care Control is trusted - Reg Key Exists - " & regtrust, False)
            End If
            RegisterCCWindows = True
        Catch ex As Exception
            TidyQuit(ex.Message, "RegisterCCWindows", "")
            RegisterCCWindows = False
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Full removal runs in this order: the DLL, the front end, the LocalDB instance, then the DLL
    ''' once more. Each step runs only while the previous one returned True. The first False or an
    ''' exception stops the chain, and the closing log line records which outcome happened.
    ''' </summary>
    Private Function RemoveCC(ByRef ErrorGenerated As String) As Boolean
        Form1.UpdateLog("Attempt to Remove All of CC - Starting", False)
        Try
            RemoveCC = RemoveCCDll(ErrorGenerated)
            If RemoveCC = True Then RemoveCC = RemoveCCWindows(ErrorGenerated)
            If RemoveCC = True Then RemoveCC = RemoveCCLocalDB(ErrorGenerated)
            If RemoveCC = True Then RemoveCC = RemoveCCDll(ErrorGenerated)
        Catch ex As Exception
            RemoveCC = False
            ErrorGenerated = ex.Message
        End Try
        If RemoveCC = True Then
            Form1.UpdateLog("Success - All CC Removed - Ending", False)
        Else
            Form1.UpdateLog("Fail - All CC Removed - Ending", False)

        End If
    End Function
    ''' <summary>
    ''' Unregisters RenveRiaSystems.DLL with both the 32-bit and the 64-bit regasm, then deletes the
    ''' DLL and its .tlb and checks that both are gone. A non-zero regasm exit is only logged,
    ''' because the log text allows for the DLL being the other bitness. Start or delete exceptions
    ''' go to TidyQuit, and Exit Function then returns the default False with ErrorGenerated
    ''' untouched. ErrorGenerated is set only by the outermost Catch.
    ''' </summary>
    Private Function RemoveCCDll(ByRef ErrorGenerated As String) As Boolean
        Form1.UpdateLog("Attempt to Remove CC DLL - Starting", False)
        Try
            'Unregister DLL
            Form1.UpdateLog("Unregister 32 BIT DLL", False)
            Form1.UpdateLog("Get Regasm Path: HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Microsoft\NET Framework Setup\NDP\v4\Full", False)
            ' InstallPath of the full .NET 4 install, read from the 32-bit registry view. It ends
            ' in a backslash, for example C:\Windows\Microsoft.NET\Framework\v4.0.30319\, which is
            ' why "regasm.exe" is appended directly. A missing key gives Nothing and a missing
            ' value gives "No Path".
            Dim regcheck As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Microsoft\NET Framework Setup\NDP\v4\Full", "InstallPath", "No Path")
            Form1.UpdateLog("Key Value: " & regcheck, False)
            Try
                Dim StartInfo As New System.Diagnostics.ProcessStartInfo(regcheck & "regasm.exe", Chr(34) & GetWorkingdDir() & "\RenveRiaSystems.DLL" & Chr(34) & " /unregister")
                StartInfo.UseShellExecute = False
                StartInfo.WorkingDirectory = GetWorkingdDir()
                StartInfo.CreateNoWindow = True
                Form1.UpdateLog("Full Path of Regasm With Params: " & regcheck & "regasm.exe" & Chr(34) & GetWorkingdDir() & "\RenveRiaSystems.DLL" & Chr(34) & " /unregister", False)
                Try
                    ' The inner Try covers starting and waiting on regasm, and the outer one
                    ' covers building the start info. Both end the function through TidyQuit.
                    SpawnedProcess = System.Diagnostics.Process.Start(StartInfo)
                    SpawnedProcess.WaitForExit()
                    Dim ExitCode As Integer = SpawnedProcess.ExitCode
                    If ExitCode = 0 Then
                        Form1.UpdateLog("Exit Code:" & ExitCode, False)
                        Form1.UpdateLog("Unregistration Successful", False)
                    Else
                        Form1.UpdateLog("Exit Code:" & ExitCode, False)
                        Form1.UpdateLog("Unregistration did not work - may not be a 32bit DLL", False)
                    End If
                    SpawnedProcess = Nothing
                Catch ex As Exception
                    TidyQuit(ex.Message, "RemoveCCDll", "32 Bit Regasm Uninstall")
                    Exit Function
                End Try
            Catch ex As Exception
                TidyQuit(ex.Message, "RemoveCCDll", "32 Bit Regasm Uninstall")
                Exit Function
            End Try
            Form1.UpdateLog("Unregister 64 BIT DLL", False)
            Try
                ' The 64-bit regasm folder is derived by text replacement:
                ' ...\Framework\v4.0.30319\ becomes ...\Framework64\v4.0.30319\. Replace changes
                ' every "Framework" in the path, ignoring case.
                Dim StartInfo As New System.Diagnostics.ProcessStartInfo(Replace(regcheck, "Framework", "Framework64", , , CompareMethod.Text) & "regasm.exe", Chr(34) & GetWorkingdDir() & "\RenveRiaSystems.DLL" & Chr(34) & " /unregister")
                StartInfo.UseShellExecute = False
                StartInfo.WorkingDirectory = GetWorkingdDir()
                StartInfo.CreateNoWindow = True
                Form1.UpdateLog("Full Path of Regasm With Params: " & Replace(regcheck, "Framework", "Framework64", , , CompareMethod.Text) & "regasm.exe" & Chr(34) & GetWorkingdDir() & "\RenveRiaSystems.DLL" & Chr(34) & " /unregister", False)
                Try
                    SpawnedProcess = System.Diagnostics.Process.Start(StartInfo)
                    SpawnedProcess.WaitForExit()
                    Dim ExitCode As Integer = SpawnedProcess.ExitCode
                    If ExitCode = 0 Then
                        Form1.UpdateLog("Exit Code:" & ExitCode, False)
                        Form1.UpdateLog("Unregistration Successful", False)
                    Else
                        Form1.UpdateLog("Exit Code:" & ExitCode, False)
                        Form1.UpdateLog("Unregistration did not work - may not be a 64bit DLL", False)
                    End If
                    SpawnedProcess = Nothing
                Catch ex As Exception
                    TidyQuit(ex.Message, "RemoveCCDll", "64 Bit Regasm Uninstall")
                    Exit Function
                End Try
            Catch ex As Exception
                TidyQuit(ex.Message, "RemoveCCDll", "64 Bit Regasm Uninstall")
                Exit Function
            End Try
            ' Delete CC Files
            Form1.UpdateLog("Attempt to delete DLL", False)
            Try
                If My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\RenveRiaSystems.dll") Then
                    My.Computer.FileSystem.DeleteFile(GetWorkingdDir() & "\RenveRiaSystems.dll")
                End If
                If My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\RenveRiaSystems.tlb") Then
                    My.Computer.FileSystem.DeleteFile(GetWorkingdDir() & "\RenveRiaSystems.tlb")
                End If
            Catch ex As Exception
                TidyQuit(ex.Message, "Delete DLL Files Failed", "")
                Exit Function
            End Try
            ' Both files are checked again after the deletes, so a file that is still present ends
            ' the function with the default False.
            If My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\RenveRiaSystems.dll") = False And My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\RenveRiaSystems.tlb") = False Then
                Form1.UpdateLog("Delete DLL Successful", False)
            Else
                TidyQuit("CC Dll Files are still present after attempted removal.", "Delete DLL Files Failed", "")
                Exit Function
            End If

            RemoveCCDll = True
        Catch ex As Exception
            RemoveCCDll = False
            ErrorGenerated = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Deletes FrontEnd\RenveRia.accdb if it is present, and a missing file counts as success. A
    ''' delete exception goes to TidyQuit and Exit Function returns the default False.
    ''' </summary>
    Private Function RemoveCCWindows(ByRef ErrorGenerated As String) As Boolean
        Try
            Form1.UpdateLog("Attempt to Remove CC WIndows - Starting", False)
            If My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\FrontEnd\RenveRia.accdb") Then
                Form1.UpdateLog("Attempt to delete CC Windows", False)
                Try
                    My.Computer.FileSystem.DeleteFile(GetWorkingdDir() & "\FrontEnd\RenveRia.accdb")
                Catch ex As Exception
                    TidyQuit(ex.Message, "Delete CC Windows", "")
                    Exit Function
                End Try
                Form1.UpdateLog("Delete CC Windows Successful", False)
            End If
            RemoveCCWindows = True
        Catch ex As Exception
            RemoveCCWindows = False
            ErrorGenerated = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Runs SqlLocalDb.exe stop on the instance named by GetCCInstance and waits for it to exit.
    ''' Any exit code returns True, so a failed stop does not halt a removal. Only an exception
    ''' while starting or waiting on the tool returns False.
    ''' </summary>
    Private Function StopSQLLocalDB() As Boolean
        Try
            ' The tool path is fixed and carries its own quotes, and the instance name is quoted
            ' so it passes as a single argument.
            Dim StartInfo As New System.Diagnostics.ProcessStartInfo("""C:\Program Files\Microsoft SQL Server\110\Tools\Binn\SqlLocalDb.exe""", "stop " & Chr(34) & GetCCInstance() & Chr(34))
            StartInfo.UseShellExecute = False
            StartInfo.WorkingDirectory = GetWorkingdDir()
            StartInfo.CreateNoWindow = True
            Try
                SpawnedProcess = System.Diagnostics.Process.Start(StartInfo)
                SpawnedProcess.WaitForExit()
                Dim ExitCode As Integer = SpawnedProcess.ExitCode
                SpawnedProcess = Nothing
                If ExitCode = 0 Then
                    Form1.UpdateLog("Exit Code:" & ExitCode, False)
                    Form1.UpdateLog("Stop Successful", False)
                    StopSQLLocalDB = True
                Else
                    Form1.UpdateLog("Exit Code:" & ExitCode, False)
                    Form1.UpdateLog("Stop Failed", False)
                    StopSQLLocalDB = True
                End If
            Catch ex As Exception
                TidyQuit(ex.Message, "StopSQLLocalDB", "SQL Stop Local DB")
                StopSQLLocalDB = False
                Exit Function
            End Try
        Catch ex As Exception
            TidyQuit(ex.Message, "StopSQLLocalDB", "")
            StopSQLLocalDB = False
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Runs SqlLocalDb.exe delete on the instance, then deletes the top-level files in the working
    ''' directory's LocalDB folder. A non-zero exit is logged but still returns True, so the file
    ''' cleanup runs whenever the tool started and finished.
    ''' </summary>
    Private Function DeleteSQLLocalDB() As Boolean
        Try
            Dim StartInfo As New System.Diagnostics.ProcessStartInfo("""C:\Program Files\Microsoft SQL Server\110\Tools\Binn\SqlLocalDb.exe""", "delete " & Chr(34) & GetCCInstance() & Chr(34))
            StartInfo.UseShellExecute = False
            StartInfo.WorkingDirectory = GetWorkingdDir()
            StartInfo.CreateNoWindow = True
            Try
                SpawnedProcess = System.Diagnostics.Process.Start(StartInfo)
                SpawnedProcess.WaitForExit()
                Dim ExitCode As Integer = SpawnedProcess.ExitCode
                SpawnedProcess = Nothing
                If ExitCode = 0 Then
                    Form1.UpdateLog("Exit Code:" & ExitCode, False)
                    Form1.UpdateLog("Delete Instance Successful", False)
                    DeleteSQLLocalDB = True
                Else
                    Form1.UpdateLog("Exit Code:" & ExitCode, False)
                    Form1.UpdateLog("Delete Instance Failed", False)
                    DeleteSQLLocalDB = True
                End If
            Catch ex As Exception
                TidyQuit(ex.Message, "DeleteSQLLocalDB", "SQL Delete Local DB")
                DeleteSQLLocalDB = False
                Exit Function
            End Try
            If DeleteSQLLocalDB = True Then
                Try
                    Form1.UpdateLog("Attempt to delete files", False)
                    ' Waits 1500 ms after the tool has exited before deleting. A file that is
                    ' still locked throws, and the Catch below turns the result to False.
                    System.Threading.Thread.Sleep(1500)
                    If My.Computer.FileSystem.DirectoryExists(GetWorkingdDir() & "\LocalDB\") Then
                        Dim FolderName As String = GetWorkingdDir() & "\LocalDB\"
                        ' Only files directly in the LocalDB folder are removed and subfolders are
                        ' left. A missing folder still counts as success.
                        Dim files = System.IO.Directory.GetFiles(FolderName, "*.*", IO.SearchOption.TopDirectoryOnly)
                        For Each fileLoop In files
                            IO.File.Delete(fileLoop)
                        Next
                    End If
                    Form1.UpdateLog("Delete Files Successful", False)
                Catch ex As Exception
                    DeleteSQLLocalDB = False
                    TidyQuit(ex.Message, "DeleteSQLLocalDB", "")
                End Try
            End If
        Catch ex As Exception
            DeleteSQLLocalDB = False
            TidyQuit(ex.Message, "DeleteSQLLocalDB", "")
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Starts the instance with SqlLocalDb.exe start. Unlike stop and delete, a non-zero exit
    ''' returns False here, which ends the last pass of CompleteAnyInstallationActions.
    ''' </summary>
    Private Function StartSQLLocalDB() As Boolean
        Try
            Dim StartInfo As New System.Diagnostics.ProcessStartInfo("""C:\Program Files\Microsoft SQL Server\110\Tools\Binn\SqlLocalDb.exe""", "start " & Chr(34) & GetCCInstance() & Chr(34))
            StartInfo.UseShellExecute = False
            StartInfo.WorkingDirectory = GetWorkingdDir()
            StartInfo.CreateNoWindow = True
            Try
                SpawnedProcess = System.Diagnostics.Process.Start(StartInfo)
                SpawnedProcess.WaitForExit()
                Dim ExitCode As Integer = SpawnedProcess.ExitCode
                SpawnedProcess = Nothing
                If ExitCode = 0 Then
                    Form1.UpdateLog("Exit Code:" & ExitCode, False)
                    Form1.UpdateLog("Start Successful", False)
                    StartSQLLocalDB = True
                Else
                    Form1.UpdateLog("Exit Code:" & ExitCode, False)
                    Form1.UpdateLog("Start Failed", False)
                    StartSQLLocalDB = False
                End If
            Catch ex As Exception
                TidyQuit(ex.Message, "StartSQLLocalDB", "SQL Start Local DB")
                StartSQLLocalDB = False
                Exit Function
            End Try
        Catch ex As Exception
            TidyQuit(ex.Message, "StartSQLLocalDB", "")
            StartSQLLocalDB = False
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Creates the instance with SqlLocalDb.exe create, and a non-zero exit returns False.
    ''' </summary>
    Private Function CreateSQLLocalDB() As Boolean
        Try
            Dim StartInfo As New System.Diagnostics.ProcessStartInfo("""C:\Program Files\Microsoft SQL Server\110\Tools\Binn\SqlLocalDb.exe""", "create  " & Chr(34) & GetCCInstance() & Chr(34))
            StartInfo.UseShellExecute = False
            StartInfo.WorkingDirectory = GetWorkingdDir()
            StartInfo.CreateNoWindow = True
            Try
                SpawnedProcess = System.Diagnostics.Process.Start(StartInfo)
                SpawnedProcess.WaitForExit()
                Dim ExitCode As Integer = SpawnedProcess.ExitCode
                SpawnedProcess = Nothing
                If ExitCode = 0 Then
                    Form1.UpdateLog("Exit Code:" & ExitCode, False)
                    Form1.UpdateLog("Create Successful", False)
                    CreateSQLLocalDB = True
                Else
                    Form1.UpdateLog("Exit Code:" & ExitCode, False)
                    Form1.UpdateLog("Create Failed", False)
                    CreateSQLLocalDB = False
                End If
            Catch ex As Exception
                TidyQuit(ex.Message, "CreateSQLLocalDB", "SQL Create Local DB")
                CreateSQLLocalDB = False
                Exit Function
            End Try
        Catch ex As Exception
            TidyQuit(ex.Message, "CreateSQLLocalDB", "")
            CreateSQLLocalDB = False
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Stops and then deletes the LocalDB instance, but only if SqlLocalDb.exe exists at the fixed
    ''' tools path. Without the tool the function returns True.
    ''' </summary>
    Private Function RemoveCCLocalDB(ByRef ErrorGenerated As String) As Boolean
        Try
            Form1.UpdateLog("Attempt to Remove CC LocalDB - Starting", False)
            RemoveCCLocalDB = True
            ' The delete runs only if the stop returned True, which StopSQLLocalDB does for every
            ' exit code.
            If My.Computer.FileSystem.FileExists("C:\Program Files\Microsoft SQL Server\110\Tools\Binn\SqlLocalDb.exe") Then
                Form1.UpdateLog("Attempt to stop and delete SQL Server Instance", False)
                RemoveCCLocalDB = StopSQLLocalDB()
                If RemoveCCLocalDB = True Then RemoveCCLocalDB = DeleteSQLLocalDB()
            End If
        Catch ex As Exception
            RemoveCCLocalDB = False
            ErrorGenerated = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Registers RenveRiaSystems.DLL with regasm. It uses the 32-bit tool when ProcType contains
    ''' "32" and the 64-bit one otherwise, so any other suffix, even an empty one, means 64-bit.
    ''' Here a non-zero regasm exit returns False, unlike in RemoveCCDll.
    ''' </summary>
    Private Function RegisterCCDLL(ProcType As String) As Boolean
        Try
            Form1.UpdateLog("Attempt to Register CC DLL - Starting" & ProcType, False)
            Form1.UpdateLog("Get Regasm Path: HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Microsoft\NET Framework Setup\NDP\v4\Full", False)
            Dim regcheck As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Microsoft\NET Framework Setup\NDP\v4\Full", "InstallPath", "No Path")
            Form1.UpdateLog("Key Value: " & regcheck, False)
            If InStr(ProcType, "32", CompareMethod.Text) > 0 Then
                Form1.UpdateLog("Register 32 BIT DLL", False)
                Try
                    ' /tlb also writes RenveRiaSystems.tlb beside the DLL, the file RemoveCCDll
                    ' deletes. /CodeBase records the DLL's own path in the registry, so the DLL
                    ' has to stay in the working directory after registration.
                    Dim StartInfo As New System.Diagnostics.ProcessStartInfo(regcheck & "regasm.exe", Chr(34) & GetWorkingdDir() & "\RenveRiaSystems.DLL" & Chr(34) & " /tlb /CodeBase")
                    StartInfo.UseShellExecute = False
                    StartInfo.WorkingDirectory = GetWorkingdDir()
                    StartInfo.CreateNoWindow = True
                    Form1.UpdateLog("Full Path of Regasm With Params: " & regcheck & "regasm.exe" & Chr(34) & GetWorkingdDir() & "\RenveRiaSystems.DLL" & Chr(34) & " /tlb /CodeBase", False)
                    Try
                        SpawnedProcess = System.Diagnostics.Process.Start(StartInfo)
                        SpawnedProcess.WaitForExit()
                        Dim ExitCode As Integer = SpawnedProcess.ExitCode
                        SpawnedProcess = Nothing
                        If ExitCode = 0 Then
                            Form1.UpdateLog("Exit Code:" & ExitCode, False)
                            Form1.UpdateLog("Registration Successful", False)
                            RegisterCCDLL = True
                        Else
                            Form1.UpdateLog("Exit Code:" & ExitCode, False)
                            Form1.UpdateLog("Registration did not work", False)
                            RegisterCCDLL = False
                        End If
                    Catch ex As Exception
                        RegisterCCDLL = False
                        TidyQuit(ex.Message, "RegisterCCDLL", "32 Bit Regasm Register")
                        Exit Function
                    End Try
                Catch ex As Exception
                    TidyQuit(ex.Message, "RegisterCCDLL", "32 Bit Regasm Register")
                    RegisterCCDLL = False
                    Exit Function
                End Try
            Else
                Form1.UpdateLog("Register 64 BIT DLL", False)
                Try
                    ' Same registration with the Framework64 folder, derived from regcheck in the
                    ' same way as in RemoveCCDll.
                    Dim StartInfo As New System.Diagnostics.ProcessStartInfo(Replace(regcheck, "Framework", "Framework64", , , CompareMethod.Text) & "regasm.exe", Chr(34) & GetWorkingdDir() & "\RenveRiaSystems.DLL" & Chr(34) & " /tlb /CodeBase")
                    StartInfo.UseShellExecute = False
                    StartInfo.WorkingDirectory = GetWorkingdDir()
                    StartInfo.CreateNoWindow = True
                    Form1.UpdateLog("Full Path of Regasm With Params: " & Replace(regcheck, "Framework", "Framework64", , , CompareMethod.Text) & "regasm.exe" & Chr(34) & GetWorkingdDir() & "\RenveRiaSystems.DLL" & Chr(34) & " /tlb /CodeBase", False)
                    Try
                        SpawnedProcess = System.Diagnostics.Process.Start(StartInfo)
                        SpawnedProcess.WaitForExit()
                        Dim ExitCode As Integer = SpawnedProcess.ExitCode
                        SpawnedProcess = Nothing
                        If ExitCode = 0 Then
                            Form1.UpdateLog("Exit Code:" & ExitCode, False)
                            Form1.UpdateLog("Registration Successful", False)
                            RegisterCCDLL = True
                        Else
                            Form1.UpdateLog("Exit Code:" & ExitCode, False)
                            Form1.UpdateLog("Registration did not work", False)
                            RegisterCCDLL = False
                        End If
                    Catch ex As Exception
                        TidyQuit(ex.Message, "RegisterCCDLL", "64 Bit Regasm Register")
                        RegisterCCDLL = False
                        Exit Function
                    End Try
                Catch ex As Exception
                    TidyQuit(ex.Message, "RegisterCCDLL", "64 Bit Regasm Register")
                    RegisterCCDLL = False
                    Exit Function
                End Try
            End If
        Catch ex As Exception
            TidyQuit(ex.Message, "RegisterCCDLL", "CC DLL Registration Issue")
            RegisterCCDLL = False
        End Try
    End Function
    ''' <summary>
    ''' Runs a downloaded LocalDB MSI silently (/qn) with the licence accepted, no restart and a
    ''' verbose log at Logs\SQLInstall.Log under UpdatesLocationPath. UseShellExecute is True, so
    ''' the .MSI is started through the shell with its window hidden. Exit 0 or 3010 counts as
    ''' success. Any other code returns False without calling TidyQuit, leaving the report to
    ''' CompleteAnyInstallationActions.
    ''' </summary>
    Public Function InstallSQLServer(sqlFile As String) As Boolean
        Try
            Form1.UpdateLog("Starting Installation of SQL Local DB", False)
            Dim LogFileLocation As String
            LogFileLocation = UpdatesLocationPath & "Logs\SQLInstall.Log"
            Dim StartInfo As New System.Diagnostics.ProcessStartInfo(downloadLocationPath & sqlFile, "/qn IACCEPTSQLLOCALDBLICENSETERMS=YES /norestart /lv " & LogFileLocation)
            StartInfo.UseShellExecute = True
            StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            SpawnedProcess = System.Diagnostics.Process.Start(StartInfo)
            SpawnedProcess.WaitForExit()
            Dim ExitCode As Integer = SpawnedProcess.ExitCode
            SpawnedProcess = Nothing
            Form1.UpdateLog("Exit Code:" & ExitCode, False)
            ' 3010: installed, and a restart is needed (/norestart).
            If ExitCode <> 0 And ExitCode <> 3010 Then Return False
            InstallSQLServer = True
        Catch ex As Exception
            TidyQuit(ex.Message, "InstallSQLServer", "File: " & sqlFile & " - Check log: " & UpdatesLocationPath & "Logs\SQLInstall.Log")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the downloaded Access365Setup.exe with /configure and a config file chosen by
    ''' VersionNumber; "64" gives CCO365Access64.xml, the name the download pass saves. After a 0 or
    ''' 3010 exit the result is already True. The App Paths entry for MSACCESS.EXE is then checked
    ''' and corrected, and only a missing entry or a registry exception turns the result back to
    ''' False.
    ''' </summary>
    Public Function InstallAccessRuntime(VersionNumber As String) As Boolean
        Try
            Form1.UpdateLog("Starting Installation of Access Runtime - " & VersionNumber & "bit - this may take 5 minutes!", False)
            ' Install Access
            Dim StartInfo As New System.Diagnostics.ProcessStartInfo(downloadLocationPath & "Access365Setup.exe", " /configure " & Chr(34) & downloadLocationPath & Replace("CCO365AccessXX.xml", "XX", VersionNumber) & Chr(34))
            StartInfo.UseShellExecute = True
            StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            SpawnedProcess = System.Diagnostics.Process.Start(StartInfo)

            SpawnedProcess.WaitForExit()
            Dim ExitCode As Integer = SpawnedProcess.ExitCode
            SpawnedProcess = Nothing
            Form1.UpdateLog("Exit Code:" & ExitCode, False)
            ' 3010: installed, and a restart is needed.
            If ExitCode <> 0 And ExitCode <> 3010 Then Return False

            InstallAccessRuntime = True
            ' Set the Registry to point to the first location Access 365 looks for a runtime install location.
            Try
                Form1.UpdateLog("Check and set Access Path", False)
                Dim regcheck As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MSACCESS.EXE", "Path", "Not Installed")
                ' regcheck is Nothing when the App Paths key is absent. VB compares Nothing as an
                ' empty string and InStr returns 0 for it, so that case reaches the final Else
                ' without throwing.
                If regcheck <> "Not Installed" And regcheck IsNot Nothing And InStr(regcheck, "Office16", CompareMethod.Text) > 0 Then
                    Form1.UpdateLog("Access Office 365 Path Set", False)
                ElseIf regcheck <> "Not Installed" And regcheck IsNot Nothing Then
                    Form1.UpdateLog("This Access path key is wrong - " & regcheck, False)
                    ' Only an exact "32" selects the Program Files (x86) path. Any other
                    ' VersionNumber writes the 64-bit Program Files path.
                    If VersionNumber = "32" Then
                        Form1.UpdateLog("Set 32 Bit Path", False)
                        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MSACCESS.EXE", "Path", "C:\Program Files (x86)\Microsoft Office\Root\Office16\")
                        ' An empty value name sets the key's default value, which holds the full
                        ' MSACCESS.EXE path, while Path holds its folder.
                        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MSACCESS.EXE", "", "C:\Program Files (x86)\Microsoft Office\Root\Office16\MSACCESS.EXE")
                    Else
                        Form1.UpdateLog("Set 64 Bit Path", False)
                        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MSACCESS.EXE", "Path", "C:\Program Files\Microsoft Office\Root\Office16\")
                        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MSACCESS.EXE", "", "C:\Program Files\Microsoft Office\Root\Office16\MSACCESS.EXE")
                    End If
                Else
                    ' Reached when the App Paths key or its Path value is missing; the function
                    ' reports this and returns False after the installer has already succeeded.
                    TidyQuit("Access Path Key is missing - needs to be created.", "InstallAccessRuntime", "")
                    Return False
                End If
            Catch ex As Exception
                TidyQuit(ex.Message, "InstallAccessRuntime", "")
                Return False
            End Try
        Catch ex As Exception
            TidyQuit(ex.Message, "InstallAccessRuntime", "File: " & downloadLocationPath & "Access365Setup.exe - Check log: " & UpdatesLocationPath & "Logs")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Uses the same silent MSI pattern as InstallSQLServer for the client tools package, logging
    ''' to Logs\SQLClientInstall.Log. Exit 0 or 3010 is success.
    ''' </summary>
    Public Function InstallSQLClientTools(sqlFile As String) As Boolean
        Try
            Form1.UpdateLog("Starting Installation of SQL Client Tools", False)
            Dim LogFileLocation As String
            LogFileLocation = UpdatesLocationPath & "Logs\SQLClientInstall.Log"
            Dim StartInfo As New System.Diagnostics.ProcessStartInfo(downloadLocationPath & sqlFile, "/qn IACCEPTSQLNCLILICENSETERMS=YES /norestart /lv " & LogFileLocation)
            StartInfo.UseShellExecute = True
            StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            SpawnedProcess = System.Diagnostics.Process.Start(StartInfo)
            SpawnedProcess.WaitForExit()
            Dim ExitCode As Integer = SpawnedProcess.ExitCode
            SpawnedProcess = Nothing
            Form1.UpdateLog("Exit Code:" & ExitCode, False)
            ' 3010: installed, and a restart is needed (/norestart).
            If ExitCode <> 0 And ExitCode <> 3010 Then Return False
            InstallSQLClientTools = True
        Catch ex As Exception
            TidyQuit(ex.Message, "InstallSQLClientTools", "File: " & sqlFile & " - Check log: " & UpdatesLocationPath & "Logs\SQLClientInstall.Log")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the downloaded fix executable quietly with no restart. Exit 0 or 3010 is success, and
    ''' other codes return False without calling TidyQuit.
    ''' </summary>
    Public Function InstallDotNetFix() As Boolean
        Try
            Form1.UpdateLog("Starting Installation of Dot Net Fix", False)
            Dim StartInfo As New System.Diagnostics.ProcessStartInfo(downloadLocationPath & "NDP40-KB2544514-x86-x64.exe", "/q /norestart")
            StartInfo.UseShellExecute = True
            StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            SpawnedProcess = System.Diagnostics.Process.Start(StartInfo)
            SpawnedProcess.WaitForExit()
            Dim ExitCode As Integer = SpawnedProcess.ExitCode
            SpawnedProcess = Nothing
            Form1.UpdateLog("Exit Code:" & ExitCode, False)
            ' 3010: installed, and a restart is needed (/norestart).
            If ExitCode <> 0 And ExitCode <> 3010 Then Return False
            InstallDotNetFix = True
        Catch ex As Exception
            TidyQuit(ex.Message, "InstallDotNetFix", "File: NDP40-KB2544514-x86-x64.exe")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Connects to master on the LocalDB instance with Windows authentication. It creates a SQL
    ''' login whose password comes from the SQLAccountPassword app setting, adds that login to
    ''' sysadmin, and drops any existing database that has the same name as the login. The result is
    ''' whatever CheckLocalDBConnection returns, and any exception goes to TidyQuit and returns
    ''' False.
    ''' </summary>
    Private Function CreateSQLAccount() As Boolean
        ' The instance name is fixed in this connection string rather than taken from
        ' GetCCInstance.
        Dim conn As New OleDbConnection("Provider=SQL Server Native Client 11.0;Server=(LocalDB)\CareControl;Trusted_Connection=Yes;Database=Master;")

        Try
            Form1.UpdateLog("Starting to create SQL Login Account", False)
            conn.Open()
            ' The password is the SQLAccountPassword setting in App.config. CREATE LOGIN takes no
            ' parameter, so the parameter is quoted into the statement on the server.
            Dim cmd As OleDbCommand = New OleDbCommand("DECLARE @Password nvarchar(128) = ?; EXEC(N'CREATE LOGIN [CareControl] WITH PASSWORD=N' + QUOTENAME(@Password, '''') + N', DEFAULT_DATABASE=[Master], DEFAULT_LANGUAGE=[British], CHECK_EXPIRATION=OFF, CHECK_POLICY=OFF')", conn)
            cmd.CommandType = CommandType.Text
            ' OleDb binds parameters by position to the ? marker, so the "@Password" name given
            ' here plays no part in matching. QUOTENAME with a single quote wraps the value in
            ' quotes and doubles any quote inside it before EXEC runs the built statement.
            cmd.Parameters.AddWithValue("@Password", Configuration.ConfigurationManager.AppSettings("SQLAccountPassword"))
            cmd.ExecuteNonQuery()
            ' Runs on the same open connection after the login exists. CREATE LOGIN fails if the
            ' login is already there, so a repeated run ends in the Catch and TidyQuit before
            ' reaching this step.
            cmd = New OleDbCommand("ALTER SERVER ROLE [sysadmin] ADD MEMBER [CareControl]", conn)
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
            ' The database is dropped only if sys.databases lists it, so a fresh instance passes
            ' through without error.
            cmd = New OleDbCommand("IF EXISTS (SELECT * FROM sys.databases WHERE name = 'CareControl') DROP DATABASE CareControl", conn)
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
            conn.Close()
            ' The connection is closed before CheckLocalDBConnection runs, and that call's Boolean
            ' becomes the result.
            CreateSQLAccount = CheckLocalDBConnection()
        Catch ex As Exception
            TidyQuit(ex.Message, "CreateSQLAccount", "")
            Return False
        Finally
            ' Closing again after the Close above does not throw, and it also closes the
            ' connection when an exception skipped that line.
            conn.Close()
        End Try
    End Function
End Module
