Imports NXOpen
Imports NXOpen.UF

Namespace NXVersions

    ''' <summary>
    ''' Reads NX versions: of NX's program file, of the newest save of a part, and from folder or
    ''' program names.
    ''' </summary>
    Public Class VersLib

        Public Event logmsg(ByVal msg As String)

        Private ReadOnly sess As Session
        Private ReadOnly prelogs As New List(Of String)
        Private ReadOnly ugraf As String

        Public Sub New(ByVal sess As Session, ByVal ufs As UFSession, ByVal nxui As UI)
            Me.sess = sess
            Dim basedir As String = sess.GetEnvironmentVariableValue("UGII_BASE_DIR")
            If String.IsNullOrEmpty(basedir) Then
                prelogs.Add("VersLib" & vbTab & "UGII_BASE_DIR is not set.")
            Else
                ugraf = IO.Path.Combine(basedir, "NXBIN", "ugraf.exe")
                prelogs.Add("VersLib" & vbTab & "Reading the NX Version from " & ugraf)
            End If
        End Sub

        ''' <summary>The messages gathered before the caller could handle logmsg.</summary>
        Public Function GetPreLogs() As String()
            Return prelogs.ToArray
        End Function

        ''' <summary>
        ''' The version as NX names itself ("NX 12.0.2") and the full version ("NX 12.0.2.9") of
        ''' the given program file, or of UGII_BASE_DIR\NXBIN\ugraf.exe for Nothing; empty when
        ''' there is no readable file.
        ''' </summary>
        Public Function GetNXVersionFromFile(ByVal file As String) As String()
            If file Is Nothing Then file = ugraf
            If file Is Nothing OrElse Not IO.File.Exists(file) Then
                RaiseEvent logmsg("VersLib" & vbTab & "No NX program file " & file & " to read the Version from.")
                Return New String() {}
            End If
            Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(file)
            Return New String() {fvi.ProductName & " " & fvi.FileMajorPart & "." & fvi.FileMinorPart & "." & fvi.FileBuildPart,
                                 fvi.ProductName & " " & fvi.FileVersion}
        End Function

        ''' <summary>The NX version of the part's newest save, such as 12.0; -1 when never saved.</summary>
        Public Function GetPartVersion(ByVal part As BasePart) As Single
            Dim newest As BasePart.HistoryEventInformation = Nothing
            Dim newestTime As Date = Date.MinValue
            Dim t As Date
            For Each ev As BasePart.HistoryEventInformation In part.GetHistoryInformation
                If Not Date.TryParse(ev.Time, t) Then t = Date.MinValue
                If newest.Program Is Nothing OrElse t > newestTime Then
                    newest = ev
                    newestTime = t
                End If
            Next
            If newest.Program Is Nothing Then Return -1
            Return SingleFromName(newest.Program)
        End Function

        ''' <summary>
        ''' The version number in a folder or program name: "NX 12.0" gives 12.0, "NX1980" 1980,
        ''' "NX 12.0.2.9" 12.0; 0 where there is none.
        ''' </summary>
        Public Shared Function SingleFromName(ByVal name As String) As Single
            Dim m = Text.RegularExpressions.Regex.Match(name, "NX\s?(\d+(\.\d+)?)")
            If Not m.Success Then Return 0
            Return Single.Parse(m.Groups(1).Value, Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
