' Part of the host stand-in, written from the project's calls: the other curves of the drawing model: the
' old-style 2D polyline (vertices with bulges at an elevation), the 3D polyline (straight segments in space)
' and the spline. The stand-in's spline is plain: it runs straight from control point to control point
' (its degree, knots and weights are kept, not evaluated); its parameter is the index of the control point.
' In the drawing file a 2D polyline's vertices read as a light-weight polyline's (x,y[,bulge] joined by ";"),
' a 3D polyline's and a spline's as x,y,z joined by ";".

Imports System.Globalization
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum Poly2dType
        SimplePoly = 0
    End Enum

    Partial Public Class Polyline2d
        Inherits Curve

        Friend Structure Vertex
            Public X, Y, Bulge As Double
        End Structure

        Friend Vertices As New List(Of Vertex)
        Private _closed As Boolean
        Private _elevation As Double

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "POLYLINE"
            End Get
        End Property

        ''' <summary>A 2D polyline through the points (their Z is replaced by the elevation) with one bulge per vertex.
        ''' The widths are not kept by the stand-in.</summary>
        Public Sub New(type As Poly2dType, vertices As Point3dCollection, elevation As Double, closed As Boolean,
                       startWidth As Double, endWidth As Double, bulges As DoubleCollection)
            If vertices Is Nothing Then Throw New ArgumentNullException(NameOf(vertices))
            For i = 0 To vertices.Count - 1
                Dim b = If(bulges IsNot Nothing AndAlso i < bulges.Count, bulges(i), 0.0)
                Me.Vertices.Add(New Vertex With {.X = vertices(i).X, .Y = vertices(i).Y, .Bulge = b})
            Next
            _elevation = elevation
            _closed = closed
        End Sub

        Friend Sub SetShape(elevation As Double, closed As Boolean)
            _elevation = elevation
            _closed = closed
        End Sub

        Public Shadows Property Closed As Boolean
            Get
                Return _closed
            End Get
            Set(value As Boolean)
                AssertWrite()
                _closed = value
            End Set
        End Property

        Public Property Elevation As Double
            Get
                Return _elevation
            End Get
            Set(value As Double)
                AssertWrite()
                _elevation = value
            End Set
        End Property

        <Saved("Vertices")>
        Friend Property VertexText As String
            Get
                Dim inv = CultureInfo.InvariantCulture
                Return String.Join(";", Vertices.Select(Function(v) v.X.ToString("R", inv) & "," & v.Y.ToString("R", inv) & If(v.Bulge <> 0, "," & v.Bulge.ToString("R", inv), "")))
            End Get
            Set(value As String)
                AssertWrite()
                Vertices.Clear()
                For Each n In PointList.Parse(value)
                    Vertices.Add(New Vertex With {.X = n(0), .Y = n(1), .Bulge = If(n.Length > 2, n(2), 0)})
                Next
            End Set
        End Property

        Private Function VertexPoint(i As Integer) As Point3d
            Return New Point3d(Vertices(i).X, Vertices(i).Y, _elevation)
        End Function

        <NotSaved>
        Public Overrides Property StartPoint As Point3d
            Get
                If Vertices.Count = 0 Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "polyline without vertices")
                Return VertexPoint(0)
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property

        <NotSaved>
        Public Overrides Property EndPoint As Point3d
            Get
                If Vertices.Count = 0 Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "polyline without vertices")
                Return If(_closed, VertexPoint(0), VertexPoint(Vertices.Count - 1))
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property

        Friend Overrides Function Pieces() As List(Of CurveSeg)
            Return RunPieces(Vertices.Count, _closed, AddressOf VertexPoint, Function(i) Vertices(i).Bulge)
        End Function

        Friend Overrides Function IsClosedCurve() As Boolean
            Return _closed
        End Function

        Friend Overrides Function MakeCurve(segs As List(Of CurveSeg), closed As Boolean) As Curve
            Dim p As New Polyline2d()
            For Each s In segs
                p.Vertices.Add(New Vertex With {.X = s.P1.X, .Y = s.P1.Y, .Bulge = s.Bulge})
            Next
            If Not closed AndAlso segs.Count > 0 Then
                Dim e = segs(segs.Count - 1).P2
                p.Vertices.Add(New Vertex With {.X = e.X, .Y = e.Y})
            End If
            p._elevation = If(segs.Count > 0, segs(0).P1.Z, _elevation)
            p._closed = closed
            Return p
        End Function

        Friend Overrides Sub ExplodeInto(result As List(Of Entity))
            ExplodePiecesInto(result)
        End Sub

        Friend Overrides Function StretchPoints() As List(Of Point3d)
            Return Enumerable.Range(0, Vertices.Count).Select(Function(i) VertexPoint(i)).ToList()
        End Function

        Friend Overrides Function TryGetExtents(ByRef ext As Extents3d) As Boolean
            Return PieceExtents(Pieces(), If(Vertices.Count > 0, VertexPoint(0), Point3d.Origin), Vertices.Count > 0, ext)
        End Function

        Friend Overrides Sub TransformGeometry(m As Matrix3d)
            Dim mirror = Determinant(m) < 0
            Dim z = _elevation
            For i = 0 To Vertices.Count - 1
                Dim v = Vertices(i)
                Dim p = New Point3d(v.X, v.Y, _elevation).TransformBy(m)
                v.X = p.X : v.Y = p.Y
                z = p.Z
                If mirror Then v.Bulge = -v.Bulge
                Vertices(i) = v
            Next
            _elevation = z
        End Sub

        ''' <summary>The extents of pieces (or of the single point of a curve without pieces).</summary>
        Friend Shared Function PieceExtents(segs As List(Of CurveSeg), first As Point3d, hasPoint As Boolean, ByRef ext As Extents3d) As Boolean
            If Not hasPoint Then Return False
            Dim pts As New List(Of Point3d) From {first}
            For Each s In segs
                pts.AddRange(s.BoundPoints())
            Next
            ext = ExtentsOf(pts)
            Return True
        End Function
    End Class

    Public Class Polyline3d
        Inherits Curve

        Friend Points As New List(Of Point3d)
        Private _closed As Boolean

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "POLYLINE"
            End Get
        End Property

        ''' <summary>
        ''' Only the project's own code can create an empty 3D polyline here, whereas the host's
        ''' parameterless constructor is public.
        ''' </summary>
        Friend Sub New()
        End Sub

        Public Shadows Property Closed As Boolean
            Get
                Return _closed
            End Get
            Set(value As Boolean)
                AssertWrite()
                _closed = value
            End Set
        End Property

        <Saved("Vertices")>
        Friend Property VertexText As String
            Get
                Return PointList.Format(Points)
            End Get
            Set(value As String)
                AssertWrite()
                Points = PointList.ParsePoints(value)
            End Set
        End Property

        <NotSaved>
        Public Overrides Property StartPoint As Point3d
            Get
                If Points.Count = 0 Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "polyline without vertices")
                Return Points(0)
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property

        <NotSaved>
        Public Overrides Property EndPoint As Point3d
            Get
                If Points.Count = 0 Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "polyline without vertices")
                Return If(_closed, Points(0), Points(Points.Count - 1))
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property

        Friend Overrides Function Pieces() As List(Of CurveSeg)
            Return RunPieces(Points.Count, _closed, Function(i) Points(i))
        End Function

        Friend Overrides Function IsClosedCurve() As Boolean
            Return _closed
        End Function

        Friend Overrides Function MakeCurve(segs As List(Of CurveSeg), closed As Boolean) As Curve
            Dim p As New Polyline3d()
            For Each s In segs
                p.Points.Add(s.P1)
            Next
            If Not closed AndAlso segs.Count > 0 Then p.Points.Add(segs(segs.Count - 1).P2)
            p._closed = closed
            Return p
        End Function

        Friend Overrides Sub ExplodeInto(result As List(Of Entity))
            ExplodePiecesInto(result)
        End Sub

        Friend Overrides Function StretchPoints() As List(Of Point3d)
            Return New List(Of Point3d)(Points)
        End Function

        Friend Overrides Function TryGetExtents(ByRef ext As Extents3d) As Boolean
            Return PointExtents(Points, ext)
        End Function

        Friend Overrides Sub TransformGeometry(m As Matrix3d)
            Points = Points.Select(Function(p) p.TransformBy(m)).ToList()
        End Sub
    End Class

    Public Class Spline
        Inherits Curve

        Friend ControlPoints As New List(Of Point3d)
        Private _degree As Integer = 3
        Private _closed As Boolean
        Private _knots As New List(Of Double)
        Private _weights As New List(Of Double)

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "SPLINE"
            End Get
        End Property

        Friend Sub New()
        End Sub

        Public Sub New(degree As Integer, rational As Boolean, closed As Boolean, periodic As Boolean, controlPoints As Point3dCollection,
                       knots As DoubleCollection, weights As DoubleCollection, controlPointTolerance As Double, knotTolerance As Double)
            If controlPoints Is Nothing Then Throw New ArgumentNullException(NameOf(controlPoints))
            ' The rational and periodic flags and both tolerances are dropped here, and the knots
            ' and weights are only stored. The host uses all of them to build its NURBS curve.
            _degree = degree
            _closed = closed
            For Each p As Point3d In controlPoints
                Me.ControlPoints.Add(p)
            Next
            If knots IsNot Nothing Then
                For i = 0 To knots.Count - 1
                    _knots.Add(knots(i))
                Next
            End If
            If weights IsNot Nothing Then
                For i = 0 To weights.Count - 1
                    _weights.Add(weights(i))
                Next
            End If
        End Sub

        <Saved("ControlPoints")>
        Friend Property ControlPointText As String
            Get
                Return PointList.Format(ControlPoints)
            End Get
            Set(value As String)
                AssertWrite()
                ControlPoints = PointList.ParsePoints(value)
            End Set
        End Property

        <Saved("Degree")>
        Friend Property DegreeValue As Integer
            Get
                Return _degree
            End Get
            Set(value As Integer)
                AssertWrite()
                _degree = value
            End Set
        End Property

        <Saved("Closed")>
        Friend Property ClosedValue As Boolean
            Get
                Return _closed
            End Get
            Set(value As Boolean)
                AssertWrite()
                _closed = value
            End Set
        End Property

        <NotSaved>
        Public Overrides Property StartPoint As Point3d
            Get
                If ControlPoints.Count = 0 Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "spline without points")
                Return ControlPoints(0)
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property

        <NotSaved>
        Public Overrides Property EndPoint As Point3d
            Get
                If ControlPoints.Count = 0 Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "spline without points")
                Return If(_closed, ControlPoints(0), ControlPoints(ControlPoints.Count - 1))
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property

        Friend Overrides Function Pieces() As List(Of CurveSeg)
            Return RunPieces(ControlPoints.Count, _closed, Function(i) ControlPoints(i))
        End Function

        Friend Overrides Function IsClosedCurve() As Boolean
            Return _closed
        End Function

        Friend Overrides Function StretchPoints() As List(Of Point3d)
            Return New List(Of Point3d)(ControlPoints)
        End Function

        Friend Overrides Function TryGetExtents(ByRef ext As Extents3d) As Boolean
            ' The box covers the control points themselves. The host's box covers the evaluated
            ' curve, which lies within their hull, so the host's box can be narrower than this
            ' one.
            Return PointExtents(ControlPoints, ext)
        End Function

        Friend Overrides Sub TransformGeometry(m As Matrix3d)
            ControlPoints = ControlPoints.Select(Function(p) p.TransformBy(m)).ToList()
        End Sub
    End Class

    ''' <summary>Lists of points in the drawing file: numbers separated by ",", points by ";".</summary>
    Friend NotInheritable Class PointList
        Private Sub New()
        End Sub

        Friend Shared Function Parse(text As String) As List(Of Double())
            Return If(text, "").Split({";"c}, StringSplitOptions.RemoveEmptyEntries).
                Select(Function(p) p.Split(","c).Select(Function(x) Double.Parse(x.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture)).ToArray()).ToList()
        End Function

        ''' <summary>The points of the text (Z 0 where a point has two numbers only).</summary>
        Friend Shared Function ParsePoints(text As String) As List(Of Point3d)
            Return Parse(text).Select(Function(n) New Point3d(n(0), n(1), If(n.Length > 2, n(2), 0))).ToList()
        End Function

        Friend Shared Function Format(points As IEnumerable(Of Point3d)) As String
            Dim inv = CultureInfo.InvariantCulture
            Return String.Join(";", points.Select(Function(p) p.X.ToString("R", inv) & "," & p.Y.ToString("R", inv) & "," & p.Z.ToString("R", inv)))
        End Function
    End Class

End Namespace
