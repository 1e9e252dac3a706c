' Part of the host stand-in's geometry, written from the project's calls: an ordered, growable list of points in the plane.

Namespace Autodesk.AutoCAD.Geometry

    Public Class Point2dCollection
        Inherits GeometryCollection(Of Point2d)

        Public Sub New()
        End Sub

        Public Sub New(capacity As Integer)
            MyBase.New(capacity)
        End Sub

        Public Sub New(values As Point2d())
            MyBase.New(values)
        End Sub

    End Class

End Namespace
