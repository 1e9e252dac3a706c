' Part of the host stand-in's geometry, written from the project's calls: an unbounded plane in space.

Namespace Autodesk.AutoCAD.Geometry

    Public Class Plane

        Private ReadOnly _origin As Point3d
        Private ReadOnly _normal As Vector3d
        Private ReadOnly _xDir As Vector3d
        Private ReadOnly _yDir As Vector3d

        ''' <summary>The world XY plane.</summary>
        Public Sub New()
            Me.New(Point3d.Origin, Vector3d.ZAxis)
        End Sub

        ''' <summary>The plane through origin at right angles to normal; its X direction follows the arbitrary-axis rule.</summary>
        Public Sub New(origin As Point3d, normal As Vector3d)
            _origin = origin
            _normal = normal.GetNormal()
            _xDir = _normal.GetPerpendicularVector()
            _yDir = _normal.CrossProduct(_xDir).GetNormal()
        End Sub

        ''' <summary>The plane through origin spanned by the two vectors.</summary>
        Public Sub New(origin As Point3d, uAxis As Vector3d, vAxis As Vector3d)
            _origin = origin
            _normal = uAxis.CrossProduct(vAxis).GetNormal()
            _xDir = uAxis.GetNormal()
            _yDir = _normal.CrossProduct(_xDir).GetNormal()
        End Sub

        Public ReadOnly Property Normal As Vector3d
            Get
                Return _normal
            End Get
        End Property

        Public ReadOnly Property PointOnPlane As Point3d
            Get
                Return _origin
            End Get
        End Property

        ' The plane's own 2D axes (unit, at right angles, X cross Y = normal).
        Friend ReadOnly Property XDirection As Vector3d
            Get
                Return _xDir
            End Get
        End Property

        Friend ReadOnly Property YDirection As Vector3d
            Get
                Return _yDir
            End Get
        End Property

    End Class

End Namespace
