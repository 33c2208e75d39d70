''' <summary>
''' The installer, MeldaRo: its form runs the actions file in four passes (removal, download,
''' install, other actions) on the first timer tick.
''' </summary>
Public Class InstallerTests

    ''' <summary>
    ''' Host.Read resolves this inside the run folder and gives an empty string when no log was
    ''' written, so a Contains check fails rather than throws.
    ''' </summary>
    Private Const Log As String = "Update\Logs\InstallLog.txt"

    ''' <summary>Runs the installer's form as its start does, in user mode (the test host's arguments).</summary>
    Private Sub RunInstaller()
        ' Blocks on the Host worker thread until the form closes, while the Host poll timer
        ' answers each modal dialog the form opens.
        Application.Run(Installer())
    End Sub

    ''' <summary>
    ''' Writes Content as UTF-8 gzip to Name, relative to the run folder that Host.Run made the
    ''' current directory.
    ''' </summary>
    Private Shared Sub Gzip(Name As String, Content As String)
        ' One Using disposes in reverse order, so Packer closes first and writes the gzip trailer
        ' into Target before the file closes; the other order would leave an incomplete archive.
        Using Target As IO.FileStream = IO.File.Create(Name), Packer As New IO.Compression.GZipStream(Target, IO.Compression.CompressionMode.Compress)
            Dim Bytes() As Byte = Text.Encoding.UTF8.GetBytes(Content)
            Packer.Write(Bytes, 0, Bytes.Length)
        End Using
    End Sub

    ''' <summary>
    ''' The installer runs as its own process through stubs/start, so the Access App Paths value
    ''' goes into a values.xml file under the run folder's registry directory, not into this
    ''' process's registry.
    ''' </summary>
    <Fact>
    Sub In_AdminMode_it_installs_what_the_launcher_queued_from_the_file_server()
        Host.Run(Sub()
                     Dim Key As String = IO.Path.Combine(Folder, "registry/LocalMachine/software/microsoft/windows/currentversion/app paths/msaccess.exe")
                     IO.Directory.CreateDirectory(Key)
                     IO.File.WriteAllText(IO.Path.Combine(Key, "values.xml"), "<values><value name=""Path"" type=""string"">C:\Program Files\Microsoft Office\Office15\</value></values>")
                     Write("FrontEnd\BlankLocalSettings.txt", "settings")
                     Write("InstallationActions.txt", LauncherTests.EmptyMachine)
                     ' False after two minutes fails the test inside Body, and Host.Run rethrows
                     ' that failure.
                     Assert.True(Start("installer", "AdminMode").WaitForExit(120000))
                 End Sub)

        Assert.Contains("Admin Mode Arguments", Read(Log))
        ' Splitting yields one more piece than there are markers, so the six Download lines of
        ' EmptyMachine give seven pieces.
        Assert.Equal(6, Read(Log).Split({"File Download Completed"}, StringSplitOptions.None).Length - 1)
        ' Removal unregisters with both regasm copies, while Register CC DLL 64 registers only
        ' with the Framework64 one.
        For Each Expected In {"/Framework/v4.0.30319/regasm.exe c:\RenveRia\RenveRiaSystems.DLL /unregister",
                              "/Framework64/v4.0.30319/regasm.exe c:\RenveRia\RenveRiaSystems.DLL /unregister",
                              "SqlLocaLDBx64.MSI /qn", "sqlncli.MSI /qn", "Access365Setup.exe /configure c:\RenveRia\Downloads\CCO365Access64.xml",
                              "/Framework64/v4.0.30319/regasm.exe c:\RenveRia\RenveRiaSystems.DLL /tlb /CodeBase"}
            Assert.Contains(Expected, Started())
        Next
        ' Contains is case-sensitive, so SqlLocaLDBx64.MSI does not match, and no SqlLocalDb.exe
        ' start may be recorded in this run.
        Assert.DoesNotContain("SqlLocalDb", Started())
        ' The 64-bit gz files are unpacked under fixed names: RenveRia.accdb in FrontEnd, and
        ' RenveRiaSystems.dll in c:\RenveRia.
        Assert.Equal("Stand-in content of RenveRia64.accdb.gz" & vbLf, Read("FrontEnd\RenveRia.accdb"))
        Assert.Equal("Stand-in content of RenveRiaSystems.dll64.gz" & vbLf, Read("RenveRiaSystems.dll"))
        ' Relative paths still resolve in the run folder, which Host.Run leaves as the current
        ' directory.
        Assert.True(IO.File.Exists("c:\RenveRia\FrontEnd\LocalSettings.txt"))
        ' The actions file is deleted only after a run without failure; the failure tests find it
        ' kept.
        Assert.False(IO.File.Exists("c:\RenveRia\InstallationActions.txt"))
    End Sub

    <Fact>
    Sub Without_an_actions_file_it_says_so_and_quits()
        ' With no actions file there is one dialog, and the run ends before LM Installer Starting
        ' but after Downloads is created.
        Host.Run(AddressOf RunInstaller)

        Assert.StartsWith("No Installer File Present|", Dialogs.Single())
        Assert.Contains(" - Other Arguments ", Read(Log))
        Assert.DoesNotContain("LM Installer Starting", Read(Log))
        Assert.True(IO.Directory.Exists("c:\RenveRia\Downloads\"))
    End Sub

    ''' <summary>
    ''' Yes empties Downloads and goes on, No keeps the file and goes on, and Cancel keeps it and
    ''' stops before the download pass.
    ''' </summary>
    <Theory>
    <InlineData(DialogResult.Yes, False, True)>
    <InlineData(DialogResult.No, True, True)>
    <InlineData(DialogResult.Cancel, True, False)>
    Sub Files_left_in_Downloads_are_cleared_kept_or_the_run_stops(Answer As DialogResult, Kept As Boolean, Ran As Boolean)
        Host.Run(Sub()
                     IO.Directory.CreateDirectory("c:\RenveRia\Downloads\")
                     IO.File.WriteAllText("c:\RenveRia\Downloads\/Left.txt", "left")
                     Write("InstallationActions.txt", "Download Missing.gz")
                     RunInstaller()
                 End Sub, Answer)

        ' First is used, not Single, because the download of Missing.gz may fail and add an error
        ' dialog.
        Assert.StartsWith("Download Folder Contains Files|", Dialogs.First())
        Assert.Equal(Kept, IO.File.Exists("c:\RenveRia\Downloads\/Left.txt"))
        Assert.Equal(Ran, Read(Log).Contains("Start Download of File: Missing.gz"))
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Sub Removal_pass_unregisters_and_deletes_the_DLL_front_end_and_LocalDB_where_it_is_installed(LocalDB As Boolean)
        Host.Run(Sub()
                     StandIns()
                     ' Without SqlLocalDb.exe the removal pass skips the stop and delete calls,
                     ' but it still unregisters and deletes the files.
                     If Not LocalDB Then IO.File.Delete("C:\Program Files\Microsoft SQL Server\110\Tools\Binn\SqlLocalDb.exe")
                     Write("RenveRiaSystems.dll", "dll")
                     Write("RenveRiaSystems.tlb", "tlb")
                     Write("FrontEnd\RenveRia.accdb", "front end")
                     Write("InstallationActions.txt", "Remove All of CC")
                     RunInstaller()
                 End Sub)

        Assert.Empty(Dialogs)
        Assert.Contains("/Framework/v4.0.30319/regasm.exe c:\RenveRia\RenveRiaSystems.DLL /unregister", Started())
        Assert.Contains("/Framework64/v4.0.30319/regasm.exe c:\RenveRia\RenveRiaSystems.DLL /unregister", Started())
        ' The recorded line has a quote right after SqlLocalDb.exe, then the command and the
        ' instance name.
        Assert.Equal(LocalDB, Started().Contains("SqlLocalDb.exe"" stop RenveRia"))
        Assert.Equal(LocalDB, Started().Contains("SqlLocalDb.exe"" delete RenveRia"))
        Assert.False(IO.File.Exists("c:\RenveRia\RenveRiaSystems.dll") Or IO.File.Exists("c:\RenveRia\RenveRiaSystems.tlb"))
        Assert.False(IO.File.Exists("c:\RenveRia\FrontEnd\RenveRia.accdb"))
        Assert.False(IO.File.Exists("c:\RenveRia\InstallationActions.txt"))
    End Sub

    <Fact>
    Sub Download_pass_fetches_a_file_with_progress()
        ' 100000 bytes gives a worked progress text: 100000 / 1024 = 97.656, shown as 97.66 KB.
        Dim Served As New String("x"c, 100000)
        Web.Reply = Function(Request) If(Request = "/downloads/Access365Setup.exe", Served, Nothing)
        Dim Form As MeldaRo.Form1 = Nothing
        Host.Run(Sub()
                     Write("InstallationActions.txt", "Download Access Runtime")
                     ' Default form instances are per thread, so the form is taken on the worker
                     ' thread; Installer() called after Run would give another one.
                     Form = Installer()
                     RunInstaller()
                 End Sub)

        Assert.Contains("Start Download of File: Access365Setup.exe", Read(Log))
        Assert.Contains("File Download Completed", Read(Log))
        Assert.Equal(Served, Read("Downloads\Access365Setup.exe"))
        Assert.Equal(100000, Form.ProgressBar1.Maximum)
        Assert.Equal("97.66 KB of 97.66 KB downloaded", Form.Label2.Text)
        Assert.False(IO.File.Exists("c:\RenveRia\InstallationActions.txt"))
    End Sub

    ''' <summary>
    ''' Line fails and Install DotNetFix follows it; Params is the download's file name or, for an
    ''' install, the whole line.
    ''' </summary>
    <Theory>
    <InlineData("Download Missing.gz", "(404) Not Found", "A file download has failed and so the install cannot continue.", "Missing.gz")>
    <InlineData("Install CC Windows Missing.gz", "Error in Sub: InstallCCWindowsFile", "An installation has failed.  Please check the logs for more details.", "Install CC Windows Missing.gz")>
    Sub A_failed_step_stops_the_run_before_the_later_steps(Line As String, Cause As String, Message As String, Params As String)
        Host.Run(Sub()
                     StandIns()
                     ' If Install DotNetFix were reached, this copy would record a start; the
                     ' empty Started() shows it was not.
                     StandIn("c:\RenveRia\Downloads\NDP40-KB2544514-x86-x64.exe")
                     Write("InstallationActions.txt", Line, "Install DotNetFix")
                     RunInstaller()
                 End Sub)

        Assert.Contains(Cause, Read(Log))
        Assert.Contains("Error Details: " & Message, Read(Log))
        Assert.Contains("Params " & Params, Read(Log))
        Assert.StartsWith("CC Launcher Error|", Dialogs.Single())
        Assert.Equal("", Started())
        Assert.True(IO.File.Exists("c:\RenveRia\InstallationActions.txt"))
    End Sub

    ''' <summary>
    ''' Every path is answered, but sqlncli.MSI already exists, so Download SQL Client 64Bit makes
    ''' no request: nine lines give eight requests.
    ''' </summary>
    <Fact>
    Sub Download_lines_name_their_files_and_skip_those_already_there()
        Web.Reply = Function(Request) "file"
        Host.Run(Sub()
                     Write("Downloads\sqlncli.MSI", "already here")
                     Write("InstallationActions.txt", "Download SQL Server 32Bit", "Download SQL Server 64Bit", "Download SQL Client 32Bit",
                           "Download SQL Client 64Bit", "Download DotNetFix", "Download Config 32 Bit", "Download Config 64 Bit",
                           "Download Access Runtime", "Download RenveRia64.accdb.gz")
                     RunInstaller()
                 End Sub)

        ' The lists are compared in order, so the requests follow the lines, and each name shows
        ' the file a line maps to.
        Assert.Equal({"SqlLocaLDBx86.MSI", "SqlLocaLDBx64.MSI", "sqlncli32.MSI", "NDP40-KB2544514-x86-x64.exe", "CCO365Access32.xml",
                      "CCO365Access64.xml", "Access365Setup.exe", "RenveRia64.accdb.gz"}.Select(Function(Name) "/downloads/" & Name), Web.Asked)
        Assert.Contains("Skipping sqlncli.MSI as file already exists in downloads folder.", Read(Log))
        ' The newline from Write is still there, so the existing file was not overwritten.
        Assert.Equal("already here" & Environment.NewLine, Read("Downloads\sqlncli.MSI"))
    End Sub

    <Fact>
    Sub Install_pass_runs_the_installers_and_puts_the_front_end_and_DLL_in_place()
        Host.Run(Sub()
                     StandIns()
                     For Each Name In {"SqlLocaLDBx64.MSI", "sqlncli.MSI", "NDP40-KB2544514-x86-x64.exe", "Access365Setup.exe"}
                         StandIn("c:\RenveRia\Downloads\" & Name)
                     Next
                     Gzip("c:\RenveRia\Downloads\RenveRia64.accdb.gz", "front end")
                     Gzip("c:\RenveRia\Downloads\RenveRiaSystems.dll64.gz", "library")
                     ' Office15 is set before the install; the assertion below expects
                     ' Root\Office16 under Program Files afterwards.
                     Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MSACCESS.EXE", "Path", "C:\Program Files\Microsoft Office\Office15\")
                     Write("InstallationActions.txt", "Install SQL Server 64Bit", "Install SQL Client 64Bit", "Install DotNetFix", "Install Access Runtime 64",
                           "Install CC Windows RenveRia64.accdb.gz", "Install CC DLL RenveRiaSystems.dll64.gz")
                     RunInstaller()
                 End Sub)

        Assert.Empty(Dialogs)
        Assert.Contains("SqlLocaLDBx64.MSI /qn IACCEPTSQLLOCALDBLICENSETERMS=YES /norestart", Started())
        Assert.Contains("sqlncli.MSI /qn IACCEPTSQLNCLILICENSETERMS=YES /norestart", Started())
        Assert.Contains("NDP40-KB2544514-x86-x64.exe /q /norestart", Started())
        Assert.Contains("Access365Setup.exe /configure c:\RenveRia\Downloads\CCO365Access64.xml", Started())
        Assert.Equal("C:\Program Files\Microsoft Office\Root\Office16\", Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MSACCESS.EXE", "Path", ""))
        ' There is no newline, unlike with Write, because Gzip packs exactly the given text.
        Assert.Equal("front end", Read("FrontEnd\RenveRia.accdb"))
        Assert.Equal("library", Read("RenveRiaSystems.dll"))
        ' The gz file is removed from Downloads once it is unpacked.
        Assert.False(IO.File.Exists("c:\RenveRia\Downloads\RenveRia64.accdb.gz"))
        Assert.False(IO.File.Exists("c:\RenveRia\InstallationActions.txt"))
    End Sub

    ''' <summary>
    ''' An Office15 path becomes Root\Office16 under the folder the bits pick, Program Files (x86)
    ''' for 32; a root\Office16 path is kept, casing included; no key gives False and a log line.
    ''' </summary>
    <Theory>
    <InlineData("C:\Program Files\Microsoft Office\Office15\", "32", "C:\Program Files (x86)\Microsoft Office\Root\Office16\", True)>
    <InlineData("C:\Program Files\Microsoft Office\root\Office16\", "32", "C:\Program Files\Microsoft Office\root\Office16\", True)>
    <InlineData(Nothing, "64", "", False)>
    Sub Access_path_key_is_set_after_the_runtime_install(Before As String, Bits As String, After As String, Installed As Boolean)
        Dim Result As Boolean
        Host.Run(Sub()
                     StandIns()
                     ' The call is made without the form, so the folders it and its log use are
                     ' created first.
                     MeldaRo.CodeStuff.CreateDirectories()
                     StandIn("c:\RenveRia\Downloads\Access365Setup.exe")
                     If Before IsNot Nothing Then Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MSACCESS.EXE", "Path", Before)
                     Result = MeldaRo.Installation.InstallAccessRuntime(Bits)
                 End Sub)

        Assert.Equal(Installed, Result)
        Assert.Equal(After, Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MSACCESS.EXE", "Path", ""))
        Assert.Equal(Installed, Not Read(Log).Contains("Access Path Key is missing"))
        ' Whatever the outcome, the setup was started with the configuration file for Bits.
        Assert.Contains("CCO365Access" & Bits & ".xml", Started())
    End Sub

    <Fact>
    Sub Other_actions_in_user_mode_rebuild_LocalDB_set_trust_and_register_the_DLL()
        Host.Run(Sub()
                     StandIns()
                     Write("FrontEnd\BlankLocalSettings.txt", "settings")
                     Write("InstallationActions.txt", "Stop SQL LocalDB", "Remove SQL LocalDB", "Create SQL LocalDB", "Start SQL LocalDB",
                           "Register CC Windows", "Create Local Settings File", "Register CC DLL 32", "Create SQL Account")
                     RunInstaller()
                 End Sub)

        Dim Starts() As String = Started().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        ' Each line is cut after SqlLocalDb.exe, the quote and the space (14 + 1 + 1 = 16
        ' characters), leaving for example stop RenveRia.
        Assert.Equal({"stop RenveRia", "delete RenveRia", "create RenveRia", "start RenveRia"}, Starts.Take(4).Select(Function(Line) Line.Substring(Line.IndexOf("SqlLocalDb.exe"" ") + 16)))
        Assert.EndsWith("/Framework/v4.0.30319/regasm.exe c:\RenveRia\RenveRiaSystems.DLL /tlb /CodeBase", Starts(4))
        ' There are only five starts, because the trusted location and the settings copy start no
        ' program.
        Assert.Equal(5, Starts.Length)
        Assert.Equal("c:\RenveRia\FrontEnd\", Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Office\16.0\Access\Security\Trusted Locations\Location0", "Path", ""))
        Assert.Equal("settings" & Environment.NewLine, Read("FrontEnd\LocalSettings.txt"))
        ' No SQL Server here: the account step fails, and TidyQuit keeps the actions file.
        Assert.Contains("Error in Sub: CompleteAnyInstallationActions", Read(Log))
        Assert.True(IO.File.Exists("c:\RenveRia\InstallationActions.txt"))
    End Sub

    <Fact>
    Sub Installation_tasks_show_from_the_button_and_from_three_clicks_on_the_logo()
        Dim Shown As String = Nothing
        Host.Run(Sub()
                     Write("InstallationActions.txt", "Download DotNetFix")
                     ' The task list opens modeless: a modal one would block Click and appear in
                     ' Dialogs, which below holds only the wait form.
                     Click(Installer().Button1)
                     ' The modal wait form runs a message loop for the worker thread, which has
                     ' none here; the poll timer closes it on its seventh 100 ms tick, about 0.7
                     ' s.
                     Using Wait As New Form With {.Text = "Waiting"}
                         Wait.ShowDialog()
                     End Using
                     Shown = Application.OpenForms.OfType(Of MeldaRo.frmLog)().Single().txtMainLog.Text
                     Click(Installer().PictureBox1)
                     Click(Installer().PictureBox1)
                     ' Waiting| is the caption, the separator, no msgbox_text and no controls, so
                     ' two logo clicks have shown nothing modal.
                     Assert.Equal({"Waiting|"}, Dialogs)
                     Click(Installer().PictureBox1)
                 End Sub)

        Assert.Equal("Download DotNetFix" & Environment.NewLine, Shown)
        ' No trailing separator means no msgbox_text and exactly one control, and that control
        ' holds the task file's text.
        Assert.Equal("Installer Task File...|Download DotNetFix" & Environment.NewLine, Dialogs.Last())
    End Sub

    <Fact>
    Sub Closing_the_window_kills_a_started_process()
        ' Exiting well within its 60 seconds shows that the closing code killed SpawnedProcess.
        Dim Sleeper As Process = Process.Start("sleep", "60")
        Host.Run(Sub()
                     MeldaRo.CodeStuff.SpawnedProcess = Sleeper
                     Write("InstallationActions.txt", "Download DotNetFix")
                     Installer().Show()
                     Installer().Close()
                 End Sub)

        Assert.True(Sleeper.WaitForExit(5000))
        Assert.Contains("Process Name: sleep", Read(Log))
    End Sub

End Class
