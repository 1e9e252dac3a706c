' Part of the host stand-in, written from the project's calls: dimensions (the stand-in keeps only where a
' dimension's text stands; it draws no dimension lines) and the dimension style table with its records.
' The table, with the style Standard, is created when a drawing is first asked for it.

Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Class Dimension
        Inherits Entity

        Private _textPosition As Point3d

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "DIMENSION"
            End Get
        End Property

        Friend Sub New()
        End Sub

        Public Property TextPosition As Point3d
            Get
                Return _textPosition
            End Get
            Set(value As Point3d)
                AssertWrite()
                _textPosition = value
            End Set
        End Property

        Friend Overrides Function TryGetExtents(ByRef ext As Extents3d) As Boolean
            ext = New Extents3d(_textPosition, _textPosition)
            Return True
        End Function

        Friend Overrides Sub TransformGeometry(m As Matrix3d)
            _textPosition = _textPosition.TransformBy(m)
        End Sub
    End Class

    Public NotInheritable Class DimStyleTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "TABLE"
            End Get
        End Property
        Friend Overrides ReadOnly Property RecordType As Type
            Get
                Return GetType(DimStyleTableRecord)
            End Get
        End Property
    End Class

    Public NotInheritable Class DimStyleTableRecord
        Inherits SymbolTableRecord
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "DIMSTYLE"
            End Get
        End Property
    End Class

End Namespace
