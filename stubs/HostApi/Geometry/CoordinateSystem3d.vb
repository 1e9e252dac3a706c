' Part of the host stand-in's geometry, written from the project's calls: an origin with three axes.

Namespace Autodesk.AutoCAD.Geometry

    ''' <summary>
    ''' Holds an origin and two axes exactly as given; the Z axis is derived on each read as their
    ''' normalized cross product.
    ''' </summary>
    Public Structure CoordinateSystem3d

        Private ReadOnly _origin As Point3d
        Private ReadOnly _xAxis As Vector3d
        Private ReadOnly _yAxis As Vector3d

        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d)
            _origin = origin
            _xAxis = xAxis
            _yAxis = yAxis
        End Sub

        Public ReadOnly Property Origin As Point3d
            Get
                Return _origin
            End Get
        End Property

        Public ReadOnly Property Xaxis As Vector3d
            Get
                Return _xAxis
            End Get
        End Property

        Public ReadOnly Property Yaxis As Vector3d
            Get
                Return _yAxis
            End Get
        End Property

        ''' <summary>X cross Y, unit length.</summary>
        Public ReadOnly Property Zaxis As Vector3d
            Get
                Return _xAxis.CrossProduct(_yAxis).GetNormal()
            End Get
        End Property

    End Structure

End Namespace
