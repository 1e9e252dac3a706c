' Part of the host stand-in's geometry, written from the project's calls: an ordered, growable list of numbers.

Namespace Autodesk.AutoCAD.Geometry

    Public Class DoubleCollection
        Inherits GeometryCollection(Of Double)

        Public Sub New()
        End Sub

        Public Sub New(capacity As Integer)
            MyBase.New(capacity)
        End Sub

        Public Sub New(values As Double())
            MyBase.New(values)
        End Sub

    End Class

End Namespace
