' Part of the host stand-in (the host's COM API), written from the project's calls: the application as a
' COM object (AcadApplication, from Application.AcadApplication; HostStandIn.Host.ComApplication
' makes it), its documents and its preferences. There is one for the host; it keeps one AcadDocument for
' each document it has seen. The host program shows no window and no view: HWND is 0, and zooming has
' nothing to draw. No other COM servers or native applications are registered with it.

Imports System.Runtime.CompilerServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Interop.Common

Namespace Autodesk.AutoCAD.Interop

    Public Interface IAcadApplication
        ReadOnly Property Application As AcadApplication
        ReadOnly Property Version As String
        Function GetInterfaceObject(ProgID As String) As Object
    End Interface

    Public Delegate Sub BeginQuitEventHandler(ByRef Cancel As Boolean)

    ''' <summary>The host application.</summary>
    Public Class AcadApplication
        Implements IAcadApplication

        ''' <summary>The release of the host the project is written for (its native entry points name release 24).</summary>
        Private Const HostVersion As String = "24.0"

        Private ReadOnly _documents As New ConditionalWeakTable(Of Document, AcadDocument)
        Private ReadOnly _seen As New List(Of WeakReference(Of Document))
        Private ReadOnly _preferences As New AcadPreferences()

        Friend Sub New()
            Dim manager = Core.Application.DocumentManager
            AddHandler manager.DocumentActivated, Sub(sender, e) Seen(e.Document)
            If manager.MdiActiveDocument IsNot Nothing Then Seen(manager.MdiActiveDocument)
        End Sub

        ''' <summary>The host's COM application (the one HostStandIn.Host makes).</summary>
        Friend Shared ReadOnly Property Current As AcadApplication
            Get
                Return CType(HostStandIn.Host.ComApplication, AcadApplication)
            End Get
        End Property

        Private Sub Seen(doc As Document)
            SyncLock _seen
                If Not KnownDocuments().Contains(doc) Then _seen.Add(New WeakReference(Of Document)(doc))
            End SyncLock
        End Sub

        ''' <summary>The documents this application has seen (open or since closed).</summary>
        Friend Function KnownDocuments() As List(Of Document)
            Dim list As New List(Of Document)
            For Each w In _seen
                Dim d As Document = Nothing
                If w.TryGetTarget(d) Then list.Add(d)
            Next
            Return list
        End Function

        ''' <summary>The COM object of a document (the same one each time).</summary>
        Friend Function DocumentFor(doc As Document) As AcadDocument
            Seen(doc)
            Return _documents.GetValue(doc, Function(d) New AcadDocument(d))
        End Function

        Public ReadOnly Property Application As AcadApplication Implements IAcadApplication.Application
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property ActiveDocument As AcadDocument
            Get
                Dim doc = Core.Application.DocumentManager.MdiActiveDocument
                If doc Is Nothing Then Throw Fail("No document is open.")
                Return DocumentFor(doc)
            End Get
        End Property

        Public ReadOnly Property Documents As AcadDocuments
            Get
                Return New AcadDocuments(Me)
            End Get
        End Property

        Public ReadOnly Property Version As String Implements IAcadApplication.Version
            Get
                Return HostVersion
            End Get
        End Property

        ''' <summary>The title of the host's main window: the host, then the active drawing in brackets.</summary>
        Public ReadOnly Property Caption As String
            Get
                Dim doc = Core.Application.DocumentManager.MdiActiveDocument
                Return "Host stand-in" & If(doc Is Nothing, "", " - [" & DocumentFor(doc).Name & "]")
            End Get
        End Property

        ''' <summary>The main window: the host program shows none (0).</summary>
        Public ReadOnly Property HWND As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property Preferences As AcadPreferences
            Get
                Return _preferences
            End Get
        End Property

        ''' <summary>Shows the window of the two points: the host program has no view, so there is nothing to draw.</summary>
        Public Sub ZoomWindow(LowerLeft As Object, UpperRight As Object)
            ToPoint(LowerLeft)
            ToPoint(UpperRight)
        End Sub

        ''' <summary>Shows the drawing's extents: the host program has no view, so there is nothing to draw.</summary>
        Public Sub ZoomExtents()
        End Sub

        ''' <summary>Another COM server's object: none is registered with the stand-in.</summary>
        Public Function GetInterfaceObject(ProgID As String) As Object Implements IAcadApplication.GetInterfaceObject
            Throw Fail("No COM server is registered as " & ProgID & ".")
        End Function

        ''' <summary>Loads a native application: the stand-in loads none.</summary>
        Public Sub LoadArx(Name As String)
            Throw Fail("The native application " & Name & " cannot be loaded here.")
        End Sub

        ''' <summary>Raised when the host is about to close.</summary>
        Public Event BeginQuit As BeginQuitEventHandler

        ''' <summary>For the host program when it is about to close: raises BeginQuit; True when a handler cancels.</summary>
        Friend Function RaiseBeginQuit() As Boolean
            Dim cancel = False
            RaiseEvent BeginQuit(cancel)
            Return cancel
        End Function
    End Class

    ''' <summary>The open documents.</summary>
    Public Class AcadDocuments

        Private ReadOnly _app As AcadApplication

        Friend Sub New(app As AcadApplication)
            _app = app
        End Sub

        ''' <summary>Opens the drawing as the active document (an open one is activated).</summary>
        Public Function Open(Name As String) As AcadDocument
            Try
                Return _app.DocumentFor(Core.Application.DocumentManager.Open(Name, False))
            Catch ex As Runtime.Exception
                Throw Fail(ex.Message, ex)
            End Try
        End Function
    End Class

    Public Interface IAcadPreferences
        ReadOnly Property Profiles As AcadPreferencesProfiles
    End Interface

    Public Class AcadPreferences
        Implements IAcadPreferences

        Private ReadOnly _profiles As New AcadPreferencesProfiles()

        Friend Sub New()
        End Sub

        Public ReadOnly Property Profiles As AcadPreferencesProfiles Implements IAcadPreferences.Profiles
            Get
                Return _profiles
            End Get
        End Property
    End Class

    Public Interface IAcadPreferencesProfiles
        Property ActiveProfile As String
    End Interface

    ''' <summary>The host's settings profiles: the stand-in has one, "Default".</summary>
    Public Class AcadPreferencesProfiles
        Implements IAcadPreferencesProfiles

        Private _active As String = "Default"

        Friend Sub New()
        End Sub

        Public Property ActiveProfile As String Implements IAcadPreferencesProfiles.ActiveProfile
            Get
                Return _active
            End Get
            Set(value As String)
                _active = value
            End Set
        End Property
    End Class

End Namespace
