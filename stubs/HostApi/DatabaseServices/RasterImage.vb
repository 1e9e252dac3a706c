' Part of the host stand-in, written from the project's calls: raster images. An image definition
' (RasterImageDef, kept in the drawing's image dictionary ACAD_IMAGE_DICT) names an image file; Load reads
' the file's size in pixels. A raster image (RasterImage) shows a definition in a parallelogram: its
' Orientation (origin at the lower left corner, U along the bottom edge, V along the left edge, the edges'
' lengths being Width and Height). A new image placed on a definition starts as one drawing unit per pixel.
' AssociateRasterDef links the image to its definition (the definition then counts the image among its
' references). Nothing is shown on screen.

Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Class RasterImageDef
        Inherits DBObject

        Private _sourceFileName As String = ""
        Private _width As Integer
        Private _height As Integer
        Private _loaded As Boolean

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "IMAGEDEF"
            End Get
        End Property

        Public Sub New()
        End Sub

        ''' <summary>The image file as given.</summary>
        Public Property SourceFileName As String
            Get
                Return _sourceFileName
            End Get
            Set(value As String)
                AssertWrite()
                _sourceFileName = If(value, "")
                _loaded = False
            End Set
        End Property

        ''' <summary>The file the image is read from: the source file's full path.</summary>
        Public ReadOnly Property ActiveFileName As String
            Get
                If _sourceFileName.Length = 0 Then Return ""
                Return IO.Path.GetFullPath(_sourceFileName)
            End Get
        End Property

        Public ReadOnly Property IsLoaded As Boolean
            Get
                Return _loaded
            End Get
        End Property

        ''' <summary>The image's size in pixels (read by Load; 0 before).</summary>
        Public ReadOnly Property Size As Vector2d
            Get
                Return New Vector2d(_width, _height)
            End Get
        End Property

        <Saved("PixelWidth")>
        Friend Property PixelWidth As Integer
            Get
                Return _width
            End Get
            Set(value As Integer)
                AssertWrite()
                _width = value
            End Set
        End Property

        <Saved("PixelHeight")>
        Friend Property PixelHeight As Integer
            Get
                Return _height
            End Get
            Set(value As Integer)
                AssertWrite()
                _height = value
            End Set
        End Property

        ''' <summary>Reads the image file's size.</summary>
        Public Sub Load()
            Dim file = ActiveFileName
            If file.Length = 0 OrElse Not IO.File.Exists(file) Then Throw New Runtime.Exception(ErrorStatus.FileNotFound, _sourceFileName)
            AssertWrite()
            Using img = System.Drawing.Image.FromFile(file)
                _width = img.Width
                _height = img.Height
            End Using
            _loaded = True
        End Sub

        ''' <summary>The images in the drawing that are associated with this definition.</summary>
        Public ReadOnly Property NumberOfImages As Integer
            Get
                If Db Is Nothing Then Return 0
                Return Db.Objects.Values.OfType(Of RasterImage)().Count(Function(r) Not r.IsErasedOrOwnerErased AndAlso r.Associated AndAlso r.ImageDefId.HandleValue = HandleValue)
            End Get
        End Property

        ''' <summary>The drawing's image dictionary (ACAD_IMAGE_DICT of the named objects dictionary), Null while there is none.</summary>
        Public Shared Function GetImageDictionary(database As Database) As ObjectId
            If database Is Nothing Then Throw New ArgumentNullException(NameOf(database))
            Dim nod = database.NamedObjects()
            If nod Is Nothing OrElse Not nod.Contains("ACAD_IMAGE_DICT") Then Return ObjectId.Null
            Return nod.GetAt("ACAD_IMAGE_DICT")
        End Function

        ''' <summary>Makes the image dictionary (or returns the one there is).</summary>
        Public Shared Function CreateImageDictionary(database As Database) As ObjectId
            Dim id = GetImageDictionary(database)
            If Not id.IsNull Then Return id
            Dim nod = database.NamedObjects()
            nod.RecordForUndo()
            Dim d As New DBDictionary()
            d.MakeResident(database, nod)
            nod.AddChildOnLoad(d, "ACAD_IMAGE_DICT")
            Return d.ObjectId
        End Function
    End Class

    Public Class RasterImage
        Inherits Entity

        Private _def As Long
        Private _associated As Boolean
        Private _origin As Point3d
        Private _u As Vector3d
        Private _v As Vector3d
        Private _oriented As Boolean
        Private _showImage As Boolean = True
        Private _reactors As Boolean

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "IMAGE"
            End Get
        End Property

        Public Sub New()
        End Sub

        Private Function Definition() As RasterImageDef
            Dim d = If(Db, If(SourceDb, HostApplicationServices.WorkingDatabase))
            Return If(d Is Nothing, Nothing, TryCast(d.Find(_def), RasterImageDef))
        End Function

        <Saved("ImageDef")>
        Public Property ImageDefId As ObjectId
            Get
                If _def = 0 Then Return ObjectId.Null
                Return New ObjectId(If(Db, If(SourceDb, HostApplicationServices.WorkingDatabase)), _def)
            End Get
            Set(value As ObjectId)
                AssertWrite()
                Dim loading = Db IsNot Nothing AndAlso Db.Loading
                If Not value.IsNull AndAlso Not loading AndAlso Not TypeOf value.Database.Find(value.HandleValue) Is RasterImageDef Then Throw New Runtime.Exception(ErrorStatus.WrongObjectType, "not an image definition")
                _def = value.HandleValue
                If Db Is Nothing AndAlso Not value.IsNull Then SourceDb = value.Database
            End Set
        End Property

        Public Property ShowImage As Boolean
            Get
                Return _showImage
            End Get
            Set(value As Boolean)
                AssertWrite()
                _showImage = value
            End Set
        End Property

        ''' <summary>The corner, bottom and left edge; before it is set: the origin and one unit per pixel of the definition.</summary>
        <NotSaved>
        Public Property Orientation As CoordinateSystem3d
            Get
                If _oriented Then Return New CoordinateSystem3d(_origin, _u, _v)
                Dim d = Definition()
                Dim size = If(d Is Nothing, New Vector2d(0, 0), d.Size)
                Return New CoordinateSystem3d(Point3d.Origin, New Vector3d(size.X, 0, 0), New Vector3d(0, size.Y, 0))
            End Get
            Set(value As CoordinateSystem3d)
                AssertWrite()
                _origin = value.Origin
                _u = value.Xaxis
                _v = value.Yaxis
                _oriented = True
            End Set
        End Property

        Public ReadOnly Property Width As Double
            Get
                Return Orientation.Xaxis.Length
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return Orientation.Yaxis.Length
            End Get
        End Property

        <Saved("Origin")>
        Friend Property OriginSaved As Point3d
            Get
                Return Orientation.Origin
            End Get
            Set(value As Point3d)
                _origin = value
                _oriented = True
            End Set
        End Property

        <Saved("U")>
        Friend Property USaved As Vector3d
            Get
                Return Orientation.Xaxis
            End Get
            Set(value As Vector3d)
                _u = value
                _oriented = True
            End Set
        End Property

        <Saved("V")>
        Friend Property VSaved As Vector3d
            Get
                Return Orientation.Yaxis
            End Get
            Set(value As Vector3d)
                _v = value
                _oriented = True
            End Set
        End Property

        ''' <summary>Whether the image tells its definition of changes (kept only).</summary>
        Public Sub EnableReactors(enable As Boolean)
            AssertWrite()
            _reactors = enable
        End Sub

        ''' <summary>Whether the image is linked to its definition (AssociateRasterDef).</summary>
        <Saved("Associated")>
        Friend Property Associated As Boolean
            Get
                Return _associated
            End Get
            Set(value As Boolean)
                AssertWrite()
                _associated = value
            End Set
        End Property

        ''' <summary>Links the image to the definition (both must be in the same drawing; the definition open for write).</summary>
        Public Sub AssociateRasterDef(imageDef As RasterImageDef)
            If imageDef Is Nothing Then Throw New ArgumentNullException(NameOf(imageDef))
            If Db Is Nothing OrElse imageDef.Database IsNot Db Then Throw New Runtime.Exception(ErrorStatus.WrongDatabase, "the image and its definition must be in the same drawing")
            If Not imageDef.IsWriteEnabled Then Throw New Runtime.Exception(ErrorStatus.NotOpenForWrite)
            AssertWrite()
            _def = imageDef.HandleValue
            _associated = True
        End Sub

        ' ---- geometry ----

        Private Function Corners() As Point3d()
            Dim o = Orientation
            Return {o.Origin, o.Origin + o.Xaxis, o.Origin + o.Xaxis + o.Yaxis, o.Origin + o.Yaxis}
        End Function

        Friend Overrides Function TryGetExtents(ByRef ext As Extents3d) As Boolean
            ext = ExtentsOf(Corners())
            Return True
        End Function

        Friend Overrides Sub TransformGeometry(m As Matrix3d)
            Dim o = Orientation
            _origin = o.Origin.TransformBy(m)
            _u = o.Xaxis.TransformBy(m)
            _v = o.Yaxis.TransformBy(m)
            _oriented = True
        End Sub

        ''' <summary>The image's frame.</summary>
        Friend Overrides Function IntersectPieces() As List(Of CurveSeg)
            Dim c = Corners()
            Return Enumerable.Range(0, 4).Select(Function(i) CurveSeg.Line(c(i), c((i + 1) Mod 4))).ToList()
        End Function

        Friend Overrides Sub RemapHandles(map As Func(Of Long, Long))
            MyBase.RemapHandles(map)
            _def = map(_def)
        End Sub
    End Class

End Namespace
