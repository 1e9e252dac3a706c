' Part of the host stand-in, written from the project's calls: the base of every object in a drawing
' (DBObject) and of every drawable object (Entity). Write access is checked as in the host: a resident
' object changes only while it is open for write, and each change is recorded in the top transaction so
' that an aborted transaction puts the object back as it was.

Imports System.Reflection
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>Marks a property the drawing file and LIST leave out (it repeats another one).</summary>
    <AttributeUsage(AttributeTargets.Property)>
    Friend NotInheritable Class NotSavedAttribute
        Inherits Attribute
    End Class

    ''' <summary>Marks a non-public property the drawing file and LIST include, or gives a property its name there.</summary>
    <AttributeUsage(AttributeTargets.Property)>
    Friend NotInheritable Class SavedAttribute
        Inherits Attribute
        ''' <param name="name">The name in the file (Nothing: the property's own name).</param>
        ''' <param name="table">For an ObjectId that refers to a table record: the record type; the file then holds the record's name.</param>
        Public Sub New(Optional name As String = Nothing, Optional table As Type = Nothing)
            Me.Name = name
            Me.Table = table
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property Table As Type
    End Class

    Partial Public MustInherit Class DBObject
        Implements IDisposable

        Friend Db As Database
        Friend HandleValue As Long
        Friend OwnerHandle As Long
        Friend Erased As Boolean
        ' Opened for write outside any transaction (only objects added without one).
        Friend OpenOutsideTransaction As Boolean
        ' A scratch copy (used for extents under a transformation): never checked, never recorded.
        Friend IsScratch As Boolean

        ''' <summary>The name of the object's class in DXF files.</summary>
        Friend MustOverride ReadOnly Property DxfName As String

        Public ReadOnly Property ObjectId As ObjectId
            Get
                If Db Is Nothing Then Return ObjectId.Null
                Return New ObjectId(Db, HandleValue)
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(HandleValue)
            End Get
        End Property

        Public ReadOnly Property OwnerId As ObjectId
            Get
                If Db Is Nothing Then Return ObjectId.Null
                Return New ObjectId(Db, OwnerHandle)
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return Db
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return Erased
            End Get
        End Property

        Friend ReadOnly Property IsErasedOrOwnerErased As Boolean
            Get
                If Erased Then Return True
                ' An attribute goes with its block reference.
                Dim owner = If(Db Is Nothing, Nothing, Db.Find(OwnerHandle))
                Return TypeOf owner Is BlockReference AndAlso owner.Erased
            End Get
        End Property

        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                If Db Is Nothing OrElse Db.Loading OrElse IsScratch OrElse OpenOutsideTransaction Then Return True
                Return TransactionManager.IsOpenForWrite(Me)
            End Get
        End Property

        ''' <summary>Opens the object for write in the top transaction (as the host, refused on a locked layer).</summary>
        Public Sub UpgradeOpen()
            If Db Is Nothing OrElse IsWriteEnabled Then Return
            CheckLockedLayer()
            Dim tr = Db.TransactionManager.TopTransaction
            If tr Is Nothing Then
                OpenOutsideTransaction = True
            Else
                tr.WriteOpened.Add(Me)
            End If
        End Sub

        Public Sub [Erase]()
            [Erase](True)
        End Sub

        Public Overridable Sub [Erase](erasing As Boolean)
            If Db Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NotInDatabase)
            If Erased = erasing Then Return
            AssertWrite()
            Erased = erasing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Disposed = True
        End Sub

        ''' <summary>Throws unless the object may change now, and records its state for undo before the first change.</summary>
        Friend Sub AssertWrite()
            If Db Is Nothing OrElse Db.Loading OrElse IsScratch Then Return
            If Not IsWriteEnabled Then Throw New Runtime.Exception(ErrorStatus.NotOpenForWrite)
            Dim tr = TransactionManager.WriteOwner(Me)
            If tr Is Nothing Then tr = Db.TransactionManager.TopTransaction
            If tr IsNot Nothing Then tr.RecordBeforeChange(Me)
        End Sub

        Friend Overridable Sub CheckLockedLayer()
        End Sub

        ''' <summary>Records the state for undo without an open check (for changes the host makes itself).</summary>
        Friend Sub RecordForUndo()
            If Db Is Nothing OrElse Db.Loading OrElse IsScratch Then Return
            Dim tr = TransactionManager.WriteOwner(Me)
            If tr Is Nothing Then tr = Db.TransactionManager.TopTransaction
            If tr IsNot Nothing Then tr.RecordBeforeChange(Me)
        End Sub

        ''' <summary>Adds a child object read from a file (an entity of a block, a record of a table, …).</summary>
        Friend Overridable Sub AddChildOnLoad(child As DBObject, key As String)
            Throw New Runtime.Exception(ErrorStatus.InvalidInput, child.GetType().Name & " cannot belong to " & Me.GetType().Name)
        End Sub

        ''' <summary>Drops a child that an aborted transaction removes.</summary>
        Friend Overridable Sub RemoveChild(handle As Long)
        End Sub

        ''' <summary>The objects this object owns directly, in order (for writing and LIST).</summary>
        Friend Overridable Function Children() As IEnumerable(Of DBObject)
            Return Array.Empty(Of DBObject)()
        End Function

        ''' <summary>Makes this object resident in db with the given owner (used by AppendEntity, Add, SetAt …).</summary>
        Friend Sub MakeResident(db As Database, owner As DBObject)
            If Me.Db IsNot Nothing Then Throw New Runtime.Exception(ErrorStatus.AlreadyInDb)
            db.AddObject(Me, 0)
            OwnerHandle = If(owner Is Nothing, 0, owner.HandleValue)
            If Not db.Loading Then db.RaiseObjectAppended(Me)
        End Sub

        ' ---- state copies for undo ----

        Private Shared ReadOnly FieldCache As New Dictionary(Of Type, FieldInfo())

        Private Shared Function StateFields(t As Type) As FieldInfo()
            SyncLock FieldCache
                Dim f As FieldInfo() = Nothing
                If Not FieldCache.TryGetValue(t, f) Then
                    Dim list As New List(Of FieldInfo)
                    Dim cur = t
                    While cur IsNot Nothing AndAlso cur IsNot GetType(Object)
                        For Each fi In cur.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                            If fi.Name <> NameOf(Db) AndAlso fi.Name <> NameOf(HandleValue) Then list.Add(fi)
                        Next
                        cur = cur.BaseType
                    End While
                    f = list.ToArray()
                    FieldCache(t) = f
                End If
                Return f
            End SyncLock
        End Function

        Private Shared Function CopyValue(v As Object) As Object
            If v Is Nothing Then Return Nothing
            Dim t = v.GetType()
            If TypeOf v Is Array Then Return CType(v, Array).Clone()
            If t.IsGenericType AndAlso (t.GetGenericTypeDefinition() Is GetType(List(Of )) OrElse t.GetGenericTypeDefinition() Is GetType(Dictionary(Of ,))) Then
                Return Activator.CreateInstance(t, v)
            End If
            Return v
        End Function

        Friend Function CaptureState() As Object()
            Dim fields = StateFields(Me.GetType())
            Dim values(fields.Length - 1) As Object
            For i = 0 To fields.Length - 1
                values(i) = CopyValue(fields(i).GetValue(Me))
            Next
            Return values
        End Function

        Friend Sub RestoreState(values As Object())
            Dim fields = StateFields(Me.GetType())
            For i = 0 To fields.Length - 1
                fields(i).SetValue(Me, CopyValue(values(i)))
            Next
        End Sub

        ''' <summary>A detached copy that may be changed freely (for computations only).</summary>
        Friend Function ScratchCopy() As DBObject
            Dim c = CType(MemberwiseClone(), DBObject)
            c.RestoreState(CaptureState())
            c.IsScratch = True
            Return c
        End Function
    End Class

    Public Enum LineWeight
        ByLayer = -1
        ByBlock = -2
    End Enum

    ''' <summary>An object that is drawn: it has a layer, a colour, a linetype … and geometry.</summary>
    Public MustInherit Class Entity
        Inherits DBObject

        Private _layer As Long
        Private _linetype As Long
        Private _color As Autodesk.AutoCAD.Colors.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByLayer, 256)
        Private _lineWeight As LineWeight = LineWeight.ByLayer
        Private _linetypeScale As Double = 1
        Private _visible As Boolean = True
        Private _transparency As Transparency

        ' The database used to look up layer and linetype names: its own, or the working database.
        Private Function NameDb() As Database
            If Db IsNot Nothing Then Return Db
            If SourceDb IsNot Nothing AndAlso Not SourceDb.IsDisposed Then Return SourceDb
            Dim w = HostApplicationServices.WorkingDatabase
            If w Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NotInDatabase)
            Return w
        End Function

        <NotSaved>
        Public Property LayerId As ObjectId
            Get
                If _layer = 0 Then Return ObjectId.Null
                Return New ObjectId(NameDb(), _layer)
            End Get
            Set(value As ObjectId)
                AssertWrite()
                If value.IsNull Then Throw New Runtime.Exception(ErrorStatus.NullObjectId)
                If Not TypeOf value.Database.Find(value.HandleValue) Is LayerTableRecord Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "not a layer")
                _layer = value.HandleValue
            End Set
        End Property

        Public Property Layer As String
            Get
                If _layer = 0 Then Return ""
                Dim rec = TryCast(NameDb().Find(_layer), SymbolTableRecord)
                Return If(rec Is Nothing, "", rec.Name)
            End Get
            Set(value As String)
                AssertWrite()
                Dim db = NameDb()
                Dim table = CType(db.Find(db.LayerTableId.HandleValue), SymbolTable)
                Dim rec = table.FindRecord(value)
                If rec Is Nothing Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound, "layer " & value)
                _layer = rec.HandleValue
            End Set
        End Property

        <NotSaved>
        Public Property LinetypeId As ObjectId
            Get
                If _linetype = 0 Then Return ObjectId.Null
                Return New ObjectId(NameDb(), _linetype)
            End Get
            Set(value As ObjectId)
                AssertWrite()
                If value.IsNull Then Throw New Runtime.Exception(ErrorStatus.NullObjectId)
                _linetype = value.HandleValue
            End Set
        End Property

        ' A new entity outside any database has no linetype yet: its name reads "" (as its layer's does).
        <NotSaved>
        Public Property Linetype As String
            Get
                If _linetype = 0 Then Return ""
                Dim rec = TryCast(NameDb().Find(_linetype), SymbolTableRecord)
                Return If(rec Is Nothing, "ByLayer", rec.Name)
            End Get
            Set(value As String)
                AssertWrite()
                Dim db = NameDb()
                Dim table = CType(db.Find(db.LinetypeTableId.HandleValue), SymbolTable)
                Dim rec = table.FindRecord(value)
                If rec Is Nothing Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound, "linetype " & value)
                _linetype = rec.HandleValue
            End Set
        End Property

        ' In the drawing file an entity without a linetype is written as the default ByLayer, which it gets in a database.
        <Saved("Linetype")>
        Friend Property LinetypeText As String
            Get
                Return If(_linetype = 0, "ByLayer", Linetype)
            End Get
            Set(value As String)
                Linetype = value
            End Set
        End Property

        Public Property Color As Color
            Get
                Return _color
            End Get
            Set(value As Color)
                AssertWrite()
                _color = value
            End Set
        End Property

        ''' <summary>0 is ByBlock, 256 ByLayer.</summary>
        <NotSaved>
        Public Property ColorIndex As Integer
            Get
                Return _color.ColorIndex
            End Get
            Set(value As Integer)
                AssertWrite()
                _color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, CShort(value))
            End Set
        End Property

        Public Property LineWeight As LineWeight
            Get
                Return _lineWeight
            End Get
            Set(value As LineWeight)
                AssertWrite()
                _lineWeight = value
            End Set
        End Property

        Public Property LinetypeScale As Double
            Get
                Return _linetypeScale
            End Get
            Set(value As Double)
                AssertWrite()
                _linetypeScale = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                AssertWrite()
                _visible = value
            End Set
        End Property

        Public Property Transparency As Transparency
            Get
                Return _transparency
            End Get
            Set(value As Transparency)
                AssertWrite()
                _transparency = value
            End Set
        End Property

        ''' <summary>The block (model space, a layout or a block definition) the entity belongs to.</summary>
        Public ReadOnly Property BlockId As ObjectId
            Get
                Return OwnerId
            End Get
        End Property

        Public ReadOnly Property BlockName As String
            Get
                Dim owner = TryCast(If(Db Is Nothing, Nothing, Db.Find(OwnerHandle)), BlockTableRecord)
                Return If(owner Is Nothing, "", owner.Name)
            End Get
        End Property

        ''' <summary>The entity's axis-aligned bounding box in world coordinates.</summary>
        Public ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim e As Extents3d
                If Not TryGetExtents(e) Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "the entity has no extents")
                Return e
            End Get
        End Property

        Friend MustOverride Function TryGetExtents(ByRef ext As Extents3d) As Boolean

        ''' <summary>The extents the entity would have after the transformation (the entity itself does not change).</summary>
        Friend Function TryGetExtentsTransformed(m As Matrix3d, ByRef ext As Extents3d) As Boolean
            Dim c = CType(ScratchCopy(), Entity)
            c.TransformGeometry(m)
            Return c.TryGetExtents(ext)
        End Function

        ''' <summary>Redraws the entity: nothing is shown here.</summary>
        Public Sub Draw()
        End Sub

        Public Sub TransformBy(transform As Matrix3d)
            AssertWrite()
            TransformGeometry(transform)
        End Sub

        Friend MustOverride Sub TransformGeometry(m As Matrix3d)

        ''' <summary>Sets layer and linetype from the database's defaults where the entity has none yet.</summary>
        Friend Overridable Sub TakeDatabaseDefaults(db As Database)
            If _layer = 0 OrElse Not TypeOf db.Find(_layer) Is LayerTableRecord Then _layer = db.Clayer.HandleValue
            If _linetype = 0 OrElse Not TypeOf db.Find(_linetype) Is LinetypeTableRecord Then
                Dim lt = CType(db.Find(db.LinetypeTableId.HandleValue), SymbolTable).FindRecord("ByLayer")
                If lt IsNot Nothing Then _linetype = lt.HandleValue
            End If
        End Sub

        Friend Overrides Sub CheckLockedLayer()
            If Db Is Nothing OrElse _layer = 0 Then Return
            Dim rec = TryCast(Db.Find(_layer), LayerTableRecord)
            If rec IsNot Nothing AndAlso rec.IsLocked Then Throw New Runtime.Exception(ErrorStatus.OnLockedLayer)
        End Sub

        ' ---- geometry helpers for the entity types ----

        Friend Shared Function ExtentsOf(points As IEnumerable(Of Point3d)) As Extents3d
            Dim first = True
            Dim e As Extents3d
            For Each p In points
                If first Then
                    e = New Extents3d(p, p)
                    first = False
                Else
                    e.AddPoint(p)
                End If
            Next
            Return e
        End Function

        ''' <summary>The rotation in the XY plane of direction (1,0,0) turned by angle, after the transformation.</summary>
        Friend Shared Function TransformAngle(m As Matrix3d, angle As Double) As Double
            Dim d = New Vector3d(Math.Cos(angle), Math.Sin(angle), 0).TransformBy(m)
            Return NormalizeAngle(Math.Atan2(d.Y, d.X))
        End Function

        Friend Shared Function NormalizeAngle(a As Double) As Double
            Dim twoPi = 2 * Math.PI
            a = a Mod twoPi
            If a < 0 Then a += twoPi
            If Math.Abs(a - twoPi) < 0.000000000001 Then a = 0
            Return a
        End Function

        ''' <summary>The length a unit length perpendicular to angle in the XY plane gets under the transformation.</summary>
        Friend Shared Function ScaleAcross(m As Matrix3d, angle As Double) As Double
            Return New Vector3d(-Math.Sin(angle), Math.Cos(angle), 0).TransformBy(m).Length
        End Function

        Friend Shared Function ScaleAlong(m As Matrix3d, angle As Double) As Double
            Return New Vector3d(Math.Cos(angle), Math.Sin(angle), 0).TransformBy(m).Length
        End Function
    End Class

End Namespace
