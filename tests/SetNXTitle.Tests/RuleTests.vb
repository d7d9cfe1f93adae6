Imports System.Reflection
Imports NXOpen
Imports NXOpen.UF
Imports SetNXTitle

''' <summary>The rules that the plug-in's titles rest on, in the plug-in's own private members.</summary>
Public Class RuleTests

    ''' <summary>
    ''' Each expected header ends with this text, joined to the field values by twelve spaces, as
    ''' every assertion below builds it.
    ''' </summary>
    Private Const Footer As String = "Header by CAD/CAM Anwendungstechnik"

    ''' <summary>
    ''' Sets the shared statics of SetHeader afresh for each test, since tests such as the
    ''' Teamcenter case and the root-folder case change them.
    ''' </summary>
    Public Sub New()
        SetHeader.sess = Session.GetSession
        SetHeader.ufs = UFSession.GetUFSession
        SetHeader.IsTCSession = False
        SetHeader.nxverslib = New NXVersions.VersLib(SetHeader.sess, SetHeader.ufs, NXOpen.UI.GetUI)
        ' Fills the private version pair so the shownxversionshort field gives "NX 12" without
        ' reading a real install.
        GetType(SetHeader).GetField("nxvers", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, New String() {"NX 12.0.2", "NX 12.0.2.9"})
    End Sub

    Private Shared Function CallPrivate(ByVal name As String, ByVal ParamArray args() As Object) As Object
        ' Overloads are picked by argument types, so a Nothing argument is typed as BasePart; this
        ' lets GetHeaderText(Nothing, vars) find its overload.
        Dim types() As Type = args.Select(Function(a) If(a Is Nothing, GetType(BasePart), a.GetType)).ToArray
        Return GetType(SetHeader).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static, Nothing, types, Nothing).Invoke(Nothing, args)
    End Function

    Private Shared Function ReadConfig(ByVal ParamArray lines() As String) As Dictionary(Of String, Integer)
        Dim cfg As String = Path.GetTempFileName
        File.WriteAllLines(cfg, lines)
        ' ReadConfig takes no arguments and reads the file named by the private cfg field, so the
        ' path must be set before the call.
        GetType(SetHeader).GetField("cfg", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, cfg)
        Return CallPrivate("ReadConfig")
    End Function

    Private Shared Function HeaderText(ByVal part As BasePart, ByVal ParamArray fields() As String) As String
        Dim vars As New Dictionary(Of String, Integer)
        For i As Integer = 0 To fields.Length - 1
            ' Each field gets its one-based position, e.g. {"showpartshort", "showpartfull"} gives
            ' 1 and 2; the header keeps fields in this order.
            vars.Add(fields(i), i + 1)
        Next
        Return CStr(CallPrivate("GetHeaderText", part, vars)).Trim
    End Function

    <Fact>
    Public Sub ReadConfigLineRules()
        ' Expected: lines starting with # are skipped, "name=value" without spaces and a
        ' non-numeric value are dropped, the later showdate wins with 3, delay 0 becomes 1,
        ' firstdelay 10 becomes 1000, and showtitle is added as 0.
        Dim vars = ReadConfig("# showapp = 5", " # showprocid = 4", "showpartfull=1", "showdate = 2", "showtime = x", "showdate" & vbTab & "=" & vbTab & "3 extra", "delay = 0", "firstdelay = 10")
        Assert.Equal({"showdate", "delay", "firstdelay", "showtitle"}, vars.Keys.ToArray)
        Assert.Equal({3, 1, 1000, 0}, vars.Values.ToArray)

        ' With usetimer set and no delays given, delay defaults to 1000 and firstdelay to 3000.
        vars = ReadConfig("usetimer = 1", "showtitle = 1")
        Assert.Equal(1000, vars("delay"))
        Assert.Equal(3000, vars("firstdelay"))
        Assert.Equal(1, vars("showtitle"))
    End Sub

    <Fact>
    Public Sub FieldsThatCannotApplyAreRemoved()
        Dim gear As String = NXHost.PartFile("gear_", "2024-01-10 10:00:00;NX 12.0.2.9")
        Dim fields() As String = {"showpartshort", "showpartfull", "showfilesize", "shownxversionshort"}
        Dim part As BasePart = Session.GetSession.Parts.Open(gear)
        ' All four fields apply to a saved part on disk: short name, full path, size and NX
        ' version.
        Assert.Equal(String.Join(Space(12), "gear_", gear, "32 Byte", "NX 12", Footer), HeaderText(part, fields))
        Assert.Equal(String.Join(Space(12), "NX 12", Footer), HeaderText(Nothing, fields))

        ' In a Teamcenter session the trailing underscore is cut from the short name and the path
        ' and size fields are left out.
        SetHeader.IsTCSession = True
        Assert.Equal(String.Join(Space(12), "gear", "NX 12", Footer), HeaderText(part, fields))
        SetHeader.IsTCSession = False

        File.Delete(gear)
        ' Once the file is gone only the size field drops out.
        Assert.Equal(String.Join(Space(12), "gear_", gear, "NX 12", Footer), HeaderText(part, fields))

        Session.GetSession.Parts.Close(part)
        ' A closed part is treated like no part, leaving only the version.
        Assert.Equal(String.Join(Space(12), "NX 12", Footer), HeaderText(part, fields))
    End Sub

    <Fact>
    Public Sub FileSizeUnits()
        Assert.Equal("500 Byte", CallPrivate("FileSizeVar", 500L))
        ' Sizes round up, e.g. 1048577 bytes is just over 1024 × 1024 and shows as 2 MB.
        Assert.Equal("2 KB", CallPrivate("FileSizeVar", 1536L))
        Assert.Equal("2 MB", CallPrivate("FileSizeVar", 1048577L))
        Assert.Equal("1 TB", CallPrivate("FileSizeVar", 1099511627776L))
        Assert.Equal("1 KB", CallPrivate("FileSizeKB", 1L))
        Assert.Equal("0 KB", CallPrivate("FileSizeKB", 0L))
    End Sub

    <Fact>
    Public Sub ApplicationNamesByModuleId()
        Assert.Equal("CAM", CallPrivate("GetApplicationName", 16))
        Assert.Equal("Modeling", CallPrivate("GetApplicationName", 40))
        Session.GetSession.SetApplication(4711, "UG_APP_OTHER")
        ' An unknown module id falls back to the name the session registered for it.
        Assert.Equal("UG_APP_OTHER", CallPrivate("GetApplicationName", 4711))
        ' Restores the Modeling application so later tests see the usual state.
        Session.GetSession.SetApplication(40, "UG_APP_MODELING")
    End Sub

    <Fact>
    Public Sub NXBINOfTheNewestInstallHoldsTheNXLibraries()
        Dim programs As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
        For Each nx As String In {"NX 12.0", "NX 11.0"}
            Directory.CreateDirectory(Path.Combine(programs, "Siemens", nx, "NXBIN", "managed"))
            File.WriteAllText(Path.Combine(programs, "Siemens", nx, "NXBIN", "ugraf.exe"), "")
        Next
        ' Only the newer install gets NXOpen.dll, so resolving it proves that folder was chosen.
        File.Copy(GetType(Session).Assembly.Location, Path.Combine(programs, "Siemens", "NX 12.0", "NXBIN", "managed", "NXOpen.dll"))
        ' At the first Startup, NX's folder is looked up before the version library exists.
        SetHeader.nxverslib = Nothing
        Environment.SetEnvironmentVariable("ProgramFiles", programs)
        SetHeader.ugrd = CallPrivate("GetRootDir")
        ' Clears the variable again so later tests read no fake folder.
        Environment.SetEnvironmentVariable("ProgramFiles", Nothing)
        Assert.Equal(Path.Combine(programs, "Siemens", "NX 12.0", "NXBIN"), SetHeader.ugrd)
        Assert.NotNull(SetHeader.resolver(Nothing, New ResolveEventArgs("NXOpen, Version=12.0.2.9, Culture=neutral, PublicKeyToken=null")))
    End Sub

    <Fact>
    Public Sub PartVersionOfTheNewestSave()
        Dim versions As NXVersions.VersLib = SetHeader.nxverslib
        Dim never As BasePart = Session.GetSession.Parts.NewPart(NXHost.PartFile("shaft"))
        ' A part never saved has version -1 and the header says so instead of a number.
        Assert.Equal(-1.0F, versions.GetPartVersion(never))
        Assert.Equal(String.Join(Space(12), "Part has not been saved yet.", Footer), HeaderText(never, "showpartversion"))
        Dim part As BasePart = Session.GetSession.Parts.Open(NXHost.PartFile("gear", "2024-05-01 10:00:00;NX 1980.0", "2023-01-01 10:00:00;NX 12.0.2.9"))
        ' The save with the newest date wins, not the highest or last-listed version.
        Assert.Equal(1980.0F, versions.GetPartVersion(part))
        Assert.Equal(12.0F, NXVersions.VersLib.SingleFromName("NX 12.0.2.9"))
        Assert.Equal(1980.0F, NXVersions.VersLib.SingleFromName("NX1980"))
        ' A name without a version number gives 0.
        Assert.Equal(0.0F, NXVersions.VersLib.SingleFromName("Program Files"))
        Assert.Empty(versions.GetNXVersionFromFile("/nonexistent/ugraf.exe"))
    End Sub

End Class
