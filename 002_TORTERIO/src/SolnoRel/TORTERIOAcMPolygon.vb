' Builds AutoCAD MPolygon objects from polylines, 2D polylines and circles, and tests whether
' points lie inside them. One route uses MPolygon's own point test; the other uses
' MPolygon_TORTERIO, which never creates an MPolygon and instead samples the outline and island
' curves into point lists and sums angles around the test point. On a failure the MPolygon
' builders dispose what they created, report it through TORTERIOMessaging and return Nothing. A
' returned MPolygon belongs to the caller, who must dispose it.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools

Namespace SolnoRel
Public Class TORTERIOAcMPolygon

''' <summary>
''' Appends the polyline as one loop with a tolerance of 0.0001. A negative area discards that
''' MPolygon and builds a new one from the polyline returned by TORTERIOAcPLine.revertLwPoly, which
''' is disposed once its loop is appended. The second result's area is not rechecked. An exception
''' leaves the result Nothing.
''' </summary>
Public Shared Function getMPolyFromEnt(ByRef Ent As Polyline) As MPolygon
    Dim MPoly2d As MPolygon = Nothing
    Dim Ent1 As Polyline = Nothing
    Try
        MPoly2d = New MPolygon
        Call MPoly2d.AppendLoopFromBoundary(Ent, False, 0.0001)
        If Not MPoly2d Is Nothing Then
            If MPoly2d.Area < 0 Then
                MPoly2d.Dispose()
                MPoly2d = Nothing
                Ent1 = TORTERIOAcPLine.revertLwPoly(Ent)
                MPoly2d = New MPolygon
                Call MPoly2d.AppendLoopFromBoundary(Ent1, False, 0.0001)
                Ent1.Dispose()
                Ent1 = Nothing
            End If
            getMPolyFromEnt = MPoly2d
        Else
            MPoly2d.Dispose()
        End If
    Catch ex As Exception
        If Not Ent1 Is Nothing Then Ent1.Dispose()
        If Not MPoly2d Is Nothing Then MPoly2d.Dispose()
        Call TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung eines MPolygons", ex, TORTERIOMessaging.MsgTypes.MsgErr, False, Nothing)
    End Try
End Function

''' <summary>
''' Works like the Polyline overload but without the area check, and calls EvaluateHatch(True)
''' before returning. An exception leaves the result Nothing.
''' </summary>
Public Shared Function getMPolyFromEnt(ByRef Ent As Polyline2d) As MPolygon
    Dim MPoly2d As MPolygon = Nothing
    Try
        MPoly2d = New MPolygon
        Call MPoly2d.AppendLoopFromBoundary(Ent, False, 0.0001)
        Call MPoly2d.EvaluateHatch(True)

        If Not MPoly2d Is Nothing Then
            getMPolyFromEnt = MPoly2d
        Else
            MPoly2d.Dispose()
        End If
    Catch ex As Exception
        If Not MPoly2d Is Nothing Then MPoly2d.Dispose()
        Call TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung eines MPolygons", ex, TORTERIOMessaging.MsgTypes.MsgErr, False, Nothing)
    End Try
End Function

