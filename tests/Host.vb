<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the programs' own code the way they run it: on a thread of its own, so that Form1 is a new
''' default instance, in a new folder that holds the c:\RenveRia files, with a registry of the
''' tests' own, answering the dialogs that the code shows and keeping what they said.
''' </summary>
Friend Module Host

    Public ReadOnly Top As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Public Folder As String
    ''' <summary>Each dialog shown: its caption, a message box's text, then the text of its controls, joined by "|".</summary>
    Public ReadOnly Dialogs As New List(Of String)

    Sub New()
        Dim Store As String = IO.Path.Combine(IO.Path.GetTempPath(), "RenveRiaTests")
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", IO.Path.Combine(Store, "registry"))
        Environment.SetEnvironmentVariable("HOME", IO.Path.Combine(Store, "home"))
    End Sub

    ''' <summary>
    ''' Runs Body in a new folder, answering the dialogs in turn with Answers, then OK.
    ''' </summary>
    Sub Run(Body As Action, ParamArray Answers() As DialogResult)
        Folder = IO.Path.Combine(IO.Path.GetTempPath(), "RenveRiaTests", Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Environment.CurrentDirectory = Folder
        Dialogs.Clear()
        Web.Asked.Clear()
        For Each Root In {Microsoft.Win32.Registry.LocalMachine, Microsoft.Win32.Registry.CurrentUser, Microsoft.Win32.Registry.ClassesRoot}
            For Each Name In Root.GetSubKeyNames()
                Root.DeleteSubKeyTree(Name)
            Next
        Next
        MeldaRo.CodeStuff.TidyQuitCalled = False
        SolleVo.CodeStuff.TidyQuitCalled = False
        Dim Failure As Exception = Nothing
        Dim Worker As New Threading.Thread(
            Sub()
                Dim Pending As New Queue(Of DialogResult)(Answers)
                Dim Age As New Dictionary(Of Form, Integer)
                Dim Poll As New Timer With {.Interval = 100}
                AddHandler Poll.Tick,
                    Sub()
                        For Each Shown In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
                            Age(Shown) = If(Age.ContainsKey(Shown), Age(Shown), 0) + 1
                            If Age(Shown) < 7 Then Continue For
                            Dim Message As Reflection.FieldInfo = Shown.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                            Dialogs.Add(Shown.Text & "|" & If(Message Is Nothing, "", Message.GetValue(Shown) & "|") & String.Join("|", Shown.Controls.Cast(Of Control)().Select(Function(c) c.Text)))
                            Shown.DialogResult = If(Pending.Count > 0, Pending.Dequeue(), DialogResult.OK)
                        Next
                    End Sub
                Poll.Start()
                Try
                    Body()
                Catch ex As Exception
                    Failure = ex
                End Try
                Poll.Dispose()
            End Sub)
        Worker.SetApartmentState(Threading.ApartmentState.STA)
        Worker.Start()
        Assert.True(Worker.Join(120000), "The program did not finish.")
        If Failure IsNot Nothing Then Throw New Exception(Failure.Message, Failure)
    End Sub

    ''' <summary>Reads a c:\RenveRia file of the run, "" when it is missing.</summary>
    Function Read(Name As String) As String
        Dim Path As String = IO.Path.Combine(Folder, "c:\RenveRia\" & Name)
        Return If(IO.File.Exists(Path), IO.File.ReadAllText(Path), "")
    End Function

    ''' <summary>Writes a c:\RenveRia file of the run, one line for each of Lines.</summary>
    Sub Write(Name As String, ParamArray Lines() As String)
        IO.File.WriteAllLines(IO.Path.Combine(Folder, "c:\RenveRia\" & Name), Lines)
    End Sub

    ''' <summary>
    ''' Runs stubs/start for the run folder with Arguments and returns the started script.
    ''' </summary>
    Function Start(ParamArray Arguments() As String) As Process
        Dim Info As New ProcessStartInfo("bash", String.Join(" ", {IO.Path.Combine(Top, "stubs", "start"), Folder}.Concat(Arguments).Select(Function(a) """" & a & """")))
        Info.UseShellExecute = False
        Return Process.Start(Info)
    End Function

    ''' <summary>
    ''' Lays out the stand-ins in the run folder with stubs/start and names the regasm stand-ins in
    ''' this process's registry, as .NET 4's install path.
    ''' </summary>
    Sub StandIns()
        Start().WaitForExit()
        Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Microsoft\NET Framework Setup\NDP\v4\Full", "InstallPath", Folder & "/Windows/Microsoft.NET/Framework/v4.0.30319/")
    End Sub

    ''' <summary>Puts a copy of the stand-in at Name in the run folder.</summary>
    Sub StandIn(Name As String)
        IO.File.Copy(IO.Path.Combine(Top, "stubs", "StandIn", "bin", "Debug", "net48", "StandIn.exe"), IO.Path.Combine(Folder, Name))
    End Sub

    ''' <summary>What the stand-ins recorded of their starts, "" before any.</summary>
    Function Started() As String
        Dim Path As String = IO.Path.Combine(Folder, "StartedPrograms.txt")
        Return If(IO.File.Exists(Path), IO.File.ReadAllText(Path), "")
    End Function

    ''' <summary>Waits until the run's log holds Text; False after a minute.</summary>
    Function WaitForLog(Text As String) As Boolean
        For i = 1 To 600
            If Read("Update\Logs\InstallLog.txt").Contains(Text) Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    ''' <summary>The launcher's Form1, the default instance that its modules write to.</summary>
    Function Launcher() As SolleVo.Form1
        Return SolleVo.My.MyProject.Forms.Form1
    End Function

    ''' <summary>The installer's Form1, the default instance that its modules write to.</summary>
    Function Installer() As MeldaRo.Form1
        Return MeldaRo.My.MyProject.Forms.Form1
    End Function

    ''' <summary>Clicks a control, as the user would.</summary>
    Sub Click(Target As Control)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Target, {EventArgs.Empty})
    End Sub

End Module
