' Part of the host stand-in's geometry, written from the project's calls: a point in space.
Imports System.Globalization

Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point3d

        Private ReadOnly _x As Double
        Private ReadOnly _y As Double
        Private ReadOnly _z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            _x = x : _y = y : _z = z
        End Sub

        Public Sub New(xyz As Double())
            If xyz Is Nothing OrElse xyz.Length < 2 Then Throw New ArgumentException("Point3d needs 3 coordinates")
            _x = xyz(0) : _y = xyz(1) : _z = If(xyz.Length > 2, xyz(2), 0.0)
        End Sub

        Public Sub New(pt As Point3d)
            _x = pt.X : _y = pt.Y : _z = pt.Z
        End Sub

        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property

        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property

        Public ReadOnly Property Z As Double
            Get
                Return _z
            End Get
        End Property

        Public Function DistanceTo(pt As Point3d) As Double
            Return GetVectorTo(pt).Length
        End Function

        Public Function GetVectorTo(pt As Point3d) As Vector3d
            Return New Vector3d(pt.X - _x, pt.Y - _y, pt.Z - _z)
        End Function

        Public Function GetAsVector() As Vector3d
            Return New Vector3d(_x, _y, _z)
        End Function

        Public Function Add(v As Vector3d) As Point3d
            Return New Point3d(_x + v.X, _y + v.Y, _z + v.Z)
        End Function

        Public Function Subtract(v As Vector3d) As Point3d
            Return New Point3d(_x - v.X, _y - v.Y, _z - v.Z)
        End Function

        Public Function MultiplyBy(factor As Double) As Point3d
            Return New Point3d(_x * factor, _y * factor, _z * factor)
        End Function

        Public Function TransformBy(m As Matrix3d) As Point3d
            Return m.Apply(Me)
        End Function

        Public Function RotateBy(angle As Double, axis As Vector3d, center As Point3d) As Point3d
            Return TransformBy(Matrix3d.Rotation(angle, axis, center))
        End Function

        Public Function ScaleBy(factor As Double, center As Point3d) As Point3d
            Return TransformBy(Matrix3d.Scaling(factor, center))
        End Function

        ''' <summary>The point in the plane's own 2D coordinates (projected onto the plane along its normal).</summary>
        Public Function Convert2d(pl As Plane) As Point2d
            Dim d = pl.PointOnPlane.GetVectorTo(Me)
            Return New Point2d(d.DotProduct(pl.XDirection), d.DotProduct(pl.YDirection))
        End Function

        ''' <summary>The point moved along direction until it lies in the plane.</summary>
        Public Function Project(pl As Plane, direction As Vector3d) As Point3d
            Dim n = pl.Normal
            Dim d = n.DotProduct(direction)
            If Math.Abs(d) <= Tolerance.Global.EqualVector * direction.Length Then
                Throw New ArgumentException("The direction runs parallel to the plane.")
            End If
            Dim t = n.DotProduct(GetVectorTo(pl.PointOnPlane)) / d
            Return Add(direction.MultiplyBy(t))
        End Function

        Public Function IsEqualTo(pt As Point3d) As Boolean
            Return IsEqualTo(pt, Tolerance.Global)
        End Function

        Public Function IsEqualTo(pt As Point3d, tol As Tolerance) As Boolean
            Return DistanceTo(pt) <= tol.EqualPoint
        End Function

        Public Function ToArray() As Double()
            Return New Double() {_x, _y, _z}
        End Function

        Public Overrides Function ToString() As String
            Return "(" & _x.ToString(CultureInfo.InvariantCulture) & "," & _y.ToString(CultureInfo.InvariantCulture) & "," &
                   _z.ToString(CultureInfo.InvariantCulture) & ")"
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is Point3d Then Return False
            Dim p = DirectCast(obj, Point3d)
            Return p._x = _x AndAlso p._y = _y AndAlso p._z = _z
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _x.GetHashCode() Xor (_y.GetHashCode() << 7) Xor (_z.GetHashCode() << 13)
        End Function

        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.IsEqualTo(b)
        End Operator

        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a.IsEqualTo(b)
        End Operator

        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return p.Add(v)
        End Operator

        Public Shared Operator -(p As Point3d, v As Vector3d) As Point3d
            Return p.Subtract(v)
        End Operator

        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return b.GetVectorTo(a)
        End Operator

        Public Shared Operator *(p As Point3d, factor As Double) As Point3d
            Return p.MultiplyBy(factor)
        End Operator

        Public Shared Operator *(factor As Double, p As Point3d) As Point3d
            Return p.MultiplyBy(factor)
        End Operator

        Public Shared Operator *(m As Matrix3d, p As Point3d) As Point3d
            Return p.TransformBy(m)
        End Operator

        Public Shared Operator /(p As Point3d, divisor As Double) As Point3d
            Return New Point3d(p.X / divisor, p.Y / divisor, p.Z / divisor)
        End Operator

    End Structure

End Namespace
