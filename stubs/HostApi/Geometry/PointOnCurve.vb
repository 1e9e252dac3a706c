' Part of the host stand-in's geometry, written from the project's calls: a point of a curve together with its parameter.

Namespace Autodesk.AutoCAD.Geometry

    ''' <summary>
    ''' Both classes hold only a fixed point and parameter with no curve, unlike the host's, which
    ''' belong to a curve.
    ''' </summary>
    Public Class PointOnCurve2d

        Private ReadOnly _point As Point2d
        Private ReadOnly _parameter As Double

        Friend Sub New(point As Point2d, parameter As Double)
            _point = point
            _parameter = parameter
        End Sub

        Public ReadOnly Property Point As Point2d
            Get
                Return _point
            End Get
        End Property

        Friend ReadOnly Property Parameter As Double
            Get
                Return _parameter
            End Get
        End Property

    End Class

    Public Class PointOnCurve3d

        Private ReadOnly _point As Point3d
        Private ReadOnly _parameter As Double

        Friend Sub New(point As Point3d, parameter As Double)
            _point = point
            _parameter = parameter
        End Sub

        Public ReadOnly Property Point As Point3d
            Get
                Return _point
            End Get
        End Property

        Public Function GetPoint() As Point3d
            Return _point
        End Function

        Friend ReadOnly Property Parameter As Double
            Get
                Return _parameter
            End Get
        End Property

    End Class

End Namespace
