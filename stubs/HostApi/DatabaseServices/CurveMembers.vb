' Part of the host stand-in, written from the project's calls: what the curves of the drawing model compute
' (parameters, distances, points, tangents, closest points, splitting, offsets, projection, areas), built
' on their pieces (CurveGeometry.vb). Parameters follow the host's: a line's runs over the distance from
' its start, an arc's over its angle, a circle's from 0 to 2 pi, a polyline's over the vertex index
' (segment k from k to k+1). Points given to GetDistAtPoint and GetFirstDerivative must lie on the curve
' (within a millionth of a unit, or a billionth of the coordinates' size); others are refused as the host
' refuses them. Split points are taken at the curve's point nearest to them.
' Offsets join the moved segments of a polyline where they meet (or by a straight piece where they do
' not); loops that such an offset makes are not cut away. A closed curve offset so far inwards that it
' turns over (no piece of the result stays the offset distance away from the curve) gives no curve, as the
' host gives none. The gap type (OFFSETGAPTYPE) is not followed: gaps are always closed by extending.

Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum Intersect
        OnBothOperands = 0
        ExtendThis = 1
        ExtendArgument = 2
        ExtendBoth = 3
    End Enum

    Partial Public MustInherit Class Curve

        ''' <summary>The curve as pieces in order.</summary>
        Friend MustOverride Function Pieces() As List(Of CurveSeg)

        ''' <summary>The parameter at fraction f of piece i (by default i + f, as for polylines).</summary>
        Friend Overridable Function ParamOf(i As Integer, f As Double) As Double
            Return i + f
        End Function

        ''' <summary>The piece of a parameter and the fraction within it.</summary>
        Friend Overridable Function PieceOf(param As Double, ByRef f As Double) As Integer
            Dim n = Pieces().Count
            Dim i = CInt(Math.Floor(param))
            If i < 0 Then i = 0
            If i > n - 1 Then i = n - 1
            f = param - i
            Return i
        End Function

        Friend Overridable Function IsClosedCurve() As Boolean
            Return False
        End Function

        ''' <summary>A new curve of this kind from pieces (by default a light-weight polyline).</summary>
        Friend Overridable Function MakeCurve(segs As List(Of CurveSeg), closed As Boolean) As Curve
            Return Polyline.FromPieces(segs, closed)
        End Function

        Private Function NewPiece(segs As List(Of CurveSeg), closed As Boolean) As Curve
            Dim c = MakeCurve(segs, closed)
            c.CopyEntityPropsFrom(Me)
            Return c
        End Function

        ''' <summary>A line or arc entity for one piece (a whole turn gives a circle).</summary>
        Friend Shared Function SimpleCurve(s As CurveSeg) As Curve
            If Not s.IsArc Then Return New Line(s.P1, s.P2)
            If Math.Abs(s.Sweep) >= 2 * Math.PI - 0.000000001 Then Return New Circle(s.Center, Vector3d.ZAxis, s.Radius)
            If s.Sweep > 0 Then Return New Arc(s.Center, s.Radius, s.StartAngle, s.StartAngle + s.Sweep)
            Return New Arc(s.Center, s.Radius, s.StartAngle + s.Sweep, s.StartAngle)
        End Function

        ''' <summary>The pieces through count points in order (closed: back to the first), straight or with the bulge
        ''' of the piece's first point.</summary>
        Friend Shared Function RunPieces(count As Integer, closed As Boolean, pointAt As Func(Of Integer, Point3d),
                                         Optional bulgeAt As Func(Of Integer, Double) = Nothing) As List(Of CurveSeg)
            Dim segs As New List(Of CurveSeg)
            For i = 0 To If(closed, count, count - 1) - 1
                segs.Add(CurveSeg.FromBulge(pointAt(i), pointAt((i + 1) Mod count), If(bulgeAt Is Nothing, 0, bulgeAt(i))))
            Next
            Return segs
        End Function

        ''' <summary>The extents of the points (none without points).</summary>
        Friend Shared Function PointExtents(points As List(Of Point3d), ByRef ext As Extents3d) As Boolean
            If points.Count = 0 Then Return False
            ext = ExtentsOf(points)
            Return True
        End Function

        ''' <summary>A line or arc entity (with this curve's properties) for each piece that has a length.</summary>
        Friend Sub ExplodePiecesInto(result As List(Of Entity))
            For Each s In Pieces()
                If s.Length <= 0.000000000001 Then Continue For
                Dim c = SimpleCurve(s)
                c.CopyEntityPropsFrom(Me)
                result.Add(c)
            Next
        End Sub

        ' ---- tolerances and positions ----

        Private Function SizeTolerance(pieces As List(Of CurveSeg)) As Double
            Return Math.Max(0.000001, CurveSeg.ToleranceFor(pieces) * 1000)
        End Function

        Private Function Locate(param As Double, ByRef f As Double) As Integer
            Dim lo = StartParam, hi = EndParam
            Dim eps = 0.000000001 * Math.Max(1, Math.Max(Math.Abs(lo), Math.Abs(hi)))
            If Pieces().Count = 0 OrElse param < lo - eps OrElse param > hi + eps Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "parameter off the curve")
            Dim i = PieceOf(Math.Max(lo, Math.Min(hi, param)), f)
            f = Math.Max(0, Math.Min(1, f))
            Return i
        End Function

        Private Shared Function DistanceTo(segs As List(Of CurveSeg), i As Integer, f As Double) As Double
            Dim d = 0.0
            For k = 0 To i - 1
                d += segs(k).Length
            Next
            Return d + f * segs(i).Length
        End Function

        ''' <summary>The piece and fraction of the curve's point nearest to pt (an open curve extended at its ends if asked).</summary>
        Private Function Nearest(pt As Point3d, extend As Boolean, flat As Boolean, ByRef f As Double) As Integer
            Dim segs = Pieces()
            If segs.Count = 0 Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "curve without pieces")
            Dim ext = extend AndAlso Not IsClosedCurve()
            Dim best = 0, bestD = Double.MaxValue
            For k = 0 To segs.Count - 1
                Dim s = segs(k)
                Dim q = pt
                If flat Then
                    s = If(s.IsArc, s, CurveSeg.Line(New Point3d(s.P1.X, s.P1.Y, 0), New Point3d(s.P2.X, s.P2.Y, 0)))
                    q = New Point3d(pt.X, pt.Y, If(s.IsArc, s.Center.Z, 0))
                End If
                Dim t = s.ClosestFraction(q, ext AndAlso k = 0, ext AndAlso k = segs.Count - 1)
                Dim d = s.PointAt(t).DistanceTo(q)
                If d < bestD Then bestD = d : best = k : f = t
            Next
            Return best
        End Function

        Private Function OnCurve(pt As Point3d, ByRef f As Double) As Integer
            Dim i = Nearest(pt, False, False, f)
            Dim segs = Pieces()
            If segs(i).PointAt(f).DistanceTo(pt) > SizeTolerance(segs) Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "the point is not on the curve")
            Return i
        End Function

        ' ---- parameters, distances, points ----

        Public ReadOnly Property Closed As Boolean
            Get
                Return IsClosedCurve()
            End Get
        End Property

        Public ReadOnly Property StartParam As Double
            Get
                Return ParamOf(0, 0)
            End Get
        End Property

        Public ReadOnly Property EndParam As Double
            Get
                Dim n = Pieces().Count
                If n = 0 Then Return StartParam
                Return ParamOf(n - 1, 1)
            End Get
        End Property

        ''' <summary>The area the curve encloses (an open curve closed by the chord from its end to its start).</summary>
        Public ReadOnly Property Area As Double
            Get
                Dim segs = Pieces()
                If segs.Count = 0 Then Return 0
                Dim a = 0.0
                For Each s In segs
                    a += (s.P1.X * s.P2.Y - s.P2.X * s.P1.Y) / 2 + s.SegmentArea
                Next
                Dim first = segs(0).P1, last = segs(segs.Count - 1).P2
                a += (last.X * first.Y - first.X * last.Y) / 2
                Return Math.Abs(a)
            End Get
        End Property

        Public Function GetDistanceAtParameter(value As Double) As Double
            Dim f As Double
            Dim i = Locate(value, f)
            Return DistanceTo(Pieces(), i, f)
        End Function

        Public Function GetPointAtParameter(value As Double) As Point3d
            Dim f As Double
            Dim i = Locate(value, f)
            Return Pieces()(i).PointAt(f)
        End Function

        Public Function GetPointAtDist(value As Double) As Point3d
            Dim segs = Pieces()
            Dim total = segs.Sum(Function(s) s.Length)
            Dim eps = 0.000000001 * Math.Max(1, total)
            If segs.Count = 0 OrElse value < -eps OrElse value > total + eps Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "distance off the curve")
            Dim acc = 0.0
            For k = 0 To segs.Count - 1
                Dim l = segs(k).Length
                If value <= acc + l OrElse k = segs.Count - 1 Then
                    Return segs(k).PointAt(If(l > 0, Math.Max(0, Math.Min(1, (value - acc) / l)), 0))
                End If
                acc += l
            Next
            Return segs(segs.Count - 1).P2
        End Function

        Public Function GetDistAtPoint(point As Point3d) As Double
            Dim f As Double
            Dim i = OnCurve(point, f)
            Return DistanceTo(Pieces(), i, f)
        End Function

        ''' <summary>The derivative of the point by the parameter at a point of the curve.</summary>
        Public Function GetFirstDerivative(point As Point3d) As Vector3d
            Dim f As Double
            Dim i = OnCurve(point, f)
            Dim scale = ParamOf(i, 1) - ParamOf(i, 0)
            Dim d = Pieces()(i).DerivativeAt(f)
            Return If(scale <> 0, d / scale, d)
        End Function

        Public Function GetClosestPointTo(givenPoint As Point3d, extend As Boolean) As Point3d
            Dim f As Double
            Dim i = Nearest(givenPoint, extend, False, f)
            Return Pieces()(i).PointAt(f)
        End Function

        ''' <summary>The curve's point nearest to givenPoint as seen along the direction (along Z: in the XY plane;
        ''' other directions are measured in space).</summary>
        Public Function GetClosestPointTo(givenPoint As Point3d, direction As Vector3d, extend As Boolean) As Point3d
            Dim alongZ = direction.Length > 0 AndAlso Math.Abs(direction.X) + Math.Abs(direction.Y) <= 0.000000001 * direction.Length
            Dim f As Double
            Dim i = Nearest(givenPoint, extend, alongZ, f)
            Return Pieces()(i).PointAt(f)
        End Function

        ' ---- pieces between positions ----

        Private Shared Function Between(segs As List(Of CurveSeg), i0 As Integer, f0 As Double, i1 As Integer, f1 As Double) As List(Of CurveSeg)
            Dim res As New List(Of CurveSeg)
            Dim add = Sub(s As CurveSeg)
                          If s.Length > 0.000000000001 Then res.Add(s)
                      End Sub
            If i0 = i1 AndAlso f1 >= f0 Then
                add(segs(i0).SubSeg(f0, f1))
                Return res
            End If
            add(segs(i0).SubSeg(f0, 1))
            For k = i0 + 1 To i1 - 1
                add(segs(k))
            Next
            add(segs(i1).SubSeg(0, f1))
            Return res
        End Function

        Public Function GetSplitCurves(points As Point3dCollection) As DBObjectCollection
            Dim result As New DBObjectCollection()
            Dim segs = Pieces()
            If points Is Nothing OrElse segs.Count = 0 Then Return result
            Dim lo = StartParam, hi = EndParam
            Dim eps = 0.000000001 * Math.Max(1, hi - lo)
            Dim pars As New List(Of Double)
            For Each p As Point3d In points
                Dim f As Double
                Dim i = Nearest(p, False, False, f)
                Dim t = ParamOf(i, f)
                If Not IsClosedCurve() AndAlso (t <= lo + eps OrElse t >= hi - eps) Then Continue For
                If IsClosedCurve() AndAlso t >= hi - eps Then t = lo
                If Not pars.Any(Function(x) Math.Abs(x - t) <= eps) Then pars.Add(t)
            Next
            pars.Sort()
            Dim positions As New List(Of KeyValuePair(Of Integer, Double))
            Dim pos = Function(t As Double) As KeyValuePair(Of Integer, Double)
                          Dim f As Double
                          Dim i = Locate(t, f)
                          Return New KeyValuePair(Of Integer, Double)(i, f)
                      End Function
            If IsClosedCurve() Then
                If pars.Count = 0 Then Return result
                For k = 0 To pars.Count - 1
                    Dim a = pos(pars(k))
                    Dim part As List(Of CurveSeg)
                    If k < pars.Count - 1 Then
                        Dim b = pos(pars(k + 1))
                        part = Between(segs, a.Key, a.Value, b.Key, b.Value)
                    Else
                        Dim b = pos(pars(0))
                        part = Between(segs, a.Key, a.Value, segs.Count - 1, 1)
                        part.AddRange(Between(segs, 0, 0, b.Key, b.Value))
                    End If
                    If part.Count > 0 Then result.Add(NewPiece(part, False))
                Next
            Else
                Dim bounds As New List(Of Double) From {lo}
                bounds.AddRange(pars)
                bounds.Add(hi)
                For k = 0 To bounds.Count - 2
                    Dim a = pos(bounds(k)), b = pos(bounds(k + 1))
                    Dim part = Between(segs, a.Key, a.Value, b.Key, b.Value)
                    If part.Count > 0 Then result.Add(NewPiece(part, False))
                Next
            End If
            Return result
        End Function

        ' ---- offsets ----

        Public Function GetOffsetCurves(offsetDist As Double) As DBObjectCollection
            Dim result As New DBObjectCollection()
            Dim segs = Pieces().Where(Function(s) s.Length > 0.000000000001).ToList()
            Dim closed = IsClosedCurve()
            Dim moved As New List(Of CurveSeg)
            For Each s In segs
                Dim o = s.Offset(offsetDist)
                If o IsNot Nothing Then moved.Add(o)
            Next
            If moved.Count = 0 Then Return result
            Dim tol = CurveSeg.ToleranceFor(moved) * 1000
            Dim joined As New List(Of CurveSeg) From {moved(0)}
            For k = 1 To moved.Count - 1
                JoinInto(joined, moved(k), tol)
            Next
            If closed AndAlso joined.Count > 1 Then
                ' Join the last piece to the first, trimming the first at the meeting point.
                Dim first = joined(0)
                joined.RemoveAt(0)
                JoinInto(joined, first, tol)
                Dim newFirst = joined(joined.Count - 1)
                joined.RemoveAt(joined.Count - 1)
                joined.Insert(0, newFirst)
                ' The last piece must end where the first now starts.
                Dim last = joined(joined.Count - 1)
                If last.P2.DistanceTo(joined(0).P1) > tol Then joined.Add(CurveSeg.Line(last.P2, joined(0).P1))
            ElseIf closed AndAlso joined.Count = 1 AndAlso joined(0).IsArc Then
                ' A circle stays a circle.
            End If
            If closed AndAlso joined.All(Function(j) DistanceFrom(segs, j.PointAt(0.5)) < Math.Abs(offsetDist) - tol) Then Return result
            result.Add(NewPiece(joined, closed))
            Return result
        End Function

        Private Shared Function DistanceFrom(segs As List(Of CurveSeg), p As Point3d) As Double
            Return segs.Min(Function(s) CurveSeg.Dist2d(s.PointAt(s.ClosestFraction(p)), p))
        End Function

        ''' <summary>Appends b to the chain, trimming or extending the chain's last piece and b to where they meet.</summary>
        Private Shared Sub JoinInto(chain As List(Of CurveSeg), b As CurveSeg, tol As Double)
            Dim a = chain(chain.Count - 1)
            If a.P2.DistanceTo(b.P1) <= tol Then
                chain.Add(b)
                Return
            End If
            Dim fs = a.MeetFractions(b, tol, False, True, True, False)
            If fs.Count > 0 Then
                Dim fa = fs.OrderBy(Function(x) Math.Abs(x - 1)).First()
                Dim p = a.PointAt(fa)
                Dim fb = b.ClosestFraction(p, True, True)
                If b.IsArc AndAlso fb > 1 Then fb -= 2 * Math.PI / Math.Abs(b.Sweep)
                chain(chain.Count - 1) = a.SubSeg(0, fa)
                chain.Add(b.SubSeg(fb, 1))
            Else
                chain.Add(CurveSeg.Line(a.P2, b.P1))
                chain.Add(b)
            End If
        End Sub

        ' ---- projection ----

        ''' <summary>The curve projected along the direction onto the plane; arcs keep their shape only where plane
        ''' and curve are both parallel to XY (the stand-in has no ellipses).</summary>
        Public Function GetProjectedCurve(planeToProjectOn As Plane, projectionDirection As Vector3d) As Curve
            If planeToProjectOn Is Nothing Then Throw New ArgumentNullException(NameOf(planeToProjectOn))
            Dim n = planeToProjectOn.Normal
            Dim flatPlane = Math.Abs(n.X) + Math.Abs(n.Y) <= 0.000000001
            Dim segs As New List(Of CurveSeg)
            For Each s In Pieces()
                Dim a = s.P1.Project(planeToProjectOn, projectionDirection)
                Dim b = s.P2.Project(planeToProjectOn, projectionDirection)
                If s.IsArc Then
                    If Not flatPlane Then Throw New Runtime.Exception(ErrorStatus.NotApplicable, "an arc projected onto a tilted plane is no arc")
                    Dim c = s.Center.Project(planeToProjectOn, projectionDirection)
                    Dim p = CurveSeg.Arc(c, s.Radius, s.StartAngle, s.Sweep)
                    p.P1 = a
                    p.P2 = b
                    segs.Add(p)
                Else
                    segs.Add(CurveSeg.Line(a, b))
                End If
            Next
            Return NewPiece(segs, IsClosedCurve())
        End Function

        ' ---- the curve as geometry ----

        ''' <summary>The curve as a geometry curve with the same parameters: a line or arc as itself, other curves
        ''' as their pieces joined (piece k over the parameters k to k+1).</summary>
        Public Function GetGeCurve() As Curve3d
            Dim segs = Pieces()
            If segs.Count = 0 Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "curve without pieces")
            Dim ge = segs.Select(Function(s) GeCurveOf(s)).ToList()
            If ge.Count = 1 AndAlso (TypeOf Me Is Line OrElse TypeOf Me Is Arc OrElse TypeOf Me Is Circle) Then Return ge(0)
            Return New CompositeCurve3d(ge)
        End Function

        Private Shared Function GeCurveOf(s As CurveSeg) As Curve3d
            If Not s.IsArc Then Return New LineSegment3d(s.P1, s.P2)
            If s.Sweep > 0 Then Return New CircularArc3d(s.Center, Vector3d.ZAxis, s.Radius, s.StartAngle, s.StartAngle + s.Sweep, Vector3d.XAxis)
            ' A clockwise piece runs counter-clockwise about -Z (angles measured the other way round).
            Return New CircularArc3d(s.Center, Vector3d.ZAxis.Negate(), s.Radius, -s.StartAngle, -s.StartAngle - s.Sweep, Vector3d.XAxis)
        End Function

        ' ---- entity behaviour ----

        Friend Overrides Function IntersectPieces() As List(Of CurveSeg)
            Return Pieces()
        End Function

        Friend Overrides Function ExtendFlags(extend As Boolean, index As Integer, count As Integer, ByRef ext0 As Boolean, ByRef ext1 As Boolean) As Boolean
            If Not extend OrElse IsClosedCurve() Then Return False
            ext0 = index = 0
            ext1 = index = count - 1
            Return True
        End Function
    End Class

    ' ---- the pieces of each curve ----

    Partial Public Class Line
        Friend Overrides Function Pieces() As List(Of CurveSeg)
            Return New List(Of CurveSeg) From {CurveSeg.Line(_start, _end)}
        End Function

        Friend Overrides Function ParamOf(i As Integer, f As Double) As Double
            Return f * _start.DistanceTo(_end)
        End Function

        Friend Overrides Function PieceOf(param As Double, ByRef f As Double) As Integer
            Dim l = _start.DistanceTo(_end)
            f = If(l > 0, param / l, 0)
            Return 0
        End Function

        Friend Overrides Function MakeCurve(segs As List(Of CurveSeg), closed As Boolean) As Curve
            If segs.Count = 1 AndAlso Not segs(0).IsArc Then Return New Line(segs(0).P1, segs(0).P2)
            Return MyBase.MakeCurve(segs, closed)
        End Function

        Friend Overrides Function StretchPoints() As List(Of Point3d)
            Return New List(Of Point3d) From {_start, _end}
        End Function
    End Class

    Partial Public Class Arc
        Private Function Span() As Double
            Dim s = NormalizeAngle(_endAngle - _startAngle)
            Return If(s = 0, 2 * Math.PI, s)
        End Function

        Friend Overrides Function Pieces() As List(Of CurveSeg)
            Return New List(Of CurveSeg) From {CurveSeg.Arc(_center, _radius, _startAngle, Span())}
        End Function

        Friend Overrides Function ParamOf(i As Integer, f As Double) As Double
            Return _startAngle + f * Span()
        End Function

        Friend Overrides Function PieceOf(param As Double, ByRef f As Double) As Integer
            f = (param - _startAngle) / Span()
            Return 0
        End Function

        Friend Overrides Function MakeCurve(segs As List(Of CurveSeg), closed As Boolean) As Curve
            If segs.Count = 1 AndAlso segs(0).IsArc Then Return SimpleCurve(segs(0))
            Return MyBase.MakeCurve(segs, closed)
        End Function

        Friend Overrides Function StretchPoints() As List(Of Point3d)
            Return New List(Of Point3d) From {StartPoint, EndPoint}
        End Function
    End Class

    Partial Public Class Circle
        Friend Overrides Function Pieces() As List(Of CurveSeg)
            Return New List(Of CurveSeg) From {CurveSeg.Arc(_center, _radius, 0, 2 * Math.PI)}
        End Function

        Friend Overrides Function ParamOf(i As Integer, f As Double) As Double
            Return f * 2 * Math.PI
        End Function

        Friend Overrides Function PieceOf(param As Double, ByRef f As Double) As Integer
            f = param / (2 * Math.PI)
            Return 0
        End Function

        Friend Overrides Function IsClosedCurve() As Boolean
            Return True
        End Function

        Friend Overrides Function MakeCurve(segs As List(Of CurveSeg), closed As Boolean) As Curve
            If segs.Count = 1 AndAlso segs(0).IsArc Then Return SimpleCurve(segs(0))
            Return MyBase.MakeCurve(segs, closed)
        End Function

        Friend Overrides Function StretchPoints() As List(Of Point3d)
            Return New List(Of Point3d) From {_center}
        End Function
    End Class

    Partial Public Class Polyline
        Friend Overrides Function Pieces() As List(Of CurveSeg)
            Return RunPieces(Vertices.Count, _closed, AddressOf GetPoint3dAt, AddressOf GetBulgeAt)
        End Function

        Friend Overrides Function IsClosedCurve() As Boolean
            Return _closed
        End Function

        ''' <summary>A polyline through the pieces (closed: the last piece must end where the first starts).</summary>
        Friend Shared Function FromPieces(segs As List(Of CurveSeg), closed As Boolean) As Polyline
            Dim p As New Polyline()
            If segs.Count > 0 Then p._elevation = segs(0).P1.Z
            For Each s In segs
                p.Vertices.Add(New Vertex With {.X = s.P1.X, .Y = s.P1.Y, .Bulge = s.Bulge})
            Next
            If Not closed AndAlso segs.Count > 0 Then
                Dim e = segs(segs.Count - 1).P2
                p.Vertices.Add(New Vertex With {.X = e.X, .Y = e.Y})
            End If
            p._closed = closed
            Return p
        End Function

        Friend Overrides Sub ExplodeInto(result As List(Of Entity))
            ExplodePiecesInto(result)
        End Sub

        Friend Overrides Function StretchPoints() As List(Of Point3d)
            Return Enumerable.Range(0, Vertices.Count).Select(Function(i) GetPoint3dAt(i)).ToList()
        End Function

        ''' <summary>The same polyline as an old-style 2D polyline (transferId True, which swaps the objects in the
        ''' database, is not offered by the stand-in).</summary>
        Public Function ConvertTo(transferId As Boolean) As Polyline2d
            If transferId Then Throw New Runtime.Exception(ErrorStatus.NotApplicable, "the stand-in converts to a new object only")
            Dim p As New Polyline2d()
            For Each v In Vertices
                p.Vertices.Add(New Polyline2d.Vertex With {.X = v.X, .Y = v.Y, .Bulge = v.Bulge})
            Next
            p.SetShape(_elevation, _closed)
            p.CopyEntityPropsFrom(Me)
            Return p
        End Function
    End Class

End Namespace
