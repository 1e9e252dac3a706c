' Part of the host stand-in, written from the project's calls: hatches and their boundary loops. A loop is
' either a polyline (vertices with bulges) or a chain of edges (straight segments and circular arcs).
' In the drawing file a hatch keeps its loops in one value, loops joined by "|":
'   Loops="External+Polyline:0,0;10,0;10,10,0.5;0,10|Outermost:L 2,2,4,2;A 3,2,1,0,3.14159265358979"
' Each loop is its types (names of HatchLoopTypes joined by "+"; Polyline marks a polyline loop), ":" and
' its body: a polyline loop's vertices x,y[,bulge] joined by ";", or an edge loop's edges joined by ";",
' each "L x1,y1,x2,y2" or "A cx,cy,r,a1,a2" (counter-clockwise from angle a1 to a2, radians) or
' "A cx,cy,r,a1,a2,cw" (clockwise from a1 to a2).
' PatternName (default SOLID), PatternAngle (radians) and PatternSpace (default 1) describe the fill.
' Exploding a hatch gives what it draws: for SOLID its loops as lines and arcs, for any other pattern the
' stand-in's plain pattern of parallel lines at PatternAngle, PatternSpace apart (lines through the origin),
' clipped to the loops by the even-odd rule (with style Outer or Ignore only to the External and Outermost
' loops). For the clipping the loops' arcs are followed as chords within a millionth of the hatch's size.

