' Part of the host stand-in, written from the project's calls: curves (lines, circles, arcs, light-weight
' polylines with bulges) and points, with exact extents and transformations.

Imports System.Globalization
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public MustInherit Class Curve
        Inherits Entity

        Public MustOverride Property StartPoint As Point3d
        Public MustOverride Property EndPoint As Point3d

        Friend Shared Function Determinant(m As Matrix3d) As Double
            Return m(0, 0) * (m(1, 1) * m(2, 2) - m(1, 2) * m(2, 1)) - m(0, 1) * (m(1, 0) * m(2, 2) - m(1, 2) * m(2, 0)) + m(0, 2) * (m(1, 0) * m(2, 1) - m(1, 1) * m(2, 0))
        End Function

        ''' <summary>The points that bound a circular arc: its ends and the quarter points its sweep passes.</summary>
        Friend Shared Function ArcBoundPoints(center As Point3d, radius As Double, startAngle As Double, endAngle As Double) As List(Of Point3d)
            Dim pts As New List(Of Point3d) From {
                PointOnCircle(center, radius, startAngle),
                PointOnCircle(center, radius, endAngle)}
            Dim sweep = NormalizeAngle(endAngle - startAngle)
            If sweep = 0 Then sweep = 2 * Math.PI
            For q = 0 To 3
                Dim a = q * Math.PI / 2
                If NormalizeAngle(a - startAngle) <= sweep Then pts.Add(PointOnCircle(center, radius, a))
            Next
            Return pts
        End Function

        Friend Shared Function PointOnCircle(center As Point3d, radius As Double, angle As Double) As Point3d
            Return New Point3d(center.X + radius * Math.Cos(angle), center.Y + radius * Math.Sin(angle), center.Z)
        End Function
    End Class

    Public Class Line
        Inherits Curve

        Private _start, _end As Point3d

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LINE"
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            _start = pointer1
            _end = pointer2
        End Sub

        Public Overrides Property StartPoint As Point3d
            Get
                Return _start
            End Get
            Set(value As Point3d)
                AssertWrite()
                _start = value
            End Set
        End Property

        Public Overrides Property EndPoint As Point3d
            Get
                Return _end
            End Get
            Set(value As Point3d)
                AssertWrite()
                _end = value
            End Set
        End Property

        Friend Overrides Function TryGetExtents(ByRef ext As Extents3d) As Boolean
            ext = ExtentsOf({_start, _end})
            Return True
        End Function

        Friend Overrides Sub TransformGeometry(m As Matrix3d)
            _start = _start.TransformBy(m)
            _end = _end.TransformBy(m)
        End Sub
    End Class

    Public Class Circle
        Inherits Curve

        Private _center As Point3d
        Private _radius As Double
        Private _normal As New Vector3d(0, 0, 1)

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "CIRCLE"
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(center As Point3d, normal As Vector3d, radius As Double)
            _center = center
            _normal = normal
            _radius = radius
        End Sub

        Public Property Center As Point3d
            Get
                Return _center
            End Get
            Set(value As Point3d)
                AssertWrite()
                _center = value
            End Set
        End Property

        Public Property Radius As Double
            Get
                Return _radius
            End Get
            Set(value As Double)
                AssertWrite()
                _radius = value
            End Set
        End Property

        Public Property Normal As Vector3d
            Get
                Return _normal
            End Get
            Set(value As Vector3d)
                AssertWrite()
                _normal = value
            End Set
        End Property

        ''' <summary>Start and end of a circle are its point at angle 0.</summary>
        <NotSaved>
        Public Overrides Property StartPoint As Point3d
            Get
                Return PointOnCircle(_center, _radius, 0)
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property

        <NotSaved>
        Public Overrides Property EndPoint As Point3d
            Get
                Return StartPoint
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property

        Friend Overrides Function TryGetExtents(ByRef ext As Extents3d) As Boolean
            ' The box is taken in the XY plane at the centre's Z and ignores the normal, unlike
            ' AutoCAD, which bounds a tilted circle in its own plane.
            ext = New Extents3d(New Point3d(_center.X - _radius, _center.Y - _radius, _center.Z),
                                New Point3d(_center.X + _radius, _center.Y + _radius, _center.Z))
            Return True
        End Function

        Friend Overrides Sub TransformGeometry(m As Matrix3d)
            ' Only the radius and centre change here; the normal is left as it was, unlike
            ' AutoCAD, whose TransformBy carries the circle's normal through the transformation.
            _radius *= ScaleAlong(m, 0)
            _center = _center.TransformBy(m)
        End Sub
    End Class

    Public Class Arc
        Inherits Curve

        Private _center As Point3d
        Private _radius As Double
        Private _startAngle, _endAngle As Double
        Private _normal As New Vector3d(0, 0, 1)

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ARC"
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(center As Point3d, radius As Double, startAngle As Double, endAngle As Double)
            _center = center
            _radius = radius
            _startAngle = NormalizeAngle(startAngle)
            _endAngle = NormalizeAngle(endAngle)
        End Sub

        ''' <summary>An arc given with normal -Z (clockwise seen from above) is kept as the same arc with normal +Z:
        ''' its angles are mirrored and its ends swap.</summary>
        Public Sub New(center As Point3d, normal As Vector3d, radius As Double, startAngle As Double, endAngle As Double)
            Me.New(center, radius, startAngle, endAngle)
            ' AutoCAD keeps a given normal of -Z and reads the angles in that plane; this stub
            ' instead stores +Z with mirrored angles.
            If normal.Z < 0 AndAlso Math.Abs(normal.X) + Math.Abs(normal.Y) <= 0.000000001 Then
                _startAngle = NormalizeAngle(Math.PI - endAngle)
                _endAngle = NormalizeAngle(Math.PI - startAngle)
                normal = normal.Negate()
            End If
            _normal = normal
        End Sub

        Public Property Center As Point3d
            Get
                Return _center
            End Get
            Set(value As Point3d)
                AssertWrite()
                _center = value
            End Set
        End Property

        Public Property Radius As Double
            Get
                Return _radius
            End Get
            Set(value As Double)
                AssertWrite()
                _radius = value
            End Set
        End Property

        ''' <summary>Angles in radians, counter-clockwise from the X axis; the arc runs from start to end.</summary>
        Public Property StartAngle As Double
            Get
                Return _startAngle
            End Get
            Set(value As Double)
                AssertWrite()
                _startAngle = NormalizeAngle(value)
            End Set
        End Property

        Public Property EndAngle As Double
            Get
                Return _endAngle
            End Get
            Set(value As Double)
                AssertWrite()
                _endAngle = NormalizeAngle(value)
            End Set
        End Property

        Public Property Normal As Vector3d
            Get
                Return _normal
            End Get
            Set(value As Vector3d)
                AssertWrite()
                _normal = value
            End Set
        End Property

        <NotSaved>
        Public Overrides Property StartPoint As Point3d
            Get
                Return PointOnCircle(_center, _radius, _startAngle)
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property

        <NotSaved>
        Public Overrides Property EndPoint As Point3d
            Get
                Return PointOnCircle(_center, _radius, _endAngle)
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property

        Friend Overrides Function TryGetExtents(ByRef ext As Extents3d) As Boolean
            ext = ExtentsOf(ArcBoundPoints(_center, _radius, _startAngle, _endAngle))
            Return True
        End Function

        Friend Overrides Sub TransformGeometry(m As Matrix3d)
            Dim sa = TransformAngle(m, _startAngle)
            Dim ea = TransformAngle(m, _endAngle)
            _radius *= ScaleAlong(m, 0)
            _center = _center.TransformBy(m)
            ' A mirror runs the arc the other way round.
            If Determinant(m) < 0 Then
                _startAngle = ea : _endAngle = sa
            Else
                _startAngle = sa : _endAngle = ea
            End If
        End Sub
    End Class

    ''' <summary>A light-weight polyline: 2D vertices with bulges (tan of a quarter of the arc angle) and widths.</summary>
    Public Class Polyline
        Inherits Curve

        Friend Structure Vertex
            Public X, Y, Bulge, StartWidth, EndWidth As Double
        End Structure

        Friend Vertices As New List(Of Vertex)
        Private _closed As Boolean
        Private _elevation As Double

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LWPOLYLINE"
            End Get
        End Property

        Public Sub New()
        End Sub

        ''' <summary>The number is only the expected count of vertices; the polyline starts empty.</summary>
        Public Sub New(vertices As Integer)
        End Sub

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return Vertices.Count
            End Get
        End Property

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

        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            AssertWrite()
            Vertices.Insert(index, New Vertex With {.X = pt.X, .Y = pt.Y, .Bulge = bulge, .StartWidth = startWidth, .EndWidth = endWidth})
        End Sub

        Public Sub RemoveVertexAt(index As Integer)
            AssertWrite()
            Vertices.RemoveAt(index)
        End Sub

        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return New Point2d(Vertices(index).X, Vertices(index).Y)
        End Function

        Public Function GetPoint3dAt(index As Integer) As Point3d
            Return New Point3d(Vertices(index).X, Vertices(index).Y, _elevation)
        End Function

        Public Function GetBulgeAt(index As Integer) As Double
            Return Vertices(index).Bulge
        End Function

        Public Sub SetBulgeAt(index As Integer, bulge As Double)
            AssertWrite()
            Dim v = Vertices(index)
            v.Bulge = bulge
            Vertices(index) = v
        End Sub

        <NotSaved>
        Public Overrides Property StartPoint As Point3d
            Get
                If Vertices.Count = 0 Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "polyline without vertices")
                Return GetPoint3dAt(0)
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property

        ''' <summary>The last vertex; for a closed polyline the first one, where it ends.</summary>
        <NotSaved>
        Public Overrides Property EndPoint As Point3d
            Get
                If Vertices.Count = 0 Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "polyline without vertices")
                Return If(_closed, GetPoint3dAt(0), GetPoint3dAt(Vertices.Count - 1))
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property

        ''' <summary>The vertices in the file: x,y[,bulge[,startWidth,endWidth]] separated by ";".</summary>
        <Saved("Vertices")>
        Friend Property VertexText As String
            Get
                Dim inv = CultureInfo.InvariantCulture
                Return String.Join(";", Vertices.Select(Function(v)
                                                            Dim s = v.X.ToString("R", inv) & "," & v.Y.ToString("R", inv)
                                                            If v.Bulge <> 0 OrElse v.StartWidth <> 0 OrElse v.EndWidth <> 0 Then s &= "," & v.Bulge.ToString("R", inv)
                                                            If v.StartWidth <> 0 OrElse v.EndWidth <> 0 Then s &= "," & v.StartWidth.ToString("R", inv) & "," & v.EndWidth.ToString("R", inv)
                                                            Return s
                                                        End Function))
            End Get
            Set(value As String)
                AssertWrite()
                Vertices.Clear()
                For Each part In value.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim n = part.Split(","c).Select(Function(x) Double.Parse(x, CultureInfo.InvariantCulture)).ToArray()
                    Dim v As New Vertex With {.X = n(0), .Y = n(1)}
                    If n.Length > 2 Then v.Bulge = n(2)
                    If n.Length > 4 Then v.StartWidth = n(3) : v.EndWidth = n(4)
                    Vertices.Add(v)
                Next
            End Set
        End Property

        ''' <summary>The points bounding segment i (to the next vertex): its ends and, for an arc, the quarter points it passes.</summary>
        Private Function SegmentBoundPoints(i As Integer) As List(Of Point3d)
            Dim a = Vertices(i)
            Dim b = Vertices((i + 1) Mod Vertices.Count)
            Dim p1 As New Point3d(a.X, a.Y, _elevation), p2 As New Point3d(b.X, b.Y, _elevation)
            If a.Bulge = 0 OrElse p1.DistanceTo(p2) = 0 Then Return New List(Of Point3d) From {p1, p2}
            ' Included angle 4*atan(bulge); positive bulge runs counter-clockwise.
            Dim theta = 4 * Math.Atan(a.Bulge)
            Dim chord = p1.DistanceTo(p2)
            Dim r = chord / (2 * Math.Sin(Math.Abs(theta) / 2))
            Dim mid As New Point3d((p1.X + p2.X) / 2, (p1.Y + p2.Y) / 2, _elevation)
            Dim d = Math.Sqrt(Math.Max(0, r * r - chord * chord / 4))
            ' The centre lies to the left of the chord for a counter-clockwise arc of less than half a turn.
            Dim ux = (p2.X - p1.X) / chord, uy = (p2.Y - p1.Y) / chord
            Dim side = If(Math.Abs(theta) < Math.PI, 1, -1) * Math.Sign(theta)
            Dim c As New Point3d(mid.X - uy * d * side, mid.Y + ux * d * side, _elevation)
            Dim a1 = Math.Atan2(p1.Y - c.Y, p1.X - c.X), a2 = Math.Atan2(p2.Y - c.Y, p2.X - c.X)
            Return If(theta > 0, ArcBoundPoints(c, r, a1, a2), ArcBoundPoints(c, r, a2, a1))
        End Function

        Friend Overrides Function TryGetExtents(ByRef ext As Extents3d) As Boolean
            If Vertices.Count = 0 Then Return False
            Dim pts As New List(Of Point3d) From {GetPoint3dAt(0)}
            Dim segments = If(_closed, Vertices.Count, Vertices.Count - 1)
            For i = 0 To segments - 1
                pts.AddRange(SegmentBoundPoints(i))
            Next
            ext = ExtentsOf(pts)
            Return True
        End Function

        Friend Overrides Sub TransformGeometry(m As Matrix3d)
            Dim mirror = Determinant(m) < 0
            Dim scale = ScaleAlong(m, 0)
            Dim z = _elevation
            For i = 0 To Vertices.Count - 1
                Dim v = Vertices(i)
                Dim p = New Point3d(v.X, v.Y, _elevation).TransformBy(m)
                v.X = p.X : v.Y = p.Y
                z = p.Z
                If mirror Then v.Bulge = -v.Bulge
                v.StartWidth *= scale : v.EndWidth *= scale
                Vertices(i) = v
            Next
            _elevation = z
        End Sub
    End Class

    Public Class DBPoint
        Inherits Entity

        Private _position As Point3d

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "POINT"
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(position As Point3d)
            _position = position
        End Sub

        Public Property Position As Point3d
            Get
                Return _position
            End Get
            Set(value As Point3d)
                AssertWrite()
                _position = value
            End Set
        End Property

        Friend Overrides Function TryGetExtents(ByRef ext As Extents3d) As Boolean
            ext = New Extents3d(_position, _position)
            Return True
        End Function

        Friend Overrides Sub TransformGeometry(m As Matrix3d)
            _position = _position.TransformBy(m)
        End Sub
    End Class

End Namespace
