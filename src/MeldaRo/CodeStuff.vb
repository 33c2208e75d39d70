' Decides which components the installation under c:\RenveRia needs and records each required step
' as one line in InstallationActions.txt. StartProcess drives the run. It deletes any old actions
' file, probes the registry to pick a 32 or 64 bit build into CCVersion, and compares
' InstallerVersion.txt with the InstallerVersion constant to decide whether everything must be
' reinstalled. It then queues front end, DLL and LocalDB steps, writes the new version file, and
' hands over to Installation.CompleteAnyInstallationActions if any line was queued. Every error
' goes through TidyQuit, which logs, sets TidyQuitCalled and calls Application.Exit; because that
' call does not stop the running code, callers check the flag before each later step.
Imports System.Data.SqlClient
Imports System.IO
Module CodeStuff

    Public CurrentLog As String
    ''' <summary>
    ''' Compared with the trimmed text of InstallerVersion.txt, so raising this value makes the next
    ''' run queue "Remove All of CC" and force every component to be fetched again.
    ''' </summary>
    Public Const InstallerVersion = "3.3"
    Public Const InternetFilesLocation = "https://files.example/downloads/" 'Dont change this one.
    ''' <summary>
    ''' Only "32" selects 32-bit files in CheckCCComponents; any other value, including Nothing
    ''' before CheckCoreCCApplicationsInstalled has run, selects the 64-bit ones.
    ''' </summary>
    Public CCVersion As String ' 32 OR 64
    Public downloadLocationPath As String
    ''' <summary>
    ''' LogUpdate builds its file path from this. Until CreateDirectories has set it, the path is
    ''' just the relative "Logs\InstallLog.txt".
    ''' </summary>
    Public UpdatesLocationPath As String
    Public NoInstallationFile As Boolean
    Public NoArguments As Boolean
    ''' <summary>
    ''' Set by TidyQuit and checked by StartProcess before each step, so nothing further is queued
    ''' once an error has been reported.
    ''' </summary>
    Public TidyQuitCalled As Boolean
    Public SpawnedProcess As Process

    ''' <summary>
    ''' Builds Downloads, Update and Update\Logs under the working folder and stores the first two
    ''' paths in the module fields. Directory.CreateDirectory also creates missing parents and does
    ''' nothing for a folder that already exists, so c:\RenveRia itself is made when absent.
    ''' </summary>
    Public Sub CreateDirectories()

        Try
            downloadLocationPath = GetWorkingdDir() & "\Downloads\"
            If My.Computer.FileSystem.FileExists(downloadLocationPath) = False Then
                Directory.CreateDirectory(downloadLocationPath)
            End If
            UpdatesLocationPath = GetWorkingdDir() & "\Update\"
            If My.Computer.FileSystem.FileExists(UpdatesLocationPath) = False Then
                Directory.CreateDirectory(UpdatesLocationPath)
            End If
            If My.Computer.FileSystem.FileExists(UpdatesLocationPath & "Logs\") = False Then
                Directory.CreateDirectory(UpdatesLocationPath & "Logs\")
            End If
        Catch ex As Exception
            Call TidyQuit(ex.Message, "CreateDirectories")
        End Try
    End Sub
    Public Sub StartProcess()
        'When we get here we assume the following:
        ' a) There is an internet connection.
        ' b) There is a working SiteCode
        ' c) The Installer is running as an aministrator
        ' d) The installer is running from a CC Folder
        Try
            Dim ForceAll As Boolean
            ' Cleared at the start so an error from an earlier run does not block every step of
            ' this one.
            TidyQuitCalled = False

            If CodeStuff.TidyQuitCalled = False Then
                ' Removing the old actions file first makes the next WeHaveNotGotAnInstallerFile
                ' return True, so the checks always run and the queue starts empty.
                Call ClearInstalltionsFiles()
            End If

            If WeHaveNotGotAnInstallerFile() = True Then

                If CodeStuff.TidyQuitCalled = False Then
                    Call WriteInstalltionLog("Set SiteCode " & CloudStuff.SiteCode)
                End If

                If CodeStuff.TidyQuitCalled = False Then
                    ' Must come before CheckCCComponents because it sets CCVersion, which decides
                    ' whether 32 or 64 bit files are queued.
                    Call CheckCoreCCApplicationsInstalled()
                End If

                If CodeStuff.TidyQuitCalled = False Then
                    ' True when the stored version differs or is missing; it makes
                    ' CheckCCComponents queue every component even if the files are present.
                    ForceAll = CheckDoesOldCCNeedRemoving()
                End If

                If CodeStuff.TidyQuitCalled = False Then
                    CheckCCComponents(ForceAll)
                End If

                If CodeStuff.TidyQuitCalled = False Then
                    ' Written after CheckDoesOldCCNeedRemoving has read the old value, so this run
                    ' compares against the previous version and the next run sees a match.
                    Call WriteVersionFile()
                End If

            End If

            'OK Now do Any install actions IE Remove CC
            If WeHaveNotGotAnInstallerFile() = False Then
                ' On this second check the file exists only if some step appended a line. When
                ' nothing was queued, no installation actions run.
                If CodeStuff.TidyQuitCalled = False Then
                    Call Installation.CompleteAnyInstallationActions()
                End If

            End If

            Form1.UpdateLog("**********************************", False)
            Form1.UpdateLog("CC Installer Ending", False)
            Form1.UpdateLog("**********************************", False)
            ' Reached on success and also after a TidyQuit, since that method only requests exit
            ' and does not throw.
            Call Application.Exit()

        Catch ex As Exception
            Call TidyQuit(ex.Message, "StartProcess")
        End Try
    End Sub
    ''' <summary>
    ''' Finds the Access install folder from the App Paths registry entry and opens the front end
    ''' database with it. Returns True once the process is started, or False after TidyQuit when the
    ''' entry is absent or the start fails.
    ''' </summary>
    Public Function LaunchCCWindows() As Boolean
        Try
            Form1.UpdateLog("Attempt to start CC Windows", False)

            Dim CCLocation As String
            CCLocation = Application.StartupPath & "\FrontEnd\RenveRia.accdb"

            Form1.UpdateLog("Check if we have a working version of MS Access", False)

            Form1.UpdateLog("Is Office 365 Installed with Access?", False)

            Form1.UpdateLog("Check Key: HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MSACCESS.EXE", False)
            ' GetValue returns the third argument when the value is missing and Nothing when the
            ' key is missing. Both cases are treated as not installed.
            Dim Value As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MSACCESS.EXE", "Path", "Not Installed")
            Form1.UpdateLog("Key Value: " & Value, False)
            If Value <> "Not Installed" And Value IsNot Nothing Then
                Form1.UpdateLog("Office 365 with Access Installed", False)

                'We have Access
                Form1.UpdateLog("Launch CC Windows", False)
                ' Makes the folder end in a backslash before the executable name is appended, e.g.
                ' "C:\Apps\Office16" becomes "C:\Apps\Office16\".
                If Right(Value, 1) <> "\" Then
                    Value = Value & "\"
                End If
                ' The database path is wrapped in double quotes so a startup path containing
                ' spaces reaches Access as one argument.
                Call Process.Start(Value & "MSACCESS.EXE ", """" & CCLocation & """")
                Return True
            Else
                Call TidyQuit("Trying to launch CC Windows, but cannot find Access. ", "LaunchCCWindows")
                Return False
            End If

        Catch ex As Exception
            Call TidyQuit(ex.Message, "LaunchCCWindows")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Queues work in three independent groups: the front end file, the DLL and its type library,
    ''' and the LocalDB instance. ForceAll makes the first two groups queue regardless of what is on
    ''' disk.
    ''' </summary>
    Public Sub CheckCCComponents(Optional ForceAll As Boolean = False)
        Try
            Dim GetFile As String
            Form1.UpdateLog("Check CC Windows Exists", False)

            If My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\FrontEnd\RenveRia.accdb") = False Or ForceAll = True Then
                If CCVersion = "32" Then
                    'Write32 Installation Actions
                    Form1.UpdateLog("CC Windows Missing - Get 32bit File", False)
                    GetFile = GetCCWindowsFile("32Bit")
                Else
                    'Write64bit Installation Actions
                    Form1.UpdateLog("CC Windows Missing - Get 64bit File", False)
                    GetFile = GetCCWindowsFile("64Bit")
                End If
                ' GetCCWindowsFile returns Nothing on any failure, and Len(Nothing) is 0, so a
                ' failed lookup ends here.
                If Len(GetFile) = 0 Then
                    Call TidyQuit("No downloadfile identified.  Something could be wrong with the Site Code?", "CheckCCComponents")
                    Exit Sub
                End If
                ' Download, install and register are appended in this order and stay in this order
                ' in the actions file.
                Call WriteInstalltionLog("Download " & GetFile)
                Call WriteInstalltionLog("Install CC Windows " & GetFile)
                Call WriteInstalltionLog("Register CC Windows")
            End If

            Form1.UpdateLog("Check CC Windows Ended", False)

            ' Missing either the DLL or the .tlb is enough to queue the full remove, download,
            ' install and register sequence.
            If My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\RenveRiaSystems.dll") = False Or My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\RenveRiaSystems.tlb") = False Or ForceAll = True Then
                If CCVersion = "32" Then
                    'Write32 Installation Actions
                    Form1.UpdateLog("CC DLL Missing - Get 32bit File", False)
                    GetFile = "RenveRiaSystems.dll.gz"
                Else
                    'Write64bit Installation Actions
                    Form1.UpdateLog("CC DLL Missing - Get 64bit File", False)
                    GetFile = "RenveRiaSystems.dll64.gz"
                End If

                ' Removal is queued ahead of the download so an old copy is handled before the new
                ' one is installed.
                Call WriteInstalltionLog("Remove CC DLL")

                Call WriteInstalltionLog("Download " & GetFile)
                Call WriteInstalltionLog("Install CC DLL " & GetFile)
                Call WriteInstalltionLog("Register CC DLL " & CCVersion)
            Else
                ' Both files exist, so only the COM registration is checked. A missing CLSID
                ' entry, or ForceAll, queues remove and register without a new download.
                Dim Value As String = My.Computer.Registry.GetValue("HKEY_CLASSES_ROOT\RenveRiaSystems.CloudCode\CLSID", "", "Not There")
                If Value <> "Not There" And Value IsNot Nothing And ForceAll = False Then
                    Form1.UpdateLog("CC DLL is Registered", False)
                Else
                    Form1.UpdateLog("CC DLL not registered", False)
                    Call WriteInstalltionLog("Remove CC DLL")
                    Call WriteInstalltionLog("Register CC DLL " & CCVersion)
                End If
            End If
            ' Any failure to open the test connection queues the full stop, remove, create, start
            ' and account sequence, rebuilding the instance from scratch.
            If CheckLocalDBConnection() = False Then
                Call WriteInstalltionLog("Stop SQL LocalDB")
                Call WriteInstalltionLog("Remove SQL LocalDB")
                Call WriteInstalltionLog("Create SQL LocalDB")
                Call WriteInstalltionLog("Start SQL LocalDB")
                Call WriteInstalltionLog("Create SQL Account")
            End If
        Catch ex As Exception
            Call TidyQuit(ex.Message, "CheckCCComponents")
        End Try
    End Sub
    ''' <summary>
    ''' Asks the remote service, found through CloudStuff.DirectorCall, for the current front end
    ''' file names and returns the one for the requested bitness. On any failure it calls TidyQuit
    ''' and returns Nothing.
    ''' </summary>
    Private Function GetCCWindowsFile(SystemVersion As String) As String
        Try
            Dim DirectorIP As String
            Dim APIValues(3) As String
            Dim Response As String
            Dim values() As String

            Form1.UpdateLog("Director Call using SiteCode: " & CloudStuff.SiteCode, False)
            If CloudStuff.DirectorCall(DirectorIP) Then
                Form1.UpdateLog("IP Location Set: " & CloudStuff.IPAddress, False)
            Else
                Call TidyQuit("The Site Code is not returning a Director Location.  Is there an Internet Problem?  Is the Site Code correct?", "GetCCWindowsFile", DirectorIP)
                Exit Function
            End If
            'We Have a Director  - Disable if you want to go offline.
            APIValues(0) = "CheckSystemVersion2"
            APIValues(1) = "CCWin"
            APIValues(2) = "1"
            APIValues(3) = "1"

            Form1.UpdateLog("Get Windows File Version - " & SystemVersion, False)
            ' A reply containing "Failed" anywhere is treated as an error; any other reply is read
            ' as semicolon-separated file names.
            If CloudStuff.APIPostCall(Response, DirectorIP, APIValues) Then
                Form1.UpdateLog("Windows File Data returned " & Response, False)
                If InStr(Response, "Failed") > 0 Then
                    Call TidyQuit("Error gettings the windows file version.", "GetCCWindowsFile", DirectorIP)
                    Exit Function
                Else
                    ' For example, "a32.gz;a64.gz" gives "a64.gz" for "64Bit" and "a32.gz"
                    ' otherwise. A reply without a semicolon makes values(1) fail, and the catch
                    ' below reports it.
                    values = Split(Response, ";")
                    ' values(0) = 32 BIT VALUE
                    If SystemVersion = "64Bit" Then
                        Return values(1)
                    Else
                        Return values(0)
                    End If
                End If
            Else
                'We should not get here, but if we do - lets abort.
                Call TidyQuit("Error gettings the windows file version.", "GetCCWindowsFile", DirectorIP)
                Exit Function
            End If
        Catch ex As Exception
            ' Leaves the function without a Return, so the caller receives Nothing.
            Call TidyQuit(ex.Message, "GetCCWindowsFile")
        End Try
    End Function
    ''' <summary>
    ''' True when at least one file sits directly in Downloads. Files inside subfolders are not
    ''' counted.
    ''' </summary>
    Public Function HadDownloadedFiles() As Boolean
        Dim DownloadFolder As DirectoryInfo = New DirectoryInfo(GetWorkingdDir() & "\Downloads\")
        HadDownloadedFiles = False
        If DownloadFolder.EnumerateFiles.Any Then
            HadDownloadedFiles = True
        End If
    End Function
    ''' <summary>
    ''' Deletes only top-level files in Downloads; any subfolders and their contents are kept.
    ''' </summary>
    Public Sub ClearDownloads()
        Try
            Dim SearchLocation = GetWorkingdDir() & "\Downloads\"
            For Each filefound In Directory.GetFiles(SearchLocation, "*.*", SearchOption.TopDirectoryOnly)
                File.Delete(filefound)
            Next
        Catch ex As Exception
            Call TidyQuit(ex.Message, "ClearDownloads")
        End Try
    End Sub
    ''' <summary>
    ''' StartProcess calls this twice: before queueing, to decide whether to run the checks, and
    ''' afterwards, to decide whether anything needs installing.
    ''' </summary>
    Public Function WeHaveNotGotAnInstallerFile() As Boolean
        '#################################################################
        'Will check to see if we have an installer file.
        'So that we stop the installer going mad when we are installing!

        Return Not My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\InstallationActions.txt")

    End Function
    Public Sub ClearInstalltionsFiles()

        Try
            If My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\InstallationActions.txt") Then
                My.Computer.FileSystem.DeleteFile(GetWorkingdDir() & "\InstallationActions.txt")
            End If

        Catch ex As Exception
            Call TidyQuit(ex.Message, "ClearInstalltionsFiles")
        End Try

    End Sub
    ''' <summary>
    ''' Each call opens the actions file in append mode, creating it if absent, writes one line and
    ''' closes it. Lines keep call order, and earlier lines are already on disk if a later step
    ''' fails.
    ''' </summary>
    Public Sub WriteInstalltionLog(ActionText As String)
        Try

            Dim MyFile As System.IO.StreamWriter
            MyFile = My.Computer.FileSystem.OpenTextFileWriter(GetWorkingdDir() & "\InstallationActions.txt", True)
            MyFile.WriteLine(ActionText)
            MyFile.Close()

        Catch ex As Exception
            Call TidyQuit(ex.Message, "WriteInstalltionLog")
        End Try
    End Sub
    ''' <summary>
    ''' Opens without append, so the file holds only the current version plus the newline that
    ''' GetInstallerVersion trims off.
    ''' </summary>
    Public Sub WriteVersionFile()
        Try

            Form1.UpdateLog("Create Version File: " & CodeStuff.InstallerVersion, False)
            Dim MyFile As System.IO.StreamWriter
            ' Create an instance of StreamWriter to write text to a file.
            MyFile = My.Computer.FileSystem.OpenTextFileWriter(GetWorkingdDir() & "\InstallerVersion.txt", False)
            ' Add text to the file.
            MyFile.WriteLine(InstallerVersion)
            MyFile.Close()

        Catch ex As Exception
            Call TidyQuit(ex.Message, "WriteVersionFile")
        End Try
    End Sub
    ''' <summary>
    ''' Queues LocalDB and client installs when the LocalDB 11.0 entry is missing. It sets CCVersion
    ''' from the Access path, then the Word icon path, then the processor. It queues the Access
    ''' Runtime whenever no Office16 Access path is found.
    ''' </summary>
    Public Sub CheckCoreCCApplicationsInstalled()
        Try
            ' Read once and used in three places. An Identifier containing "x86" in any letter
            ' case selects the 32-bit downloads.
            Dim CPUData As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\HARDWARE\DESCRIPTION\System\CentralProcessor\0", "Identifier", "")
            Form1.UpdateLog("Check Core Components Installed - Starting", False)

            Form1.UpdateLog("Checking SQL Server Local DB Installed", False)

            Form1.UpdateLog("Check Key: HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Microsoft SQL Server Local DB\Installed Versions\11.0", False)
            ' Looks only for the 11.0 LocalDB entry, so a machine with only another LocalDB
            ' version still gets the install queued.
            Dim Value As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Microsoft SQL Server Local DB\Installed Versions\11.0", "ParentInstance", "Not Installed")
            Form1.UpdateLog("Key Value: " & Value, False)
            If Value <> "Not Installed" And Value IsNot Nothing Then

                'MS SQL Server is allready installed.
                Form1.UpdateLog("SQL Server is Installed", False)
            Else
                Form1.UpdateLog("SQL Server needs to be installed - but which version?", False)

                Form1.UpdateLog("Check Key: HKEY_LOCAL_MACHINE\HARDWARE\DESCRIPTION\System\CentralProcessor\0", False)
                Form1.UpdateLog("Key Value: " & CPUData, False)

                ' The server and client tests are identical, so both always get the same bitness.
                If InStr(CPUData, "x86", vbTextCompare) > 0 Then
                    Call WriteInstalltionLog("Download SQL Server 32Bit")
                    Call WriteInstalltionLog("Install SQL Server 32Bit")
                Else
                    Call WriteInstalltionLog("Download SQL Server 64Bit")
                    Call WriteInstalltionLog("Install SQL Server 64Bit")
                End If

                Form1.UpdateLog("No SQL - assume no client connection tools", False)

                If InStr(CPUData, "x86", vbTextCompare) > 0 Then
                    Call WriteInstalltionLog("Download SQL Client 32Bit")
                    Call WriteInstalltionLog("Install SQL Client 32Bit")
                Else
                    Call WriteInstalltionLog("Download SQL Client 64Bit")
                    Call WriteInstalltionLog("Install SQL Client 64Bit")
                End If
            End If


            'THEN THERE IS NET FRAMEWORK 4 patch - 4.0.2
            Form1.UpdateLog("Check that 4.0.2 for Microsoft .NET Framework 4 Patch is installed", False)
            Value = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full", "Release", "Not Installed")

            If Value <> "Not Installed" And Value IsNot Nothing Then
                'We have this.
                Form1.UpdateLog(".Net 4.0.2 is installed", False)

            Else

            End If

            Form1.UpdateLog("Check if we have a working version of MS Access", False)

            'Office 365 is the only one that uses the OFFICE version for the key.
            Form1.UpdateLog("Is Office 365 Installed with Access?", False)

            Form1.UpdateLog("Check Key: HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MSACCESS.EXE", False)
            Value = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MSACCESS.EXE", "Path", "Not Installed")
            Form1.UpdateLog("Key Value: " & Value, False)
            ' Only an Access path containing "Office16" counts here. InStr on Nothing returns 0,
            ' so a missing key falls to the Else branch.
            If Value <> "Not Installed" And Value IsNot Nothing And InStr(Value, "Office16") > 0 Then

                'We have Access - Lets run the version check
                Form1.UpdateLog("Office 365 Access is installed", False)
                Form1.UpdateLog("Checking Version", False)
                ' For example, a path under "Program Files (x86)" gives "32"; any path without
                ' "x86" gives "64".
                If InStr(Value, "x86", vbTextCompare) > 0 Then
                    'MUST BE A 32 bit version - 
                    Form1.UpdateLog("32 Bit Version Installed", False)
                    CCVersion = "32"
                Else
                    Form1.UpdateLog("64 Bit Version Installed", False)
                    CCVersion = "64"
                End If
            Else
                ' An Access path without "Office16" is only logged. It still falls through to the
                ' Word check and the Access Runtime download below.
                If Value <> "Not Installed" And Value IsNot Nothing Then
                    Form1.UpdateLog("Office 365 is not installed, but a different version of Access is.", False)
                Else
                    'If we get here We do not have Office 365 installed and no other version of access.
                    Form1.UpdateLog("Office 365 is not installed - no other access is installed", False)
                End If

                'Lets see if Word is there.
                Form1.UpdateLog("Check Key: HKEY_CLASSES_ROOT\ms-word\DefaultIcon", False)
                Value = My.Computer.Registry.GetValue("HKEY_CLASSES_ROOT\ms-word\DefaultIcon", "", "Not Installed")
                Form1.UpdateLog("Key Value: " & Value, False)
                If Value <> "Not Installed" And Value IsNot Nothing Then
                    'WE HAVE MS  WORD INSTALLED
                    Form1.UpdateLog("Word appears to be installed", False)
                    Form1.UpdateLog("Checking Version", False)

                    'Note - if the access is not installed - we wont.  Access in only installed into word if it is selected when word is installed.

                    If InStr(Value, "x86", vbTextCompare) > 0 Then
                        'MUST BE A 32 bit version - 
                        Form1.UpdateLog("32 Bit Version Installed", False)
                        CCVersion = "32"
                    Else
                        Form1.UpdateLog("64 Bit Version Installed", False)
                        CCVersion = "64"
                    End If
                Else
                    Form1.UpdateLog("Word is NOT installed - so go with Processor Version", False)
                    'So need 32 or 64 bit processor version

                    If InStr(CPUData, "x86", vbTextCompare) > 0 Then
                        Call WriteInstalltionLog("Download Config 32 Bit")
                        CCVersion = "32"
                    Else
                        Call WriteInstalltionLog("Download Config 64 Bit")
                        CCVersion = "64"
                    End If
                End If

                ' Reached on every path that did not find an Office16 Access install. CCVersion
                ' has just been set in each branch above, so it is never empty here.
                Call WriteInstalltionLog("Download Access Runtime")
                Call WriteInstalltionLog("Install Access Runtime " & CCVersion)
            End If

            Form1.UpdateLog("Check Core Components Installed - Finished", False)

        Catch ex As Exception
            Call TidyQuit(ex.Message, "CheckCoreCCApplicationsInstalled")
        End Try
    End Sub
    ''' <summary>
    ''' Returns ForceAll for CheckCCComponents. An exception leaves it False, so a failed check does
    ''' not force a reinstall.
    ''' </summary>
    Public Function CheckDoesOldCCNeedRemoving() As Boolean
        Dim ForceAll As Boolean = False
        Try
            Form1.UpdateLog("Check Installer Version - Starting", False)
            Form1.UpdateLog("Check Launcher Version Number...", False)
            Form1.UpdateLog("Installer Version: " & InstallerVersion, False)
            Form1.UpdateLog("CC Version: " & GetInstallerVersion(), False)
            ' If the file reads "3.2", or is absent and returns "MISSING", it differs from "3.3",
            ' so full removal is queued and ForceAll becomes True.
            If InstallerVersion <> GetInstallerVersion() Then
                Form1.UpdateLog("Versions are different. Uninstall Old Version", False)
                'Dont call tidy quit - too tidy.   Just mark for complete removal.
                Call WriteInstalltionLog("Remove All of CC")
                ForceAll = True
            Else
                Form1.UpdateLog("Versions are the same. No Removval Required.", False)
            End If
            Form1.UpdateLog("Check Installer Version - Finished", False)

        Catch ex As Exception
            Call TidyQuit(ex.Message, "CheckDoesOldCCNeedRemoving")
        End Try
        Return ForceAll
    End Function
    ''' <summary>
    ''' Unlike the other checks it never calls TidyQuit. Any exception means False, which only
    ''' queues a rebuild of the instance.
    ''' </summary>
    Public Function CheckLocalDBConnection() As Boolean
        'Finally Check that we can communicate with the database.
        Try
            Dim ConnStr As String = "Data Source=(LocalDB)\RenveRia;Initial Catalog=Master;User ID=RenveRia;Password=<LocalDbPassword>"
            Dim TestConnection As New SqlConnection(ConnStr)
            ' Opening proves the instance answers and the account can log in; the connection is
            ' closed straight away.
            TestConnection.Open()
            TestConnection.Close()
            Return True
        Catch
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Trim removes the line break WriteVersionFile adds, so "3.3" plus a newline compares equal to
    ''' "3.3". Any read error, including a missing file, returns "MISSING".
    ''' </summary>
    Public Function GetInstallerVersion() As String
        Try
            Return My.Computer.FileSystem.ReadAllText(CodeStuff.GetWorkingdDir() & "\InstallerVersion.txt").Trim()
        Catch ex As Exception
            Return "MISSING"
        End Try
    End Function
    ''' <summary>
    ''' Callers always add a path starting with a backslash, e.g. &amp; "\Downloads\" gives
    ''' "c:\RenveRia\Downloads\".
    ''' </summary>
    Public Function GetWorkingdDir() As String
        'NO TRAILING SLASH
        Return "c:\RenveRia"
        'MUST BE HARDCODED for security reasons.
    End Function
    ''' <summary>
    ''' The same name is written literally in the connection string in CheckLocalDBConnection, so
    ''' the two must be changed together.
    ''' </summary>
    Public Function GetCCInstance() As String
        ' The SQL LocalDB instance that CheckLocalDBConnection connects to.
        Return "RenveRia"
    End Function
    ''' <summary>
    ''' Appends one line stamped with Now to Update\Logs\InstallLog.txt. It has no error handling of
    ''' its own, so a write failure is thrown to whoever called it, including TidyQuit.
    ''' </summary>
    Public Sub LogUpdate(UpdateText As String)
        'This is for the INSTALLER
        Dim MyFile As System.IO.StreamWriter
        ' Create an instance of StreamWriter to write text to a file.
        MyFile = My.Computer.FileSystem.OpenTextFileWriter(UpdatesLocationPath & "Logs\InstallLog.txt", True)
        ' Add text to the file.
        MyFile.WriteLine(Now.ToString & " - " & UpdateText)
        MyFile.Close()
    End Sub
    ''' <summary>
    ''' Writes a five-line error block to the log, shows at most one message per run, raises the
    ''' flag that StartProcess checks, and asks the application to close. It returns to its caller,
    ''' which must exit on its own.
    ''' </summary>
    Public Sub TidyQuit(ErrorMessage As String, SubName As String, Optional ParamString As String = "")
        LogUpdate("**** ERROR START *****")
        LogUpdate("Error in Sub: " & SubName)
        LogUpdate("Error Details: " & ErrorMessage)
        LogUpdate("Params " & ParamString)
        LogUpdate("**** ERROR END *****")
        'Dont tell the user to email the file.  Give them a file location and some identity as where to put it.
        ' Only a run's first error is shown: Application.Exit has run after it, and under Mono a
        ' message box or DoEvents after that takes the one quit message that can end the program.
        If TidyQuitCalled = False Then MessageBox.Show("Unfortunately something has gone wrong.  Please check the InstallLog.txt in the " & GetWorkingdDir() & "\Update\Logs\ directory.", "CC Launcher Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        ' Set after the message check so only the first error of a run shows a box; later errors
        ' are still logged.
        TidyQuitCalled = True
        Call Application.Exit()
    End Sub
    ''' <summary>
    ''' True when the lock file beside the front end database is absent. On an exception no value is
    ''' returned, so the result is False and the front end is treated as running.
    ''' </summary>
    Public Function CCIsNotRunning() As Boolean
        Try
            Return Not My.Computer.FileSystem.FileExists(GetWorkingdDir() & "\FrontEnd\RenveRia.laccdb")
        Catch ex As Exception
            Call TidyQuit(ex.Message, "CCIsNotRunning")
        End Try
    End Function
End Module
