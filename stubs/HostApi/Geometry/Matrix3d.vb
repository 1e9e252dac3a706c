' Part of the host stand-in's geometry, written from the project's calls: a 4x4 transformation matrix
' (row-major, column vectors: a point p goes to M * p).

Namespace Autodesk.AutoCAD.Geometry

    Public Structure Matrix3d

        ' Nothing stands for the identity, so that a Matrix3d left at its default value does no harm.
        Private ReadOnly _m As Double(,)

        ''' <summary>A matrix from its 16 values, row by row.</summary>
        Public Sub New(data As Double())
            If data Is Nothing OrElse data.Length <> 16 Then Throw New ArgumentException("Matrix3d needs 16 values")
            Dim m(3, 3) As Double
            For r As Integer = 0 To 3
                For c As Integer = 0 To 3
                    m(r, c) = data(r * 4 + c)
                Next
            Next
            _m = m
        End Sub

        Private Sub New(m As Double(,))
            _m = m
        End Sub

        Default Public ReadOnly Property Item(row As Integer, column As Integer) As Double
            Get
                If _m Is Nothing Then Return If(row = column, 1.0, 0.0)
                Return _m(row, column)
            End Get
        End Property

        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d(IdentityArray())
            End Get
        End Property

        Private Shared Function IdentityArray() As Double(,)
            Dim m(3, 3) As Double
            For i As Integer = 0 To 3
                m(i, i) = 1
            Next
            Return m
        End Function

        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Dim m = IdentityArray()
            m(0, 3) = v.X : m(1, 3) = v.Y : m(2, 3) = v.Z
            Return New Matrix3d(m)
        End Function

        ''' <summary>Rotation by angle (radians, counter-clockwise looking down the axis) about the axis through center.</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim n = axis.GetNormal()
            Dim c = Math.Cos(angle), s = Math.Sin(angle), t = 1 - c
            Dim x = n.X, y = n.Y, z = n.Z
            Dim m = IdentityArray()
            m(0, 0) = t * x * x + c : m(0, 1) = t * x * y - s * z : m(0, 2) = t * x * z + s * y
            m(1, 0) = t * x * y + s * z : m(1, 1) = t * y * y + c : m(1, 2) = t * y * z - s * x
            m(2, 0) = t * x * z - s * y : m(2, 1) = t * y * z + s * x : m(2, 2) = t * z * z + c
            Return WithFixedPoint(m, center)
        End Function

        ''' <summary>Uniform scaling by factor about center.</summary>
        Public Shared Function Scaling(factor As Double, center As Point3d) As Matrix3d
            Dim m = IdentityArray()
            m(0, 0) = factor : m(1, 1) = factor : m(2, 2) = factor
            Return WithFixedPoint(m, center)
        End Function

        ' Sets the translation part so that the linear map m keeps the point fixed.
        Private Shared Function WithFixedPoint(m As Double(,), p As Point3d) As Matrix3d
            For r As Integer = 0 To 2
                m(r, 3) = {p.X, p.Y, p.Z}(r) - (m(r, 0) * p.X + m(r, 1) * p.Y + m(r, 2) * p.Z)
            Next
            Return New Matrix3d(m)
        End Function

        ''' <summary>The origin and the images of the three unit axes.</summary>
        Public ReadOnly Property CoordinateSystem3d As CoordinateSystem3d
            Get
                Return New CoordinateSystem3d(New Point3d(Me(0, 3), Me(1, 3), Me(2, 3)),
                                              New Vector3d(Me(0, 0), Me(1, 0), Me(2, 0)),
                                              New Vector3d(Me(0, 1), Me(1, 1), Me(2, 1)))
            End Get
        End Property

        Public Function Inverse() As Matrix3d
            ' Gauss-Jordan elimination with partial pivoting.
            Dim a(3, 7) As Double
            For r As Integer = 0 To 3
                For c As Integer = 0 To 3
                    a(r, c) = Me(r, c)
                Next
                a(r, 4 + r) = 1
            Next
            For col As Integer = 0 To 3
                Dim piv = col
                For r As Integer = col + 1 To 3
                    If Math.Abs(a(r, col)) > Math.Abs(a(piv, col)) Then piv = r
                Next
                If Math.Abs(a(piv, col)) < 1.0E-300 Then Throw New InvalidOperationException("Matrix3d is singular")
                If piv <> col Then
                    For c As Integer = 0 To 7
                        Dim t = a(col, c) : a(col, c) = a(piv, c) : a(piv, c) = t
                    Next
                End If
                Dim d = a(col, col)
                For c As Integer = 0 To 7
                    a(col, c) /= d
                Next
                For r As Integer = 0 To 3
                    If r <> col AndAlso a(r, col) <> 0 Then
                        Dim f = a(r, col)
                        For c As Integer = 0 To 7
                            a(r, c) -= f * a(col, c)
                        Next
                    End If
                Next
            Next
            Dim m(3, 3) As Double
            For r As Integer = 0 To 3
                For c As Integer = 0 To 3
                    m(r, c) = a(r, 4 + c)
                Next
            Next
            Return New Matrix3d(m)
        End Function

        ''' <summary>Me * right: right's transformation is done first, then this one.</summary>
        Public Function PostMultiplyBy(right As Matrix3d) As Matrix3d
            Return Me * right
        End Function

        ''' <summary>left * Me: this transformation is done first, then left's.</summary>
        Public Function PreMultiplyBy(left As Matrix3d) As Matrix3d
            Return left * Me
        End Function

        Public Function IsEqualTo(other As Matrix3d) As Boolean
            For r As Integer = 0 To 3
                For c As Integer = 0 To 3
                    If Math.Abs(Me(r, c) - other(r, c)) > Tolerance.Global.EqualVector Then Return False
                Next
            Next
            Return True
        End Function

        Friend Function Apply(p As Point3d) As Point3d
            Dim x = Me(0, 0) * p.X + Me(0, 1) * p.Y + Me(0, 2) * p.Z + Me(0, 3)
            Dim y = Me(1, 0) * p.X + Me(1, 1) * p.Y + Me(1, 2) * p.Z + Me(1, 3)
            Dim z = Me(2, 0) * p.X + Me(2, 1) * p.Y + Me(2, 2) * p.Z + Me(2, 3)
            Dim w = Me(3, 0) * p.X + Me(3, 1) * p.Y + Me(3, 2) * p.Z + Me(3, 3)
            If w <> 1 AndAlso w <> 0 Then Return New Point3d(x / w, y / w, z / w)
            Return New Point3d(x, y, z)
        End Function

        Friend Function Apply(v As Vector3d) As Vector3d
            Return New Vector3d(Me(0, 0) * v.X + Me(0, 1) * v.Y + Me(0, 2) * v.Z,
                                Me(1, 0) * v.X + Me(1, 1) * v.Y + Me(1, 2) * v.Z,
                                Me(2, 0) * v.X + Me(2, 1) * v.Y + Me(2, 2) * v.Z)
        End Function

        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim m(3, 3) As Double
            For r As Integer = 0 To 3
                For c As Integer = 0 To 3
                    Dim s = 0.0
                    For k As Integer = 0 To 3
                        s += a(r, k) * b(k, c)
                    Next
                    m(r, c) = s
                Next
            Next
            Return New Matrix3d(m)
        End Operator

        Public Shared Operator =(a As Matrix3d, b As Matrix3d) As Boolean
            Return a.IsEqualTo(b)
        End Operator

        Public Shared Operator <>(a As Matrix3d, b As Matrix3d) As Boolean
            Return Not a.IsEqualTo(b)
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Matrix3d AndAlso IsEqualTo(DirectCast(obj, Matrix3d))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Me(0, 3).GetHashCode() Xor Me(1, 3).GetHashCode() Xor Me(0, 0).GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Dim parts As New List(Of String)
            For r As Integer = 0 To 3
                Dim row As New List(Of String)
                For c As Integer = 0 To 3
                    row.Add(Me(r, c).ToString(Globalization.CultureInfo.InvariantCulture))
                Next
                parts.Add("(" & String.Join(",", row) & ")")
            Next
            Return "(" & String.Join(",", parts) & ")"
        End Function

    End Structure

End Namespace