Imports System.Globalization
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum HatchStyle
        Normal = 0
        Outer = 1
        Ignore = 2
    End Enum

    ''' <summary>
    ''' The stub defines only Default, External, Polyline and Outermost. AutoCAD's HatchLoopTypes
    ''' has further flags, such as Derived and Textbox. Loop text that names one of those fails in
    ''' Enum.Parse here.
    ''' </summary>
    <Flags>
    Public Enum HatchLoopTypes
        [Default] = 0
        External = 1
        Polyline = 2
        Outermost = 16
    End Enum

    Public Structure BulgeVertex
        Private ReadOnly _vertex As Point2d
        Private ReadOnly _bulge As Double

        ''' <summary>
        ''' This constructor is Friend in the stub, so project code cannot build a BulgeVertex.
        ''' AutoCAD's BulgeVertex has a public constructor that takes the vertex and the bulge.
        ''' </summary>
        Friend Sub New(vertex As Point2d, bulge As Double)
            _vertex = vertex
            _bulge = bulge
        End Sub

        Public ReadOnly Property Vertex As Point2d
            Get
                Return _vertex
            End Get
        End Property

        Public ReadOnly Property Bulge As Double
            Get
                Return _bulge
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' The stub's collection is read-only and is filled only from a parsed loop. AutoCAD's
    ''' BulgeVertexCollection can be created and added to by code, for example to pass to
    ''' Hatch.AppendLoop.
    ''' </summary>
    Public NotInheritable Class BulgeVertexCollection
        Implements IEnumerable

        Private ReadOnly _items As List(Of BulgeVertex)

        Friend Sub New(items As List(Of BulgeVertex))
            _items = items
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As BulgeVertex
            Get
                Return _items(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    ''' <summary>One boundary loop of a hatch, as the hatch hands it out.</summary>
    Public NotInheritable Class HatchLoop

        Private ReadOnly _type As HatchLoopTypes
        Private ReadOnly _segs As List(Of CurveSeg)

        Friend Sub New(type As HatchLoopTypes, segs As List(Of CurveSeg))
            _type = type
            _segs = segs
        End Sub

        Friend ReadOnly Property Pieces As List(Of CurveSeg)
            Get
                Return _segs
            End Get
        End Property

        Public ReadOnly Property LoopType As HatchLoopTypes
            Get
                Return _type
            End Get
        End Property

        Public ReadOnly Property IsPolyline As Boolean
            Get
                Return (_type And HatchLoopTypes.Polyline) = HatchLoopTypes.Polyline
            End Get
        End Property

        ''' <summary>A polyline loop's vertices with the bulges of the segments that start there.</summary>
        Public ReadOnly Property Polyline As BulgeVertexCollection
            Get
                If Not IsPolyline Then Throw New Runtime.Exception(ErrorStatus.NotApplicable, "not a polyline loop")
                Return New BulgeVertexCollection(_segs.Select(Function(s) New BulgeVertex(New Point2d(s.P1.X, s.P1.Y), s.Bulge)).ToList())
            End Get
        End Property

        ''' <summary>An edge loop's edges (LineSegment2d and CircularArc2d).</summary>
        Public ReadOnly Property Curves As Curve2dCollection
            Get
                If IsPolyline Then Throw New Runtime.Exception(ErrorStatus.NotApplicable, "a polyline loop has no edges")
                Dim c As New Curve2dCollection()
                For Each s In _segs
                    If Not s.IsArc Then
                        c.Add(New LineSegment2d(New Point2d(s.P1.X, s.P1.Y), New Point2d(s.P2.X, s.P2.Y)))
                    ElseIf s.Sweep > 0 Then
                        c.Add(New CircularArc2d(New Point2d(s.Center.X, s.Center.Y), s.Radius, s.StartAngle, s.StartAngle + s.Sweep, Vector2d.XAxis, False))
                    Else
                        c.Add(New CircularArc2d(New Point2d(s.Center.X, s.Center.Y), s.Radius, -s.StartAngle, -(s.StartAngle + s.Sweep), Vector2d.XAxis, True))
                    End If
                Next
                Return c
            End Get
        End Property
    End Class

    Public Class Hatch
        Inherits Entity

        Private _loops As String = ""
        Private _style As HatchStyle = HatchStyle.Normal
        Private _patternName As String = "SOLID"
        Private _patternAngle As Double
        Private _patternSpace As Double = 1
        Private _elevation As Double

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "HATCH"
            End Get
        End Property

        ''' <summary>
        ''' This constructor is Friend in the stub. In AutoCAD, project code creates a Hatch with a
        ''' public parameterless constructor.
        ''' </summary>
        Friend Sub New()
        End Sub

        Public Property HatchStyle As HatchStyle
            Get
                Return _style
            End Get
            Set(value As HatchStyle)
                AssertWrite()
                _style = value
            End Set
        End Property

        ''' <summary>
        ''' Loops reach the stub only through this saved text. AutoCAD's Hatch has AppendLoop and
        ''' InsertLoopAt, which the stub lacks, so code cannot add loops to a hatch here.
        ''' </summary>
        <Saved("Loops")>
        Friend Property LoopText As String
            Get
                Return _loops
            End Get
            Set(value As String)
                AssertWrite()
                ParseLoops(If(value, ""), _elevation)
                _loops = If(value, "")
            End Set
        End Property

        ''' <summary>
        ''' This property is Friend in the stub. AutoCAD's Hatch exposes PatternName publicly and
        ''' sets it through SetHatchPattern, and PatternAngle, PatternSpace and Elevation are public
        ''' properties there as well.
        ''' </summary>
        <Saved>
        Friend Property PatternName As String
            Get
                Return _patternName
            End Get
            Set(value As String)
                AssertWrite()
                _patternName = If(value, "SOLID")
            End Set
        End Property

        <Saved>
        Friend Property PatternAngle As Double
            Get
                Return _patternAngle
            End Get
            Set(value As Double)
                AssertWrite()
                _patternAngle = value
            End Set
        End Property

        <Saved>
        Friend Property PatternSpace As Double
            Get
                Return _patternSpace
            End Get
            Set(value As Double)
                AssertWrite()
                If value <= 0 Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "PatternSpace must be positive")
                _patternSpace = value
            End Set
        End Property

        <Saved>
        Friend Property Elevation As Double
            Get
                Return _elevation
            End Get
            Set(value As Double)
                AssertWrite()
                _elevation = value
            End Set
        End Property

        Private Function Loops() As List(Of HatchLoop)
            Return ParseLoops(_loops, _elevation)
        End Function

        Public ReadOnly Property NumberOfLoops As Integer
            Get
                Return Loops().Count
            End Get
        End Property

        Public Function GetLoopAt(loopIndex As Integer) As HatchLoop
            Dim l = Loops()
            If loopIndex < 0 OrElse loopIndex >= l.Count Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "no loop " & loopIndex)
            Return l(loopIndex)
        End Function

        ' ---- the loop text ----

        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Private Shared Function ParseLoops(text As String, z As Double) As List(Of HatchLoop)
            Dim res As New List(Of HatchLoop)
            For Each part In text.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim colon = part.IndexOf(":"c)
                If colon < 0 Then Throw New FormatException("a hatch loop needs its types and ':': " & part)
                Dim typeText = part.Substring(0, colon).Trim()
                Dim type = If(typeText.Length = 0, HatchLoopTypes.Default, CType([Enum].Parse(GetType(HatchLoopTypes), typeText.Replace("+", ","), True), HatchLoopTypes))
                Dim body = part.Substring(colon + 1)
                Dim segs As New List(Of CurveSeg)
                If (type And HatchLoopTypes.Polyline) = HatchLoopTypes.Polyline Then
                    Dim v = PointList.Parse(body)
                    For i = 0 To v.Count - 1
                        Dim a = v(i), b = v((i + 1) Mod v.Count)
                        segs.Add(CurveSeg.FromBulge(New Point3d(a(0), a(1), z), New Point3d(b(0), b(1), z), If(a.Length > 2, a(2), 0)))
                    Next
                Else
                    For Each edge In body.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                        Dim e = edge.Trim()
                        Dim kind = e.Substring(0, 1).ToUpperInvariant()
                        Dim fields = e.Substring(1).Split(","c).Select(Function(x) x.Trim()).ToArray()
                        If kind = "L" Then
                            Dim n = fields.Select(Function(x) Double.Parse(x, Inv)).ToArray()
                            segs.Add(CurveSeg.Line(New Point3d(n(0), n(1), z), New Point3d(n(2), n(3), z)))
                        ElseIf kind = "A" Then
                            Dim cw = fields.Length > 5 AndAlso fields(5).Equals("cw", StringComparison.OrdinalIgnoreCase)
                            Dim n = fields.Take(5).Select(Function(x) Double.Parse(x, Inv)).ToArray()
                            Dim sweep = If(cw, -CurveSeg.NormAngle(n(3) - n(4)), CurveSeg.NormAngle(n(4) - n(3)))
                            If sweep = 0 Then sweep = If(cw, -2, 2) * Math.PI
                            segs.Add(CurveSeg.Arc(New Point3d(n(0), n(1), z), n(2), n(3), sweep))
                        Else
                            Throw New FormatException("a hatch edge is L or A: " & e)
                        End If
                    Next
                End If
                res.Add(New HatchLoop(type, segs))
            Next
            Return res
        End Function

        Private Shared Function FormatLoops(loops As List(Of HatchLoop)) As String
            Dim parts As New List(Of String)
            For Each l In loops
                Dim types = If(l.LoopType = HatchLoopTypes.Default, "Default", l.LoopType.ToString().Replace(", ", "+"))
                Dim body As String
                If l.IsPolyline Then
                    body = String.Join(";", l.Pieces.Select(Function(s) s.P1.X.ToString("R", Inv) & "," & s.P1.Y.ToString("R", Inv) & If(s.IsArc, "," & s.Bulge.ToString("R", Inv), "")))
                Else
                    body = String.Join(";", l.Pieces.Select(Function(s)
                                                                 If Not s.IsArc Then Return "L " & String.Join(",", {s.P1.X, s.P1.Y, s.P2.X, s.P2.Y}.Select(Function(x) x.ToString("R", Inv)))
                                                                 Dim a1 = s.StartAngle, a2 = s.StartAngle + s.Sweep
                                                                 Return "A " & String.Join(",", {s.Center.X, s.Center.Y, s.Radius, a1, a2}.Select(Function(x) x.ToString("R", Inv))) & If(s.Sweep < 0, ",cw", "")
                                                             End Function))
                End If
                parts.Add(types & ":" & body)
            Next
            Return String.Join("|", parts)
        End Function

        ' ---- geometry ----

        Friend Overrides Function TryGetExtents(ByRef ext As Extents3d) As Boolean
            Dim pts As New List(Of Point3d)
            For Each l In Loops()
                For Each s In l.Pieces
                    pts.AddRange(s.BoundPoints())
                Next
            Next
            If pts.Count = 0 Then Return False
            ext = ExtentsOf(pts)
            Return True
        End Function

        Friend Overrides Sub TransformGeometry(m As Matrix3d)
            Dim moved = Loops().Select(Function(l) New HatchLoop(l.LoopType, l.Pieces.Select(Function(s) s.Transformed(m)).ToList())).ToList()
            _elevation = New Point3d(0, 0, _elevation).TransformBy(m).Z
            _patternAngle = TransformAngle(m, _patternAngle)
            _loops = FormatLoops(moved)
        End Sub

        Friend Overrides Function IntersectPieces() As List(Of CurveSeg)
            Return Loops().SelectMany(Function(l) l.Pieces).ToList()
        End Function

        Friend Overrides Sub ExplodeInto(result As List(Of Entity))
            Dim loops = Me.Loops()
            If _patternName.Equals("SOLID", StringComparison.OrdinalIgnoreCase) Then
                For Each l In loops
                    For Each s In l.Pieces
                        If s.Length <= 0.000000000001 Then Continue For
                        Dim c = Curve.SimpleCurve(s)
                        c.CopyEntityPropsFrom(Me)
                        result.Add(c)
                    Next
                Next
                Return
            End If
            Dim used = loops
            If _style <> HatchStyle.Normal Then
                Dim outer = loops.Where(Function(l) (l.LoopType And (HatchLoopTypes.External Or HatchLoopTypes.Outermost)) <> 0).ToList()
                If outer.Count > 0 Then used = outer
            End If
            For Each ln In PatternLines(used)
                ln.CopyEntityPropsFrom(Me)
                result.Add(ln)
            Next
        End Sub

        ''' <summary>The pattern's lines clipped to the loops (even-odd), loops followed as fine chords.</summary>
        Private Function PatternLines(loops As List(Of HatchLoop)) As List(Of Line)
            Dim res As New List(Of Line)
            Dim all = loops.SelectMany(Function(l) l.Pieces).ToList()
            If all.Count = 0 Then Return res
            Dim pts = all.SelectMany(Function(s) s.BoundPoints()).ToList()
            Dim size = Math.Max(pts.Max(Function(p) p.X) - pts.Min(Function(p) p.X), pts.Max(Function(p) p.Y) - pts.Min(Function(p) p.Y))
            If size <= 0 Then Return res
            ' The loops as closed polygons.
            Dim polys As New List(Of List(Of Point3d))
            For Each l In loops
                Dim poly As New List(Of Point3d)
                For Each s In l.Pieces
                    Dim n = 1
                    If s.IsArc AndAlso s.Radius > 0 Then
                        Dim maxStep = 2 * Math.Acos(Math.Max(-1, 1 - size * 0.000001 / s.Radius))
                        n = Math.Max(1, CInt(Math.Ceiling(Math.Abs(s.Sweep) / Math.Max(maxStep, 0.000001))))
                    End If
                    For k = 0 To n - 1
                        poly.Add(s.PointAt(k / n))
                    Next
                Next
                If poly.Count >= 2 Then polys.Add(poly)
            Next
            Dim ux = Math.Cos(_patternAngle), uy = Math.Sin(_patternAngle)
            Dim nx = -uy, ny = ux
            Dim sMin = pts.Min(Function(p) p.X * nx + p.Y * ny), sMax = pts.Max(Function(p) p.X * nx + p.Y * ny)
            Dim kFrom = CLng(Math.Ceiling(sMin / _patternSpace)), kTo = CLng(Math.Floor(sMax / _patternSpace))
            For k = kFrom To kTo
                Dim s = k * _patternSpace
                Dim ts As New List(Of Double)
                For Each poly In polys
                    For i = 0 To poly.Count - 1
                        Dim a = poly(i), b = poly((i + 1) Mod poly.Count)
                        Dim sa = a.X * nx + a.Y * ny, sb = b.X * nx + b.Y * ny
                        ' Half-open crossing rule: a vertex on the line is counted once.
                        If (sa > s) <> (sb > s) Then
                            Dim f = (s - sa) / (sb - sa)
                            Dim px = a.X + (b.X - a.X) * f, py = a.Y + (b.Y - a.Y) * f
                            ts.Add(px * ux + py * uy)
                        End If
                    Next
                Next
                ts.Sort()
                For i = 0 To ts.Count - 2 Step 2
                    If ts(i + 1) - ts(i) <= 0.000000001 * size Then Continue For
                    res.Add(New Line(New Point3d(ux * ts(i) + nx * s, uy * ts(i) + ny * s, _elevation),
                                     New Point3d(ux * ts(i + 1) + nx * s, uy * ts(i + 1) + ny * s, _elevation)))
                Next
            Next
            Return res
        End Function
    End Class

End Namespace
