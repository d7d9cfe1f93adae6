' A stand-in for NX's main program (ugraf.exe), the host that loads SetNXTitle: it shows NX's main
' window, loads the plug-in, calls its entries as NX does, and carries out its user's commands,
' one a line from standard input. Like NX, it serves its session to the debugger over remoting.
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports NXOpen

Module ugraf

    Private window As Form
    Private plugin As Reflection.Assembly

    Sub Main(ByVal args() As String)
        Dim sess As Session = Session.GetSession
        window = New Form With {.Text = "NX", .Size = New Drawing.Size(800, 600)}
        NXOpenUI.FormUtilities.SetDefaultParentWindowHandle(window.Handle)
        Serve(sess)
        Console.WriteLine(sess.LogFile.FileName)
        ' The plug-in's own libraries are found beside it.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(sender, e)
                Dim beside As String = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(args(0))), New Reflection.AssemblyName(e.Name).Name & ".dll")
                Return If(IO.File.Exists(beside), Reflection.Assembly.LoadFrom(beside), Nothing)
            End Function
        plugin = Reflection.Assembly.LoadFrom(args(0))
        sess.LogFile.WriteLine("GetUnloadOption returned " & CallEntry("GetUnloadOption", ""))
        AddHandler window.Shown, Sub()
                                     CallEntry("Startup")
                                     For Each part In args.Skip(1)
                                         Run("open " & part)
                                     Next
                                     Dim reader As New Threading.Thread(AddressOf ReadCommands) With {.IsBackground = True}
                                     reader.Start()
                                 End Sub
        Application.Run(window)
    End Sub

    ''' <summary>
    ''' Publishes Session, UFSession and UI over HTTP on the first free port from the process id up
    ''' to ten above it, where the debugger looks for them.
    ''' </summary>
    Private Sub Serve(ByVal sess As Session)
        Dim port As Integer = Process.GetCurrentProcess.Id
        For i As Integer = 0 To 10
            Try
                ChannelServices.RegisterChannel(New Http.HttpChannel(port + i), False)
                Exit For
            Catch ex As Net.Sockets.SocketException
            End Try
        Next
        RemotingServices.Marshal(sess, "Session")
        RemotingServices.Marshal(UF.UFSession.GetUFSession, "UFSession")
        RemotingServices.Marshal(UI.GetUI, "UI")
    End Sub

    ''' <summary>Calls the plug-in's public entry of this name, as NX does.</summary>
    Private Function CallEntry(ByVal name As String, ByVal ParamArray args() As Object) As Object
        For Each t In plugin.GetTypes
            Dim m = t.GetMethod(name, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
            If m IsNot Nothing Then Return m.Invoke(Nothing, args)
        Next
        Return Nothing
    End Function

    Private Sub ReadCommands()
        Dim line As String = Console.ReadLine
        Do Until line Is Nothing OrElse line = "quit"
            Dim cmd As String = line
            window.Invoke(Sub() Run(cmd))
            line = Console.ReadLine
        Loop
        window.Invoke(Sub() window.Close())
    End Sub

    ''' <summary>open FILE, new FILE, save, saveas FILE, close, work FILE, app ID NAME, dialog.</summary>
    Private Sub Run(ByVal line As String)
        Dim parts As PartCollection = Session.GetSession.Parts
        Dim words() As String = line.Split(New Char() {" "c}, 2)
        Dim arg As String = If(words.Length > 1, words(1), "")
        Try
            Select Case words(0)
                Case "open"
                    parts.Open(arg)
                Case "new"
                    parts.NewPart(arg)
                Case "save"
                    parts.Work.Save()
                Case "saveas"
                    parts.Work.SaveAs(arg)
                Case "close"
                    parts.Close(parts.Work)
                Case "work"
                    Dim part As BasePart = parts.Find(arg)
                    If part Is Nothing Then Throw New NXException("Part is not open: " & arg)
                    parts.SetWork(part)
                Case "app"
                    Dim app() As String = arg.Split(New Char() {" "c}, 2)
                    Session.GetSession.SetApplication(CInt(app(0)), app(app.Length - 1))
                Case "dialog"
                    UI.GetUI.RaiseUtilityFunctionVisibility(True)
                Case Else
                    Console.WriteLine("Unknown command: " & line)
            End Select
        Catch ex As Exception
            Console.WriteLine(line & ": " & ex.Message)
        End Try
    End Sub

End Module
