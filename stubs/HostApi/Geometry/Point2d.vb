' Part of the host stand-in's geometry, written from the project's calls: a point in the plane.
Imports System.Globalization

Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point2d

        Private ReadOnly _x As Double
        Private ReadOnly _y As Double

        Public Sub New(x As Double, y As Double)
            _x = x : _y = y
        End Sub

        Public Shared ReadOnly Property Origin As Point2d
            Get
                Return New Point2d(0, 0)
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

        Public Function GetDistanceTo(pt As Point2d) As Double
            Return GetVectorTo(pt).Length
        End Function

        Public Function GetVectorTo(pt As Point2d) As Vector2d
            Return New Vector2d(pt.X - _x, pt.Y - _y)
        End Function

        Public Function GetAsVector() As Vector2d
            Return New Vector2d(_x, _y)
        End Function

        Public Function Add(v As Vector2d) As Point2d
            Return New Point2d(_x + v.X, _y + v.Y)
        End Function

        Public Function Subtract(v As Vector2d) As Point2d
            Return New Point2d(_x - v.X, _y - v.Y)
        End Function

        Public Function MultiplyBy(factor As Double) As Point2d
            Return New Point2d(_x * factor, _y * factor)
        End Function

        Public Function RotateBy(angle As Double, center As Point2d) As Point2d
            Dim c = Math.Cos(angle), s = Math.Sin(angle)
            Dim dx = _x - center.X, dy = _y - center.Y
            Return New Point2d(center.X + dx * c - dy * s, center.Y + dx * s + dy * c)
        End Function

        Public Function IsEqualTo(pt As Point2d) As Boolean
            Return IsEqualTo(pt, Tolerance.Global)
        End Function

        Public Function IsEqualTo(pt As Point2d, tol As Tolerance) As Boolean
            Return GetDistanceTo(pt) <= tol.EqualPoint
        End Function

        Public Function ToArray() As Double()
            Return New Double() {_x, _y}
        End Function

        Public Overrides Function ToString() As String
            Return "(" & _x.ToString(CultureInfo.InvariantCulture) & "," & _y.ToString(CultureInfo.InvariantCulture) & ")"
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is Point2d Then Return False
            Dim p = DirectCast(obj, Point2d)
            Return p._x = _x AndAlso p._y = _y
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _x.GetHashCode() Xor (_y.GetHashCode() << 7)
        End Function

        Public Shared Operator =(a As Point2d, b As Point2d) As Boolean
            Return a.IsEqualTo(b)
        End Operator

        Public Shared Operator <>(a As Point2d, b As Point2d) As Boolean
            Return Not a.IsEqualTo(b)
        End Operator

        Public Shared Operator +(p As Point2d, v As Vector2d) As Point2d
            Return p.Add(v)
        End Operator

        Public Shared Operator -(p As Point2d, v As Vector2d) As Point2d
            Return p.Subtract(v)
        End Operator

        Public Shared Operator -(a As Point2d, b As Point2d) As Vector2d
            Return b.GetVectorTo(a)
        End Operator

        Public Shared Operator *(p As Point2d, factor As Double) As Point2d
            Return p.MultiplyBy(factor)
        End Operator

        Public Shared Operator *(factor As Double, p As Point2d) As Point2d
            Return p.MultiplyBy(factor)
        End Operator

    End Structure

End Namespace
