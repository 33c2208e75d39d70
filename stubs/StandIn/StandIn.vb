' Plain stand-in for the Windows programs that the two programs start: regasm.exe, SqlLocalDb.exe,
' MSACCESS.EXE and the installers that the installer downloads (the MSIs, the .NET fix and the
' Access setup). It does none of their work: it appends the path it was started from and its
' arguments, as one line, to StartedPrograms.txt in the current folder and exits 0.
Module StandIn

    Sub Main(Args() As String)
        IO.File.AppendAllText("StartedPrograms.txt", Reflection.Assembly.GetEntryAssembly().Location & " " & String.Join(" ", Args) & vbLf)
    End Sub

End Module
