' Keeps the NX main window title set to a configurable header built from the work part, the NX
' version, file data and the current application. Startup picks the session objects, reads the
' .cfg file next to the assembly into cfgvars, and finds the NX process and window handle. In the
' NX-hosted build without usetimer it then registers part events and a utility-function visibility
' handler; otherwise only the configured timers drive updates. Every trigger ends in the one-shot
' hdrtmr, whose tick runs SetHeaderLine, which composes the text with GetHeaderText and writes it
' through SetWindowText. CheckConfig rereads the file when its write time moves forward, and
' RestartProcessing reruns Startup when usetimer changes; with showtitle at 0 the title is reset
' to version and application name instead.
Imports NXOpen.UF
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text

Module SetHeader

    ''' <summary>
    ''' Session objects used by every method; Startup fills them from the debug form in the x86
    ''' build and from the running NX session otherwise.
    ''' </summary>
    Public sess As NXOpen.Session
    Public ufs As UFSession
    Public nxui As NXOpen.UI
    ''' <summary>
    ''' Set by IsUgmanagerActive, or forced True by the forcetc config key; when True the header
    ''' reads Parts.Work instead of the base work part and drops path, date, time and size fields.
    ''' </summary>
    Public IsTCSession As Boolean
    ''' <summary>
    ''' These two flags record whether the session returns a CAE or a CAM session object; Startup
    ''' sets them again on each run.
    ''' </summary>
    Public IsCAESession As Boolean
    Public IsCAMSession As Boolean

    ''' <summary>
    ''' Processor architecture of this assembly; X86 marks the debug host build, where session
    ''' objects come from frm_debug, window titles are never written and no part events are
    ''' registered.
    ''' </summary>
    Private pa As Reflection.ProcessorArchitecture

    ''' <summary>
    ''' Registration ids returned by the NX part event API; -1 means not registered, which
    ''' RestartProcessing relies on to skip removal.
    ''' </summary>
    Private PartCreatedHandler_ID As Integer
    Private PartRenamedHandler_ID As Integer
    Private WorkPartChangedHandler_ID As Integer
    Private WorkPartSavedHandler_ID As Integer
    Private PartClosedHandler_ID As Integer

    ''' <summary>
    ''' Id of the utility function visibility handler, -1 until UtilityFunctionStart registers it.
    ''' </summary>
    Private ufvhndlid As Integer

    ''' <summary>
    ''' Gates every Write2SessionLog call; ReadConfig sets it from the writelog key, and some error
    ''' paths force it on.
    ''' </summary>
    Private writelog As Boolean

    ''' <summary>
    ''' usetimer selects polling through tmr instead of part events, delay is that poll interval in
    ''' milliseconds, and forcetc treats the session as managed without asking NX.
    ''' </summary>
    Private usetimer As Boolean
    Private forcetc As Boolean
    Private delay As Integer
    ''' <summary>
    ''' Fixed en-US culture so the part version prints with a dot as decimal separator on any
    ''' locale.
    ''' </summary>
    Private nxci As System.Globalization.CultureInfo
    Private ufver As Integer

    ''' <summary>
    ''' NX process found by GetNXProcess; it can be Nothing when no single candidate is found, and
    ''' the process id field then only logs an error.
    ''' </summary>
    Public NXProc As Process
    ''' <summary>
    ''' Version strings from VersLib: index 0 feeds the short version and the reset title, index 1
    ''' the full version.
    ''' </summary>
    Private nxvers() As String
    ''' <summary>
    ''' NX binary directory; resolver loads the NXOpen assemblies from its managed subfolder. Once
    ''' set it is kept when a later Startup finds no environment variable.
    ''' </summary>
    Public ugrd As String


    ''' <summary>
    ''' Path of the configuration file: this assembly's location with the extension changed to cfg,
    ''' e.g. X.dll gives X.cfg.
    ''' </summary>
    Private cfg As String
    ''' <summary>
    ''' Parsed name=integer settings. ReadConfig always supplies delay, firstdelay and showtitle,
    ''' whether the file exists or not, so those keys are indexed without checks everywhere.
    ''' </summary>
    Private cfgvars As Dictionary(Of String, Integer)
    ''' <summary>
    ''' Last write time of the file when it was last read successfully; CheckConfig reloads when the
    ''' file is newer. It stays Date.MinValue while no file has been read, so a file created later
    ''' is picked up at the next check.
    ''' </summary>
    Private cfgdate As Date

    ''' <summary>
    ''' Main NX window handle; 0 until GetNXWindowHandle finds it.
    ''' </summary>
    Private nxwinhndl As Long

    ''' <summary>
    ''' Callback signature for EnumThreadWindows; returning True continues the enumeration.
    ''' </summary>
    Private Delegate Function EnumWindowsCallback(ByVal hWnd As Integer, ByVal lParam As Integer) As Boolean

    ''' <summary>
    ''' Polling timer used when usetimer is set; each tick checks the config and queues a header
    ''' update.
    ''' </summary>
    Private WithEvents tmr As Timer
    ''' <summary>
    ''' One-shot timer: its tick runs SetHeaderLine, which disposes it, so starting a new hdrtmr is
    ''' how any trigger asks for a delayed title update.
    ''' </summary>
    Private WithEvents hdrtmr As Timer
    ''' <summary>
    ''' One-shot timers: ufvtmr registers the visibility handler after one second, and hwndtmr looks
    ''' up the window handle after one second.
    ''' </summary>
    Private WithEvents ufvtmr As Timer
    Private WithEvents hwndtmr As Timer
    ''' <summary>
    ''' Polls the current application module every applicationinterval milliseconds and refreshes
    ''' the title when the module changes.
    ''' </summary>
    Private WithEvents titletmr As Timer

    ''' <summary>
    ''' Last header composed by SetHeaderLine.
    ''' </summary>
    Private headerline As String

    Private appinterval As Integer
    ''' <summary>
    ''' Application module id seen at the last check; titleTmrTick compares the current module
    ''' against it.
    ''' </summary>
    Private appid As Integer
    ''' <summary>
    ''' Version helper; its logmsg event is routed to the NX log by logfromversions.
    ''' </summary>
    Public WithEvents nxverslib As NXVersions.VersLib
    ''' <summary>
    ''' Filled by GetWindowHandle during EnumThreadWindows and read by Wait4UIbyThd.
    ''' </summary>
    Private allhandles As List(Of Integer)

    'NXOpen External Program System Status options
    Enum ObjectStatus
        ''' <summary>
        ''' IsAlive stores the result of ufs.Obj.AskStatus directly in this type; None is used when
        ''' no status could be determined.
        ''' </summary>
        None = -1
        Deleted = 0
        Temporary = 1
        Condemned = 2
        Alive = 3
    End Enum


    ''' <summary>
    ''' Size of the text buffers passed to GetWindowText and GetClassName, and also the maximum
    ''' length of a composed header.
    ''' </summary>
    Private Const StringBufferLength As Integer = 255
    ''' <summary>
    ''' GetWindow and GetWindowLong selectors used by the window test in Wait4UIbyThd.
    ''' </summary>
    Private Const GW_OWNER As Integer = 4
    Private Const GW_CHILD As Integer = 5
    Private Const GWL_EXSTYLE As Integer = -20

    ''' <summary>
    ''' ANSI user32 imports; callers pass preallocated strings of StringBufferLength spaces, which
    ''' the API fills in place.
    ''' </summary>
    Private Declare Function GetWindowText Lib "user32.dll" Alias "GetWindowTextA" (ByVal hwnd As Long, ByVal lpString As String, ByVal cch As Long) As Long
    Private Declare Function SetWindowText Lib "user32.dll" Alias "SetWindowTextA" (ByVal hwnd As Long, ByVal lpString As String) As Long
    Private Declare Function GetParent Lib "user32.dll" Alias "GetParent" (ByVal hwnd As Long) As Long
    Private Declare Function GetWindowThreadProcessId Lib "user32.dll" Alias "GetWindowThreadProcessId" (ByVal hwnd As Long, ByRef lpdwProcessId As Long) As Long
    Private Declare Function IsWindowVisible Lib "user32.dll" Alias "IsWindowVisible" (ByVal hwnd As Long) As Boolean
    Private Declare Function EnumThreadWindows Lib "user32.dll" Alias "EnumThreadWindows" (ByVal dwThreadId As Integer, ByVal callback As EnumWindowsCallback, ByVal lParam As Integer) As Boolean
    Private Declare Function GetClassName Lib "user32" Alias "GetClassNameA" (ByVal hwnd As Long, ByVal lpClassName As String, ByVal nMaxCount As Long) As Integer
    Public Declare Function GetWindow Lib "user32.dll" Alias "GetWindow" (ByVal hwnd As Long, ByVal wCmd As Integer) As Integer
    Public Declare Function GetWindowLong Lib "user32.dll" Alias "GetWindowLongA" (ByVal hwnd As Long, ByVal nIndex As Integer) As Integer

    '*************************************************************
    'Name: Startup
    'Version: 1.0.0.0 
    'Description:
    'Initializes the program Environment. 
    '()
    '
    '*************************************************************
    Public Function Startup() As Integer

        ' Initialize the NX Open API environment
        '-------------------------------------------------------
        Dim result As Integer

        Dim thisasm As System.Reflection.Assembly
        Dim activeorigin As String
        Dim envname As String
        Dim thd As System.Threading.Thread
        Dim args(0 To 1) As Object

        ' The architecture of this assembly decides the mode for everything below: X86 is the
        ' debug host, anything else runs inside NX.
        thisasm = System.Reflection.Assembly.GetAssembly(GetType(SetHeader))
        pa = thisasm.GetName().ProcessorArchitecture
        If pa = System.Reflection.ProcessorArchitecture.X86 Then
            ' In the debug build the session objects are created by frm_debug and only borrowed
            ' here.
            sess = frm_debug.sess
            ufs = frm_debug.ufs
            nxui = frm_debug.nxui
        Else
            sess = NXOpen.Session.GetSession
            ufs = UFSession.GetUFSession
            nxui = NXOpen.UI.GetUI
        End If

        ' Try to get UGII_BASE_DIR and use it for the resolver
        '-------------------------------------------------------
        envname = "UGII_BASE_DIR"
        ' The session's UGII_BASE_DIR gives ugrd as its NXBIN subfolder, e.g. a base of C:\NX
        ' gives C:\NX\NXBIN.
        activeorigin = sess.GetEnvironmentVariableValue(envname)
        If Not activeorigin Is Nothing AndAlso IO.Directory.Exists(activeorigin) Then
            ugrd = IO.Path.Combine(activeorigin, "NXBIN")
        End If
        ' Without a usable variable GetRootDir supplies the directory; it always returns a path,
        ' since its last fallback is the current directory.
        If ugrd Is Nothing Then
            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Missing Environment Variable " & envname, True)
            ugrd = GetRootDir()
            If Not ugrd Is Nothing AndAlso IO.Directory.Exists(ugrd) Then
                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Using Directory " & ugrd & " as " & envname, True)
            End If
        Else
            If Not IO.Directory.Exists(ugrd) Then
                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Environment Variable """ & envname & """ is not a Directory.", True)
            End If
        End If

        ' Add an AssemblyResolve handler
        '-------------------------------------------------------
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf resolver

        ' Try to read configuration file
        '-------------------------------------------------------
        cfg = IO.Path.ChangeExtension(thisasm.Location, "cfg")

        ' Must follow the cfg assignment, since ReadConfig reads that path. The resolver is
        ' registered just before, so StartVersLib can get NXVersions from the embedded resources.
        cfgvars = ReadConfig()
        ' Since ReadConfig guarantees a delay of at least 1, delay here ends up as the configured
        ' value, or 1000 when usetimer is set without a delay key.
        If cfgvars.ContainsKey("usetimer") AndAlso cfgvars("usetimer") > 0 Then
            usetimer = True
            delay = 1000
            If cfgvars.ContainsKey("delay") AndAlso cfgvars("delay") > 0 Then
                delay = cfgvars("delay")
            End If
            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Display Delay is " & delay & " Milliseconds.", True)
        End If


        nxci = System.Globalization.CultureInfo.GetCultureInfo("en-US")

        ' Get NX Process
        '-------------------------------------------------------
        NXProc = GetNXProcess()
        ' NXProc can be Nothing, and the log line then carries only the method name.
        Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & If(NXProc Is Nothing, "", "NXProcess Id " & NXProc.Id), True)

        ' Determine if Session is TC managed
        '-------------------------------------------------------
        If Not forcetc Then
            ' With forcetc set the query is skipped, so IsTCSession stays True as ReadConfig set
            ' it.
            ufs.Uf.IsUgmanagerActive(IsTCSession)
        End If

        ' Determine if Session is CAM or CAE managed
        '-------------------------------------------------------
        IsCAMSession = Not (sess.CAMSession Is Nothing)
        IsCAESession = Not (sess.CaeSession Is Nothing)

        Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & If(IsTCSession, "TCSession", "Native Session"), True)

        ' get nxwinhndl
        '-------------------------------------------------------
        nxwinhndl = 0
        ' nxwinhndl was just cleared, and HwndTmrTick looks it up again one second later, blocking
        ' until NX reports a handle; a restart therefore finds the window anew.
        hwndtmr = New Timer()
        hwndtmr.Interval = 1000
        hwndtmr.Start()

        ' if set, start timer
        '-------------------------------------------------------
        If usetimer Then
            ' Polling timer: every delay milliseconds TimerTick checks the config and queues a
            ' header update.
            tmr = New System.Windows.Forms.Timer()
            tmr.Interval = delay
            tmr.Start()
            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Using Timer", True)
        End If
        ' Application polling is independent of the event or timer choice. appid is primed with
        ' the current module, so the first tick updates only on a real change or a config reload.
        If cfgvars.ContainsKey("applicationinterval") AndAlso cfgvars("applicationinterval") > 0 Then
            titletmr = New Timer()
            titletmr.Interval = cfgvars("applicationinterval")
            titletmr.Start()
            ufs.UF.AskApplicationModule(appid)
        End If

        ' Initialize library to read nx versions
        StartVersLib()


        ' Initialize global EventHandlers
        '-------------------------------------------------------
        ufvhndlid = -1
        ' All ids start at -1, so RestartProcessing removes only the handlers that this run
        ' registered.
        SetHeader.PartCreatedHandler_ID = -1
        SetHeader.PartRenamedHandler_ID = -1
        SetHeader.WorkPartChangedHandler_ID = -1
        SetHeader.WorkPartSavedHandler_ID = -1
        SetHeader.PartClosedHandler_ID = -1
        ' Part events are used only in the NX-hosted build without usetimer; in x86 or timer mode
        ' these handlers stay unregistered and their ids stay -1.
        If pa <> Reflection.ProcessorArchitecture.X86 AndAlso usetimer = False Then


            ' Registers the event handler for NX native mode.
            ' The event handler is run when a part is created from the
            ' File > New command.
            '-------------------------------------------------------
            SetHeader.PartCreatedHandler_ID = sess.Parts.AddPartCreatedHandler(AddressOf PartCreatedRenamedSaved)
            ' Registers the event handler for NX native mode.
            ' The event handler is run when a part is renamed.
            '-------------------------------------------------------
            SetHeader.PartRenamedHandler_ID = sess.Parts.AddPartRenamedHandler(AddressOf PartCreatedRenamedSaved)
            ' Registers the event handler for NX native mode.
            ' The event handler is run when the WorkPart is changed.
            '-------------------------------------------------------
            SetHeader.WorkPartChangedHandler_ID = sess.Parts.AddWorkPartChangedHandler(AddressOf WorkPartChangedClosed)
            ' Registers the event handler for NX native mode.
            ' The event handler is run when the WorkPart is saved.
            '-------------------------------------------------------
            SetHeader.WorkPartSavedHandler_ID = sess.Parts.AddPartSavedHandler(AddressOf PartCreatedRenamedSaved)
            ' Registers the event handler for NX native mode.
            ' The event handler is run when the WorkPart is closed.
            '-------------------------------------------------------
            SetHeader.PartClosedHandler_ID = sess.Parts.AddPartClosedHandler(AddressOf WorkPartChangedClosed)

            ' Adding UF Handler
            '-------------------------------------------------------
            ufvtmr = New Timer()
            ' The visibility handler is not registered here but one second later, by
            ' UtilityFunctionTimerTick.
            ufvtmr.Interval = 1000
            ufvtmr.Start()

            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Using EventHandler", True)

            ' Set Header at startup
            '-------------------------------------------------------
            If cfgvars("showtitle") > 0 Then
                ' Any earlier header timer is disposed first, so a restart does not leave two
                ' pending updates.
                If Not hdrtmr Is Nothing Then hdrtmr.Dispose()
                hdrtmr = New Timer()
                ' firstdelay is at least 1000 ms, since ReadConfig clamps it.
                hdrtmr.Interval = cfgvars("firstdelay")

                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "At " & Now.ToString("HH:mm:ss") & ":" & Now.Millisecond.ToString & " First Delay set to " & hdrtmr.Interval & " Milliseconds.", True)
                hdrtmr.Start()
            End If
        End If


        ' Show splash screen
        '-------------------------------------------------------
        If My.Computer.Name.ToUpper <> "DEVHOST.EXAMPLE" Then
            ' The splash runs on its own STA thread because it is a Windows Form, and it is
            ' skipped on one specific machine name. Its arguments are the fade step count (200)
            ' and the hold time (2500 ms).
            thd = New System.Threading.Thread(AddressOf show_splash)
            args(0) = 200
            args(1) = 2500
            thd.SetApartmentState(System.Threading.ApartmentState.STA)
            thd.Start(args)
            ' Startup waits for the splash: a 2500 ms sleep, then Join until the fade ends, then
            ' 200 ms more.
            System.Threading.Thread.Sleep(2500)
            thd.Join()
            System.Threading.Thread.Sleep(200)
        End If

        Return result


    End Function
    ''' <summary>
    ''' Creates the version helper, writes the messages it buffered (GetPreLogs) to the NX log, and
    ''' reads the NX version strings into nxvers, passing Nothing as the file argument.
    ''' </summary>
    Private Sub StartVersLib()

        nxverslib = New NXVersions.VersLib(sess, ufs, nxui)


        ' Get Logmessages from VersLib and write them to NX Log
        Dim prelogs() As String = nxverslib.GetPreLogs()
        Dim prelog As String
        For Each prelog In prelogs
            Write2SessionLog(prelog, True)
        Next

        ' Get NX Version
        '-------------------------------------------------------
        nxvers = nxverslib.GetNXVersionFromFile(Nothing)

    End Sub

    ''' <summary>
    ''' Parses cfg into a name-to-integer map and normalises it. Without the file it returns a fixed
    ''' default set and turns logging on; with the file it retries reads that fail, keeps lines of
    ''' the form name = integer, and fills in delay, firstdelay and showtitle. As side effects it
    ''' sets writelog, forcetc and possibly IsTCSession, so every reload changes those fields.
    ''' </summary>
    Private Function ReadConfig() As Dictionary(Of String, Integer)

        Dim intval As Integer
        Dim kvarr() As String
        Dim lines As String()

        Dim cfgvar As New Dictionary(Of String, Integer)()

        ' Missing file: the defaults show the full NX version first and the short part name
        ' second, with item labels on; there is no usetimer key, so event mode applies.
        If Not IO.File.Exists(cfg) Then
            writelog = True
            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Configuration File " & cfg & " not found, using Default Settings.", True)

            cfgvar = New Dictionary(Of String, Integer)
            cfgvar.Add("showtitle", 1)
            cfgvar.Add("delay", 200)
            cfgvar.Add("firstdelay", 3000)
            cfgvar.Add("writelog", 1)
            cfgvar.Add("showitemtitle", 1)
            cfgvar.Add("shownxversionfull", 1)
            cfgvar.Add("showpartshort", 2)

            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Display Delay is " & cfgvar("delay") & " Milliseconds.", True)

            Return cfgvar
        End If
        ' Up to 100 attempts, 100 ms apart, while reading raises IOException, such as a sharing
        ' violation; after that lines stays empty and only the defaults below apply. Other
        ' exceptions propagate to the caller.
        Dim i As Integer = 0
        lines = New String() {}
        Do
            i += 1
            Try
                lines = IO.File.ReadAllLines(cfg)
                ' cfgdate is updated only after a successful read, so a file that could not be
                ' read is tried again at the next CheckConfig.
                cfgdate = IO.File.GetLastWriteTime(cfg)
            Catch ex As IO.IOException
                Threading.Thread.Sleep(100)
                Continue Do
            Catch ex As Exception
                Throw ex
            End Try
            Exit Do
        Loop While i < 100

        'Read Lines
        ''''''''''''''''''''''''''''''''''''''''''''''
        For row As Integer = 0 To lines.Length - 1
            ' A comment needs '#' as its very first character; blank lines are skipped too.
            If lines(row).StartsWith("#") Then Continue For
            If lines(row).Trim.Length = 0 Then Continue For

            ' Tokens are split on spaces and tabs, so 'delay = 500' gives {delay, =, 500}.
            ' 'delay=500' is a single token and is ignored, as is any line with a non-integer
            ' value; tokens after the third are ignored.
            kvarr = lines(row).Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If kvarr.Length <= 2 OrElse kvarr(1) <> "=" Then Continue For

            If Integer.TryParse(kvarr(2), intval) Then
                ' A repeated key is logged each time it repeats, with logging forced on, and then
                ' replaced, so the last occurrence wins.
                If cfgvar.ContainsKey(kvarr(0)) Then
                    Dim ow As Boolean = writelog
                    writelog = True
                    Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Variable " & kvarr(0) & " has Duplicates in Configuration File " & cfg & ", using last Entry.", True)
                    writelog = ow
                    cfgvar.Remove(kvarr(0))
                End If
                cfgvar.Add(kvarr(0), intval)
            End If
        Next

        ' A missing delay becomes 1000 ms in timer mode and 200 ms otherwise; any value is then
        ' raised to at least 1, e.g. delay = -5 becomes 1.
        If cfgvar.ContainsKey("delay") = False Then
            If cfgvar.ContainsKey("usetimer") AndAlso cfgvar("usetimer") > 0 Then
                cfgvar.Add("delay", 1000)
            Else
                cfgvar.Add("delay", 200)
            End If
        End If
        cfgvar("delay") = Math.Max(1, cfgvar("delay"))

        ' firstdelay defaults to 3000 and never drops below 1000, e.g. 400 becomes 1000.
        If cfgvar.ContainsKey("firstdelay") = False Then
            cfgvar.Add("firstdelay", 3000)
        End If
        cfgvar("firstdelay") = Math.Max(1000, cfgvar("firstdelay"))

        ' writelog follows the file: a value of 0 or less, or a missing key, turns logging off
        ' from here on.
        If cfgvar.ContainsKey("writelog") AndAlso cfgvar("writelog") > 0 Then
            writelog = True
        Else
            writelog = False
        End If

        Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Display Delay is " & cfgvar("firstdelay") & "/" & cfgvar("delay") & " Milliseconds.", True)

        ' forcetc only ever sets IsTCSession to True here. Clearing it again is left to
        ' CheckConfig, which asks NX when forcetc is off.
        If cfgvar.ContainsKey("forcetc") AndAlso cfgvar("forcetc") > 0 Then
            forcetc = True
            IsTCSession = True
        Else
            forcetc = False
        End If

        ' With a file present showtitle defaults to 0, unlike the missing-file defaults, where it
        ' is 1.
        If cfgvar.ContainsKey("showtitle") = False Then
            cfgvar.Add("showtitle", 0)
        End If

        Return cfgvar

    End Function
    ''' <summary>
    ''' Returns True only when the file exists and its write time is newer than cfgdate, after
    ''' reloading cfgvars; callers use that result to force a title refresh or reset.
    ''' </summary>
    Private Function CheckConfig() As Boolean

        ' Check if Configuration File exists and was changed
        ' Return true if file exists
        Dim savupt As Boolean

        If Not IO.File.Exists(cfg) Then Return False

        ' Any positive difference counts, so saving the file again, even unchanged, triggers a
        ' reload.
        If IO.File.GetLastWriteTime(cfg).Subtract(cfgdate).TotalSeconds > 0 Then
            cfgvars = ReadConfig()
            savupt = False
            ' Compares the new usetimer setting with the mode now running. A change tears
            ' everything down and reruns Startup, which rereads the file itself.
            If cfgvars.ContainsKey("usetimer") AndAlso cfgvars("usetimer") > 0 Then
                savupt = True
            End If
            If usetimer <> savupt Then
                RestartProcessing()
            End If
            ' IsTCSession is re-evaluated on each reload, so removing forcetc hands the decision
            ' back to NX.
            If cfgvars.ContainsKey("forcetc") AndAlso cfgvars("forcetc") > 0 Then
                IsTCSession = True
            Else
                ufs.Uf.IsUgmanagerActive(IsTCSession)
            End If
            ' A newly added applicationinterval starts title polling without a restart. Removing
            ' or zeroing it is handled by titleTmrTick, which stops the timer while showtitle is
            ' on.
            If cfgvars.ContainsKey("applicationinterval") AndAlso cfgvars("applicationinterval") > 0 Then
                If titletmr Is Nothing Then titletmr = New Timer()
                titletmr.Interval = cfgvars("applicationinterval")
                If titletmr.Enabled = False Then titletmr.Start()
                ufs.UF.AskApplicationModule(appid)
            End If
            Return True
        End If

        Return False

    End Function
    ''' <summary>
    ''' Undoes what Startup registered and calls Startup again. Only ids above -1 are removed;
    ''' Startup itself resets the ids to -1.
    ''' </summary>
    Private Sub RestartProcessing()

        ' Stop all event handlers etc and remove the active ones
        '-------------------------------------------------------
        If SetHeader.PartCreatedHandler_ID > -1 Then
            sess.Parts.RemovePartCreatedHandler(SetHeader.PartCreatedHandler_ID)
        End If
        If SetHeader.PartRenamedHandler_ID > -1 Then
            sess.Parts.RemovePartRenamedHandler(SetHeader.PartRenamedHandler_ID)
        End If
        If SetHeader.WorkPartChangedHandler_ID > -1 Then
            sess.Parts.RemoveWorkPartChangedHandler(SetHeader.WorkPartChangedHandler_ID)
        End If
        If SetHeader.WorkPartSavedHandler_ID > -1 Then
            sess.Parts.RemovePartSavedHandler(SetHeader.WorkPartSavedHandler_ID)
        End If
        If SetHeader.PartClosedHandler_ID > -1 Then
            sess.Parts.RemovePartClosedHandler(SetHeader.PartClosedHandler_ID)
        End If

        If ufvhndlid > -1 Then
            nxui.RemoveUtilityFunctionVisibilityHandler(ufvhndlid)
        End If

        ' The polling and title timers are stopped and disposed, and Startup creates new ones as
        ' the config requires. hdrtmr, ufvtmr and hwndtmr are one-shot and are not touched here.
        If Not tmr Is Nothing Then
            tmr.Stop()
            tmr.Dispose()
        End If
        If Not titletmr Is Nothing Then
            titletmr.Stop()
            titletmr.Dispose()
        End If

        ' Startup only ever sets usetimer to True, so it must be cleared here, or a switch from
        ' timer mode back to event mode would keep polling.
        usetimer = False
        ' Call again startup
        '-------------------------------------------------------
        Startup()

    End Sub
    ''' <summary>
    ''' Runs every delay milliseconds in timer mode.
    ''' </summary>
    Private Sub TimerTick() Handles tmr.Tick

        ' Runs on Timer
        '-------------------------------------------------------
        Dim checkagain As Boolean = CheckConfig()

        ' The interval tracks delay, so a config change takes effect at the next tick.
        tmr.Interval = cfgvars("delay")
        If cfgvars("showtitle") > 0 Then
            ' An update still pending is kept: it is due with the next tick, and a new Timer in
            ' the WithEvents field would unhook it on every tick, so that none ever fires.
            If hdrtmr Is Nothing OrElse Not hdrtmr.Enabled Then
                ' The header timer uses the same delay, so the title is written about one delay
                ' after this tick.
                hdrtmr = New Windows.Forms.Timer()
                hdrtmr.Interval = cfgvars("delay")
                hdrtmr.Start()
            End If
        Else
            ' With the title off, the plain title is restored only right after a config reload,
            ' not on every tick.
            If checkagain Then
                ResetHeaderLine()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Tick of the one-shot hdrtmr, also called directly by titleTmrTick. It pauses title polling
    ''' while it works, composes the header for the current work part, writes it to the NX window
    ''' and disposes hdrtmr, so the timer fires only once.
    ''' </summary>
    Private Sub SetHeaderLine() Handles hdrtmr.Tick

        Dim sw As Boolean
        Dim wp As NXOpen.BasePart = Nothing

        ' sw records that titletmr was running, so it is restarted at the end only in that case.
        If Not titletmr Is Nothing AndAlso titletmr.Enabled Then
            titletmr.Stop()
            sw = True
        End If

        Try
            ' BaseWork is read first. Errors are only logged and leave wp as Nothing, which
            ' GetHeaderText treats as no part loaded.
            wp = sess.Parts.BaseWork
        Catch ex As Exception
            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error reading BaseWorkPart" & vbTab & ex.Message, True)
        End Try

        ' In a managed session the part from Parts.Work replaces it; a Nothing result is logged
        ' and passed on.
        If IsTCSession Then
            Try
                wp = sess.Parts.Work
            Catch ex As Exception
                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error reading WorkPart" & vbTab & ex.Message, True)
            End Try
            If wp Is Nothing Then
                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error reading WorkPart in managed mode.", True)
            End If
        End If

        ' A failure anywhere in composing is logged with its Data entries, its source and its
        ' stack, one line per frame, and the title then shows a fixed error text.
        Try
            headerline = GetHeaderText(wp, cfgvars)
        Catch ex As Exception

            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & ex.Message, True)
            For Each de As DictionaryEntry In ex.Data
                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Exception Data Key " & Convert.ToString(de.Key) & " Value " & Convert.ToString(de.Value), True)
            Next
            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error source: " & ex.Source, True)
            Dim exstack() As String = ex.StackTrace.Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            For Each x As String In exstack
                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Stack " & x, True)
            Next
            headerline = "Error composing new Header. Please check NX Log and report."
        End Try

        ' Buffer of 255 spaces for reading the title back; in x86 mode it stays blank, so the log
        ' shows only spaces.
        Dim newtitle As String = Space(StringBufferLength)

        ' Only the NX-hosted build touches the window; the debug build never changes a title.
        If pa <> Reflection.ProcessorArchitecture.X86 Then

            SetWindowText(nxwinhndl, headerline)
            ' The title is read back after writing, so the log shows what the window actually
            ' holds.
            GetWindowText(nxwinhndl, newtitle, StringBufferLength)
        End If
        Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "At " & Now.ToString("HH:mm:ss") & ":" & Now.Millisecond.ToString & " New Title: " & newtitle, True)

        ' Disposing ends this timer's ticks, making each hdrtmr a single update; TimerTick then
        ' sees it as not Enabled and may create the next one.
        If Not hdrtmr Is Nothing Then
            hdrtmr.Stop()
            hdrtmr.Dispose()
        End If

        ' appid is refreshed, so titleTmrTick does not treat the current module as a change.
        ufs.UF.AskApplicationModule(appid)

        If Not titletmr Is Nothing Then
            If sw Then
                titletmr.Start()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Restores a plain title of the first version string and the application name when showtitle
    ''' is off, e.g. ' - Modeling' when no versions were found.
    ''' </summary>
    Private Sub ResetHeaderLine()

        Dim appna As String
        Dim newtitle As String
        Dim curid As Integer

        ' Get the current application
        ufs.UF.AskApplicationModule(curid)
        ' The numeric module id is mapped by the Integer overload of GetApplicationName.
        appna = GetApplicationName(curid)

        If nxvers Is Nothing OrElse nxvers.Length = 0 Then
            newtitle = " - " & appna
        Else
            newtitle = nxvers(0) & " - " & appna
        End If

        Dim newtitle2 As String = Space(StringBufferLength)
        If pa <> Reflection.ProcessorArchitecture.X86 Then
            SetWindowText(nxwinhndl, newtitle)
            GetWindowText(nxwinhndl, newtitle2, StringBufferLength)
        End If
    End Sub
    ''' <summary>
    ''' One-shot: registers the visibility handler and disposes itself, so it runs once per Startup.
    ''' </summary>
    Private Sub UtilityFunctionTimerTick() Handles ufvtmr.Tick

        '*************************************************************
        'Name: UtilityFunctionTimerTick
        'Version: 1.0.0.0 
        'Description:
        'Called when a the UtilityFunctionTimer ticks
        '(stops the timer and
        '       calls UtilityFunctionStart())
        '()
        '*************************************************************

        UtilityFunctionStart()
        ' Stop the timer
        ufvtmr.Stop()
        ufvtmr.Dispose()

    End Sub
    ''' <summary>
    ''' One-shot: fetches the window handle once, blocking until it is found, then disposes the
    ''' timer.
    ''' </summary>
    Private Sub HwndTmrTick() Handles hwndtmr.Tick

        GetNXWindowHandle()

        hwndtmr.Stop()
        hwndtmr.Dispose()

    End Sub

    ''' <summary>
    ''' Runs every applicationinterval milliseconds.
    ''' </summary>
    Private Sub titleTmrTick() Handles titletmr.Tick

        Dim curappid As Integer

        ' checkagain also forces a refresh when the config file changed since the last check.
        Dim checkagain As Boolean = CheckConfig()

        ' Set Header Line when appid has changed or conf file has changed
        If cfgvars("showtitle") > 0 Then
            ' If applicationinterval was removed or set to 0 or less on reload, the timer stops
            ' itself here; it does so only while showtitle is on.
            If Not cfgvars.ContainsKey("applicationinterval") OrElse (cfgvars.ContainsKey("applicationinterval") AndAlso cfgvars("applicationinterval") <= 0) Then
                titletmr.Stop()
                titletmr.Dispose()
                Return
            End If
            ' SetHeaderLine is called directly, so the title updates at once without waiting for
            ' hdrtmr.
            ufs.UF.AskApplicationModule(curappid)
            If curappid <> appid OrElse checkagain Then
                SetHeaderLine()
                appid = curappid
            End If
        Else
            'Reset title if needed
            If checkagain Then
                ResetHeaderLine()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Shared by the created, renamed and saved events. It returns -1 for a Nothing part and 0
    ''' otherwise, since lopt is never assigned.
    ''' </summary>
    Public Function PartCreatedRenamedSaved(ByVal prt As NXOpen.BasePart) As Integer
        ' Catches 3 Events in Native NX4+ Mode:
        ' - PartSaved: After Saving the Part
        ' - PartRenamed: After Renaming the Part
        ' - PartCreated: After Creating or Opening a Part
        ' Unfortunately none of these events work in TCNX
        ' So a Timer or watching for the TitleChange Events is needed
        '-------------------------------------------------------
        Dim checkagain As Boolean
        Dim lopt As Integer

        If prt Is Nothing Then Return -1

        checkagain = CheckConfig()

        ' Set Header Line at created, renamed or saved part
        '-------------------------------------------------------
        If cfgvars("showtitle") > 0 Then
            ' Each event replaces any pending hdrtmr, so a burst of events within delay
            ' milliseconds collapses into one title update after the last event.
            If Not hdrtmr Is Nothing Then hdrtmr.Dispose()
            hdrtmr = New Timer()
            hdrtmr.Interval = cfgvars("delay")

            hdrtmr.Start()
        Else
            If checkagain Then
                ResetHeaderLine()
            End If
        End If
        Return lopt

    End Function
    ''' <summary>
    ''' When no work part remains, e.g. after the last part is closed, it returns -1 without
    ''' touching the title; otherwise it schedules an update in the same way as the part events.
    ''' </summary>
    Public Function WorkPartChangedClosed(ByVal prt As NXOpen.BasePart) As Integer

        ' Catches 2 Events in Native NX4+ Mode:
        ' - WorkPartChanged: After Changing the WorkPart
        ' - PartClosed: After Closing a Part
        ' Unfortunately none of these events work in TCNX
        ' So a Timer or watching for the TitleChange Events is needed
        '-------------------------------------------------------
        Dim checkagain As Boolean
        Dim lopt As Integer


        If sess.Parts.Work Is Nothing Then Return -1

        checkagain = CheckConfig()

        ' Set Header Line at changed or closed part
        '-------------------------------------------------------
        If cfgvars("showtitle") > 0 Then
            If Not hdrtmr Is Nothing Then hdrtmr.Dispose()
            hdrtmr = New Timer()
            hdrtmr.Interval = cfgvars("delay")

            hdrtmr.Start()
        Else
            If checkagain Then
                ResetHeaderLine()
            End If
        End If
        Return lopt

    End Function

    ''' <summary>
    ''' Reacts only when a utility function becomes visible and a work part exists; it then
    ''' schedules an update, replacing any pending one.
    ''' </summary>
    Private Sub UtilityFunctionVisible(ByVal vis As Boolean)
        ' Can catch events when UtilityFunctions are closed, when
        ' other Applications are started and when an assembly is closed
        '-----------------------------------------------------------


        If vis = False Then Exit Sub

        If sess.Parts.Work Is Nothing = False Then
            Dim checkagain As Boolean = CheckConfig()

            If cfgvars("showtitle") > 0 Then
                If Not hdrtmr Is Nothing Then hdrtmr.Dispose()
                hdrtmr = New Windows.Forms.Timer()
                hdrtmr.Interval = cfgvars("delay")
                hdrtmr.Start()
            Else
                If checkagain Then
                    ResetHeaderLine()
                End If

            End If
        End If

    End Sub
    ''' <summary>
    ''' Registers the visibility handler and keeps its id for RestartProcessing. A
    ''' TargetInvocationException in the x86 build is logged as an x86 limitation; any failure
    ''' leaves the title driven by part events and timers alone.
    ''' </summary>
    Private Sub UtilityFunctionStart()

        Dim vis As NXOpen.UI.UtilityFunctionVisibilityHandler

        ' Call UtilityFunctionVisible when a timer ticks
        '-------------------------------------------------------
        Try
            ' Create and register UtilityFunctionVisible event handler.
            vis = New NXOpen.UI.UtilityFunctionVisibilityHandler(AddressOf UtilityFunctionVisible)
            ufvhndlid = nxui.AddUtilityFunctionVisibilityHandler(vis)
            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Added UtilityFunction Handler " & ufvhndlid, True)
        Catch ex As System.Reflection.TargetInvocationException
            If pa = Reflection.ProcessorArchitecture.X86 Then
                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Cannot watch NX UI in x86 Mode.", True)
            Else
                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error adding UtilityFunctionVisibilityHandler: " & ex.Message, True)
            End If

        Catch ex As Exception
            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error adding UtilityFunctionVisibilityHandler: " & ex.Message, True)
        End Try

    End Sub
    ''' <summary>
    ''' Polls NX's processor time every 350 ms for up to maxwait milliseconds. cpudiff is the
    ''' difference from the previous sample; six unchanged samples in a row end the wait, as does
    ''' passing the deadline.
    ''' </summary>
    <Obsolete()>
    Private Sub Wait4UIbyProc(ByVal maxwait As Integer)


        ' Checks if the main NX Window is responding and waits a maximum time
        ' when a timer ask for it
        '-----------------------------------------------------------
        Dim proc As Process
        Dim cpudiff, prevcpudiff As Double
        Dim todo As Integer
        Dim proccount As Integer

        Dim endtime As Date = Now.AddMilliseconds(maxwait)
        todo = maxwait
        proc = GetNXProcess()
        Do
            cpudiff = prevcpudiff - proc.TotalProcessorTime.TotalMilliseconds
            prevcpudiff = proc.TotalProcessorTime.TotalMilliseconds
            If cpudiff = 0 Then       'Not Responding (eg. in autonormal)
                proccount += 1
                If proccount > 5 Then
                    Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Process " & proc.ProcessName & " is responding.", True)
                    Exit Do
                End If
            Else
                proccount = 0
            End If
            System.Threading.Thread.Sleep(350)
            todo = Now.Subtract(endtime).TotalMilliseconds
            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Waiting for UI, a maximum of " & Math.Abs(todo) & " Milliseconds remain.", True)
            If todo > 0 Then
                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Max Delay overridden.", True)
                Exit Do
            End If
        Loop

    End Sub
    ''' <summary>
    ''' Pumps messages and polls IsWindowVisible on nxwinhndl every 350 ms until the window is
    ''' visible or maxwait milliseconds have passed.
    ''' </summary>
    <Obsolete()>
    Private Sub Wait4UIbyWin(ByVal maxwait As Integer)

        ' Waits a maximum amount of time until the main NX window is visible
        '-----------------------------------------------------------

        Dim todo As Integer
        Dim endtime As Date = Now.AddMilliseconds(maxwait)
        todo = maxwait
        Do
            Application.DoEvents()

            Dim stat As Boolean = IsWindowVisible(nxwinhndl)
            If stat Then
                Exit Do
            End If

            System.Threading.Thread.Sleep(350)
            todo = Now.Subtract(endtime).TotalMilliseconds
            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Waiting for UI, a maximum of " & Math.Abs(todo) & " Milliseconds remain.", True)
            If todo > 0 Then
                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Max Delay overridden.", True)
                Exit Do
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Enumerates the windows of the thread that owns nxwinhndl every 350 ms. It stops at the first
    ''' visible, ownerless, parentless window of an Afx: class that has a child, extended style 256
    ''' and a title starting with 'NX' or 'Header', or when maxwait runs out.
    ''' </summary>
    <Obsolete()>
    Private Sub Wait4UIbyThd(ByVal maxwait As Integer)
        Dim hndl As Long
        Dim parenthndl As Long
        Dim ownerhndl As Integer
        Dim childhndl As Integer
        Dim explstyle As Integer


        ' Find all threads/windows
        '-----------------------------------------------------------
        Dim cbsub As EnumWindowsCallback
        Dim iswin As Boolean

        Dim todo As Integer
        Dim endtime As Date = Now.AddMilliseconds(maxwait)
        todo = maxwait

        Dim classname As String
        Dim cblth As Long
        Dim lpdwp As Long
        ' GetWindowThreadProcessId returns the thread id that EnumThreadWindows takes; the process
        ' id lands in lpdwp.
        cblth = GetWindowThreadProcessId(nxwinhndl, lpdwp)

        Dim title As String
        Dim textlen As Long

        cbsub = New EnumWindowsCallback(AddressOf GetWindowHandle)
        Do

            ' allhandles is rebuilt each round, because GetWindowHandle appends to it.
            allhandles = New List(Of Integer)
            iswin = EnumThreadWindows(CInt(cblth), cbsub, 0)
            For whm As Integer = 0 To allhandles.Count - 1
                hndl = allhandles(whm)

                title = Space(StringBufferLength)
                textlen = GetWindowText(hndl, title, StringBufferLength)
                If title.Length > 0 Then
                    classname = Space(StringBufferLength)
                    textlen = GetClassName(hndl, classname, StringBufferLength)
                    ' GetClassName returned the number of characters copied, which cuts off the
                    ' space padding.
                    classname = classname.Substring(0, CInt(textlen))
                    If classname.StartsWith("Afx:") Then
                        iswin = IsWindowVisible(hndl)
                        If iswin Then
                            ownerhndl = GetWindow(hndl, GW_OWNER)
                            If ownerhndl = 0 Then
                                parenthndl = GetParent(hndl)
                                If parenthndl = 0 Then
                                    childhndl = GetWindow(hndl, GW_CHILD)
                                    If childhndl > 0 Then
                                        explstyle = GetWindowLong(hndl, GWL_EXSTYLE)
                                        If explstyle = 256 Then
                                            If title.StartsWith("NX") OrElse title.StartsWith("Header") Then
                                                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Found Window Title " & title, True)
                                                Exit Do
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            System.Threading.Thread.Sleep(350)
            todo = Now.Subtract(endtime).TotalMilliseconds
            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Waiting for UI, a maximum of " & Math.Abs(todo) & " Milliseconds remain.", True)
            If todo > 0 Then
                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Max Delay overridden.", True)
                Exit Do
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Builds the title string from the config. Every recognised show* key with a positive value
    ''' becomes a field, and that value is its position: after sorting, lower values come first.
    ''' Fields that cannot apply (managed session, no part, dead part, missing file) are forced to
    ''' -1 and skipped. With the defaults shownxversionfull=1, showpartshort=2 and showitemtitle=1
    ''' the result is 'Version: ' and nxvers(1), 12 spaces, 'Part: ' and the leaf, 12 spaces, then
    ''' the fixed trailer.
    ''' </summary>
    Private Function GetHeaderText(ByVal prt As NXOpen.BasePart, ByVal vars As Dictionary(Of String, Integer)) As String

        ' Get the text for a Part and return it
        ' Usually triggered by Events or Timer
        ' In TXB Mode only a timer is working on tick 
        '-----------------------------------------------------------

        Dim i As Integer

        Dim defpos As Integer

        Dim line As String
        Dim itemtitle As Integer

        Dim partnm As String
        Dim partvers As Single
        Dim fna As String
        Dim filestamp As String
        Dim filesize As String

        Dim parr() As String
        Dim valarr() As Integer


        ' Diagnostics are written only when writelog is on and the writelog key is above 1.
        If writelog AndAlso cfgvars.ContainsKey("writelog") AndAlso cfgvars("writelog") > 1 Then
            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "started.", True)

            If prt Is Nothing Then
                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "No Part given.", True)
            Else
                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Part: " & prt.FullPath, True)
            End If
            If vars Is Nothing Then
                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "No cfgvars given.", True)
            End If
            If nxvers Is Nothing Then
                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "No NX Versions given.", True)
            Else
                For i = 0 To nxvers.Length - 1
                    Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "NX Version " & nxvers(i), True)
                Next
            End If
        End If

        ' Get All Variable Values from File
        '-----------------------------------------------------------

        ' Set default values first
        '-----------------------------------------------------------

        Try
            ' A Nothing map is replaced by a local default set; cfgvars itself is not changed.
            If vars Is Nothing Then
                writelog = True
                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Missing Config variables, using Defaults.", True)

                vars = New Dictionary(Of String, Integer)
                vars.Add("showtitle", 1)
                vars.Add("delay", 200)
                vars.Add("writelog", 1)
                vars.Add("showitemtitle", 1)
                vars.Add("shownxversionfull", 1)
                vars.Add("showpartshort", 2)

                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Display Delay is " & vars("delay") & " Milliseconds.", True)

            End If
        Catch ex As Exception
            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error setting up Default Variables." & vbTab & ex.Message, True)
        End Try

        ' defpos is the number of spaces placed after each field.
        defpos = 12

        ' For all given variables 
        ReDim valarr(0 To vars.Values.Count - 1)
        ' valarr starts as all zeros. Only recognised keys with a positive value get their value
        ' copied in, so keys such as delay or writelog stay 0 and are never printed.
        ReDim parr(0 To vars.Values.Count - 1)
        Dim varvalues(0 To vars.Values.Count - 1) As Integer
        Try
            ' Dictionary keys and values enumerate in the same order, so index i in parr (the
            ' names) matches index i in varvalues.
            vars.Keys.CopyTo(parr, 0)
            vars.Values.CopyTo(varvalues, 0)
        Catch ex As Exception
            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error copying keys and values." & vbTab & ex.Message, True)
        End Try

        Try
            ' Each recognised key contributes its value as its sort position; equal positions have
            ' no fixed order, since Array.Sort is not stable.
            i = Array.IndexOf(parr, "shownxversionshort")
            If i > -1 AndAlso varvalues(i) > 0 Then
                valarr(i) = varvalues(i)
            End If
            
            i = Array.IndexOf(parr, "shownxversionfull")
            If i > -1 AndAlso varvalues(i) > 0 Then
                valarr(i) = varvalues(i)
            End If

            i = Array.IndexOf(parr, "showpartshort")
            If i > -1 AndAlso varvalues(i) > 0 Then
                valarr(i) = varvalues(i)
            End If
            i = Array.IndexOf(parr, "showpartfull")
            If i > -1 AndAlso varvalues(i) > 0 Then
                valarr(i) = varvalues(i)
            End If
            i = Array.IndexOf(parr, "showpartversion")
            If i > -1 AndAlso varvalues(i) > 0 Then
                valarr(i) = varvalues(i)
            End If
            i = Array.IndexOf(parr, "showdate")
            If i > -1 AndAlso varvalues(i) > 0 Then
                valarr(i) = varvalues(i)
            End If
            i = Array.IndexOf(parr, "showtime")
            If i > -1 AndAlso varvalues(i) > 0 Then
                valarr(i) = varvalues(i)
            End If
            i = Array.IndexOf(parr, "showfilesize")
            If i > -1 AndAlso varvalues(i) > 0 Then
                valarr(i) = varvalues(i)
            End If
            i = Array.IndexOf(parr, "showfilesizekb")
            If i > -1 AndAlso varvalues(i) > 0 Then
                valarr(i) = varvalues(i)
            End If
            i = Array.IndexOf(parr, "showapp")
            If i > -1 AndAlso varvalues(i) > 0 Then
                valarr(i) = varvalues(i)
            End If
            i = Array.IndexOf(parr, "showprocid")
            If i > -1 AndAlso varvalues(i) > 0 Then
                valarr(i) = varvalues(i)
            End If
            i = Array.IndexOf(parr, "showitemtitle")
            If i > -1 AndAlso varvalues(i) > 0 Then
                itemtitle = varvalues(i)
                ' showitemtitle only switches the "Label: " prefixes on through itemtitle; its
                ' sort value is forced to 0 so it is never written as a field of its own.
                valarr(i) = 0
            End If
        Catch ex As Exception
            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error when evaluating order of variables." & vbTab & ex.Message, True)
        End Try

        ' Remove entries that are not available in a managed (TC) session
        '-----------------------------------------------------------
        If IsTCSession Then
            ' In a managed session the path, date, time and file size fields are dropped.
            RemoveNonTCVars(vars, parr, valarr)
        End If

        ' Adjust lengths if no part is loaded
        '-----------------------------------------------------------
        Try
            ' No part, or a part IsAlive rejects, drops all part fields. A part whose FullPath is
            ' not an existing file keeps name, path and version but drops date, time and sizes; in
            ' a managed session that case is not logged.
            If prt Is Nothing Then
                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Partvariable is not set.", True)
                RemovePartVars(vars, parr, valarr)
            End If
            If Not prt Is Nothing AndAlso IsAlive(prt) <> ObjectStatus.Alive Then
                Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Part is not alive anymore.", True)
                RemovePartVars(vars, parr, valarr)
            End If
            If prt IsNot Nothing AndAlso Not System.IO.File.Exists(prt.FullPath) Then
                If Not IsTCSession Then
                    Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Part File " & prt.FullPath & " does not exist.", True)
                End If
                RemovePartFileVars(vars, parr, valarr)
            End If
        Catch ex As Exception
            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error when controlling Part related variables." & vbTab & ex.Message, True)
        End Try

        ' Sort Length by relevance, eg position
        '-----------------------------------------------------------
        Try
            ' Sorting valarr carries parr along, so the field names end up in position order;
            ' removed (-1) and inactive (0) entries move to the front.
            Array.Sort(valarr, parr)
        Catch ex As Exception
            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error when sorting variables." & vbTab & ex.Message, True)
        End Try

        ' Write out variables
        '-----------------------------------------------------------
        line = ""
        For i = 0 To parr.Length - 1
            ' Positions below 1 are skipped: 0 means not shown, -1 means removed above.
            If valarr(i) < 1 Then Continue For

            If parr(i) = "shownxversionshort" Then
                If itemtitle > 0 Then line &= "Program: "
                Try
                    ' The short version is the text before the first dot of nxvers(0), e.g. 12.0.2
                    ' gives 12; without a dot the whole string is used.
                    If nxvers(0).Contains(".") Then
                        line &= nxvers(0).Substring(0, nxvers(0).IndexOf("."c)) + Space(defpos)
                    Else
                        line &= nxvers(0) & Space(defpos)
                    End If
                Catch ex As Exception
                    Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error when evaluating nxversionshort." & vbTab & ex.Message, True)
                End Try
            ElseIf parr(i) = "shownxversionfull" Then
                If itemtitle > 0 Then line &= "Version: "
                Try
                    ' If nxvers has no second entry, the exception is caught and the 'Version: '
                    ' label stays without a value.
                    line &= nxvers(1) & Space(defpos)
                Catch ex As Exception
                    Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error when evaluating nxversionfull." & vbTab & ex.Message, True)
                End Try
            ElseIf parr(i) = "showpartshort" Then
                If itemtitle > 0 Then line &= "Part: "
                ' Leaf is read outside the Try, so a failure here aborts the whole header and
                ' SetHeaderLine shows its error text. In a managed session trailing '/', '\' and
                ' '_' are trimmed, e.g. 'abc_/' becomes 'abc'.
                partnm = prt.Leaf
                If IsTCSession Then partnm = partnm.TrimEnd("/"c, "\"c, "_"c)
                Try

                    line &= partnm & Space(defpos)
                Catch ex As Exception
                    Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error when evaluating partshort." & vbTab & ex.Message, True)
                End Try
            ElseIf parr(i) = "showpartfull" Then
                If itemtitle > 0 Then line &= "Path: "
                Try

                    line &= prt.FullPath & Space(defpos)
                Catch ex As Exception
                    Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error when evaluating partfull." & vbTab & ex.Message, True)
                End Try
            ElseIf parr(i) = "showpartversion" Then
                Try
                    ' VersLib returns -1 for a part that was never saved. If the call throws,
                    ' partvers keeps its prior value, 0 at first, so the field reads 'NX 0' after
                    ' a logged hint to check the file.
                    partvers = nxverslib.GetPartVersion(prt)
                Catch ex As Exception
                    Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & ex.Message, True)
                End Try
                If partvers = -1 Then
                    ' The not-saved message is written without any label.
                    line &= "Part has not been saved yet." + Space(defpos)
                Else
                    If itemtitle > 0 Then line &= "Last saved in: "
                    If partvers < 1 Then
                        Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Check Version of " + prt.FullPath, True)
                    End If
                    Try
                        ' Formatted with en-US, so 7.5 prints as 'NX 7.5' even on a comma locale,
                        ' and 12 prints as 'NX 12'.
                        line &= "NX " & partvers.ToString(nxci) & Space(defpos)
                    Catch ex As Exception
                        Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error when evaluating partversion." & vbTab & ex.Message, True)
                    End Try
                End If
            ElseIf parr(i) = "showdate" Then
                If itemtitle > 0 Then line &= "Date: "
                Try
                    fna = prt.FullPath
                    ' Date and time come from the file's last write time and use the current
                    ' culture's short patterns.
                    filestamp = System.IO.File.GetLastWriteTime(fna).ToShortDateString
                    line &= filestamp & Space(defpos)
                Catch ex As Exception
                    Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error when evaluating date." & vbTab & ex.Message, True)
                End Try
            ElseIf parr(i) = "showtime" Then
                If itemtitle > 0 Then line &= "Time: "
                Try
                    fna = prt.FullPath
                    filestamp = System.IO.File.GetLastWriteTime(fna).ToShortTimeString
                    line &= filestamp & Space(defpos)
                Catch ex As Exception
                    Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error when evaluating time." & vbTab & ex.Message, True)
                End Try
            ElseIf parr(i) = "showfilesize" Then
                If itemtitle > 0 Then line &= "Size: "
                Try
                    Dim fsa As New System.IO.FileInfo(prt.FullPath)
                    ' FileSizeVar picks the largest fitting unit and rounds up, while FileSizeKB
                    ' always uses kilobytes.
                    filesize = FileSizeVar(fsa.Length)
                    line &= filesize & Space(defpos)
                Catch ex As Exception
                    Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error when evaluating filesize." & vbTab & ex.Message, True)
                End Try
            ElseIf parr(i) = "showfilesizekb" Then
                If itemtitle > 0 Then line &= "Size: "
                Try
                    Dim fsa As New System.IO.FileInfo(prt.FullPath)
                    filesize = FileSizeKB(fsa.Length)
                    line &= filesize & Space(defpos)
                Catch ex As Exception
                    Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error when evaluating filesizekb." & vbTab & ex.Message, True)
                End Try
            ElseIf parr(i) = "showprocid" Then
                If itemtitle > 0 Then line &= "Process ID: "
                Try
                    ' NXProc can be Nothing; the exception is logged and the field keeps only its
                    ' label.
                    line &= NXProc.Id & Space(defpos)
                Catch ex As Exception
                    Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error when evaluating procid." & vbTab & ex.Message, True)
                End Try
            ElseIf parr(i) = "showapp" Then
                If itemtitle > 0 Then line &= "Application: "
                Try
                    Dim appna As String
                    Dim curid As Integer
                    ' Get the current application
                    ufs.UF.AskApplicationModule(curid)
                    appna = GetApplicationName(curid)

                    line &= appna & Space(defpos)
                Catch ex As Exception
                    Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error when evaluating app." & vbTab & ex.Message, True)
                End Try
            End If
        Next i

        ' Remove Multiple Spaces
        '-----------------------------------------------------------
        Try
            ' Only a line longer than 205 characters is compressed. Each Replace turns every pair
            ' of spaces into one, so a 12-space gap goes to 6, 3, 2 and 1 over successive passes,
            ' stopping once no double space is left or the line fits.
            Do While line.Length > 205
                If Not line.Contains("  ") Then Exit Do
                line = line.Replace("  ", " ")
            Loop
        Catch ex As Exception
            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error removing blanks." & vbTab & ex.Message, True)
        End Try

        ' Cut Length, add Freetext
        '-----------------------------------------------------------
        Try

            ' A fixed trailer plus 24 spaces is appended, and the result is cut to 255 characters,
            ' the same buffer size used for reading window text.
            line = line & "Header by CAD/CAM Anwendungstechnik" + Space(2 * defpos)
            If line.Length > StringBufferLength Then line = line.Substring(0, StringBufferLength)
        Catch ex As Exception
            Write2SessionLog(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Error finishing Header." & vbTab & ex.Message, True)
        End Try

        Return line

    End Function

    ''' <summary>
    ''' Marks every part-based field -1, so it is skipped and sorted first. ContainsKey guarantees
    ''' that IndexOf finds the key, since keys holds exactly the keys of the map.
    ''' </summary>
    Private Sub RemovePartVars(ByVal vars As Dictionary(Of String, Integer), ByVal keys() As String, ByRef values() As Integer)
        If vars.ContainsKey("showpartshort") Then values(Array.IndexOf(keys, "showpartshort")) = -1
        If vars.ContainsKey("showpartfull") Then values(Array.IndexOf(keys, "showpartfull")) = -1
        If vars.ContainsKey("showpartversion") Then values(Array.IndexOf(keys, "showpartversion")) = -1
        If vars.ContainsKey("showdate") Then values(Array.IndexOf(keys, "showdate")) = -1
        If vars.ContainsKey("showtime") Then values(Array.IndexOf(keys, "showtime")) = -1
        If vars.ContainsKey("showfilesize") Then values(Array.IndexOf(keys, "showfilesize")) = -1
        If vars.ContainsKey("showfilesizekb") Then values(Array.IndexOf(keys, "showfilesizekb")) = -1
    End Sub
    ''' <summary>
    ''' Drops only the fields read from the file on disk, keeping name, path and version.
    ''' </summary>
    Private Sub RemovePartFileVars(ByVal vars As Dictionary(Of String, Integer), ByVal keys() As String, ByRef values() As Integer)
        If vars.ContainsKey("showdate") Then values(Array.IndexOf(keys, "showdate")) = -1
        If vars.ContainsKey("showtime") Then values(Array.IndexOf(keys, "showtime")) = -1
        If vars.ContainsKey("showfilesize") Then values(Array.IndexOf(keys, "showfilesize")) = -1
        If vars.ContainsKey("showfilesizekb") Then values(Array.IndexOf(keys, "showfilesizekb")) = -1
    End Sub
    ''' <summary>
    ''' For managed sessions this drops the fields built from a local path or file; the short name
    ''' and the version remain.
    ''' </summary>
    Private Sub RemoveNonTCVars(ByVal vars As Dictionary(Of String, Integer), ByVal keys() As String, ByRef values() As Integer)
        If vars.ContainsKey("showpartfull") Then values(Array.IndexOf(keys, "showpartfull")) = -1
        If vars.ContainsKey("showdate") Then values(Array.IndexOf(keys, "showdate")) = -1
        If vars.ContainsKey("showtime") Then values(Array.IndexOf(keys, "showtime")) = -1
        If vars.ContainsKey("showfilesize") Then values(Array.IndexOf(keys, "showfilesize")) = -1
        If vars.ContainsKey("showfilesizekb") Then values(Array.IndexOf(keys, "showfilesizekb")) = -1
    End Sub

    ''' <summary>
    ''' Binary units: the thresholds are 1024, 1024², 1024³ and 1024⁴ bytes, and the count is
    ''' rounded up, e.g. 1,500,000 bytes is 1.43 MB and prints as '2 MB'; below 1024 it prints e.g.
    ''' '900 Byte'. N0 adds the current culture's group separators.
    ''' </summary>
    Private Function FileSizeVar(ByVal nbyte As Long) As String
        Dim rstr As String

        If nbyte >= 1099511627776 Then
            'Terabyte
            nbyte = Math.Ceiling(nbyte / 1099511627776.0R)
            rstr = nbyte.ToString("N0") & " TB"
        ElseIf nbyte >= 1073741824 Then
            'Gigabyte
            nbyte = Math.Ceiling(nbyte / 1073741824.0R)
            rstr = nbyte.ToString("N0") & "  GB"
        ElseIf nbyte >= 1048576 Then
            'Megabyte
            nbyte = Math.Ceiling(nbyte / 1048576.0R)
            rstr = nbyte.ToString("N0") & " MB"
        ElseIf nbyte >= 1024 Then
            'Kilobyte
            nbyte = Math.Ceiling(nbyte / 1024.0R)
            rstr = nbyte.ToString("N0") & " KB"
        Else
            'Byte
            rstr = nbyte.ToString("N0") & " Byte"
        End If

        Return rstr

    End Function
    ''' <summary>
    ''' Always kilobytes, rounded up: 1 byte gives '1 KB', and 1,048,576 bytes gives 1024 KB,
    ''' grouped by the current culture.
    ''' </summary>
    Private Function FileSizeKB(ByVal nbyte As Long) As String
        Dim rstr As String


        'Kilobyte
        nbyte = Math.Ceiling(nbyte / 1024.0R)
        rstr = nbyte.ToString("N0") & " KB"

        Return rstr

    End Function

    ''' <summary>
    ''' Maps UF application name strings to display names; unknown names containing MANUFACTURING
    ''' map to CAM, and other names fall back to the session's ApplicationName.
    ''' </summary>
    Private Function GetApplicationName(ByVal appname As String) As String
        Dim cana As String
        Select Case appname
            Case "UG_APP_STUDIO"
                cana = "Shape Studio"
            Case "UG_APP_DRAFTING"
                cana = "Drafting"
            Case "UG_APP_CAM"
                cana = "CAM"
            Case "UG_APP_GATEWAY"
                cana = "Gateway"
            Case "UG_APP_MODELING"
                cana = "Modeling"
            Case "UG_APP_NOPART"
                cana = "No Part"
            Case "APP_NONE"
                cana = "None"
            Case "UG_APP_SKETCHER"
                cana = "Sketcher"
            Case "UG_APP_SMD"
                cana = "Sheet Metal Design"
            Case "UG_APP_SBSM"
                cana = "Sheet Metal"
            Case "UG_APP_SUBDIVISION_MODELING"
                cana = "Subdivision"
            Case "UG_APP_MANUFACTURING"
                cana = "CAM APP"
            Case "UG_APP_TRUE_STUDIO"
                cana = "True Studio"
            Case Else
                If appname.Contains("MANUFACTURING") Then
                    cana = "CAM"
                Else
                    cana = sess.ApplicationName
                End If
        End Select

        Return cana
    End Function
    ''' <summary>
    ''' Integer overload used by the title code: maps the module ids from AskApplicationModule to
    ''' display names, and any id not listed falls back to the session's ApplicationName.
    ''' </summary>
    Private Function GetApplicationName(ByVal appid As Integer) As String

        Select Case appid
            Case 51
                Return "Harness Design"
            Case 93
                Return "Inspection"
            Case 94
                Return "Mechatronics"
            Case 0
                Return "None"
            Case 80
                Return "No Part"
            Case 71
                Return "Piping"
            Case 62
                Return "Punch"
            Case 69
                Return "Routing"
            Case 83
                Return "Routing Electrical"
            Case 82
                Return "Routing Mechanical"
            Case 86
                Return "Sequencing"
            Case 90
                Return "Ship Design"
            Case 98
                Return "Basic Ship Design"
            Case 99
                Return "Detail Ship Design"
            Case 100
                Return "Ship Manufacturing"
            Case 95
                Return "UI Styler"
            Case 102
                Return "Subdivision Modeling"
            Case 88
                Return "Shape Studio"
            Case 1
                Return "Drafting"
            Case 16
                Return "CAM"
            Case 48
                Return "Gateway"
            Case 40
                Return "Modeling"
            Case 79
                Return "Sketcher"
            Case 66
                Return "Sheet Metal Design"
            Case 85
                Return "Sheet Metal"
            Case 91
                Return "Aero"
            Case 97
                Return "True Studio"
            Case 67
                Return "Builder"
            Case Else
                Return sess.ApplicationName
        End Select

    End Function

    Public Function IsAlive(ByVal tobj As NXOpen.TaggedObject) As ObjectStatus

        '*************************************************************
        'Name: IsAlive
        'Version: 2012-01-08 
        'Description: Check if a TaggedObject is still valid
        '
        '*************************************************************
        Dim tstat As ObjectStatus
        ' A part counts as alive when its Leaf can be read and is non-empty; any other object's
        ' status comes from UF Obj.AskStatus, and an NXException there leaves the status None.
        tstat = ObjectStatus.None

        If TypeOf (tobj) Is NXOpen.BasePart Then
            Dim partnm As String
            Try
                Dim basepart As NXOpen.BasePart
                basepart = tobj
                partnm = basepart.Leaf
                If partnm.Length > 0 Then
                    tstat = ObjectStatus.Alive
                End If
            Catch ex As Exception
                tstat = ObjectStatus.None
            End Try
        Else
            Try
                tstat = ufs.Obj.AskStatus(tobj.Tag)
            Catch ex As NXOpen.NXException
            Catch ex As Exception
                tstat = ObjectStatus.None
            End Try
        End If

        Return tstat

    End Function

    ''' <summary>
    ''' Loops until a nonzero handle is returned, sleeping 50 ms between tries; it runs on the
    ''' timer's thread, which stays blocked until the window exists.
    ''' </summary>
    Private Sub GetNXWindowHandle()

        ' evaluation of the window handle of Native/x86 NX Process
        '  also waits some Milliseconds to late start assemblies
        '-----------------------------------------------------------
        While nxwinhndl = 0
            If pa = Reflection.ProcessorArchitecture.X86 Then
                ' x86 uses the main window of the process found earlier, while inside NX the
                ' NXOpenUI helper supplies NX's default parent window.
                nxwinhndl = NXProc.MainWindowHandle
            Else
                nxwinhndl = NXOpenUI.FormUtilities.GetDefaultParentWindowHandle
            End If
            System.Threading.Thread.Sleep(50)
        End While

    End Sub


    ''' <summary>
    ''' Finds the NX process, which is named ugraf. Inside NX that is the current process; otherwise
    ''' the single ugraf is taken, or Nothing when several run. The x86 debug build tries, in order,
    ''' the process selected in the debug form, a TCP listener or connection whose port number
    ''' equals a ugraf process id, the previously found NXProc, the process owning the parent
    ''' window, and finally the only ugraf.
    ''' </summary>
    Private Function GetNXProcess() As Process
        Dim nxprocs() As Process
        Dim testprocid As List(Of Integer)

        Dim tprocinfo As Process
        Dim locprocinfo As Process
        Dim i As Integer
        Dim p As Integer
        Dim port As Integer

        nxprocs = Process.GetProcessesByName("ugraf")

        testprocid = New List(Of Integer)
        For i = 0 To nxprocs.Length - 1
            ' Only processes with a main window are candidates for the lookups below; the final
            ' single-process fallback uses the full list.
            If CInt(nxprocs(i).MainWindowHandle) > 0 Then
                testprocid.Add(nxprocs(i).Id)
            End If
        Next i

        ' Get Process Info for actual Assembly
        '-----------------------------------------------------------
        tprocinfo = Process.GetCurrentProcess
        If pa = Reflection.ProcessorArchitecture.X86 Then
            'this improves error lookup in x86
            If TypeOf (frm_debug.frm.cmb_proc.SelectedItem) Is frm_debug.NamedProcess Then
                locprocinfo = CType(frm_debug.frm.cmb_proc.SelectedItem, frm_debug.NamedProcess).Proc
                If locprocinfo Is Nothing = False Then
                    If testprocid.Contains(locprocinfo.Id) Then
                        Return locprocinfo
                    End If
                End If
            End If

            Dim iPr As Net.NetworkInformation.IPGlobalProperties = Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties()
            Dim activePorts() As Net.IPEndPoint = iPr.GetActiveTcpListeners()

            For p = 0 To activePorts.Length - 1
                port = activePorts(p).Port
                If testprocid.Contains(port) Then
                    locprocinfo = Process.GetProcessById(port)
                    If locprocinfo Is Nothing = False Then
                        If locprocinfo.ProcessName = "ugraf" Then
                            Return locprocinfo
                        End If
                    End If
                End If
            Next p

            Dim activeCnList() As System.Net.NetworkInformation.TcpConnectionInformation = iPr.GetActiveTcpConnections()

            For p = 0 To activeCnList.Length - 1
                port = activeCnList(p).LocalEndPoint.Port
                If testprocid.Contains(port) Then
                    locprocinfo = Process.GetProcessById(port)
                    If locprocinfo Is Nothing = False Then
                        If locprocinfo.ProcessName = "ugraf" Then
                            Return locprocinfo
                        End If
                    End If
                End If
            Next p


            If NXProc Is Nothing = False Then
                Return NXProc
            End If

            Dim parenthndl2 As Long
            Dim cblth2 As Long
            Dim lpdwp2 As Long
            Dim locproc As Process

            ' Asks for the parent of this process's handle and takes the process that owns the
            ' resulting window.
            parenthndl2 = GetParent(tprocinfo.Handle)
            cblth2 = GetWindowThreadProcessId(parenthndl2, lpdwp2)
            locproc = Process.GetProcessById(lpdwp2)
            If locproc.ProcessName = "ugraf" Then
                Return locproc
            End If

            ' Last resort: this applies only when exactly one ugraf is running.
            If nxprocs.Length = 1 Then
                Return nxprocs(0)
            Else
                Return Nothing
            End If
        Else
            'in Native mode its easier
            If tprocinfo.ProcessName = "ugraf" Then
                ' Inside NX the hosting process is ugraf itself.
                Return tprocinfo
            ElseIf nxprocs.Length = 1 Then
                Return nxprocs(0)
            Else
                locprocinfo = Nothing
            End If
            Return locprocinfo
        End If

    End Function
    ''' <summary>
    ''' Finds an NX binary directory, and the first hit wins: UGII_ROOT_DIR as is,
    ''' UGII_BASE_DIR\NXBIN from the process and then from the NX session, the newest Siemens\NX*
    ''' install under the Program Files folders whose NXBIN holds ugraf.exe, the user's home folder,
    ''' and finally the current directory, so it never returns Nothing.
    ''' </summary>
    Private Function GetRootDir() As String
        Dim ppath As String
        Dim bpath As String
        Dim cpath As String


        Dim ugrootdir As String = "UGII_ROOT_DIR"
        Dim ugbasedir As String = "UGII_BASE_DIR"
        Dim nxbin As String = "NXBIN"

        cpath = Environment.GetEnvironmentVariable(ugrootdir)
        If Not cpath Is Nothing Then
            If IO.Directory.Exists(cpath) Then
                Return cpath
            End If
        End If

        bpath = Environment.GetEnvironmentVariable(ugbasedir)
        If IO.Directory.Exists(bpath) Then
            cpath = IO.Path.Combine(bpath, nxbin)
            If Not cpath Is Nothing Then
                If IO.Directory.Exists(cpath) Then
                    Return cpath
                End If
            End If
        End If


        'Evaluation from session
        '''''''''''''''''''''''''''''''''''''''''''''''''''''
        If Not sess Is Nothing Then
            bpath = sess.GetEnvironmentVariableValue(ugbasedir)
            If IO.Directory.Exists(bpath) Then
                cpath = IO.Path.Combine(bpath, nxbin)
                If Not cpath Is Nothing Then
                    If IO.Directory.Exists(cpath) Then
                        Return cpath
                    End If
                End If
            End If
        End If

        'Evaluation from Programsystem
        '''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim dirs As New List(Of String)
        Dim nxdirs() As String
        Dim regex As System.Text.RegularExpressions.Regex

        ppath = Environment.GetEnvironmentVariable("ProgramFiles")
        If Not ppath Is Nothing Then
            If IO.Directory.Exists(ppath) Then
                dirs.Add(ppath)
            End If
        End If
        ' On 64-bit Windows, ProgramFiles and ProgramW6432 can name the same folder, so duplicates
        ' are skipped.
        ppath = Environment.GetEnvironmentVariable("ProgramW6432")
        If Not ppath Is Nothing Then
            If IO.Directory.Exists(ppath) Then
                If dirs.Contains(ppath) = False Then
                    dirs.Add(ppath)
                End If
            End If
        End If
        ppath = Environment.GetEnvironmentVariable("ProgramFiles(x86)")
        If Not ppath Is Nothing Then
            If IO.Directory.Exists(ppath) Then
                If dirs.Contains(ppath) = False Then
                    dirs.Add(ppath)
                End If
            End If
        End If

        Dim routexe As String = "ugraf.exe"
        ' Applied to the full path of each NX* folder; names such as 'NX 12.0', 'NX1953' or 'NX
        ' V8.5' match.
        regex = New Text.RegularExpressions.Regex("(NX\s(\d|\d{2}|\d{4})\.\d{1,4}|NX\s{0,1}(\d{4}|V\d{1,2}\.\d)|Refile Part\sV\d{1,2}\.\d|Unigraphics\sV\d{1,2})")

        'check Siemens folder
        'use the highest version numbers
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++''
        For i As Integer = 0 To dirs.Count - 1

            ' Each Program Files folder is searched for a Siemens subfolder holding the NX
            ' installs.
            cpath = IO.Path.Combine(dirs(i), "Siemens")
            If Not cpath Is Nothing Then
                If IO.Directory.Exists(cpath) Then
                    nxdirs = IO.Directory.GetDirectories(cpath, "NX*")
                    Dim nxfis As New List(Of KeyValuePair(Of String, String))
                    Dim kvp As KeyValuePair(Of String, String)
                    For k As Integer = 0 To nxdirs.Length - 1
                        If regex.IsMatch(nxdirs(k)) Then
                            nxfis.Add(New KeyValuePair(Of String, String)(nxdirs(k), ""))
                        End If
                    Next k

                    ' sort list from olds to newests
                    nxfis.Sort(New DirectoryComparer)

                    ' start from last entry and check if NXBIN exists
                    For k As Integer = nxfis.Count - 1 To 0 Step -1
                        ' Scanning from the end takes the highest version first, and the first
                        ' whose NXBIN holds ugraf.exe wins.
                        kvp = nxfis(k)
                        cpath = IO.Path.Combine(kvp.Key, nxbin)
                        If Not cpath Is Nothing Then
                            If IO.Directory.Exists(cpath) Then
                                If IO.File.Exists(IO.Path.Combine(cpath, routexe)) Then
                                    Return cpath
                                End If
                            End If
                        End If
                    Next k
                End If
            End If
        Next i

        Dim hd As String
        Dim hp As String
        'Last Resort Home-Drive
        hd = Environment.GetEnvironmentVariable("HOMEDRIVE")
        hp = Environment.GetEnvironmentVariable("HOMEPATH")
        ' HOMEDRIVE and HOMEPATH are joined, e.g. C: and \Users\x give C:\Users\x.
        If Not hd Is Nothing AndAlso Not hp Is Nothing Then
            cpath = hd & hp
        End If
        If Not cpath Is Nothing Then
            If IO.Directory.Exists(cpath) Then
                Return cpath
            End If
        End If

        Return Environment.CurrentDirectory
    End Function

    ''' <summary>
    ''' Sort-Class to sort dates
    ''' </summary>
    ''' <remarks>These are simple times but NX7 somehow pushes the time into the future</remarks>
    Private Class DateComparer
        Implements System.Collections.IComparer

        ''' <summary>
        ''' Orders history events newest first by their Time text, since d2 is compared with d1.
        ''' Anything that is not a HistoryEventInformation, or whose time does not parse, counts as
        ''' Date.MinValue and sorts last.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim ts1 As String = ""
            Dim ts2 As String = ""
            If TypeOf (x) Is NXOpen.BasePart.HistoryEventInformation Then
                Dim hevf1 As NXOpen.BasePart.HistoryEventInformation = x
                ts1 = hevf1.Time
            End If
            If TypeOf (y) Is NXOpen.BasePart.HistoryEventInformation Then
                Dim hevf2 As NXOpen.BasePart.HistoryEventInformation = y
                ts2 = hevf2.Time
            End If
            Dim d1 As Date
            If Date.TryParse(ts1, d1) = False Then d1 = Date.MinValue
            Dim d2 As Date
            If Date.TryParse(ts2, d2) = False Then d2 = Date.MinValue
            Return System.DateTime.Compare(d2, d1)

        End Function
    End Class
    Private Class DirectoryComparer
        Implements IComparer(Of KeyValuePair(Of String, String))

        ''' <summary>
        ''' Orders install folders by the version VersLib reads from the name, ascending. The
        ''' versions are scaled by 10 and the difference is converted with CInt, which rounds: 12.0
        ''' against 11.0 gives 10, but 12.02 against 12.0 gives 0.2, which rounds to 0 and counts as
        ''' equal.
        ''' </summary>
        Public Function Compare(ByVal x As System.Collections.Generic.KeyValuePair(Of String, String), ByVal y As System.Collections.Generic.KeyValuePair(Of String, String)) As Integer Implements System.Collections.Generic.IComparer(Of System.Collections.Generic.KeyValuePair(Of String, String)).Compare
            Dim v1 As Single
            Dim v2 As Single

            v1 = NXVersions.VersLib.SingleFromName(x.Key) * 10
            v2 = NXVersions.VersLib.SingleFromName(y.Key) * 10

            Return CInt(v1 - v2)
        End Function
    End Class

    ''' <summary>
    ''' All logging goes to the NX session log and is silent while writelog is False; with
    ''' useprefix, the assembly title and a tab come first.
    ''' </summary>
    Private Sub Write2SessionLog(ByVal msg As String, ByVal useprefix As Boolean)
        If writelog = False Then Return

        Try
            If useprefix Then
                sess.LogFile.WriteLine(My.Application.Info.Title & vbTab & msg)
            Else
                sess.LogFile.WriteLine(msg)
            End If
        Catch ex As Exception
            sess.LogFile.WriteLine(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Fades the splash in and out on its own thread. With the arguments 200 and 2500, i runs from
    ''' -199 to 190, so kval rises from 0.005 to 1 in steps of 0.005, holds for 2500 ms at i = 0,
    ''' then falls to 0.05 before the form closes; opacity is set just below kval.
    ''' </summary>
    Private Sub show_splash(ByVal args As Object)
        Dim arr As System.Array = CType(args, System.Array)
        Dim kval As Double
        Dim i As Integer
        ' ss takes the arguments as integers, in order.
        Dim ss(0 To arr.Length - 1) As Integer
        Dim arg As Object

        For Each arg In arr
            ss(i) = arg
            i += 1
        Next
        Dim tim1 As Integer
        Dim frmsp As frm_splash
        frmsp = New frm_splash
        tim1 = ss(0)
        frmsp.Opacity = 0
        frmsp.Show()
        For i = 0 - tim1 + 1 To tim1 - 10
            kval = Math.Round(1 - Math.Abs(i / tim1), 3)
            frmsp.Opacity = kval - 0.001
            System.Windows.Forms.Application.DoEvents()
            If kval = 1 Then
                System.Threading.Thread.Sleep(ss(1))
            End If
            System.Threading.Thread.Sleep(1)
        Next
        frmsp.Close()
        frmsp.Dispose()
    End Sub
    '*************************************************************
    'Name: GetUnloadOption
    'Version: 1.0.0.0 
    'Description:
    'Returns a number that specifies when to unload this user-defined object library (UDOLIB). 
    '
    '*************************************************************
    Public Function GetUnloadOption(ByVal dummy As String) As Integer

        ' Always returns 3; the dummy argument is not read.
        GetUnloadOption = 3

    End Function

    ''' <summary>
    ''' Forwards VersLib's logmsg events to the NX log with the usual prefix, subject to writelog.
    ''' </summary>
    Private Sub logfromversions(ByVal msg As String) Handles nxverslib.logmsg
        Write2SessionLog(msg, True)
    End Sub

    ' resolve for libraries for Testmode

    Public Function resolver(ByVal sender As Object, ByVal args As System.ResolveEventArgs) As System.Reflection.Assembly
        ' Satellite resource requests return Nothing at once, so the runtime falls back to the
        ' neutral resources.
        If args.Name.Contains(".resources,") Then Return Nothing
        ' An assembly already loaded under the exact full name is reused before any file is
        ' loaded.
        For Each asm In My.Application.Info.LoadedAssemblies
            If asm.FullName = args.Name Then
                Return asm
            End If
        Next
        Console.WriteLine("Resolving " & args.Name)
        Select Case True
            ' 'NXOpen,' includes the comma, so NXOpen.UF or NXOpen.Utilities do not match this
            ' case. The NXOpen assemblies come from ugrd\managed, e.g. ugrd\managed\NXOpen.dll.
            Case args.Name.StartsWith("NXOpen,"), args.Name = "NXOpen"
                Return System.Reflection.Assembly.LoadFile(IO.Path.Combine(ugrd, "managed", "NXOpen.dll"))
            Case args.Name.StartsWith("NXOpen.Utilities")
                ' Full path to dll found in NX 7.4
                Return System.Reflection.Assembly.LoadFile(IO.Path.Combine(ugrd, "managed", "NXOpen.Utilities.dll"))
            Case args.Name.StartsWith("NXOpen.UF,")
                Return System.Reflection.Assembly.LoadFile(IO.Path.Combine(ugrd, "managed", "NXOpen.UF.dll"))
            Case args.Name.StartsWith("NXOpenUI,")
                Return System.Reflection.Assembly.LoadFile(IO.Path.Combine(ugrd, "managed", "NXOpenUI.dll"))
            Case args.Name.StartsWith("NXVersions")
                ' NXVersions and NXHandles4Debug are loaded from byte arrays embedded in this
                ' assembly's resources.
                Return Reflection.Assembly.Load(My.Resources.NXVersions)
            Case args.Name.StartsWith("NXHandles4Debug")
                Return Reflection.Assembly.Load(My.Resources.NXHandles4Debug)
        End Select
        Console.WriteLine("Could not load " & args.Name)
        ' Returning Nothing lets the runtime report the load failure.
        Return Nothing
    End Function

    ''' <summary>
    ''' Checks the last kilobyte of the NX log for 'Unexpected usage of' and, if it is found,
    ''' returns the current stack trace split into lines; otherwise it returns an empty array.
    ''' </summary>
    Public Function Test4UnexpectedUsage() As String()
        ' Issue in NX: If pointers to un-existing files are stored in NX Varables, an Unexpected usage error occures
        ' There is no way to check if the variables are out-dated outside NX except by reading each var or by an API call
        Dim hl As Integer
        Dim ba() As Byte
        Dim fs As IO.FileStream
        Dim sa As String
        Dim sb() As String


        Dim nxlog As String = sess.LogFile.FileName
        Dim ntmp As String = IO.Path.Combine(IO.Path.GetTempPath, My.Application.Info.AssemblyName & ".log")
        ' The log is copied to a temp file named after this assembly and read from the copy, which
        ' is deleted at the end.
        IO.File.Copy(nxlog, ntmp)

        '100 lines a 255 char    25500
        ' Test if Log-File contains Errors
        hl = 1024                'Take last 1kb from file

        ReDim ba(0 To hl - 1)
        fs = New IO.FileStream(ntmp, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        ' Seeks 1024 bytes back from the end; the bytes are decoded as ASCII, so non-ASCII
        ' characters become '?'.
        fs.Seek(-hl, IO.SeekOrigin.End)
        fs.Read(ba, 0, hl)
        fs.Close()
        fs.Dispose()
        sa = System.Text.Encoding.ASCII.GetString(ba)
        If sa.Contains("Unexpected usage of") Then
            sb = My.Application.Info.StackTrace.Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        Else
            ' ReDim sb(-1) yields a zero-length array rather than Nothing.
            ReDim sb(-1)
        End If
        IO.File.Delete(ntmp)

        Return sb
    End Function

    ''' <summary>
    ''' EnumThreadWindows callback: records each handle in allhandles and returns True, so the
    ''' enumeration continues over all windows of the thread.
    ''' </summary>
    Private Function GetWindowHandle(ByVal hWnd As Integer, ByVal lParam As Integer) As Boolean
        allhandles.Add(hWnd)
        Return True
    End Function

End Module
