' Part of the host stand-in, written from the project's calls: the exact geometry behind the curves of the
' drawing model. Every curve is a chain of pieces, each a straight segment (in space) or a circular arc in a
' plane parallel to XY (its centre's Z). A piece runs over the fraction 0 to 1 from its start to its end;
' an arc's Sweep is signed (positive counter-clockwise seen from +Z). Lengths, points, tangents, closest
' points, sub-pieces, offsets and the meeting points of two pieces are computed in closed form; meeting
' points are found in the XY plane (a line's Z follows from its own fraction).
' Offsets: a positive distance lies to the right of the direction of travel (seen from +Z), so a
' counter-clockwise arc or circle grows and a line from (0,0) to (10,0) moves to Y = -distance.

Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Friend NotInheritable Class CurveSeg

        Friend IsArc As Boolean
        Friend P1 As Point3d
        Friend P2 As Point3d
        Friend Center As Point3d
        Friend Radius As Double
        Friend StartAngle As Double
        Friend Sweep As Double

        Private Sub New()
        End Sub

        Friend Shared Function Line(a As Point3d, b As Point3d) As CurveSeg
            Return New CurveSeg With {.P1 = a, .P2 = b}
        End Function

        ''' <summary>An arc about center from startAngle through sweep radians (positive counter-clockwise).</summary>
        Friend Shared Function Arc(center As Point3d, radius As Double, startAngle As Double, sweep As Double) As CurveSeg
            Dim s As New CurveSeg With {.IsArc = True, .Center = center, .Radius = radius, .StartAngle = startAngle, .Sweep = sweep}
            s.P1 = s.AnglePoint(startAngle)
            s.P2 = s.AnglePoint(startAngle + sweep)
            Return s
        End Function

        ''' <summary>The piece of a polyline from a to b with the bulge (tan of a quarter of the included angle).</summary>
        Friend Shared Function FromBulge(a As Point3d, b As Point3d, bulge As Double) As CurveSeg
            Dim chord = Dist2d(a, b)
            If bulge = 0 OrElse chord < 0.000000000001 Then Return Line(a, b)
            Dim theta = 4 * Math.Atan(bulge)
            Dim r = chord / (2 * Math.Sin(Math.Abs(theta) / 2))
            Dim ux = (b.X - a.X) / chord, uy = (b.Y - a.Y) / chord
            ' Signed distance of the centre to the left of the chord.
            Dim h = chord / 2 / Math.Tan(theta / 2)
            Dim c As New Point3d((a.X + b.X) / 2 - uy * h, (a.Y + b.Y) / 2 + ux * h, a.Z)
            Dim s = Arc(c, r, Math.Atan2(a.Y - c.Y, a.X - c.X), theta)
            s.P1 = a
            s.P2 = b
            Return s
        End Function

        Friend Shared Function Dist2d(a As Point3d, b As Point3d) As Double
            Return Math.Sqrt((b.X - a.X) ^ 2 + (b.Y - a.Y) ^ 2)
        End Function

        Friend Function AnglePoint(angle As Double) As Point3d
            Return New Point3d(Center.X + Radius * Math.Cos(angle), Center.Y + Radius * Math.Sin(angle), Center.Z)
        End Function

        Friend ReadOnly Property Length As Double
            Get
                Return If(IsArc, Radius * Math.Abs(Sweep), P1.DistanceTo(P2))
            End Get
        End Property

        ''' <summary>The bulge of the piece as a polyline segment (0 for a straight one).</summary>
        Friend ReadOnly Property Bulge As Double
            Get
                Return If(IsArc, Math.Tan(Sweep / 4), 0)
            End Get
        End Property

        Friend Function PointAt(f As Double) As Point3d
            If f = 0 Then Return P1
            If f = 1 Then Return P2
            If IsArc Then Return AnglePoint(StartAngle + Sweep * f)
            Return New Point3d(P1.X + (P2.X - P1.X) * f, P1.Y + (P2.Y - P1.Y) * f, P1.Z + (P2.Z - P1.Z) * f)
        End Function

        ''' <summary>The derivative of the point by the fraction.</summary>
        Friend Function DerivativeAt(f As Double) As Vector3d
            If Not IsArc Then Return P1.GetVectorTo(P2)
            Dim a = StartAngle + Sweep * f
            Return New Vector3d(-Math.Sin(a) * Radius * Sweep, Math.Cos(a) * Radius * Sweep, 0)
        End Function

        ''' <summary>The fraction of the point of the piece nearest to p; extended, a line counts as its whole line
        ''' beyond the extended end(s) and an arc as its whole circle.</summary>
        Friend Function ClosestFraction(p As Point3d, Optional extStart As Boolean = False, Optional extEnd As Boolean = False) As Double
            If Not IsArc Then
                Dim d = P1.GetVectorTo(P2)
                Dim l2 = d.DotProduct(d)
                If l2 = 0 Then Return 0
                Dim t = P1.GetVectorTo(p).DotProduct(d) / l2
                If t < 0 AndAlso Not extStart Then t = 0
                If t > 1 AndAlso Not extEnd Then t = 1
                Return t
            End If
            If Sweep = 0 Then Return 0
            Dim phi = Math.Atan2(p.Y - Center.Y, p.X - Center.X)
            Dim rel = NormAngle(If(Sweep > 0, phi - StartAngle, StartAngle - phi))
            Dim f = rel / Math.Abs(Sweep)
            If f <= 1 OrElse extStart OrElse extEnd Then Return f
            Return If(p.DistanceTo(P1) <= p.DistanceTo(P2), 0, 1)
        End Function

        ''' <summary>The part of the piece between two fractions (f0 may exceed f1: the part then runs backwards).</summary>
        Friend Function SubSeg(f0 As Double, f1 As Double) As CurveSeg
            Dim a = PointAt(f0), b = PointAt(f1)
            If Not IsArc Then Return Line(a, b)
            Dim s = Arc(Center, Radius, StartAngle + Sweep * f0, Sweep * (f1 - f0))
            s.P1 = a
            s.P2 = b
            Return s
        End Function

        Friend Function Reversed() As CurveSeg
            Return SubSeg(1, 0)
        End Function

        ''' <summary>The piece moved by dist to the right of its direction (Nothing where an arc would vanish).</summary>
        Friend Function Offset(dist As Double) As CurveSeg
            If IsArc Then
                Dim r = Radius + If(Sweep > 0, dist, -dist)
                If r <= 0.000000001 Then Return Nothing
                Return Arc(Center, r, StartAngle, Sweep)
            End If
            Dim l = Dist2d(P1, P2)
            If l = 0 Then Return Nothing
            Dim nx = (P2.Y - P1.Y) / l * dist, ny = -(P2.X - P1.X) / l * dist
            Return Line(New Point3d(P1.X + nx, P1.Y + ny, P1.Z), New Point3d(P2.X + nx, P2.Y + ny, P2.Z))
        End Function

        Friend Function Transformed(m As Matrix3d) As CurveSeg
            Dim a = P1.TransformBy(m), b = P2.TransformBy(m)
            If Not IsArc Then Return Line(a, b)
            Dim c = Center.TransformBy(m)
            Dim scale = New Vector3d(1, 0, 0).TransformBy(m).Length
            Dim mirror = Curve.Determinant(m) < 0
            Dim s = Arc(c, Radius * scale, Math.Atan2(a.Y - c.Y, a.X - c.X), If(mirror, -Sweep, Sweep))
            s.P1 = a
            s.P2 = b
            Return s
        End Function

        ''' <summary>The signed area between the piece and its chord (positive for a counter-clockwise arc).</summary>
        Friend ReadOnly Property SegmentArea As Double
            Get
                If Not IsArc Then Return 0
                Dim t = Math.Abs(Sweep)
                Return Math.Sign(Sweep) * Radius * Radius / 2 * (t - Math.Sin(t))
            End Get
        End Property

        ''' <summary>The points bounding the piece: its ends and, for an arc, the quarter points it passes.</summary>
        Friend Function BoundPoints() As List(Of Point3d)
            Dim pts As New List(Of Point3d) From {P1, P2}
            If IsArc Then
                For q = -8 To 8
                    Dim a = q * Math.PI / 2
                    Dim rel = If(Sweep > 0, a - StartAngle, StartAngle - a)
                    If rel >= 0 AndAlso rel <= Math.Abs(Sweep) Then pts.Add(AnglePoint(a))
                Next
            End If
            Return pts
        End Function

        Friend Shared Function NormAngle(a As Double) As Double
            Dim twoPi = 2 * Math.PI
            a -= twoPi * Math.Floor(a / twoPi)
            If a >= twoPi Then a = 0
            Return a
        End Function

        ' ---- meeting points ----

        ''' <summary>The fraction of angle phi on the arc (Double.NaN when outside; with ext any angle counts).</summary>
        Private Function ArcFraction(phi As Double, tolAngle As Double, ext As Boolean) As Double
            Dim rel = NormAngle(If(Sweep > 0, phi - StartAngle, StartAngle - phi))
            Dim span = Math.Abs(Sweep)
            If rel <= span + tolAngle Then Return rel / span
            If rel >= 2 * Math.PI - tolAngle Then Return (rel - 2 * Math.PI) / span
            If ext Then Return rel / span
            Return Double.NaN
        End Function

        Private Function LineFractionOk(t As Double, tol As Double, extStart As Boolean, extEnd As Boolean) As Boolean
            Dim l = Dist2d(P1, P2)
            Dim tt = If(l > 0, tol / l, 0)
            Return (extStart OrElse t >= -tt) AndAlso (extEnd OrElse t <= 1 + tt)
        End Function

        ''' <summary>
        ''' The fractions on this piece where it meets the other in the XY plane. The flags extend a line beyond
        ''' its start or end; an extended arc counts as its whole circle. Collinear overlapping lines give the
        ''' ends of their overlap.
        ''' </summary>
        Friend Function MeetFractions(o As CurveSeg, tol As Double, ext0 As Boolean, ext1 As Boolean, oExt0 As Boolean, oExt1 As Boolean) As List(Of Double)
            Dim res As New List(Of Double)
            If Not IsArc AndAlso Not o.IsArc Then
                Dim dx = P2.X - P1.X, dy = P2.Y - P1.Y, ex = o.P2.X - o.P1.X, ey = o.P2.Y - o.P1.Y
                Dim den = dx * ey - dy * ex
                Dim wx = o.P1.X - P1.X, wy = o.P1.Y - P1.Y
                Dim la = Math.Sqrt(dx * dx + dy * dy), lb = Math.Sqrt(ex * ex + ey * ey)
                If la = 0 OrElse lb = 0 Then Return res
                If Math.Abs(den) <= 0.000000000001 * la * lb Then
                    ' Parallel: only collinear lines meet, at the ends of their overlap.
                    If Math.Abs(wx * dy - wy * dx) / la > tol Then Return res
                    Dim ta = (wx * dx + wy * dy) / (la * la)
                    Dim tb = ((o.P2.X - P1.X) * dx + (o.P2.Y - P1.Y) * dy) / (la * la)
                    Dim lo = Math.Max(If(ext0, Double.NegativeInfinity, 0), Math.Min(ta, tb))
                    Dim hi = Math.Min(If(ext1, Double.PositiveInfinity, 1), Math.Max(ta, tb))
                    If hi < lo - tol / la Then Return res
                    If Not Double.IsInfinity(lo) Then res.Add(lo)
                    If Not Double.IsInfinity(hi) AndAlso hi - lo > tol / la Then res.Add(hi)
                    Return res
                End If
                Dim t = (wx * ey - wy * ex) / den
                Dim u = (wx * dy - wy * dx) / den
                If LineFractionOk(t, tol, ext0, ext1) AndAlso o.LineFractionOk(u, tol, oExt0, oExt1) Then res.Add(t)
                Return res
            End If
            If Not IsArc AndAlso o.IsArc Then
                For Each t In LineCircle(Me, o.Center, o.Radius, tol)
                    If Not LineFractionOk(t, tol, ext0, ext1) Then Continue For
                    Dim p = PointAt(t)
                    Dim fo = o.ArcFraction(Math.Atan2(p.Y - o.Center.Y, p.X - o.Center.X), tol / o.Radius, oExt0 OrElse oExt1)
                    If Not Double.IsNaN(fo) Then res.Add(t)
                Next
                Return res
            End If
            If IsArc AndAlso Not o.IsArc Then
                For Each u In LineCircle(o, Center, Radius, tol)
                    If Not o.LineFractionOk(u, tol, oExt0, oExt1) Then Continue For
                    Dim p = o.PointAt(u)
                    Dim f = ArcFraction(Math.Atan2(p.Y - Center.Y, p.X - Center.X), tol / Radius, ext0 OrElse ext1)
                    If Not Double.IsNaN(f) Then res.Add(f)
                Next
                Return res
            End If
            ' Two arcs: the meeting points of their circles that lie on both.
            Dim cx = o.Center.X - Center.X, cy = o.Center.Y - Center.Y
            Dim d = Math.Sqrt(cx * cx + cy * cy)
            If d <= tol OrElse d > Radius + o.Radius + tol OrElse d < Math.Abs(Radius - o.Radius) - tol Then Return res
            Dim a = (Radius * Radius - o.Radius * o.Radius + d * d) / (2 * d)
            Dim h = Math.Sqrt(Math.Max(0, Radius * Radius - a * a))
            Dim mx = Center.X + a * cx / d, my = Center.Y + a * cy / d
            Dim cands As New List(Of Point3d) From {New Point3d(mx - h * cy / d, my + h * cx / d, Center.Z)}
            If h > tol Then cands.Add(New Point3d(mx + h * cy / d, my - h * cx / d, Center.Z))
            For Each p In cands
                Dim f = ArcFraction(Math.Atan2(p.Y - Center.Y, p.X - Center.X), tol / Radius, ext0 OrElse ext1)
                Dim fo = o.ArcFraction(Math.Atan2(p.Y - o.Center.Y, p.X - o.Center.X), tol / o.Radius, oExt0 OrElse oExt1)
                If Not Double.IsNaN(f) AndAlso Not Double.IsNaN(fo) Then res.Add(f)
            Next
            Return res
        End Function

        ''' <summary>The fractions on the line (as a whole line) where it meets the circle.</summary>
        Private Shared Function LineCircle(l As CurveSeg, c As Point3d, r As Double, tol As Double) As List(Of Double)
            Dim res As New List(Of Double)
            Dim dx = l.P2.X - l.P1.X, dy = l.P2.Y - l.P1.Y
            Dim fx = l.P1.X - c.X, fy = l.P1.Y - c.Y
            Dim a = dx * dx + dy * dy
            If a = 0 Then Return res
            Dim b = 2 * (fx * dx + fy * dy)
            Dim cc = fx * fx + fy * fy - r * r
            Dim disc = b * b - 4 * a * cc
            ' A line passing within tol of the circle touches it.
            Dim distToCentre = Math.Abs(fx * dy - fy * dx) / Math.Sqrt(a)
            If disc < 0 Then
                If distToCentre - r <= tol Then res.Add(-b / (2 * a))
                Return res
            End If
            Dim sq = Math.Sqrt(disc)
            res.Add((-b - sq) / (2 * a))
            If Math.Abs(r - distToCentre) > tol Then res.Add((-b + sq) / (2 * a))
            Return res
        End Function

        ''' <summary>The tolerance for coordinates of this size: 1e-9, or 1e-12 of the coordinates where that is more.</summary>
        Friend Shared Function ToleranceFor(pieces As IEnumerable(Of CurveSeg)) As Double
            Dim size = 0.0
            For Each s In pieces
                size = Math.Max(size, Math.Max(Math.Abs(s.P1.X), Math.Abs(s.P1.Y)))
                size = Math.Max(size, Math.Max(Math.Abs(s.P2.X), Math.Abs(s.P2.Y)))
            Next
            Return Math.Max(0.000000001, size * 0.000000000001)
        End Function
    End Class

End Namespace
