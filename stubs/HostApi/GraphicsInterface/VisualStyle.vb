' Part of the host stand-in, written from the project's calls: the visual styles of a view (a plain record
' of the style's type; see GraphicsSystem for what a view draws).

Namespace Autodesk.AutoCAD.GraphicsInterface

    Public Enum VisualStyleType
        Flat = 0
        FlatWithEdges = 1
        Gouraud = 2
        GouraudWithEdges = 3
        Wireframe2D = 4
        Wireframe3D = 5
    End Enum

    Public Class VisualStyle
        Public Sub New()
            Me.New(VisualStyleType.Wireframe2D)
        End Sub

        Public Sub New(type As VisualStyleType)
            Me.Type = type
        End Sub

        Public Property Type As VisualStyleType
    End Class

End Namespace
