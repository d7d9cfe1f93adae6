' A stand-in for NX's API (namespace NXOpen): the parts of a session. A part file is plain text,
' each line "time;program" one save event of the part's history.
Imports System.IO

Namespace NXOpen

    Public Class TaggedObject
        Inherits MarshalByRefObject

        Private Shared lastTag As Integer
        ''' <summary>
        ''' Tags here are integers counted up from 1 per object; in NX, TaggedObject.Tag is of the
        ''' NXOpen.Tag type and its value is assigned by NX.
        ''' </summary>
        Public ReadOnly Tag As Integer = Threading.Interlocked.Increment(lastTag)
    End Class

    Public Class BasePart
        Inherits TaggedObject

        Public Structure HistoryEventInformation
            Public Time As String
            Public Program As String
        End Structure

        Private ReadOnly session As Session
        Private _path As String
        Friend Closed As Boolean
        Private ReadOnly history As New List(Of HistoryEventInformation)

        Friend Sub New(ByVal session As Session, ByVal file As String)
            Me.session = session
            _path = Path.GetFullPath(file)
            If Not IO.File.Exists(_path) Then Return
            For Each line In IO.File.ReadAllLines(_path)
                Dim cols = line.Split(";"c)
                If cols.Length = 2 Then history.Add(New HistoryEventInformation With {.Time = cols(0), .Program = cols(1)})
            Next
        End Sub

        Public ReadOnly Property FullPath() As String
            Get
                CheckAlive()
                Return _path
            End Get
        End Property

        Public ReadOnly Property Leaf() As String
            Get
                CheckAlive()
                Return Path.GetFileNameWithoutExtension(_path)
            End Get
        End Property

        Private Sub CheckAlive()
            If Closed Then Throw New NXException("Part has been closed")
        End Sub

        Public Function GetHistoryInformation() As HistoryEventInformation()
            Return history.ToArray
        End Function

        ''' <summary>The user saves the part: its file gets a new history event.</summary>
        Public Sub Save()
            history.Add(New HistoryEventInformation With {.Time = Now.ToString("yyyy-MM-dd HH:mm:ss"), .Program = session.Program})
            IO.File.WriteAllLines(_path, history.Select(Function(h) h.Time & ";" & h.Program))
            session.Parts.Raise("Saved", Me)
        End Sub

        ''' <summary>The user saves the part under a new name.</summary>
        Public Sub SaveAs(ByVal file As String)
            _path = Path.GetFullPath(file)
            session.Parts.Raise("Renamed", Me)
            Save()
        End Sub
    End Class

    Public Class PartCollection
        Inherits MarshalByRefObject

        Public Delegate Sub PartHandler(ByVal part As BasePart)

        Private ReadOnly session As Session
        Private ReadOnly openParts As New List(Of BasePart)
        Private _work As BasePart
        Private ReadOnly handlers As New Dictionary(Of Integer, KeyValuePair(Of String, PartHandler))
        Private lastId As Integer

        Friend Sub New(ByVal session As Session)
            Me.session = session
        End Sub

        Public ReadOnly Property BaseWork() As BasePart
            Get
                Return _work
            End Get
        End Property

        ''' <summary>
        ''' Returns the same object as BaseWork in this stub; in NX, Work is typed Part while
        ''' BaseWork is typed BasePart.
        ''' </summary>
        Public ReadOnly Property Work() As BasePart
            Get
                Return _work
            End Get
        End Property

        ''' <summary>The open part with this file, or Nothing.</summary>
        Public Function Find(ByVal file As String) As BasePart
            Return openParts.Find(Function(p) p.FullPath = Path.GetFullPath(file))
        End Function

        ''' <summary>The user opens a part file.</summary>
        Public Function Open(ByVal file As String) As BasePart
            If Not IO.File.Exists(file) Then Throw New NXException("File not found: " & file)
            Return Add(New BasePart(session, file))
        End Function

        ''' <summary>The user creates a new part; its file is written when it is saved.</summary>
        Public Function NewPart(ByVal file As String) As BasePart
            Return Add(New BasePart(session, file))
        End Function

        Private Function Add(ByVal part As BasePart) As BasePart
            openParts.Add(part)
            Raise("Created", part)
            SetWork(part)
            Return part
        End Function

        ''' <summary>The user makes an open part the work part.</summary>
        Public Sub SetWork(ByVal part As BasePart)
            _work = part
            Raise("WorkChanged", part)
        End Sub

        ''' <summary>The user closes a part; another open part, or none, becomes the work part.</summary>
        Public Sub Close(ByVal part As BasePart)
            Raise("Closed", part)
            openParts.Remove(part)
            part.Closed = True
            If _work Is part Then SetWork(openParts.LastOrDefault)
        End Sub

        Friend Sub Raise(ByVal kind As String, ByVal part As BasePart)
            For Each h In handlers.Values.ToList
                If h.Key = kind Then h.Value.Invoke(part)
            Next
        End Sub

        Friend Function IsOpen(ByVal tag As Integer) As Boolean
            Return openParts.Exists(Function(p) p.Tag = tag)
        End Function

        Private Function AddOf(ByVal kind As String, ByVal handler As PartHandler) As Integer
            lastId += 1
            handlers.Add(lastId, New KeyValuePair(Of String, PartHandler)(kind, handler))
            Return lastId
        End Function

        Public Function AddPartCreatedHandler(ByVal handler As PartHandler) As Integer
            Return AddOf("Created", handler)
        End Function

        Public Function AddPartRenamedHandler(ByVal handler As PartHandler) As Integer
            Return AddOf("Renamed", handler)
        End Function

        Public Function AddWorkPartChangedHandler(ByVal handler As PartHandler) As Integer
            Return AddOf("WorkChanged", handler)
        End Function

        Public Function AddPartSavedHandler(ByVal handler As PartHandler) As Integer
            Return AddOf("Saved", handler)
        End Function

        Public Function AddPartClosedHandler(ByVal handler As PartHandler) As Integer
            Return AddOf("Closed", handler)
        End Function

        Public Sub RemovePartCreatedHandler(ByVal id As Integer)
            handlers.Remove(id)
        End Sub

        Public Sub RemovePartRenamedHandler(ByVal id As Integer)
            handlers.Remove(id)
        End Sub

        Public Sub RemoveWorkPartChangedHandler(ByVal id As Integer)
            handlers.Remove(id)
        End Sub

        Public Sub RemovePartSavedHandler(ByVal id As Integer)
            handlers.Remove(id)
        End Sub

        Public Sub RemovePartClosedHandler(ByVal id As Integer)
            handlers.Remove(id)
        End Sub
    End Class

End Namespace
