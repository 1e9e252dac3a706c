' Part of the host stand-in, written from the project's calls: regions and 3D solids. Solid modelling is
' the host's own machinery; the stand-in does the plainest thing that lets the code go on:
' - A region keeps its boundary loops (the pieces of the closed curves it was made from) and the loops
'   subtracted from it; subtracting a region adds that region's loops as holes and leaves the other
'   region empty, as the host does. Open curves are not joined into loops here: CreateFromCurves makes
'   one region of each closed curve and refuses open ones.
' - A solid keeps its profile (the loops of the region it was extruded from, or the circle of a frustum),
'   its height along the profile's +Z, the scale of its top face against its bottom (a frustum's top
'   radius over its base radius) and its transformation. Its extents are the exact box of the bottom
'   and top faces under that transformation. No volume, no booleans of solids, no faces.
' In the drawing file a region or solid keeps its loops in one value, loops joined by "|", pieces by
' ";": "L x1,y1,z1,x2,y2,z2" a straight piece, "A cx,cy,cz,r,a0,sweep" an arc (radians, sweep signed,
' counter-clockwise positive); holes follow the outer loops after "||". Transform holds the 16 values
' of the matrix row by row.

Imports System.Globalization
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum BooleanOperationType
        BoolSubtract = 2
    End Enum

    ''' <summary>Loops of pieces in a local frame, and the matrix that puts them into the world.</summary>
    Friend NotInheritable Class PlanarLoops

        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Private Sub New()
        End Sub

        ''' <summary>The extreme values of a + u·cos t + v·sin t for t over [t0, t0 + sweep].</summary>
        Friend Shared Sub TrigRange(a As Double, u As Double, v As Double, t0 As Double, sweep As Double, ByRef lo As Double, ByRef hi As Double)
            Dim f = Function(t As Double) a + u * Math.Cos(t) + v * Math.Sin(t)
            Dim ts As New List(Of Double) From {t0, t0 + sweep}
            Dim crit = Math.Atan2(v, u)
            For Each c In {crit, crit + Math.PI}
                ' Every turn of the critical angle that lies within the sweep.
                Dim lower = Math.Min(t0, t0 + sweep), upper = Math.Max(t0, t0 + sweep)
                Dim k = Math.Ceiling((lower - c) / (2 * Math.PI))
                Dim t = c + k * 2 * Math.PI
                If t <= upper Then ts.Add(t)
            Next
            lo = Double.MaxValue : hi = Double.MinValue
            For Each t In ts
                Dim x = f(t)
                lo = Math.Min(lo, x) : hi = Math.Max(hi, x)
            Next
        End Sub

        ''' <summary>The exact box of the pieces under the transformation (arcs included).</summary>
        Friend Shared Sub AddExtents(segs As IEnumerable(Of CurveSeg), m As Matrix3d, ByRef ext As Extents3d, ByRef first As Boolean)
            For Each s In segs
                Dim pts As New List(Of Point3d)
                If Not s.IsArc Then
                    pts.Add(m.Apply(s.P1))
                    pts.Add(m.Apply(s.P2))
                Else
                    Dim c = m.Apply(s.Center)
                    Dim u = m.Apply(New Vector3d(s.Radius, 0, 0)), v = m.Apply(New Vector3d(0, s.Radius, 0))
                    Dim lo(2), hi(2) As Double
                    TrigRange(c.X, u.X, v.X, s.StartAngle, s.Sweep, lo(0), hi(0))
                    TrigRange(c.Y, u.Y, v.Y, s.StartAngle, s.Sweep, lo(1), hi(1))
                    TrigRange(c.Z, u.Z, v.Z, s.StartAngle, s.Sweep, lo(2), hi(2))
                    pts.Add(New Point3d(lo(0), lo(1), lo(2)))
                    pts.Add(New Point3d(hi(0), hi(1), hi(2)))
                End If
                For Each p In pts
                    If first Then
                        ext = New Extents3d(p, p)
                        first = False
                    Else
                        ext.AddPoint(p)
                    End If
                Next
            Next
        End Sub

        ' ---- the text in the drawing file ----

        Private Shared Function D(x As Double) As String
            Return x.ToString("R", Inv)
        End Function

        Private Shared Function LoopText(l As CurveSeg()) As String
            Return String.Join(";", l.Select(Function(s) If(s.IsArc,
                "A " & D(s.Center.X) & "," & D(s.Center.Y) & "," & D(s.Center.Z) & "," & D(s.Radius) & "," & D(s.StartAngle) & "," & D(s.Sweep),
                "L " & D(s.P1.X) & "," & D(s.P1.Y) & "," & D(s.P1.Z) & "," & D(s.P2.X) & "," & D(s.P2.Y) & "," & D(s.P2.Z))))
        End Function

        Friend Shared Function ToText(outer As List(Of CurveSeg()), holes As List(Of CurveSeg())) As String
            Dim t = String.Join("|", outer.Select(AddressOf LoopText))
            If holes.Count > 0 Then t &= "||" & String.Join("|", holes.Select(AddressOf LoopText))
            Return t
        End Function

        Private Shared Function ParseLoop(text As String) As CurveSeg()
            Dim segs As New List(Of CurveSeg)
            For Each part In text.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim p = part.Trim()
                Dim n = p.Substring(2).Split(","c).Select(Function(x) Double.Parse(x, Inv)).ToArray()
                If p.StartsWith("A", StringComparison.OrdinalIgnoreCase) Then
                    segs.Add(CurveSeg.Arc(New Point3d(n(0), n(1), n(2)), n(3), n(4), n(5)))
                Else
                    segs.Add(CurveSeg.Line(New Point3d(n(0), n(1), n(2)), New Point3d(n(3), n(4), n(5))))
                End If
            Next
            Return segs.ToArray()
        End Function

        Friend Shared Sub Parse(text As String, outer As List(Of CurveSeg()), holes As List(Of CurveSeg()))
            outer.Clear() : holes.Clear()
            If String.IsNullOrEmpty(text) Then Return
            Dim halves = text.Split({"||"}, StringSplitOptions.None)
            For Each l In halves(0).Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
                outer.Add(ParseLoop(l))
            Next
            If halves.Length > 1 Then
                For Each l In halves(1).Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
                    holes.Add(ParseLoop(l))
                Next
            End If
        End Sub

        Friend Shared Function MatrixText(m As Matrix3d) As String
            Dim v As New List(Of String)
            For r = 0 To 3
                For c = 0 To 3
                    v.Add(D(m(r, c)))
                Next
            Next
            Return String.Join(",", v)
        End Function

        Friend Shared Function ParseMatrix(text As String) As Matrix3d
            If String.IsNullOrEmpty(text) Then Return Matrix3d.Identity
            Return New Matrix3d(text.Split(","c).Select(Function(x) Double.Parse(x, Inv)).ToArray())
        End Function
    End Class

    ''' <summary>A bounded plane area: outer loops and the holes subtracted from them.</summary>
    Public Class Region
        Inherits Entity

        ' Loops in the region's own frame; _transform puts them into the world.
        Friend Outer As New List(Of CurveSeg())
        Friend Holes As New List(Of CurveSeg())
        Private _transform As Matrix3d

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "REGION"
            End Get
        End Property

        Public Sub New()
        End Sub

        ''' <summary>One region for each closed curve of the collection (open curves are refused).</summary>
        Public Shared Function CreateFromCurves(curveSegments As DBObjectCollection) As DBObjectCollection
            Dim result As New DBObjectCollection()
            For Each o As DBObject In curveSegments
                Dim c = TryCast(o, Curve)
                If c Is Nothing Then Throw New Runtime.Exception(ErrorStatus.WrongObjectType, "not a curve")
                If Not c.Closed Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "the curves do not form a closed loop")
                Dim r As New Region()
                r.Outer.Add(c.Pieces().ToArray())
                r.CopyEntityPropsFrom(c)
                result.Add(r)
            Next
            Return result
        End Function

        ''' <summary>The loops of the region in world coordinates' frame, with the matrix.</summary>
        Friend ReadOnly Property Transform As Matrix3d
            Get
                Return _transform
            End Get
        End Property

        ''' <summary>Subtracts the other region (its loops become holes here); the other region is left empty.</summary>
        Public Sub BooleanOperation(operation As BooleanOperationType, otherRegion As Region)
            If otherRegion Is Nothing Then Throw New ArgumentNullException(NameOf(otherRegion))
            AssertWrite()
            If operation <> BooleanOperationType.BoolSubtract Then Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            ' The other's loops into this region's frame.
            Dim m = _transform.Inverse() * otherRegion._transform
            For Each l In otherRegion.Outer
                Holes.Add(l.Select(Function(s) s.Transformed(m)).ToArray())
            Next
            otherRegion.AssertWrite()
            otherRegion.Outer = New List(Of CurveSeg())
            otherRegion.Holes = New List(Of CurveSeg())
        End Sub

        Friend Overrides Function TryGetExtents(ByRef ext As Extents3d) As Boolean
            Dim first = True
            For Each l In Outer
                PlanarLoops.AddExtents(l, _transform, ext, first)
            Next
            Return Not first
        End Function

        Friend Overrides Sub TransformGeometry(m As Matrix3d)
            _transform = m * _transform
        End Sub

        <Saved("Loops")>
        Friend Property LoopsText As String
            Get
                Return PlanarLoops.ToText(Outer, Holes)
            End Get
            Set(value As String)
                AssertWrite()
                Outer = New List(Of CurveSeg())
                Holes = New List(Of CurveSeg())
                PlanarLoops.Parse(value, Outer, Holes)
            End Set
        End Property

        <Saved("Transform")>
        Friend Property TransformText As String
            Get
                Return If(_transform.IsEqualTo(Matrix3d.Identity), "", PlanarLoops.MatrixText(_transform))
            End Get
            Set(value As String)
                AssertWrite()
                _transform = PlanarLoops.ParseMatrix(value)
            End Set
        End Property
    End Class

    ''' <summary>A 3D solid: an extruded profile (see the top of this file).</summary>
    Public Class Solid3d
        Inherits Entity

        Private _outer As New List(Of CurveSeg())
        Private _holes As New List(Of CurveSeg())
        Private _height As Double
        Private _topScale As Double = 1
        Private _transform As Matrix3d

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "3DSOLID"
            End Get
        End Property

        Public Sub New()
        End Sub

        ''' <summary>Extrudes the region by height along its normal (negative: the other way); the taper is not modelled.</summary>
        Public Sub Extrude(region As Region, height As Double, taperAngle As Double)
            If region Is Nothing Then Throw New ArgumentNullException(NameOf(region))
            If region.Outer.Count = 0 Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "empty region")
            If height = 0 Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "height 0")
            AssertWrite()
            _outer = New List(Of CurveSeg())(region.Outer)
            _holes = New List(Of CurveSeg())(region.Holes)
            _height = height
            _topScale = 1
            _transform = region.Transform
        End Sub

        ''' <summary>A cylinder or cone of the given height about the Z axis, centred on the origin.</summary>
        Public Sub CreateFrustum(height As Double, xRadius As Double, yRadius As Double, topXRadius As Double)
            If height <= 0 OrElse xRadius <= 0 Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "frustum size")
            AssertWrite()
            ' An elliptical base (yRadius <> xRadius) is scaled in Y from a circle of xRadius.
            ' The base circle lies at the origin of the solid's frame; the frame puts it at Z = -height/2.
            _outer = New List(Of CurveSeg()) From {New CurveSeg() {CurveSeg.Arc(Point3d.Origin, xRadius, 0, 2 * Math.PI)}}
            _holes = New List(Of CurveSeg())
            _height = height
            _topScale = topXRadius / xRadius
            _transform = New Matrix3d(New Double() {1, 0, 0, 0, 0, yRadius / xRadius, 0, 0, 0, 0, 1, -height / 2, 0, 0, 0, 1})
        End Sub

        Friend Overrides Function TryGetExtents(ByRef ext As Extents3d) As Boolean
            If _outer.Count = 0 Then Return False
            Dim first = True
            ' The top face: the profile moved by the height, scaled about the frame's origin (a frustum's axis).
            Dim top = Matrix3d.Displacement(New Vector3d(0, 0, _height)) * Matrix3d.Scaling(_topScale, Point3d.Origin)
            For Each l In _outer
                PlanarLoops.AddExtents(l, _transform, ext, first)
                PlanarLoops.AddExtents(l.Select(Function(s) s.Transformed(top)), _transform, ext, first)
            Next
            Return True
        End Function

        Friend Overrides Sub TransformGeometry(m As Matrix3d)
            _transform = m * _transform
        End Sub

        <Saved("Loops")>
        Friend Property LoopsText As String
            Get
                Return PlanarLoops.ToText(_outer, _holes)
            End Get
            Set(value As String)
                AssertWrite()
                _outer = New List(Of CurveSeg())
                _holes = New List(Of CurveSeg())
                PlanarLoops.Parse(value, _outer, _holes)
            End Set
        End Property

        <Saved("Height")>
        Friend Property HeightValue As Double
            Get
                Return _height
            End Get
            Set(value As Double)
                AssertWrite()
                _height = value
            End Set
        End Property

        <Saved("TopScale")>
        Friend Property TopScaleValue As Double
            Get
                Return _topScale
            End Get
            Set(value As Double)
                AssertWrite()
                _topScale = value
            End Set
        End Property

        <Saved("Transform")>
        Friend Property TransformText As String
            Get
                Return If(_transform.IsEqualTo(Matrix3d.Identity), "", PlanarLoops.MatrixText(_transform))
            End Get
            Set(value As String)
                AssertWrite()
                _transform = PlanarLoops.ParseMatrix(value)
            End Set
        End Property
    End Class

End Namespace
