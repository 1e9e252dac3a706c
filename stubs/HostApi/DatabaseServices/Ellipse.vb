' Part of the host stand-in, written from the project's calls: the ellipse (or elliptical arc) entity.
' Its own values (centre, major axis, radius ratio, start and end angle measured from the major axis)
' and its extents are exact. Lengths and points along it (the Curve members built on pieces) follow the
' stand-in's plain form of an ellipse: 256 chords of equal parameter steps, since the pieces of the
' stand-in's curves are straight segments and circular arcs only.

Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Class Ellipse
        Inherits Curve

        Private Const Chords As Integer = 256

        Private _center As Point3d
        Private _normal As New Vector3d(0, 0, 1)
        Private _majorAxis As New Vector3d(1, 0, 0)
        Private _radiusRatio As Double = 1
        Private _startAngle As Double
        Private _endAngle As Double = 2 * Math.PI

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ELLIPSE"
            End Get
        End Property

        Friend Sub New()
        End Sub

        ''' <param name="majorAxis">From the centre to the end of the major axis (its length is the major radius).</param>
        ''' <param name="radiusRatio">Minor radius over major radius (0 to 1).</param>
        Public Sub New(center As Point3d, unitNormal As Vector3d, majorAxis As Vector3d, radiusRatio As Double, startAngle As Double, endAngle As Double)
            If radiusRatio <= 0 OrElse radiusRatio > 1 OrElse majorAxis.Length = 0 Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "ellipse axes")
            _center = center
            _normal = unitNormal.GetNormal()
            _majorAxis = majorAxis
            _radiusRatio = radiusRatio
            _startAngle = startAngle
            _endAngle = endAngle
        End Sub

        <Saved("Center")>
        Friend Property CenterValue As Point3d
            Get
                Return _center
            End Get
            Set(value As Point3d)
                AssertWrite()
                _center = value
            End Set
        End Property

        <Saved("Normal")>
        Friend Property NormalValue As Vector3d
            Get
                Return _normal
            End Get
            Set(value As Vector3d)
                AssertWrite()
                _normal = value
            End Set
        End Property

        <Saved("MajorAxis")>
        Friend Property MajorAxisValue As Vector3d
            Get
                Return _majorAxis
            End Get
            Set(value As Vector3d)
                AssertWrite()
                _majorAxis = value
            End Set
        End Property

        <Saved("RadiusRatio")>
        Friend Property RadiusRatioValue As Double
            Get
                Return _radiusRatio
            End Get
            Set(value As Double)
                AssertWrite()
                _radiusRatio = value
            End Set
        End Property

        ''' <summary>The start angle, counter-clockwise from the major axis.</summary>
        Public Property StartAngle As Double
            Get
                Return _startAngle
            End Get
            Set(value As Double)
                AssertWrite()
                _startAngle = value
            End Set
        End Property

        Public Property EndAngle As Double
            Get
                Return _endAngle
            End Get
            Set(value As Double)
                AssertWrite()
                _endAngle = value
            End Set
        End Property

        ' ---- the ellipse's parameter form: centre + cos t · major axis + sin t · minor axis ----

        Private ReadOnly Property MinorAxis As Vector3d
            Get
                Return _normal.CrossProduct(_majorAxis).GetNormal() * (_majorAxis.Length * _radiusRatio)
            End Get
        End Property

        ''' <summary>The parameter of the point seen at angle a from the major axis.</summary>
        Private Function ParamOfAngle(a As Double) As Double
            Dim t = Math.Atan2(Math.Sin(a), _radiusRatio * Math.Cos(a))
            ' Keep whole turns of the angle.
            Return t + 2 * Math.PI * Math.Round((a - t) / (2 * Math.PI))
        End Function

        Private Function ParamSpan(ByRef t0 As Double) As Double
            t0 = ParamOfAngle(_startAngle)
            Dim t1 = ParamOfAngle(_endAngle)
            Dim span = t1 - t0
            span -= 2 * Math.PI * Math.Floor(span / (2 * Math.PI))
            If span < 0.000000000001 Then span = 2 * Math.PI
            Return span
        End Function

        Private Function PointAtParam(t As Double) As Point3d
            Return _center + _majorAxis * Math.Cos(t) + MinorAxis * Math.Sin(t)
        End Function

        <NotSaved>
        Public Overrides Property StartPoint As Point3d
            Get
                Return PointAtParam(ParamOfAngle(_startAngle))
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property

        <NotSaved>
        Public Overrides Property EndPoint As Point3d
            Get
                Dim t0 As Double
                Return PointAtParam(t0 + ParamSpan(t0))
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property

        Friend Overrides Function Pieces() As List(Of CurveSeg)
            Dim t0 As Double
            Dim span = ParamSpan(t0)
            Dim segs As New List(Of CurveSeg)
            Dim prev = PointAtParam(t0)
            For i = 1 To Chords
                Dim p = If(i = Chords AndAlso IsClosedCurve(), PointAtParam(t0), PointAtParam(t0 + span * i / Chords))
                segs.Add(CurveSeg.Line(prev, p))
                prev = p
            Next
            Return segs
        End Function

        Friend Overrides Function ParamOf(i As Integer, f As Double) As Double
            Dim t0 As Double
            Dim span = ParamSpan(t0)
            Return t0 + span * (i + f) / Chords
        End Function

        Friend Overrides Function PieceOf(param As Double, ByRef f As Double) As Integer
            Dim t0 As Double
            Dim span = ParamSpan(t0)
            Dim x = (param - t0) / span * Chords
            Dim i = CInt(Math.Floor(x))
            If i < 0 Then i = 0
            If i > Chords - 1 Then i = Chords - 1
            f = x - i
            Return i
        End Function

        Friend Overrides Function IsClosedCurve() As Boolean
            Dim t0 As Double
            Return Math.Abs(ParamSpan(t0) - 2 * Math.PI) < 0.000000000001
        End Function

        Friend Overrides Function TryGetExtents(ByRef ext As Extents3d) As Boolean
            Dim t0 As Double
            Dim span = ParamSpan(t0)
            Dim u = _majorAxis, v = MinorAxis
            Dim lo(2), hi(2) As Double
            PlanarLoops.TrigRange(_center.X, u.X, v.X, t0, span, lo(0), hi(0))
            PlanarLoops.TrigRange(_center.Y, u.Y, v.Y, t0, span, lo(1), hi(1))
            PlanarLoops.TrigRange(_center.Z, u.Z, v.Z, t0, span, lo(2), hi(2))
            ext = New Extents3d(New Point3d(lo(0), lo(1), lo(2)), New Point3d(hi(0), hi(1), hi(2)))
            Return True
        End Function

        ''' <summary>Moves, turns and scales the ellipse (the angles stay, measured from the moved major axis).</summary>
        Friend Overrides Sub TransformGeometry(m As Matrix3d)
            Dim u = m.Apply(_majorAxis), v = m.Apply(MinorAxis)
            _center = m.Apply(_center)
            _majorAxis = u
            _normal = u.CrossProduct(v).GetNormal()
            _radiusRatio = v.Length / u.Length
        End Sub
    End Class

End Namespace
