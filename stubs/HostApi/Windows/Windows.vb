' Part of the host stand-in, written from the project's calls: the host's windows namespace: a window with
' its place, size and state (in device-independent units) and the palette set, a dockable window of
' palettes. Nothing is shown on screen by these: the host program has no main window, and the stand-in's
' main window fills the primary screen. A palette set is a plain record of its settings.

Imports System.Windows.Forms

Namespace Autodesk.AutoCAD.Windows

    Public Enum DockSides
        None = 0
    End Enum

    Public Class Window

        Public Enum State
            Normal = 0
            Minimized = 1
        End Enum

        Private _location As System.Windows.Point
        Private _size As System.Windows.Size
        Private _state As State = State.Normal

        Friend Sub New()
        End Sub

        ''' <summary>The host's main window: the primary screen (an empty one where there is no display).</summary>
        Friend Shared ReadOnly Property MainWindowOfHost As Window
            Get
                Dim b As Drawing.Rectangle
                Try
                    b = Screen.PrimaryScreen.Bounds
                Catch ex As System.Exception
                    b = Drawing.Rectangle.Empty
                End Try
                Return New Window With {._location = New System.Windows.Point(b.X, b.Y), ._size = New System.Windows.Size(b.Width, b.Height)}
            End Get
        End Property

        Public Property DeviceIndependentLocation As System.Windows.Point
            Get
                Return _location
            End Get
            Set(value As System.Windows.Point)
                _location = value
            End Set
        End Property

        Public ReadOnly Property DeviceIndependentSize As System.Windows.Size
            Get
                Return _size
            End Get
        End Property

        Public Property WindowState As State
            Get
                Return _state
            End Get
            Set(value As State)
                _state = value
            End Set
        End Property
    End Class

    Public Class PaletteSet
        Inherits Window
        Implements IDisposable

        Private _disposed As Boolean

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
        Public Property Dock As DockSides = DockSides.None
        Public Property Size As System.Drawing.Size = New System.Drawing.Size(300, 400)
        Public Property PaletteSize As System.Drawing.Size = New System.Drawing.Size(300, 400)
        Public Property Visible As Boolean
        Public Property AutoRollUp As Boolean
        Public Property RolledUp As Boolean
        ''' <summary>Whether the palette set keeps the keyboard focus (kept only: the host program shows no palettes).</summary>
        Public Property KeepFocus As Boolean

        ''' <summary>The palette shown in front (set by Activate).</summary>
        Friend ActivePalette As Integer

        Public Sub Activate(index As Integer)
            ActivePalette = index
        End Sub

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            _disposed = True
        End Sub
    End Class

End Namespace
