' Part of the host stand-in's geometry, written from the project's calls: a bounded curve in the plane
' (the base of LineSegment2d, CircularArc2d and NurbCurve2d), with sampling, lengths, closest points and
' intersections computed for real.

Namespace Autodesk.AutoCAD.Geometry

    Public MustInherit Class Curve2d

        Friend Sub New()
        End Sub

        ' The parameter range of the curve; the subclasses say how a parameter maps to a point.
        Friend MustOverride ReadOnly Property LowerParam As Double
        Friend MustOverride ReadOnly Property UpperParam As Double

        ''' <summary>The point at the given parameter.</summary>
        Public MustOverride Function EvaluatePoint(param As Double) As Point2d

        Public ReadOnly Property StartPoint As Point2d
            Get
                Return EvaluatePoint(LowerParam)
            End Get
        End Property

        Public ReadOnly Property EndPoint As Point2d
            Get
                Return EvaluatePoint(UpperParam)
            End Get
        End Property

        Public Function GetInterval() As Interval
            Return New Interval(LowerParam, UpperParam)
        End Function

        Public Overridable Function IsClosed() As Boolean
            Return StartPoint.IsEqualTo(EndPoint)
        End Function

        ''' <summary>The parameter of a point on the curve (for a point off the curve: of the closest point).</summary>
        Public Overridable Function GetParameterOf(pt As Point2d) As Double
            Return ClosestParameter(pt)
        End Function

        ''' <summary>The length of the curve between two parameters.</summary>
        Public Overridable Function GetLength(fromParameter As Double, toParameter As Double) As Double
            Dim a = Math.Min(fromParameter, toParameter), b = Math.Max(fromParameter, toParameter)
            If b <= a Then Return 0
            Const n As Integer = 4096
            Dim len = 0.0
            Dim prev = EvaluatePoint(a)
            For i As Integer = 1 To n
                Dim p = EvaluatePoint(a + (b - a) * i / n)
                len += prev.GetDistanceTo(p)
                prev = p
            Next
            Return len
        End Function

        ''' <summary>numSample points at equal parameter steps, the first at the start and the last at the end.</summary>
        Public Function GetSamplePoints(numSample As Integer) As Point2d()
            Return SampleParameters(numSample).Select(Function(t) EvaluatePoint(t)).ToArray()
        End Function

        ''' <summary>Points from fromParam to toParam (kept inside the curve's range) whose chords stay within
        ''' approxEps of the curve.</summary>
        Public Function GetSamplePoints(fromParam As Double, toParam As Double, approxEps As Double) As PointOnCurve2d()
            Return ChordParameters(fromParam, toParam, approxEps).Select(Function(t) New PointOnCurve2d(EvaluatePoint(t), t)).ToArray()
        End Function

        Friend Function SampleParameters(numSample As Integer) As Double()
            If numSample <= 0 Then Return New Double() {}
            If numSample = 1 Then Return New Double() {LowerParam}
            Dim res(numSample - 1) As Double
            For i As Integer = 0 To numSample - 1
                res(i) = LowerParam + (UpperParam - LowerParam) * i / (numSample - 1)
            Next
            res(numSample - 1) = UpperParam
            Return res
        End Function

        Friend Function ChordParameters(fromParam As Double, toParam As Double, approxEps As Double) As List(Of Double)
            Dim a = Math.Max(LowerParam, Math.Min(fromParam, toParam))
            Dim b = Math.Min(UpperParam, Math.Max(fromParam, toParam))
            If b < a Then b = a
            Return ChordParametersCore(a, b, approxEps)
        End Function

        ' Parameters a = t0 < ... < tn = b; by default found by halving until each chord is close enough.
        Friend Overridable Function ChordParametersCore(a As Double, b As Double, approxEps As Double) As List(Of Double)
            Dim res As New List(Of Double) From {a}
            If b > a Then
                Const firstSteps As Integer = 8
                For i As Integer = 1 To firstSteps
                    Subdivide(a + (b - a) * (i - 1) / firstSteps, a + (b - a) * i / firstSteps, approxEps, 0, res)
                Next
            End If
            Return res
        End Function

        Private Sub Subdivide(a As Double, b As Double, eps As Double, depth As Integer, res As List(Of Double))
            Dim pa = EvaluatePoint(a), pb = EvaluatePoint(b)
            Dim m = (a + b) / 2
            If depth < 20 AndAlso DistanceToChord(EvaluatePoint(m), pa, pb) > Math.Max(eps, 0.000000000001) Then
                Subdivide(a, m, eps, depth + 1, res)
                Subdivide(m, b, eps, depth + 1, res)
            Else
                res.Add(b)
            End If
        End Sub

        Private Shared Function DistanceToChord(p As Point2d, a As Point2d, b As Point2d) As Double
            Dim d = a.GetVectorTo(b)
            Dim l = d.Length
            If l = 0 Then Return p.GetDistanceTo(a)
            Return Math.Abs(d.X * (p.Y - a.Y) - d.Y * (p.X - a.X)) / l
        End Function

        ''' <summary>The parameter of the point of the curve nearest to pt (within the curve's range).</summary>
        Friend Overridable Function ClosestParameter(pt As Point2d) As Double
            Const n As Integer = 256
            Dim a = LowerParam, b = UpperParam
            If b <= a Then Return a
            Dim best = a, bestD = Double.MaxValue
            For i As Integer = 0 To n
                Dim t = a + (b - a) * i / n
                Dim d = EvaluatePoint(t).GetDistanceTo(pt)
                If d < bestD Then bestD = d : best = t
            Next
            ' Refine between the neighbouring samples (golden-section search).
            Dim lo = Math.Max(a, best - (b - a) / n), hi = Math.Min(b, best + (b - a) / n)
            Dim g = (Math.Sqrt(5) - 1) / 2
            For i As Integer = 0 To 100
                Dim t1 = hi - g * (hi - lo), t2 = lo + g * (hi - lo)
                If EvaluatePoint(t1).GetDistanceTo(pt) < EvaluatePoint(t2).GetDistanceTo(pt) Then hi = t2 Else lo = t1
            Next
            Return (lo + hi) / 2
        End Function

        ''' <summary>The point of the curve nearest to pt.</summary>
        Friend Function ClosestPointTo(pt As Point2d) As Point2d
            Return EvaluatePoint(ClosestParameter(pt))
        End Function

        ''' <summary>
        ''' The points where this curve and the other meet. With extendThis / extendOther a line segment counts
        ''' as its whole line and an arc as its whole circle (as the host's Intersect.Extend... modes do).
        ''' Overlapping collinear segments give the ends of the overlap; free-form curves are followed as fine chords.
        ''' tolerance 0: 1e-9, or 1e-12 of the coordinates' size where that is more.
        ''' </summary>
        Friend Function IntersectWith(other As Curve2d, Optional extendThis As Boolean = False, Optional extendOther As Boolean = False,
                                      Optional tolerance As Double = 0) As Point2d()
            If tolerance <= 0 Then
                ' By default 1e-9, more for far-off coordinates (1e-12 of their size).
                Dim size = Math.Max(Math.Max(Math.Abs(StartPoint.X), Math.Abs(StartPoint.Y)), Math.Max(Math.Abs(other.StartPoint.X), Math.Abs(other.StartPoint.Y)))
                tolerance = Math.Max(0.000000001, size * 0.000000000001)
            End If
            Dim res As New List(Of Point2d)
            For Each pa As Primitive2d In Primitives(extendThis)
                For Each pb As Primitive2d In other.Primitives(extendOther)
                    For Each p As Point2d In Primitive2d.Intersect(pa, pb, tolerance)
                        If Not res.Any(Function(q) q.GetDistanceTo(p) <= tolerance * 10) Then res.Add(p)
                    Next
                Next
            Next
            Return res.ToArray()
        End Function

        ' The curve as lines and arcs; free-form curves as chords within a millionth of their size.
        Friend Overridable Function Primitives(extend As Boolean) As List(Of Primitive2d)
            Dim pts = GetSamplePoints(LowerParam, UpperParam, SizeHint() * 0.000001)
            Dim res As New List(Of Primitive2d)
            For i As Integer = 1 To pts.Length - 1
                res.Add(Primitive2d.Segment(pts(i - 1).Point, pts(i).Point, False))
            Next
            Return res
        End Function

        Private Function SizeHint() As Double
            Dim pts = GetSamplePoints(17)
            Dim minX = pts.Min(Function(p) p.X), maxX = pts.Max(Function(p) p.X)
            Dim minY = pts.Min(Function(p) p.Y), maxY = pts.Max(Function(p) p.Y)
            Return Math.Max(Math.Max(maxX - minX, maxY - minY), 0.000001)
        End Function

    End Class

    ''' <summary>A straight segment (or whole line) or a circular arc (or whole circle): the pieces intersections work on.</summary>
    Friend Class Primitive2d

        Friend IsArc As Boolean
        ' Segment: P + t * D, t in [0, 1] unless Unbounded.
        Friend P As Point2d
        Friend D As Vector2d
        ' Arc: centre, radius, counter-clockwise from StartAngle through Span radians unless Unbounded.
        Friend Center As Point2d
        Friend Radius As Double
        Friend StartAngle As Double
        Friend Span As Double
        Friend Unbounded As Boolean

        Friend Shared Function Segment(a As Point2d, b As Point2d, unbounded As Boolean) As Primitive2d
            Return New Primitive2d With {.IsArc = False, .P = a, .D = a.GetVectorTo(b), .Unbounded = unbounded}
        End Function

        Friend Shared Function Arc(center As Point2d, radius As Double, ccwStartAngle As Double, span As Double, unbounded As Boolean) As Primitive2d
            Return New Primitive2d With {.IsArc = True, .Center = center, .Radius = radius, .StartAngle = ccwStartAngle, .Span = span,
                                         .Unbounded = unbounded OrElse span >= 2 * Math.PI - 0.000000000001}
        End Function

        Private Function ArcEnds() As Point2d()
            Return {Center + New Vector2d(Math.Cos(StartAngle), Math.Sin(StartAngle)) * Radius,
                    Center + New Vector2d(Math.Cos(StartAngle + Span), Math.Sin(StartAngle + Span)) * Radius}
        End Function

        Private Function Contains(pt As Point2d, tol As Double) As Boolean
            If Unbounded Then Return True
            If IsArc Then
                Dim a = Math.Atan2(pt.Y - Center.Y, pt.X - Center.X) - StartAngle
                a = a - 2 * Math.PI * Math.Floor(a / (2 * Math.PI))
                Dim angTol = If(Radius > 0, tol / Radius, 0)
                Return a <= Span + angTol OrElse a >= 2 * Math.PI - angTol
            Else
                Dim l2 = D.DotProduct(D)
                If l2 = 0 Then Return pt.GetDistanceTo(P) <= tol
                Dim t = P.GetVectorTo(pt).DotProduct(D) / l2
                Dim lt = tol / Math.Sqrt(l2)
                Return t >= -lt AndAlso t <= 1 + lt
            End If
        End Function

        Friend Shared Function Intersect(a As Primitive2d, b As Primitive2d, tol As Double) As List(Of Point2d)
            Dim cand As List(Of Point2d)
            If Not a.IsArc AndAlso Not b.IsArc Then
                cand = LineLine(a, b, tol)
            ElseIf a.IsArc AndAlso b.IsArc Then
                cand = CircleCircle(a, b, tol)
            ElseIf a.IsArc Then
                cand = LineCircle(b, a, tol)
            Else
                cand = LineCircle(a, b, tol)
            End If
            Return cand.Where(Function(p) a.Contains(p, tol) AndAlso b.Contains(p, tol)).ToList()
        End Function

        Private Shared Function Cross(u As Vector2d, v As Vector2d) As Double
            Return u.X * v.Y - u.Y * v.X
        End Function

        Private Shared Function LineLine(a As Primitive2d, b As Primitive2d, tol As Double) As List(Of Point2d)
            Dim res As New List(Of Point2d)
            Dim den = Cross(a.D, b.D)
            Dim w = a.P.GetVectorTo(b.P)
            Dim la = a.D.Length, lb = b.D.Length
            If la = 0 OrElse lb = 0 Then
                ' A point-like segment meets the other where it lies on it.
                If la = 0 AndAlso lb = 0 Then
                    If a.P.GetDistanceTo(b.P) <= tol Then res.Add(a.P)
                ElseIf la = 0 Then
                    If Math.Abs(Cross(b.D, b.P.GetVectorTo(a.P))) / lb <= tol Then res.Add(a.P)
                Else
                    If Math.Abs(Cross(a.D, a.P.GetVectorTo(b.P))) / la <= tol Then res.Add(b.P)
                End If
                Return res
            End If
            If Math.Abs(den) <= 0.000000000001 * la * lb Then
                ' Parallel: only collinear segments meet, at the ends of their overlap.
                If Math.Abs(Cross(a.D, w)) / la > tol Then Return res
                res.Add(a.P) : res.Add(a.P + a.D) : res.Add(b.P) : res.Add(b.P + b.D)
                Return res
            End If
            Dim t = Cross(w, b.D) / den
            res.Add(a.P + a.D * t)
            Return res
        End Function

        Private Shared Function LineCircle(l As Primitive2d, c As Primitive2d, tol As Double) As List(Of Point2d)
            Dim res As New List(Of Point2d)
            Dim dl = l.D.Length
            If dl = 0 Then
                If Math.Abs(l.P.GetDistanceTo(c.Center) - c.Radius) <= tol Then res.Add(l.P)
                Return res
            End If
            Dim u = l.D / dl
            ' Foot of the perpendicular from the centre onto the line.
            Dim s = l.P.GetVectorTo(c.Center).DotProduct(u)
            Dim foot = l.P + u * s
            Dim h = foot.GetDistanceTo(c.Center)
            If h > c.Radius + tol Then Return res
            If Math.Abs(h - c.Radius) <= tol Then
                res.Add(foot) ' touching
                Return res
            End If
            Dim k = Math.Sqrt(c.Radius * c.Radius - h * h)
            res.Add(foot - u * k)
            res.Add(foot + u * k)
            Return res
        End Function

        Private Shared Function CircleCircle(a As Primitive2d, b As Primitive2d, tol As Double) As List(Of Point2d)
            Dim res As New List(Of Point2d)
            Dim v = a.Center.GetVectorTo(b.Center)
            Dim d = v.Length
            If d <= tol Then
                ' Concentric: arcs of the same circle meet at the ends of their overlap, others never.
                If Math.Abs(a.Radius - b.Radius) > tol OrElse a.Unbounded OrElse b.Unbounded Then Return res
                res.AddRange(a.ArcEnds()) : res.AddRange(b.ArcEnds())
                Return res
            End If
            If d > a.Radius + b.Radius + tol OrElse d < Math.Abs(a.Radius - b.Radius) - tol Then Return res
            Dim x = (d * d + a.Radius * a.Radius - b.Radius * b.Radius) / (2 * d)
            Dim u = v / d
            Dim m = a.Center + u * x
            Dim h2 = a.Radius * a.Radius - x * x
            If h2 <= (tol * tol) OrElse Math.Abs(d - (a.Radius + b.Radius)) <= tol OrElse Math.Abs(d - Math.Abs(a.Radius - b.Radius)) <= tol Then
                res.Add(m) ' touching
                Return res
            End If
            Dim h = Math.Sqrt(h2)
            Dim n = New Vector2d(-u.Y, u.X)
            res.Add(m + n * h)
            res.Add(m - n * h)
            Return res
        End Function

    End Class

End Namespace
