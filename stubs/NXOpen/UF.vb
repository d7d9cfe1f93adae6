' A stand-in for NX's API (namespace NXOpen.UF): the user function calls that SetNXTitle makes,
' answered from the session.
Namespace NXOpen.UF

    Public Class UFSession
        Inherits MarshalByRefObject

        Private Shared theUFSession As UFSession
        Private ReadOnly _uf As New UFUf
        Private ReadOnly _obj As New UFObj

        Public Shared Function GetUFSession() As UFSession
            If theUFSession Is Nothing Then theUFSession = New UFSession()
            Return theUFSession
        End Function

        Public ReadOnly Property UF() As UFUf
            Get
                Return _uf
            End Get
        End Property

        Public ReadOnly Property Obj() As UFObj
            Get
                Return _obj
            End Get
        End Property
    End Class

    Public Class UFUf
        Inherits MarshalByRefObject

        ''' <summary>A plain session: no Teamcenter manager.</summary>
        Public Sub IsUgmanagerActive(ByRef active As Boolean)
            active = False
        End Sub

        Public Sub AskApplicationModule(ByRef moduleId As Integer)
            moduleId = Session.GetSession.ApplicationModule
        End Sub

        Public Sub AskSyslogFilename(ByRef filename As String)
            filename = Session.GetSession.LogFile.FileName
        End Sub
    End Class

    Public Class UFObj
        Inherits MarshalByRefObject

        ''' <summary>3 (alive) for an open part's tag, else 0 (deleted).</summary>
        Public Function AskStatus(ByVal tag As Integer) As Integer
            Return If(Session.GetSession.Parts.IsOpen(tag), 3, 0)
        End Function
    End Class

End Namespace
