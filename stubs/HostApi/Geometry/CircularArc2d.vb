' Part of the host stand-in's geometry, written from the project's calls: a circular arc in the plane.
' Angles (and the parameter) are measured from the reference vector in the arc's own sense: counter-clockwise,
' or clockwise for a clockwise arc. The arc runs from StartAngle to EndAngle (EndAngle > StartAngle).

Namespace Autodesk.AutoCAD.Geometry

    Public Class CircularArc2d
        Inherits Curve2d

        Private ReadOnly _center As Point2d
        Private ReadOnly _radius As Double
        Private ReadOnly _startAngle As Double
        Private ReadOnly _endAngle As Double
        Private ReadOnly _refVec As Vector2d
        Private ReadOnly _clockwise As Boolean

        Friend Sub New(center As Point2d, radius As Double, startAngle As Double, endAngle As Double, refVec As Vector2d, isClockWise As Boolean)
            _center = center
            _radius = radius
            _startAngle = startAngle
            Do While endAngle < startAngle
                endAngle += 2 * Math.PI
            Loop
            _endAngle = endAngle
            _refVec = If(refVec.Length = 0, Vector2d.XAxis, refVec.GetNormal())
            _clockwise = isClockWise
        End Sub

        ''' <summary>The arc of a polyline segment from startPoint to endPoint with the given bulge
        ''' (tan of a quarter of the included angle, positive counter-clockwise). Reference vector: the X axis.</summary>
        Friend Shared Function FromBulge(startPoint As Point2d, endPoint As Point2d, bulge As Double) As CircularArc2d
            Dim chord = startPoint.GetVectorTo(endPoint)
            Dim c = chord.Length
            If bulge = 0 OrElse c = 0 Then Throw New ArgumentException("A bulge of 0 or a zero-length chord gives no arc.")
            Dim theta = 4 * Math.Atan(Math.Abs(bulge))
            Dim radius = c / (2 * Math.Sin(theta / 2))
            Dim u = chord / c
            Dim side = If(bulge > 0, New Vector2d(-u.Y, u.X), New Vector2d(u.Y, -u.X))
            Dim center = New Point2d((startPoint.X + endPoint.X) / 2, (startPoint.Y + endPoint.Y) / 2) + side * (c / 2 / Math.Tan(theta / 2))
            Dim a = Math.Atan2(startPoint.Y - center.Y, startPoint.X - center.X)
            Dim clockwise = bulge < 0
            If clockwise Then a = -a
            a = a - 2 * Math.PI * Math.Floor(a / (2 * Math.PI))
            Return New CircularArc2d(center, radius, a, a + theta, Vector2d.XAxis, clockwise)
        End Function

        Public ReadOnly Property Center As Point2d
            Get
                Return _center
            End Get
        End Property

        Public ReadOnly Property Radius As Double
            Get
                Return _radius
            End Get
        End Property

        Public ReadOnly Property StartAngle As Double
            Get
                Return _startAngle
            End Get
        End Property

        Public ReadOnly Property EndAngle As Double
            Get
                Return _endAngle
            End Get
        End Property

        Public ReadOnly Property IsClockWise As Boolean
            Get
                Return _clockwise
            End Get
        End Property

        Friend ReadOnly Property ReferenceVector As Vector2d
            Get
                Return _refVec
            End Get
        End Property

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

        Public Overrides Function EvaluatePoint(param As Double) As Point2d
            Dim dir = _refVec.RotateBy(If(_clockwise, -param, param))
            Return _center + dir * _radius
        End Function

        Public Overrides Function GetLength(fromParameter As Double, toParameter As Double) As Double
            Return _radius * Math.Abs(toParameter - fromParameter)
        End Function

        ' The angle of a direction measured from the reference vector in the arc's sense, 0 to 2 pi.
        Private Function AngleOf(pt As Point2d) As Double
            Dim v = _center.GetVectorTo(pt)
            Dim a = Math.Atan2(_refVec.X * v.Y - _refVec.Y * v.X, _refVec.DotProduct(v))
            If _clockwise Then a = -a
            Return a - 2 * Math.PI * Math.Floor(a / (2 * Math.PI))
        End Function

        Friend Overrides Function ClosestParameter(pt As Point2d) As Double
            If pt.IsEqualTo(_center) Then Return _startAngle
            Dim span = _endAngle - _startAngle
            Dim a = AngleOf(pt) - _startAngle
            a = a - 2 * Math.PI * Math.Floor(a / (2 * Math.PI))
            If a <= span Then Return _startAngle + a
            ' Off the arc's angles: the nearer end.
            If EvaluatePoint(_startAngle).GetDistanceTo(pt) <= EvaluatePoint(_endAngle).GetDistanceTo(pt) Then Return _startAngle
            Return _endAngle
        End Function

        Friend Overrides Function ChordParametersCore(a As Double, b As Double, approxEps As Double) As List(Of Double)
            Dim res As New List(Of Double) From {a}
            If b <= a Then Return res
            ' Chord height r(1 - cos(step/2)) within approxEps.
            Dim maxStep As Double
            If approxEps <= 0 OrElse _radius <= 0 Then
                maxStep = (b - a)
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

        Friend Overrides Function Primitives(extend As Boolean) As List(Of Primitive2d)
            ' As a counter-clockwise arc from the world X axis.
            Dim s = EvaluatePoint(If(_clockwise, _endAngle, _startAngle))
            Dim ccwStart = Math.Atan2(s.Y - _center.Y, s.X - _center.X)
            Return New List(Of Primitive2d) From {Primitive2d.Arc(_center, _radius, ccwStart, _endAngle - _startAngle, extend)}
        End Function

    End Class

End Namespace
