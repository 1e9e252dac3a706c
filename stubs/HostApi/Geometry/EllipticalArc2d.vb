' Part of the host stand-in's geometry, written from the project's calls: an elliptical arc in the plane.
' Its parameter (and StartAngle/EndAngle) is the ellipse's own angle t: the point is
' Center + MajorRadius*cos(t)*MajorAxis + MinorRadius*sin(t)*MinorAxis.

Namespace Autodesk.AutoCAD.Geometry

    Public Class EllipticalArc2d
        Inherits Curve2d

        Private ReadOnly _center As Point2d
        Private ReadOnly _majorAxis As Vector2d
        Private ReadOnly _minorAxis As Vector2d
        Private ReadOnly _majorRadius As Double
        Private ReadOnly _minorRadius As Double
        Private ReadOnly _startAngle As Double
        Private ReadOnly _endAngle As Double

        ''' <summary>minorAxis decides the sense: the major axis turned +90 degrees runs counter-clockwise, turned -90 degrees clockwise.</summary>
        Friend Sub New(center As Point2d, majorAxis As Vector2d, minorAxis As Vector2d, majorRadius As Double, minorRadius As Double,
                       startAngle As Double, endAngle As Double)
            _center = center
            _majorAxis = majorAxis.GetNormal()
            _minorAxis = minorAxis.GetNormal()
            _majorRadius = majorRadius
            _minorRadius = minorRadius
            _startAngle = startAngle
            Do While endAngle < startAngle
                endAngle += 2 * Math.PI
            Loop
            _endAngle = endAngle
        End Sub

        Public ReadOnly Property Center As Point2d
            Get
                Return _center
            End Get
        End Property

        ''' <summary>The unit direction of the major axis.</summary>
        Public ReadOnly Property MajorAxis As Vector2d
            Get
                Return _majorAxis
            End Get
        End Property

        Public ReadOnly Property MajorRadius As Double
            Get
                Return _majorRadius
            End Get
        End Property

        Public ReadOnly Property MinorRadius As Double
            Get
                Return _minorRadius
            End Get
        End Property

        Public ReadOnly Property StartAngle As Double
            Get
                Return _startAngle
            End Get
        End Property

        Public ReadOnly Property EndAngle As Double
            Get
                Return _endAngle
            End Get
        End Property

        Friend Overrides ReadOnly Property LowerParam As Double
            Get
                Return _startAngle
            End Get
        End Property

        Friend Overrides ReadOnly Property UpperParam As Double
            Get
                Return _endAngle
            End Get
        End Property

        Public Overrides Function EvaluatePoint(param As Double) As Point2d
            Return _center + _majorAxis * (_majorRadius * Math.Cos(param)) + _minorAxis * (_minorRadius * Math.Sin(param))
        End Function

        ''' <summary>A whole ellipse (the angles span a full turn).</summary>
        Public Overrides Function IsClosed() As Boolean
            Return _endAngle - _startAngle >= 2 * Math.PI - 0.000000001
        End Function

    End Class

End Namespace
