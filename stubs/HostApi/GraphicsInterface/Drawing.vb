' Part of the host stand-in, written from the project's calls: what a jig draws its preview with (WorldDraw
' and its WorldGeometry) and the visual styles of a view. The host's display is not here: the geometry a
' jig draws is kept as the pieces it would show (under the model transforms pushed at the time), and
' nothing is put on screen.

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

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

    ''' <summary>The geometry a jig's preview is drawn with, in world coordinates.</summary>
    Public Class WorldGeometry

        Private ReadOnly _transforms As New Stack(Of Matrix3d)
        ''' <summary>The pieces drawn so far (each under the model transform in force when it was drawn).</summary>
        Friend ReadOnly Drawn As New List(Of CurveSeg)

        Friend Sub New()
        End Sub

        Friend ReadOnly Property ModelTransform As Matrix3d
            Get
                Return If(_transforms.Count = 0, Matrix3d.Identity, _transforms.Peek())
            End Get
        End Property

        Public Function PushModelTransform(matrix As Matrix3d) As Boolean
            _transforms.Push(ModelTransform.PostMultiplyBy(matrix))
            Return True
        End Function

        Public Function PopModelTransform() As Boolean
            If _transforms.Count > 0 Then _transforms.Pop()
            Return True
        End Function

        ''' <summary>Draws an entity as it is (it does not change); False: the drawing was not aborted.</summary>
        Public Function Draw(value As Entity) As Boolean
            If value Is Nothing Then Return False
            Dim c = CType(value.ScratchCopy(), Entity)
            c.TransformGeometry(ModelTransform)
            Drawn.AddRange(c.IntersectPieces())
            Return False
        End Function

        ''' <summary>Draws the closed polygon through the points.</summary>
        Public Function Polygon(points As Point3dCollection) As Boolean
            If points Is Nothing OrElse points.Count = 0 Then Return False
            Dim m = ModelTransform
            Dim pts = points.Cast(Of Point3d)().Select(Function(p) p.TransformBy(m)).ToList()
            For i = 0 To pts.Count - 1
                Drawn.Add(CurveSeg.Line(pts(i), pts((i + 1) Mod pts.Count)))
            Next
            Return False
        End Function
    End Class

    Public Class WorldDraw
        Private ReadOnly _geometry As New WorldGeometry()

        Friend Sub New()
        End Sub

        Public ReadOnly Property Geometry As WorldGeometry
            Get
                Return _geometry
            End Get
        End Property
    End Class

End Namespace
