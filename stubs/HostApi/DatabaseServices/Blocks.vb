' Part of the host stand-in, written from the project's calls: block definitions (model space, paper space
' and named blocks), block references with their attributes.

Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>A block: model space, a layout's paper space, or a named block definition.</summary>
    Public NotInheritable Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable

        Public Shared ReadOnly ModelSpace As String = "*Model_Space"
        ''' <summary>
        ''' PaperSpace is Friend in this stub, so only this project's code can read it; in the host
        ''' API it is public, like ModelSpace.
        ''' </summary>
        Friend Shared ReadOnly PaperSpace As String = "*Paper_Space"

        Friend Entities As New List(Of Long)
        Private _origin As Point3d
        Private _xref As Boolean

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "BLOCK_RECORD"
            End Get
        End Property

        ''' <summary>The base point of the block (the point that lands on a reference's position).</summary>
        Public Property Origin As Point3d
            Get
                Return _origin
            End Get
            Set(value As Point3d)
                AssertWrite()
                _origin = value
            End Set
        End Property

        Public Property IsFromExternalReference As Boolean
            Get
                Return _xref
            End Get
            Friend Set(value As Boolean)
                _xref = value
            End Set
        End Property

        ''' <summary>The layout whose paper (or model) space this block is; null for other blocks.</summary>
        Public ReadOnly Property LayoutId As ObjectId
            Get
                If Db Is Nothing Then Return ObjectId.Null
                Dim dict = TryCast(Db.Find(Db.LayoutDictionaryId.HandleValue), DBDictionary)
                If dict Is Nothing Then Return ObjectId.Null
                For Each e In dict.Entries
                    Dim lay = TryCast(Db.Find(e.Value), Layout)
                    If lay IsNot Nothing AndAlso Not lay.IsErased AndAlso lay.BlockTableRecordId.HandleValue = HandleValue Then Return lay.ObjectId
                Next
                Return ObjectId.Null
            End Get
        End Property

        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Not LayoutId.IsNull OrElse
                    Name.StartsWith(ModelSpace, StringComparison.OrdinalIgnoreCase) OrElse
                    Name.StartsWith(PaperSpace, StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>Anonymous blocks have names that start with "*" (layout blocks excepted).</summary>
        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return Name.StartsWith("*") AndAlso Not IsLayout
            End Get
        End Property

        ''' <summary>Appends an entity to the block (the block must be open for write); the entity becomes resident.</summary>
        Public Function AppendEntity(entity As Entity) As ObjectId
            If entity Is Nothing Then Throw New ArgumentNullException(NameOf(entity))
            If Db Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NotInDatabase)
            AssertWrite()
            entity.MakeResident(Db, Me)
            entity.TakeDatabaseDefaults(Db)
            Entities.Add(entity.HandleValue)
            Return entity.ObjectId
        End Function

        ''' <summary>The references to this block in the whole drawing.</summary>
        Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
            Dim result As New ObjectIdCollection()
            If Db Is Nothing Then Return result
            Dim found As New HashSet(Of Long) From {HandleValue}
            Dim level As New List(Of Long) From {HandleValue}
            ' directOnly = False also gives the references to blocks that contain this one (nested use).
            While level.Count > 0
                Dim nextLevel As New List(Of Long)
                For Each o In Db.Objects.Values
                    Dim br = TryCast(o, BlockReference)
                    If br Is Nothing OrElse br.IsErasedOrOwnerErased OrElse Not level.Contains(br.BlockTableRecordHandle) Then Continue For
                    If Not result.Contains(br.ObjectId) Then result.Add(br.ObjectId)
                    If Not directOnly AndAlso Not found.Contains(br.OwnerHandle) Then
                        found.Add(br.OwnerHandle)
                        nextLevel.Add(br.OwnerHandle)
                    End If
                Next
                level = nextLevel
            End While
            Return result
        End Function

        Friend Function LiveEntities() As List(Of Entity)
            Dim list As New List(Of Entity)
            If Db Is Nothing Then Return list
            For Each h In Entities
                Dim e = TryCast(Db.Find(h), Entity)
                If e IsNot Nothing AndAlso Not e.IsErased Then list.Add(e)
            Next
            Return list
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return LiveEntities().Select(Function(e) e.ObjectId).ToList().GetEnumerator()
        End Function

        Friend Overrides Sub AddChildOnLoad(child As DBObject, key As String)
            If TypeOf child Is DrawOrderTable Then
                AddDrawOrderOnLoad(CType(child, DrawOrderTable))
                Return
            End If
            If Not TypeOf child Is Entity Then MyBase.AddChildOnLoad(child, key)
            Entities.Add(child.HandleValue)
        End Sub

        Friend Overrides Sub RemoveChild(handle As Long)
            Entities.Remove(handle)
        End Sub

        Friend Overrides Function Children() As IEnumerable(Of DBObject)
            Dim list = Entities.Select(Function(h) Db.Find(h)).Where(Function(o) o IsNot Nothing).ToList()
            Dim order = DrawOrderChild()
            If order IsNot Nothing Then list.Add(order)
            Return list
        End Function
    End Class

    ''' <summary>An insertion of a block: position, scale and rotation, with its own attributes.</summary>
    Public Class BlockReference
        Inherits Entity

        Private _btr As Long
        Private _btrDb As Database
        Private _position As Point3d
        Private _scale As New Scale3d(1, 1, 1)
        Private _rotation As Double
        Friend Attributes As New List(Of Long)
        ' For a scratch copy: the transformation applied since copying (its attributes stay where they are).
        Private _scratchTransform As Matrix3d = Matrix3d.Identity

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "INSERT"
            End Get
        End Property

        Friend Sub New()
        End Sub

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            _position = position
            _btr = blockTableRecord.HandleValue
            _btrDb = blockTableRecord.Database
        End Sub

        Friend ReadOnly Property BlockTableRecordHandle As Long
            Get
                Return _btr
            End Get
        End Property

        <Saved("Block", GetType(BlockTableRecord))>
        Public Property BlockTableRecord As ObjectId
            Get
                Return New ObjectId(If(Db, _btrDb), _btr)
            End Get
            Friend Set(value As ObjectId)
                AssertWrite()
                _btr = value.HandleValue
                _btrDb = value.Database
            End Set
        End Property

        Friend Function Definition() As BlockTableRecord
            Dim d = If(Db, _btrDb)
            Return If(d Is Nothing, Nothing, TryCast(d.Find(_btr), BlockTableRecord))
        End Function

        ''' <summary>The name of the block this reference inserts.</summary>
        Public ReadOnly Property Name As String
            Get
                Dim d = Definition()
                Return If(d Is Nothing, "", d.Name)
            End Get
        End Property

        Public Property Position As Point3d
            Get
                Return _position
            End Get
            Set(value As Point3d)
                AssertWrite()
                _position = value
            End Set
        End Property

        Public Property ScaleFactors As Scale3d
            Get
                Return _scale
            End Get
            Set(value As Scale3d)
                AssertWrite()
                _scale = value
            End Set
        End Property

        Public Property Rotation As Double
            Get
                Return _rotation
            End Get
            Set(value As Double)
                AssertWrite()
                _rotation = NormalizeAngle(value)
            End Set
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property

        ''' <summary>Block coordinates to world: move the block's origin to 0, scale, rotate, move to the position.
        ''' Setting it sets position, rotation and scale from the matrix.</summary>
        Public Property BlockTransform As Matrix3d
            Set(value As Matrix3d)
                AssertWrite()
                SetBlockTransform(value)
            End Set
            Get
                Dim d = Definition()
                Dim origin = If(d Is Nothing, Point3d.Origin, d.Origin)
                Dim c = Math.Cos(_rotation), s = Math.Sin(_rotation)
                Dim sx = _scale.X, sy = _scale.Y, sz = _scale.Z
                ' R * S * (p - origin) + position
                Dim m As New Matrix3d(New Double() {
                    c * sx, -s * sy, 0, 0,
                    s * sx, c * sy, 0, 0,
                    0, 0, sz, 0,
                    0, 0, 0, 1})
                Return Matrix3d.Displacement(_position.GetAsVector()) * m * Matrix3d.Displacement(origin.GetAsVector().Negate())
            End Get
        End Property

        Friend Function LiveAttributes() As List(Of AttributeReference)
            Dim list As New List(Of AttributeReference)
            If Db Is Nothing Then Return list
            For Each h In Attributes
                Dim a = TryCast(Db.Find(h), AttributeReference)
                If a IsNot Nothing AndAlso Not a.IsErased Then list.Add(a)
            Next
            Return list
        End Function

        Friend Overrides Function TryGetExtents(ByRef ext As Extents3d) As Boolean
            Dim any = False
            Dim d = Definition()
            If d IsNot Nothing Then
                Dim m = BlockTransform
                For Each e In d.LiveEntities()
                    ' Attribute definitions are not drawn in a reference (its attributes are).
                    If TypeOf e Is AttributeDefinition AndAlso Not CType(e, AttributeDefinition).Constant Then Continue For
                    If Not e.Visible Then Continue For
                    Dim x As Extents3d
                    If e.TryGetExtentsTransformed(m, x) Then
                        If any Then ext.AddExtents(x) Else ext = x
                        any = True
                    End If
                Next
            End If
            For Each a In LiveAttributes()
                If a.Invisible OrElse Not a.Visible Then Continue For
                Dim x As Extents3d
                If If(IsScratch, a.TryGetExtentsTransformed(_scratchTransform, x), a.TryGetExtents(x)) Then
                    If any Then ext.AddExtents(x) Else ext = x
                    any = True
                End If
            Next
            Return any
        End Function

        Friend Overrides Sub TransformGeometry(m As Matrix3d)
            Dim sx = _scale.X * ScaleAlong(m, _rotation)
            Dim sy = _scale.Y * ScaleAcross(m, _rotation)
            Dim sz = _scale.Z * New Vector3d(0, 0, 1).TransformBy(m).Length
            Dim newRot = TransformAngle(m, _rotation)
            ' A mirroring transformation turns the block over: negative X scale, rotated by half a turn.
            Dim det = m(0, 0) * (m(1, 1) * m(2, 2) - m(1, 2) * m(2, 1)) - m(0, 1) * (m(1, 0) * m(2, 2) - m(1, 2) * m(2, 0)) + m(0, 2) * (m(1, 0) * m(2, 1) - m(1, 1) * m(2, 0))
            If det < 0 Then
                sx = -sx
                newRot = NormalizeAngle(newRot + Math.PI)
            End If
            _position = _position.TransformBy(m)
            _rotation = newRot
            _scale = New Scale3d(sx, sy, sz)
            ' The attributes go with the reference.
            If IsScratch Then
                _scratchTransform = m * _scratchTransform
            Else
                For Each a In LiveAttributes()
                    a.RecordForUndo()
                    a.TransformGeometry(m)
                Next
            End If
        End Sub

        Friend Overrides Sub AddChildOnLoad(child As DBObject, key As String)
            If Not TypeOf child Is AttributeReference Then MyBase.AddChildOnLoad(child, key)
            Attributes.Add(child.HandleValue)
        End Sub

        Friend Overrides Sub RemoveChild(handle As Long)
            Attributes.Remove(handle)
        End Sub

        Friend Overrides Function Children() As IEnumerable(Of DBObject)
            Return Attributes.Select(Function(h) Db.Find(h)).Where(Function(o) o IsNot Nothing).ToList()
        End Function
    End Class

    ''' <summary>The attributes of one block reference, as ObjectIds.</summary>
    Public NotInheritable Class AttributeCollection
        Implements IEnumerable

        Private ReadOnly _owner As BlockReference

        Friend Sub New(owner As BlockReference)
            _owner = owner
        End Sub

        Private Function LiveIds() As List(Of ObjectId)
            Return _owner.LiveAttributes().Select(Function(a) a.ObjectId).ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return LiveIds().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As ObjectId
            Get
                Return LiveIds()(index)
            End Get
        End Property

        ''' <summary>Adds a new attribute to the reference (which must be resident and open for write).</summary>
        Public Function AppendAttribute(attribute As AttributeReference) As ObjectId
            If attribute Is Nothing Then Throw New ArgumentNullException(NameOf(attribute))
            If _owner.Database Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NotInDatabase)
            _owner.AssertWrite()
            attribute.MakeResident(_owner.Database, _owner)
            attribute.TakeDatabaseDefaults(_owner.Database)
            _owner.Attributes.Add(attribute.HandleValue)
            Return attribute.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return LiveIds().GetEnumerator()
        End Function
    End Class

End Namespace
