' Part of the host stand-in, written from the project's calls: more of texts and attributes: obliquing,
' mirroring and thickness (kept, not drawn), AdjustAlignment (which places a justified text's position from
' its alignment point in the stand-in font, where each character is as wide as the text is high, times
' the width factor), the text box as lines for meeting points, the multi-line form of an attribute (the
' stand-in's attributes are all single-line) and the text style of multi-line text.

Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public Class DBText

        Private _oblique As Double
        Private _mirroredX As Boolean
        Private _mirroredY As Boolean
        Private _thickness As Double

        Public Property Oblique As Double
            Get
                Return _oblique
            End Get
            Set(value As Double)
                AssertWrite()
                _oblique = value
            End Set
        End Property

        Public Property IsMirroredInX As Boolean
            Get
                Return _mirroredX
            End Get
            Set(value As Boolean)
                AssertWrite()
                _mirroredX = value
            End Set
        End Property

        Public Property IsMirroredInY As Boolean
            Get
                Return _mirroredY
            End Get
            Set(value As Boolean)
                AssertWrite()
                _mirroredY = value
            End Set
        End Property

        Public Property Thickness As Double
            Get
                Return _thickness
            End Get
            Set(value As Double)
                AssertWrite()
                _thickness = value
            End Set
        End Property

        ''' <summary>Places the position of a justified text so that the text stands at its alignment point
        ''' (left-aligned, aligned and fit texts keep their position).</summary>
        Public Sub AdjustAlignment(alignmentDatabase As Database)
            AssertWrite()
            If _hmode = TextHorizontalMode.TextAlign OrElse _hmode = TextHorizontalMode.TextFit Then Return
            If _hmode = TextHorizontalMode.TextLeft AndAlso _vmode = TextVerticalMode.TextBase Then Return
            Dim w = _text.Length * _height * _widthFactor
            Dim dx = 0.0, dy = 0.0
            Select Case _hmode
                Case TextHorizontalMode.TextCenter, TextHorizontalMode.TextMid : dx = w / 2
                Case TextHorizontalMode.TextRight : dx = w
            End Select
            Select Case _vmode
                Case TextVerticalMode.TextVerticalMid : dy = _height / 2
                Case TextVerticalMode.TextTop : dy = _height
            End Select
            If _hmode = TextHorizontalMode.TextMid Then dy = _height / 2
            Dim c = Math.Cos(_rotation), s = Math.Sin(_rotation)
            _position = New Point3d(_alignment.X - (c * dx - s * dy), _alignment.Y - (s * dx + c * dy), _alignment.Z)
        End Sub

        Friend Overrides Function IntersectPieces() As List(Of CurveSeg)
            Dim res As New List(Of CurveSeg)
            If _text.Length = 0 Then Return res
            Dim b = BoxCorners()
            For i = 0 To 3
                res.Add(CurveSeg.Line(b(i), b((i + 1) Mod 4)))
            Next
            Return res
        End Function

        Friend Overrides Function StretchPoints() As List(Of Point3d)
            Return New List(Of Point3d) From {_position}
        End Function

        Friend Overrides Sub RemapHandles(map As Func(Of Long, Long))
            MyBase.RemapHandles(map)
            _style = map(_style)
        End Sub
    End Class

    Partial Public Class AttributeReference

        ''' <summary>The stand-in's attributes are single-line.</summary>
        Public ReadOnly Property IsMTextAttribute As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>The attribute as multi-line text (outside any database): its text, height and rotation, at its top left corner.</summary>
        Public ReadOnly Property MTextAttribute As MText
            Get
                Dim m As New MText()
                Dim c = Math.Cos(Rotation), s = Math.Sin(Rotation)
                m.Contents = TextString
                m.TextHeight = Height
                m.Rotation = Rotation
                m.Location = New Point3d(Position.X - s * Height, Position.Y + c * Height, Position.Z)
                m.CopyEntityPropsFrom(Me)
                m.TextStyleId = TextStyleId
                Return m
            End Get
        End Property
    End Class

    Partial Public Class MText

        Private _style As Long

        ''' <summary>The text style (Standard where none is set).</summary>
        <Saved("TextStyle", GetType(TextStyleTableRecord))>
        Public Property TextStyleId As ObjectId
            Get
                Dim d = If(Db, If(SourceDb, HostApplicationServices.WorkingDatabase))
                If d Is Nothing Then Return ObjectId.Null
                If _style = 0 Then
                    Dim st = CType(d.Find(d.TextStyleTableId.HandleValue), SymbolTable).FindRecord("Standard")
                    Return If(st Is Nothing, ObjectId.Null, st.ObjectId)
                End If
                Return New ObjectId(d, _style)
            End Get
            Set(value As ObjectId)
                AssertWrite()
                If Not value.IsNull AndAlso Not TypeOf value.Database.Find(value.HandleValue) Is TextStyleTableRecord Then Throw New Runtime.Exception(ErrorStatus.WrongObjectType, "not a text style")
                _style = value.HandleValue
            End Set
        End Property

        Friend Overrides Sub RemapHandles(map As Func(Of Long, Long))
            MyBase.RemapHandles(map)
            _style = map(_style)
        End Sub

        Friend Overrides Function StretchPoints() As List(Of Point3d)
            Return New List(Of Point3d) From {_location}
        End Function
    End Class

    Partial Public MustInherit Class SymbolTableRecord
        ''' <summary>A record that comes with an external reference (its name holds "|").</summary>
        Public ReadOnly Property IsDependent As Boolean
            Get
                Return Name.Contains("|")
            End Get
        End Property
    End Class

    Partial Public NotInheritable Class LayerTableRecord
        Friend Overrides Sub RemapHandles(map As Func(Of Long, Long))
            _linetype = map(_linetype)
        End Sub
    End Class

End Namespace
