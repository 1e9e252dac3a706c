' Part of the host stand-in's geometry, written from the project's calls: an ordered, growable list of whole numbers.

Namespace Autodesk.AutoCAD.Geometry

    Public Class IntegerCollection
        Inherits GeometryCollection(Of Integer)

        Public Sub New()
        End Sub

        Public Sub New(capacity As Integer)
            MyBase.New(capacity)
        End Sub

        Public Sub New(values As Integer())
            MyBase.New(values)
        End Sub

    End Class

End Namespace
