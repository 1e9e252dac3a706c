' Part of the host stand-in's geometry, written from the project's calls: how close points and vectors must be to count as equal.

Namespace Autodesk.AutoCAD.Geometry

    Public Structure Tolerance

        Private ReadOnly _equalVector As Double
        Private ReadOnly _equalPoint As Double

        Public Sub New(equalVector As Double, equalPoint As Double)
            _equalVector = equalVector
            _equalPoint = equalPoint
        End Sub

        ''' <summary>The tolerance used where none is given: 1e-10 for vectors and points.</summary>
        Public Shared ReadOnly Property [Global] As Tolerance
            Get
                Return New Tolerance(0.0000000001, 0.0000000001)
            End Get
        End Property

        Public ReadOnly Property EqualVector As Double
            Get
                Return _equalVector
            End Get
        End Property

        Public ReadOnly Property EqualPoint As Double
            Get
                Return _equalPoint
            End Get
        End Property

    End Structure

End Namespace
