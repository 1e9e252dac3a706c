' Part of the host stand-in's geometry, written from the project's calls: an axis-aligned box.
' The code names it Autodesk.AutoCAD.DatabaseServices.Extents3d, so it lives in that namespace.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Structure Extents3d

        Private _min As Point3d
        Private _max As Point3d
        ' False for a default (empty) box: the first point added sets it.
        Private _hasPoints As Boolean

        ''' <summary>The box with the two corners (each coordinate is sorted into min and max).</summary>
        Public Sub New(min As Point3d, max As Point3d)
            _min = New Point3d(Math.Min(min.X, max.X), Math.Min(min.Y, max.Y), Math.Min(min.Z, max.Z))
            _max = New Point3d(Math.Max(min.X, max.X), Math.Max(min.Y, max.Y), Math.Max(min.Z, max.Z))
            _hasPoints = True
        End Sub

        Public ReadOnly Property MinPoint As Point3d
            Get
                Return _min
            End Get
        End Property

        Public ReadOnly Property MaxPoint As Point3d
            Get
                Return _max
            End Get
        End Property

        Public Sub AddPoint(pt As Point3d)
            If Not _hasPoints Then
                _min = pt : _max = pt : _hasPoints = True
                Return
            End If
            _min = New Point3d(Math.Min(_min.X, pt.X), Math.Min(_min.Y, pt.Y), Math.Min(_min.Z, pt.Z))
            _max = New Point3d(Math.Max(_max.X, pt.X), Math.Max(_max.Y, pt.Y), Math.Max(_max.Z, pt.Z))
        End Sub

        Public Sub AddExtents(ext As Extents3d)
            If Not ext._hasPoints Then Return ' an empty box adds nothing
            AddPoint(ext._min)
            AddPoint(ext._max)
        End Sub

        ''' <summary>Transforms the eight corners and takes the box around them.</summary>
        Public Sub TransformBy(m As Matrix3d)
            Dim a = _min, b = _max
            _hasPoints = False
            For i As Integer = 0 To 7
                AddPoint(New Point3d(If((i And 1) = 0, a.X, b.X), If((i And 2) = 0, a.Y, b.Y), If((i And 4) = 0, a.Z, b.Z)).TransformBy(m))
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return "(" & _min.ToString() & "," & _max.ToString() & ")"
        End Function

    End Structure

End Namespace
