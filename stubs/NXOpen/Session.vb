' A stand-in for NX's API (namespace NXOpen): the session that NX hands to a plug-in, with what NX
' itself does to it (open, save, close, switch the application module).
Imports System.IO

Namespace NXOpen

    Public Class Session
        Inherits MarshalByRefObject

        Private Shared theSession As Session
        Private ReadOnly _parts As New PartCollection(Me)
        Private ReadOnly _log As New LogFile(Path.Combine(Path.GetTempPath, "ugraf_" & Process.GetCurrentProcess.Id & ".syslog"))
        Friend ApplicationModule As Integer = 40
        Private _appname As String = "UG_APP_MODELING"

        Public Shared Function GetSession() As Session
            If theSession Is Nothing Then theSession = New Session()
            Return theSession
        End Function

        Public Function GetEnvironmentVariableValue(ByVal name As String) As String
            Return Environment.GetEnvironmentVariable(name)
        End Function

        Public ReadOnly Property Parts() As PartCollection
            Get
                Return _parts
            End Get
        End Property

        Public ReadOnly Property LogFile() As LogFile
            Get
                Return _log
            End Get
        End Property

        Public ReadOnly Property ApplicationName() As String
            Get
                Return _appname
            End Get
        End Property

        ''' <summary>A plain modelling session: no CAM session.</summary>
        Public ReadOnly Property CAMSession() As CAM.CAMSession
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>A plain modelling session: no CAE session.</summary>
        Public ReadOnly Property CaeSession() As CAE.CaeSession
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>The user switches the application module.</summary>
        Public Sub SetApplication(ByVal id As Integer, ByVal name As String)
            ApplicationModule = id
            _appname = name
        End Sub

        ''' <summary>The program that saves a part, as it stands in the part's history.</summary>
        Friend ReadOnly Property Program() As String
            Get
                Dim fvi = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetEntryAssembly.Location)
                Return fvi.ProductName & " " & fvi.FileVersion
            End Get
        End Property
    End Class

    Public Class LogFile
        Inherits MarshalByRefObject

        Public ReadOnly FileName As String

        Friend Sub New(ByVal file As String)
            FileName = file
        End Sub

        Public Sub WriteLine(ByVal msg As String)
            SyncLock Me
                File.AppendAllText(FileName, msg & Environment.NewLine)
            End SyncLock
        End Sub
    End Class

    Public Class NXException
        Inherits Exception

        Public Sub New(ByVal msg As String)
            MyBase.New(msg)
        End Sub
    End Class

End Namespace

Namespace NXOpen.CAM
    Public Class CAMSession
    End Class
End Namespace

Namespace NXOpen.CAE
    Public Class CaeSession
    End Class
End Namespace
