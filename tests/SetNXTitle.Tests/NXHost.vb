''' <summary>
''' Runs the plug-in the way NX runs it: in the stand-in host stubs/ugraf, with a cfg beside the
''' plug-in, commands on standard input, and the session log read back.
''' </summary>
Friend Class NXHost
    Implements IDisposable

    Friend Shared ReadOnly Root As String = FindRoot()
    Friend Shared ReadOnly PluginDir As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly proc As Process
    Friend ReadOnly LogFile As String

    Friend Sub New(ByVal cfg As String, ByVal ParamArray parts() As String)
        WriteCfg(cfg)
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(Root, "stubs", "ugraf", "NXBIN", "ugraf.exe") & """ """ &
                                        Path.Combine(PluginDir, "SetNXTitle.exe") & """ " & String.Join(" ", parts)) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("UGII_BASE_DIR") = Path.Combine(Root, "stubs", "ugraf")
        proc = Process.Start(psi)
        LogFile = proc.StandardOutput.ReadLine
    End Sub

    Private Shared Function FindRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(dir, "stubs"))
            dir = Path.GetDirectoryName(dir)
        Loop
        Return dir
    End Function

    ''' <summary>Writes the cfg beside the plug-in, newer than the last one read; Nothing removes it.</summary>
    Friend Shared Sub WriteCfg(ByVal cfg As String)
        Dim file As String = Path.Combine(PluginDir, "SetNXTitle.cfg")
        IO.File.Delete(file)
        If cfg Is Nothing Then Return
        IO.File.WriteAllText(file, cfg)
        IO.File.SetLastWriteTime(file, Now.AddSeconds(1))
    End Sub

    Friend Sub Send(ByVal command As String)
        proc.StandardInput.WriteLine(command)
        proc.StandardInput.Flush()
    End Sub

    Friend Function Log() As String()
        If Not File.Exists(LogFile) Then Return New String() {}
        Using r As New StreamReader(New FileStream(LogFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return r.ReadToEnd.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    Friend Function Titles() As List(Of String)
        Return Log.Where(Function(l) l.Contains("New Title: ")).Select(Function(l) l.Substring(l.IndexOf("New Title: ") + 11).Split(ChrW(0))(0).Trim).ToList
    End Function

    ''' <summary>Waits up to 20 s for the count-th title and returns it, or Nothing.</summary>
    Friend Function WaitTitle(ByVal count As Integer) As String
        For i As Integer = 0 To 200
            Dim t As List(Of String) = Titles()
            If t.Count >= count Then Return t(count - 1)
            Threading.Thread.Sleep(100)
        Next
        Return Nothing
    End Function

    ''' <summary>The title that the window system shows for NX's main window.</summary>
    Friend Shared Function WindowTitles() As String
        Dim xw As Process = Process.Start(New ProcessStartInfo("xwininfo", "-root -tree") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Return xw.StandardOutput.ReadToEnd
    End Function

    Friend ReadOnly Property Id() As Integer
        Get
            Return proc.Id
        End Get
    End Property

    ''' <summary>Waits up to 20 s for a log line that holds the text.</summary>
    Friend Function WaitLog(ByVal text As String) As Boolean
        For i As Integer = 0 To 200
            If Log.Any(Function(l) l.Contains(text)) Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    ''' <summary>A part file in a new folder, with one "time;program" line a save event.</summary>
    Friend Shared Function PartFile(ByVal name As String, ByVal ParamArray history() As String) As String
        Dim dir As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
        Directory.CreateDirectory(dir)
        Dim file As String = Path.Combine(dir, name & ".prt")
        If history.Length > 0 Then IO.File.WriteAllLines(file, history)
        Return file
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Send("quit")
        If Not proc.WaitForExit(10000) Then proc.Kill()
        File.Delete(LogFile)
    End Sub

End Class
