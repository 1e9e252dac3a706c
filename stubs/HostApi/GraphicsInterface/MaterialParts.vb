' Part of the host stand-in, written from the project's calls: more parts a material is described with
' (its refraction, its mode and illumination model). Plain records of what is given; nothing is rendered
' with them.

Namespace Autodesk.AutoCAD.GraphicsInterface

    Public Enum Mode
        Realistic = 0
        Advanced = 1
    End Enum

    Public Enum IlluminationModel
        BlinnShader = 0
        MetalShader = 1
    End Enum

    Public NotInheritable Class MaterialRefractionComponent
        Friend ReadOnly Index As Double
        Friend ReadOnly Map As MaterialMap

        Public Sub New(index As Double, map As MaterialMap)
            Me.Index = index
            Me.Map = map
        End Sub
    End Class

End Namespace
