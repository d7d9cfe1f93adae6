' Provides a debug window that attaches to a running ugraf process through .NET remoting and runs
' code of this assembly against it. Choosing an entry in cmb_proc first drops any current
' connection. connect then finds a TCP listener at a port derived from the process id and builds
' Session, UFSession and UI proxies on localhost at that port. It confirms the link by calling
' through them. The proxies sit in shared fields that btn_run and other code use. GetConnection
' and GetListener pass their port to the Find predicates through the shared tmpport field.
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Threading
Imports NXOpen
Imports NXOpen.UF
Imports System.Reflection

Public Class frm_debug


#Region "Variable and Properties"
    ''' <summary>
    ''' Set to the form instance on load so shared code such as ResetState can reach it.
    ''' </summary>
    Public Shared frm As frm_debug

    ''' <summary>
    ''' Remoting proxies shared by the whole class. connect assigns them and disconnect sets them to
    ''' Nothing, and btn_run treats a Nothing sess as having no session.
    ''' </summary>
    Friend Shared sess As Session
    Friend Shared ufs As UFSession
    Friend Shared nxui As NXOpen.UI
    Private ug_root_dir As String
    ''' <summary>
    ''' Assigned only when connect reports the chosen process as connected; disconnect sets it back
    ''' to Nothing.
    ''' </summary>
    Dim connectedProc As NamedProcess
    ''' <summary>
    ''' Architecture of the executing assembly; when it is X86, btn_run also requires connectedProc.
    ''' </summary>
    Public Shared pa As System.Reflection.ProcessorArchitecture


    ''' <summary>
    ''' Holds a process's id, name, main window title and handle, plus the port and connected flag
    ''' that connect fills in. A Nothing process gets id -1, handle -1 and NoStr for name and title,
    ''' and serves as the no-connection entry in cmb_proc.
    ''' </summary>
    Public Class NamedProcess
        Public Sub New(ByVal proc As Process)
            Me.Proc = proc
            If proc Is Nothing Then
                Me.Id = -1
                Me.Name = NamedProcess.NoStr
                Me.Title = NamedProcess.NoStr
                Me.Handle = -1
            Else
                Me.Id = proc.Id
                Me.Name = proc.ProcessName
                Me.Title = proc.MainWindowTitle
                Me.Handle = proc.MainWindowHandle
            End If

        End Sub

        Public Proc As Process
        Public connected As Boolean
        Public Port As Integer
        Public Title As String
        Public ReadOnly Handle As Integer
        Public ReadOnly Id As Integer
        Public ReadOnly Name As String
        Public Shared NoStr As String = "NONE"
        Private allhandles As List(Of Integer)

        ''' <summary>
        ''' cmb_proc shows items through ToString, so each entry reads as its window title, or NoStr
        ''' for the empty entry.
        ''' </summary>
        Public Overrides Function ToString() As String
            If Proc Is Nothing Then
                Return NamedProcess.NoStr
            Else
                Return Title
            End If
        End Function

        Private Function GetWindowHandle(ByVal hWnd As Integer, ByVal lParam As Integer) As Boolean
            allhandles.Add(hWnd)
            Return True
        End Function

        ''' <summary>
        ''' String.Compare is culture-aware, so the NoStr entry is sorted alphabetically among the
        ''' real titles rather than being placed first.
        ''' </summary>
        Public Class NPComparer
            Implements IComparer(Of NamedProcess)

            Public Function Compare(ByVal x As NamedProcess, ByVal y As NamedProcess) As Integer Implements System.Collections.Generic.IComparer(Of NamedProcess).Compare
                ' sort on title
                Return String.Compare(x.Title, y.Title)
            End Function
        End Class
    End Class
#End Region

    Public Sub New()
        InitializeComponent()
        ' The Load handler is attached here rather than with Handles.
        AddHandler Me.Load, AddressOf frm_main_Load
    End Sub

#Region "handlers"
    ''' <summary>
    ''' Restores the saved position and size, and lists what btn_run can run: PartOpened and the
    ''' types of this assembly.
    ''' </summary>
    Private Sub frm_main_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        frm = Me
        pa = Assembly.GetExecutingAssembly.GetName.ProcessorArchitecture
        Location = My.Settings.remotepos
        Size = My.Settings.remotesize
        cmb_run.DisplayMember = "Key"
        ' PartOpened is a private instance method, hence the NonPublic and Instance flags. Its
        ' MethodInfo value type lets btn_run tell it apart from the Type entries.
        cmb_run.Items.Add(New KeyValuePair(Of String, MethodInfo)("PartOpened", Me.GetType.GetMethod("PartOpened", BindingFlags.NonPublic Or BindingFlags.Instance)))
        ' Every type of the assembly is listed, this form included. Selecting one that has no
        ' public parameterless Main only logs a message when run.
        For Each ty As Type In Assembly.GetExecutingAssembly.GetTypes
            cmb_run.Items.Add(New KeyValuePair(Of String, Type)(ty.Name, ty))
        Next
        ' PartOpened was added first, so it becomes the default choice.
        cmb_run.SelectedIndex = 0
    End Sub

    Private Sub frm_main_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Returning to Normal first makes Location and Size report the restored bounds, not the
        ' minimized or maximized ones.
        If Windows.Forms.FormWindowState.Normal <> WindowState Then
            WindowState = FormWindowState.Normal
        End If
        My.Settings.remotepos = Location
        My.Settings.remotesize = Size
        My.Settings.Save()
    End Sub

    Private Sub btn_exit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_exit.Click
        Me.Close()
    End Sub

    Private Sub btn_clear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_clear.Click
        Me.lst_log.Items.Clear()
    End Sub

    Private Sub btn_run_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_run.Click
        If sess Is Nothing Then
            log("No Session available")
            Return
        Else
            log("running in " & sess.ToString & " Title " & If(Me.connectedProc Is Nothing, NamedProcess.NoStr, Me.connectedProc.Proc.MainWindowTitle))
        End If

        ' X86 builds additionally refuse to run without a connected process.
        If pa = Reflection.ProcessorArchitecture.X86 Then
            If Me.connectedProc Is Nothing Then
                log("No Connection")
                Return
            End If

        End If

        If TypeOf Me.cmb_run.SelectedItem Is KeyValuePair(Of String, Type) Then
            Dim ty As Type = DirectCast(Me.cmb_run.SelectedItem, KeyValuePair(Of String, Type)).Value
            Try
                ' The empty type array restricts the search to a public Main with no parameters.
                ' Invoking it with no target works only when it is Shared; otherwise the exception
                ' is logged.
                Dim met As MethodInfo = ty.GetMethod("Main", New Type() {})
                If met Is Nothing Then
                    log("No MAIN found in " & ty.Name)
                    Return
                End If
                met.Invoke(Nothing, Nothing)
                ' ResetState brings the window back once the run code calls it.
                Me.WindowState = FormWindowState.Minimized
            Catch ex As Exception
                log(ex.Message)
            End Try
        ElseIf TypeOf Me.cmb_run.SelectedItem Is KeyValuePair(Of String, MethodInfo) Then
            Dim met As MethodInfo = DirectCast(Me.cmb_run.SelectedItem, KeyValuePair(Of String, MethodInfo)).Value
            Try
                ' Runs on this form instance, so PartOpened can reach log and sess.
                met.Invoke(Me, Nothing)
            Catch ex As Exception
                log(ex.Message)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Calls SetHeader.Startup, then PartCreatedRenamedSaved on the remote session's BaseWork part,
    ''' and logs both integer results. btn_run has already checked that sess is set.
    ''' </summary>
    Private Sub PartOpened()
        Dim res As Integer = SetHeader.Startup()
        log("Result of Startup is " & res)

        res = SetHeader.PartCreatedRenamedSaved(sess.Parts.BaseWork)
        log("Result of PartCreated is " & res)

    End Sub

    ''' <summary>
    ''' Relies on frm, which is set during Load.
    ''' </summary>
    Friend Shared Sub ResetState()
        frm.WindowState = FormWindowState.Normal
    End Sub
