' Part of the host stand-in (the host's COM API), written from the project's calls: the document as a COM
' object (AcadDocument) with its selection sets, its user input (AcadUtility) and its summary
' information. A document's COM object is one per open document; it works on that document's database
' and editor. Text sent with SendCommand runs through the host program's dispatcher
' (HostStandIn.Host.SendString), in that document. The summary information (Title, Subject, Comments)
' is kept in the drawing, as an object "DrawingProperties" in the named objects dictionary under the key
' DWGPROPS, so it is written with the drawing and read back with it.

Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Interop.Common

Namespace Autodesk.AutoCAD.Interop

    Public Interface IAcadDocument
        ReadOnly Property Utility As AcadUtility
        ReadOnly Property ModelSpace As AcadModelSpace
        ReadOnly Property Database As AcadDatabase
        ReadOnly Property ActiveLayout As AcadLayout
        Property MSpace As Boolean
        Function GetVariable(Name As String) As Object
        Sub SetVariable(Name As String, Value As Object)
    End Interface

    ''' <summary>An open document.</summary>
    Public Class AcadDocument
        Implements IAcadDocument

        Friend ReadOnly Doc As Document
        Private ReadOnly _utility As AcadUtility
        Private ReadOnly _selectionSets As AcadSelectionSets
        Private _mspace As Boolean
        Private _undoMarks As Integer

        Friend Sub New(doc As Document)
            Me.Doc = doc
            _utility = New AcadUtility(Me)
            _selectionSets = New AcadSelectionSets(Me)
        End Sub

        Private ReadOnly Property Db As DatabaseServices.Database
            Get
                Return Doc.Database
            End Get
        End Property

        Public ReadOnly Property Application As AcadApplication
            Get
                Return AcadApplication.Current
            End Get
        End Property

        ''' <summary>The drawing's file name without its folder.</summary>
        Public ReadOnly Property Name As String
            Get
                Return Doc.Name.Split("\"c, "/"c).Last()
            End Get
        End Property

        ''' <summary>The document's window: the host program shows none (0).</summary>
        Public ReadOnly Property HWND As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property Blocks As AcadBlocks
            Get
                Return New AcadBlocks(Db)
            End Get
        End Property

        Public ReadOnly Property Layers As AcadLayers
            Get
                Return New AcadLayers(Db)
            End Get
        End Property

        Public ReadOnly Property ModelSpace As AcadModelSpace Implements IAcadDocument.ModelSpace
            Get
                Return CType(Wrap(Db.Block(BlockTableRecord.ModelSpace)), AcadModelSpace)
            End Get
        End Property

        Public ReadOnly Property Database As AcadDatabase Implements IAcadDocument.Database
            Get
                Return New AcadDatabase(Db)
            End Get
        End Property

        Public ReadOnly Property Utility As AcadUtility Implements IAcadDocument.Utility
            Get
                Return _utility
            End Get
        End Property

        Public ReadOnly Property SelectionSets As AcadSelectionSets
            Get
                Return _selectionSets
            End Get
        End Property

        Public ReadOnly Property SummaryInfo As AcadSummaryInfo
            Get
                Return New AcadSummaryInfo(Db)
            End Get
        End Property

        ''' <summary>The current layer (CLAYER).</summary>
        Public Property ActiveLayer As AcadLayer
            Get
                Return CType(Wrap(Db.Find(Db.Clayer.HandleValue)), AcadLayer)
            End Get
            Set(value As AcadLayer)
                If value Is Nothing OrElse value.Obj.Database IsNot Db Then Throw Fail("The layer is not one of this drawing.")
                Db.Clayer = value.Obj.ObjectId
            End Set
        End Property

        ''' <summary>The layout of the current space (the stand-in works in model space).</summary>
        Public ReadOnly Property ActiveLayout As AcadLayout Implements IAcadDocument.ActiveLayout
            Get
                Dim space = CType(Db.Find(Db.CurrentSpaceId.HandleValue), BlockTableRecord)
                Return CType(Wrap(Db.Find(space.LayoutId.HandleValue)), AcadLayout)
            End Get
        End Property

        ''' <summary>Whether model space is active in a paper space layout's viewport (kept as set).</summary>
        Public Property MSpace As Boolean Implements IAcadDocument.MSpace
            Get
                Return _mspace
            End Get
            Set(value As Boolean)
                _mspace = value
            End Set
        End Property

        ' ---- system variables ----

        Private Function HeaderProperty(name As String) As DrawingFile.SavedProperty
            Return DrawingFile.SavedProperties(GetType(DatabaseServices.Database)).FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>A system variable: one of this drawing's own (kept in its header), else one of the application's.</summary>
        Public Function GetVariable(Name As String) As Object Implements IAcadDocument.GetVariable
            Dim sp = HeaderProperty(Name)
            If sp IsNot Nothing Then
                Dim value = sp.Prop.GetValue(Db)
                If TypeOf value Is ObjectId AndAlso sp.Table IsNot Nothing Then
                    Dim rec = TryCast(Db.Find(CType(value, ObjectId).HandleValue), SymbolTableRecord)
                    Return If(rec Is Nothing, "", rec.Name)
                End If
                If TypeOf value Is Point3d Then Return ToArray(CType(value, Point3d))
                If TypeOf value Is Point2d Then Return New Double() {CType(value, Point2d).X, CType(value, Point2d).Y}
                Return value
            End If
            Try
                Dim value = Core.Application.GetSystemVariable(Name)
                If TypeOf value Is Point3d Then Return ToArray(CType(value, Point3d))
                If TypeOf value Is Point2d Then Return New Double() {CType(value, Point2d).X, CType(value, Point2d).Y}
                Return value
            Catch ex As ArgumentException
                Throw Fail("Unknown system variable " & Name & ".", ex)
            End Try
        End Function

        Public Sub SetVariable(Name As String, Value As Object) Implements IAcadDocument.SetVariable
            Dim sp = HeaderProperty(Name)
            If sp IsNot Nothing Then
                Dim t = sp.Prop.PropertyType
                If t Is GetType(ObjectId) AndAlso sp.Table IsNot Nothing Then
                    Dim table = Db.Objects.Values.OfType(Of SymbolTable)().First(Function(x) x.RecordType Is sp.Table)
                    Dim rec = table.FindRecord(CStr(Value))
                    If rec Is Nothing OrElse rec.IsErased Then Throw Fail("No " & sp.Table.Name & " named " & CStr(Value) & ".")
                    Value = rec.ObjectId
                ElseIf t Is GetType(Point3d) Then
                    Value = ToPoint(Value)
                ElseIf t.IsEnum Then
                    Value = [Enum].ToObject(t, Value)
                Else
                    Value = Convert.ChangeType(Value, t, Globalization.CultureInfo.InvariantCulture)
                End If
                sp.Prop.SetValue(Db, Value)
                Db.RaiseSystemVariableChanged(Name.ToUpperInvariant())
                Core.Application.RaiseSystemVariableChanged(Name.ToUpperInvariant())
                Return
            End If
            Try
                Core.Application.SetSystemVariable(Name, Value)
            Catch ex As ArgumentException
                Throw Fail("Unknown system variable " & Name & ".", ex)
            End Try
        End Sub

        ' ---- undo marks ----

        ''' <summary>
        ''' Begins a group of changes that the host undoes as one step. The host program has no UNDO command,
        ''' so the marks only keep their nesting (EndUndoMark must close each one).
        ''' </summary>
        Public Sub StartUndoMark()
            _undoMarks += 1
        End Sub

        Public Sub EndUndoMark()
            If _undoMarks = 0 Then Throw Fail("EndUndoMark without StartUndoMark.")
            _undoMarks -= 1
        End Sub

        ' ---- objects ----

        ''' <summary>
        ''' Copies the entities (an array of them) into the Owner block, or each into its own block when no
        ''' Owner is given; returns the copies as an Object array, in the same order.
        ''' </summary>
        Public Function CopyObjects(Objects As Object, Optional Owner As Object = Nothing) As Object
            Dim target As BlockTableRecord = Nothing
            If Owner IsNot Nothing AndAlso Owner IsNot Type.Missing Then
                Dim blk = TryCast(Owner, AcadBlock)
                If blk Is Nothing Then Throw Fail("The owner of the copies must be a block.")
                target = blk.Btr
            End If
            Dim copies As New List(Of Object)
            For Each o In ModelObjects(Objects)
                Dim ent = TryCast(o, Entity)
                If ent Is Nothing OrElse ent.IsErased Then Throw Fail("Only entities of the drawing can be copied.")
                Dim into = If(target, TryCast(ent.Database.Find(ent.OwnerHandle), BlockTableRecord))
                If into Is Nothing OrElse into.Database IsNot ent.Database Then Throw Fail("The copies must stay in the entity's drawing.")
                copies.Add(Wrap(New DatabaseCopier(ent.Database, into.Database).CopyEntity(ent, into)))
            Next
            Return copies.ToArray()
        End Function

        ' ---- commands and files ----

        ''' <summary>Runs the text on the host's command line in this document (a line break or space acts as Enter).</summary>
        Public Sub SendCommand(Command As String)
            Dim manager = Core.Application.DocumentManager
            If manager.MdiActiveDocument IsNot Doc Then manager.Activate(Doc)
            HostStandIn.Host.SendString(Command)
        End Sub

        ''' <summary>Closes the document, first saving it (to FileName, else to its own file) when SaveChanges is True.</summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional FileName As Object = Nothing)
            Dim save = SaveChanges IsNot Nothing AndAlso SaveChanges IsNot Type.Missing AndAlso CBool(SaveChanges)
            Dim target = If(FileName Is Nothing OrElse FileName Is Type.Missing, Doc.Name, CStr(FileName))
            Try
                If save Then Doc.CloseAndSave(target) Else Doc.CloseAndDiscard()
            Catch ex As Runtime.Exception
                Throw Fail(ex.Message, ex)
            End Try
            _selectionSets.Clear()
        End Sub

        ''' <summary>Writes the drawing to its file (raising BeginSave, as QSAVE does).</summary>
        Public Sub Save()
            Try
                Db.SaveAs(Doc.Name, DwgVersion.Current)
            Catch ex As Runtime.Exception
                Throw Fail(ex.Message, ex)
            End Try
        End Sub
    End Class

    ''' <summary>The named selection sets of a document.</summary>
    Public Class AcadSelectionSets

        Private ReadOnly _doc As AcadDocument
        Private ReadOnly _sets As New Dictionary(Of String, AcadSelectionSet)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(doc As AcadDocument)
            _doc = doc
        End Sub

        Public Function Item(Index As Object) As AcadSelectionSet
            Dim s As AcadSelectionSet = Nothing
            If Not _sets.TryGetValue(CStr(Index), s) Then Throw Fail("No selection set named " & CStr(Index) & ".")
            Return s
        End Function

        ''' <summary>A new, empty selection set; the name must be new.</summary>
        Public Function Add(Name As String) As AcadSelectionSet
            If _sets.ContainsKey(Name) Then Throw Fail("A selection set named " & Name & " exists already.")
            Dim s As New AcadSelectionSet(_doc, Me, Name)
            _sets(Name) = s
            Return s
        End Function

        Friend Sub Remove(name As String)
            _sets.Remove(name)
        End Sub

        Friend Sub Clear()
            _sets.Clear()
        End Sub
    End Class

    ''' <summary>A named selection set: entities of the document, in the order they were added.</summary>
    Public Class AcadSelectionSet
        Implements IEnumerable

        Private ReadOnly _doc As AcadDocument
        Private ReadOnly _owner As AcadSelectionSets
        Private ReadOnly _name As String
        Private ReadOnly _items As New List(Of Entity)

        Friend Sub New(doc As AcadDocument, owner As AcadSelectionSets, name As String)
            _doc = doc
            _owner = owner
            _name = name
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function Item(Index As Object) As AcadEntity
            Dim i = Convert.ToInt32(Index)
            If i < 0 OrElse i >= _items.Count Then Throw Fail("The selection set has no item " & i & ".")
            Return CType(Wrap(_items(i)), AcadEntity)
        End Function

        Public Sub Clear()
            _items.Clear()
        End Sub

        ''' <summary>Empties the set and removes it from the document's selection sets.</summary>
        Public Sub Delete()
            _items.Clear()
            _owner.Remove(_name)
        End Sub

        Public Sub AddItems(Items As Object)
            For Each o In ModelObjects(Items)
                Dim ent = TryCast(o, Entity)
                If ent Is Nothing Then Throw Fail("Only entities can be selected.")
                If Not _items.Contains(ent) Then _items.Add(ent)
            Next
        End Sub

        Public Sub RemoveItems(Objects As Object)
            For Each o In ModelObjects(Objects)
                _items.Remove(TryCast(o, Entity))
            Next
        End Sub

        ''' <summary>
        ''' Adds to the set the entities that pass the filter (DXF group codes and values) and the mode:
        ''' acSelectionSetAll takes those of every layout, on any layer; acSelectionSetWindow those of the
        ''' current space that lie wholly inside the window of the two points, acSelectionSetCrossing those
        ''' inside it or crossing its edges (both only on layers that are on and thawed).
        ''' </summary>
        Public Sub [Select](Mode As AcSelect, Optional Point1 As Object = Nothing, Optional Point2 As Object = Nothing,
                            Optional FilterType As Object = Nothing, Optional FilterData As Object = Nothing)
            Dim filter = FilterOf(FilterType, FilterData)
            Dim db = _doc.Doc.Database
            Dim found As IEnumerable(Of Entity)
            Select Case Mode
                Case AcSelect.acSelectionSetAll
                    found = ComSupport.Blocks(db).Where(Function(b) b.IsLayout).SelectMany(Function(b) b.LiveEntities())
                Case AcSelect.acSelectionSetWindow, AcSelect.acSelectionSetCrossing
                    Dim p1 = ToPoint(Point1), p2 = ToPoint(Point2)
                    Dim lo As New Point3d(Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y), 0)
                    Dim hi As New Point3d(Math.Max(p1.X, p2.X), Math.Max(p1.Y, p2.Y), 0)
                    Dim space = CType(db.Find(db.CurrentSpaceId.HandleValue), BlockTableRecord)
                    found = space.LiveEntities().Where(Function(e) Shown(e) AndAlso InWindow(e, lo, hi, Mode = AcSelect.acSelectionSetCrossing))
                Case Else
                    Throw Fail("The selection mode " & CInt(Mode) & " is not available.")
            End Select
            For Each e In found
                If (filter Is Nothing OrElse filter.Matches(e)) AndAlso Not _items.Contains(e) Then _items.Add(e)
            Next
        End Sub

        ''' <summary>Whether the entity is drawn: visible, on a layer that is on and thawed.</summary>
        Private Shared Function Shown(e As Entity) As Boolean
            If Not e.Visible Then Return False
            Dim layer = TryCast(e.Database.Find(e.LayerId.HandleValue), LayerTableRecord)
            Return layer Is Nothing OrElse Not (layer.IsOff OrElse layer.IsFrozen)
        End Function

        ''' <summary>Inside the window (by its extents); for a crossing window also touching it (a line by its segment, others by their extents).</summary>
        Private Shared Function InWindow(e As Entity, lo As Point3d, hi As Point3d, crossing As Boolean) As Boolean
            Dim ext As Extents3d
            If Not e.TryGetExtents(ext) Then Return False
            Dim a = ext.MinPoint, b = ext.MaxPoint
            If a.X >= lo.X AndAlso a.Y >= lo.Y AndAlso b.X <= hi.X AndAlso b.Y <= hi.Y Then Return True
            If Not crossing OrElse b.X < lo.X OrElse a.X > hi.X OrElse b.Y < lo.Y OrElse a.Y > hi.Y Then Return False
            Dim ln = TryCast(e, Line)
            If ln Is Nothing Then Return True
            Return SegmentTouches(ln.StartPoint, ln.EndPoint, lo, hi)
        End Function

        ''' <summary>Whether the segment touches the rectangle (clipped against it, Liang-Barsky).</summary>
        Private Shared Function SegmentTouches(p As Point3d, q As Point3d, lo As Point3d, hi As Point3d) As Boolean
            Dim t0 = 0.0, t1 = 1.0
            Dim dx = q.X - p.X, dy = q.Y - p.Y
            For Each c In {(-dx, p.X - lo.X), (dx, hi.X - p.X), (-dy, p.Y - lo.Y), (dy, hi.Y - p.Y)}
                If c.Item1 = 0 Then
                    If c.Item2 < 0 Then Return False
                Else
                    Dim r = c.Item2 / c.Item1
                    If c.Item1 < 0 Then t0 = Math.Max(t0, r) Else t1 = Math.Min(t1, r)
                    If t0 > t1 Then Return False
                End If
            Next
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.Select(Function(e) Wrap(e)).ToList().GetEnumerator()
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Interop.Common

    ''' <summary>User input and coordinate conversion of a document, through its editor (the host's prompts).</summary>
    Public Class AcadUtility

        Private ReadOnly _doc As AcadDocument

        Friend Sub New(doc As AcadDocument)
            _doc = doc
        End Sub

        Private ReadOnly Property Ed As Editor
            Get
                Return _doc.Doc.Editor
            End Get
        End Property

        ''' <summary>Asks for an entity; a cancelled or empty answer is an error, as at the host.</summary>
        Public Sub GetEntity(ByRef PickedObject As Object, ByRef PickedPoint As Object, Optional Prompt As Object = Nothing)
            Dim res = Ed.GetEntity(If(Prompt Is Nothing OrElse Prompt Is Type.Missing, "Select object: ", CStr(Prompt)))
            If res.Status <> PromptStatus.OK Then Throw Fail("No object was selected.")
            PickedObject = Wrap(_doc.Doc.Database.Find(res.ObjectId.HandleValue))
            PickedPoint = ToArray(res.PickedPoint)
        End Sub

        ''' <summary>Asks for a point (from the base point, if one is given); a cancelled or empty answer is an error.</summary>
        Public Function GetPoint(Optional Point As Object = Nothing, Optional Prompt As Object = Nothing) As Object
            Dim opts As New PromptPointOptions(If(Prompt Is Nothing OrElse Prompt Is Type.Missing, "", CStr(Prompt)))
            If Point IsNot Nothing AndAlso Point IsNot Type.Missing Then
                opts.UseBasePoint = True
                opts.BasePoint = ToPoint(Point)
            End If
            Dim res = Ed.GetPoint(opts)
            If res.Status <> PromptStatus.OK Then Throw Fail("No point was given.")
            Return ToArray(res.Value)
        End Function

        ''' <summary>Writes the text to the command line.</summary>
        Public Sub Prompt(Message As String)
            Ed.WriteMessage(Message)
        End Sub

        ''' <summary>
        ''' Converts a point (or, with Displacement other than 0, a vector) between world and user coordinates.
        ''' The host program shows no view: its display coordinates (model and paper space) are world coordinates.
        ''' </summary>
        Public Function TranslateCoordinates(Point As Object, FromCoordSystem As AcCoordinateSystem, ToCoordSystem As AcCoordinateSystem,
                                             Displacement As Integer, Optional OCSNormal As Object = Nothing) As Object
            Dim toWorld = Matrix3d.Identity, fromWorld = Matrix3d.Identity
            If FromCoordSystem = AcCoordinateSystem.acUCS Then toWorld = Ed.CurrentUserCoordinateSystem
            If ToCoordSystem = AcCoordinateSystem.acUCS Then fromWorld = Ed.CurrentUserCoordinateSystem.Inverse()
            Dim m = fromWorld * toWorld
            Dim p = ToPoint(Point)
            If Displacement <> 0 Then
                Dim v = New Vector3d(p.X, p.Y, p.Z).TransformBy(m)
                Return New Double() {v.X, v.Y, v.Z}
            End If
            Return ToArray(p.TransformBy(m))
        End Function
    End Class

    ''' <summary>The drawing's summary information, kept in the drawing (see DrawingProperties).</summary>
    Public Class AcadSummaryInfo

        Private ReadOnly _db As Database

        Friend Sub New(db As Database)
            _db = db
        End Sub

        Private Const Key As String = "DWGPROPS"

        Private Function Stored() As DrawingProperties
            Dim nod = _db.NamedObjects()
            If nod Is Nothing OrElse Not nod.Contains(Key) Then Return Nothing
            Return TryCast(_db.Find(nod.GetAt(Key).HandleValue), DrawingProperties)
        End Function

        ''' <summary>The stored object, made when a value is first set.</summary>
        Private Function Writable() As DrawingProperties
            Dim p = Stored()
            If p IsNot Nothing Then Return p
            Dim nod = _db.NamedObjects()
            p = New DrawingProperties()
            Change(nod, Sub() nod.SetAt(Key, p))
            Return p
        End Function

        Public Property Title As String
            Get
                Dim p = Stored()
                Return If(p Is Nothing, "", p.Title)
            End Get
            Set(value As String)
                Dim p = Writable()
                Change(p, Sub() p.Title = value)
            End Set
        End Property

        Public Property Subject As String
            Get
                Dim p = Stored()
                Return If(p Is Nothing, "", p.Subject)
            End Get
            Set(value As String)
                Dim p = Writable()
                Change(p, Sub() p.Subject = value)
            End Set
        End Property

        Public Property Comments As String
            Get
                Dim p = Stored()
                Return If(p Is Nothing, "", p.Comments)
            End Get
            Set(value As String)
                Dim p = Writable()
                Change(p, Sub() p.Comments = value)
            End Set
        End Property
    End Class

End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>The drawing's summary information (COM SummaryInfo), kept in the named objects dictionary under DWGPROPS.</summary>
    Friend NotInheritable Class DrawingProperties
        Inherits DBObject

        Private _title As String = ""
        Private _subject As String = ""
        Private _comments As String = ""

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "DWGPROPS"
            End Get
        End Property

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                AssertWrite()
                _title = If(value, "")
            End Set
        End Property

        Public Property Subject As String
            Get
                Return _subject
            End Get
            Set(value As String)
                AssertWrite()
                _subject = If(value, "")
            End Set
        End Property

        Public Property Comments As String
            Get
                Return _comments
            End Get
            Set(value As String)
                AssertWrite()
                _comments = If(value, "")
            End Set
        End Property
    End Class

End Namespace