''' <summary>
''' Combines one outer curve and optional island curves into one MPolygon. Returns Nothing when the
''' outline fails, when the total area is exactly 0, or on an unexpected error. In each of those
''' cases the Finally block disposes the partly built MPolygon, so the caller only disposes a
''' returned object.
''' </summary>
Public Shared Function getMPolyFromEnts(ByRef OutLine As Curve, ByRef IsLands As DBObjectCollection, Tolerance As Double) As MPolygon
    Dim MPoly As MPolygon = Nothing
    Dim MPoly1 As MPolygon = Nothing
    Try
        MPoly1 = New MPolygon

        ' Cleared when appending the outline throws, which skips the islands and the area test so
        ' the result stays Nothing.
        Dim OutLineEvaluted As Boolean = True
        Try
            Dim sType As String = OutLine.GetType.ToString
            Dim bCheck As Boolean

            ' Types are matched by exact full name, so a subclass of these types, or any other
            ' curve type, adds no loop and raises no error.
            bCheck = sType = GetType(Polyline2d).ToString
            If bCheck Then
                Call MPoly1.AppendLoopFromBoundary(CType(OutLine, Polyline2d), False, Tolerance)
            Else
                bCheck = sType = GetType(Polyline).ToString
                If bCheck Then
                    Call MPoly1.AppendLoopFromBoundary(CType(OutLine, Polyline), False, Tolerance)
                Else
                    bCheck = sType = GetType(Circle).ToString
                    If bCheck Then
                        Call MPoly1.AppendLoopFromBoundary(CType(OutLine, Circle), False, Tolerance)
                    End If
                End If
            End If
        Catch ex As Exception
            Call TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung eines MPolygons (Hinzufuegen von Aussenkante fehlerhaft, Handle: &h" & Hex(OutLine.Handle.Value) & ")", ex, TORTERIOMessaging.MsgTypes.MsgErr, False, Nothing)
            OutLineEvaluted = False
        End Try

        If OutLineEvaluted Then
            If Not (IsLands Is Nothing) AndAlso IsLands.Count > 0 Then
                ' The loop casts each element to Curve outside the inner Try, so a non-curve entry
                ' ends the whole function through the outer Catch. A failing island curve is only
                ' reported and skipped.
                For Each Ent As Curve In IsLands
                    Try
                        Dim sType As String = Ent.GetType.ToString
                        Dim bCheck As Boolean

                        bCheck = sType = GetType(Polyline2d).ToString
                        If bCheck Then
                            Call MPoly1.AppendLoopFromBoundary(CType(Ent, Polyline2d), False, Tolerance)
                        Else
                            bCheck = sType = GetType(Polyline).ToString
                            If bCheck Then
                                Call MPoly1.AppendLoopFromBoundary(CType(Ent, Polyline), False, Tolerance)
                            Else
                                bCheck = sType = GetType(Circle).ToString
                                If bCheck Then
                                    Call MPoly1.AppendLoopFromBoundary(CType(Ent, Circle), False, Tolerance)
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        Call TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung eines MPolygons (Hinzufuegen von Innenkante fehlerhaft, Handle: &h" & Hex(Ent.Handle.Value) & ")", ex, TORTERIOMessaging.MsgTypes.MsgErr, False, Nothing)
                    End Try
                Next
            End If

            If MPoly1.Area <> 0 Then MPoly = MPoly1
        End If

    Catch ex As Exception
        Call TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung eines MPolygons", ex, TORTERIOMessaging.MsgTypes.MsgErr, False, Nothing)
    Finally
        ' Runs on success, failure and discard alike. MPoly is set only after the area test
        ' passes, so anything else is disposed here.
        If MPoly Is Nothing AndAlso Not MPoly1 Is Nothing Then
            MPoly1.Dispose()
            MPoly1 = Nothing
        End If

    End Try

    getMPolyFromEnts = MPoly
End Function


''' <summary>
''' True only when IsPointInsideMPolygon returns a non-empty collection whose first entry is 0. A
''' null or empty collection, or an exception, gives False.
''' </summary>
Public Shared Function isPointInside(ByRef MPoly As MPolygon, _
                                     ByRef Pnt As Point3d, _
                                     Tolerance As Double) As Boolean
    isPointInside = False

    Try
        Dim IsPointInsideC As IntegerCollection
        IsPointInsideC = MPoly.IsPointInsideMPolygon(Pnt, Tolerance)

        If Not IsPointInsideC Is Nothing Then
            If IsPointInsideC.Count > 0 Then
                isPointInside = IsPointInsideC.Item(0) = 0
            End If
        End If
    Catch ex As Exception
        Call TORTERIOMessaging.MessageAdd2("Fehler bei Auswertung eines Punktes (innerhalb oder ausserhalb eines MPolygons)", ex, TORTERIOMessaging.MsgTypes.MsgErr, False, Nothing)
    End Try

End Function

End Class

