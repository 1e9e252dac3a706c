' Part of the host stand-in's geometry, written from the project's calls: an ordered, growable list of points in space.

Namespace Autodesk.AutoCAD.Geometry

    Public Class Point3dCollection
        Inherits GeometryCollection(Of Point3d)
        Implements IDisposable

        Public Sub New()
        End Sub

        Public Sub New(capacity As Integer)
            MyBase.New(capacity)
        End Sub

        Public Sub New(values As Point3d())
            MyBase.New(values)
        End Sub

        ''' <summary>Nothing to free in the stand-in: the points are plain values.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
