' Part of the host stand-in, written from the project's calls: the clipping boundary of a block reference
' (a spatial filter and its definition). The project hands the filter to the host's native library, which
' is not here, so the stand-in only keeps what the filter is made of.

Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices.Filters

    Public NotInheritable Class SpatialFilterDefinition
        Friend ReadOnly Points As Point2dCollection
        Friend ReadOnly Normal As Vector3d
        Friend ReadOnly Elevation As Double
        Friend ReadOnly FrontClip As Double
        Friend ReadOnly BackClip As Double
        Friend ReadOnly Enabled As Boolean

        Public Sub New(points As Point2dCollection, normal As Vector3d, elevation As Double, frontClip As Double, backClip As Double, enabled As Boolean)
            Me.Points = points
            Me.Normal = normal
            Me.Elevation = elevation
            Me.FrontClip = frontClip
            Me.BackClip = backClip
            Me.Enabled = enabled
        End Sub
    End Class

    Public NotInheritable Class SpatialFilter
        Inherits DBObject

        Private _definition As SpatialFilterDefinition

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "SPATIAL_FILTER"
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Property Definition As SpatialFilterDefinition
            Get
                Return _definition
            End Get
            Set(value As SpatialFilterDefinition)
                AssertWrite()
                _definition = value
            End Set
        End Property

        ''' <summary>Ends the opening of the object; a filter outside any database has nothing to close.</summary>
        Public Sub Close()
        End Sub
    End Class

End Namespace
