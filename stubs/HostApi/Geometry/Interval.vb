' Part of the host stand-in's geometry, written from the project's calls: the parameter range of a curve.

Namespace Autodesk.AutoCAD.Geometry

    Public Class Interval

        Private ReadOnly _lower As Double
        Private ReadOnly _upper As Double

        Friend Sub New(lower As Double, upper As Double)
            _lower = Math.Min(lower, upper)
            _upper = Math.Max(lower, upper)
        End Sub

        Public ReadOnly Property LowerBound As Double
            Get
                Return _lower
            End Get
        End Property

        Public ReadOnly Property UpperBound As Double
            Get
                Return _upper
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return _upper - _lower
            End Get
        End Property

    End Class

End Namespace
