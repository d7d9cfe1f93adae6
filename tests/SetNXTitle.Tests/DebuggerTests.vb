Imports System.Drawing
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class DebuggerTests

    <Fact>
    Public Sub StartRestoresPositionAndListsEntries()
        SetNXTitle.My.Settings.remotepos = New Point(123, 145)
        Using frm As New SetNXTitle.frm_debug()
            frm.Show()
            Assert.Equal(New Point(123, 145), frm.Location)
            Assert.Same(frm, SetNXTitle.frm_debug.frm)
            Assert.Equal("PartOpened", DirectCast(frm.cmb_run.Items(0), KeyValuePair(Of String, MethodInfo)).Key)
            Assert.Contains(frm.cmb_run.Items.OfType(Of KeyValuePair(Of String, Type)), Function(kv) kv.Value Is GetType(SetNXTitle.frm_debug))
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ClickOnTheProcessListFillsIt()
        Using frm As New SetNXTitle.frm_debug()
            frm.Show()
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
            frm.btn_run.PerformClick()
            Assert.Equal("No Session available", frm.lst_log.Items(0))
            frm.Close()
        End Using
    End Sub

End Class
