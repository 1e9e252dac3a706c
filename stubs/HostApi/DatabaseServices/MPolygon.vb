' Part of the host stand-in, written from the project's calls: the multi-loop polygon (MPolygon) as a plain
' record of its loops: each loop is taken from a closed boundary (a light-weight or 2D polyline, or a circle)
' as its lines and arcs. The first loop is the outline, the loops after it its islands.
' Area: the outline's signed area (counter-clockwise positive) less the islands' areas, with the outline's
' sign. IsPointInsideMPolygon gives the indices of the loops the point lies in, innermost (smallest) loop
' first (a point within the tolerance of a loop counts as in it): a point in an island gives the island first. The host fills the polygon with a hatch pattern; EvaluateHatch has
' nothing to draw here.
' In the drawing file the loops are one value, loops joined by "|", edges by ";", each "L x1,y1,x2,y2" or
' "A cx,cy,r,a1,sweep" (radians, sweep negative for clockwise).

Imports System.Globalization
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Class MPolygon
        Inherits Entity

        Private _loops As New List(Of List(Of CurveSeg))

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "MPOLYGON"
            End Get
        End Property

        Public Sub New()
        End Sub

        Public ReadOnly Property NumMPolygonLoops As Integer
            Get
                Return _loops.Count
            End Get
        End Property

        Public Sub AppendLoopFromBoundary(boundary As Polyline, excludeCrossing As Boolean, tolerance As Double)
            AppendLoop(boundary)
        End Sub

        Public Sub AppendLoopFromBoundary(boundary As Polyline2d, excludeCrossing As Boolean, tolerance As Double)
            AppendLoop(boundary)
        End Sub

        Public Sub AppendLoopFromBoundary(boundary As Circle, excludeCrossing As Boolean, tolerance As Double)
            AppendLoop(boundary)
        End Sub

        Private Sub AppendLoop(boundary As Curve)
            If boundary Is Nothing Then Throw New ArgumentNullException(NameOf(boundary))
            If Not boundary.IsClosedCurve() Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "the boundary of a loop must be closed")
            Dim segs = boundary.Pieces().Where(Function(s) s.Length > 0.000000000001).ToList()
            If segs.Count = 0 Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "the boundary has no length")
            AssertWrite()
            _loops.Add(segs)
        End Sub

        ''' <summary>The hatch of the polygon is the host's drawing; nothing to compute here.</summary>
        Public Sub EvaluateHatch(underEstimateNumLines As Boolean)
        End Sub

        Private Shared Function SignedArea(segs As List(Of CurveSeg)) As Double
            Dim a = 0.0
            For Each s In segs
                a += (s.P1.X * s.P2.Y - s.P2.X * s.P1.Y) / 2 + s.SegmentArea
            Next
            Return a
        End Function

        Public ReadOnly Property Area As Double
            Get
                If _loops.Count = 0 Then Return 0
                Dim outline = SignedArea(_loops(0))
                Dim islands = _loops.Skip(1).Sum(Function(l) Math.Abs(SignedArea(l)))
                Return Math.Sign(outline) * (Math.Abs(outline) - islands)
            End Get
        End Property

        Public Function IsPointInsideMPolygon(worldPoint As Point3d, tolerance As Double) As IntegerCollection
            Dim result As New IntegerCollection()
            Dim hits = Enumerable.Range(0, _loops.Count).Where(Function(i) InLoop(_loops(i), worldPoint, tolerance))
            For Each i In hits.OrderBy(Function(k) Math.Abs(SignedArea(_loops(k)))).ThenBy(Function(k) k)
                result.Add(i)
            Next
            Return result
        End Function

        ''' <summary>Within tolerance of the loop, or inside it by the even-odd rule (arcs followed as fine chords).</summary>
        Private Shared Function InLoop(segs As List(Of CurveSeg), p As Point3d, tolerance As Double) As Boolean
            If segs.Any(Function(s) CurveSeg.Dist2d(s.PointAt(s.ClosestFraction(p)), p) <= Math.Abs(tolerance)) Then Return True
            Dim poly As New List(Of Point3d)
            For Each s In segs
                Dim n = If(s.IsArc, Math.Max(8, CInt(Math.Ceiling(Math.Abs(s.Sweep) / (Math.PI / 720)))), 1)
                For k = 0 To n - 1
                    poly.Add(s.PointAt(k / n))
                Next
            Next
            Dim inside = False
            For i = 0 To poly.Count - 1
                Dim a = poly(i), b = poly((i + 1) Mod poly.Count)
                If (a.Y > p.Y) <> (b.Y > p.Y) Then
                    Dim x = a.X + (p.Y - a.Y) / (b.Y - a.Y) * (b.X - a.X)
                    If p.X < x Then inside = Not inside
                End If
            Next
            Return inside
        End Function

        ' ---- geometry ----

        Friend Overrides Function TryGetExtents(ByRef ext As Extents3d) As Boolean
            Dim pts = _loops.SelectMany(Function(l) l.SelectMany(Function(s) s.BoundPoints())).ToList()
            If pts.Count = 0 Then Return False
            ext = ExtentsOf(pts)
            Return True
        End Function

        Friend Overrides Sub TransformGeometry(m As Matrix3d)
            _loops = _loops.Select(Function(l) l.Select(Function(s) s.Transformed(m)).ToList()).ToList()
        End Sub

        Friend Overrides Function IntersectPieces() As List(Of CurveSeg)
            Return _loops.SelectMany(Function(l) l).ToList()
        End Function

        ' ---- the loop text ----

        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        <Saved("Loops")>
        Friend Property LoopText As String
            Get
                Return String.Join("|", _loops.Select(Function(l) String.Join(";", l.Select(
                    Function(s)
                        If Not s.IsArc Then Return "L " & String.Join(",", {s.P1.X, s.P1.Y, s.P2.X, s.P2.Y}.Select(Function(x) x.ToString("R", Inv)))
                        Return "A " & String.Join(",", {s.Center.X, s.Center.Y, s.Radius, s.StartAngle, s.Sweep}.Select(Function(x) x.ToString("R", Inv)))
                    End Function))))
            End Get
            Set(value As String)
                AssertWrite()
                Dim loops As New List(Of List(Of CurveSeg))
                For Each part In If(value, "").Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim segs As New List(Of CurveSeg)
                    For Each edge In part.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                        Dim e = edge.Trim()
                        Dim n = e.Substring(1).Split(","c).Select(Function(x) Double.Parse(x.Trim(), Inv)).ToArray()
                        Select Case e.Substring(0, 1).ToUpperInvariant()
                            Case "L" : segs.Add(CurveSeg.Line(New Point3d(n(0), n(1), 0), New Point3d(n(2), n(3), 0)))
                            Case "A" : segs.Add(CurveSeg.Arc(New Point3d(n(0), n(1), 0), n(2), n(3), n(4)))
                            Case Else : Throw New FormatException("an MPolygon edge is L or A: " & e)
                        End Select
                    Next
                    loops.Add(segs)
                Next
                _loops = loops
            End Set
        End Property
    End Class

End Namespace
