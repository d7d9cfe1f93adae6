Imports System.Drawing
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' These tests drive frm_debug inside the test process and share frm_debug.frm and My.Settings, so
''' the assembly attribute runs them one at a time.
''' </summary>
Public Class DebuggerTests

    <Fact>
    Public Sub StartRestoresPositionAndListsEntries()
        ' The position is stored before the form is built, so Show must read it back and place the
        ' form at 123,145.
        SetNXTitle.My.Settings.remotepos = New Point(123, 145)
        Using frm As New SetNXTitle.frm_debug()
            frm.Show()
            Assert.Equal(New Point(123, 145), frm.Location)
            Assert.Same(frm, SetNXTitle.frm_debug.frm)
            ' Run entries are listed as pairs: methods as name and MethodInfo, with PartOpened
            ' first, and forms as name and Type, with frm_debug among them.
            Assert.Equal("PartOpened", DirectCast(frm.cmb_run.Items(0), KeyValuePair(Of String, MethodInfo)).Key)
            Assert.Contains(frm.cmb_run.Items.OfType(Of KeyValuePair(Of String, Type)), Function(kv) kv.Value Is GetType(SetNXTitle.frm_debug))
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ClickOnTheProcessListFillsIt()
        Using frm As New SetNXTitle.frm_debug()
            frm.Show()
            ' OnClick is protected, so the click is raised by reflection; the test expects NoStr
            ' to be selected and the log to start with "Process NONE".
            GetType(Windows.Forms.Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm.cmb_proc, {EventArgs.Empty})
            Assert.Equal(SetNXTitle.frm_debug.NamedProcess.NoStr, frm.cmb_proc.SelectedItem.ToString)
            Assert.StartsWith("Process NONE", frm.lst_log.Items(0).ToString)
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub RunWithoutSessionLogsIt()
        Using frm As New SetNXTitle.frm_debug()
            frm.Show()
            ' No process is chosen, so Run has no session to call into and only logs that.
            frm.btn_run.PerformClick()
            Assert.Equal("No Session available", frm.lst_log.Items(0))
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ConnectsToNXAndDisconnects()
        Using host As New NXHost(Nothing), frm As New SetNXTitle.frm_debug()
            frm.Show()
            Dim nx As New SetNXTitle.frm_debug.NamedProcess(Process.GetProcessById(host.Id)) With {.Title = "NX 12"}
            frm.cmb_proc.Items.AddRange({nx, New SetNXTitle.frm_debug.NamedProcess(Nothing)})
            frm.cmb_proc.SelectedIndex = 0
            Assert.Contains("NX 12 is connected to Port " & host.Id, frm.lst_log.Items.Cast(Of String))
            ' The entry with no process drops the previous connection.
            frm.cmb_proc.SelectedIndex = 1
            Assert.Contains("Disconnecting NX 12", frm.lst_log.Items.Cast(Of String))

            ' A port that listens on IPv6 loopback alone refuses the connection.
            Dim refusing As New Net.Sockets.TcpListener(Net.IPAddress.IPv6Loopback, Process.GetCurrentProcess.Id)
            ' The port is this test process's id, the one tried for the "NX 11" entry that wraps
            ' the current process.
            refusing.Start()
            frm.cmb_proc.Items.Add(New SetNXTitle.frm_debug.NamedProcess(Process.GetCurrentProcess) With {.Title = "NX 11"})
            frm.cmb_proc.SelectedIndex = 2
            refusing.Stop()
            Assert.Equal("NX 11 is NOT connected", frm.lst_log.Items(frm.lst_log.Items.Count - 1))
            ' After the failed connection, the empty entry leaves Run with no session again.
            frm.cmb_proc.SelectedIndex = 1
            frm.btn_run.PerformClick()
            Assert.Equal("No Session available", frm.lst_log.Items(frm.lst_log.Items.Count - 1))
            frm.Close()
        End Using
    End Sub

End Class
