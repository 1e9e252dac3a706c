' Part of the host stand-in, written from the project's calls: the application, its documents and their
' events (the host's document manager over the in-memory drawing model). The host program and the tests
' open drawings and run commands through HostStandIn.Host.

Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    ''' <summary>The running host: its documents and its system variables.</summary>
    Public Class Application

        Protected Sub New()
        End Sub

        Private Shared ReadOnly _documents As New DocumentCollection()
        Private Shared ReadOnly _variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"CMDDIA", CShort(1)},
            {"OSMODE", CShort(0)},
            {"CVPORT", CShort(2)},
            {"FILEDIA", CShort(1)},
            {"EXPERT", CShort(0)},
            {"OFFSETGAPTYPE", CShort(0)},
            {"SCREENSIZE", New Geometry.Point2d(800, 600)}}

        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return _documents
            End Get
        End Property

        ''' <summary>The host's COM application object (made by HostStandIn.Host.ComApplication).</summary>
        Public Shared ReadOnly Property AcadApplication As Object
            Get
                Return HostStandIn.Host.ComApplication
            End Get
        End Property

        ''' <summary>A system variable: the drawing's own (e.g. INSBASE, CLAYER) or one of the application's.</summary>
        Public Shared Function GetSystemVariable(name As String) As Object
            Select Case name.ToUpperInvariant()
                Case "LASTPROMPT" : Return Editor.LastPrompt
                Case "PLATFORM" : Return Environment.OSVersion.ToString() & If(Environment.Is64BitProcess, " (x64)", " (x86)")
                Case "VIEWCTR"
                    ' The host program's one view (SCREENSIZE pixels) shows the drawing's extents, as
                    ' GetCurrentAcGsView does; its centre is given in the user coordinate system.
                    Dim doc = _documents.MdiActiveDocument
                    Dim lo = doc.Database.Extmin, hi = doc.Database.Extmax
                    Return (lo + (hi - lo) / 2).TransformBy(doc.Editor.CurrentUserCoordinateSystem.Inverse())
            End Select
            Dim db = HostApplicationServices.WorkingDatabase
            If db IsNot Nothing Then
                Dim value As Object = Nothing
                If DrawingVariable(db, name, value) Then Return value
            End If
            Dim v As Object = Nothing
            If _variables.TryGetValue(name, v) Then Return v
            Throw New ArgumentException("unknown system variable " & name)
        End Function

        Public Shared Sub SetSystemVariable(name As String, value As Object)
            Dim db = HostApplicationServices.WorkingDatabase
            If db IsNot Nothing AndAlso SetDrawingVariable(db, name, value) Then
                db.RaiseSystemVariableChanged(name.ToUpperInvariant())
                RaiseSystemVariableChanged(name.ToUpperInvariant())
                Return
            End If
            If Not _variables.ContainsKey(name) Then Throw New ArgumentException("unknown system variable " & name)
            _variables(name) = value
            RaiseSystemVariableChanged(name.ToUpperInvariant())
        End Sub

        ' The drawing's variables are the header properties of its Database (names compared without case);
        ' a reference to a table record (CLAYER) reads and writes as the record's name.
        Private Shared Function DrawingVariable(db As Database, name As String, ByRef value As Object) As Boolean
            Dim sp = DrawingFile.SavedProperties(GetType(Database)).FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
            If sp Is Nothing Then Return False
            value = sp.Prop.GetValue(db)
            If TypeOf value Is ObjectId AndAlso sp.Table IsNot Nothing Then
                Dim rec = TryCast(db.Find(CType(value, ObjectId).HandleValue), SymbolTableRecord)
                value = If(rec Is Nothing, "", rec.Name)
            End If
            Return True
        End Function

        Private Shared Function SetDrawingVariable(db As Database, name As String, value As Object) As Boolean
            Dim sp = DrawingFile.SavedProperties(GetType(Database)).FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
            If sp Is Nothing Then Return False
            If sp.Prop.PropertyType Is GetType(ObjectId) AndAlso TypeOf value Is String AndAlso sp.Table IsNot Nothing Then
                Dim table = db.Objects.Values.OfType(Of SymbolTable)().First(Function(t) t.RecordType Is sp.Table)
                value = table.Item(CStr(value))
            End If
            sp.Prop.SetValue(db, value)
            Return True
        End Function

        ''' <summary>Shows a window that stays open while commands go on; the host program keeps its messages flowing.</summary>
        Public Shared Sub ShowModelessDialog(formToShow As Form)
            HostStandIn.Host.AddModelessWindow(formToShow)
            formToShow.Show()
        End Sub

        ''' <summary>The host's alert box; the host program has no dialog of its own and prints the text instead.</summary>
        Public Shared Sub ShowAlertDialog(message As String)
            HostStandIn.Host.Output.WriteLine("** " & message & " **")
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices

    ''' <summary>The same application under its older name.</summary>
    Public NotInheritable Class Application
        Inherits Core.Application

        Private Sub New()
        End Sub
    End Class

    Public Class DocumentCollectionEventArgs
        Inherits EventArgs

        Friend Sub New(document As Document)
            Me.Document = document
        End Sub

        Public ReadOnly Property Document As Document
    End Class

    Public Delegate Sub DocumentCollectionEventHandler(sender As Object, e As DocumentCollectionEventArgs)

    ''' <summary>The open documents; one of them is active.</summary>
    Public NotInheritable Class DocumentCollection

        Private ReadOnly _documents As New List(Of Document)
        Private _active As Document

        Friend Sub New()
        End Sub

        Public Event DocumentActivated As DocumentCollectionEventHandler

        Public ReadOnly Property MdiActiveDocument As Document
            Get
                Return _active
            End Get
        End Property

        ''' <summary>The open document that holds the database, or Nothing.</summary>
        Public Function GetDocument(db As Database) As Document
            Return _documents.FirstOrDefault(Function(d) d.Database Is db)
        End Function

        ''' <summary>Opens a drawing file as a new document and makes it active (an open one is only activated).</summary>
        Public Function Open(fileName As String, forReadOnly As Boolean) As Document
            Dim full = IO.Path.GetFullPath(fileName)
            Dim doc = _documents.FirstOrDefault(Function(d) String.Equals(d.Name, full, StringComparison.OrdinalIgnoreCase))
            If doc Is Nothing Then
                Dim db As New Database(False, True)
                db.ReadDwgFile(full, IO.FileShare.Read, True, "")
                doc = New Document(db, full)
                _documents.Add(doc)
            End If
            Activate(doc)
            Return doc
        End Function

        ''' <summary>Adds a document for a new drawing (not yet on disk) and makes it active.</summary>
        Friend Function AddNew(fileName As String) As Document
            Dim doc As New Document(New Database(True, False), IO.Path.GetFullPath(fileName))
            _documents.Add(doc)
            Activate(doc)
            Return doc
        End Function

        Friend Sub Activate(doc As Document)
            _active = doc
            HostApplicationServices.WorkingDatabase = doc.Database
            RaiseEvent DocumentActivated(Me, New DocumentCollectionEventArgs(doc))
        End Sub

        ''' <summary>Closes every document (the host stand-in's reset for tests).</summary>
        Friend Sub CloseAll()
            _documents.Clear()
            _active = Nothing
            HostApplicationServices.WorkingDatabase = Nothing
        End Sub
    End Class

    Public Class CommandEventArgs
        Inherits EventArgs

        Friend Sub New(globalCommandName As String)
            Me.GlobalCommandName = globalCommandName
        End Sub

        ''' <summary>The command's name in upper case, as the host reports it.</summary>
        Public ReadOnly Property GlobalCommandName As String
    End Class

    Public Delegate Sub CommandEventHandler(sender As Object, e As CommandEventArgs)

    ''' <summary>An open drawing: its database, its editor (command line) and its name (the full file path).</summary>
    Public NotInheritable Class Document

        Private ReadOnly _database As Database
        Private ReadOnly _editor As Editor
        Private _lockCount As Integer

        Friend Sub New(database As Database, name As String)
            _database = database
            Me.Name = name
            _editor = New Editor(Me)
        End Sub

        Public Event CommandWillStart As CommandEventHandler
        Public Event CommandEnded As CommandEventHandler

        Public ReadOnly Property Database As Database
            Get
                Return _database
            End Get
        End Property

        Public ReadOnly Property Editor As Editor
            Get
                Return _editor
            End Get
        End Property

        Public Property Name As String
            Get
                Return _name
            End Get
            Friend Set(value As String)
                _name = value
            End Set
        End Property
        Private _name As String

        Public ReadOnly Property TransactionManager As DatabaseServices.TransactionManager
            Get
                Return _database.TransactionManager
            End Get
        End Property

        ''' <summary>Locks the document for changes from outside a command; disposing the lock ends it.</summary>
        Public Function LockDocument() As DocumentLock
            _lockCount += 1
            Return New DocumentLock(Me)
        End Function

        Friend Sub Unlock()
            If _lockCount > 0 Then _lockCount -= 1
        End Sub

        Friend Sub RaiseCommandWillStart(name As String)
            _editor.CommandStarting()
            RaiseEvent CommandWillStart(Me, New CommandEventArgs(name.ToUpperInvariant()))
        End Sub

        ''' <summary>Ends the command; when no command is left running the editor enters its quiescent state.</summary>
        Friend Sub RaiseCommandEnded(name As String)
            RaiseEvent CommandEnded(Me, New CommandEventArgs(name.ToUpperInvariant()))
            _editor.CommandFinished()
        End Sub
    End Class

    Public NotInheritable Class DocumentLock
        Implements IDisposable

        Private _document As Document

        Friend Sub New(document As Document)
            _document = document
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _document IsNot Nothing Then _document.Unlock()
            _document = Nothing
        End Sub
    End Class

End Namespace
