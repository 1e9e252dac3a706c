' Part of the host stand-in's geometry, written from the project's calls: a bounded curve in space, as
' Curve.GetGeCurve gives it, sampled for real. The concrete curves (LineSegment3d, CircularArc3d,
' CompositeCurve3d, ParametricCurve3d) are for the stand-in's own use; their parameters match the
' database curves': a line's runs over the distance from its start, an arc's over its angle, a
' composite's over the index of its pieces (piece k from k to k+1), as a polyline's does.

Namespace Autodesk.AutoCAD.Geometry

    Public MustInherit Class Curve3d

        Friend Sub New()
        End Sub

        Friend MustOverride ReadOnly Property LowerParam As Double
        Friend MustOverride ReadOnly Property UpperParam As Double
        ''' <summary>
        ''' EvaluatePoint is Friend in this stub, while the host's Curve3d exposes it publicly.
        ''' </summary>
        Friend MustOverride Function EvaluatePoint(param As Double) As Point3d

        ''' <summary>
        ''' StartPoint and EndPoint, like GetLength below, are public in the host's Curve3d but
        ''' Friend in this stub.
        ''' </summary>
        Friend ReadOnly Property StartPoint As Point3d
            Get
                Return EvaluatePoint(LowerParam)
            End Get
        End Property

        Friend ReadOnly Property EndPoint As Point3d
            Get
                Return EvaluatePoint(UpperParam)
            End Get
        End Property

        ''' <summary>numSample points at equal parameter steps, the first at the start and the last at the end.</summary>
        Public Function GetSamplePoints(numSample As Integer) As PointOnCurve3d()
            If numSample <= 0 Then Return New PointOnCurve3d() {}
            If numSample = 1 Then Return New PointOnCurve3d() {New PointOnCurve3d(StartPoint, LowerParam)}
            Dim res(numSample - 1) As PointOnCurve3d
            For i As Integer = 0 To numSample - 1
                Dim t = If(i = numSample - 1, UpperParam, LowerParam + (UpperParam - LowerParam) * i / (numSample - 1))
                res(i) = New PointOnCurve3d(EvaluatePoint(t), t)
            Next
            Return res
        End Function

        ''' <summary>Points from fromParam to toParam (kept inside the curve's range) whose chords stay within
        ''' approxEps of the curve; corners of the curve are always among them.</summary>
        Public Function GetNewSamplePoints(fromParam As Double, toParam As Double, approxEps As Double) As PointOnCurve3d()
            Dim a = Math.Max(LowerParam, Math.Min(fromParam, toParam))
            Dim b = Math.Min(UpperParam, Math.Max(fromParam, toParam))
            If b < a Then b = a
            Return ChordParameters(a, b, approxEps).Select(Function(t) New PointOnCurve3d(EvaluatePoint(t), t)).ToArray()
        End Function

        ' Parameters a = t0 < ... < tn = b; by default found by halving until each chord is close enough.
        Friend Overridable Function ChordParameters(a As Double, b As Double, approxEps As Double) As List(Of Double)
            Dim res As New List(Of Double) From {a}
            If b > a Then
                Const firstSteps As Integer = 8
                For i As Integer = 1 To firstSteps
                    Subdivide(a + (b - a) * (i - 1) / firstSteps, If(i = firstSteps, b, a + (b - a) * i / firstSteps), approxEps, 0, res)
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

        Private Shared Function DistanceToChord(p As Point3d, a As Point3d, b As Point3d) As Double
            Dim d = a.GetVectorTo(b)
            Dim l = d.Length
            If l = 0 Then Return p.DistanceTo(a)
            Return d.CrossProduct(a.GetVectorTo(p)).Length / l
        End Function

        ''' <summary>The length between two parameters (chords within a billionth of the curve's size).</summary>
        Friend Overridable Function GetLength(fromParam As Double, toParam As Double) As Double
            Dim a = Math.Min(fromParam, toParam), b = Math.Max(fromParam, toParam)
            If b <= a Then Return 0
            Dim size = Math.Max(StartPoint.DistanceTo(EndPoint), EvaluatePoint((a + b) / 2).DistanceTo(StartPoint))
            Dim ts = ChordParameters(a, b, Math.Max(size, 1) * 0.000000001)
            Dim len = 0.0
            For i As Integer = 1 To ts.Count - 1
                len += EvaluatePoint(ts(i - 1)).DistanceTo(EvaluatePoint(ts(i)))
            Next
            Return len
        End Function

        ''' <summary>The parameter of the point of the curve nearest to pt.</summary>
        Friend Overridable Function ClosestParameter(pt As Point3d) As Double
            Const n As Integer = 256
            Dim a = LowerParam, b = UpperParam
            If b <= a Then Return a
            Dim best = a, bestD = Double.MaxValue
            For i As Integer = 0 To n
                Dim t = a + (b - a) * i / n
                Dim d = EvaluatePoint(t).DistanceTo(pt)
                If d < bestD Then bestD = d : best = t
            Next
            Dim lo = Math.Max(a, best - (b - a) / n), hi = Math.Min(b, best + (b - a) / n)
            Dim g = (Math.Sqrt(5) - 1) / 2
            For i As Integer = 0 To 100
                Dim t1 = hi - g * (hi - lo), t2 = lo + g * (hi - lo)
                If EvaluatePoint(t1).DistanceTo(pt) < EvaluatePoint(t2).DistanceTo(pt) Then hi = t2 Else lo = t1
            Next
            Return (lo + hi) / 2
        End Function

    End Class

    ''' <summary>A straight segment in space; parameter = distance from the start.</summary>
    Friend Class LineSegment3d
        Inherits Curve3d

        Private ReadOnly _start As Point3d
        Private ReadOnly _end As Point3d

        ''' <summary>
        ''' This stub's LineSegment3d and its constructor are Friend, while the host's LineSegment3d
        ''' is a public type with public constructors.
        ''' </summary>
        Friend Sub New(startPoint As Point3d, endPoint As Point3d)
            _start = startPoint
            _end = endPoint
        End Sub

        Friend Overrides ReadOnly Property LowerParam As Double
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' A lower bound of 0 and an upper bound equal to the length make the parameter a distance
        ''' from the start. The host's LineSegment3d runs its parameter from 0 to 1 instead, so
        ''' parameters taken from this stub do not carry over to the host.
        ''' </summary>
        Friend Overrides ReadOnly Property UpperParam As Double
            Get
                Return _start.DistanceTo(_end)
            End Get
        End Property

        Friend Overrides Function EvaluatePoint(param As Double) As Point3d
            Dim l = UpperParam
            If l = 0 Then Return _start
            Return _start + _start.GetVectorTo(_end) * (param / l)
        End Function

        Friend Overrides Function ChordParameters(a As Double, b As Double, approxEps As Double) As List(Of Double)
            Dim res As New List(Of Double) From {a}
            If b > a Then res.Add(b)
            Return res
        End Function

        Friend Overrides Function GetLength(fromParam As Double, toParam As Double) As Double
            Return Math.Abs(toParam - fromParam)
        End Function

        Friend Overrides Function ClosestParameter(pt As Point3d) As Double
            Dim l = UpperParam
            If l = 0 Then Return 0
            Return Math.Max(0, Math.Min(l, _start.GetVectorTo(pt).DotProduct(_start.GetVectorTo(_end)) / l))
        End Function

    End Class

    ''' <summary>A circular arc (or whole circle) in space; parameter = angle counter-clockwise about the normal,
    ''' measured from the reference vector (by default the normal's arbitrary-axis X direction, as a database arc's).</summary>
    Friend Class CircularArc3d
        Inherits Curve3d

        Private ReadOnly _center As Point3d
        Private ReadOnly _radius As Double
        Private ReadOnly _startAngle As Double
        Private ReadOnly _endAngle As Double
        Private ReadOnly _xDir As Vector3d
        Private ReadOnly _yDir As Vector3d

        Friend Sub New(center As Point3d, normal As Vector3d, radius As Double, startAngle As Double, endAngle As Double,
                       Optional referenceVector As Vector3d? = Nothing)
            _center = center
            _radius = radius
            Dim n = normal.GetNormal()
            Dim x As Vector3d
            If referenceVector.HasValue Then
                Dim r = referenceVector.Value
                x = r.Subtract(n.MultiplyBy(r.DotProduct(n))).GetNormal()
            Else
                x = n.GetPerpendicularVector()
            End If
            _xDir = x
            _yDir = n.CrossProduct(x).GetNormal()
            _startAngle = startAngle
            Do While endAngle < startAngle
                endAngle += 2 * Math.PI
            Loop
            _endAngle = endAngle
        End Sub

        Friend Overrides ReadOnly Property LowerParam As Double
            Get
                Return _startAngle
            End Get
        End Property

        Friend Overrides ReadOnly Property UpperParam As Double
            Get
                Return _endAngle
            End Get
        End Property

        Friend Overrides Function EvaluatePoint(param As Double) As Point3d
            Return _center + _xDir * (_radius * Math.Cos(param)) + _yDir * (_radius * Math.Sin(param))
        End Function

        Friend Overrides Function ChordParameters(a As Double, b As Double, approxEps As Double) As List(Of Double)
            Dim res As New List(Of Double) From {a}
            If b <= a Then Return res
            Dim maxStep As Double
            If approxEps <= 0 OrElse _radius <= 0 Then
                maxStep = b - a
            ElseIf approxEps >= _radius Then
                maxStep = Math.PI / 2
            Else
                maxStep = Math.Min(Math.PI / 2, 2 * Math.Acos(1 - approxEps / _radius))
            End If
            Dim n = Math.Max(1, CInt(Math.Ceiling((b - a) / maxStep - 0.000000001)))
            For i As Integer = 1 To n
                res.Add(If(i = n, b, a + (b - a) * i / n))
            Next
            Return res
        End Function

        Friend Overrides Function GetLength(fromParam As Double, toParam As Double) As Double
            Return _radius * Math.Abs(toParam - fromParam)
        End Function

        Friend Overrides Function ClosestParameter(pt As Point3d) As Double
            Dim v = _center.GetVectorTo(pt)
            Dim a = Math.Atan2(v.DotProduct(_yDir), v.DotProduct(_xDir)) - _startAngle
            a = a - 2 * Math.PI * Math.Floor(a / (2 * Math.PI))
            If a <= _endAngle - _startAngle Then Return _startAngle + a
            If EvaluatePoint(_startAngle).DistanceTo(pt) <= EvaluatePoint(_endAngle).DistanceTo(pt) Then Return _startAngle
            Return _endAngle
        End Function

    End Class

    ''' <summary>Pieces joined end to end (a polyline's segments); piece k runs over the parameters k to k+1.</summary>
    Friend Class CompositeCurve3d
        Inherits Curve3d

        Private ReadOnly _pieces As Curve3d()

        Friend Sub New(pieces As IEnumerable(Of Curve3d))
            _pieces = pieces.ToArray()
            If _pieces.Length = 0 Then Throw New ArgumentException("CompositeCurve3d needs at least one piece")
        End Sub

        Friend Overrides ReadOnly Property LowerParam As Double
            Get
                Return 0
            End Get
        End Property

        Friend Overrides ReadOnly Property UpperParam As Double
            Get
                Return _pieces.Length
            End Get
        End Property

        ' The piece of a parameter and the parameter within that piece.
        Private Function Locate(param As Double, ByRef local As Double) As Integer
            Dim k = CInt(Math.Floor(param))
            If k < 0 Then k = 0
            If k > _pieces.Length - 1 Then k = _pieces.Length - 1
            Dim c = _pieces(k)
            local = c.LowerParam + (param - k) * (c.UpperParam - c.LowerParam)
            Return k
        End Function

        Friend Overrides Function EvaluatePoint(param As Double) As Point3d
            Dim local As Double
            Dim k = Locate(param, local)
            Return _pieces(k).EvaluatePoint(local)
        End Function

        Friend Overrides Function ChordParameters(a As Double, b As Double, approxEps As Double) As List(Of Double)
            Dim res As New List(Of Double) From {a}
            If b <= a Then Return res
            For k As Integer = CInt(Math.Max(0, Math.Floor(a))) To _pieces.Length - 1
                Dim lo = Math.Max(a, k), hi = Math.Min(b, k + 1)
                If hi <= lo Then Continue For
                Dim c = _pieces(k)
                Dim w = c.UpperParam - c.LowerParam
                If w <= 0 Then
                    res.Add(hi)
                    Continue For
                End If
                Dim ts = c.ChordParameters(c.LowerParam + (lo - k) * w, c.LowerParam + (hi - k) * w, approxEps)
                For i As Integer = 1 To ts.Count - 1
                    res.Add(If(i = ts.Count - 1, hi, k + (ts(i) - c.LowerParam) / w))
                Next
            Next
            Return res
        End Function

        Friend Overrides Function GetLength(fromParam As Double, toParam As Double) As Double
            Dim a = Math.Min(fromParam, toParam), b = Math.Max(fromParam, toParam)
            Dim len = 0.0
            For k As Integer = 0 To _pieces.Length - 1
                Dim lo = Math.Max(a, k), hi = Math.Min(b, k + 1)
                If hi <= lo Then Continue For
                Dim c = _pieces(k)
                Dim w = c.UpperParam - c.LowerParam
                len += c.GetLength(c.LowerParam + (lo - k) * w, c.LowerParam + (hi - k) * w)
            Next
            Return len
        End Function

        Friend Overrides Function ClosestParameter(pt As Point3d) As Double
            Dim best = 0.0, bestD = Double.MaxValue
            For k As Integer = 0 To _pieces.Length - 1
                Dim c = _pieces(k)
                Dim t = c.ClosestParameter(pt)
                Dim d = c.EvaluatePoint(t).DistanceTo(pt)
                If d < bestD Then
                    bestD = d
                    Dim w = c.UpperParam - c.LowerParam
                    best = k + If(w > 0, (t - c.LowerParam) / w, 0)
                End If
            Next
            Return best
        End Function

    End Class

    ''' <summary>Any curve given by a function of its parameter (splines, ellipses, ...); breakParams are corners
    ''' that sampling always keeps.</summary>
    Friend Class ParametricCurve3d
        Inherits Curve3d

        Private ReadOnly _lower As Double
        Private ReadOnly _upper As Double
        Private ReadOnly _evaluate As Func(Of Double, Point3d)
        Private ReadOnly _breaks As Double()

        Friend Sub New(lowerParam As Double, upperParam As Double, evaluate As Func(Of Double, Point3d), Optional breakParams As IEnumerable(Of Double) = Nothing)
            _lower = Math.Min(lowerParam, upperParam)
            _upper = Math.Max(lowerParam, upperParam)
            _evaluate = evaluate
            _breaks = If(breakParams Is Nothing, New Double() {}, breakParams.Where(Function(t) t > _lower AndAlso t < _upper).OrderBy(Function(t) t).ToArray())
        End Sub

        Friend Overrides ReadOnly Property LowerParam As Double
            Get
                Return _lower
            End Get
        End Property

        Friend Overrides ReadOnly Property UpperParam As Double
            Get
                Return _upper
            End Get
        End Property

        Friend Overrides Function EvaluatePoint(param As Double) As Point3d
            Return _evaluate(param)
        End Function

        Friend Overrides Function ChordParameters(a As Double, b As Double, approxEps As Double) As List(Of Double)
            Dim res As New List(Of Double) From {a}
            If b <= a Then Return res
            Dim cuts As New List(Of Double) From {a}
            cuts.AddRange(_breaks.Where(Function(t) t > a AndAlso t < b))
            cuts.Add(b)
            For i As Integer = 1 To cuts.Count - 1
                Dim part = MyBase.ChordParameters(cuts(i - 1), cuts(i), approxEps)
                res.AddRange(part.Skip(1))
            Next
            Return res
        End Function

    End Class

End Namespace
