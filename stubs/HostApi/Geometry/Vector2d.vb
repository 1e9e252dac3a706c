' Part of the host stand-in's geometry, written from the project's calls: a direction and length in the plane.
Imports System.Globalization

Namespace Autodesk.AutoCAD.Geometry

    Public Structure Vector2d

        Private ReadOnly _x As Double
        Private ReadOnly _y As Double

        Public Sub New(x As Double, y As Double)
            _x = x : _y = y
        End Sub

        Public Shared ReadOnly Property XAxis As Vector2d
            Get
                Return New Vector2d(1, 0)
            End Get
        End Property

        Public Shared ReadOnly Property YAxis As Vector2d
            Get
                Return New Vector2d(0, 1)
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

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(_x * _x + _y * _y)
            End Get
        End Property

        ''' <summary>The angle from the X axis, 0 to 2 pi.</summary>
        Public ReadOnly Property Angle As Double
            Get
                Dim a = Math.Atan2(_y, _x)
                If a < 0 Then a += 2 * Math.PI
                Return a
            End Get
        End Property

        Public Function GetNormal() As Vector2d
            Dim l = Length
            If l = 0 Then Return Me
            Return New Vector2d(_x / l, _y / l)
        End Function

        Public Function DotProduct(v As Vector2d) As Double
            Return _x * v.X + _y * v.Y
        End Function

        ''' <summary>The angle between the two vectors, 0 to pi.</summary>
        Public Function GetAngleTo(v As Vector2d) As Double
            Return Math.Abs(Math.Atan2(_x * v.Y - _y * v.X, DotProduct(v)))
        End Function

        Public Function Negate() As Vector2d
            Return New Vector2d(-_x, -_y)
        End Function

        Public Function MultiplyBy(factor As Double) As Vector2d
            Return New Vector2d(_x * factor, _y * factor)
        End Function

        Public Function RotateBy(angle As Double) As Vector2d
            Dim c = Math.Cos(angle), s = Math.Sin(angle)
            Return New Vector2d(_x * c - _y * s, _x * s + _y * c)
        End Function

        Public Function IsEqualTo(v As Vector2d) As Boolean
            Return IsEqualTo(v, Tolerance.Global)
        End Function

        Public Function IsEqualTo(v As Vector2d, tol As Tolerance) As Boolean
            Return New Vector2d(_x - v.X, _y - v.Y).Length <= tol.EqualVector
        End Function

        Public Function ToArray() As Double()
            Return New Double() {_x, _y}
        End Function

        Public Overrides Function ToString() As String
            Return "(" & _x.ToString(CultureInfo.InvariantCulture) & "," & _y.ToString(CultureInfo.InvariantCulture) & ")"
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is Vector2d Then Return False
            Dim v = DirectCast(obj, Vector2d)
            Return v._x = _x AndAlso v._y = _y
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _x.GetHashCode() Xor (_y.GetHashCode() << 7)
        End Function

        Public Shared Operator =(a As Vector2d, b As Vector2d) As Boolean
            Return a.IsEqualTo(b)
        End Operator

        Public Shared Operator <>(a As Vector2d, b As Vector2d) As Boolean
            Return Not a.IsEqualTo(b)
        End Operator

        Public Shared Operator +(a As Vector2d, b As Vector2d) As Vector2d
            Return New Vector2d(a.X + b.X, a.Y + b.Y)
        End Operator

        Public Shared Operator -(a As Vector2d, b As Vector2d) As Vector2d
            Return New Vector2d(a.X - b.X, a.Y - b.Y)
        End Operator

        Public Shared Operator -(v As Vector2d) As Vector2d
            Return v.Negate()
        End Operator

        Public Shared Operator *(v As Vector2d, factor As Double) As Vector2d
            Return v.MultiplyBy(factor)
        End Operator

        Public Shared Operator *(factor As Double, v As Vector2d) As Vector2d
            Return v.MultiplyBy(factor)
        End Operator

        Public Shared Operator /(v As Vector2d, divisor As Double) As Vector2d
            Return New Vector2d(v.X / divisor, v.Y / divisor)
        End Operator

    End Structure

End Namespace
