' Part of the host stand-in's geometry, written from the project's calls: a direction and length in space.
Imports System.Globalization

Namespace Autodesk.AutoCAD.Geometry

    Public Structure Vector3d

        Private ReadOnly _x As Double
        Private ReadOnly _y As Double
        Private ReadOnly _z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            _x = x : _y = y : _z = z
        End Sub

        Public Shared ReadOnly Property XAxis As Vector3d
            Get
                Return New Vector3d(1, 0, 0)
            End Get
        End Property

        Public Shared ReadOnly Property YAxis As Vector3d
            Get
                Return New Vector3d(0, 1, 0)
            End Get
        End Property

        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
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

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(_x * _x + _y * _y + _z * _z)
            End Get
        End Property

        Public Function GetNormal() As Vector3d
            Dim l = Length
            If l = 0 Then Return Me
            Return New Vector3d(_x / l, _y / l, _z / l)
        End Function

        ''' <summary>A unit vector at right angles to this one (the arbitrary-axis choice of the drawing's object systems).</summary>
        Public Function GetPerpendicularVector() As Vector3d
            Dim n = GetNormal()
            Dim a As Vector3d
            If Math.Abs(n.X) < 1.0 / 64 AndAlso Math.Abs(n.Y) < 1.0 / 64 Then
                a = YAxis.CrossProduct(n)
            Else
                a = ZAxis.CrossProduct(n)
            End If
            Return a.GetNormal()
        End Function

        Public Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(_y * v.Z - _z * v.Y, _z * v.X - _x * v.Z, _x * v.Y - _y * v.X)
        End Function

        Public Function DotProduct(v As Vector3d) As Double
            Return _x * v.X + _y * v.Y + _z * v.Z
        End Function

        ''' <summary>The angle between the two vectors, 0 to pi.</summary>
        Public Function GetAngleTo(v As Vector3d) As Double
            Dim c = CrossProduct(v).Length
            Dim d = DotProduct(v)
            If c = 0 AndAlso d = 0 Then Return 0
            Return Math.Atan2(c, d)
        End Function

        ''' <summary>The angle from this vector to v, counter-clockwise looking down the reference axis, 0 to 2 pi.</summary>
        Public Function GetAngleTo(v As Vector3d, referenceVector As Vector3d) As Double
            Dim a = GetAngleTo(v)
            If CrossProduct(v).DotProduct(referenceVector) < 0 Then a = 2 * Math.PI - a
            If a >= 2 * Math.PI Then a = 0
            Return a
        End Function

        ''' <summary>The angle of this vector, projected into the plane, measured from the plane's X direction about its normal.</summary>
        Public Function AngleOnPlane(pl As Plane) As Double
            Dim a = Math.Atan2(DotProduct(pl.YDirection), DotProduct(pl.XDirection))
            If a < 0 Then a += 2 * Math.PI
            Return a
        End Function

        Public Function Convert2d(pl As Plane) As Vector2d
            Return New Vector2d(DotProduct(pl.XDirection), DotProduct(pl.YDirection))
        End Function

        Public Function Negate() As Vector3d
            Return New Vector3d(-_x, -_y, -_z)
        End Function

        Public Function Add(v As Vector3d) As Vector3d
            Return New Vector3d(_x + v.X, _y + v.Y, _z + v.Z)
        End Function

        Public Function Subtract(v As Vector3d) As Vector3d
            Return New Vector3d(_x - v.X, _y - v.Y, _z - v.Z)
        End Function

        Public Function MultiplyBy(factor As Double) As Vector3d
            Return New Vector3d(_x * factor, _y * factor, _z * factor)
        End Function

        Public Function RotateBy(angle As Double, axis As Vector3d) As Vector3d
            Return TransformBy(Matrix3d.Rotation(angle, axis, Point3d.Origin))
        End Function

        Public Function TransformBy(m As Matrix3d) As Vector3d
            Return m.Apply(Me)
        End Function

        Public Function IsEqualTo(v As Vector3d) As Boolean
            Return IsEqualTo(v, Tolerance.Global)
        End Function

        Public Function IsEqualTo(v As Vector3d, tol As Tolerance) As Boolean
            Return Subtract(v).Length <= tol.EqualVector
        End Function

        Public Function ToArray() As Double()
            Return New Double() {_x, _y, _z}
        End Function

        Public Overrides Function ToString() As String
            Return "(" & _x.ToString(CultureInfo.InvariantCulture) & "," & _y.ToString(CultureInfo.InvariantCulture) & "," &
                   _z.ToString(CultureInfo.InvariantCulture) & ")"
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is Vector3d Then Return False
            Dim v = DirectCast(obj, Vector3d)
            Return v._x = _x AndAlso v._y = _y AndAlso v._z = _z
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _x.GetHashCode() Xor (_y.GetHashCode() << 7) Xor (_z.GetHashCode() << 13)
        End Function

        Public Shared Operator =(a As Vector3d, b As Vector3d) As Boolean
            Return a.IsEqualTo(b)
        End Operator

        Public Shared Operator <>(a As Vector3d, b As Vector3d) As Boolean
            Return Not a.IsEqualTo(b)
        End Operator

        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return a.Add(b)
        End Operator

        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return a.Subtract(b)
        End Operator

        Public Shared Operator -(v As Vector3d) As Vector3d
            Return v.Negate()
        End Operator

        Public Shared Operator *(v As Vector3d, factor As Double) As Vector3d
            Return v.MultiplyBy(factor)
        End Operator

        Public Shared Operator *(factor As Double, v As Vector3d) As Vector3d
            Return v.MultiplyBy(factor)
        End Operator

        Public Shared Operator *(m As Matrix3d, v As Vector3d) As Vector3d
            Return v.TransformBy(m)
        End Operator

        Public Shared Operator /(v As Vector3d, divisor As Double) As Vector3d
            Return New Vector3d(v.X / divisor, v.Y / divisor, v.Z / divisor)
        End Operator

    End Structure

End Namespace
