' Part of the host stand-in's geometry, written from the project's calls: an unbounded straight line in the plane.

Namespace Autodesk.AutoCAD.Geometry

    Public Class Line2d

        Private ReadOnly _point As Point2d
        Private ReadOnly _direction As Vector2d

        ''' <summary>The line through both points, directed from the first to the second.</summary>
        Public Sub New(point1 As Point2d, point2 As Point2d)
            _point = point1
            _direction = point1.GetVectorTo(point2).GetNormal()
        End Sub

        ''' <summary>The unit direction of the line.</summary>
        Public ReadOnly Property Direction As Vector2d
            Get
                Return _direction
            End Get
        End Property

    End Class

End Namespace