''' <summary>
''' Point-in-region test that works on the curves directly. The island point array is kept
''' index-parallel to pIsLands, and each slot is filled on first use.
''' </summary>
Public Class MPolygon_TORTERIO
    Private pOutLine As Curve
    Private pOutlinePnts As Point3dCollection = Nothing
    Private pIsLands As DBObjectCollection = Nothing
    Private pIsLandPnts() As Point3dCollection = Nothing
    Private pOutLineExtents2D As Extents2d = Nothing
    ''' <summary>
    ''' Extents2d is a structure, so this flag, not a Nothing check, marks whether pOutLineExtents2D
    ''' has been computed.
    ''' </summary>
    Private pOutLineExtents2DEvaluated As Boolean = False

    Sub New(ByRef OutLine As Curve)
        pOutLine = OutLine
        pIsLands = Nothing
    End Sub

    Sub New(ByRef OutLine As Curve, _
            ByRef IsLands As DBObjectCollection)
        Me.New(OutLine)
        pIsLands = IsLands
        ' An empty collection gives ReDim(-1), a zero-length array, which keeps the island loop in
        ' isInside2D in step with the collection.
        If Not pIsLands Is Nothing Then ReDim pIsLandPnts(pIsLands.Count - 1)
    End Sub


    Public Sub addIsland(ByRef IsLand As Curve)
        If pIsLands Is Nothing Then pIsLands = New DBObjectCollection
        Call pIsLands.Add(IsLand)
        ' Preserve keeps points already cached for earlier islands. The new slot starts as Nothing
        ' and is filled on the next isInside2D call that reaches it.
        ReDim Preserve pIsLandPnts(pIsLands.Count - 1)
    End Sub


    Public Function isInside2D(Pnt As Point3d, Optional SegDist As Double = 0) As Boolean
        isInside2D = False

        ' A point outside the outline's bounding box is rejected before any sampling. Inside the
        ' outline, any island containing the point makes the result False.
        If isInsideExtents2D(Pnt) Then
            If isInsidePoly(getOutlinePnts(SegDist), Pnt) Then
                isInside2D = True
                If Not pIsLands Is Nothing AndAlso pIsLands.Count > 0 Then
                    For i As Integer = 0 To pIsLands.Count - 1
                        ' Each island is sampled once, with the SegDist of the first call that
                        ' reaches it. Later values are ignored for that island.
                        If pIsLandPnts(i) Is Nothing Then pIsLandPnts(i) = getCurvePnts(CType(pIsLands(i), Curve), SegDist)
                        If isInsidePoly(pIsLandPnts(i), Pnt) Then
                            isInside2D = False
                            Exit For
                        End If
                    Next
                End If
            End If
        End If
    End Function


    Function getOutlinePnts(SegDist As Double) As Point3dCollection
        ' The first SegDist wins here too. If sampling yields no points the cache stays Nothing,
        ' and the curve is sampled again on every call.
        If pOutlinePnts Is Nothing Then pOutlinePnts = getCurvePnts(pOutLine, SegDist)
        Return pOutlinePnts
    End Function


    Private Function getOutLineExtents2D() As Extents2d
        If Not pOutLineExtents2DEvaluated Then
            ' Z is dropped because the inside test works in the XY plane.
            Dim Ext3d As Extents3d = pOutLine.GeometricExtents
            Dim Ext2d As New Extents2d(New Point2d(Ext3d.MinPoint.X, Ext3d.MinPoint.Y), _
                                       New Point2d(Ext3d.MaxPoint.X, Ext3d.MaxPoint.Y))
            pOutLineExtents2D = Ext2d
            pOutLineExtents2DEvaluated = True
        End If
        Return pOutLineExtents2D
    End Function

    Private Function isInsideExtents2D(Pnt As Point3d) As Boolean
        isInsideExtents2D = False
        Dim Ext2d As Extents2d = getOutLineExtents2D()
        If Pnt.X >= Ext2d.MinPoint.X AndAlso Pnt.X <= Ext2d.MaxPoint.X Then
            If Pnt.Y >= Ext2d.MinPoint.Y AndAlso Pnt.Y <= Ext2d.MaxPoint.Y Then
                isInsideExtents2D = True
            End If
        End If
    End Function

    Private Function getCurvePnts(ByRef Curve As Curve, SegDist As Double) As Point3dCollection
        getCurvePnts = New Point3dCollection
        ' With SegDist 0, both step values come from the curve length: a 500-unit curve gives
        ' 500/1000 = 0.5 and 500/10000 = 0.05. Any other value goes to the non-exploding variant.
        If SegDist = 0 Then
            Dim Dist As Double = Curve.GetDistanceAtParameter(Curve.EndParam)
            getCurvePnts = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(Curve, Dist / 1000, Dist / 10000)
        Else
            getCurvePnts = TORTERIOAcTools.CurveToPoints_SegArcsOnly_noExplode(Curve, SegDist)
        End If
        ' An empty result becomes Nothing, which isInsidePoly treats as outside.
        If getCurvePnts Is Nothing OrElse getCurvePnts.Count = 0 Then getCurvePnts = Nothing
    End Function

    ''' <summary>
    ''' Without points the result is False. The summed angle steps divided by 2π give the winding count. Only
    ''' a magnitude within 0.0001 of 1 counts as inside, so a loop wound twice around the point
    ''' reports outside.
    ''' </summary>
    Private Function isInsidePoly(ByRef CurvePnts As Point3dCollection, ByRef Pnt As Point3d) As Boolean
        isInsidePoly = False
        If CurvePnts Is Nothing OrElse CurvePnts.Count = 0 Then Return False
        Dim Angle As Double = 0
        Dim AngleOld As Double = TORTERIOAcTools.getAngle(Pnt, CurvePnts(0))
        Dim AngleNew As Double = 0

        For i As Integer = 1 To CurvePnts.Count - 1
            AngleNew = TORTERIOAcTools.getAngle(Pnt, CurvePnts(i))
            Angle = Angle + TORTERIOAcTools.getAngleDiff(AngleNew, AngleOld)
            AngleOld = AngleNew
        Next
        ' Closes the loop by stepping from the last point back to the first, so the sum covers the
        ' full turn.
        AngleNew = TORTERIOAcTools.getAngle(Pnt, CurvePnts(0))
        Angle = Angle + TORTERIOAcTools.getAngleDiff(AngleNew, AngleOld)
        Angle = Angle / (2 * Math.PI)

        If Math.Abs(Math.Abs(Angle) - 1) < 0.0001 Then
            isInsidePoly = True
        Else
            isInsidePoly = False
        End If

    End Function

    Public Shared Function getArea(ByRef Curve As Curve) As Double
        Dim Pnts As New Point3dCollection
        ' Treats consecutive stretch points as joined by straight edges and passes them to the
        ' shoelace overload.
        Call Curve.GetStretchPoints(Pnts)
        Return getArea(Pnts)
    End Function

    ''' <summary>
    ''' Shoelace sum, halved: the signed area. The counterclockwise unit square (0,0),(1,0),(1,1),(0,1)
    ''' gives 1; clockwise gives -1. Needs at least one point.
    ''' </summary>
    Public Shared Function getArea(ByRef Pnts As Point3dCollection) As Double
        getArea = 0
        Dim P1 As Point2d
        Dim P2 As Point2d
        For i As Integer = 0 To Pnts.Count - 2
            ' Z is ignored; only the XY projection contributes.
            P1 = New Point2d(Pnts(i).X, Pnts(i).Y)
            P2 = New Point2d(Pnts(i + 1).X, Pnts(i + 1).Y)
            getArea += P1.X * P2.Y - P1.Y * P2.X
        Next
        ' Closing edge from the last point to the first, so the point list need not repeat its
        ' start.
        P1 = New Point2d(Pnts(Pnts.Count - 1).X, Pnts(Pnts.Count - 1).Y)
        P2 = New Point2d(Pnts(0).X, Pnts(0).Y)
        getArea += P1.X * P2.Y - P1.Y * P2.X
        getArea /= 2
    End Function

End Class
End Namespace