#End Region

#Region "methods"
    Public Delegate Sub logDlg(ByVal item As String)
    <System.Diagnostics.DebuggerStepThrough()> _
    Public Sub log(ByVal msg As String)
        ' Calls from other threads are marshalled synchronously onto the UI thread with Invoke.
        If Me.lst_log.InvokeRequired Then
            Dim d As New logDlg(AddressOf logSafe)
            Me.Invoke(d, New Object() {msg})
        Else
            logSafe(msg)
        End If
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub logSafe(ByVal item As String)
        Me.lst_log.Items.Add(item)
        ' Scrolls to the newest line. DoEvents lets the list repaint while the UI thread sleeps
        ' through the one-second retry loops.
        Me.lst_log.TopIndex = Me.lst_log.Items.Count - 1
        Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub logFromNXTitles(ByVal msg As String)
        log(msg)
    End Sub
#End Region

#Region "Connect"
    ''' <summary>
    ''' Rebuilds the process list on each click from processes named ugraf. Titles that are empty or
    ''' "Work in Progress" are skipped. Among processes sharing a title, only the first found is
    ''' kept.
    ''' </summary>
    Private Sub cmb_proc_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmb_proc.Click
        Dim nxprocs As Process() = Process.GetProcessesByName("ugraf")
        Dim listitems As New List(Of String)
        Dim allproc As New List(Of NamedProcess)
        For Each pro In nxprocs
            Dim nproc As New NamedProcess(pro)
            If nproc.Title = "Work in Progress" Then
                Continue For
            End If
            If nproc.Title = "" Then
                Continue For
            End If
            If Not listitems.Contains(nproc.Title) Then
                listitems.Add(nproc.Title)
                allproc.Add(nproc)
            End If
        Next
        ' Adds the empty entry so the user can choose to stay disconnected.
        allproc.Add(New NamedProcess(Nothing))
        listitems.Add(NamedProcess.NoStr)
        Me.cmb_proc.Items.Clear()
        allproc.Sort(New NamedProcess.NPComparer)
        listitems.Sort()

        For i As Integer = 0 To allproc.Count - 1
            Me.cmb_proc.Items.Add(allproc(i))
            Me.log(("Process " & allproc(i).Name).PadRight(24) & _
                   ("Id: " & allproc(i).Id).PadRight(16) & _
                   "Title: " & allproc(i).Title & _
                   vbTab & "MainWindowHandle " & allproc(i).Handle)
        Next

        log("")
        ' Items.Clear leaves nothing selected, so setting index 0 raises SelectedIndexChanged.
        ' That handler disconnects the current process and connects to the first entry in title
        ' order.
        cmb_proc.SelectedIndex = 0
        cmb_proc.Select(0, 0)
    End Sub

    Private Sub cmb_proc_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmb_proc.SelectedIndexChanged
        Dim procobj As NamedProcess = DirectCast(cmb_proc.SelectedItem, NamedProcess)

        If Not (connectedProc Is Nothing) Then
            If connectedProc.connected Then

                log("Disconnecting " & connectedProc.ToString)


                Dim tmptext As String = String.Format("{0} disconnected from Port {1}", connectedProc.ToString, connectedProc.Port)
                tmpport = connectedProc.Port
                ' Makes up to ten attempts, one second apart. Each runs disconnect on its own
                ' thread and waits for it without a timeout. It stops once GetConnection no longer
                ' sees a connection pair on the old port.
                For i As Integer = 0 To 9

                    log("Try to disconnect ...")
                    Dim t As New Thread(AddressOf disconnect)
                    t.Start(connectedProc)
                    t.Join(-1)
                    If GetConnection(tmpport) Is Nothing Then
                        log(tmptext)
                        Exit For
                    End If
                    Thread.Sleep(1000)

                Next

            End If
        End If

        ' The NoStr entry ends here, after the old connection is dropped, so nothing is connected.
        If procobj.ToString = NamedProcess.NoStr Then

            Return
        End If

        connect(procobj)

        If procobj.connected Then
            connectedProc = procobj
            log(procobj.ToString & " is connected to Port " & connectedProc.Port)
        Else
            log(procobj.ToString & " is NOT connected")
            ' The proxies of a failed connection are dropped, so that run finds no session.
            disconnect(procobj)
        End If

        cmb_proc.Update()
        cmb_proc.Select(0, 0)
    End Sub

    ''' <summary>
    ''' First tries the process id as the port. Example: for id 4120 with no listener there, it
    ''' tries 4121 through 4130, sleeping one second after each miss. If none listens, it returns
    ''' with connected False and Port 4130, and the proxies are left unchanged.
    ''' </summary>
    Private Sub connect(ByRef procobj As NamedProcess)
        procobj.Port = procobj.Proc.Id
        Dim l As IPEndPoint = GetListener(procobj.Port)
        If l Is Nothing Then
            log(procobj.ToString & " not listening on Port " & procobj.Port)

            For i As Integer = 0 To 9
                procobj.Port += 1
                log("Trying Port " & procobj.Port & " ...")
                l = GetListener(procobj.Port)
                If Not (l Is Nothing) Then
                    Exit For
                End If

                Thread.Sleep(1000)
            Next
            If l Is Nothing Then
                Return
            End If
        End If

        ' Activator.GetObject only builds proxies; nothing crosses the network until a member is
        ' called.
        sess = DirectCast(Activator.GetObject(GetType(Session), "http://localhost:" + procobj.Port.ToString + "/Session"), Session)
        ufs = DirectCast(Activator.GetObject(GetType(UFSession), "http://localhost:" + procobj.Port.ToString + "/UFSession"), UFSession)
        nxui = DirectCast(Activator.GetObject(GetType(NXOpen.UI), "http://localhost:" + procobj.Port.ToString + "/UI"), NXOpen.UI)

        ' A plain TCP connect to the port, checked with GetConnection while it is open, tests
        ' whether anything accepts connections there.
        Dim cx As TcpClient = New TcpClient()

        Dim c As TcpConnectionInformation = Nothing
        Try
            cx.Connect(System.Net.Dns.GetHostName(), procobj.Port)
            c = GetConnection(procobj.Port)
        Catch ex As SocketException
            ' A refused connection leaves c Nothing, and is logged as failed below.
        End Try
        cx.Close()
        If c Is Nothing Then
            log("Connection to " & procobj.Port & " failed")
            procobj.Port = -1
            Return
        End If
        Dim errname As String = ""
        ' The first real remote call. It fills errname by reference and opens the remoting
        ' connection that the next GetConnection must find.
        ufs.UF.AskSyslogFilename(errname)

        c = GetConnection(procobj.Port)
        ' Fails unless a connection pair on the port is found in the Established state after the
        ' remote call.
        If c Is Nothing OrElse c.State <> TcpState.Established Then
            log("Connection to " & System.Runtime.Remoting.RemotingServices.GetRealProxy(ufs).GetProxiedType.Name & " failed")
            procobj.Port = -1
            Return
        End If

        ' Each condition is a remote call through a different proxy. All three must give a usable
        ' answer before the process counts as connected.
        If Not (sess.LogFile Is Nothing) AndAlso errname.Length > 0 AndAlso (nxui.SelectionManager IsNot Nothing) Then
            procobj.connected = True
        Else
            procobj.connected = False
        End If


    End Sub

    ''' <summary>
    ''' Takes an Object so it can serve as a thread start with a parameter. It clears all shared
    ''' proxies and connectedProc whatever argument is passed, then forces a garbage collection.
    ''' </summary>
    Private Sub disconnect(ByVal procobj As Object)
        sess = Nothing
        ufs = Nothing
        nxui = Nothing
        connectedProc = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Returns each active TCP listener port once, in the order the system reports them.
    ''' </summary>
    Private Shared Function GetListenerPorts() As Integer()

        Dim lPorts As New List(Of Integer)

        For Each l As IPEndPoint In IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpListeners
            If Not lPorts.Contains(l.Port) Then
                lPorts.Add(l.Port)
            End If
        Next
        Return lPorts.ToArray

    End Function
    ''' <summary>
    ''' Returns the server side of a connection whose two ends are both on this machine. Example: a
    ''' client at local port 51000 linked to port 4120 gives the rows 4120→51000 and 51000→4120. The
    ''' first row is returned because its remote port 51000 equals the second row's local port. It
    ''' sets tmpport for the predicates, so calls must not overlap.
    ''' </summary>
    Private Shared Function GetConnection(ByVal port As Integer) As TcpConnectionInformation
        Dim cn() As TcpConnectionInformation = IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections
        tmpport = port
        Dim x() As TcpConnectionInformation = Array.FindAll(Of TcpConnectionInformation)(cn, AddressOf FindLocalPort)
        For Each c As TcpConnectionInformation In x
            Dim y() As TcpConnectionInformation = Array.FindAll(Of TcpConnectionInformation)(cn, AddressOf FindRemotePort)
            For Each c2 As TcpConnectionInformation In y
                If c.RemoteEndPoint.Port = c2.LocalEndPoint.Port Then
                    Return c
                End If
            Next

        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' The port read by FindLocalPort, FindRemotePort and FindListener, written just before each
    ''' search.
    ''' </summary>
    Private Shared tmpport As Integer
    Private Shared Function FindLocalPort(ByVal connection As Net.NetworkInformation.TcpConnectionInformation) As Boolean
        If connection.LocalEndPoint.Port = tmpport Then
            Return True
        End If
        Return False
    End Function

    Private Shared Function FindRemotePort(ByVal connection As Net.NetworkInformation.TcpConnectionInformation) As Boolean
        If connection.RemoteEndPoint.Port = tmpport Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the first active TCP listener on the port, on any address, or Nothing.
    ''' </summary>
    Private Shared Function GetListener(ByVal port As Integer) As Net.IPEndPoint
        Dim cn() As IPEndPoint = IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpListeners
        tmpport = port
        Return Array.Find(Of IPEndPoint)(cn, AddressOf FindListener)
    End Function

    Private Shared Function FindListener(ByVal listener As Net.IPEndPoint) As Boolean
        If listener.Port = tmpport Then
            Return True
        End If
        Return False
    End Function

#End Region

End Class
