' Part of the host stand-in, written from the project's calls: what a jig draws its graphics into. Drawing
' on screen is the host's own machinery: here nothing is shown, and drawing always goes on.

Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.GraphicsInterface

    Public Class WorldGeometry

        Friend Sub New()
        End Sub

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
