' Part of the host stand-in's geometry, written from the project's calls: a NURBS curve in the plane
' (degree, knots, control points and weights), evaluated for real with de Boor's algorithm.

Namespace Autodesk.AutoCAD.Geometry

    Public Class NurbCurve2d
        Inherits Curve2d

        Private ReadOnly _degree As Integer
        Private ReadOnly _knots As Double()
        Private ReadOnly _ctrl As Point2d()
        Private ReadOnly _weights As Double()   ' empty when none were given (all 1)

        ''' <summary>knots: control points + degree + 1 values, not decreasing; weights: one a control point, or none.</summary>
        Friend Sub New(degree As Integer, knots As DoubleCollection, controlPoints As Point2dCollection, weights As DoubleCollection)
            ' Unlike the host library, whose NurbCurve2d constructors are public and take the
            ' knots as a KnotCollection with a periodic flag, this stub's constructor is Friend,
            ' takes the knots as a DoubleCollection and has no periodic flag.
            _degree = degree
            _knots = knots.ToArray()
            _ctrl = controlPoints.ToArray()
            _weights = If(weights Is Nothing, New Double() {}, weights.ToArray())
            If _ctrl.Length < degree + 1 OrElse _knots.Length <> _ctrl.Length + degree + 1 Then
                Throw New ArgumentException("NurbCurve2d: needs degree+1 control points and control points + degree + 1 knots")
            End If
            If _weights.Length <> 0 AndAlso _weights.Length <> _ctrl.Length Then
                Throw New ArgumentException("NurbCurve2d: one weight per control point")
            End If
        End Sub

        Public ReadOnly Property Degree As Integer
            Get
                Return _degree
            End Get
        End Property

        Public ReadOnly Property IsRational As Boolean
            Get
                Return _weights.Any(Function(w) Math.Abs(w - _weights(0)) > 0.000000000001)
            End Get
        End Property

        Public ReadOnly Property NumControlPoints As Integer
            Get
                Return _ctrl.Length
            End Get
        End Property

        Public Function GetControlPointAt(index As Integer) As Point2d
            Return _ctrl(index)
        End Function

        Public ReadOnly Property NumWeights As Integer
            Get
                Return _weights.Length
            End Get
        End Property

        Public Function GetWeightAt(index As Integer) As Double
            Return _weights(index)
        End Function

        ''' <summary>A copy of the knot values.</summary>
        Public ReadOnly Property Knots As DoubleCollection
            Get
                ' The host library returns the knots as a KnotCollection; this stub returns a
                ' DoubleCollection instead.
                Return New DoubleCollection(_knots)
            End Get
        End Property

        Friend Overrides ReadOnly Property LowerParam As Double
            Get
                Return _knots(_degree)
            End Get
        End Property

        Friend Overrides ReadOnly Property UpperParam As Double
            Get
                Return _knots(_ctrl.Length)
            End Get
        End Property

        Public Overrides Function EvaluatePoint(param As Double) As Point2d
            Dim p = _degree, n = _ctrl.Length
            Dim t = Math.Max(LowerParam, Math.Min(UpperParam, param))
            ' The knot span k with knots(k) <= t < knots(k+1), p <= k <= n-1.
            Dim k = p
            Do While k < n - 1 AndAlso _knots(k + 1) <= t
                k += 1
            Loop
            Dim dx(p), dy(p), dw(p) As Double
            For j As Integer = 0 To p
                Dim i = j + k - p
                Dim w = If(_weights.Length = 0, 1.0, _weights(i))
                dx(j) = _ctrl(i).X * w : dy(j) = _ctrl(i).Y * w : dw(j) = w
            Next
            For r As Integer = 1 To p
                For j As Integer = p To r Step -1
                    Dim i = j + k - p
                    Dim den = _knots(j + 1 + k - r) - _knots(i)
                    Dim alpha = If(den = 0, 0.0, (t - _knots(i)) / den)
                    dx(j) = (1 - alpha) * dx(j - 1) + alpha * dx(j)
                    dy(j) = (1 - alpha) * dy(j - 1) + alpha * dy(j)
                    dw(j) = (1 - alpha) * dw(j - 1) + alpha * dw(j)
                Next
            Next
            Return New Point2d(dx(p) / dw(p), dy(p) / dw(p))
        End Function

    End Class

End Namespace
