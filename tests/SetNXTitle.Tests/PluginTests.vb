''' <summary>What the plug-in does, run in the stand-in NX host as NX runs it.</summary>
Public Class PluginTests

    ''' <summary>
    ''' Every expected title ends with this footer.
    ''' </summary>
    Private Const Footer As String = "Header by CAD/CAM Anwendungstechnik"
    ''' <summary>
    ''' One history line, "time;program": 19 characters of time, a semicolon and 11 of program, 31
    ''' in all.
    ''' </summary>
    Private Const Saved As String = "2024-01-10 10:00:00;NX 12.0.2.9"
    Private Const Fast As String = "showtitle = 1" & vbLf & "writelog = 1" & vbLf & "firstdelay = 1000" & vbLf

    ''' <summary>
    ''' Joins fields with 12 spaces and appends the footer: Title("gear") is "gear", 12 spaces, then
    ''' the footer; Title() is the footer alone.
    ''' </summary>
    Private Shared Function Title(ByVal ParamArray fields() As String) As String
        Return String.Join(Space(12), fields.Concat({Footer}))
    End Function

    <Fact>
    Public Sub StartupWithoutCfgWritesTheDefaultTitle()
        Using nx As New NXHost(Nothing, NXHost.PartFile("gear", Saved))
            Assert.Equal(Title("Version: NX 12.0.2.9", "Part: gear"), nx.WaitTitle(1))
            Assert.Contains(nx.Log, Function(l) l.Contains("not found, using Default Settings."))
            ' xwininfo prints window names in double quotes, so the leading quote checks that the
            ' whole window name starts with this title.
            Assert.Contains("""" & Title("Version: NX 12.0.2.9", "Part: gear"), NXHost.WindowTitles)
        End Using
    End Sub

    <Fact>
    Public Sub CfgChoosesFieldsAndTheirOrder()
        Dim gear As String = NXHost.PartFile("gear", Saved)
        ' Each number is a field's place in the title, and 0 hides a field; showpartshort is
        ' hidden, so the eight fields appear in the order 1 to 8.
        Dim cfg As String = Fast & "showpartfull = 1" & vbLf & "showapp = 2" & vbLf & "shownxversionshort = 3" & vbLf & "showprocid = 4" & vbLf &
            "showfilesize = 5" & vbLf & "showfilesizekb = 6" & vbLf & "showdate = 7" & vbLf & "showtime = 8" & vbLf & "showpartshort = 0" & vbLf
        Using nx As New NXHost(cfg, gear)
            Dim written As Date = File.GetLastWriteTime(gear)
            ' The file holds Saved plus a newline, 32 bytes on Linux, and the test expects 1 KB
            ' for those 32 bytes; the date and time come from the file's last write time.
            Assert.Equal(Title(gear, "Modeling", "NX 12", nx.Id.ToString, "32 Byte", "1 KB", written.ToShortDateString, written.ToShortTimeString), nx.WaitTitle(1))
        End Using
    End Sub

    <Fact>
    Public Sub PartEventsRewriteTheTitle()
        Dim gear As String = NXHost.PartFile("gear", Saved)
        Dim shaft As String = NXHost.PartFile("shaft")
        Using nx As New NXHost(Fast & "showpartshort = 1" & vbLf)
            ' With no part open, the title is the footer alone.
            Assert.Equal(Title(), nx.WaitTitle(1))
            nx.Send("new " & shaft)
            Assert.Equal(Title("shaft"), nx.WaitTitle(2))
            nx.Send("open " & gear)
            Assert.Equal(Title("gear"), nx.WaitTitle(3))
            nx.Send("saveas " & Path.Combine(Path.GetDirectoryName(gear), "gear2.prt"))
            Assert.Equal(Title("gear2"), nx.WaitTitle(4))
            nx.Send("save")
            ' A save leaves the name unchanged, but the title is still written again, so it is
            ' counted as the fifth.
            Assert.Equal(Title("gear2"), nx.WaitTitle(5))
            nx.Send("work " & shaft)
            Assert.Equal(Title("shaft"), nx.WaitTitle(6))
            nx.Send("close")
            ' Open parts are shaft, then gear2; closing shaft leaves gear2, which is the last open
            ' part, as the work part.
            Assert.Equal(Title("gear2"), nx.WaitTitle(7))
        End Using
    End Sub

    <Fact>
    Public Sub UtilityDialogVisibleAgainRewritesTheTitle()
        Using nx As New NXHost(Fast & "showpartshort = 1" & vbLf, NXHost.PartFile("gear", Saved))
            Assert.Equal(Title("gear"), nx.WaitTitle(1))
            nx.Send("dialog")
            ' The dialog command raises the visibility handler with True, and the same title is
            ' written a second time.
            Assert.Equal(Title("gear"), nx.WaitTitle(2))
        End Using
    End Sub

    <Fact>
    Public Sub TimerModeRewritesTheTitleWithoutEvents()
        Using nx As New NXHost("showtitle = 1" & vbLf & "writelog = 1" & vbLf & "usetimer = 1" & vbLf & "delay = 300" & vbLf & "showpartshort = 1" & vbLf)
            Assert.True(nx.WaitLog("Using Timer"))
            Assert.Equal(Title(), nx.WaitTitle(1))
            nx.Send("new " & NXHost.PartFile("shaft"))
            ' In timer mode, titles keep coming without events, so the count is taken after the
            ' command and the test waits for three more titles.
            Dim count As Integer = nx.Titles.Count
            Assert.Equal(Title("shaft"), nx.WaitTitle(count + 3))
            Assert.DoesNotContain(nx.Log, Function(l) l.Contains("Using EventHandler"))
        End Using
    End Sub

    <Fact>
    Public Sub ChangedCfgIsPickedUp()
        Dim gear As String = NXHost.PartFile("gear", Saved)
        Using nx As New NXHost(Fast & "showpartshort = 1" & vbLf, gear)
            Assert.Equal(Title("gear"), nx.WaitTitle(1))
            ' WriteCfg dates the new cfg one second ahead, so it counts as newer; the next dialog
            ' event must pick it up and add the full path.
            NXHost.WriteCfg(Fast & "showpartshort = 1" & vbLf & "showpartfull = 2" & vbLf)
            nx.Send("dialog")
            Assert.Equal(Title("gear", gear), nx.WaitTitle(2))

            NXHost.WriteCfg("showtitle = 0" & vbLf & "writelog = 1" & vbLf)
            nx.Send("dialog")
            Dim restored As Boolean = False
            For i As Integer = 0 To 100
                ' With showtitle 0, no title line is logged, so the window name is polled for up
                ' to about 10 s.
                restored = NXHost.WindowTitles.Contains("""NX 12.0.2 - Modeling""")
                If restored Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.True(restored)

            NXHost.WriteCfg(Fast & "usetimer = 1" & vbLf & "delay = 300" & vbLf & "showpartshort = 1" & vbLf)
            nx.Send("dialog")
            Assert.True(nx.WaitLog("Using Timer"))
        End Using
    End Sub

    <Fact>
    Public Sub ApplicationChangeRewritesTheTitle()
        Using nx As New NXHost(Fast & "applicationinterval = 300" & vbLf & "showapp = 1" & vbLf, NXHost.PartFile("gear", Saved))
            Assert.Equal(Title("Modeling"), nx.WaitTitle(1))
            ' SetApplication changes ApplicationModule, which AskApplicationModule reports, so the
            ' title changes from Modeling to CAM.
            nx.Send("app 16 UG_APP_MANUFACTURING")
            Assert.Equal(Title("CAM"), nx.WaitTitle(2))
        End Using
    End Sub

    <Fact>
    Public Sub PartVersionShowsTheLastSave()
        Using nx As New NXHost(Fast & "showitemtitle = 1" & vbLf & "showpartversion = 1" & vbLf, NXHost.PartFile("gear", "2023-01-01 10:00:00;NX 1980.0", Saved))
            Assert.Equal(Title("Last saved in: NX 12"), nx.WaitTitle(1))
            nx.Send("new " & NXHost.PartFile("shaft"))
            ' The new part has no history, so GetPartVersion returns -1.
            Assert.Equal(Title("Part has not been saved yet."), nx.WaitTitle(2))
            nx.Send("save")
            Assert.Equal(Title("Last saved in: NX 12"), nx.WaitTitle(3))
        End Using
    End Sub

    <Fact>
    Public Sub GetUnloadOptionAnswersTheHost()
        Using nx As New NXHost(Nothing)
            ' The host logs what CallEntry got from the plug-in's GetUnloadOption before Startup
            ' runs.
            Assert.True(nx.WaitLog("GetUnloadOption returned 3"))
        End Using
    End Sub

    <Fact>
    Public Sub Test4UnexpectedUsageScansTheLogTail()
        ' This runs in the test process against the stub session, whose LogFile is a temp syslog
        ' named for this process id.
        SetNXTitle.SetHeader.sess = NXOpen.Session.GetSession
        Dim log As NXOpen.LogFile = NXOpen.Session.GetSession.LogFile
        log.WriteLine(New String("x"c, 2000))
        ' A 2000-character filler line alone gives an empty result; once the text is appended
        ' after it, the result is no longer empty.
        Assert.Empty(SetNXTitle.SetHeader.Test4UnexpectedUsage())
        log.WriteLine("Unexpected usage of a variable")
        Assert.NotEmpty(SetNXTitle.SetHeader.Test4UnexpectedUsage())
    End Sub

End Class
