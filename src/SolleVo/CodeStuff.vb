''' <summary>
''' Works out what a machine under c:\RenveRia still needs, queues the work as text lines in
''' InstallationActions.txt, and hands that file to MeldaRo.exe to carry out. StartProcess drives
''' the run. When no actions file exists it runs the check routines, which append lines through
''' WriteInstalltionLog and record the version, and then it checks disk space and elevation and runs
''' MeldaRo.exe. If no actions file is left at the end, it opens the Access front end.
''' CheckCoreCCApplicationsInstalled sets CCVersion, which CheckCCComponents reads to pick 32-bit or
''' 64-bit files. Any error goes through TidyQuit, which sets TidyQuitCalled, and every later step
''' in StartProcess is skipped once that flag is set.
''' </summary>
Module CodeStuff

    ''' <summary>
    ''' Holds "32" or "64" once CheckCoreCCApplicationsInstalled has run. CheckCCComponents picks
    ''' 32-bit files only for exactly "32", so any other value, including Nothing, leads to the
    ''' 64-bit files.
    ''' </summary>
    Public CCVersion As String
    ''' <summary>
    ''' CheckDoesOldCCNeedRemoving compares this to the text of InstallerVersion.txt, and
    ''' WriteVersionFile writes it there after the checks. Changing it makes the next run queue
    ''' "Remove CC Windows" and recheck every component.
    ''' </summary>
    Public Const InstallerVersion As String = "3.4"
    Public CurrentLog As String
    Public Const InternetFilesLocation As String = "https://secure.vendor-files.example/downloads/"
    ''' <summary>
    ''' Set by CreateDirectories to the working folder plus "\Downloads\", with a trailing backslash
    ''' so callers can append a file name directly.
    ''' </summary>
    Public downloadLocationPath As String
    ''' <summary>
    ''' Set by CreateDirectories to the working folder plus "\Update\". LogUpdate and
    ''' RegisterCCWindows both build paths from it, so CreateDirectories has to run before either
    ''' one, and so before any TidyQuit.
    ''' </summary>
    Public UpdatesLocationPath As String
    Public NoInstallationFile As Boolean
    Public NoArguments As Boolean
    ''' <summary>
    ''' StartProcess clears this at the start and TidyQuit sets it. Application.Exit returns to its
    ''' caller, so this flag is what stops later steps from running after an error.
    ''' </summary>
    Public TidyQuitCalled As Boolean
    ''' <summary>
    ''' Holds the installer only while LaunchMeldaRo waits for it, and Nothing otherwise.
    ''' </summary>
    Public SpawnedProcess As Process

    ''' <summary>
    ''' Scans the actions file from the top and returns True at the first line that needs admin
    ''' rights. Most actions must match exactly, but three are matched as substrings because they
    ''' carry a suffix. For example, "Install Access Runtime 64" and "Register CC DLL 32" both
    ''' return True, while "Download Access Runtime" and "Install CC Windows x.exe" do not. If the
    ''' file is missing or cannot be read, TidyQuit runs and the result stays False.
    ''' </summary>
    Public Function ElevationRequired() As Boolean

        Try
            Form1.UpdateLog("Checking if Elevation is Required", False)
            ' Starts from False so that a file with no matching line, or an empty file, reports
            ' that no elevation is needed.
            ElevationRequired = False

            Dim sReader As System.IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(GetWorkingdDir() & "\InstallationActions.txt")
            Dim fileLine As String
            Do
                ' At end of file ReadLine gives Nothing. It matches no Case, and InStr treats it
                ' as empty and returns 0, so the last pass changes nothing before the loop ends.
                fileLine = sReader.ReadLine() ' Get One Line Of File
                Select Case fileLine
                    Case "Remove All of CC"
                        ElevationRequired = True
                    Case "Remove CC DLL"
                        ElevationRequired = True
                    Case "Install SQL Server 32Bit"
                        ElevationRequired = True
                    Case "Install SQL Server 64Bit"
                        ElevationRequired = True
                    Case "Install SQL Client 32Bit"
                        ElevationRequired = True
                    Case "Install SQL Client 64Bit"
                        ElevationRequired = True
                    Case "Install DotNetFix"
                        ElevationRequired = True
                    Case "Register CC Windows"
                        ElevationRequired = True
                    Case Else
                End Select
                ' Access runtime install lines end with the bitness, such as "Install Access
                ' Runtime 32", so an exact match would miss them.
                If InStr(1, fileLine, "Install Access Runtime", CompareMethod.Binary) > 0 Then ElevationRequired = True
                ' The trailing space means only install lines followed by a file name match, for
                ' example "Install CC DLL RenveRiaSystems.dll64.gz".
                If InStr(1, fileLine, "Install CC DLL ", CompareMethod.Binary) > 0 Then ElevationRequired = True
                ' Register lines end with the CCVersion value, for example "Register CC DLL 64".
                If InStr(1, fileLine, "Register CC DLL", CompareMethod.Binary) > 0 Then ElevationRequired = True

            Loop Until fileLine Is Nothing Or ElevationRequired = True

            If ElevationRequired = True Then
                Form1.UpdateLog("Elevation is required", False)
            Else
                Form1.UpdateLog("Elevation is NOT required", False)
            End If
            sReader.Close()

        Catch ex As Exception
            TidyQuit(ex.Message, "ElevationRequired")
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the actions file has any of the five LocalDB lines, matched exactly as
    ''' CheckCCComponents and StartProcess write them. StartProcess uses this, together with the
    ''' elevation result, to decide whether a second run in user mode is needed. It stops at the
    ''' first match; read errors go to TidyQuit and return False.
    ''' </summary>
    Public Function CheckForLocalDB() As Boolean
        Try
            Form1.UpdateLog("Checking if LocalDB Needs to be Changed", False)
            CheckForLocalDB = False
            Dim sReader As System.IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(GetWorkingdDir() & "\InstallationActions.txt")
            Dim fileLine As String
            Do
                fileLine = sReader.ReadLine() ' Get One Line Of File
                Select Case fileLine
                    Case "Stop SQL LocalDB"
                        CheckForLocalDB = True
                    Case "Remove SQL LocalDB"
                        CheckForLocalDB = True
                    Case "Create SQL LocalDB"
                        CheckForLocalDB = True
                    Case "Start SQL LocalDB"
                        CheckForLocalDB = True
                    Case "Create SQL Account"
                        CheckForLocalDB = True
                    Case Else
                End Select
            Loop Until fileLine Is Nothing Or CheckForLocalDB = True

            If CheckForLocalDB = True Then
                Form1.UpdateLog("Installation contains Local DB Changes", False)
            Else
                Form1.UpdateLog("Installation does not contain Local DB Changes", False)
            End If
            sReader.Close()

        Catch ex As Exception
            TidyQuit(ex.Message, "CheckForLocalDB")
        End Try
    End Function

    ''' <summary>
    ''' Returns False when free space on C is below a hard floor or when the user declines to go on.
    ''' The floor depends on whether the actions file asks to download the Access runtime. For
    ''' example, with the runtime queued and 750 MB free, a Yes/No prompt appears and No returns
    ''' False. Without the runtime and 300 MB free, the same prompt appears with a lower bar.
    ''' </summary>
    Public Function CheckInstallerTasks() As Boolean
        Dim NeedAccess As Boolean = False
        Try
            Form1.UpdateLog("Checking Disk Space versus Installer Tasks", False)
            Dim MsgResult As DialogResult
            'first check that we have enough file space to continue
            'work out drive space left on C.
            Dim diskInfo As New IO.DriveInfo("C")
            ' AvailableFreeSpace is the space open to the current user, which disk quotas can make
            ' smaller than the drive's total free space.
            Dim bytesAvailable As Long = diskInfo.AvailableFreeSpace
            ' Bytes become megabytes as a Double, so 524,288,000 bytes gives exactly 500 and a
            ' slightly smaller value falls below the 500 threshold.
            Dim mbAvailable As Double = bytesAvailable / 1024 / 1024
            Form1.UpdateLog("Free Space on C: " & mbAvailable & "MB", False)

            ' The result is set False before the file is opened, so an error while reading goes to
            ' TidyQuit and still returns False.
            CheckInstallerTasks = False
            Dim sReader As System.IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(GetWorkingdDir() & "\InstallationActions.txt")
            Dim fileLine As String
            Do
                fileLine = sReader.ReadLine() ' Get One Line Of File
                Select Case fileLine

                    Case "Download Access Runtime"
                        NeedAccess = True
                    Case Else
                End Select
            Loop Until fileLine Is Nothing Or NeedAccess = True
            sReader.Close()
            ' Set True only after the scan finishes; the threshold branches below can then only
            ' turn it back to False.
            CheckInstallerTasks = True

            If NeedAccess = True Then
                Form1.UpdateLog("Need to install Access so diskspace required is minimum 500 mb", False)
                ' With the Access runtime queued: below 500 MB is refused outright, and 500 MB up
                ' to just under 1000 MB asks the user.
                If mbAvailable < 500 Then
                    Form1.UpdateLog("Not enough diskspace to continue.", False)
                    MessageBox.Show("The drive space on C is too low to continue.  The system needs to install Office 365 an Office 365 Runtime and we recommend 1 GB of free space.  Free up some disk space to continue.", "Disk Space Too Low to Continue", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    CheckInstallerTasks = False
                ElseIf mbAvailable < 1000 Then
                    MsgResult = MessageBox.Show("The drive space on C is low.  The system will need to install an Office 365 Runtime and we recommend 1 GB of free space.  If you select Yes the installer will try and carry on, however the installation may fail.", "Disk Space Low on C Drive", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    If MsgResult = Windows.Forms.DialogResult.No Then
                        Form1.UpdateLog("User stopped installation to free up disk space", False)
                        CheckInstallerTasks = False
                    End If
                End If
            Else
                Form1.UpdateLog("No need for Access, but will need 100mb to ensure CC can grow.", False)
                ' Without the runtime: below 100 MB is refused, and 100 MB up to just under 500 MB
                ' asks the user.
                If mbAvailable < 100 Then
                    Form1.UpdateLog("Not enough diskspace to continue.", False)
                    MessageBox.Show("The drive space on C is too low to continue.  The minimum of free space on C Drive is 100 megabytes.", "Disk Space Too Low to Continue", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    CheckInstallerTasks = False
                ElseIf mbAvailable < 500 Then
                    MsgResult = MessageBox.Show("The drive space on C is low.  To allow for CC Growth we recommend at least 500mb of free space.  If you select Yes the launcher will continue.", "Disk Space Low on C Drive", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    If MsgResult = Windows.Forms.DialogResult.No Then
                        Form1.UpdateLog("User stopped installation to free up disk space", False)
                        CheckInstallerTasks = False
                    End If
                End If
            End If

            If CheckInstallerTasks = True Then
                Form1.UpdateLog("Disk space is OK so continue.", False)
            End If
        Catch ex As Exception
            TidyQuit(ex.Message, "CheckInstallerTasks")
        End Try
    End Function
    ''' <summary>
    ''' Fills downloadLocationPath and UpdatesLocationPath and makes sure the Downloads, Update,
    ''' LocalDB and Update\Logs folders exist under the working folder. Logs sits inside Update, so
    ''' Update has to be created first.
    ''' </summary>
    Public Sub CreateDirectories()
        Try
            'directories we need
            'downloadLocationPath - this directory holds the downloaded installation exe files.
            'UpdatesLocationPath - this directory holds the update files and the logs

            downloadLocationPath = GetWorkingdDir() & "\Downloads\"
            ' FileExists is False for a folder path, so CreateDirectory is called on every run. It
            ' leaves an existing folder as it is, so repeated runs still succeed.
            If Not My.Computer.FileSystem.FileExists(downloadLocationPath) Then
                System.IO.Directory.CreateDirectory(downloadLocationPath)
            End If

            UpdatesLocationPath = GetWorkingdDir() & "\Update\"
            If Not My.Computer.FileSystem.FileExists(UpdatesLocationPath) Then
                System.IO.Directory.CreateDirectory(UpdatesLocationPath)
            End If

            If Not My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\LocalDB\") Then
                System.IO.Directory.CreateDirectory(GetWorkingdDir() & "\LocalDB\")
            End If

            ' LogUpdate appends to InstallLog.txt in this folder, and TidyQuit's message tells the
            ' user to look here.
            If Not My.Computer.FileSystem.FileExists(UpdatesLocationPath & "Logs\") Then
                System.IO.Directory.CreateDirectory(UpdatesLocationPath & "Logs\")
            End If
        Catch ex As Exception
            TidyQuit(ex.Message, "CreateDirectories")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the whole launch sequence. InterrMode True only checks the machine and writes the
    ''' actions file: it skips the disk check and MeldaRo.exe and does not open the front end. The
    ''' presence of the actions file decides the phase, so a file left from an earlier run skips the
    ''' checks and goes straight to installing.
    ''' </summary>
    Public Sub StartProcess(Optional InterrMode As Boolean = False)
        Dim RemoveOldCCVersion As Boolean
        Dim DiskspaceOK As Boolean
        Dim ElevationRequiredVar As Boolean
        Dim LocalDBChanges As Boolean

        Try

            ' Clears any error state from an earlier call, so that the checks below run.
            TidyQuitCalled = False

            If InterrMode = True Then
                Form1.UpdateLog("Interrogation Mode Switched On", False)
            End If

            ' if I dont have an Installer File, go and interrrogate things
            If WeHaveNotGotAnInstallerFile() = True Then

                'each check function below carries out all the checks for its items
                'and writes the actions that need to be done into the installation actions file.
                'if it doesnt need to install anything then it dutifully does nothing.

                '1 - check if stuff is installed, if nothing, start the process of install CC Components
                If TidyQuitCalled = False Then CheckCoreCCApplicationsInstalled()

                '2 - check if the installed version is an older version.  if so you need to remove all and go from scratch
                If TidyQuitCalled = False Then RemoveOldCCVersion = CheckDoesOldCCNeedRemoving()

                '3 - check all the component parts of the install.  If you need to install CC one of these will kick in.
                '3 - if the old version is being removed then everything is checked again.

                If TidyQuitCalled = False Then CheckCCComponents(RemoveOldCCVersion)
                ' Written even when nothing was queued, so the next run's version comparison finds
                ' the current version.
                If TidyQuitCalled = False Then WriteVersionFile()
            End If

            'At this point we have checked everything.
            'If we had an installer file either at start or at end, we should now go and see if we have enough space for everything and do the installation
            'installation only be done from what needs to be done in the installer.

            If WeHaveNotGotAnInstallerFile() = False And InterrMode = False Then

                '4 - then check installer are there instructions to install things and then we have the admin component installer if needed.
                If TidyQuitCalled = False Then

                    ' Reads the same actions file that the checks above wrote, or the one found at
                    ' start.
                    DiskspaceOK = CheckInstallerTasks()

                    If DiskspaceOK = True Then

                        ' Both scans read the file before MeldaRo.exe runs, so they see the full
                        ' list of queued actions.
                        If TidyQuitCalled = False Then LocalDBChanges = CheckForLocalDB()
                        If TidyQuitCalled = False Then ElevationRequiredVar = ElevationRequired()

                        ' Blocks until MeldaRo.exe exits, so the LocalDB step below runs only
                        ' after the first pass has finished.
                        If TidyQuitCalled = False Then LaunchMeldaRo(ElevationRequiredVar)

                        ' Needed only when the first pass ran elevated. The five LocalDB lines are
                        ' written again, appending if the file still exists or creating it if not,
                        ' so the second run, in user mode, has them to act on. A non-elevated
                        ' first pass already ran in user mode.
                        If TidyQuitCalled = False And LocalDBChanges = True And ElevationRequiredVar = True Then

                            WriteInstalltionLog("Stop SQL LocalDB")
                            WriteInstalltionLog("Remove SQL LocalDB")
                            WriteInstalltionLog("Create SQL LocalDB")
                            WriteInstalltionLog("Start SQL LocalDB")
                            WriteInstalltionLog("Create SQL Account")

                            'the local DB instance is recreated in normal user mode
                            LaunchMeldaRo(False)

                        End If

                    End If


                End If


            End If


            ' this runs the program and opens up CC once everything is done
            If TidyQuitCalled = False And WeHaveNotGotAnInstallerFile() = True And InterrMode = False Then
                ' Runs only when the actions file is absent at this point. If MeldaRo.exe left the
                ' file in place, the front end is not opened and the next launch starts in the
                ' install phase.
                LaunchCCWindows() ' everything for CC is installed not least CC Windows, so launch
            End If

            Form1.UpdateLog("**********************************", False)
            Form1.UpdateLog("CC Launcher Ending", False)
            Form1.UpdateLog("**********************************", False)

            ' Ends the message loop after the final log lines, whether or not the front end was
            ' started.
            Application.Exit()

        Catch ex As Exception
            TidyQuit(ex.Message, "StartProcess")
        End Try
    End Sub

    ''' <summary>
    ''' Starts MeldaRo.exe from the working folder with the single argument "AdminMode" or
    ''' "UserMode" and waits for it to exit. The "runas" verb asks Windows for elevation. If the
    ''' user declines that prompt, Process.Start throws, and the error goes to TidyQuit.
    ''' </summary>
    Public Sub LaunchMeldaRo(Elevate As Boolean)
        Try

            If Elevate = True Then
                Form1.UpdateLog("Running CC Installer in Admin Mode", False)
            Else
                Form1.UpdateLog("Running CC Installer in Normal User Mode", False)
            End If


            Dim ProcessMode As String
            If Elevate = True Then
                ProcessMode = "AdminMode"
            Else
                ProcessMode = "UserMode"
            End If

            Dim prc As New ProcessStartInfo(GetWorkingdDir() & "\MeldaRo.exe", ProcessMode)
            ' The shell has to start the process for the "runas" verb to take effect; with
            ' UseShellExecute False the verb is ignored.
            prc.UseShellExecute = True
            prc.WindowStyle = ProcessWindowStyle.Normal
            If Elevate = True Then
                prc.Verb = "runas"
            End If

            ' SpawnedProcess is set only while this call waits and is cleared straight after the
            ' process exits.
            SpawnedProcess = Process.Start(prc)
            SpawnedProcess.WaitForExit()
            SpawnedProcess = Nothing

        Catch ex As Exception
            TidyQuit(ex.Message, "LaunchMeldaRo")
        End Try
    End Sub
    ''' <summary>
    ''' Returns the Access folder from the App Paths registry entry, or else one of two fixed
    ''' Office16 folders, checking the x86 folder first. When nothing is found it returns Nothing or
    ''' "Not Installed", and every caller tests for both. Registry.GetValue gives Nothing when the
    ''' key is absent, and the default "Not Installed" when the key exists but has no Path value.
    ''' </summary>
    Public Function GetMSAccessPath() As String
        Try
            'The MS Access path is the key to the install.
            GetMSAccessPath = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MSACCESS.EXE", "Path", "Not Installed")
            If GetMSAccessPath Is Nothing Or GetMSAccessPath = "Not Installed" Then
                ' A path returned from here contains "x86", which CheckCoreCCApplicationsInstalled
                ' takes to mean 32-bit.
                If My.Computer.FileSystem.FileExists("C:\Program Files (x86)\Microsoft Office\root\Office16\MSACCESS.EXE") Then
                    GetMSAccessPath = "C:\Program Files (x86)\Microsoft Office\root\Office16\"
                ElseIf My.Computer.FileSystem.FileExists("C:\Program Files\Microsoft Office\root\Office16\MSACCESS.EXE") Then
                    GetMSAccessPath = "C:\Program Files\Microsoft Office\root\Office16\"
                End If
            End If
        Catch ex As Exception
            ' Any registry or file error is reported as "not installed" rather than passed to
            ' TidyQuit, so callers decide what to do.
            GetMSAccessPath = "Not Installed"
        End Try


    End Function

    ''' <summary>
    ''' Opens RenveRia.accdb in Access without waiting, and returns True once the process has
    ''' started. When no Access folder is found, or the start fails, it calls TidyQuit and returns
    ''' False.
    ''' </summary>
    Public Function LaunchCCWindows() As Boolean
        Try
            Form1.UpdateLog("Attempt to start CC Windows", False)

            Dim FileAndPath As String = GetWorkingdDir() & "\FrontEnd\RenveRia.accdb"

            Form1.UpdateLog("Check if we have a working version of MS Access", False)

            Form1.UpdateLog("Is Office 365 Installed with Access?", False)
            Form1.UpdateLog("Check Key:   HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MSACCESS.EXE", False)

            Dim TheAccessPath As String = GetMSAccessPath()
            Form1.UpdateLog("Key Value " & TheAccessPath, False)

            If TheAccessPath <> "Not Installed" And Not TheAccessPath Is Nothing Then
                Form1.UpdateLog("Office 365 with Access Installed", False)
                Form1.UpdateLog("Launch CC Windows", False)
                ' The registry value may lack a trailing backslash while the fallback folders end
                ' with one. For example, "C:\Program Files\Microsoft Office\root\Office16" becomes
                ' "...\Office16\" before "MSACCESS.EXE" is appended.
                If Right(TheAccessPath, 1) <> "\" Then
                    TheAccessPath = TheAccessPath & "\"
                End If
                ' Chr(34) wraps the database path in double quotes, so Access receives it as one
                ' argument even if it contains spaces.
                System.Diagnostics.Process.Start(TheAccessPath & "MSACCESS.EXE ", Chr(34) & FileAndPath & Chr(34))
                LaunchCCWindows = True
            Else
                LaunchCCWindows = False
                TidyQuit("Trying to launch CC Windows, but cannot find Access. ", "LaunchCCWindows")
            End If
        Catch ex As Exception
            LaunchCCWindows = False
            TidyQuit(ex.Message, "LaunchCCWindows")
        End Try

    End Function
    ''' <summary>
    ''' Points Access trusted location Location0 in the current user's registry hive at the front
    ''' end folder, so no elevation is needed. It returns True whether it wrote the key or found one
    ''' already there, and False only after an error has gone to TidyQuit.
    ''' </summary>
    Public Function RegisterCCWindows() As Boolean
        Try

            Form1.UpdateLog("Check if RenveRia is Trusted Location", False)
            Dim IsItTrusted As String
            IsItTrusted = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Office\16.0\Access\Security\Trusted Locations\Location0", "Path", "Not There")
            ' A missing Location0 key gives Nothing on Windows and the default "Not There" under
            ' Mono; either means not trusted. If the key has a Path, it is taken as trusted.
            If IsItTrusted Is Nothing Or IsItTrusted = "Not There" Then
                'now create the registry fix
                Form1.UpdateLog("RenveRia not trusted - set Reg Key", False)
                ' Creates the subkey, or opens it if it exists, and closes the handle at once, so
                ' the key is in place before SetValue writes Path.
                My.Computer.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\16.0\Access\Security\Trusted Locations\Location0").Close()
                ' The front end folder is derived from UpdatesLocationPath, for example
                ' "c:\RenveRia\Update\" becomes "c:\RenveRia\FrontEnd\". CreateDirectories must have
                ' set UpdatesLocationPath first.
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Office\16.0\Access\Security\Trusted Locations\Location0", "Path", Replace(UpdatesLocationPath, "Update\", "FrontEnd\"))
            Else
                Form1.UpdateLog("RenveRia is trusted - Reg Key Exists - " & IsItTrusted, False)
            End If
            Return True

        Catch ex As Exception
            TidyQuit(ex.Message, "RegisterCCWindows")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Queues the front end, local settings, DLL and LocalDB work, and writes the trusted-location
    ''' key directly. ForceAll is True when StartProcess passes the old-version result, and it is
    ''' also set here when RenveRia.accdb exists but is empty. Once set, it queues every component
    ''' again.
    ''' </summary>
    Public Sub CheckCCComponents(Optional ForceAll As Boolean = False)

        Dim downloadFile As String
        Dim CCregLocation As String

        Dim CabAvailable As Boolean = False

        Try

            'at this point the process might have removed the old version if different.

            'work out if we have CC Windows installed and if not add the download and install to the actions file.

            Form1.UpdateLog("Check CC Windows Exists", False)
            ' An empty front end file counts as a failed install, and it turns on ForceAll for the
            ' DLL and LocalDB checks below as well.
            If My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\FrontEnd\RenveRia.accdb") And ForceAll = False Then
                Dim Frontend As New System.IO.FileInfo(GetWorkingdDir() & "\FrontEnd\RenveRia.accdb")
                Dim fileSize As Long = Frontend.Length
                If fileSize = 0 Then
                    ForceAll = True
                End If
            End If

            ' Checked on every run, whatever ForceAll is set to.
            If Not My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\FrontEnd\LocalSettings.txt") Then
                Form1.UpdateLog("Local Settings File Missing", False)
                WriteInstalltionLog("Create Local Settings File")
            End If

            If Not My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\FrontEnd\RenveRia.accdb") Or ForceAll = True Then

                If CCVersion = "32" Then
                    Form1.UpdateLog("CC Windows Missing - Get 32bit File", False)
                    downloadFile = GetCCWindowsFile("32Bit")
                Else
                    Form1.UpdateLog("CC Windows Missing - Get 64bit File", False)
                    downloadFile = GetCCWindowsFile("64Bit")
                End If

                ' GetCCWindowsFile returns Nothing after its own TidyQuit, and Len of Nothing is
                ' 0. Leaving here means no DLL or LocalDB lines are queued on this run.
                If Len(downloadFile) = 0 Then
                    TidyQuit("No downloadfile identified.  Something could be wrong with the Site Code?", "CheckCCComponents")
                    Exit Sub
                End If

                ' The download and install lines carry the same file name, so the file that is
                ' fetched is the one that gets installed.
                WriteInstalltionLog("Download " & downloadFile)
                WriteInstalltionLog("Install CC Windows " & downloadFile)

            End If

            Form1.UpdateLog("Check CC Windows Ended", False)

            If CabAvailable = False Then
                Form1.UpdateLog("Check the Trusted Location Key is in place for CC Windows", False)
                Dim IsItTrusted As String
                IsItTrusted = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Office\16.0\Access\Security\Trusted Locations\Location0", "Path", "Not There")
                If IsItTrusted Is Nothing Or IsItTrusted = "Not There" Then
                    Form1.UpdateLog("Key is not in place so will need to Register CC Windows", False)
                    ' The key is written now during the check phase rather than queued. It is in
                    ' the current user's hive, so it needs no admin rights.
                    RegisterCCWindows()
                Else
                    Form1.UpdateLog("Key is there - CC is trusted - " & IsItTrusted, False)
                End If
            End If

            'check that CC DLL is installed?
            If Not My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\RenveRiaSystems.dll") Or Not My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\RenveRiaSystems.tlb") Or ForceAll = True Then
                ' The file name follows CCVersion: "32" gives RenveRiaSystems.dll.gz, and any
                ' other value gives RenveRiaSystems.dll64.gz.
                If CCVersion = "32" Then
                    Form1.UpdateLog("CC DLL Missing - Get 32bit File", False)
                    downloadFile = "RenveRiaSystems.dll.gz"
                Else
                    Form1.UpdateLog("CC DLL Missing - Get 64bit File", False)
                    downloadFile = "RenveRiaSystems.dll64.gz"
                End If

                ' Queued as remove, download, install, register, in that order. ElevationRequired
                ' matches all three of "Remove CC DLL", "Install CC DLL " and "Register CC DLL",
                ' so any DLL work makes the run elevated.
                WriteInstalltionLog("Remove CC DLL")
                WriteInstalltionLog("Download " & downloadFile)
                WriteInstalltionLog("Install CC DLL " & downloadFile)
                WriteInstalltionLog("Register CC DLL " & CCVersion)

            Else
                ' A missing CLSID key gives Nothing, or the default "Not There", and counts as not
                ' registered; registration is then redone without a download.
                CCregLocation = My.Computer.Registry.GetValue("HKEY_CLASSES_ROOT\RenveRiaSystems.CloudCode\CLSID", "", "Not There")
                ' The empty value name reads the key's default value.
                If CCregLocation <> "Not There" And Not CCregLocation Is Nothing And ForceAll = False Then
                    Form1.UpdateLog("CC DLL Is Registered", False)
                Else
                    Form1.UpdateLog("CC DLL Not registered", False)
                    WriteInstalltionLog("Remove CC DLL")
                    WriteInstalltionLog("Register CC DLL " & CCVersion)
                End If
            End If

            ' Any failure to reach Master or the RenveRia database queues the five steps that stop,
            ' remove, recreate and start the LocalDB instance. CheckForLocalDB matches these same
            ' lines exactly.
            If CheckLocalDBConnection() = False Or ForceAll = True Then

                WriteInstalltionLog("Stop SQL LocalDB")
                WriteInstalltionLog("Remove SQL LocalDB")
                WriteInstalltionLog("Create SQL LocalDB")
                WriteInstalltionLog("Start SQL LocalDB")
                WriteInstalltionLog("Create SQL Account")

            End If

        Catch ex As Exception
            TidyQuit(ex.Message, "CheckCCComponents")
        End Try

    End Sub

    ''' <summary>
    ''' Gets a server location from DirectorCall and asks APIPostCall for the front end file names.
    ''' The reply is split on ";", taking item 0 for 32-bit and item 1 for 64-bit. For example,
    ''' "a.exe;b.exe" gives "b.exe" for "64Bit". Every failure path calls TidyQuit and returns
    ''' Nothing, because downloadFile is never assigned.
    ''' </summary>
    Private Function GetCCWindowsFile(SystemVersion As String) As String
        Dim APIValues(3) As String
        Dim downloadFile As String

        Try
            Form1.UpdateLog("Director Call using SiteCode " & SiteCode, False)
            ' Starts as Nothing; the value sent to APIPostCall and to TidyQuit is whatever it
            ' holds after DirectorCall.
            Dim DirectorIP As String
            If DirectorCall(DirectorIP) = True Then
                Form1.UpdateLog("IP Location Set " & IPAddress, False)
            Else
                TidyQuit("The Site Code Is Not returning a Director Location.  Is there an Internet Problem?  Is the Site Code correct?", "GetCCWindowsFile", DirectorIP)
                Exit Function
            End If

            APIValues(0) = "CheckSystemVersion2"
            APIValues(1) = "CCWin"
            APIValues(2) = "1"
            APIValues(3) = "1"

            Form1.UpdateLog("Get Windows File Version - " & SystemVersion, False)
            Dim FileData As String
            If APIPostCall(FileData, DirectorIP, APIValues) = True Then
                Form1.UpdateLog("Windows File Data returned " & FileData, False)
                'so now going to pass back a selction.  the main function that calls determines if the request is for 32bit or 64bit version.
                If InStr(FileData, "Failed") > 0 Then
                    ' A reply with "Failed" anywhere in it counts as an error, even if it also
                    ' holds file names.
                    TidyQuit("Error gettings the windows file version.", "GetCCWindowsFile", DirectorIP)
                    Exit Function
                End If
                ' If the reply has no ";" and "64Bit" is requested, index 1 does not exist. The
                ' exception goes to the outer handler, which calls TidyQuit and returns Nothing.
                Dim flArray() As String = Split(FileData, ";")
                If SystemVersion = "64Bit" Then
                    downloadFile = flArray(1)
                Else
                    downloadFile = flArray(0)
                End If
            Else
                TidyQuit("Error gettings the windows file version.", "GetCCWindowsFile", DirectorIP)
            End If

        Catch ex As Exception
            TidyQuit(ex.Message, "GetCCWindowsFile")
        End Try

        Return downloadFile
    End Function

    ''' <summary>
    ''' The actions file is the switch between the two phases: absent means check the machine,
    ''' present means carry out the queued work.
    ''' </summary>
    Public Function WeHaveNotGotAnInstallerFile() As Boolean
        Return Not My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\InstallationActions.txt")
    End Function
    ''' <summary>
    ''' Deletes the actions file if it is there, so the next StartProcess treats the machine as
    ''' unchecked. Delete errors go to TidyQuit.
    ''' </summary>
    Public Sub ClearInstalltionsFiles()
        Try
            If My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\InstallationActions.txt") Then
                My.Computer.FileSystem.DeleteFile(GetWorkingdDir() & "\InstallationActions.txt")
            End If
        Catch ex As Exception
            TidyQuit(ex.Message, "ClearInstalltionsFiles")
        End Try
    End Sub
    ''' <summary>
    ''' Adds one line to the actions file, creating the file on first use. Each call opens and
    ''' closes the writer, so every line is on disk before the next check runs or MeldaRo.exe reads
    ''' the file.
    ''' </summary>
    Public Sub WriteInstalltionLog(ActionText As String)
        Try
            Dim FileExists As Boolean
            If (My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\InstallationActions.txt")) Then
                FileExists = True
            Else
                FileExists = False
            End If
            ' Append True keeps earlier lines. Append False happens only when the file is absent,
            ' where it simply creates it. Encoding.Default uses the system code page.
            Dim objWriter As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(GetWorkingdDir() & "\InstallationActions.txt", FileExists, System.Text.Encoding.Default)
            objWriter.WriteLine(ActionText)
            objWriter.Close()
        Catch ex As Exception
            TidyQuit(ex.Message, "WriteInstalltionLog")
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites InstallerVersion.txt so it holds only the current version. WriteLine adds a line
    ''' break, which the InStr comparison in CheckDoesOldCCNeedRemoving ignores.
    ''' </summary>
    Public Sub WriteVersionFile()

        Try
            Form1.UpdateLog("Create Version File " & InstallerVersion, False)
            Dim objWriter As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(GetWorkingdDir() & "\InstallerVersion.txt", False, System.Text.Encoding.Default)
            objWriter.WriteLine(InstallerVersion)
            objWriter.Close()
        Catch ex As Exception
            TidyQuit(ex.Message, "WriteVersionFile")
        End Try
    End Sub
    ''' <summary>
    ''' Queues SQL LocalDB 11.0 and the SQL client when LocalDB is missing, and decides CCVersion
    ''' from Access, then Word, then the CPU. An Access path with "Office16" sets CCVersion from its
    ''' own bitness and queues nothing more. Otherwise a config download and the Access runtime are
    ''' queued. For example, Access under "C:\Program Files (x86)\...\Office16\" gives "32", while
    ''' Word with no Access queues "Install Access Runtime" plus Word's bitness.
    ''' </summary>
    Public Sub CheckCoreCCApplicationsInstalled()

        Try

            ' Identifier text that contains "x86" selects 32-bit packages. Any other text,
            ' including the empty default when the key is absent, selects 64-bit.
            Dim CPUData As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\HARDWARE\DESCRIPTION\System\CentralProcessor\0", "Identifier", "")

            Form1.UpdateLog("Check Core Components Installed - Starting", False)
            'check that SQL 2012 Local DB is installed
            Form1.UpdateLog("Checking SQL Server Local DB Installed", False)
            Form1.UpdateLog("Check Key HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Microsoft SQL Server Local DB\Installed Versions\11.0", False)
            Dim SQLRegLocation As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Microsoft SQL Server Local DB\Installed Versions\11.0", "ParentInstance", "Not Installed")
            Form1.UpdateLog("Key Value " & SQLRegLocation, False)
            ' A missing LocalDB registry value, whether Nothing or the default, queues both server
            ' and client packages together.
            If SQLRegLocation <> "Not Installed" And Not SQLRegLocation Is Nothing Then
                Form1.UpdateLog("SQL Server Is Installed", False)
            Else
                Form1.UpdateLog("SQL Server needs to be installed - but which version?", False)
                Form1.UpdateLog("Check Key HKEY_LOCAL_MACHINE\HARDWARE\DESCRIPTION\System\CentralProcessor\0", False)
                Form1.UpdateLog("Key Value " & CPUData, False)
                If InStr(CPUData, "x86", CompareMethod.Text) > 0 Then
                    WriteInstalltionLog("Download SQL Server 32Bit")
                    WriteInstalltionLog("Install SQL Server 32Bit")
                Else
                    WriteInstalltionLog("Download SQL Server 64Bit")
                    WriteInstalltionLog("Install SQL Server 64Bit")
                End If

                'SQL is not installed so it cant be the Client connections
                Form1.UpdateLog("No SQL - assume no client connection tools", False)

                If InStr(CPUData, "x86", CompareMethod.Text) > 0 Then
                    WriteInstalltionLog("Download SQL Client 32Bit")
                    WriteInstalltionLog("Install SQL Client 32Bit")
                Else
                    WriteInstalltionLog("Download SQL Client 64Bit")
                    WriteInstalltionLog("Install SQL Client 64Bit")
                End If

            End If


            Form1.UpdateLog("DO NOT Check that 4.0.2 for Microsoft .NET Framework 4 Patch Is installed", False)
            'check that .net 4.02 is installed?
            Dim Net4Full As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full", "Release", "Not Installed")
            ' The .NET result is only logged; no action is queued in either case.
            If Net4Full <> "Not Installed" And Not Net4Full Is Nothing Then
                Form1.UpdateLog(".Net 4.0.2 Is installed", False)
            Else
                '.net 4 is not installed - nothing is done here
            End If

            Form1.UpdateLog("Check if we have a working version of MS Access", False)

            Form1.UpdateLog("Is Office 365 Installed with Access?", False)
            Form1.UpdateLog("Check Key HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MSACCESS.EXE", False)
            Dim ms365Location As String = GetMSAccessPath()
            Form1.UpdateLog("Key Value " & ms365Location, False)
            ' Access outside an Office16 folder fails this test, so it falls through to the Word
            ' or CPU branches and gets the runtime queued.
            If ms365Location <> "Not Installed" And Not ms365Location Is Nothing And InStr(ms365Location, "Office16") > 0 Then
                Form1.UpdateLog("Office 365 Access Is installed", False)
                ' now that we know it is 365 check it is 32 or 64bit version.
                Form1.UpdateLog("Checking Version", False)
                If InStr(ms365Location, "x86", CompareMethod.Text) > 0 Then
                    Form1.UpdateLog("32 Bit Version Installed", False)
                    CCVersion = "32"
                Else
                    Form1.UpdateLog("64 Bit Version Installed", False)
                    CCVersion = "64"
                End If
            Else
                Form1.UpdateLog("Access is not installed.  Check for other Office 365.", False)
                Dim win365Location As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\Winword.exe", "Path", "Not Installed")
                Form1.UpdateLog("Key Value " & win365Location, False)
                If win365Location <> "Not Installed" And Not win365Location Is Nothing Then
                    Form1.UpdateLog("Office 365 Word installed", False)
                    ' now that we know it is 365 check it is 32 or 64bit version.
                    Form1.UpdateLog("Checking Version", False)
                    If InStr(win365Location, "x86", CompareMethod.Text) > 0 Then
                        Form1.UpdateLog("32 Bit Version Installed", False)
                        WriteInstalltionLog("Download Config 32 Bit")
                        CCVersion = "32"
                    Else
                        Form1.UpdateLog("64 Bit Version Installed", False)
                        WriteInstalltionLog("Download Config 64 Bit")
                        CCVersion = "64"
                    End If
                    ' download and install the access runtime
                    WriteInstalltionLog("Download Access Runtime")
                    ' The bitness suffix makes this line match the substring test in
                    ' ElevationRequired. The "Download Access Runtime" line above raises the disk
                    ' space floor in CheckInstallerTasks.
                    WriteInstalltionLog("Install Access Runtime " & CCVersion)
                Else
                    'Office 365 is not installed so check if we have a version on the PC.
                    If ms365Location <> "Not Installed" And Not ms365Location Is Nothing Then
                        Form1.UpdateLog("Office 365 Is Not installed, but a different version of Access Is.", False)
                    Else
                        Form1.UpdateLog("Office 365 Is Not installed - no other access Is installed", False)
                    End If
                    If InStr(CPUData, "x86", CompareMethod.Text) > 0 Then
                        WriteInstalltionLog("Download Config 32 Bit")
                        CCVersion = "32"
                    Else
                        WriteInstalltionLog("Download Config 64 Bit")
                        CCVersion = "64"
                    End If
                    ' download and install the access runtime
                    WriteInstalltionLog("Download Access Runtime")
                    WriteInstalltionLog("Install Access Runtime " & CCVersion)
                End If

            End If

            Form1.UpdateLog("Check Core Components Installed - Finished", False)

        Catch ex As Exception
            TidyQuit(ex.Message, "CheckCoreCCApplicationsInstalled")
        End Try
    End Sub
    ''' <summary>
    ''' Queues "Remove CC Windows" and returns True when the recorded version text does not contain
    ''' InstallerVersion. StartProcess passes that True on as ForceAll. For example, "3.4" plus a
    ''' line break contains "3.4" and keeps the install, while "MISSING" does not and forces
    ''' removal. On error, TidyQuit runs and the result stays False.
    ''' </summary>
    Public Function CheckDoesOldCCNeedRemoving() As Boolean

        Dim Result As Boolean = False

        Try
            Dim CCVers As String = GetInstallerVersion()
            Form1.UpdateLog("Check Installer Version - Starting", False)
            Form1.UpdateLog("Check Launcher Version Number...", False)
            'check the installed verison if it exists?
            'if no version number then it installs as there isnt one,
            Form1.UpdateLog("Installer Version: " & InstallerVersion, False)
            Form1.UpdateLog("CC Version: " & CCVers, False)
            If InStr(CCVers, InstallerVersion) = 0 Then
                ' needs the upgrade.  if there is not a version number present or its too old we remove the old version
                Form1.UpdateLog("Versions are different. Uninstall Old Version", False)
                WriteInstalltionLog("Remove CC Windows")
                Result = True
            Else
                Form1.UpdateLog("Versions are the same. No Removval Required.", False)
            End If
            Form1.UpdateLog("Check Installer Version - Finished", False)
        Catch ex As Exception
            TidyQuit(ex.Message, "CheckDoesOldCCNeedRemoving")
        End Try
        Return Result

    End Function

    ''' <summary>
    ''' Returns True when Master is reachable and the RenveRia database is either absent or also
    ''' accepts a connection. Any exception, including a missing provider or a failed login, returns
    ''' False.
    ''' </summary>
    Public Function CheckLocalDBConnection() As Boolean

        Try
            Form1.UpdateLog("Checking Local DB Connection...", False)

            'first check we can connect to the Master DB on the Local SQL Server.
            Dim cnString As String = "Provider=SQLNCLI11;Server=(LocalDB)\" & GetCCInstance() & ";Database=Master;User Id=RenveRia;Password=<password>"
            ' Uses the SQLNCLI11 OLE DB provider against the LocalDB instance named by
            ' GetCCInstance. If that provider is not installed, Open throws and the check returns
            ' False.
            Dim LocalDBOLECnn As New System.Data.OleDb.OleDbConnection(cnString)
            LocalDBOLECnn.Open()

            Form1.UpdateLog("Connection is There", False)
            Form1.UpdateLog("Check RenveRia Database Exists", False)

            ' Any row means the RenveRia database exists and must also accept a login; no row
            ' still counts as a good connection.
            Dim CommandString As String = "select * from sys.databases where name = 'RenveRia'"
            Dim myCmd = New Data.OleDb.OleDbCommand(CommandString, LocalDBOLECnn)
            Dim Reader As Data.OleDb.OleDbDataReader
            Reader = myCmd.ExecuteReader
            If Not Reader.Read Then
                Form1.UpdateLog("RenveRia DB does not exists - CC Windows will create", False)
            Else
                ' The reader and the first connection are released before the same variable is
                ' reused for the RenveRia database.
                Reader.Close()
                LocalDBOLECnn.Close()
                LocalDBOLECnn.Dispose()
                Form1.UpdateLog("Final check - can we connect to RenveRia DB", False)
                cnString = "Provider=SQLNCLI11;Server=(LocalDB)\" & GetCCInstance() & ";Database=RenveRia;User Id=RenveRia;Password=<password>"
                LocalDBOLECnn = New System.Data.OleDb.OleDbConnection(cnString)
                LocalDBOLECnn.Open()
            End If
            ' Closes whichever connection is open at this point: the Master one when the database
            ' is absent, or the RenveRia one otherwise.
            LocalDBOLECnn.Close()
            LocalDBOLECnn.Dispose()
            Form1.UpdateLog("All Connections Good", False)
            Return True

        Catch
            Form1.UpdateLog("Connection could not be made to Master or RenveRia", False)
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Returns the whole file text, line break included. Any read error gives "MISSING", which
    ''' never contains InstallerVersion, so a missing or unreadable file always triggers removal.
    ''' </summary>
    Public Function GetInstallerVersion() As String


        Try
            GetInstallerVersion = My.Computer.FileSystem.ReadAllText(GetWorkingdDir() & "\InstallerVersion.txt")
        Catch
            GetInstallerVersion = "MISSING"
        End Try
    End Function
    ''' <summary>
    ''' The root of every path in this module. It has no trailing backslash, so callers start what
    ''' they append with "\".
    ''' </summary>
    Public Function GetWorkingdDir() As String
        Return "c:\RenveRia"
    End Function
    Public Function GetCCInstance() As String
        ' The SQL LocalDB instance that the installer creates and CheckLocalDBConnection opens.
        Return "RenveRia"
    End Function

    ''' <summary>
    ''' Adds a timestamped line to InstallLog.txt, with Now formatted by the current culture. There
    ''' is no handler here, so a write failure passes to the caller, including TidyQuit.
    ''' </summary>
    Public Sub LogUpdate(ByVal UpdateText As String)
        Dim objWriter As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(UpdatesLocationPath & "Logs\InstallLog.txt", True)
        objWriter.WriteLine(Now.ToString & " - " & UpdateText)
        objWriter.Close()
    End Sub

    ''' <summary>
    ''' Writes a five-line error block to the install log, shows one message box per run, sets
    ''' TidyQuitCalled and asks the application to exit. Application.Exit returns to its caller, so
    ''' callers either leave at once or rely on TidyQuitCalled being checked before the next step.
    ''' </summary>
    Public Sub TidyQuit(ByVal ErrorMessage As String, SubName As String, Optional ParamString As String = "")

        'write to log and close down as gracefully as possible
        LogUpdate("**** ERROR START *****")
        LogUpdate("Error in Sub: " & SubName)
        LogUpdate("Error Details: " & ErrorMessage)
        LogUpdate("Params " & ParamString)
        LogUpdate("**** ERROR END *****")

        ' Only a run's first error is shown: Application.Exit has run after it, and under Mono a
        ' message box or DoEvents after that takes the one quit message that can end the program.
        If TidyQuitCalled = False Then MessageBox.Show("Unfortunately something has gone wrong.  Please check the InstallLog.txt in the " & GetWorkingdDir() & "\Update\Logs\ directory.", "CC Launcher Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        ' Set only after the message box check, so the first error in a run still shows its
        ' message and later errors only add to the log.
        TidyQuitCalled = True

        Application.Exit()

    End Sub

    ''' <summary>
    ''' Returns True when the Access lock file RenveRia.laccdb is absent, looking again after two
    ''' seconds if it is present. If the file remains, the user can choose to delete it. The result
    ''' is True only if the file is gone after that delete.
    ''' </summary>
    Public Function CCIsNotRunning() As Boolean

        Try

            CCIsNotRunning = Not My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\FrontEnd\RenveRia.laccdb")

            If CCIsNotRunning = False Then
                'laccdb is present so CC may be running.
                'check again after two seconds, as CC may not have closed properly.

                System.Threading.Thread.Sleep(2000)
                ' The second look covers a front end that was still closing during the first
                ' check.
                CCIsNotRunning = Not My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\FrontEnd\RenveRia.laccdb")

                Form1.UpdateLog("CC could be running", False)

                If CCIsNotRunning = False Then
                    'laccdb is still there so CC may be running - ask the user whether to force start.

                    Dim MsgResult As DialogResult
                    MsgResult = MessageBox.Show("It looks like RenveRia is currently running. It could be being used by another user.  If you are sure this is not the case, this program can try and force RenveRia to be closed and then restarted.  Do you want to try and force start RenveRia to be restarted?", "Force Start RenveRia?", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    If MsgResult = Windows.Forms.DialogResult.Yes Then
                        Try
                            'first delete the trap laccdb
                            Form1.UpdateLog("User wants to force start", False)
                            If My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\FrontEnd\RenveRia.laccdb") Then
                                ' Deleting fails while Access holds the lock file open. The inner
                                ' handler shows its own message without calling TidyQuit, and the
                                ' function returns False.
                                My.Computer.FileSystem.DeleteFile(GetWorkingdDir() & "\FrontEnd\RenveRia.laccdb")
                            End If
                            Form1.UpdateLog("Delete of laccdb file successful", False)
                            ' Checked again rather than assumed, so the result reflects whether
                            ' the lock file is really gone.
                            CCIsNotRunning = Not My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\FrontEnd\RenveRia.laccdb")

                        Catch ex As Exception
                            MessageBox.Show("Unable to force start CC.  Check if CC is running or another user has it open on this computer.", "Cannot Force Start RenveRia", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        End Try
                    End If
                End If
            End If

        Catch ex As Exception
            TidyQuit(ex.Message, "CCIsNotRunning")
        End Try

    End Function


End Module
