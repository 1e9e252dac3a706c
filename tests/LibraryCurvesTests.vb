Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.SolnoRel
Imports TORTERIO.TORTERIOTools

''' <summary>Curves and points, plane and 2D math: library calls of TORTERIO.SolnoRel on drawings made for them.</summary>
Public Class LibraryCurvesTests

    ' A polyline: 4 straight, a half circle of radius 2 (counter-clockwise, below the X axis), 4 straight.
    Private Const ArcPolyline As String = "Polyline Handle=2A Vertices=0,0;4,0,1;8,0;12,0"

    Private Shared Sub AssertPoint(x As Double, y As Double, p As Point3d, Optional z As Double = 0)
        Assert.Equal(x, p.X, 6)
        Assert.Equal(y, p.Y, 6)
        Assert.Equal(z, p.Z, 6)
    End Sub

    Private Shared Function Pts(ParamArray xy As Double()) As Point3dCollection
        Dim res As New Point3dCollection
        For i = 0 To xy.Length - 1 Step 2
            res.Add(New Point3d(xy(i), xy(i + 1), 0))
        Next
        Return res
    End Function

    Private Shared Function Messages(fromId As Long) As List(Of String)
        Return TORTERIOMessaging.getMessages(TORTERIOMessaging.MsgTypes.unknown, fromId).Select(Function(m) m.Message).ToList()
    End Function

    ' ---- curves and points ----

    <Fact>
    Public Sub PolylineWithArcIsSampledEveryDistanceAndOnlyItsArcIsSegmented()
        Dim doc = TestDrawing.Open("curves.dwg", ArcPolyline)
        Dim id = doc.Database.GetObjectId(False, New Handle(&H2A), 0)
        Using ta = doc.Database.TransactionManager.StartTransaction()
            ' Every 1.0 from the start: 0 .. 14 of the length 8 + 2 pi.
            Dim every = TORTERIOAcTools.CurveToPoints(ta, id, 1.0, False, True)
            Assert.Equal(15, every.Count)
            AssertPoint(6 - 2 * Math.Cos(0.5), -2 * Math.Sin(0.5), every(5))
            AssertPoint(8 + 14 - (4 + 2 * Math.PI), 0, every(14))

            ' Straight segments keep their vertices; the arc is walked every 1.0 from its start.
            Dim pl As Curve = ta.GetObject(id, OpenMode.ForRead)
            Dim seg = TORTERIOAcTools.CurveToPoints_SegArcsOnly(pl, 1.0)
            Assert.Equal(11, seg.Count)
            AssertPoint(0, 0, seg(0))
            AssertPoint(4, 0, seg(2))
            AssertPoint(6 - 2 * Math.Cos(0.5), -2 * Math.Sin(0.5), seg(3))
            AssertPoint(8, 0, seg(9))
            AssertPoint(12, 0, seg(10))

            ' By chord height 0.1: the half circle of radius 2 in five equal steps, straight segments by their ends.
            Dim chord = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(pl, 0.1, 0.0001)
            Assert.Equal(8, chord.Count)
            AssertPoint(4, 0, chord(1))
            AssertPoint(6 + 2 * Math.Cos(6 * Math.PI / 5), 2 * Math.Sin(6 * Math.PI / 5), chord(2))
            AssertPoint(8, 0, chord(6))
            AssertPoint(12, 0, chord(7))
            ' The arc segment alone, as a 2D geometry curve: the same six points, at Z 0.
            Dim arc2d = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(CType(pl, Polyline).GetArcSegment2dAt(1), 0.1, 0.0001)
            Assert.Equal(6, arc2d.Count)
            AssertPoint(4, 0, arc2d(0))
            AssertPoint(6 + 2 * Math.Cos(6 * Math.PI / 5), 2 * Math.Sin(6 * Math.PI / 5), arc2d(1))
            AssertPoint(8, 0, arc2d(5))
        End Using
    End Sub

    <Fact>
    Public Sub SamplingByCountAndInPairsFollowsItsSpacingRules()
        Dim doc = TestDrawing.Open("pairs.dwg", ArcPolyline)
        Using ta = doc.Database.TransactionManager.StartTransaction()
            ' The segmented variant counts by parameter: the polyline's vertices, or the middles of its segments.
            Dim id = doc.Database.GetObjectId(False, New Handle(&H2A), 0)
            Dim ends = TORTERIOCurveSegmented.CurveToPoints(ta, id, 3, True)
            Assert.Equal({0.0, 4, 8, 12}, ends.Cast(Of Point3d).Select(Function(p) Math.Round(p.X, 9)))
            Dim middles = TORTERIOCurveSegmented.CurveToPoints(ta, id, 2, False)
            Assert.Equal(3, middles.Count)
            AssertPoint(6, -2, middles(1))
            ' The library's own count overload counts by length: Count 4 gives the middles of 5 equal parts.
            Assert.Equal(5, TORTERIOAcTools.CurveToPoints(ta, id, 4).Count)
        End Using
        Dim line As Curve = New Line(Point3d.Origin, New Point3d(10, 0, 0))
        ' By count: half a step at the ends, or from end to end with StartAt0.
        Assert.Equal({1.0, 3, 5, 7, 9}, TORTERIOAcTools.CurveToPoints(line, 4).Cast(Of Point3d).Select(Function(p) Math.Round(p.X, 6)))
        Assert.Equal({0, 2.5, 5, 7.5, 10}, TORTERIOAcTools.CurveToPoints(line, 4, True).Cast(Of Point3d).Select(Function(p) Math.Round(p.X, 6)))
        ' OptimizeStartEnd asks for round(10 / 3) = 3 points by count (step 10 / 4, half a step at the start).
        Assert.Equal({1.25, 3.75, 6.25, 8.75}, TORTERIOAcTools.CurveToPoints(line, 3.0, True).Cast(Of Point3d).Select(Function(p) Math.Round(p.X, 6)))
        Assert.Empty(TORTERIOAcTools.CurveToPoints(line, 10.0).Cast(Of Point3d))
        ' Pairs Dist2 apart every Dist1 from the start; from both ends, centred.
        Assert.Equal({0, 1.0, 4, 5, 8, 9}, TORTERIOAcTools.CurveToPoints2(line, 4, 1).Cast(Of Point3d).Select(Function(p) Math.Round(p.X, 6)))
        Assert.Equal({0, 1.5, 3.5, 4.5, 6.5, 7.5, 9.5, 10}, TORTERIOAcTools.CurveToPoints3(line, 3, 1).Cast(Of Point3d).Select(Function(p) Math.Round(p.X, 6)))

        Dim fromId = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.unknown)
        Assert.Empty(TORTERIOAcTools.CurveToPoints2(line, 1, 4).Cast(Of Point3d))
        Assert.Empty(TORTERIOAcTools.CurveToPoints3(line, 1, 4).Cast(Of Point3d))
        Assert.Equal(2, Messages(fromId).Where(Function(m) m = "falsche Angaben").Count())
    End Sub

    <Fact>
    Public Sub ArcSegmentingWalksAClockwiseArcFromItsEndAndHandsCirclesToTheDistanceSampling()
        Dim doc = TestDrawing.Open("cw.dwg",
            "Polyline Handle=2A Vertices=0,0;4,0,-1;8,0",
            "Circle Handle=2B Center=0,0,0 Radius=1")
        Dim pl = TestDrawing.Obj(Of Curve)(doc.Database, "2A")
        ' The exploded arc runs from (8,0) to (4,0); it is walked back, so the points follow the polyline.
        Dim seg = TORTERIOAcTools.CurveToPoints_SegArcsOnly(pl, 1.0)
        Assert.Equal(9, seg.Count)
        AssertPoint(4, 0, seg(1))
        AssertPoint(6 - 2 * Math.Cos(0.5), 2 * Math.Sin(0.5), seg(2))
        AssertPoint(8, 0, seg(8))
        ' A circle is not exploded: points every 1.0 from half a step on.
        Dim circle = TestDrawing.Obj(Of Curve)(doc.Database, "2B")
        Dim onCircle = TORTERIOAcTools.CurveToPoints_SegArcsOnly(circle, 1.0)
        Assert.Equal(6, onCircle.Count)
        AssertPoint(Math.Cos(0.5), Math.Sin(0.5), onCircle(0))
    End Sub

    <Fact>
    Public Sub SegmentingWithoutExplodingReadsTheBulgesOfBothPolylineKinds()
        Dim doc = TestDrawing.Open("noexplode.dwg", ArcPolyline, "Polyline2d Handle=2B Vertices=0,0;4,0,1;8,0;12,0")
        ' The arc from its start every 1.0 (4 .. 10 along the polyline), the straight vertices as they are.
        For Each h In {"2A", "2B"}
            Dim seg = TORTERIOAcTools.CurveToPoints_SegArcsOnly_noExplode(TestDrawing.Obj(Of Curve)(doc.Database, h), 1.0)
            Assert.Equal(10, seg.Count)
            AssertPoint(4, 0, seg(1))
            AssertPoint(6 - 2 * Math.Cos(0.5), -2 * Math.Sin(0.5), seg(2))
            AssertPoint(12, 0, seg(9))
        Next
    End Sub

    <Fact>
    Public Sub SplineBecomesAPolylineThroughPointsEverySegmentDistance()
        Dim doc = TestDrawing.Open("spline.dwg",
            "Spline Handle=2A ControlPoints=0,0,0;10,0,0;10,10,0",
            "Polyline3d Handle=2B Vertices=0,0,0;1,0,0;1,1,0;1,1,1")
        Dim spl = TestDrawing.Obj(Of Spline)(doc.Database, "2A")
        ' Points at 0, 3 .. 15 along the (plain) spline; the last sample before the end gives way to the end point.
        Dim pl = TORTERIOAcTools.getLwPLineFromSpline(spl, 3)
        Assert.NotNull(pl)
        Assert.Equal(7, pl.NumberOfVertices)
        AssertPoint(9, 0, pl.GetPoint3dAt(3))
        AssertPoint(10, 5, pl.GetPoint3dAt(5))
        AssertPoint(10, 10, pl.GetPoint3dAt(6))

        Dim fromId = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.unknown)
        Assert.Null(TORTERIOAcTools.getLwPLineFromSpline(Nothing, 3))
        Assert.Null(TORTERIOAcTools.getLwPLineFromSpline(spl, 0))
        ' By chord height: the plain spline's straight pieces keep only their ends.
        Dim byChord = TORTERIOCurveSegmented.getLwPLineFromSpline(spl, 0.1, 0.0001)
        Assert.Equal(3, byChord.NumberOfVertices)
        AssertPoint(10, 0, byChord.GetPoint3dAt(1))
        Assert.Null(TORTERIOCurveSegmented.getLwPLineFromSpline(Nothing, 0.1, 0))
        Assert.Null(TORTERIOCurveSegmented.getLwPLineFromSpline(spl, 0, 0))
        Assert.Null(TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(TestDrawing.Obj(Of Curve)(doc.Database, "2B"), 0.1, 0))
        Dim msgs = Messages(fromId)
        Assert.Contains("Spline kann nicht segmentiert werden, kein Spline übergeben", msgs)
        Assert.Contains(msgs, Function(m) m.Contains("Segmentierungsdistanz 0 ungültig"))
        Assert.Contains("No valid object(spline) defined", msgs)
        Assert.Contains("Error: chord-height has to be > 0.0", msgs)
        Assert.Contains("Error: no valid Curve-object, curve is not 2D", msgs)
    End Sub

    <Fact>
    Public Sub CurveLengthTangentClosednessProjectionAndLineLength()
        Dim doc = TestDrawing.Open("measure.dwg",
            ArcPolyline,
            "Polyline Handle=2B Vertices=0,0;10,0;10,10;0,10 Closed=True",
            "Polyline Handle=2C Vertices=0,0;10,0;10,10;0,0.001",
            "Polyline Handle=2D Vertices=0,0;10,0,1;20,0 Elevation=5",
            "Line Handle=2E StartPoint=0,0,0 EndPoint=4,0,0")
        Dim db = doc.Database
        Dim pl = TestDrawing.Obj(Of Curve)(db, "2A")
        Assert.Equal(8 + 2 * Math.PI, TORTERIOAcTools.CurveLength(pl), 9)
        Assert.Equal(0.0, TORTERIOAcTools.CurveLength(Nothing))
        ' Tangent of the counter-clockwise half circle at 5/4 pi about (6,0); off the curve the angle is 0.
        Dim onArc As New Point3d(6 - Math.Sqrt(2), -Math.Sqrt(2), 0)
        Assert.Equal(7 * Math.PI / 4, TORTERIOAcTools.CurvePointAngle(pl, onArc), 9)
        Assert.Equal(0.0, TORTERIOAcTools.CurvePointAngle(pl, New Point3d(6, 5, 0)))

        Assert.Equal(1, TORTERIOAcTools.CurveClosedType(TestDrawing.Obj(Of Curve)(db, "2B"), 0.01))
        Assert.Equal(2, TORTERIOAcTools.CurveClosedType(TestDrawing.Obj(Of Curve)(db, "2C"), 0.01))
        Assert.Equal(0, TORTERIOAcTools.CurveClosedType(TestDrawing.Obj(Of Curve)(db, "2C"), 0.0001))
        Assert.Equal(0, TORTERIOAcTools.CurveClosedType(Nothing, 1))

        ' Projected onto XY: the arc keeps its shape, Z becomes 0.
        Dim raised As Entity = TestDrawing.Obj(Of Entity)(db, "2D")
        Dim flat = TORTERIOAcTools.CurveProject(raised)
        AssertPoint(20, 0, flat.EndPoint)
        Assert.Equal(10 + 5 * Math.PI, TORTERIOAcTools.CurveLength(flat), 9)
        ' The curve's point nearest to (6,-20) seen along Z (on the arc about (15,0)), at the curve's elevation.
        Dim d = Math.Sqrt(9 * 9 + 20 * 20)
        AssertPoint(15 - 5 * 9 / d, -5 * 20 / d, TORTERIOAcTools.getPntatXY(raised, New Point2d(6, -20)), 5)

        Using ta = db.TransactionManager.StartTransaction()
            Dim ln = CType(ta.GetObject(db.GetObjectId(False, New Handle(&H2E), 0), OpenMode.ForWrite), Line)
            Assert.Equal(4.0, TORTERIOAcTools.LineGetLength(ln))
            Assert.True(TORTERIOAcTools.LineSetLength(ln, 10))
            AssertPoint(10, 0, ln.EndPoint)
            Assert.False(TORTERIOAcTools.LineSetLength(ln, 0))
            ta.Commit()
        End Using
        AssertPoint(1, 7, TORTERIOAcTools.LineSetLength(New Point3d(1, 1, 0), New Point3d(1, 3, 0), 6))
        AssertPoint(0, 0, TORTERIOAcTools.LineSetLength(New Point3d(1, 1, 0), New Point3d(1, 1, 0), 6))
    End Sub

    <Fact>
    Public Sub SplittingAPolylineOnItsArcGivesTwoPiecesAndDropsSplitPointsAtItsEnds()
        Dim doc = TestDrawing.Open("split.dwg", ArcPolyline)
        Dim db = doc.Database
        Using ta = db.TransactionManager.StartTransaction()
            Dim pl As Curve = ta.GetObject(db.GetObjectId(False, New Handle(&H2A), 0), OpenMode.ForRead)
            Dim at = Pts(6, -2, 12, 0)
            Dim pieces = TORTERIOAcTools.getSplitCurves(ta, doc, pl, at, 0.001, 1)
            Assert.Equal(2, pieces.Count)
            Assert.Equal(1, at.Count)
            Dim first = CType(pieces(0), Curve), second = CType(pieces(1), Curve)
            AssertPoint(0, 0, first.StartPoint)
            AssertPoint(6, -2, first.EndPoint)
            Assert.Equal(4 + Math.PI, TORTERIOAcTools.CurveLength(first), 9)
            AssertPoint(12, 0, second.EndPoint)
            ' The helper polyline added to model space for the split is erased again.
            Dim ms = CType(ta.GetObject(db.CurrentSpaceId, OpenMode.ForRead), BlockTableRecord)
            Assert.Single(ms.Cast(Of ObjectId).Where(Function(x) Not x.IsErased))

            Assert.Equal(0, TORTERIOAcTools.getSplitCurves(ta, db, pl, New Point3dCollection, 0.001, 1).Count)
            Assert.Equal(0, TORTERIOAcTools.getSplitCurves(ta, db, Nothing, Pts(6, -2), 0.001, 1).Count)
            ' A curve that cannot be exploded is split as a copy; the caller's own curve stays usable.
            Dim kreis As New Circle(New Point3d(0, 0, 0), Vector3d.ZAxis, 5)
            TORTERIOAcTools.getSplitCurves(ta, db, kreis, Pts(5, 0), 0.001, 1)
            Assert.False(kreis.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub IntersectionsOfALineAndACircle()
        Dim doc = TestDrawing.Open("cross.dwg",
            "Line Handle=2A StartPoint=-10,0,0 EndPoint=10,0,0",
            "Circle Handle=2B Center=0,0,0 Radius=5",
            "Line Handle=2C StartPoint=-2,3,7 EndPoint=2,3,7")
        Dim db = doc.Database
        Dim line = TestDrawing.Obj(Of Curve)(db, "2A"), circle = TestDrawing.Obj(Of Curve)(db, "2B")
        Dim hits = TORTERIOAcTools.getIntersectPoints(line, circle, Intersect.OnBothOperands)
        Assert.Equal({-5.0, 5}, hits.Cast(Of Point3d).Select(Function(p) Math.Round(p.X, 9)).OrderBy(Function(x) x))
        Assert.All(hits.Cast(Of Point3d), Sub(p) Assert.Equal(0.0, p.Y, 9))

        ' The short line at Y=3 reaches the circle only when extended; it meets it at X = -4 and 4.
        Dim shortLine As Entity = TestDrawing.Obj(Of Entity)(db, "2C")
        Dim circleEnt As Entity = circle
        Assert.Equal(0, TORTERIOAcTools.getIntersectPoints(shortLine, circleEnt, Intersect.OnBothOperands).Count)
        Dim extended = TORTERIOAcTools.getIntersectPoints(shortLine, circleEnt, Intersect.ExtendThis)
        Assert.Equal({-4.0, 4}, extended.Cast(Of Point3d).Select(Function(p) Math.Round(p.X, 9)).OrderBy(Function(x) x))
        Dim shortCurve As Curve = shortLine
        Assert.Equal(2, TORTERIOAcTools.getIntersectPoints(shortCurve, circle, Intersect.ExtendThis, New Plane()).Count)
    End Sub

    <Fact>
    Public Sub CleaningDuplicatePointsKeepsPointsFartherThanTheToleranceFromTheLastKept()
        Dim res = TORTERIOAcTools.cleanDuplicatePoints(Pts(0, 0, 0.5, 0, 1.2, 0, 1.2, 0.5), 1, False)
        Assert.Equal({0, 1.2}, res.Cast(Of Point3d).Select(Function(p) p.X))
        Dim ring = TORTERIOAcTools.cleanDuplicatePoints(Pts(0, 0, 5, 0, 5, 5, 0, 0.5), 1, True)
        Assert.Equal(3, ring.Count)
    End Sub

    ' ---- plane and 2D math ----

    <Fact>
    Public Sub ZFromThePlaneThroughThreePoints()
        ' P1 (1,1,0), P2 (0,0,1), P3 (0,1,2): at (0.5,0.5) the plane is at Z 0.5.
        Assert.Equal(0.5, TORTERIOAcTools.TORTERIOMath_ZfromPlane(1, 1, 0, 0, 0, 1, 0, 1, 2, 0.5, 0.5), 9)
        Assert.Equal(0.5, TORTERIOAcTools.TORTERIOMath_ZfromPlane(New Point3d(1, 1, 0), New Point3d(0, 0, 1), New Point3d(0, 1, 2), New Point3d(0.5, 0.5, 99)), 9)
        ' P2 straight above P1 in Y only: the Y branch solves it.
        Assert.Equal(3.0, TORTERIOAcTools.TORTERIOMath_ZfromPlane(0, 0, 0, 0, 2, 2, 1, 0, 0, 0, 3), 9)

        Dim fromId = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.unknown)
        Assert.Equal(0.0, TORTERIOAcTools.TORTERIOMath_ZfromPlane(0, 0, 1, 1, 1, 2, 2, 2, 3, 5, 5))
        Assert.Contains("Ebenenberechnung nicht möglich, Punkte liegen auf einer Linie oder sind ident", Messages(fromId))
    End Sub

    <Fact>
    Public Sub AnglesAndPolarPointsAndTheNearestPoint()
        Assert.Equal(5 * Math.PI / 4, TORTERIOAcTools.getAngle(Point3d.Origin, New Point3d(-1, -1, 7)), 9)
        Assert.Equal(3 * Math.PI / 2, TORTERIOAcTools.getAngle(Point2d.Origin, New Point2d(0, -2)), 9)
        Assert.Equal(Math.PI, TORTERIOAcTools.getAngle({1.0, 0}, {0.0, 0, 5}), 9)
        Assert.Equal(20.0, TORTERIOAcTools.getAngleDiff(350 * Math.PI / 180, 10 * Math.PI / 180) * 180 / Math.PI, 9)
        Assert.Equal(-20.0, TORTERIOAcTools.getAngleDiff(10 * Math.PI / 180, -10 * Math.PI / 180) * 180 / Math.PI, 9)

        AssertPoint(1, 4, TORTERIOAcTools.getPolarPoint(New Point3d(1, 2, 3), 2, Math.PI / 2), 3)
        Dim p2 = TORTERIOAcTools.getPolarPoint(New Point2d(1, 2), 2, Math.PI)
        Assert.Equal(-1.0, p2.X, 9)
        Assert.Equal({3.0, 2, 0}, TORTERIOAcTools.getPolarPoint({1.0, 2}, 2, 0).Select(Function(v) Math.Round(v, 9)))

        ' Ties keep the first point; an empty collection gives the origin.
        Dim near = TORTERIOAcTools.getNearestPointInCollection(New Point3d(5, 0, 0), Pts(9, 0, 5, 3, 5, -3))
        AssertPoint(5, 3, near)
        AssertPoint(0, 0, TORTERIOAcTools.getNearestPointInCollection(New Point3d(5, 0, 0), New Point3dCollection))
        Assert.Equal(New Vector3d(3, 4, 5), TORTERIOAcTools.TORTERIOGetVectorTo(New Point3d(1, 1, 1), New Point3d(4, 5, 6)))
    End Sub

End Class
