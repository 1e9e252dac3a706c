' Part of the host stand-in, written from the project's calls: the base of the API's objects that wrap a
' native object of the host (here: result buffers). The stand-in's objects live in managed memory only,
' so there is no native object a pointer could name: Create refuses every pointer.

Namespace Autodesk.AutoCAD.Runtime

    Public MustInherit Class DisposableWrapper
        Implements IDisposable

        Private _disposed As Boolean

        Protected Sub New()
        End Sub

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            _disposed = True
        End Sub

        ''' <summary>Wraps the host's native object at the pointer: the stand-in has none.</summary>
        Public Shared Function Create(type As Type, unmanagedPointer As IntPtr, autoDelete As Boolean) As DisposableWrapper
            If type Is Nothing Then Throw New ArgumentNullException(NameOf(type))
            If unmanagedPointer = IntPtr.Zero Then Throw New ArgumentNullException(NameOf(unmanagedPointer))
            Throw New Exception(ErrorStatus.NotApplicable, "the stand-in has no native objects to wrap")
        End Function
    End Class

End Namespace
