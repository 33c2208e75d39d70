''' <summary>
''' The launcher, SolleVo: it checks the machine, queues what is missing in the actions file,
''' runs the installer and opens the front end.
''' </summary>
Public Class LauncherTests

    ''' <summary>
    ''' This is the same log the installer writes; RunLauncher watches it for the end of the error
    ''' block.
    ''' </summary>
    Private Const Log As String = "Update\Logs\InstallLog.txt"
    ''' <summary>
    ''' The key ends in a backslash so that an executable's key name can be appended.
    ''' </summary>
    Private Const AppPaths As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\"
    ''' <summary>
    ''' This is the trusted location the launcher sets for the FrontEnd folder, read back by the
    ''' logo and component tests.
    ''' </summary>
    Private Const Trusted As String = "HKEY_CURRENT_USER\Software\Microsoft\Office\16.0\Access\Security\Trusted Locations\Location0"

    ''' <summary>What the checks queue on a 64-bit machine with nothing installed.</summary>
    Public Shared ReadOnly EmptyMachine() As String = {
        "Download SQL Server 64Bit", "Install SQL Server 64Bit", "Download SQL Client 64Bit", "Install SQL Client 64Bit",
        "Download Config 64 Bit", "Download Access Runtime", "Install Access Runtime 64", "Remove CC Windows",
        "Create Local Settings File", "Download RenveRia64.accdb.gz", "Install CC Windows RenveRia64.accdb.gz",
        "Remove CC DLL", "Download RenveRiaSystems.dll64.gz", "Install CC DLL RenveRiaSystems.dll64.gz", "Register CC DLL 64",
        "Stop SQL LocalDB", "Remove SQL LocalDB", "Create SQL LocalDB", "Start SQL LocalDB", "Create SQL Account"}

    Private Shared Function Actions() As String()
        ' Splitting on CR and LF with empty entries removed handles CRLF endings, and a missing
        ' file, read as an empty string, gives an empty array.
        Return Read("InstallationActions.txt").Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>The director sends the API calls back to the tests' server, whose API answers Reply.</summary>
    Private Shared Sub Director(Reply As String)
        ' The API reply is matched on its prefix, so any further fields of the call are ignored;
        ' every other request, file downloads included, gets Nothing.
        Web.Reply = Function(Request) If(Request = "/director?SiteCode=SITCCTRAIN11", "localhost:8766",
                                         If(Request.StartsWith("/api?Value0=CheckSystemVersion2&Value1=CCWin&"), Reply, Nothing))
    End Sub

    ''' <summary>Runs the launcher until its error block, then ends it.</summary>
    Private Shared Sub RunLauncher(ParamArray Arguments() As String)
        ' The launcher runs as its own process, so the Host poll cannot answer its dialogs, and it
        ' is killed instead.
        Dim Launcher As Process = Start({"launcher"}.Concat(Arguments).ToArray())
        ' The process is killed before the assertion, so a launcher that never logs the end of its
        ' error block still stops after the minute.
        Dim Stopped As Boolean = WaitForLog("**** ERROR END")
        Launcher.Kill()
        Assert.True(Stopped)
    End Sub

    <Fact>
    Sub Checks_on_an_empty_machine_queue_every_step_then_stop_at_the_disk_check()
        Host.Run(Sub()
                     ' This leftover line shows that the checks replace the file rather than add
                     ' to it.
                     Write("InstallationActions.txt", "Left from an old run")
                     RunLauncher()
                 End Sub)

        ' This is sequence equality: the twenty lines in EmptyMachine's order.
        Assert.Equal(EmptyMachine, Actions())
        ' Windows File Data gives the 32-bit and 64-bit front-end names split by a semicolon; on
        ' this 64-bit machine the second one is queued.
        For Each Expected In {"CC Launcher Starting - Version 3.4", "Director Call using SiteCode SITCCTRAIN11", "IP Location Set localhost:8765",
                              "Windows File Data returned RenveRia32.accdb.gz;RenveRia64.accdb.gz", "RenveRia not trusted - set Reg Key",
                              "Error in Sub: CheckInstallerTasks"}
            Assert.Contains(Expected, Read(Log))
        Next
        ' The launcher's version, 3.4, is stored; with it the front end is not removed next time,
        ' as the version-file test shows.
        Assert.Equal("3.4", Read("InstallerVersion.txt").Trim())
        Assert.True({"Downloads\", "Update\", "LocalDB\", "Update\Logs\"}.All(Function(Name) IO.Directory.Exists("c:\RenveRia\" & Name)))
    End Sub

    <Fact>
    Sub Upgrade_argument_queues_the_new_front_end()
        ' Only the named front end is replaced: three lines are queued, and there is no director
        ' call.
        Host.Run(Sub() RunLauncher("Upgrade: RenveRia64.accdb.gz "))

        Assert.Equal({"Remove CC Windows", "Download RenveRia64.accdb.gz", "Install CC Windows RenveRia64.accdb.gz"}, Actions())
        Assert.DoesNotContain("Director Call", Read(Log))
    End Sub

    <Fact>
    Sub Front_end_in_use_asks_whether_to_force_a_start()
        Dim Forced As Boolean
        Host.Run(Sub()
                     SolleVo.CodeStuff.CreateDirectories()
                     Write("FrontEnd\RenveRia.laccdb", "lock")
                     ' Answered Yes, the call forces the start, deletes the lock file and returns
                     ' True.
                     Forced = SolleVo.CodeStuff.CCIsNotRunning()
                     Assert.False(IO.File.Exists("c:\RenveRia\FrontEnd\RenveRia.laccdb"))
                     Write("FrontEnd\RenveRia.laccdb", "lock")
                     ' Answered No with a new lock in place, the launcher ends, logs that CC is
                     ' running and leaves the lock.
                     Application.Run(Launcher())
                 End Sub, DialogResult.Yes, DialogResult.No)

        Assert.True(Forced)
        Assert.Equal(2, Dialogs.Where(Function(Shown) Shown.StartsWith("Force Start RenveRia?|")).Count())
        Assert.Contains("CC Launcher Ending - CC Running", Read(Log))
        Assert.True(IO.File.Exists("c:\RenveRia\FrontEnd\RenveRia.laccdb"))
    End Sub

    <Fact>
    Sub Install_step_stops_at_the_disk_check_here_and_its_installer_start_runs()
        Host.Run(Sub()
                     StandIns()
                     StandIn("MeldaRo.exe")
                     SolleVo.CodeStuff.CreateDirectories()
                     ' True starts MeldaRo.exe with AdminMode, and the copy in the run folder
                     ' records that start.
                     SolleVo.CodeStuff.LaunchMeldaRo(True)
                     Assert.Contains("MeldaRo.exe AdminMode", Started())
                     ' The file is written once the form loads; the last assertion shows the
                     ' launcher left this single line as it was.
                     AddHandler Launcher().Load, Sub() Write("InstallationActions.txt", "Stop SQL LocalDB")
                     Application.Run(Launcher())
                 End Sub)

        Assert.Contains("Error in Sub: CheckInstallerTasks", Read(Log))
        Assert.StartsWith("CC Launcher Error|", Dialogs.Single())
        Assert.Contains("c:\RenveRia\Update\Logs\ directory", Dialogs.Single())
        Assert.Equal({"Stop SQL LocalDB"}, Actions())
    End Sub

    <Fact>
    Sub Front_end_opens_in_the_Access_that_the_registry_names()
        Dim Opened, Missing As Boolean
        Host.Run(Sub()
                     SolleVo.CodeStuff.CreateDirectories()
                     IO.Directory.CreateDirectory("Office16")
                     ' The copy's name ends in a space, so its recorded location plus StandIn's
                     ' separator puts two spaces before the front-end path.
                     StandIn("Office16/MSACCESS.EXE ")
                     Microsoft.Win32.Registry.SetValue(AppPaths & "MSACCESS.EXE", "Path", "Office16")
                     Opened = SolleVo.CodeStuff.LaunchCCWindows()
                     ' The started program records itself on its own time, so this waits up to ten
                     ' seconds for StartedPrograms.txt.
                     For i = 1 To 100
                         If Started() <> "" Then Exit For
                         Threading.Thread.Sleep(100)
                     Next
                     ' Removing SOFTWARE takes the App Paths key with it, so the second call finds
                     ' no Access.
                     Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE")
                     Missing = SolleVo.CodeStuff.LaunchCCWindows()
                 End Sub)

        Assert.True(Opened)
        Assert.EndsWith("MSACCESS.EXE  c:\RenveRia\FrontEnd\RenveRia.accdb" & vbLf, Started())
        Assert.False(Missing)
        Assert.Contains("Trying to launch CC Windows, but cannot find Access.", Read(Log))
    End Sub

    <Fact>
    Sub Three_clicks_on_the_logo_run_the_checks_and_leave_the_actions_file()
        Director("a.gz;b.gz")
        Dim Form As SolleVo.Form1 = Nothing
        Host.Run(Sub()
                     Form = Launcher()
                     ' Three clicks from Load switch on interrogation mode: the checks still queue
                     ' actions, but they stop short of the disk check and show no dialog.
                     AddHandler Form.Load, Sub()
                                               For i = 1 To 3
                                                   Click(Form.PictureBox1)
                                               Next
                                           End Sub
                     Application.Run(Form)
                 End Sub)

        Assert.Equal("Care Control Windows - Launcher Version 3.4", Form.Text)
        Assert.Contains("Interrogation Mode Switched On", Read(Log))
        ' b.gz is the second name of the reply, the one the 64-bit path picks.
        Assert.Contains("Install CC Windows b.gz", Actions())
        Assert.DoesNotContain("Checking Disk Space", Read(Log))
        Assert.Equal("c:\RenveRia\FrontEnd\", Microsoft.Win32.Registry.GetValue(Trusted, "Path", ""))
        Assert.Empty(Dialogs)
    End Sub

    <Fact>
    Sub View_Log_shows_the_log_of_this_run()
        Host.Run(Sub()
                     SolleVo.CodeStuff.CreateDirectories()
                     ' The line is added in this run, and the dialog must show it followed by
                     ' CRLF.
                     Launcher().UpdateLog("Checked one thing")
                     Click(Launcher().Button1)
                 End Sub)

        Assert.StartsWith("Launcher Log File...|", Dialogs.Single())
        Assert.Contains("Checked one thing" & vbCrLf, Dialogs.Single())
    End Sub

    <Fact>
    Sub Closing_the_window_kills_the_started_installer()
        Dim Installer As Process = Process.Start("sleep", "60")
        Host.Run(Sub()
                     SolleVo.CodeStuff.CreateDirectories()
                     ' A real process that would sleep for a minute is handed to the launcher as
                     ' its started installer.
                     SolleVo.CodeStuff.SpawnedProcess = Installer
                     Launcher().Show()
                     Launcher().Close()
                 End Sub)

        ' Exiting within five seconds shows that the closing code killed the process and logged
        ' its name.
        Assert.True(Installer.WaitForExit(5000))
        Assert.Contains("Process Name: sleep", Read(Log))
    End Sub

    ''' <summary>
    ''' Line sits between Download Access Runtime and Create Local Settings File, which need
    ''' neither, as the last row shows, so each result comes from Line alone; for example, Stop SQL
    ''' LocalDB needs LocalDB but no elevation.
    ''' </summary>
    <Theory>
    <InlineData("Remove All of CC", True, False)>
    <InlineData("Remove CC DLL", True, False)>
    <InlineData("Install SQL Server 32Bit", True, False)>
    <InlineData("Install SQL Server 64Bit", True, False)>
    <InlineData("Install SQL Client 32Bit", True, False)>
    <InlineData("Install SQL Client 64Bit", True, False)>
    <InlineData("Install DotNetFix", True, False)>
    <InlineData("Register CC Windows", True, False)>
    <InlineData("Install Access Runtime 32", True, False)>
    <InlineData("Install CC DLL RenveRiaSystems.dll.gz", True, False)>
    <InlineData("Register CC DLL 32", True, False)>
    <InlineData("Stop SQL LocalDB", False, True)>
    <InlineData("Remove SQL LocalDB", False, True)>
    <InlineData("Create SQL LocalDB", False, True)>
    <InlineData("Start SQL LocalDB", False, True)>
    <InlineData("Create SQL Account", False, True)>
    <InlineData("Install CC Windows RenveRia64.accdb.gz", False, False)>
    Sub Elevation_and_LocalDB_scans_find_the_lines_that_need_them(Line As String, Elevate As Boolean, LocalDB As Boolean)
        Host.Run(Sub()
                     SolleVo.CodeStuff.CreateDirectories()
                     Write("InstallationActions.txt", "Download Access Runtime", Line, "Create Local Settings File")
                     Assert.Equal(Elevate, SolleVo.CodeStuff.ElevationRequired())
                     Assert.Equal(LocalDB, SolleVo.CodeStuff.CheckForLocalDB())
                 End Sub)
    End Sub

    ''' <summary>
    ''' In rows 1 and 2 Access decides, by an (x86) path or by an MSACCESS.EXE file under the 64-bit
    ''' root. In row 3 the Office15 Access path does not decide: the Word path under (x86) gives 32
    ''' and the runtime is queued. In rows 4 and 5 the processor identifier decides.
    ''' </summary>
    <Theory>
    <InlineData("C:\Program Files (x86)\Microsoft Office\root\Office16\", Nothing, "", Nothing, "32:")>
    <InlineData(Nothing, Nothing, "", "C:\Program Files\Microsoft Office\root\Office16\MSACCESS.EXE", "64:")>
    <InlineData("C:\Program Files\Microsoft Office\Office15\", "C:\Program Files (x86)\Microsoft Office\Office15\", "", Nothing, "32:Download Config 32 Bit,Download Access Runtime,Install Access Runtime 32")>
    <InlineData(Nothing, Nothing, "x86 Family 6 Model 15", Nothing, "32:Download SQL Server 32Bit,Install SQL Server 32Bit,Download SQL Client 32Bit,Install SQL Client 32Bit,Download Config 32 Bit,Download Access Runtime,Install Access Runtime 32")>
    <InlineData(Nothing, Nothing, "Intel64 Family 6 Model 158", Nothing, "64:Download SQL Server 64Bit,Install SQL Server 64Bit,Download SQL Client 64Bit,Install SQL Client 64Bit,Download Config 64 Bit,Download Access Runtime,Install Access Runtime 64")>
    Sub Bitness_follows_Access_then_Word_then_the_processor(Access As String, Word As String, Processor As String, AccessFile As String, Expected As String)
        Dim Found As String = Nothing
        Host.Run(Sub()
                     SolleVo.CodeStuff.CreateDirectories()
                     If Access IsNot Nothing Then Microsoft.Win32.Registry.SetValue(AppPaths & "MSACCESS.EXE", "Path", Access)
                     If Word IsNot Nothing Then Microsoft.Win32.Registry.SetValue(AppPaths & "Winword.exe", "Path", Word)
                     If AccessFile IsNot Nothing Then IO.File.WriteAllText(AccessFile, "")
                     Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\HARDWARE\DESCRIPTION\System\CentralProcessor\0", "Identifier", Processor)
                     ' The LocalDB key is present only when Processor is empty, so rows 1 to 3
                     ' queue no SQL lines, while rows 4 and 5 queue both SQL Server and SQL
                     ' Client.
                     If Processor = "" Then Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Microsoft SQL Server Local DB\Installed Versions\11.0", "ParentInstance", "MSSQL11E.LOCALDB")
                     ' CCVersion is shared state that outlives a run, so it is cleared before the
                     ' check that sets it.
                     SolleVo.CodeStuff.CCVersion = Nothing
                     SolleVo.CodeStuff.CheckCoreCCApplicationsInstalled()
                     Found = SolleVo.CodeStuff.CCVersion & ":" & String.Join(",", Actions())
                 End Sub)

        Assert.Equal(Expected, Found)
    End Sub

    ''' <summary>
    ''' Version 3.4, the launcher's own, keeps the front end; an older or missing version queues
    ''' Remove CC Windows.
    ''' </summary>
    <Theory>
    <InlineData("3.4", False)>
    <InlineData("3.3", True)>
    <InlineData(Nothing, True)>
    Sub Version_file_decides_whether_the_old_front_end_is_removed(Installed As String, Remove As Boolean)
        Host.Run(Sub()
                     SolleVo.CodeStuff.CreateDirectories()
                     If Installed IsNot Nothing Then Write("InstallerVersion.txt", Installed)
                     Assert.Equal(Remove, SolleVo.CodeStuff.CheckDoesOldCCNeedRemoving())
                     Assert.Equal(If(Remove, {"Remove CC Windows"}, {}), Actions())
                 End Sub)
    End Sub

    ''' <summary>
    ''' The API reply holds the 32-bit and 64-bit names split by a semicolon, and 32 picks a.gz. A
    ''' reply with one name fails at index 1 for 64. A Failed reply and a missing director answer
    ''' each log an error.
    ''' </summary>
    <Theory>
    <InlineData("a.gz;b.gz", "32", "Install CC Windows a.gz")>
    <InlineData("Failed: unknown version", "64", "Error gettings the windows file version.")>
    <InlineData("a.gz", "64", "Index was outside the bounds of the array.")>
    <InlineData(Nothing, "64", "The Site Code Is Not returning a Director Location.")>
    Sub Front_end_file_name_comes_from_the_director_and_API(Reply As String, Version As String, Expected As String)
        Director(Reply)
        ' Director is replaced entirely, so not even the director call is answered.
        If Reply Is Nothing Then Web.Reply = Function(Request) Nothing
        Host.Run(Sub()
                     SolleVo.CodeStuff.CreateDirectories()
                     SolleVo.CloudStuff.SiteCode = "SITCCTRAIN11"
                     SolleVo.CodeStuff.CCVersion = Version
                     SolleVo.CodeStuff.CheckCCComponents()
                 End Sub)

        ' The first row expects an action line and the others a log line, so both are searched.
        Assert.Contains(Expected, Read(Log) & String.Join(vbLf, Actions()))
        Assert.Equal(Reply = "a.gz;b.gz", Actions().Any(Function(Line) Line.StartsWith("Install CC Windows")))
        ' Each failing row shows one error dialog, and the good reply shows none.
        Assert.Equal(If(Reply = "a.gz;b.gz", 0, 1), Dialogs.Count)
    End Sub

    ''' <summary>
    ''' The front end, settings, DLL, type library and trusted location are in place. Row 1 queues
    ''' nothing but LocalDB. Row 2 lacks the CLSID key and queues only unregistering and
    ''' registering. Row 3 has an empty front end and queues it along with the whole DLL chain.
    ''' </summary>
    <Theory>
    <InlineData("front end", True, "")>
    <InlineData("front end", False, "Remove CC DLL,Register CC DLL 64,")>
    <InlineData(Nothing, True, "Download b.gz,Install CC Windows b.gz,Remove CC DLL,Download RenveRiaSystems.dll64.gz,Install CC DLL RenveRiaSystems.dll64.gz,Register CC DLL 64,")>
    Sub Components_in_place_are_not_queued_again(FrontEnd As String, Registered As Boolean, Expected As String)
        Director("a.gz;b.gz")
        Host.Run(Sub()
                     SolleVo.CodeStuff.CreateDirectories()
                     SolleVo.CloudStuff.SiteCode = "SITCCTRAIN11"
                     SolleVo.CodeStuff.CCVersion = "64"
                     ' An empty array writes a zero-length file, which row 3 treats as no front
                     ' end.
                     Write("FrontEnd\RenveRia.accdb", If(FrontEnd Is Nothing, {}, {FrontEnd}))
                     Write("FrontEnd\LocalSettings.txt", "settings")
                     Write("RenveRiaSystems.dll", "dll")
                     Write("RenveRiaSystems.tlb", "tlb")
                     Microsoft.Win32.Registry.SetValue(Trusted, "Path", "c:\RenveRia\FrontEnd\")
                     ' The CLSID default value under RenveRiaSystems.CloudCode is what makes the
                     ' DLL count as registered.
                     If Registered Then Microsoft.Win32.Registry.SetValue("HKEY_CLASSES_ROOT\RenveRiaSystems.CloudCode\CLSID", "", "{0A1B2C3D-0000-0000-0000-000000000000}")
                     SolleVo.CodeStuff.CheckCCComponents()
                 End Sub)

        ' Every row ends with the same five LocalDB lines.
        Assert.Equal(Expected & "Stop SQL LocalDB,Remove SQL LocalDB,Create SQL LocalDB,Start SQL LocalDB,Create SQL Account", String.Join(",", Actions()))
    End Sub

End Class
