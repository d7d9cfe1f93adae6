' A stand-in for NX's API (namespaces NXOpen and NXOpenUI): NX's user interface, its utility
' dialogs and its main window.
Namespace NXOpen

    Public Class UI
        Inherits MarshalByRefObject

        Public Delegate Sub UtilityFunctionVisibilityHandler(ByVal visible As Boolean)

        Private Shared theUI As UI
        Private ReadOnly _selection As New SelectionManager
        Private ReadOnly handlers As New Dictionary(Of Integer, UtilityFunctionVisibilityHandler)
        Private lastId As Integer

        Public Shared Function GetUI() As UI
            If theUI Is Nothing Then theUI = New UI()
            Return theUI
        End Function

        Public ReadOnly Property SelectionManager() As SelectionManager
            Get
                Return _selection
            End Get
        End Property

        Public Function AddUtilityFunctionVisibilityHandler(ByVal handler As UtilityFunctionVisibilityHandler) As Integer
            lastId += 1
            handlers.Add(lastId, handler)
            Return lastId
        End Function

        Public Sub RemoveUtilityFunctionVisibilityHandler(ByVal id As Integer)
            handlers.Remove(id)
        End Sub

        ''' <summary>A utility dialog becomes visible again, or is hidden.</summary>
        Public Sub RaiseUtilityFunctionVisibility(ByVal visible As Boolean)
            For Each h In handlers.Values.ToList
                h(visible)
            Next
        End Sub
    End Class

    Public Class SelectionManager
        Inherits MarshalByRefObject
    End Class

End Namespace

Namespace NXOpenUI

    Public Class FormUtilities
        Private Shared mainWindow As IntPtr

        ''' <summary>
        ''' Gives IntPtr.Zero until the host calls SetDefaultParentWindowHandle; in NX it gives the
        ''' handle of NX's main window.
        ''' </summary>
        Public Shared Function GetDefaultParentWindowHandle() As IntPtr
            Return mainWindow
        End Function

        ''' <summary>The host names its main window.</summary>
        Public Shared Sub SetDefaultParentWindowHandle(ByVal handle As IntPtr)
            mainWindow = handle
        End Sub
    End Class

End Namespace
