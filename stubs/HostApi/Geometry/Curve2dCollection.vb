' Part of the host stand-in's geometry, written from the project's calls: an ordered, growable list of plane curves (for instance the edges of a hatch loop).

Namespace Autodesk.AutoCAD.Geometry

    Public Class Curve2dCollection
        Inherits GeometryCollection(Of Curve2d)

        Public Sub New()
        End Sub

        Public Sub New(capacity As Integer)
            MyBase.New(capacity)
        End Sub

        Public Sub New(values As Curve2d())
            MyBase.New(values)
        End Sub

    End Class

End Namespace
