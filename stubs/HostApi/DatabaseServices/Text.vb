' Part of the host stand-in, written from the project's calls: single-line text (DBText), attribute
' definitions and attribute references (both DBText, as in the host), and multi-line text (MText).
' Text has no real font here: the stand-in font makes every character Height * WidthFactor wide and
' Height high, which is what the extents of a text are computed from.

Imports System.Text
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
        TextRight = 2
        TextAlign = 3
        TextMid = 4
        TextFit = 5
    End Enum

    Public Enum TextVerticalMode
        TextBase = 0
        TextBottom = 1
        TextVerticalMid = 2
        TextTop = 3
    End Enum

    Public Class DBText
        Inherits Entity

        Private _text As String = ""
        Private _position As Point3d
        Private _alignment As Point3d
        Private _height As Double = 2.5
        Private _rotation As Double
        Private _widthFactor As Double = 1
        Private _hmode As TextHorizontalMode = TextHorizontalMode.TextLeft
        Private _vmode As TextVerticalMode = TextVerticalMode.TextBase
        Private _style As Long
        Private _normal As New Vector3d(0, 0, 1)

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "TEXT"
            End Get
        End Property

        Public Property TextString As String
            Get
                Return _text
            End Get
            Set(value As String)
                AssertWrite()
                _text = If(value, "")
            End Set
        End Property

        ''' <summary>The insertion point: the left end of the base line.</summary>
        Public Property Position As Point3d
            Get
                Return _position
            End Get
            Set(value As Point3d)
                AssertWrite()
                _position = value
            End Set
        End Property

        ''' <summary>The point the text is aligned to when it is not left-aligned.</summary>
        Public Property AlignmentPoint As Point3d
            Get
                Return _alignment
            End Get
            Set(value As Point3d)
                AssertWrite()
                _alignment = value
            End Set
        End Property

        Public Property Height As Double
            Get
                Return _height
            End Get
            Set(value As Double)
                AssertWrite()
                _height = value
            End Set
        End Property

        Public Property Rotation As Double
            Get
                Return _rotation
            End Get
            Set(value As Double)
                AssertWrite()
                _rotation = NormalizeAngle(value)
            End Set
        End Property

        Public Property WidthFactor As Double
            Get
                Return _widthFactor
            End Get
            Set(value As Double)
                AssertWrite()
                _widthFactor = value
            End Set
        End Property

        Public Property HorizontalMode As TextHorizontalMode
            Get
                Return _hmode
            End Get
            Set(value As TextHorizontalMode)
                AssertWrite()
                _hmode = value
            End Set
        End Property

        Public Property VerticalMode As TextVerticalMode
            Get
                Return _vmode
            End Get
            Set(value As TextVerticalMode)
                AssertWrite()
                _vmode = value
            End Set
        End Property

        Public Property Normal As Vector3d
            Get
                Return _normal
            End Get
            Set(value As Vector3d)
                AssertWrite()
                _normal = value
            End Set
        End Property

        <NotSaved>
        Public Property TextStyleId As ObjectId
            Get
                If _style = 0 Then Return ObjectId.Null
                Return New ObjectId(If(Db, If(SourceDb, HostApplicationServices.WorkingDatabase)), _style)
            End Get
            Set(value As ObjectId)
                AssertWrite()
                _style = value.HandleValue
            End Set
        End Property

        Public Property TextStyleName As String
            Get
                Dim d = If(Db, If(SourceDb, HostApplicationServices.WorkingDatabase))
                Dim rec = If(d Is Nothing OrElse _style = 0, Nothing, TryCast(d.Find(_style), SymbolTableRecord))
                Return If(rec Is Nothing, "", rec.Name)
            End Get
            Set(value As String)
                AssertWrite()
                Dim d = If(Db, If(SourceDb, HostApplicationServices.WorkingDatabase))
                If d Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NotInDatabase)
                Dim rec = CType(d.Find(d.TextStyleTableId.HandleValue), SymbolTable).FindRecord(value)
                If rec Is Nothing Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound, "text style " & value)
                _style = rec.HandleValue
            End Set
        End Property

        Friend Overrides Sub TakeDatabaseDefaults(db As Database)
            MyBase.TakeDatabaseDefaults(db)
            ' The fallback is always the record named Standard. The host's SetDatabaseDefaults
            ' gives the text the drawing's current text style instead.
            If _style = 0 OrElse Not TypeOf db.Find(_style) Is TextStyleTableRecord Then
                Dim st = CType(db.Find(db.TextStyleTableId.HandleValue), SymbolTable).FindRecord("Standard")
                If st IsNot Nothing Then _style = st.HandleValue
            End If
        End Sub

        ''' <summary>The four corners of the text box in the stand-in font.</summary>
        Friend Function BoxCorners() As Point3d()
            ' The box always starts at Position and ignores HorizontalMode, VerticalMode and
            ' AlignmentPoint. In the host, text that is not left-aligned on its base line is
            ' placed from AlignmentPoint, with Position derived from it.
            Dim w = _text.Length * _height * _widthFactor
            Dim c = Math.Cos(_rotation), s = Math.Sin(_rotation)
            Dim ux As New Vector3d(c * w, s * w, 0)
            Dim uy As New Vector3d(-s * _height, c * _height, 0)
            Return {_position, _position + ux, _position + ux + uy, _position + uy}
        End Function

        Friend Overrides Function TryGetExtents(ByRef ext As Extents3d) As Boolean
            If _text.Length = 0 Then Return False
            ext = ExtentsOf(BoxCorners())
            Return True
        End Function

        Friend Overrides Sub TransformGeometry(m As Matrix3d)
            ' Here a scale that differs along and across the text is folded into the width factor,
            ' and Normal is left unchanged. The host refuses to scale text non-uniformly and turns
            ' the normal with the matrix.
            Dim along = ScaleAlong(m, _rotation)
            Dim across = ScaleAcross(m, _rotation)
            _position = _position.TransformBy(m)
            _alignment = _alignment.TransformBy(m)
            _rotation = TransformAngle(m, _rotation)
            _height *= across
            If across <> 0 Then _widthFactor *= along / across
        End Sub

        ''' <summary>Copies the text properties (not the geometry owner or handle) from another text.</summary>
        Friend Sub CopyTextFrom(t As DBText)
            _text = t._text : _position = t._position : _alignment = t._alignment
            _height = t._height : _rotation = t._rotation : _widthFactor = t._widthFactor
            _hmode = t._hmode : _vmode = t._vmode : _normal = t._normal
            If t.Db Is Db OrElse Db Is Nothing Then _style = t._style
        End Sub
    End Class

    Public Class AttributeDefinition
        Inherits DBText

        Private _tag As String = ""
        Private _prompt As String = ""
        Private _invisible As Boolean
        Private _constant As Boolean

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTDEF"
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(position As Point3d, text As String, tag As String, prompt As String, style As ObjectId)
            Me.Position = position
            TextString = text
            _tag = tag
            _prompt = prompt
            If Not style.IsNull Then TextStyleId = style
        End Sub

        Public Property Tag As String
            Get
                Return _tag
            End Get
            Set(value As String)
                AssertWrite()
                _tag = value
            End Set
        End Property

        Public Property Prompt As String
            Get
                Return _prompt
            End Get
            Set(value As String)
                AssertWrite()
                _prompt = value
            End Set
        End Property

        Public Property Invisible As Boolean
            Get
                Return _invisible
            End Get
            Set(value As Boolean)
                AssertWrite()
                _invisible = value
            End Set
        End Property

        <Saved>
        Public Property Constant As Boolean
            Get
                Return _constant
            End Get
            Set(value As Boolean)
                AssertWrite()
                _constant = value
            End Set
        End Property
    End Class

    Public Class AttributeReference
        Inherits DBText

        Private _tag As String = ""
        Private _invisible As Boolean

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTRIB"
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(position As Point3d, text As String, tag As String, style As ObjectId)
            Me.Position = position
            TextString = text
            _tag = tag
            If Not style.IsNull Then TextStyleId = style
        End Sub

        Public Property Tag As String
            Get
                Return _tag
            End Get
            Set(value As String)
                AssertWrite()
                _tag = value
            End Set
        End Property

        Public Property Invisible As Boolean
            Get
                Return _invisible
            End Get
            Set(value As Boolean)
                AssertWrite()
                _invisible = value
            End Set
        End Property

        ''' <summary>Takes tag, default text and text properties of the definition, placed by the reference's transform.</summary>
        Public Sub SetAttributeFromBlock(attributeDefinition As AttributeDefinition, blockTransform As Matrix3d)
            If attributeDefinition Is Nothing Then Throw New ArgumentNullException(NameOf(attributeDefinition))
            AssertWrite()
            CopyTextFrom(attributeDefinition)
            _tag = attributeDefinition.Tag
            _invisible = attributeDefinition.Invisible
            If attributeDefinition.Database Is Db OrElse Db Is Nothing Then
                If Not attributeDefinition.LayerId.IsNull Then LayerId = attributeDefinition.LayerId
            End If
            Color = attributeDefinition.Color
            LineWeight = attributeDefinition.LineWeight
            TransformGeometry(blockTransform)
        End Sub
    End Class

    ''' <summary>Multi-line text; its contents keep the format codes, Text gives the plain text.</summary>
    Public Class MText
        Inherits Entity

        Private _contents As String = ""
        Private _location As Point3d
        Private _height As Double = 2.5
        Private _rotation As Double

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "MTEXT"
            End Get
        End Property

        ''' <summary>
        ''' Contents, Location, TextHeight and Rotation are Friend in this stub, whereas the host's
        ''' MText exposes them as public properties.
        ''' </summary>
        <Saved>
        Friend Property Contents As String
            Get
                Return _contents
            End Get
            Set(value As String)
                AssertWrite()
                _contents = If(value, "")
            End Set
        End Property

        ''' <summary>The contents without format codes; paragraph breaks become line breaks.</summary>
        Public ReadOnly Property Text As String
            Get
                Return StripFormat(_contents)
            End Get
        End Property

        ''' <summary>The top left corner of the text.</summary>
        <Saved>
        Friend Property Location As Point3d
            Get
                Return _location
            End Get
            Set(value As Point3d)
                AssertWrite()
                _location = value
            End Set
        End Property

        <Saved>
        Friend Property TextHeight As Double
            Get
                Return _height
            End Get
            Set(value As Double)
                AssertWrite()
                _height = value
            End Set
        End Property

        <Saved>
        Friend Property Rotation As Double
            Get
                Return _rotation
            End Get
            Set(value As Double)
                AssertWrite()
                _rotation = NormalizeAngle(value)
            End Set
        End Property

        ''' <summary>
        ''' The box assumes no wrapping and a top-left attachment, with each character Height wide.
        ''' The host wraps lines at the MText's width when one is set, and places the box by its
        ''' attachment point.
        ''' </summary>
        Friend Overrides Function TryGetExtents(ByRef ext As Extents3d) As Boolean
            Dim lines = Text.Split({vbCrLf, vbLf}, StringSplitOptions.None)
            Dim w = lines.Max(Function(l) l.Length) * _height
            If w = 0 Then Return False
            ' Lines are spaced at 5/3 of the text height.
            Dim h = _height + (lines.Length - 1) * _height * 5 / 3
            Dim c = Math.Cos(_rotation), s = Math.Sin(_rotation)
            Dim ux As New Vector3d(c * w, s * w, 0)
            Dim down As New Vector3d(s * h, -c * h, 0)
            ext = ExtentsOf({_location, _location + ux, _location + ux + down, _location + down})
            Return True
        End Function

        ''' <summary>
        ''' Normal is neither kept nor turned here, so a transformation out of the XY plane only
        ''' moves the location. The host turns the text's normal with the matrix.
        ''' </summary>
        Friend Overrides Sub TransformGeometry(m As Matrix3d)
            Dim across = ScaleAcross(m, _rotation)
            _location = _location.TransformBy(m)
            _height *= across
            _rotation = TransformAngle(m, _rotation)
        End Sub

        Friend Shared Function StripFormat(s As String) As String
            Dim sb As New StringBuilder()
            Dim i = 0
            While i < s.Length
                Dim ch = s(i)
                If ch = "{"c OrElse ch = "}"c Then
                    i += 1
                    Continue While
                End If
                If ch <> "\"c OrElse i + 1 >= s.Length Then
                    sb.Append(ch)
                    i += 1
                    Continue While
                End If
                Dim code = s(i + 1)
                Select Case code
                    Case "\"c, "{"c, "}"c
                        sb.Append(code) : i += 2
                    Case "P"c
                        sb.Append(vbCrLf) : i += 2
                    Case "~"c
                        sb.Append(" "c) : i += 2
                    Case "L"c, "l"c, "O"c, "o"c, "K"c, "k"c, "N"c
                        i += 2
                    Case "S"c
                        ' Stacked text a^b, a/b or a#b up to ";" is shown as a/b.
                        Dim endPos = s.IndexOf(";"c, i + 2)
                        If endPos < 0 Then endPos = s.Length
                        sb.Append(s.Substring(i + 2, endPos - i - 2).Replace("^"c, "/"c).Replace("#"c, "/"c))
                        i = endPos + 1
                    Case Else
                        ' \A \C \F \f \H \Q \T \W \p and the like carry a value up to ";".
                        Dim endPos = s.IndexOf(";"c, i + 2)
                        i = If(endPos < 0, s.Length, endPos + 1)
                End Select
            End While
            Return sb.ToString()
        End Function
    End Class

End Namespace
