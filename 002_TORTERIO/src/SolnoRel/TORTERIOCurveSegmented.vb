' Turns AutoCAD curves into ordered point lists, and splines into lightweight polylines. Points
' come either from chord-height sampling, from a fixed number of evenly spread samples, or from
' angle steps on arcs and circles. Every path appends through addToPntToColl, which creates the
' collection on demand and drops a point lying within the tolerance of the previously added one.
' Most public functions return Nothing instead of an empty collection. Errors are reported through
' TORTERIOMessaging, except in the angle-snap function, which throws.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOTools


Namespace SolnoRel
Public Class TORTERIOCurveSegmented


    ''' <summary>
    ''' Samples a planar curve so that no chord strays more than ChordHeight from the curve, then
    ''' thins the points with Tolerance. It returns Nothing on bad input or on failure, and reports
    ''' the reason as a message.
    ''' </summary>
    Public Shared Function CurveToPoints_SegArcsOnly(ByRef Curve As Curve, ByVal ChordHeight As Double, ByVal Tolerance As Double) As Point3dCollection
        Dim PntColl As Point3dCollection = Nothing
        ' A curve of zero length that passes the other tests falls through to the Else branch
        ' without a message and returns Nothing.
        If Not Curve Is Nothing AndAlso ChordHeight > 0.0 AndAlso Curve.IsPlanar AndAlso Curve.GetDistanceAtParameter(Curve.EndParam) > 0.0 Then
            Dim CurvePnts() As PointOnCurve3d = Nothing
            Try
                Dim flgOK As Boolean = False
                ' The first attempt passes the lengths at the start and end as the sampling
                ' interval. The endpoint checks below accept the result only if the first and last
                ' samples land within 0.0001 of the curve's real start and end points.
                CurvePnts = Curve.GetGeCurve.GetNewSamplePoints(Curve.GetDistanceAtParameter(Curve.StartParam), Curve.GetDistanceAtParameter(Curve.EndParam), ChordHeight)
                Dim Pnt As Point3d
                If Not CurvePnts Is Nothing Then
                    Pnt = CurvePnts(0).GetPoint
                    If Pnt.DistanceTo(Curve.StartPoint) <= 0.0001 Then
                        Pnt = CurvePnts(CurvePnts.GetUpperBound(0)).GetPoint
                        If Pnt.DistanceTo(Curve.EndPoint) <= 0.0001 Then
                            flgOK = True
                        End If
                    End If
                End If
                ' If the second attempt returns Nothing, indexing it throws, and the Catch below
                ' reports the failure.
                If flgOK = False Then
                    ' try alternate sampling method
                    CurvePnts = Curve.GetGeCurve.GetNewSamplePoints(Curve.StartParam, Curve.EndParam, ChordHeight)
                    Pnt = CurvePnts(0).GetPoint
                    If Pnt.DistanceTo(Curve.StartPoint) <= 0.0001 Then
                        Pnt = CurvePnts(CurvePnts.GetUpperBound(0)).GetPoint
                        If Pnt.DistanceTo(Curve.EndPoint) <= 0.0001 Then
                            flgOK = True
                        End If
                    End If
                End If
                If flgOK = True Then
                    Dim i As Integer = 0
                    Dim iMx As Integer = CurvePnts.GetUpperBound(0)
                    For Each CurvePnt As PointOnCurve3d In CurvePnts
                        ' Inner points are thinned with Tolerance, but the final sample uses a
                        ' tolerance of 0.0, so the curve's end point is dropped only when it
                        ' exactly equals the previous point.
                        If i < iMx Then
                            Pnt = CurvePnt.Point
                            addToPntToColl(Pnt, PntColl, Tolerance)
                        Else
                            Pnt = CurvePnt.Point
                            addToPntToColl(Pnt, PntColl, 0.0)
                        End If
                        i += 1
                    Next
                Else
                    Call TORTERIOMessaging.MessageAdd2("Error during segmentation of curve (A)", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
            Catch ex As Exception
                Call TORTERIOMessaging.MessageAdd2("Error during segmentation of curve", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End Try
        Else
            If Curve Is Nothing Then
                Call TORTERIOMessaging.MessageAdd2("Error: no valid Curve-object", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                If Not Curve.IsPlanar Then
                    Call TORTERIOMessaging.MessageAdd2("Error: no valid Curve-object, curve is not 2D", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Else
                    If ChordHeight <= 0.0 Then
                        Call TORTERIOMessaging.MessageAdd2("Error: chord-height has to be > 0.0", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                End If
            End If
        End If
        ' An empty collection is disposed and turned into Nothing, so callers only need a single
        ' Nothing check.
        If Not PntColl Is Nothing AndAlso PntColl.Count = 0 Then
            PntColl.Dispose()
            PntColl = Nothing
        End If
        Return PntColl
    End Function

    ''' <summary>
    ''' Handles a 2D geometry curve and lifts each sample to Z = 0. If chord-height sampling throws,
    ''' it falls back to a fixed sample count.
    ''' </summary>
    Public Shared Function CurveToPoints_SegArcsOnly(ByRef GeCurve As Curve2d, ByVal ChordHeight As Double, ByVal Tolerance As Double) As Point3dCollection
        Dim PntColl As Point3dCollection = Nothing
        Try
            Try
                ' Samples across the curve's whole parameter interval, so the first and last
                ' samples are the ends of that interval.
                Dim CurvePnts() As PointOnCurve2d = GeCurve.GetSamplePoints(GeCurve.GetInterval.LowerBound, GeCurve.GetInterval.UpperBound, ChordHeight)
                For Each c As PointOnCurve2d In CurvePnts
                    Dim Pnt As New Point3d(c.Point.X, c.Point.Y, 0.0)
                    addToPntToColl(Pnt, PntColl, Tolerance)
                Next
            Catch ex1 As Exception
                ' The fallback count is the interval length divided by ten chord heights, rounded
                ' by CInt. For example, a length of 5 with a chord height of 0.1 gives 5 / 1.0 = 5
                ' samples. If this also throws, the outer Catch reports the failure.
                Dim Pnts() As Point2d = GeCurve.GetSamplePoints(CInt(GeCurve.GetInterval.Length / (ChordHeight * 10.0)))
                For Each c As Point2d In Pnts
                    Dim Pnt As New Point3d(c.X, c.Y, 0.0)
                    addToPntToColl(Pnt, PntColl, Tolerance)
                Next
            End Try
        Catch ex As Exception
            Call TORTERIOMessaging.MessageAdd2("Error during segmentation of curve", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
        If Not PntColl Is Nothing AndAlso PntColl.Count = 0 Then
            PntColl.Dispose()
            PntColl = Nothing
        End If
        Return PntColl
    End Function

    ''' <summary>
    ''' Builds an unsaved Polyline from the chord-height samples of a spline. It drops Z and gives
    ''' every segment a bulge of 0, so all segments are straight. The caller owns the returned
    ''' entity, which is Nothing on failure.
    ''' </summary>
    Public Shared Function getLwPLineFromSpline(ByRef Spline As Spline, ByVal ChordHeight As Double, ByVal Tolerance As Double) As Polyline
        Dim RetLwPL As Polyline = Nothing
        If Not Spline Is Nothing AndAlso ChordHeight > 0.0 Then
            Dim PntColl As Point3dCollection = CurveToPoints_SegArcsOnly(CType(Spline, Curve), ChordHeight, Tolerance)
            If Not PntColl Is Nothing AndAlso PntColl.Count > 0 Then
                Dim PL As New Polyline
                For Each o As Object In PntColl
                    Dim Pnt As Point3d = CType(o, Point3d)
                    ' Appending at NumberOfVertices keeps the vertices in sampling order.
                    PL.AddVertexAt(PL.NumberOfVertices, New Point2d(Pnt.X, Pnt.Y), 0.0, 0.0, 0.0)
                Next
                ' For a closed spline, the last sample repeats the first one. That duplicate
                ' vertex is removed, and the Closed flag then supplies the closing segment. The
                ' removal needs more than two vertices, so that a closed polyline still has at
                ' least two.
                If CType(Spline, Curve).Closed Then
                    If PL.NumberOfVertices > 2 AndAlso PL.GetPoint2dAt(0).GetDistanceTo(PL.GetPoint2dAt(PL.NumberOfVertices - 1)) <= 0.0001 Then
                        PL.RemoveVertexAt(PL.NumberOfVertices - 1)
                    End If
                    PL.Closed = True
                End If
                RetLwPL = PL
            Else
                Call TORTERIOMessaging.MessageAdd2("Error segmenting spline", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
        Else
            If Spline Is Nothing Then
                Call TORTERIOMessaging.MessageAdd2("No valid object(spline) defined", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                If ChordHeight <= 0.0 Then
                    Call TORTERIOMessaging.MessageAdd2("Error: chord-height has to be > 0.0", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
            End If
        End If
        Return RetLwPL
    End Function

    ''' <summary>
    ''' Opens the entity by ObjectId inside the caller's transaction and samples it with the
    ''' overload below. The transaction keeps ownership of the opened object.
    ''' </summary>
    Public Shared Function CurveToPoints(ByRef TrAct As Transaction, ByRef ObjID As ObjectId, ByVal Count As Integer, ByVal StartAt0 As Boolean) As Point3dCollection
        Dim PntColl As New Point3dCollection
        Try
            ' The arguments open the object for read, refuse erased objects, and still open it
            ' when it sits on a locked layer. A cast failure lands in the Catch.
            Dim Curve As Curve = CType(TrAct.TransactionManager.GetObject(ObjID, OpenMode.ForRead, False, True), Curve)
            Dim Result As Point3dCollection = CurveToPoints(Curve, Count, StartAt0)
            ' The placeholder collection is replaced by the inner result, which can be Nothing.
            ' Only when an exception occurs does the caller receive an empty collection rather
            ' than Nothing.
            PntColl.Dispose()
            PntColl = Result
            Curve = Nothing
        Catch ex As Exception
            Call TORTERIOMessaging.MessageAdd2("Error during segmentation of curve", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
        Return PntColl
    End Function
    ''' <summary>
    ''' Returns Count+1 points from evenly spread samples. StartAt0 chooses whether the points
    ''' include both curve ends or sit at the midpoints of equal pieces.
    ''' </summary>
    Public Shared Function CurveToPoints(ByRef Curve As Curve, ByVal Count As Integer, ByVal StartAt0 As Boolean) As Point3dCollection
        Dim PntColl As Point3dCollection = Nothing
        ' With StartAt0, Count+1 samples include both ends and divide the curve into Count equal
        ' parts. For example, Count = 4 gives 5 points.
        If StartAt0 = True Then
            Dim CurvePnts() As PointOnCurve3d = Curve.GetGeCurve.GetSamplePoints(Count + 1)
            For Each c As PointOnCurve3d In CurvePnts
                Dim p As Point3d = c.Point
                addToPntToColl(p, PntColl, 0.0)
            Next
        Else
            ' Without StartAt0, the function takes 2*Count+3 samples and keeps only the odd
            ' indices, which gives Count+1 midpoints of Count+1 equal pieces. For example, Count =
            ' 2 gives 7 samples; indices 1, 3 and 5 fall at 1/6, 3/6 and 5/6 of the curve.
            Dim CurvePnts() As PointOnCurve3d = Curve.GetGeCurve.GetSamplePoints(Count * 2 + 3)
            Dim i As Integer = 0
            For Each c As PointOnCurve3d In CurvePnts
                If i Mod 2 = 1 Then
                    Dim p As Point3d = c.Point
                    addToPntToColl(p, PntColl, 0.0)
                End If
                i += 1
            Next
        End If
        If Not PntColl Is Nothing AndAlso PntColl.Count = 0 Then
            PntColl.Dispose()
            PntColl = Nothing
        End If
        Return PntColl
    End Function

    ''' <summary>
    ''' Converts a curve to points per entity type, placing arc points on multiples of
    ''' AngleSnapDegree. Unlike the other functions, it throws on invalid input or an unsupported
    ''' type instead of posting a message.
    ''' </summary>
    Public Shared Function CurveToPoints_SegArcsOnly_AngleSnap_dontUse(ByRef Curve As Curve, ByVal AngleSnapDegree As Double, ByVal Tolerance As Double) As Point3dCollection
        Dim RetPntColl As New Point3dCollection
        If Not Curve Is Nothing AndAlso Curve.GetDistanceAtParameter(Curve.EndParam) > 0.0 AndAlso AngleSnapDegree > 0.0 Then
            ' Types are matched by exact full name, so a derived type falls to Case Else and
            ' throws.
            Select Case Curve.GetType.FullName
                Case GetType(Line).FullName
                    With CType(Curve, Line)
                        addToPntToColl(.StartPoint, RetPntColl, Tolerance)
                        addToPntToColl(.EndPoint, RetPntColl, Tolerance)
                    End With
                Case GetType(Arc).FullName
                    Dim Arc As Arc = CType(Curve, Arc)
                    CurveToPoints_SegArcsOnly_AngleSnap(Arc, AngleSnapDegree, RetPntColl, Tolerance)
                Case GetType(Circle).FullName
                    Dim Circle As Circle = CType(Curve, Circle)
                    Dim RadAngleSnap As Double = AngleSnapDegree * Math.PI / 180.0
                    Dim i As Double = 0.0
                    ' The guard above keeps RadAngleSnap positive, so only the first condition
                    ' applies. Points run from angle 0 up to 2π inclusive, and a sample at 2π
                    ' lands on or near the first point.
                    Do While (If(RadAngleSnap >= 0.0, (i <= Math.PI * 2.0), (i >= Math.PI * 2.0)))
                        With Circle
                            Dim PntCen As Point3d = .Center
                            Dim PntAng As Point3d = TORTERIOAcTools.getPolarPoint(PntCen, .Radius, i)
                            .Center = PntCen
                            addToPntToColl(PntAng, RetPntColl, Tolerance)
                        End With
                        i += RadAngleSnap
                    Loop
                Case GetType(Polyline).FullName
                    Dim AcPL As Polyline = CType(Curve, Polyline)

                    ' Bulge arcs are rebuilt as temporary database Arcs so they can go through the
                    ' same angle-snap helper as real arcs. The center is moved from the polyline's
                    ' ECS to world coordinates when the normal is not +Z.
                    Dim ecs As Matrix3d = AcPL.Ecs
                    For i As Integer = 0 To AcPL.NumberOfVertices - 1
                        Select Case AcPL.GetSegmentType(i)
                            Case SegmentType.Arc
                                Dim ca2d As CircularArc2d = AcPL.GetArcSegment2dAt(i)
                                Dim int As Interval = ca2d.GetInterval
                                Dim s As Double = int.LowerBound
                                Dim e As Double = int.UpperBound
                                Dim StPnt As Point2d = ca2d.EvaluatePoint(s)
                                Dim EndPnt As Point2d = ca2d.EvaluatePoint(e)
                                Dim cp As Point2d = ca2d.Center
                                Dim AngleRAD1 As Double = (New Line2d(cp, StPnt)).Direction.Angle
                                Dim AngleRAD2 As Double = (New Line2d(cp, EndPnt)).Direction.Angle
                                Dim CenPnt As New Point3d(cp.X, cp.Y, AcPL.Elevation)
                                If AcPL.Normal <> Vector3d.ZAxis Then
                                    CenPnt = CenPnt.TransformBy(ecs)
                                End If
                                ' A database Arc always runs counterclockwise from its start angle
                                ' to its end angle. For a clockwise bulge, the two angles are
                                ' therefore swapped so the temporary arc covers the same sweep.
                                If ca2d.IsClockWise Then
                                    Dim OcADBArc As New Autodesk.AutoCAD.DatabaseServices.Arc(CenPnt, AcPL.Normal, ca2d.Radius, AngleRAD2, AngleRAD1)
                                    CurveToPoints_SegArcsOnly_AngleSnap(OcADBArc, AngleSnapDegree, RetPntColl, Tolerance)
                                    OcADBArc.Dispose()
                                Else
                                    Dim OcADBArc As New Autodesk.AutoCAD.DatabaseServices.Arc(CenPnt, AcPL.Normal, ca2d.Radius, AngleRAD1, AngleRAD2)
                                    CurveToPoints_SegArcsOnly_AngleSnap(OcADBArc, AngleSnapDegree, RetPntColl, Tolerance)
                                    OcADBArc.Dispose()
                                End If

                            Case SegmentType.Coincident
                                Debug.Print("not handled yet")
                            Case SegmentType.Empty
                                Debug.Print("not handled yet")
                            Case SegmentType.Line
                                ' GetPoint3dAt gives world points already, so no ECS transform is applied.
                                Dim Pnt1 As Point3d = AcPL.GetPoint3dAt(i)
                                ' The Mod makes the closing segment of a closed polyline reach
                                ' back to vertex 0. The shared vertex between neighbouring
                                ' segments is dropped by the tolerance check.
                                Dim Pnt2 As Point3d = AcPL.GetPoint3dAt((i + 1) Mod AcPL.NumberOfVertices)
                                addToPntToColl(Pnt1, RetPntColl, Tolerance)
                                addToPntToColl(Pnt2, RetPntColl, Tolerance)
                            Case SegmentType.Point
                                Debug.Print("not handled yet")
                        End Select
                    Next
                Case GetType(Polyline2d).FullName
                    Dim AcPL As Polyline2d = CType(Curve, Polyline2d)
                    ' Polyline2d ignores AngleSnapDegree and samples with a fixed chord height of
                    ' 0.05.
                    Dim CurvePnts() As PointOnCurve3d = Curve.GetGeCurve.GetNewSamplePoints(AcPL.GetDistanceAtParameter(AcPL.StartParam), AcPL.GetDistanceAtParameter(AcPL.EndParam), 0.05)
                    For Each c As PointOnCurve3d In CurvePnts
                        addToPntToColl(c.Point, RetPntColl, Tolerance)
                    Next
                Case GetType(Polyline3d).FullName
                    Dim AcPL As Polyline3d = CType(Curve, Polyline3d)
                    ' Polyline3d contributes its stretch points directly, without the tolerance
                    ' thinning.
                    AcPL.GetStretchPoints(RetPntColl)
                Case Else
                    Throw New Exception("no valid curve-type for segmentation ('" & Curve.GetType.Name & "'), Source: TORTERIO.SolnoRel.TORTERIOAcTools.CurveToPoints_SegArcsOnly_AngleSnap")
            End Select
        Else
            ' A non-null curve with a positive snap value but zero length throws nothing here; it
            ' ends with an empty collection, which becomes Nothing.
            If Curve Is Nothing Then
                Throw New Exception("no valid curve, Source: TORTERIO.SolnoRel.TORTERIOAcTools.CurveToPoints_SegArcsOnly_AngleSnap")
            ElseIf AngleSnapDegree <= 0.0 Then
                Throw New Exception("no valid angle-snap value (" & Format(AngleSnapDegree, "0.000") & "), Source: TORTERIO.SolnoRel.TORTERIOAcTools.CurveToPoints_SegArcsOnly_AngleSnap")
            End If
        End If
        ' This method creates the collection up front, so it checks only the count before
        ' returning Nothing.
        If RetPntColl.Count = 0 Then
            RetPntColl.Dispose()
            RetPntColl = Nothing
        End If
        Return RetPntColl
    End Function
    ''' <summary>
    ''' Appends the start point of an arc, then every point whose angle is a whole multiple of the
    ''' snap angle strictly inside the arc, then the end point. The snap grid is counted from angle
    ''' 0, not from the start angle.
    ''' </summary>
    Private Shared Sub CurveToPoints_SegArcsOnly_AngleSnap(ByRef Arc As Arc, ByVal AngleSnapDegree As Double, ByRef DestPntColl As Point3dCollection, ByVal Tolerance As Double)
        If Not Arc Is Nothing AndAlso AngleSnapDegree > 0.0 Then
            If DestPntColl Is Nothing Then
                DestPntColl = New Point3dCollection
            End If

            Dim cp As New Point3d
            Dim R As Double
            Dim SA As Double
            Dim EA As Double
            With Arc
                addToPntToColl(.StartPoint, DestPntColl, Tolerance)
                cp = .Center
                R = .Radius
                SA = .StartAngle
                EA = .EndAngle
            End With
            '--------------------------------------------------------------------------
            Dim i1, i2 As Double
            Dim m1 As Double = (EA + SA) / 2.0
            Dim m2 As Double = m1 + Math.PI
            Dim p1 As Point3d = TORTERIOAcTools.getPolarPoint(cp, R, m1)
            Dim p2 As Point3d = TORTERIOAcTools.getPolarPoint(cp, R, m2)
            Dim p As Point3d
            p = Arc.GetClosestPointTo(p1, False)
            i1 = p.DistanceTo(p1)
            p = Arc.GetClosestPointTo(p2, False)
            i2 = p.DistanceTo(p2)
            '--------------------------------------------------------------------------
            Dim AngleRad As Double = AngleSnapDegree * Math.PI / 180.0
            ' For an upward normal, SA is pushed into positive angles and EA above SA. The counter
            ' c then climbs to the first multiple above SA. For example, with SA = 10°, EA = 100°
            ' and a 30° snap, points are added at 30°, 60° and 90°.
            If Arc.Normal.Z > 0.0 Then
                Do While SA <= 0.0
                    SA += Math.PI * 2.0
                Loop
                Do While EA < SA
                    EA += Math.PI * 2.0
                Loop
                Dim c As Double = 0.0
                Do While c <= SA
                    c += AngleRad
                Loop
                Do While c < EA
                    p = TORTERIOAcTools.getPolarPoint(cp, R, c)
                    addToPntToColl(p, DestPntColl, Tolerance)
                    c += AngleRad
                Loop
            Else
                ' For a normal that is not upward, angles are mirrored as π − angle and walked
                ' downward. SA is moved below zero, EA below SA, and c descends from 0 to the
                ' first multiple under SA.
                SA = Math.PI - SA
                EA = Math.PI - EA
                Do While SA >= 0.0
                    SA -= Math.PI * 2.0
                Loop
                Do While EA > SA
                    EA -= Math.PI * 2.0
                Loop
                Dim c As Double = 0.0
                Do While c >= SA
                    c -= AngleRad
                Loop
                Do While c > EA
                    p = TORTERIOAcTools.getPolarPoint(cp, R, c)
                    addToPntToColl(p, DestPntColl, Tolerance)
                    c -= AngleRad
                Loop
            End If
            ' The exact end point is added last, because the grid loop stops before reaching EA.
            addToPntToColl(Arc.EndPoint, DestPntColl, Tolerance)
        End If
    End Sub

    ''' <summary>
    ''' Appends Pnt unless it lies within Tolerance of the last point in the collection. Only the
    ''' neighbouring point is compared, so a later return to an earlier position is kept. The
    ''' collection is created on first use and passed back through ByRef.
    ''' </summary>
    Private Shared Sub addToPntToColl(ByRef Pnt As Point3d, ByRef DestPntColl As Point3dCollection, ByVal Tolerance As Double)
        If DestPntColl Is Nothing Then
            DestPntColl = New Point3dCollection
        End If
        If DestPntColl.Count = 0 Then
            DestPntColl.Add(Pnt)
        Else
            ' The comparison is strictly greater than. With a Tolerance of 0.0, only an exact
            ' repeat of the previous point is skipped.
            If DestPntColl(DestPntColl.Count - 1).DistanceTo(Pnt) > Tolerance Then
                DestPntColl.Add(Pnt)
            End If
        End If
    End Sub

End Class
End Namespace
