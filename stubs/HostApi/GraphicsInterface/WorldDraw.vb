' Part of the host stand-in, written from the project's calls: what a jig draws its graphics into. Drawing
' on screen is the host's own machinery: here nothing is shown, and drawing always goes on.

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.GraphicsInterface

    Public Class WorldGeometry

        Friend Sub New()
        End Sub

        ' The model transforms pushed (the last one in force); what is drawn would be shown under it.
        Private ReadOnly _transforms As New Stack(Of Matrix3d)

        Public Function PushModelTransform(matrix As Matrix3d) As Boolean
            _transforms.Push(If(_transforms.Count = 0, matrix, _transforms.Peek().PostMultiplyBy(matrix)))
            Return True
        End Function

        Public Function PopModelTransform() As Boolean
            If _transforms.Count = 0 Then Throw New InvalidOperationException("no model transform to pop")
            _transforms.Pop()
            Return True
        End Function

        ''' <summary>Draws the closed polygon through the points (nothing is shown here); False: drawing is not aborted.</summary>
        Public Function Polygon(points As Point3dCollection) As Boolean
            If points Is Nothing Then Throw New ArgumentNullException(NameOf(points))
            Return False
        End Function

        ''' <summary>Draws the entity (nothing is shown here); False: drawing is not aborted.</summary>
        Public Function Draw(value As Entity) As Boolean
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            Return False
        End Function
    End Class

    Public Class WorldDraw

        Friend Sub New()
            Geometry = New WorldGeometry()
        End Sub

        Public ReadOnly Property Geometry As WorldGeometry
    End Class

End Namespace
