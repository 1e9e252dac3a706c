' Part of the host stand-in's geometry, written from the project's calls: scale factors along X, Y and Z.
Imports System.Globalization

Namespace Autodesk.AutoCAD.Geometry

    Public Structure Scale3d

        Private ReadOnly _x As Double
        Private ReadOnly _y As Double
        Private ReadOnly _z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            _x = x : _y = y : _z = z
        End Sub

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

        Public Overrides Function ToString() As String
            Return "(" & _x.ToString(CultureInfo.InvariantCulture) & "," & _y.ToString(CultureInfo.InvariantCulture) & "," &
                   _z.ToString(CultureInfo.InvariantCulture) & ")"
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is Scale3d Then Return False
            Dim s = DirectCast(obj, Scale3d)
            Return s._x = _x AndAlso s._y = _y AndAlso s._z = _z
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _x.GetHashCode() Xor (_y.GetHashCode() << 7) Xor (_z.GetHashCode() << 13)
        End Function

    End Structure

End Namespace
