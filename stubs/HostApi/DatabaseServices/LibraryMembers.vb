' Part of the host stand-in, written from the project's calls: members the library's classes (002: BPoly,
' KPoly, polylines, jigs, selections, block tools, segmented curves) call on objects of the drawing model:
' whether an object is held by an open transaction, an arc's included angle, a light-weight polyline's
' constant width, normal, object coordinate system, segment types and arc segments (the stand-in's
' polylines lie in planes parallel to XY, so their normal is the Z axis), whether a curve is planar, the
' anonymous variants of a dynamic block, a text's justification (the pair of its horizontal and vertical
' modes), the default polyline width of a drawing (PLINEWID), and settings taken by entities from the
' working drawing. The stand-in has no proxy objects and no multi-line attributes.

Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum SegmentType
        Line = 0
        Arc = 1
        Coincident = 2
        Point = 3
        Empty = 4
    End Enum

    Public Enum AttachmentPoint
        TopLeft = 1
        TopCenter = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleCenter = 5
        MiddleRight = 6
        BottomLeft = 7
        BottomCenter = 8
        BottomRight = 9
        BaseLeft = 10
        BaseCenter = 11
        BaseRight = 12
        BaseAlign = 13
        BottomAlign = 14
        MiddleAlign = 15
        TopAlign = 16
        BaseFit = 17
        BottomFit = 18
        MiddleFit = 19
        TopFit = 20
        BaseMid = 21
        BottomMid = 22
        MiddleMid = 23
        TopMid = 24
    End Enum

    Partial Public MustInherit Class DBObject

        ''' <summary>True while a transaction that is still open has the object (opened it, or it was added in it).</summary>
        Public ReadOnly Property IsTransactionResident As Boolean
            Get
                If Db Is Nothing Then Return False
                Return TransactionManager.AllActive.Any(Function(t) t.Opened.Contains(Me) OrElse t.WriteOpened.Contains(Me) OrElse t.Added.Contains(Me))
            End Get
        End Property
    End Class

    Partial Public MustInherit Class Entity

        ''' <summary>The stand-in has no proxy entities.</summary>
        Public ReadOnly Property IsAProxy As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>The settings of the working drawing (see SetDatabaseDefaults(Database)).</summary>
        Public Sub SetDatabaseDefaults()
            Dim db = If(Me.Database, HostApplicationServices.WorkingDatabase)
            If db Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NotInDatabase)
            SetDatabaseDefaults(db)
        End Sub
    End Class

    Partial Public MustInherit Class Curve

        ''' <summary>True when all the curve's points lie in one plane.</summary>
        Public ReadOnly Property IsPlanar As Boolean
            Get
                Dim pts As New List(Of Point3d)
                For Each s In Pieces()
                    pts.AddRange(s.BoundPoints())
                    pts.Add(s.P1)
                    pts.Add(s.P2)
                Next
                If pts.Count < 4 Then Return True
                Dim size = pts.Max(Function(p) p.DistanceTo(pts(0)))
                If size = 0 Then Return True
                Dim tol = size * 0.000000001
                ' A normal from the first point and the two points that span the widest triangle with it.
                Dim a = pts(0)
                Dim b = pts.OrderByDescending(Function(p) p.DistanceTo(a)).First()
                Dim ab = a.GetVectorTo(b)
                Dim c = pts.OrderByDescending(Function(p) ab.CrossProduct(a.GetVectorTo(p)).Length).First()
                Dim n = ab.CrossProduct(a.GetVectorTo(c))
                If n.Length <= tol * size Then Return True
                n = n.GetNormal()
                Return pts.All(Function(p) Math.Abs(a.GetVectorTo(p).DotProduct(n)) <= tol * 1000)
            End Get
        End Property
    End Class

    Partial Public Class Arc

        ''' <summary>The included angle from the start to the end angle (counter-clockwise, 0 to 2π).</summary>
        Public ReadOnly Property TotalAngle As Double
            Get
                Dim a = EndAngle - StartAngle
                While a < 0
                    a += 2 * Math.PI
                End While
                While a > 2 * Math.PI
                    a -= 2 * Math.PI
                End While
                Return a
            End Get
        End Property
    End Class

    Partial Public Class Polyline

        ''' <summary>The width of all segments; refused when the widths differ.</summary>
        Public Property ConstantWidth As Double
            Get
                If Vertices.Count = 0 Then Return 0
                Dim w = Vertices(0).StartWidth
                If Vertices.Any(Function(v) v.StartWidth <> w OrElse v.EndWidth <> w) Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "the polyline has no constant width")
                Return w
            End Get
            Set(value As Double)
                AssertWrite()
                For i = 0 To Vertices.Count - 1
                    Dim v = Vertices(i)
                    v.StartWidth = value
                    v.EndWidth = value
                    Vertices(i) = v
                Next
            End Set
        End Property

        ''' <summary>The Z axis: the stand-in's polylines lie in planes parallel to XY.</summary>
        Public Property Normal As Vector3d
            Get
                Return Vector3d.ZAxis
            End Get
            Set(value As Vector3d)
                If value.GetNormal() <> Vector3d.ZAxis Then Throw New Runtime.Exception(ErrorStatus.NotApplicable, "the stand-in's polylines lie in planes parallel to XY")
            End Set
        End Property

        ''' <summary>The object coordinate system (for the Z axis as normal: the world's, at the elevation's origin).</summary>
        Public ReadOnly Property Ecs As Matrix3d
            Get
                Return Matrix3d.Identity
            End Get
        End Property

        Public Function GetSegmentType(index As Integer) As SegmentType
            If index < 0 OrElse index >= Vertices.Count Then Return SegmentType.Empty
            If Vertices.Count = 1 Then Return SegmentType.Point
            If index = Vertices.Count - 1 AndAlso Not Closed Then Return SegmentType.Empty
            Dim a = Vertices(index), b = Vertices((index + 1) Mod Vertices.Count)
            If a.X = b.X AndAlso a.Y = b.Y Then Return SegmentType.Coincident
            Return If(a.Bulge = 0, SegmentType.Line, SegmentType.Arc)
        End Function

        ''' <summary>The arc segment that starts at the vertex (in the polyline's plane).</summary>
        Public Function GetArcSegment2dAt(index As Integer) As CircularArc2d
            If GetSegmentType(index) <> SegmentType.Arc Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "segment " & index & " is no arc")
            Dim a = Vertices(index), b = Vertices((index + 1) Mod Vertices.Count)
            Return CircularArc2d.FromBulge(New Point2d(a.X, a.Y), New Point2d(b.X, b.Y), a.Bulge)
        End Function
    End Class

    Partial Public Class Polyline2d
        Public Sub New()
        End Sub
    End Class

    Partial Public NotInheritable Class BlockTableRecord

        ''' <summary>The anonymous variants made from this dynamic block.</summary>
        Public Function GetAnonymousBlockIds() As ObjectIdCollection
            Dim result As New ObjectIdCollection()
            If Db Is Nothing Then Return result
            For Each o In Db.Objects.Values.OrderBy(Function(x) x.HandleValue)
                Dim b = TryCast(o, BlockTableRecord)
                If b IsNot Nothing AndAlso Not b.IsErased AndAlso b._dynamicMaster = HandleValue Then result.Add(b.ObjectId)
            Next
            Return result
        End Function
    End Class

    Partial Public Class DBText

        ''' <summary>The justification: the pair of horizontal and vertical mode.</summary>
        <NotSaved>
        Public Property Justify As AttachmentPoint
            Get
                Select Case HorizontalMode
                    Case TextHorizontalMode.TextAlign : Return AttachmentPoint.BaseAlign
                    Case TextHorizontalMode.TextFit : Return AttachmentPoint.BaseFit
                    Case TextHorizontalMode.TextMid : Return AttachmentPoint.BaseMid
                End Select
                Dim h = CInt(HorizontalMode) ' 0 left, 1 center, 2 right
                Select Case VerticalMode
                    Case TextVerticalMode.TextTop : Return CType(AttachmentPoint.TopLeft + h, AttachmentPoint)
                    Case TextVerticalMode.TextVerticalMid : Return CType(AttachmentPoint.MiddleLeft + h, AttachmentPoint)
                    Case TextVerticalMode.TextBottom : Return CType(AttachmentPoint.BottomLeft + h, AttachmentPoint)
                    Case Else : Return CType(AttachmentPoint.BaseLeft + h, AttachmentPoint)
                End Select
            End Get
            Set(value As AttachmentPoint)
                Select Case value
                    Case AttachmentPoint.BaseAlign, AttachmentPoint.BottomAlign, AttachmentPoint.MiddleAlign, AttachmentPoint.TopAlign
                        HorizontalMode = TextHorizontalMode.TextAlign : VerticalMode = TextVerticalMode.TextBase
                    Case AttachmentPoint.BaseFit, AttachmentPoint.BottomFit, AttachmentPoint.MiddleFit, AttachmentPoint.TopFit
                        HorizontalMode = TextHorizontalMode.TextFit : VerticalMode = TextVerticalMode.TextBase
                    Case AttachmentPoint.BaseMid, AttachmentPoint.BottomMid, AttachmentPoint.MiddleMid, AttachmentPoint.TopMid
                        HorizontalMode = TextHorizontalMode.TextMid : VerticalMode = TextVerticalMode.TextBase
                    Case AttachmentPoint.TopLeft To AttachmentPoint.BaseRight
                        Dim k = CInt(value) - 1
                        HorizontalMode = CType(k Mod 3, TextHorizontalMode)
                        VerticalMode = {TextVerticalMode.TextTop, TextVerticalMode.TextVerticalMid, TextVerticalMode.TextBottom, TextVerticalMode.TextBase}(k \ 3)
                    Case Else
                        Throw New Runtime.Exception(ErrorStatus.InvalidInput, "no justification " & value.ToString())
                End Select
            End Set
        End Property
    End Class

    Partial Public Class AttributeReference

        ''' <summary>Rebuilds a multi-line attribute's text: the stand-in has none, so nothing changes.</summary>
        Public Sub UpdateMTextAttribute()
        End Sub
    End Class

    Partial Public NotInheritable Class Database

        Private _plinewid As Double

        ''' <summary>The default width of new polylines (PLINEWID).</summary>
        Public Property Plinewid As Double
            Get
                Return _plinewid
            End Get
            Set(value As Double)
                If value < 0 Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "PLINEWID must not be negative")
                _plinewid = value
            End Set
        End Property
    End Class

End Namespace
