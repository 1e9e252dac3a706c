' Part of the host stand-in, written from the project's calls: drawing units (INSUNITS, UNITMODE, a
' block's units), the point display mode PDMODE, writing entities out to another drawing (Wblock), the
' model space lookup of SymbolUtilityServices and the size and font of a text style. All are kept in the
' drawing model and written with the drawing; the header values are system variables of the drawing
' (Application.GetSystemVariable and the COM GetVariable/SetVariable read and set them).

Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>Drawing units (the numbers of INSUNITS: 0 unitless, 4 millimetres, 6 metres …).</summary>
    Public Enum UnitsValue
        Undefined = 0
        Inches = 1
        Feet = 2
        Miles = 3
        Millimeters = 4
        Centimeters = 5
        Meters = 6
        Kilometers = 7
    End Enum

    Partial Public NotInheritable Class Database

        Private _insunits As UnitsValue
        Private _unitmode As Integer
        Private _pdmode As Integer

        ''' <summary>The units of the drawing's blocks and of drawings inserted into it (INSUNITS).</summary>
        Public Property Insunits As UnitsValue
            Get
                Return _insunits
            End Get
            Set(value As UnitsValue)
                _insunits = value
            End Set
        End Property

        ''' <summary>How units are shown (UNITMODE).</summary>
        Public Property Unitmode As Integer
            Get
                Return _unitmode
            End Get
            Set(value As Integer)
                _unitmode = value
            End Set
        End Property

        ''' <summary>How points are drawn (PDMODE).</summary>
        Public Property Pdmode As Integer
            Get
                Return _pdmode
            End Get
            Set(value As Integer)
                _pdmode = value
            End Set
        End Property

        ''' <summary>
        ''' Copies the entities (with the records they use) into the model space of the output drawing, whose
        ''' base point (INSBASE) becomes basePoint; the entities keep their coordinates.
        ''' </summary>
        Public Sub Wblock(outputDatabase As Database, outObjIds As ObjectIdCollection, basePoint As Point3d, cloning As DuplicateRecordCloning)
            If outputDatabase Is Nothing Then Throw New ArgumentNullException(NameOf(outputDatabase))
            If outObjIds Is Nothing Then Throw New ArgumentNullException(NameOf(outObjIds))
            Dim ms = outputDatabase.Block(BlockTableRecord.ModelSpace)
            If ms Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NotApplicable, "the output drawing has no model space")
            Dim copier As New DatabaseCopier(Me, outputDatabase)
            For Each id As ObjectId In outObjIds
                If id.Database IsNot Me Then Throw New Runtime.Exception(ErrorStatus.WrongDatabase, "an entity of another drawing")
                Dim e = TryCast(Find(id.HandleValue), Entity)
                If e Is Nothing Then Throw New Runtime.Exception(ErrorStatus.WrongObjectType, "not an entity")
                copier.CopyEntity(e, ms)
            Next
            outputDatabase.Insbase = basePoint
        End Sub
    End Class

    Partial Public NotInheritable Class BlockTableRecord

        Private _units As UnitsValue

        ''' <summary>The units the block is drawn in.</summary>
        Public Property Units As UnitsValue
            Get
                Return _units
            End Get
            Set(value As UnitsValue)
                AssertWrite()
                _units = value
            End Set
        End Property
    End Class

    Public NotInheritable Class SymbolUtilityServices
        Private Sub New()
        End Sub

        Public Shared Function GetBlockModelSpaceId(db As Database) As ObjectId
            If db Is Nothing Then Throw New ArgumentNullException(NameOf(db))
            Dim ms = db.Block(BlockTableRecord.ModelSpace)
            Return If(ms Is Nothing, ObjectId.Null, ms.ObjectId)
        End Function
    End Class

    Partial Public NotInheritable Class TextStyleTableRecord

        Private _textSize As Double
        Private _font As New GraphicsInterface.FontDescriptor("", False, False, 0, 0)

        ''' <summary>The fixed height of the style's texts (0: each text has its own).</summary>
        Public Property TextSize As Double
            Get
                Return _textSize
            End Get
            Set(value As Double)
                AssertWrite()
                _textSize = value
            End Set
        End Property

        Public Property Font As GraphicsInterface.FontDescriptor
            Get
                Return _font
            End Get
            Set(value As GraphicsInterface.FontDescriptor)
                AssertWrite()
                _font = value
            End Set
        End Property

        ''' <summary>The font's typeface in the drawing file.</summary>
        <Saved("Typeface")>
        Friend Property TypefaceText As String
            Get
                Return _font.TypeFace
            End Get
            Set(value As String)
                AssertWrite()
                _font = New GraphicsInterface.FontDescriptor(If(value, ""), _font.Bold, _font.Italic, _font.CharacterSet, _font.PitchAndFamily)
            End Set
        End Property
    End Class

End Namespace

Namespace Autodesk.AutoCAD.GraphicsInterface

    ''' <summary>A TrueType font as a text style names it (a plain record; the stand-in has no fonts).</summary>
    Public Structure FontDescriptor
        Public Sub New(typeFace As String, bold As Boolean, italic As Boolean, characterSet As Integer, pitchAndFamily As Integer)
            Me.TypeFace = typeFace
            Me.Bold = bold
            Me.Italic = italic
            Me.CharacterSet = characterSet
            Me.PitchAndFamily = pitchAndFamily
        End Sub

        Public ReadOnly Property TypeFace As String
        Public ReadOnly Property Bold As Boolean
        Public ReadOnly Property Italic As Boolean
        Public ReadOnly Property CharacterSet As Integer
        Public ReadOnly Property PitchAndFamily As Integer
    End Structure

End Namespace
