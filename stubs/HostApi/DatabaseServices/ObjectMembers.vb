' Part of the host stand-in, written from the project's calls: what every object and every entity of the
' drawing model offers besides its own data: extended data (XData) by registered application, copies
' (Clone, CopyFrom), the state flags of an open object, and for entities: properties taken from another
' entity or from the database, highlighting (remembered only, nothing is drawn), materials, exploding,
' stretch points and the meeting points of two entities (IntersectWith, computed exactly in the XY plane
' on the entities' pieces, see CurveGeometry.vb).
' XData in the drawing file: XData="1001=APP|1000=text|1040=1.5|1070=3|1010=1,2,3|1005=2A" (items joined by
' "|", each group code = value; points x,y,z with "." decimals). Setting XData replaces the data of each
' application the buffer names; an application named with no data after it loses its data. The stand-in
' keeps no table of registered applications, so any name is accepted.
' The stand-in's objects live in managed memory only: UnmanagedObject is the null pointer.

Imports System.Globalization
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public MustInherit Class DBObject

        Private _xdata As New List(Of TypedValue)
        ' Set by Dispose; only a copy outside any database counts as disposed (a resident object opens again).
        Friend Disposed As Boolean
        ' For a copy outside any database: the database its layer, linetype and style handles belong to.
        Friend SourceDb As Database

        ' ---- XData ----

        Public Property XData As ResultBuffer
            Get
                If _xdata.Count = 0 Then Return Nothing
                Return New ResultBuffer(_xdata.ToArray())
            End Get
            Set(value As ResultBuffer)
                AssertWrite()
                If value Is Nothing Then Return
                Dim items = value.AsArray()
                If items.Length > 0 AndAlso items(0).TypeCode <> DxfCode.ExtendedDataRegAppName Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "XData must start with an application name (1001)")
                Dim i = 0
                While i < items.Length
                    Dim app = Convert.ToString(items(i).Value, CultureInfo.InvariantCulture)
                    Dim group As New List(Of TypedValue) From {items(i)}
                    i += 1
                    While i < items.Length AndAlso items(i).TypeCode <> DxfCode.ExtendedDataRegAppName
                        group.Add(items(i))
                        i += 1
                    End While
                    RemoveXDataOf(app)
                    If group.Count > 1 Then _xdata.AddRange(group)
                End While
            End Set
        End Property

        Private Sub RemoveXDataOf(app As String)
            Dim i = 0
            While i < _xdata.Count
                If _xdata(i).TypeCode = DxfCode.ExtendedDataRegAppName AndAlso String.Equals(Convert.ToString(_xdata(i).Value, CultureInfo.InvariantCulture), app, StringComparison.OrdinalIgnoreCase) Then
                    _xdata.RemoveAt(i)
                    While i < _xdata.Count AndAlso _xdata(i).TypeCode <> DxfCode.ExtendedDataRegAppName
                        _xdata.RemoveAt(i)
                    End While
                Else
                    i += 1
                End If
            End While
        End Sub

        ''' <summary>The names of the applications the object has XData of.</summary>
        Friend Function XDataApplications() As List(Of String)
            Return _xdata.Where(Function(t) t.TypeCode = DxfCode.ExtendedDataRegAppName).Select(Function(t) Convert.ToString(t.Value, CultureInfo.InvariantCulture)).ToList()
        End Function

        <Saved("XData")>
        Friend Property XDataText As String
            Get
                Return String.Join("|", _xdata.Select(Function(t) t.TypeCode.ToString(CultureInfo.InvariantCulture) & "=" & XDataValueText(t.Value)))
            End Get
            Set(value As String)
                _xdata.Clear()
                For Each part In If(value, "").Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim eq = part.IndexOf("="c)
                    If eq <= 0 Then Throw New FormatException("XData item without code=value: " & part)
                    Dim code = Short.Parse(part.Substring(0, eq), CultureInfo.InvariantCulture)
                    _xdata.Add(New TypedValue(code, ParseXDataValue(code, part.Substring(eq + 1))))
                Next
            End Set
        End Property

        Private Shared Function XDataValueText(v As Object) As String
            If TypeOf v Is Point3d Then
                Dim p = CType(v, Point3d)
                Return p.X.ToString("R", CultureInfo.InvariantCulture) & "," & p.Y.ToString("R", CultureInfo.InvariantCulture) & "," & p.Z.ToString("R", CultureInfo.InvariantCulture)
            End If
            If TypeOf v Is Double Then Return CDbl(v).ToString("R", CultureInfo.InvariantCulture)
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function ParseXDataValue(code As Short, text As String) As Object
            Dim inv = CultureInfo.InvariantCulture
            Select Case code
                Case 1010 To 1013
                    Dim n = text.Split(","c).Select(Function(x) Double.Parse(x, inv)).ToArray()
                    Return New Point3d(n(0), n(1), If(n.Length > 2, n(2), 0))
                Case 1040 To 1042 : Return Double.Parse(text, inv)
                Case 1070 : Return Short.Parse(text, inv)
                Case 1071 : Return Integer.Parse(text, inv)
                Case Else : Return text
            End Select
        End Function

        ' ---- copies ----

        ''' <summary>A copy of the object outside any database (an entity keeps its layer, linetype and style).</summary>
        Public Overridable Function Clone() As Object
            Dim c = CType(MemberwiseClone(), DBObject)
            c.RestoreState(CaptureState())
            c.SourceDb = If(Db, SourceDb)
            c.Db = Nothing
            c.HandleValue = 0
            c.OwnerHandle = 0
            c.Erased = False
            c.OpenOutsideTransaction = False
            c.IsScratch = False
            c.Disposed = False
            c.AfterClone(Me)
            Return c
        End Function

        ''' <summary>Drops what a copy must not share with the original (owned objects and the like).</summary>
        Friend Overridable Sub AfterClone(original As DBObject)
        End Sub

        ''' <summary>Takes over all data of another object of the same type (not its place in the database).</summary>
        Public Sub CopyFrom(source As DBObject)
            If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
            If source.GetType() IsNot Me.GetType() Then Throw New Runtime.Exception(ErrorStatus.WrongObjectType, source.GetType().Name)
            AssertWrite()
            Dim owner = OwnerHandle, erasedNow = Erased, outside = OpenOutsideTransaction, scratch = IsScratch
            RestoreState(source.CaptureState())
            OwnerHandle = owner
            Erased = erasedNow
            OpenOutsideTransaction = outside
            IsScratch = scratch
            If Db Is Nothing Then SourceDb = If(source.Db, source.SourceDb)
        End Sub

        ''' <summary>Maps the handles of other objects the object refers to (for copies into another database).</summary>
        Friend Overridable Sub RemapHandles(map As Func(Of Long, Long))
        End Sub

        ' ---- state ----

        ''' <summary>True while the object, added in a transaction that is still open, is new.</summary>
        Public ReadOnly Property IsNewObject As Boolean
            Get
                If Db Is Nothing Then Return False
                Return TransactionManager.AllActive.Any(Function(t) t.Added.Contains(Me))
            End Get
        End Property

        ''' <summary>True while the object has been changed (or added) in a transaction that is still open.</summary>
        Public ReadOnly Property IsModified As Boolean
            Get
                If Db Is Nothing Then Return False
                Return TransactionManager.AllActive.Any(Function(t) t.Added.Contains(Me) OrElse t.Before.ContainsKey(Me))
            End Get
        End Property

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return Disposed AndAlso Db Is Nothing
            End Get
        End Property

        Public ReadOnly Property UnmanagedObject As IntPtr
            Get
                Return IntPtr.Zero
            End Get
        End Property
    End Class

    Partial Public MustInherit Class Entity

        Private _material As Long
        ' Remembered by Highlight and Unhighlight; nothing is drawn here.
        Friend Highlighted As Boolean

        Public Property MaterialId As ObjectId
            Get
                If _material = 0 Then Return ObjectId.Null
                Return New ObjectId(NameDb(), _material)
            End Get
            Set(value As ObjectId)
                AssertWrite()
                If value.IsNull Then
                    _material = 0
                    Return
                End If
                If Not TypeOf value.Database.Find(value.HandleValue) Is Material Then Throw New Runtime.Exception(ErrorStatus.WrongObjectType, "not a material")
                _material = value.HandleValue
            End Set
        End Property

        Public Sub Highlight()
            Highlighted = True
        End Sub

        Public Sub Unhighlight()
            Highlighted = False
        End Sub

        ''' <summary>Copies layer, colour, linetype, linetype scale, lineweight, visibility and transparency.</summary>
        Public Sub SetPropertiesFrom(entity As Entity)
            If entity Is Nothing Then Throw New ArgumentNullException(NameOf(entity))
            AssertWrite()
            CopyEntityPropsFrom(entity)
        End Sub

        Friend Sub CopyEntityPropsFrom(e As Entity)
            _layer = e._layer
            _linetype = e._linetype
            _color = e._color
            _lineWeight = e._lineWeight
            _linetypeScale = e._linetypeScale
            _visible = e._visible
            _transparency = e._transparency
            If Db Is Nothing Then SourceDb = If(e.Db, e.SourceDb)
        End Sub

        ''' <summary>The current layer, ByLayer colour, linetype and lineweight, linetype scale 1 and the text style Standard.</summary>
        Public Sub SetDatabaseDefaults(db As Database)
            If db Is Nothing Then Throw New ArgumentNullException(NameOf(db))
            AssertWrite()
            _layer = db.Clayer.HandleValue
            Dim lt = CType(db.Find(db.LinetypeTableId.HandleValue), SymbolTable).FindRecord("ByLayer")
            _linetype = If(lt Is Nothing, 0, lt.HandleValue)
            _color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
            _lineWeight = LineWeight.ByLayer
            _linetypeScale = 1
            _transparency = New Transparency(TransparencyMethod.ByLayer)
            If Me.Db Is Nothing Then SourceDb = db
            TakeDatabaseDefaults(db)
        End Sub

        Friend Overrides Sub RemapHandles(map As Func(Of Long, Long))
            _layer = map(_layer)
            _linetype = map(_linetype)
            _material = map(_material)
        End Sub

        ' ---- pieces, explode, stretch points ----

        ''' <summary>The entity as pieces for meeting points (none for entities without lines).</summary>
        Friend Overridable Function IntersectPieces() As List(Of CurveSeg)
            Return New List(Of CurveSeg)
        End Function

        ''' <summary>Whether piece index (of count) is extended at its start or end when the entity is extended.</summary>
        Friend Overridable Function ExtendFlags(extend As Boolean, index As Integer, count As Integer, ByRef ext0 As Boolean, ByRef ext1 As Boolean) As Boolean
            Return False
        End Function

        Friend Overridable Function StretchPoints() As List(Of Point3d)
            Return New List(Of Point3d)
        End Function

        ''' <summary>The simpler entities the entity breaks into (outside any database); refused where there are none.</summary>
        Friend Overridable Sub ExplodeInto(result As List(Of Entity))
            Throw New Runtime.Exception(ErrorStatus.NotApplicable, Me.GetType().Name & " cannot be exploded")
        End Sub

        Public Sub Explode(entitySet As DBObjectCollection)
            If entitySet Is Nothing Then Throw New ArgumentNullException(NameOf(entitySet))
            Dim parts As New List(Of Entity)
            ExplodeInto(parts)
            For Each p In parts
                entitySet.Add(p)
            Next
        End Sub

        Public Sub GetStretchPoints(stretchPoints As Point3dCollection)
            If stretchPoints Is Nothing Then Throw New ArgumentNullException(NameOf(stretchPoints))
            For Each p In Me.StretchPoints()
                stretchPoints.Add(p)
            Next
        End Sub

        ' ---- meeting points ----

        Public Sub IntersectWith(entityPointer As Entity, intersectType As Intersect, points As Point3dCollection, thisGraphicSystemMarker As IntPtr, otherGraphicSystemMarker As IntPtr)
            IntersectCore(entityPointer, intersectType, points)
        End Sub

        ''' <summary>As the other overload: the stand-in's entities lie in planes parallel to XY and meet in XY.</summary>
        Public Sub IntersectWith(entityPointer As Entity, intersectType As Intersect, projectPlane As Plane, points As Point3dCollection, thisGraphicSystemMarker As IntPtr, otherGraphicSystemMarker As IntPtr)
            IntersectCore(entityPointer, intersectType, points)
        End Sub

        Private Sub IntersectCore(other As Entity, intersectType As Intersect, points As Point3dCollection)
            If other Is Nothing Then Throw New ArgumentNullException(NameOf(other))
            If points Is Nothing Then Throw New ArgumentNullException(NameOf(points))
            Dim a = IntersectPieces(), b = other.IntersectPieces()
            Dim extThis = intersectType = Intersect.ExtendThis OrElse intersectType = Intersect.ExtendBoth
            Dim extOther = intersectType = Intersect.ExtendArgument OrElse intersectType = Intersect.ExtendBoth
            Dim tol = CurveSeg.ToleranceFor(a.Concat(b))
            Dim found As New List(Of Point3d)
            For i = 0 To a.Count - 1
                Dim ae0 = False, ae1 = False
                ExtendFlags(extThis, i, a.Count, ae0, ae1)
                For j = 0 To b.Count - 1
                    Dim be0 = False, be1 = False
                    other.ExtendFlags(extOther, j, b.Count, be0, be1)
                    For Each f In a(i).MeetFractions(b(j), tol, ae0, ae1, be0, be1)
                        Dim p = a(i).PointAt(f)
                        If Not found.Any(Function(q) CurveSeg.Dist2d(q, p) <= tol * 10) Then
                            found.Add(p)
                            points.Add(p)
                        End If
                    Next
                Next
            Next
        End Sub
    End Class

End Namespace
