' Part of the host stand-in, written from the project's calls: more of blocks and block references:
' external and overlay references, the draw order table of a layout's block, exploding a reference (the
' block's entities transformed as the reference places them, attribute definitions included) and the
' stand-in's plain dynamic blocks.
' Dynamic blocks: a block definition is dynamic when it has properties, written in the drawing file as
'   BlockTableRecord Name=DOOR DynamicProperties="Width=900;Flip state=0;Origin!=0"
' (name=default value, a "!" after the name marks a read-only property). A reference keeps the values it
' has been given (DynamicValues="Width=1000"); the others read as the defaults. The first change of a value
' gives the reference an anonymous variant of its block (*U1, *U2, ... copying the block's entities; the
' stand-in does not evaluate parameters or actions), which names its dynamic block in DynamicMaster and in
' XData "AcDbBlockRepBTag" (1070 1, 1005 the dynamic block's handle) as the host does.

Imports System.Globalization
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public NotInheritable Class BlockTableRecord

        Private _overlay As Boolean
        Private _pathName As String = ""
        Private _dynamicProperties As String = ""
        Private _dynamicMaster As Long
        Private _drawOrder As Long

        Public Property IsFromOverlayReference As Boolean
            Get
                Return _overlay
            End Get
            Friend Set(value As Boolean)
                _overlay = value
            End Set
        End Property

        ''' <summary>The file an external reference comes from.</summary>
        Public Property PathName As String
            Get
                Return _pathName
            End Get
            Set(value As String)
                AssertWrite()
                _pathName = If(value, "")
            End Set
        End Property

        ''' <summary>The stand-in has no proxy objects.</summary>
        Public ReadOnly Property IsAProxy As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return _dynamicProperties.Trim().Length > 0
            End Get
        End Property

        <Saved("DynamicProperties")>
        Friend Property DynamicPropertyText As String
            Get
                Return _dynamicProperties
            End Get
            Set(value As String)
                AssertWrite()
                _dynamicProperties = If(value, "")
            End Set
        End Property

        ''' <summary>For an anonymous variant: the dynamic block it was made from.</summary>
        <Saved("DynamicMaster", GetType(BlockTableRecord))>
        Friend Property DynamicMasterId As ObjectId
            Get
                If Db Is Nothing OrElse _dynamicMaster = 0 Then Return ObjectId.Null
                Return New ObjectId(Db, _dynamicMaster)
            End Get
            Set(value As ObjectId)
                AssertWrite()
                _dynamicMaster = value.HandleValue
            End Set
        End Property

        Friend Sub SetOriginDirect(p As Point3d)
            RecordForUndo()
            _origin = p
        End Sub

        ''' <summary>The draw order table of a layout's block (made when first asked for); null for other blocks.</summary>
        Public ReadOnly Property DrawOrderTableId As ObjectId
            Get
                If Db Is Nothing OrElse Not IsLayout Then Return ObjectId.Null
                Dim t = TryCast(Db.Find(_drawOrder), DrawOrderTable)
                If t Is Nothing OrElse t.IsErased Then
                    t = New DrawOrderTable()
                    t.MakeResident(Db, Me)
                    _drawOrder = t.HandleValue
                End If
                Return t.ObjectId
            End Get
        End Property

        Friend Overrides Sub AfterClone(original As DBObject)
            Entities = New List(Of Long)
            _drawOrder = 0
        End Sub

        Friend Overrides Sub RemapHandles(map As Func(Of Long, Long))
            _dynamicMaster = map(_dynamicMaster)
        End Sub

        ''' <summary>The defined dynamic properties: name, default value and whether it is read-only.</summary>
        Friend Function DynamicDefinitions() As List(Of Tuple(Of String, String, Boolean))
            Dim res As New List(Of Tuple(Of String, String, Boolean))
            For Each part In _dynamicProperties.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim eq = part.IndexOf("="c)
                Dim name = If(eq < 0, part, part.Substring(0, eq)).Trim()
                Dim value = If(eq < 0, "", part.Substring(eq + 1))
                Dim ro = name.EndsWith("!")
                If ro Then name = name.Substring(0, name.Length - 1).Trim()
                res.Add(Tuple.Create(name, value, ro))
            Next
            Return res
        End Function

        Friend Sub AddDrawOrderOnLoad(t As DrawOrderTable)
            _drawOrder = t.HandleValue
        End Sub

        Friend Function DrawOrderChild() As DBObject
            Return If(Db Is Nothing OrElse _drawOrder = 0, Nothing, Db.Find(_drawOrder))
        End Function
    End Class

    Partial Public Class BlockReference

        Private _dynamicValues As String = ""

        ''' <summary>The stand-in's block references lie in the XY plane.</summary>
        Public ReadOnly Property Normal As Vector3d
            Get
                Return Vector3d.ZAxis
            End Get
        End Property

        <Saved("DynamicValues")>
        Friend Property DynamicValueText As String
            Get
                Return _dynamicValues
            End Get
            Set(value As String)
                AssertWrite()
                _dynamicValues = If(value, "")
            End Set
        End Property

        ''' <summary>The dynamic block this reference shows (its own block unless that is an anonymous variant).</summary>
        Public ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                Dim d = Definition()
                If d IsNot Nothing AndAlso Not d.DynamicMasterId.IsNull Then Return d.DynamicMasterId
                Return BlockTableRecord
            End Get
        End Property

        Private Function Master() As BlockTableRecord
            Dim id = DynamicBlockTableRecord
            Return If(id.IsNull, Nothing, TryCast(id.Database.Find(id.HandleValue), BlockTableRecord))
        End Function

        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Dim m = Master()
                Return m IsNot Nothing AndAlso m.IsDynamicBlock
            End Get
        End Property

        Public ReadOnly Property DynamicBlockReferencePropertyCollection As DynamicBlockReferencePropertyCollection
            Get
                Dim list As New List(Of DynamicBlockReferenceProperty)
                Dim m = Master()
                If m IsNot Nothing Then
                    Dim given = ParseValues(_dynamicValues)
                    For Each d In m.DynamicDefinitions()
                        Dim v = If(given.ContainsKey(d.Item1), given(d.Item1), d.Item2)
                        list.Add(New DynamicBlockReferenceProperty(Me, d.Item1, TypedDynamicValue(v), d.Item3))
                    Next
                End If
                Return New DynamicBlockReferencePropertyCollection(list)
            End Get
        End Property

        Private Shared Function ParseValues(text As String) As Dictionary(Of String, String)
            Dim res As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each part In text.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim eq = part.IndexOf("="c)
                If eq > 0 Then res(part.Substring(0, eq).Trim()) = part.Substring(eq + 1)
            Next
            Return res
        End Function

        Private Shared Function TypedDynamicValue(text As String) As Object
            Dim d As Double
            If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Return text
        End Function

        ''' <summary>Sets a dynamic property's value; the first change gives the reference its anonymous variant.</summary>
        Friend Sub SetDynamicValue(name As String, value As Object)
            AssertWrite()
            Dim given = ParseValues(_dynamicValues)
            given(name) = If(TypeOf value Is IFormattable, CType(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture), Convert.ToString(value, CultureInfo.InvariantCulture))
            _dynamicValues = String.Join(";", given.Select(Function(kv) kv.Key & "=" & kv.Value))
            Dim d = Definition()
            If Db IsNot Nothing AndAlso d IsNot Nothing AndAlso d.DynamicMasterId.IsNull Then
                Dim variantBlock = CopyBlock(d, NextAnonymousName(Db), True)
                _btr = variantBlock.HandleValue
            End If
        End Sub

        ''' <summary>Makes the reference show a static copy of its current block, under the name given (the
        ''' reference is opened for write by the conversion itself).</summary>
        Public Sub ConvertToStaticBlock(newBlockName As String)
            If String.IsNullOrEmpty(newBlockName) Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "no block name")
            If Db Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NotInDatabase)
            UpgradeOpen()
            AssertWrite()
            Dim bt = CType(Db.Find(Db.BlockTableId.HandleValue), BlockTable)
            If bt.Has(newBlockName) Then Throw New Runtime.Exception(ErrorStatus.DuplicateRecordName, newBlockName)
            Dim copy = CopyBlock(Definition(), newBlockName, False)
            _btr = copy.HandleValue
            _dynamicValues = ""
        End Sub

        ''' <summary>Makes a dynamic reference static (an anonymous block of its own); a static reference stays as it is.</summary>
        Public Sub ConvertToStaticBlock()
            If Not IsDynamicBlock OrElse Db Is Nothing Then Return
            UpgradeOpen()
            AssertWrite()
            Dim d = Definition()
            Dim copy = CopyBlock(d, NextAnonymousName(Db), False)
            _btr = copy.HandleValue
            _dynamicValues = ""
        End Sub

        Private Shared Function NextAnonymousName(db As Database) As String
            Dim bt = CType(db.Find(db.BlockTableId.HandleValue), SymbolTable)
            Dim n = 0
            For Each h In bt.Records
                Dim r = TryCast(db.Find(h), SymbolTableRecord)
                Dim k As Integer
                If r IsNot Nothing AndAlso r.Name.StartsWith("*U", StringComparison.OrdinalIgnoreCase) AndAlso Integer.TryParse(r.Name.Substring(2), k) Then n = Math.Max(n, k)
            Next
            Return "*U" & (n + 1).ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A new block of the database with copies of the source block's entities; as a variant it names its dynamic block.</summary>
        Private Function CopyBlock(source As BlockTableRecord, name As String, asVariant As Boolean) As BlockTableRecord
            Dim bt = CType(Db.Find(Db.BlockTableId.HandleValue), BlockTable)
            Dim b As New BlockTableRecord()
            b.Name = name
            b.MakeResident(Db, bt)
            bt.RecordForUndo()
            bt.Records.Add(b.HandleValue)
            b.SetOriginDirect(source.Origin)
            Dim copier As New DatabaseCopier(Db, Db)
            For Each e In source.LiveEntities()
                copier.CopyEntity(e, b)
            Next
            If asVariant Then
                Dim master = If(source.DynamicMasterId.IsNull, source, CType(Db.Find(source.DynamicMasterId.HandleValue), BlockTableRecord))
                b.DynamicMasterId = master.ObjectId
                b.XData = New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, "AcDbBlockRepBTag"),
                                           New TypedValue(1070, CShort(1)),
                                           New TypedValue(DxfCode.ExtendedDataHandle, master.Handle.ToString()))
            End If
            Return b
        End Function

        ' ---- explode, pieces, stretch points ----

        Friend Overrides Sub ExplodeInto(result As List(Of Entity))
            Dim d = Definition()
            If d Is Nothing Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "the reference has no block")
            Dim m = BlockTransform
            For Each e In d.LiveEntities()
                Dim c = CType(e.Clone(), Entity)
                c.TransformGeometry(m)
                result.Add(c)
            Next
        End Sub

        Friend Overrides Function IntersectPieces() As List(Of CurveSeg)
            Dim res As New List(Of CurveSeg)
            Dim parts As New List(Of Entity)
            ExplodeInto(parts)
            For Each p In parts
                If TypeOf p Is AttributeDefinition Then Continue For
                res.AddRange(p.IntersectPieces())
            Next
            For Each a In LiveAttributes()
                res.AddRange(a.IntersectPieces())
            Next
            Return res
        End Function

        Friend Overrides Function StretchPoints() As List(Of Point3d)
            Return New List(Of Point3d) From {Position}
        End Function

        Friend Overrides Sub AfterClone(original As DBObject)
            Attributes = New List(Of Long)
            If _btrDb Is Nothing Then _btrDb = original.Database
            _scratchTransform = Matrix3d.Identity
        End Sub

        Friend Overrides Sub RemapHandles(map As Func(Of Long, Long))
            MyBase.RemapHandles(map)
            _btr = map(_btr)
            _btrDb = Nothing
        End Sub

        ''' <summary>Position, rotation and scale that make the block transform the given matrix.</summary>
        Private Sub SetBlockTransform(m As Matrix3d)
            Dim d = Definition()
            Dim origin = If(d Is Nothing, Point3d.Origin, d.Origin)
            Dim xAxis = New Vector3d(1, 0, 0).TransformBy(m)
            Dim yAxis = New Vector3d(0, 1, 0).TransformBy(m)
            Dim zAxis = New Vector3d(0, 0, 1).TransformBy(m)
            Dim rot = Math.Atan2(xAxis.Y, xAxis.X)
            ' The Y scale is negative where the axes turn the other way round (a mirror).
            Dim sy = yAxis.Length * Math.Sign(xAxis.X * yAxis.Y - xAxis.Y * yAxis.X)
            _rotation = NormalizeAngle(rot)
            _scale = New Scale3d(xAxis.Length, If(sy = 0, yAxis.Length, sy), zAxis.Length)
            _position = origin.TransformBy(m)
        End Sub
    End Class

    Public NotInheritable Class DynamicBlockReferenceProperty
        Private ReadOnly _owner As BlockReference
        Private ReadOnly _name As String
        Private _value As Object
        Private ReadOnly _readOnly As Boolean

        Friend Sub New(owner As BlockReference, name As String, value As Object, isReadOnly As Boolean)
            _owner = owner
            _name = name
            _value = value
            _readOnly = isReadOnly
        End Sub

        Public ReadOnly Property PropertyName As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property [ReadOnly] As Boolean
            Get
                Return _readOnly
            End Get
        End Property

        Public Property Value As Object
            Get
                Return _value
            End Get
            Set(value As Object)
                If _readOnly Then Throw New Runtime.Exception(ErrorStatus.NotApplicable, "the property " & _name & " is read-only")
                _owner.SetDynamicValue(_name, value)
                _value = value
            End Set
        End Property
    End Class

    Public NotInheritable Class DynamicBlockReferencePropertyCollection
        Implements IEnumerable

        Private ReadOnly _items As List(Of DynamicBlockReferenceProperty)

        Friend Sub New(items As List(Of DynamicBlockReferenceProperty))
            _items = items
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

End Namespace
