' Part of the host stand-in, written from the project's calls: the parts a material is described with
' (colours, maps, image textures, mappers) in the host's graphics namespace. They are plain records of
' what is given; nothing is rendered here.

Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.GraphicsInterface

    Public Enum Method
        Inherit = 0
        Override = 1
    End Enum

    Public Enum Source
        File = 1
    End Enum

    Public Enum Projection
        Planar = 1
    End Enum

    Public Enum Tiling
        Tile = 1
    End Enum

    Public Enum AutoTransform
        InheritAutoTransform = 0
        None = 1
    End Enum

    ''' <summary>
    ''' The settings sit in Friend read-only fields set once by the constructor and readable only
    ''' inside this assembly, whereas the host's class exposes them as public properties; Mapper,
    ''' MaterialMap and the two component classes below are built the same way.
    ''' </summary>
    Public NotInheritable Class MaterialColor
        Friend ReadOnly ColorMethod As Method
        Friend ReadOnly Factor As Double
        Friend ReadOnly Color As EntityColor

        ''' <summary>A colour that inherits the object's own.</summary>
        Public Sub New()
            Me.New(Method.Inherit, 1.0, New EntityColor())
        End Sub

        Public Sub New(method As Method, factor As Double, color As EntityColor)
            ColorMethod = method
            Me.Factor = factor
            Me.Color = color
        End Sub
    End Class

    Public MustInherit Class MaterialTexture
        Friend Sub New()
        End Sub
    End Class

    Public NotInheritable Class ImageFileTexture
        Inherits MaterialTexture

        Public Sub New()
        End Sub

        Public Property SourceFileName As String = ""
    End Class

    Public NotInheritable Class Mapper
        Friend ReadOnly Projection As Projection
        Friend ReadOnly UTiling As Tiling
        Friend ReadOnly VTiling As Tiling
        Friend ReadOnly AutoTransform As AutoTransform
        Friend ReadOnly Transform As Matrix3d

        Public Sub New(projection As Projection, uTiling As Tiling, vTiling As Tiling, autoTransform As AutoTransform, transform As Matrix3d)
            Me.Projection = projection
            Me.UTiling = uTiling
            Me.VTiling = vTiling
            Me.AutoTransform = autoTransform
            Me.Transform = transform
        End Sub
    End Class

    Public NotInheritable Class MaterialMap
        Friend ReadOnly MapSource As Source
        Friend ReadOnly Texture As MaterialTexture
        Friend ReadOnly BlendFactor As Double
        Friend ReadOnly Mapper As Mapper

        Public Sub New(source As Source, texture As MaterialTexture, blendFactor As Double, mapper As Mapper)
            MapSource = source
            Me.Texture = texture
            Me.BlendFactor = blendFactor
            Me.Mapper = mapper
        End Sub

        ''' <summary>The image file of the map's texture ("" for none).</summary>
        Friend ReadOnly Property FileName As String
            Get
                Dim t = TryCast(Texture, ImageFileTexture)
                Return If(t Is Nothing, "", t.SourceFileName)
            End Get
        End Property
    End Class

    Public NotInheritable Class MaterialDiffuseComponent
        Friend ReadOnly Color As MaterialColor
        Friend ReadOnly Map As MaterialMap

        Public Sub New(color As MaterialColor, map As MaterialMap)
            Me.Color = color
            Me.Map = map
        End Sub
    End Class

    Public NotInheritable Class MaterialSpecularComponent
        Friend ReadOnly Color As MaterialColor
        Friend ReadOnly Map As MaterialMap
        Friend ReadOnly Gloss As Double

        Public Sub New(color As MaterialColor, map As MaterialMap, gloss As Double)
            Me.Color = color
            Me.Map = map
            Me.Gloss = gloss
        End Sub
    End Class

End Namespace
