' Part of the host stand-in (the host's COM API), written from the project's calls: the COM objects of the
' drawing's objects and entities (AcadObject, AcadEntity, AcadBlockReference, AcadAttributeReference,
' AcadAttribute, AcadText, AcadPoint, AcadLWPolyline, AcadPolyline, AcadCircle, AcadHatch). Each wraps one object of the drawing
' model and reads and changes it directly. Members reached only by late binding (e.g. Closed and Area,
' which the project asks of any closed contour held As Object) are plain public members.

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.Interop.Common

    ''' <summary>Any object of a drawing.</summary>
    Public Class AcadObject

        Friend ReadOnly Obj As DBObject

        Friend Sub New(o As DBObject)
            Obj = o
        End Sub

        ''' <summary>The handle in hex, as the drawing file writes it.</summary>
        Public ReadOnly Property Handle As String
            Get
                Return Obj.Handle.ToString()
            End Get
        End Property

        ''' <summary>The class name, e.g. "AcDbBlockReference", "AcDbAttributeDefinition".</summary>
        Public ReadOnly Property ObjectName As String
            Get
                Return ObjectNameOf(Obj)
            End Get
        End Property

        ''' <summary>The document the object's drawing is open in.</summary>
        Public ReadOnly Property Document As AcadDocument
            Get
                Dim doc = DocumentOf(Obj.Database)
                If doc Is Nothing Then Throw Fail("The object's drawing is not open as a document.")
                Return AcadApplication.Current.DocumentFor(doc)
            End Get
        End Property

        ''' <summary>
        ''' Sets the object's extended data of one application: the group codes and values (arrays of the same
        ''' length) start with the application's name (1001); the name alone removes that application's data.
        ''' </summary>
        Public Sub SetXData(XDataType As Object, XDataValue As Object)
            Dim codes = TryCast(XDataType, Array), values = TryCast(XDataValue, Array)
            If codes Is Nothing OrElse values Is Nothing OrElse codes.Length <> values.Length OrElse codes.Length = 0 Then Throw Fail("XDataType and XDataValue must be arrays of the same length.")
            Dim items As New List(Of TypedValue)
            For i = 0 To codes.Length - 1
                Dim code = Convert.ToInt32(codes.GetValue(codes.GetLowerBound(0) + i))
                Dim v = values.GetValue(values.GetLowerBound(0) + i)
                Select Case code
                    Case 1010 To 1013 : v = ToPoint(v)
                    Case 1040 To 1042 : v = Convert.ToDouble(v)
                    Case 1070 : v = Convert.ToInt16(v)
                    Case 1071 : v = Convert.ToInt32(v)
                    Case Else : v = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
                End Select
                items.Add(New TypedValue(code, v))
            Next
            Change(Obj, Sub() Obj.XData = New ResultBuffer(items.ToArray()))
        End Sub

        ''' <summary>Erases the object from its drawing.</summary>
        Public Overridable Sub Delete()
            Change(Obj, Sub() Obj.Erase())
        End Sub
    End Class

    Public Interface IAcadEntity
        ReadOnly Property ObjectName As String
    End Interface

    ''' <summary>An entity: drawn, on a layer, in a block.</summary>
    Public Class AcadEntity
        Inherits AcadObject
        Implements IAcadEntity

        Friend Sub New(o As DBObject)
            MyBase.New(o)
        End Sub

        Friend ReadOnly Property Ent As Entity
            Get
                Return CType(Obj, Entity)
            End Get
        End Property

        Private ReadOnly Property IAcadEntity_ObjectName As String Implements IAcadEntity.ObjectName
            Get
                Return ObjectName
            End Get
        End Property

        ''' <summary>The layer's name; the layer must exist.</summary>
        Public Property Layer As String
            Get
                Return Ent.Layer
            End Get
            Set(value As String)
                Change(Ent, Sub() Ent.Layer = value)
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return Ent.Visible
            End Get
            Set(value As Boolean)
                Change(Ent, Sub() Ent.Visible = value)
            End Set
        End Property

        ''' <summary>Moves the entity by the vector from the first point to the second.</summary>
        Public Sub Move(FromPoint As Object, ToPoint As Object)
            Dim v = ComSupport.ToPoint(FromPoint).GetVectorTo(ComSupport.ToPoint(ToPoint))
            Change(Ent, Sub() Ent.TransformBy(Matrix3d.Displacement(v)))
        End Sub

        ''' <summary>Scales the entity by the factor about the base point.</summary>
        Public Sub ScaleEntity(BasePoint As Object, ScaleFactor As Double)
            If ScaleFactor <= 0 Then Throw Fail("The scale factor must be positive.")
            Dim p = ComSupport.ToPoint(BasePoint)
            Change(Ent, Sub() Ent.TransformBy(Matrix3d.Scaling(ScaleFactor, p)))
        End Sub

        ''' <summary>The corners of the entity's axis-aligned bounding box (each an array of three doubles).</summary>
        Public Sub GetBoundingBox(ByRef MinPoint As Object, ByRef MaxPoint As Object)
            Dim ext As Extents3d
            If Not Ent.TryGetExtents(ext) Then Throw Fail("The entity has no extents.")
            MinPoint = ComSupport.ToArray(ext.MinPoint)
            MaxPoint = ComSupport.ToArray(ext.MaxPoint)
        End Sub
    End Class

    ''' <summary>A block reference with its attributes.</summary>
    Public Class AcadBlockReference
        Inherits AcadEntity

        Friend Sub New(o As DBObject)
            MyBase.New(o)
        End Sub

        Private ReadOnly Property Ref As BlockReference
            Get
                Return CType(Obj, BlockReference)
            End Get
        End Property

        ''' <summary>The name of the inserted block.</summary>
        Public ReadOnly Property Name As String
            Get
                Return Ref.Name
            End Get
        End Property

        ''' <summary>The insertion point; setting it moves the reference with its attributes.</summary>
        Public Property InsertionPoint As Object
            Get
                Return ComSupport.ToArray(Ref.Position)
            End Get
            Set(value As Object)
                Dim v = Ref.Position.GetVectorTo(ComSupport.ToPoint(value))
                Change(Ref, Sub() Ref.TransformBy(Matrix3d.Displacement(v)))
            End Set
        End Property

        ''' <summary>The scale factors; setting one leaves the attributes where they are.</summary>
        Public Property XScaleFactor As Double
            Get
                Return Ref.ScaleFactors.X
            End Get
            Set(value As Double)
                Dim s = Ref.ScaleFactors
                Change(Ref, Sub() Ref.ScaleFactors = New Scale3d(value, s.Y, s.Z))
            End Set
        End Property

        Public Property YScaleFactor As Double
            Get
                Return Ref.ScaleFactors.Y
            End Get
            Set(value As Double)
                Dim s = Ref.ScaleFactors
                Change(Ref, Sub() Ref.ScaleFactors = New Scale3d(s.X, value, s.Z))
            End Set
        End Property

        Public Property ZScaleFactor As Double
            Get
                Return Ref.ScaleFactors.Z
            End Get
            Set(value As Double)
                Dim s = Ref.ScaleFactors
                Change(Ref, Sub() Ref.ScaleFactors = New Scale3d(s.X, s.Y, value))
            End Set
        End Property

        Public ReadOnly Property HasAttributes As Boolean
            Get
                Return Ref.LiveAttributes().Count > 0
            End Get
        End Property

        ''' <summary>The attributes of the reference (AcadAttributeReference), as an Object array.</summary>
        Public Function GetAttributes() As Object
            Return Ref.LiveAttributes().Select(Function(a) CObj(Wrap(a))).ToArray()
        End Function

        ''' <summary>
        ''' Adds the entities of the block (attribute definitions included) to the reference's block, placed
        ''' as the reference places them, and returns them as an Object array; the reference stays.
        ''' </summary>
        Public Function Explode() As Object
            Dim def = Ref.Definition()
            Dim owner = TryCast(Ref.Database.Find(Ref.OwnerHandle), BlockTableRecord)
            If def Is Nothing OrElse owner Is Nothing Then Throw Fail("The block reference cannot be exploded.")
            Dim m = Ref.BlockTransform
            Dim copier As New DatabaseCopier(def.Database, owner.Database)
            Dim parts As New List(Of Object)
            For Each e In def.LiveEntities()
                Dim c = copier.CopyEntity(e, owner)
                Change(c, Sub() c.TransformBy(m), checkLock:=False)
                parts.Add(Wrap(c))
            Next
            Return parts.ToArray()
        End Function
    End Class

    ''' <summary>The text members that attributes, attribute definitions and texts share.</summary>
    Friend Module TextSupport

        Private ReadOnly Modes As New Dictionary(Of AcAlignment, (H As TextHorizontalMode, V As TextVerticalMode)) From {
            {AcAlignment.acAlignmentLeft, (TextHorizontalMode.TextLeft, TextVerticalMode.TextBase)},
            {AcAlignment.acAlignmentCenter, (TextHorizontalMode.TextCenter, TextVerticalMode.TextBase)},
            {AcAlignment.acAlignmentRight, (TextHorizontalMode.TextRight, TextVerticalMode.TextBase)},
            {AcAlignment.acAlignmentAligned, (TextHorizontalMode.TextAlign, TextVerticalMode.TextBase)},
            {AcAlignment.acAlignmentMiddle, (TextHorizontalMode.TextMid, TextVerticalMode.TextBase)},
            {AcAlignment.acAlignmentFit, (TextHorizontalMode.TextFit, TextVerticalMode.TextBase)},
            {AcAlignment.acAlignmentTopLeft, (TextHorizontalMode.TextLeft, TextVerticalMode.TextTop)},
            {AcAlignment.acAlignmentTopCenter, (TextHorizontalMode.TextCenter, TextVerticalMode.TextTop)},
            {AcAlignment.acAlignmentTopRight, (TextHorizontalMode.TextRight, TextVerticalMode.TextTop)},
            {AcAlignment.acAlignmentMiddleLeft, (TextHorizontalMode.TextLeft, TextVerticalMode.TextVerticalMid)},
            {AcAlignment.acAlignmentMiddleCenter, (TextHorizontalMode.TextCenter, TextVerticalMode.TextVerticalMid)},
            {AcAlignment.acAlignmentMiddleRight, (TextHorizontalMode.TextRight, TextVerticalMode.TextVerticalMid)},
            {AcAlignment.acAlignmentBottomLeft, (TextHorizontalMode.TextLeft, TextVerticalMode.TextBottom)},
            {AcAlignment.acAlignmentBottomCenter, (TextHorizontalMode.TextCenter, TextVerticalMode.TextBottom)},
            {AcAlignment.acAlignmentBottomRight, (TextHorizontalMode.TextRight, TextVerticalMode.TextBottom)}}

        Friend Function AlignmentOf(t As DBText) As AcAlignment
            Dim h = t.HorizontalMode, v = t.VerticalMode
            ' The middle mode ignores the vertical mode; the other single-line modes sit on the base line.
            If h = TextHorizontalMode.TextMid OrElse h = TextHorizontalMode.TextAlign OrElse h = TextHorizontalMode.TextFit Then v = TextVerticalMode.TextBase
            Return Modes.First(Function(kv) kv.Value.H = h AndAlso kv.Value.V = v).Key
        End Function

        Private Function IsLeft(t As DBText) As Boolean
            Return t.HorizontalMode = TextHorizontalMode.TextLeft AndAlso t.VerticalMode = TextVerticalMode.TextBase
        End Function

        ''' <summary>
        ''' Where the alignment point lies, seen from the insertion point along the text (the stand-in font:
        ''' each character Height * WidthFactor wide, Height high, no descent): the base line end for aligned
        ''' and fitted text.
        ''' </summary>
        Private Function AnchorOffset(t As DBText) As Vector3d
            Dim w = t.TextString.Length * t.Height * t.WidthFactor, hgt = t.Height
            Dim dx, dy As Double
            Select Case t.HorizontalMode
                Case TextHorizontalMode.TextCenter, TextHorizontalMode.TextMid : dx = w / 2
                Case TextHorizontalMode.TextRight, TextHorizontalMode.TextAlign, TextHorizontalMode.TextFit : dx = w
            End Select
            If t.HorizontalMode = TextHorizontalMode.TextMid Then
                dy = hgt / 2
            ElseIf t.HorizontalMode <> TextHorizontalMode.TextAlign AndAlso t.HorizontalMode <> TextHorizontalMode.TextFit Then
                Select Case t.VerticalMode
                    Case TextVerticalMode.TextVerticalMid : dy = hgt / 2
                    Case TextVerticalMode.TextTop : dy = hgt
                End Select
            End If
            Dim c = Math.Cos(t.Rotation), s = Math.Sin(t.Rotation)
            Return New Vector3d(c * dx - s * dy, s * dx + c * dy, 0)
        End Function

        ''' <summary>Sets the alignment; the text stays where it is, its alignment point moves to the new anchor.</summary>
        Friend Sub SetAlignment(t As DBText, value As AcAlignment)
            Dim m As (H As TextHorizontalMode, V As TextVerticalMode) = Nothing
            If Not Modes.TryGetValue(value, m) Then Throw Fail("Unknown alignment " & CInt(value) & ".")
            Change(t, Sub()
                          t.HorizontalMode = m.H
                          t.VerticalMode = m.V
                          If Not IsLeft(t) Then t.AlignmentPoint = t.Position + AnchorOffset(t)
                      End Sub)
        End Sub

        ''' <summary>Sets the alignment point; unless the text is left-aligned, the text moves so that it is aligned there.</summary>
        Friend Sub SetAlignmentPoint(t As DBText, value As Object)
            Dim p = ToPoint(value)
            Change(t, Sub()
                          t.AlignmentPoint = p
                          If Not IsLeft(t) AndAlso t.HorizontalMode <> TextHorizontalMode.TextAlign AndAlso t.HorizontalMode <> TextHorizontalMode.TextFit Then
                              t.Position = p - AnchorOffset(t)
                          End If
                      End Sub)
        End Sub

        ''' <summary>Sets the text; a text that is not left-aligned keeps its alignment point where it was.</summary>
        Friend Sub SetText(t As DBText, value As String)
            Change(t, Sub()
                          If IsLeft(t) Then
                              t.TextString = value
                              Return
                          End If
                          Dim fixedEnd = t.HorizontalMode = TextHorizontalMode.TextAlign OrElse t.HorizontalMode = TextHorizontalMode.TextFit
                          Dim anchor = t.Position + AnchorOffset(t)
                          t.TextString = value
                          If fixedEnd Then
                              t.AlignmentPoint = t.Position + AnchorOffset(t)
                          Else
                              t.Position = anchor - AnchorOffset(t)
                              t.AlignmentPoint = anchor
                          End If
                      End Sub)
        End Sub

        ''' <summary>Moves the whole text so that its insertion point is the given point.</summary>
        Friend Sub SetInsertionPoint(t As DBText, value As Object)
            Dim v = t.Position.GetVectorTo(ToPoint(value))
            Change(t, Sub() t.TransformBy(Matrix3d.Displacement(v)))
        End Sub
    End Module

    ''' <summary>An attribute of a block reference.</summary>
    Public Class AcadAttributeReference
        Inherits AcadEntity

        Friend Sub New(o As DBObject)
            MyBase.New(o)
        End Sub

        Private ReadOnly Property Att As AttributeReference
            Get
                Return CType(Obj, AttributeReference)
            End Get
        End Property

        Public ReadOnly Property TagString As String
            Get
                Return Att.Tag
            End Get
        End Property

        Public Property TextString As String
            Get
                Return Att.TextString
            End Get
            Set(value As String)
                SetText(Att, value)
            End Set
        End Property

        Public ReadOnly Property Invisible As Boolean
            Get
                Return Att.Invisible
            End Get
        End Property

        Public ReadOnly Property Alignment As AcAlignment
            Get
                Return AlignmentOf(Att)
            End Get
        End Property

        Public ReadOnly Property InsertionPoint As Double()
            Get
                Return ComSupport.ToArray(Att.Position)
            End Get
        End Property

        Public ReadOnly Property TextAlignmentPoint As Double()
            Get
                Return ComSupport.ToArray(Att.AlignmentPoint)
            End Get
        End Property
    End Class

    ''' <summary>An attribute definition of a block.</summary>
    Public Class AcadAttribute
        Inherits AcadEntity

        Friend Sub New(o As DBObject)
            MyBase.New(o)
        End Sub

        Private ReadOnly Property Def As AttributeDefinition
            Get
                Return CType(Obj, AttributeDefinition)
            End Get
        End Property

        Public ReadOnly Property TagString As String
            Get
                Return Def.Tag
            End Get
        End Property

        ''' <summary>The default value.</summary>
        Public ReadOnly Property TextString As String
            Get
                Return Def.TextString
            End Get
        End Property

        Public ReadOnly Property Invisible As Boolean
            Get
                Return Def.Invisible
            End Get
        End Property

        Public ReadOnly Property InsertionPoint As Double()
            Get
                Return ComSupport.ToArray(Def.Position)
            End Get
        End Property

        Public ReadOnly Property TextAlignmentPoint As Double()
            Get
                Return ComSupport.ToArray(Def.AlignmentPoint)
            End Get
        End Property
    End Class

    ''' <summary>A single-line text.</summary>
    Public Class AcadText
        Inherits AcadEntity

        Friend Sub New(o As DBObject)
            MyBase.New(o)
        End Sub

        Private ReadOnly Property Txt As DBText
            Get
                Return CType(Obj, DBText)
            End Get
        End Property

        ''' <summary>Setting it keeps the text where it is (its alignment point goes to the new anchor).</summary>
        Public Property Alignment As AcAlignment
            Get
                Return AlignmentOf(Txt)
            End Get
            Set(value As AcAlignment)
                SetAlignment(Txt, value)
            End Set
        End Property

        ''' <summary>Setting it places a text that is not left-aligned at the point.</summary>
        Public Property TextAlignmentPoint As Object
            Get
                Return ComSupport.ToArray(Txt.AlignmentPoint)
            End Get
            Set(value As Object)
                SetAlignmentPoint(Txt, value)
            End Set
        End Property
    End Class

    ''' <summary>A point entity.</summary>
    Public Class AcadPoint
        Inherits AcadEntity

        Friend Sub New(o As DBObject)
            MyBase.New(o)
        End Sub

        Public ReadOnly Property Coordinates As Double()
            Get
                Return ComSupport.ToArray(CType(Obj, DBPoint).Position)
            End Get
        End Property
    End Class

    ''' <summary>A light-weight polyline (reached by late binding for Closed and Area).</summary>
    Public Class AcadLWPolyline
        Inherits AcadEntity

        Friend Sub New(o As DBObject)
            MyBase.New(o)
        End Sub

        Public ReadOnly Property Closed As Boolean
            Get
                Return CType(Obj, Polyline).Closed
            End Get
        End Property

        ''' <summary>The area enclosed (an open polyline is measured as if closed by a straight segment).</summary>
        Public ReadOnly Property Area As Double
            Get
                Return CType(Obj, Curve).Area
            End Get
        End Property
    End Class

    ''' <summary>A circle (reached by late binding for Area).</summary>
    Public Class AcadCircle
        Inherits AcadEntity

        Friend Sub New(o As DBObject)
            MyBase.New(o)
        End Sub

        Public ReadOnly Property Area As Double
            Get
                Return CType(Obj, Curve).Area
            End Get
        End Property
    End Class

    ''' <summary>A 2D polyline (the old kind, with vertices of its own).</summary>
    Public Class AcadPolyline
        Inherits AcadEntity

        Friend Sub New(o As DBObject)
            MyBase.New(o)
        End Sub

        Private ReadOnly Property Pl As Polyline2d
            Get
                Return CType(Obj, Polyline2d)
            End Get
        End Property

        ''' <summary>X, Y and Z (the elevation) of each vertex, one after the other.</summary>
        Public ReadOnly Property Coordinates As Double()
            Get
                Return Pl.Vertices.SelectMany(Function(v) {v.X, v.Y, Pl.Elevation}).ToArray()
            End Get
        End Property

        ''' <summary>The bulge of the segment that starts at the vertex.</summary>
        Public Function GetBulge(Index As Integer) As Double
            If Index < 0 OrElse Index >= Pl.Vertices.Count Then Throw Fail("The polyline has no vertex " & Index & ".")
            Return Pl.Vertices(Index).Bulge
        End Function

        Public ReadOnly Property Closed As Boolean
            Get
                Return Pl.Closed
            End Get
        End Property

        Public ReadOnly Property Area As Double
            Get
                Return Pl.Area
            End Get
        End Property
    End Class

    ''' <summary>A hatch.</summary>
    Public Class AcadHatch
        Inherits AcadEntity

        Friend Sub New(o As DBObject)
            MyBase.New(o)
        End Sub

        Private ReadOnly Property H As Hatch
            Get
                Return CType(Obj, Hatch)
            End Get
        End Property

        ''' <summary>
        ''' Adds the outer boundary: one loop along the lines and arcs of the entities in the array (which
        ''' together must enclose an area; one closed polyline or circle does). The hatch does not follow
        ''' later changes of those entities.
        ''' </summary>
        Public Sub AppendOuterLoop(ObjectArray As Object)
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Dim edges As New List(Of String)
            For Each o In ModelObjects(ObjectArray)
                Dim e = TryCast(o, Entity)
                If e Is Nothing Then Throw Fail("A hatch boundary is made of entities.")
                For Each s In e.IntersectPieces()
                    If s.IsArc Then
                        Dim a2 = s.StartAngle + s.Sweep
                        edges.Add("A " & String.Join(",", {s.Center.X, s.Center.Y, s.Radius, s.StartAngle, a2}.Select(Function(x) x.ToString("R", inv))) & If(s.Sweep < 0, ",cw", ""))
                    Else
                        edges.Add("L " & String.Join(",", {s.P1.X, s.P1.Y, s.P2.X, s.P2.Y}.Select(Function(x) x.ToString("R", inv))))
                    End If
                Next
            Next
            If edges.Count = 0 Then Throw Fail("The entities give no boundary.")
            Dim loopText = "External+Outermost:" & String.Join(";", edges)
            Change(H, Sub() H.LoopText = If(H.LoopText.Length = 0, loopText, H.LoopText & "|" & loopText))
        End Sub

        ''' <summary>Computes the hatch from its loops: the stand-in's hatch is its loops, so there is nothing more to compute.</summary>
        Public Sub Evaluate()
            If H.NumberOfLoops = 0 Then Throw Fail("The hatch has no boundary.")
        End Sub
    End Class

End Namespace
