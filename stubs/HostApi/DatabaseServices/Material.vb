' Part of the host stand-in, written from the project's calls: materials, kept in the drawing's material
' dictionary (created when the drawing is first asked for it). A material is a plain record of what is set:
' LIST and the drawing file show its diffuse and specular colours (r,g,b), the gloss, the refraction index,
' mode, reflectivity, illumination model and the image files of its maps, and read them back:
'   Material Owner=1F Key=Wood Name=Wood DiffuseColor=200,150,100 SpecularColor=200,150,100 Gloss=0.5 DiffuseMap=wood.jpg

Imports System.Globalization
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry
Imports AcGi = Autodesk.AutoCAD.GraphicsInterface

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>
    ''' Materials hold colours, maps, refraction, mode, reflectivity and illumination in memory as
    ''' they are set, but when saved to the drawing file, a colour keeps only its r,g,b and a map
    ''' keeps only its file name. So the colour's method and factor, and a map's blend and mapper,
    ''' come back from the file in a fixed form. In the host, a saved material keeps whatever was
    ''' set.
    ''' </summary>
    Public Class Material
        Inherits DBObject

        Private _name As String = ""
        Private _diffuse As AcGi.MaterialDiffuseComponent
        Private _specular As AcGi.MaterialSpecularComponent
        Private _bump As AcGi.MaterialMap

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "MATERIAL"
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                AssertWrite()
                _name = If(value, "")
            End Set
        End Property

        Public Property Diffuse As AcGi.MaterialDiffuseComponent
            Get
                Return _diffuse
            End Get
            Set(value As AcGi.MaterialDiffuseComponent)
                AssertWrite()
                _diffuse = value
            End Set
        End Property

        Public Property Specular As AcGi.MaterialSpecularComponent
            Get
                Return _specular
            End Get
            Set(value As AcGi.MaterialSpecularComponent)
                AssertWrite()
                _specular = value
            End Set
        End Property

        Public Property Bump As AcGi.MaterialMap
            Get
                Return _bump
            End Get
            Set(value As AcGi.MaterialMap)
                AssertWrite()
                _bump = value
            End Set
        End Property

        Private _refraction As AcGi.MaterialRefractionComponent
        Private _mode As AcGi.Mode = AcGi.Mode.Realistic
        Private _reflectivity As Double
        Private _illumination As AcGi.IlluminationModel = AcGi.IlluminationModel.BlinnShader

        Public Property Refraction As AcGi.MaterialRefractionComponent
            Get
                Return _refraction
            End Get
            Set(value As AcGi.MaterialRefractionComponent)
                AssertWrite()
                _refraction = value
            End Set
        End Property

        Public Property Mode As AcGi.Mode
            Get
                Return _mode
            End Get
            Set(value As AcGi.Mode)
                AssertWrite()
                _mode = value
            End Set
        End Property

        Public Property Reflectivity As Double
            Get
                Return _reflectivity
            End Get
            Set(value As Double)
                AssertWrite()
                _reflectivity = value
            End Set
        End Property

        Public Property IlluminationModel As AcGi.IlluminationModel
            Get
                Return _illumination
            End Get
            Set(value As AcGi.IlluminationModel)
                AssertWrite()
                _illumination = value
            End Set
        End Property

        ' ---- the record in the drawing file ----

        Private Shared Function ColorText(c As AcGi.MaterialColor) As String
            If c Is Nothing OrElse c.ColorMethod = AcGi.Method.Inherit Then Return ""
            Return c.Color.Red & "," & c.Color.Green & "," & c.Color.Blue
        End Function

        Private Shared Function ParseColor(text As String) As AcGi.MaterialColor
            If String.IsNullOrEmpty(text) Then Return Nothing
            Dim n = text.Split(","c).Select(Function(x) Integer.Parse(x.Trim(), CultureInfo.InvariantCulture)).ToArray()
            ' A colour read back from the file is always Override with a factor of 1, whatever
            ' method and factor it had when it was written.
            Return New AcGi.MaterialColor(AcGi.Method.Override, 1.0, New EntityColor(CByte(n(0)), CByte(n(1)), CByte(n(2))))
        End Function

        Private Shared Function FileMap(fileName As String) As AcGi.MaterialMap
            If String.IsNullOrEmpty(fileName) Then Return Nothing
            Dim t As New AcGi.ImageFileTexture With {.SourceFileName = fileName}
            ' A map read back from the file always gets a blend of 1 and a planar, tiled mapper
            ' with the identity transform, whatever it had before it was saved.
            Return New AcGi.MaterialMap(AcGi.Source.File, t, 1.0, New AcGi.Mapper(AcGi.Projection.Planar, AcGi.Tiling.Tile, AcGi.Tiling.Tile, AcGi.AutoTransform.None, Matrix3d.Identity))
        End Function

        <Saved>
        Friend Property DiffuseColor As String
            Get
                Return If(_diffuse Is Nothing, "", ColorText(_diffuse.Color))
            End Get
            Set(value As String)
                AssertWrite()
                _diffuse = New AcGi.MaterialDiffuseComponent(ParseColor(value), If(_diffuse Is Nothing, Nothing, _diffuse.Map))
            End Set
        End Property

        <Saved>
        Friend Property DiffuseMap As String
            Get
                Return If(_diffuse Is Nothing OrElse _diffuse.Map Is Nothing, "", _diffuse.Map.FileName)
            End Get
            Set(value As String)
                AssertWrite()
                _diffuse = New AcGi.MaterialDiffuseComponent(If(_diffuse Is Nothing, Nothing, _diffuse.Color), FileMap(value))
            End Set
        End Property

        <Saved>
        Friend Property SpecularColor As String
            Get
                Return If(_specular Is Nothing, "", ColorText(_specular.Color))
            End Get
            Set(value As String)
                AssertWrite()
                _specular = New AcGi.MaterialSpecularComponent(ParseColor(value), If(_specular Is Nothing, Nothing, _specular.Map), If(_specular Is Nothing, 0, _specular.Gloss))
            End Set
        End Property

        <Saved>
        Friend Property Gloss As Double
            Get
                Return If(_specular Is Nothing, 0, _specular.Gloss)
            End Get
            Set(value As Double)
                AssertWrite()
                _specular = New AcGi.MaterialSpecularComponent(If(_specular Is Nothing, Nothing, _specular.Color), If(_specular Is Nothing, Nothing, _specular.Map), value)
            End Set
        End Property

        <Saved>
        Friend Property SpecularMap As String
            Get
                Return If(_specular Is Nothing OrElse _specular.Map Is Nothing, "", _specular.Map.FileName)
            End Get
            Set(value As String)
                AssertWrite()
                _specular = New AcGi.MaterialSpecularComponent(If(_specular Is Nothing, Nothing, _specular.Color), FileMap(value), If(_specular Is Nothing, 0, _specular.Gloss))
            End Set
        End Property

        <Saved>
        Friend Property RefractionIndex As Double
            Get
                Return If(_refraction Is Nothing, 0, _refraction.Index)
            End Get
            Set(value As Double)
                AssertWrite()
                _refraction = New AcGi.MaterialRefractionComponent(value, If(_refraction Is Nothing, Nothing, _refraction.Map))
            End Set
        End Property

        <Saved>
        Friend Property RefractionMap As String
            Get
                Return If(_refraction Is Nothing OrElse _refraction.Map Is Nothing, "", _refraction.Map.FileName)
            End Get
            Set(value As String)
                AssertWrite()
                _refraction = New AcGi.MaterialRefractionComponent(If(_refraction Is Nothing, 0, _refraction.Index), FileMap(value))
            End Set
        End Property

        <Saved>
        Friend Property BumpMap As String
            Get
                Return If(_bump Is Nothing, "", _bump.FileName)
            End Get
            Set(value As String)
                AssertWrite()
                _bump = FileMap(value)
            End Set
        End Property
    End Class

End Namespace
