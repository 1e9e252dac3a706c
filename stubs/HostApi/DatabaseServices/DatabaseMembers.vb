' Part of the host stand-in, written from the project's calls: more of the drawing database: its events
' (ObjectAppended when an object is added, ObjectModified for each object changed in a transaction when the
' outermost transaction commits, SystemVariableChanged when one of its header variables is set through
' the application), header values (ANGBASE, XCLIPFRAME; EXTMIN/EXTMAX computed from model space; the UCS
' X axis of the document's editor), the dimension style table and the material dictionary (both made when
' first asked for), and copying between drawings: Insert (a drawing's model space as a block) and
' WblockCloneObjects (records and entities with what they refer to: layers, linetypes, text styles and
' blocks are matched by name; a record of a name the target has already is kept and used).

Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Class ObjectEventArgs
        Inherits EventArgs

        Friend Sub New(dbObject As DBObject)
            Me.DBObject = dbObject
        End Sub

        Public ReadOnly Property DBObject As DBObject
    End Class

    Public Delegate Sub ObjectEventHandler(sender As Object, e As ObjectEventArgs)

    Public Class SystemVariableChangedEventArgs
        Inherits EventArgs

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
    End Class

    Public Delegate Sub SystemVariableChangedEventHandler(sender As Object, e As SystemVariableChangedEventArgs)

    Public Enum DuplicateRecordCloning
        Ignore = 1
    End Enum

    ''' <summary>The ids a cloning made, source to copy.</summary>
    Public NotInheritable Class IdMapping
        Implements IDisposable, IEnumerable

        Friend ReadOnly Pairs As New Dictionary(Of ObjectId, ObjectId)
        ' The sources whose copy was made by the cloning (not an object of the same name already there).
        Friend ReadOnly Cloned As New HashSet(Of ObjectId)

        Public Sub New()
        End Sub

        ''' <summary>The pairs (IdPair) of source and copy.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Pairs.Select(Function(p) New IdPair(p.Key, p.Value, Cloned.Contains(p.Key))).ToList().GetEnumerator()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public NotInheritable Class Database

        Private _angbase As Double
        Private _xclipFrame As Integer
        Private _ucsXAxis As Vector3d = Vector3d.XAxis

        Public Event ObjectAppended As ObjectEventHandler
        Public Event ObjectModified As ObjectEventHandler
        Public Event SystemVariableChanged As SystemVariableChangedEventHandler

        Friend Sub RaiseObjectAppended(o As DBObject)
            RaiseEvent ObjectAppended(Me, New ObjectEventArgs(o))
        End Sub

        Friend Sub RaiseObjectModified(o As DBObject)
            RaiseEvent ObjectModified(Me, New ObjectEventArgs(o))
        End Sub

        Friend Sub RaiseSystemVariableChanged(name As String)
            RaiseEvent SystemVariableChanged(Me, New SystemVariableChangedEventArgs(name))
        End Sub

        ' ---- header values ----

        ''' <summary>The direction of angle 0 (radians).</summary>
        Public Property Angbase As Double
            Get
                Return _angbase
            End Get
            Set(value As Double)
                _angbase = value
            End Set
        End Property

        Public Property XclipFrame As Integer
            Get
                Return _xclipFrame
            End Get
            Set(value As Integer)
                _xclipFrame = value
            End Set
        End Property

        ''' <summary>The X axis of the user coordinate system of the document's editor.</summary>
        Public ReadOnly Property Ucsxdir As Vector3d
            Get
                Return _ucsXAxis
            End Get
        End Property

        Friend Sub SetUcsXAxis(v As Vector3d)
            _ucsXAxis = v
        End Sub

        ''' <summary>The extents of model space (as the host's empty drawing has them when nothing is drawn).</summary>
        Public ReadOnly Property Extmin As Point3d
            Get
                Dim e As Extents3d
                If Not ModelExtents(e) Then Return New Point3d(1.0E+20, 1.0E+20, 1.0E+20)
                Return e.MinPoint
            End Get
        End Property

        Public ReadOnly Property Extmax As Point3d
            Get
                Dim e As Extents3d
                If Not ModelExtents(e) Then Return New Point3d(-1.0E+20, -1.0E+20, -1.0E+20)
                Return e.MaxPoint
            End Get
        End Property

        Private Function ModelExtents(ByRef ext As Extents3d) As Boolean
            Dim ms = Block(BlockTableRecord.ModelSpace)
            If ms Is Nothing Then Return False
            Dim any = False
            For Each e In ms.LiveEntities()
                If Not e.Visible Then Continue For
                Dim x As Extents3d
                If e.TryGetExtents(x) Then
                    If any Then ext.AddExtents(x) Else ext = x
                    any = True
                End If
            Next
            Return any
        End Function

        ' ---- tables and dictionaries made when first asked for ----

        Public ReadOnly Property DimStyleTableId As ObjectId
            Get
                Dim t = FirstOf(Of DimStyleTable)()
                If t Is Nothing Then
                    Dim wasLoading = Loading
                    Loading = True
                    Try
                        t = EnsureTable(Of DimStyleTable)()
                        EnsureRecord(Of DimStyleTableRecord)(t, "Standard")
                    Finally
                        Loading = wasLoading
                    End Try
                End If
                Return t.ObjectId
            End Get
        End Property

        Public ReadOnly Property MaterialDictionaryId As ObjectId
            Get
                Dim nod = NamedObjects()
                If nod Is Nothing Then Return ObjectId.Null
                If Not nod.Contains("ACAD_MATERIAL") Then
                    Dim wasLoading = Loading
                    Loading = True
                    Try
                        Dim d = NewResident(Of DBDictionary)(nod)
                        nod.AddChildOnLoad(d, "ACAD_MATERIAL")
                    Finally
                        Loading = wasLoading
                    End Try
                End If
                Return nod.GetAt("ACAD_MATERIAL")
            End Get
        End Property

        ' ---- copying between drawings ----

        ''' <summary>Makes the model space of another drawing a block of this one (its base point the other's
        ''' INSBASE); a block of that name is redefined.</summary>
        Public Function Insert(blockName As String, dataBase As Database, preserveSourceDatabase As Boolean) As ObjectId
            If dataBase Is Nothing Then Throw New ArgumentNullException(NameOf(dataBase))
            If String.IsNullOrEmpty(blockName) Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "no block name")
            Dim bt = FirstOf(Of BlockTable)()
            Dim btr = TryCast(bt.FindRecord(blockName), BlockTableRecord)
            If btr IsNot Nothing AndAlso btr.IsErased Then btr = Nothing
            If btr Is Nothing Then
                btr = New BlockTableRecord()
                btr.Name = blockName
                btr.MakeResident(Me, bt)
                bt.RecordForUndo()
                bt.Records.Add(btr.HandleValue)
            Else
                For Each e In btr.LiveEntities()
                    e.RecordForUndo()
                    e.Erased = True
                Next
            End If
            btr.SetOriginDirect(dataBase.Insbase)
            Dim ms = dataBase.Block(BlockTableRecord.ModelSpace)
            If ms IsNot Nothing Then
                Dim copier As New DatabaseCopier(dataBase, Me)
                For Each e In ms.LiveEntities()
                    copier.CopyEntity(e, btr)
                Next
            End If
            Return btr.ObjectId
        End Function

        ''' <summary>Copies the objects (of any drawing) into the owner (of this or another drawing): table records
        ''' into a table, entities into a block.</summary>
        Public Sub WblockCloneObjects(identifiers As ObjectIdCollection, id As ObjectId, mapping As IdMapping, cloning As DuplicateRecordCloning, deferTranslation As Boolean)
            If identifiers Is Nothing Then Throw New ArgumentNullException(NameOf(identifiers))
            If id.IsNull Then Throw New Runtime.Exception(ErrorStatus.NullObjectId)
            Dim target = id.Database
            Dim owner = target.Find(id.HandleValue)
            Dim copiers As New Dictionary(Of Database, DatabaseCopier)
            For Each sid As ObjectId In identifiers
                If sid.IsNull Then Continue For
                Dim src = sid.Database
                Dim copier As DatabaseCopier = Nothing
                If Not copiers.TryGetValue(src, copier) Then
                    copier = New DatabaseCopier(src, target)
                    copiers(src) = copier
                End If
                Dim o = src.Find(sid.HandleValue)
                Dim firstNew = target.NextHandle
                Dim copy As DBObject
                If TypeOf o Is SymbolTableRecord AndAlso TypeOf owner Is SymbolTable Then
                    copy = copier.MapRecord(CType(o, SymbolTableRecord))
                ElseIf TypeOf o Is Entity AndAlso TypeOf owner Is BlockTableRecord Then
                    copy = copier.CopyEntity(CType(o, Entity), CType(owner, BlockTableRecord))
                Else
                    Throw New Runtime.Exception(ErrorStatus.NotApplicable, "cannot clone " & If(o Is Nothing, "nothing", o.GetType().Name) & " into " & If(owner Is Nothing, "nothing", owner.GetType().Name))
                End If
                If mapping IsNot Nothing Then
                    mapping.Pairs(sid) = copy.ObjectId
                    If copy.HandleValue >= firstNew Then mapping.Cloned.Add(sid)
                End If
            Next
        End Sub
    End Class

    ''' <summary>Copies objects from one drawing into another (or within one), matching records by name.</summary>
    Friend NotInheritable Class DatabaseCopier

        Private ReadOnly _src As Database
        Private ReadOnly _dst As Database
        Private ReadOnly _map As New Dictionary(Of Long, Long)

        Friend Sub New(source As Database, target As Database)
            _src = source
            _dst = target
        End Sub

        ''' <summary>The handle in the target of an object of the source the copied object refers to (0: none).</summary>
        Friend Function MapHandle(h As Long) As Long
            If h = 0 Then Return 0
            If _src Is _dst Then Return h
            Dim m As Long
            If _map.TryGetValue(h, m) Then Return m
            Dim rec = TryCast(_src.Find(h), SymbolTableRecord)
            If rec Is Nothing Then Return 0
            Return MapRecord(rec).HandleValue
        End Function

        ''' <summary>The target's record of the same name, or a copy of the record (a block with its entities).</summary>
        Friend Function MapRecord(r As SymbolTableRecord) As SymbolTableRecord
            Dim m As Long
            If _map.TryGetValue(r.HandleValue, m) Then Return CType(_dst.Find(m), SymbolTableRecord)
            Dim table = _dst.Objects.Values.OfType(Of SymbolTable)().Where(Function(t) t.RecordType Is r.GetType()).OrderBy(Function(t) t.HandleValue).FirstOrDefault()
            If table Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NotApplicable, "the target drawing has no table for " & r.GetType().Name)
            Dim existing = table.FindRecord(r.Name)
            If existing IsNot Nothing AndAlso Not existing.IsErased Then
                _map(r.HandleValue) = existing.HandleValue
                Return existing
            End If
            Dim c = CType(r.Clone(), SymbolTableRecord)
            c.MakeResident(_dst, table)
            table.RecordForUndo()
            table.Records.Add(c.HandleValue)
            _map(r.HandleValue) = c.HandleValue
            c.RemapHandles(AddressOf MapHandle)
            Dim srcBlock = TryCast(r, BlockTableRecord)
            If srcBlock IsNot Nothing Then
                For Each e In srcBlock.LiveEntities()
                    CopyEntity(e, CType(c, BlockTableRecord))
                Next
            End If
            Dim layer = TryCast(c, LayerTableRecord)
            If layer IsNot Nothing Then layer.TakeDatabaseDefaults(_dst)
            Return c
        End Function

        ''' <summary>A copy of the entity (a block reference with its attributes) appended to the block.</summary>
        Friend Function CopyEntity(e As Entity, owner As BlockTableRecord) As Entity
            Dim c = CType(e.Clone(), Entity)
            c.RemapHandles(AddressOf MapHandle)
            c.MakeResident(_dst, owner)
            owner.RecordForUndo()
            owner.Entities.Add(c.HandleValue)
            c.TakeDatabaseDefaults(_dst)
            _map(e.HandleValue) = c.HandleValue
            Dim br = TryCast(e, BlockReference)
            If br IsNot Nothing Then
                Dim cbr = CType(c, BlockReference)
                For Each a In br.LiveAttributes()
                    Dim ca = CType(a.Clone(), AttributeReference)
                    ca.RemapHandles(AddressOf MapHandle)
                    ca.MakeResident(_dst, cbr)
                    cbr.Attributes.Add(ca.HandleValue)
                    ca.TakeDatabaseDefaults(_dst)
                Next
            End If
            Return c
        End Function
    End Class

End Namespace
