' Part of the host stand-in's geometry, written from the project's calls: a straight segment in the plane.
' Its parameter is the distance from the start point (0 to the length).

Namespace Autodesk.AutoCAD.Geometry

    Public Class LineSegment2d
        Inherits Curve2d

        Private ReadOnly _start As Point2d
        Private ReadOnly _end As Point2d

        ''' <summary>
        ''' Friend here, so only this assembly can build a segment, while AutoCAD's LineSegment2d
        ''' has a public constructor that takes the two end points.
        ''' </summary>
        Friend Sub New(startPoint As Point2d, endPoint As Point2d)
            _start = startPoint
            _end = endPoint
        End Sub

        Friend ReadOnly Property Length As Double
            Get
                Return _start.GetDistanceTo(_end)
            End Get
        End Property

        Friend Overrides ReadOnly Property LowerParam As Double
            Get
                Return 0
            End Get
        End Property

        Friend Overrides ReadOnly Property UpperParam As Double
            Get
                Return Length
            End Get
        End Property

        Public Overrides Function EvaluatePoint(param As Double) As Point2d
            Dim l = Length
            If l = 0 Then Return _start
            Return _start + _start.GetVectorTo(_end) * (param / l)
        End Function

        Public Overrides Function GetLength(fromParameter As Double, toParameter As Double) As Double
            Return Math.Abs(toParameter - fromParameter)
        End Function

        Friend Overrides Function ClosestParameter(pt As Point2d) As Double
            Dim l = Length
            If l = 0 Then Return 0
            Dim t = _start.GetVectorTo(pt).DotProduct(_start.GetVectorTo(_end)) / l
            Return Math.Max(0, Math.Min(l, t))
        End Function

        Friend Overrides Function ChordParametersCore(a As Double, b As Double, approxEps As Double) As List(Of Double)
            Dim res As New List(Of Double) From {a}
            If b > a Then res.Add(b)
            Return res
        End Function

        Friend Overrides Function Primitives(extend As Boolean) As List(Of Primitive2d)
            Return New List(Of Primitive2d) From {Primitive2d.Segment(_start, _end, extend)}
        End Function

    End Class

End Namespace
