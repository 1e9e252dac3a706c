' Part of the host stand-in's geometry, written from the project's calls: an axis-aligned rectangle.
' Like Extents3d it lives in Autodesk.AutoCAD.DatabaseServices.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Structure Extents2d

        Private ReadOnly _min As Point2d
        Private ReadOnly _max As Point2d

        Public Sub New(min As Point2d, max As Point2d)
            _min = New Point2d(Math.Min(min.X, max.X), Math.Min(min.Y, max.Y))
            _max = New Point2d(Math.Max(min.X, max.X), Math.Max(min.Y, max.Y))
        End Sub

        Public ReadOnly Property MinPoint As Point2d
            Get
                Return _min
            End Get
        End Property

        Public ReadOnly Property MaxPoint As Point2d
            Get
                Return _max
            End Get
        End Property

    End Structure

End Namespace
