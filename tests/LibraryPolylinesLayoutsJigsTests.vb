Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports HostStandIn
Imports TORTERIO.SolnoRel
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

''' <summary>The library: BPoly, KPoly, MPolygon, polylines and offsets, layouts, jigs.</summary>
Public Class LibraryPolylinesLayoutsJigsTests

    ''' <summary>
    ''' Shared tolerance for every point comparison in these tests, 1e-6 for both point and vector
    ''' checks, so that points computed through offsets, rotations and catenaries still count as
    ''' equal to the exact expected values.
    ''' </summary>
    Private Shared ReadOnly Tol As New Tolerance(0.000001, 0.000001)

    ''' <summary>
    ''' Builds a closed rectangle with zero bulges and widths, running counterclockwise when
    ''' x0&lt;x1 and y0&lt;y1. For example, Sq(0,0,4,2) gives (0,0),(4,0),(4,2),(0,2) with area 8.
    ''' Passing it through revertLwPoly gives the clockwise twin that the sign tests use.
    ''' </summary>
    Private Shared Function Sq(x0 As Double, y0 As Double, x1 As Double, y1 As Double) As Polyline
        Dim pl As New Polyline()
        pl.AddVertexAt(0, New Point2d(x0, y0), 0, 0, 0)
        pl.AddVertexAt(1, New Point2d(x1, y0), 0, 0, 0)
        pl.AddVertexAt(2, New Point2d(x1, y1), 0, 0, 0)
        pl.AddVertexAt(3, New Point2d(x0, y1), 0, 0, 0)
        pl.Closed = True
        Return pl
    End Function

    ''' <summary>
    ''' Reads the vertices in index order. The closing segment is not repeated, so a closed square
    ''' yields exactly four points.
    ''' </summary>
    Private Shared Function Pts(pl As Polyline) As Point2d()
        Return Enumerable.Range(0, pl.NumberOfVertices).Select(Function(i) pl.GetPoint2dAt(i)).ToArray()
    End Function

    ''' <summary>
    ''' The length check comes first because Zip stops at the shorter array and would otherwise let
    ''' a truncated result pass. Points are compared with Tol instead of exactly, and the failure
    ''' text prints both lists in full.
    ''' </summary>
    Private Shared Sub AssertPts(expected As Point2d(), actual As Point2d())
        Assert.True(expected.Length = actual.Length AndAlso expected.Zip(actual, Function(a, b) a.IsEqualTo(b, Tol)).All(Function(x) x),
                    "expected " & String.Join(" ", expected) & ", got " & String.Join(" ", actual))
    End Sub

    ''' <summary>
    ''' Returns the text of every message logged after the given id, of any type. Tests take
    ''' MessagesLastID before the call under test and then compare the exact list, so an extra
    ''' message or a missing one fails the test.
    ''' </summary>
    Private Shared Function MessagesSince(id As Long) As List(Of String)
        Return getMessages(MsgTypes.unknown, id).Select(Function(m) m.Message).ToList()
    End Function

    ''' <summary>
    ''' Opens the current space in its own transaction and keeps only the entries that cast to T.
    ''' This lets a test count what a command wrote, for example Assert.Single for exactly one
    ''' polyline.
    ''' </summary>
    Private Shared Function InSpace(Of T As Entity)(db As Database) As List(Of T)
        Using ta = db.TransactionManager.StartTransaction()
            Dim sp = CType(ta.GetObject(db.CurrentSpaceId, OpenMode.ForRead), BlockTableRecord)
            Return sp.Cast(Of ObjectId)().Select(Function(id) TryCast(ta.GetObject(id, OpenMode.ForRead), T)).Where(Function(e) e IsNot Nothing).ToList()
        End Using
    End Function

    ' ---------------- BPoly ----------------

    Private Shared ReadOnly Crossing As String() = {
        "Line Handle=A1 StartPoint=0,-5,0 EndPoint=0,15,0",
        "Line Handle=A2 StartPoint=10,-5,0 EndPoint=10,15,0",
        "Line Handle=A3 StartPoint=-5,0,0 EndPoint=15,0,0",
        "Line Handle=A4 StartPoint=-5,10,0 EndPoint=15,10,0"}

    ''' <summary>
    ''' Gives the corners of the selection window in order around the rectangle. The windows used
    ''' here reach well past every test entity, so nothing is lost to the window edge.
    ''' </summary>
    Private Shared Function View(x0 As Double, y0 As Double, x1 As Double, y1 As Double) As Point3dCollection
        Return New Point3dCollection({New Point3d(x0, y0, 0), New Point3d(x1, y0, 0), New Point3d(x1, y1, 0), New Point3d(x0, y1, 0)})
    End Function

    <Fact>
    Public Sub OutlineAroundAPointInsideFourCrossingLines()
        ' The four Crossing lines form a # pattern that meets at (0,0), (10,0), (0,10) and
        ' (10,10). The pick point (3,4) lies in the middle cell, so the line stubs beyond the
        ' crossings must be cut away to leave the 10 by 10 square.
        Dim doc = TestDrawing.Open("bpoly.dwg", Crossing)
        Using ta = doc.TransactionManager.StartTransaction()
            ' Selection, preparation and outline search all run in the same transaction, in this
            ' order. The prepared data is then finalized once the search is done.
            Dim sel = TORTERIOAcBPoly.getBaseSelection(doc, ta, View(-20, -20, 30, 30), "*", "*")
            Dim data = TORTERIOAcBPoly.prepareBaseSelection(doc, ta, sel)
            Dim outline = CType(TORTERIOAcBPoly.findOutline(doc, ta, New Point3d(3, 4, 0), data), Polyline)
            data.myFinalize()
            Assert.True(outline.Closed)
            Assert.Equal(4, outline.NumberOfVertices)
            Assert.Equal(100, outline.Area, 9)
            ' The test does not fix the start vertex or direction of the outline, so the points
            ' are sorted by X and then Y before comparing. The comparison is exact, with no
            ' tolerance.
            Assert.Equal({New Point2d(0, 0), New Point2d(0, 10), New Point2d(10, 0), New Point2d(10, 10)},
                         Pts(outline).OrderBy(Function(p) p.X).ThenBy(Function(p) p.Y).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub PolylineIsExplodedAndCircleSplitIntoArcs_PointOutsideEveryLoopGivesNothing()
        ' The circle's centre lies on the square's right side and its radius is 3, so the circle
        ' crosses that side at (10,2) and (10,8). The closed polyline is split into segments and
        ' the circle into arcs at those points. Line B3 lies far away and encloses nothing.
        Dim doc = TestDrawing.Open("bpoly2.dwg",
            "Polyline Handle=B1 Closed=True Vertices=0,0;10,0;10,10;0,10",
            "Circle Handle=B2 Center=10,5,0 Radius=3",
            "Line Handle=B3 StartPoint=40,40,0 EndPoint=50,40,0")
        Using ta = doc.TransactionManager.StartTransaction()
            Dim sel = TORTERIOAcBPoly.getBaseSelection(doc, ta, View(-20, -20, 60, 60), "*", "*")
            ' All three entities fall inside the window, including the stray line B3.
            Assert.Equal(3, sel.Count)
            Dim data = TORTERIOAcBPoly.prepareBaseSelection(doc, ta, sel)
            ' The lens inside the square and the circle: the square's side from (10,2) to (10,8) and the circle's arc through (7,5).
            Dim lens = CType(TORTERIOAcBPoly.findOutline(doc, ta, New Point3d(9, 5, 0), data), Polyline)
            ' The lens is the left half of the radius-3 disc: π·9/2 ≈ 14.137. It is checked to 6
            ' places, which holds only if the arc is kept as a true arc rather than chords.
            Assert.Equal(Math.PI * 9 / 2, lens.Area, 6)
            ' (30,30) lies outside both the square and the circle, and B3 bounds no region, so the
            ' search returns Nothing instead of an outline.
            Assert.Null(TORTERIOAcBPoly.findOutline(doc, ta, New Point3d(30, 30, 0), data))
            data.myFinalize()
        End Using
    End Sub

    <Fact>
    Public Sub CreateBPolyCancelledAtThePickWritesNothing()
        ' Pressing Escape at the pick prompt is the path under test here.
        Dim doc = TestDrawing.Open("bpoly3.dwg", Crossing)
        Dim before = Host.ListDrawing(doc.Database)
        Dim id = MessagesLastID()
        Host.Input.Enqueue("ESC")
        TORTERIOAcBPoly.createBPoly(doc)
        ' The drawing listing is unchanged, and exactly one message is logged: the generic error
        ' text.
        Assert.Equal(before, Host.ListDrawing(doc.Database))
        Assert.Equal({"Unbekannter Fehler aufgetreten"}, MessagesSince(id))
    End Sub

    <Fact>
    Public Sub CreateBPolyReadsTheViewAndEndsAtTheHostsNativePixelCall()
        ' With a pick point supplied, the command gets past the prompt and continues into the view
        ' handling.
        Dim doc = TestDrawing.Open("bpoly4.dwg", Crossing)
        Dim before = Host.ListDrawing(doc.Database)
        Host.Input.Enqueue("3,4")
        ' VIEWCTR and SCREENSIZE are read; the pixel↔world conversion is the host's native one, not here.
        Assert.Throws(Of DllNotFoundException)(Sub() TORTERIOAcBPoly.createBPoly(doc))
        ' The drawing listing still matches its earlier state, so nothing was written before the
        ' exception.
        Assert.Equal(before, Host.ListDrawing(doc.Database))
    End Sub

    ' ---------------- KPoly ----------------

    Private Shared Function PathLength(pts As IEnumerable(Of Point2d)) As Double
        ' Sums the straight distances between consecutive points. A single point gives Range(1,0),
        ' which is empty, so the length is 0. An empty input would give a count of −1, and
        ' Enumerable.Range throws for that.
        Dim a = pts.ToArray()
        Return Enumerable.Range(1, a.Length - 1).Sum(Function(i) a(i - 1).GetDistanceTo(a(i)))
    End Function

    <Fact>
    Public Sub CreateKPolyHangsChainsOfTheGivenLengthsFromPointToPoint()
        ' The input queue reads: 100 points per span, start (0,0), first span to (10,0) with
        ' length 12, second span to (20,0) with length 11, then an empty answer to stop.
        Dim doc = TestDrawing.Open("kpoly.dwg")
        ' Points per span, first point, then per span its end point and target length; Enter ends the input.
        Host.Input.Enqueue("100", "0,0", "10,0", "12", "20,0", "11", "")
        TORTERIOAcKPoly.createKPoly(doc)
        ' Both spans are joined into a single polyline.
        Dim p = Pts(Assert.Single(InSpace(Of Polyline)(doc.Database)))
        ' The shared vertex at (10,0) splits the point list into the two spans. It is counted in
        ' both halves, through Take(firstEnd + 1) and Skip(firstEnd).
        Dim firstEnd = Array.FindIndex(p, Function(v) v.IsEqualTo(New Point2d(10, 0), Tol))
        Assert.True(firstEnd > 0, "the first span ends at its point")
        Assert.Equal(New Point2d(0, 0), p(0))
        Assert.True(p(p.Length - 1).IsEqualTo(New Point2d(20, 0), Tol))
        ' The vertices kept of each span follow its catenary, so the spans are a little shorter than their targets.
        Assert.InRange(PathLength(p.Take(firstEnd + 1)), 11.9, 12)
        Assert.InRange(PathLength(p.Skip(firstEnd)), 10.9, 11)
        ' Every vertex lies at or below the chord y = 0, allowing for rounding, so the chains hang
        ' downward and never bulge upward.
        Assert.True(p.All(Function(v) v.Y <= 0.000001))
    End Sub

    <Fact>
    Public Sub KettenLinieHasTheLengthOrSagAskedFor_InThePlaneOfBothPoints()
        TestDrawing.Open("kette.dwg")
        ' The last argument, 0.01, is the segment spacing. The results come back as an untyped
        ' collection and are cast to Point2d.
        Dim chain = TORTERIOAcKPoly.getKettenLinie(New Point2d(0, 0), New Point2d(10, 2), 13, 0.01).Cast(Of Point2d)().ToArray()
        ' For the span from (0,0) to (10,2), the polyline length matches the target 13 to four
        ' places, and the chain ends exactly at the target point.
        Assert.Equal(13, PathLength(chain), 4)
        Assert.True(chain.Last().IsEqualTo(New Point2d(10, 2), Tol))
        ' From right to left the same chain hangs, walked the other way.
        Dim back = TORTERIOAcKPoly.getKettenLinie(New Point2d(10, 2), New Point2d(0, 0), 13, 0.01).Cast(Of Point2d)().ToArray()
        Assert.Equal(13, PathLength(back), 4)
        Assert.True(back.Last().IsEqualTo(New Point2d(0, 0), Tol))
        ' The chain walked in the opposite direction is the same curve, so its lowest Y agrees to
        ' three places even though the sample points differ.
        Assert.Equal(chain.Min(Function(v) v.Y), back.Min(Function(v) v.Y), 3)

        ' By sag: the lowest point lies the given depth below the chord (within the search's 0.01).
        Dim sag = TORTERIOAcKPoly.getKettenLinie2(New Point2d(0, 0), New Point2d(10, 0), 2, 0.01).Cast(Of Point2d)()
        Assert.Equal(-2, sag.Min(Function(v) v.Y), 1)

        ' In 3D the chain hangs in Z in the vertical plane through both points, as the flat one does in Y.
        Dim flat = TORTERIOAcKPoly.getKettenLinie(New Point2d(0, 0), New Point2d(10, 0), 12, 0.01).Cast(Of Point2d)()
        ' The chord runs along Y at x = 1, z = 5, so the vertical plane through both points is x =
        ' 1.
        Dim chain3d = TORTERIOAcKPoly.getKettenLinie(New Point3d(1, 1, 5), New Point3d(1, 11, 5), 12, 0.01).Cast(Of Point3d)().ToArray()
        Assert.True(chain3d.All(Function(v) Math.Abs(v.X - 1) < 0.000001))
        Assert.True(chain3d.Last().IsEqualTo(New Point3d(1, 11, 5), Tol))
        ' The 3D chain dips below its chord in Z by exactly as much as the flat chain dips in Y,
        ' to nine places. For example, if the flat minimum is −2.5, the 3D minimum is 2.5.
        Assert.Equal(5 + flat.Min(Function(v) v.Y), chain3d.Min(Function(v) v.Z), 9)
    End Sub

    <Fact>
    Public Sub KettenLinieRefusesShortLengthsAndVerticalSpans_TheCommandTooAndDrawsNothing()
        Dim doc = TestDrawing.Open("kpoly2.dwg")
        Dim id = MessagesLastID()
        ' A length of 9 is shorter than the chord of 10, so the result is an empty collection.
        Assert.Empty(TORTERIOAcKPoly.getKettenLinie(New Point2d(0, 0), New Point2d(10, 0), 9, 0.1))
        ' A length equal to the chord gives a straight chain made of only its two end points.
        Assert.Equal(2, TORTERIOAcKPoly.getKettenLinie(New Point2d(0, 0), New Point2d(10, 0), 10, 0.1).Count)
        ' A span with equal X, here from (0,0) to (0,10), gives an empty result.
        Assert.Empty(TORTERIOAcKPoly.getKettenLinie(New Point2d(0, 0), New Point2d(0, 10), 12, 0.1))
        ' A sag of 0 also gives just the two end points.
        Assert.Equal(2, TORTERIOAcKPoly.getKettenLinie2(New Point2d(0, 0), New Point2d(10, 0), 0, 0.1).Count)
        ' Across these four calls, exactly two messages are logged, in this order.
        Assert.Equal({"Durchhang für Ziellänge < gestreckte Länge nicht berechenbar (3)", "Durchhang für Segmentierungsabstand <= 0 nicht berechenbar (1)"}, MessagesSince(id))

        id = MessagesLastID()
        ' This queue holds 20 points per span, start (0,0), and a span to (10,0) with target
        ' length 10. No empty answer is queued because the command stops at that span.
        Host.Input.Enqueue("20", "0,0", "10,0", "10")
        TORTERIOAcKPoly.createKPoly(doc)
        ' No polyline is written, and the single abort message is logged.
        Assert.Empty(InSpace(Of Polyline)(doc.Database))
        Assert.Equal({"Fehler: gestreckte Länge > Ziellänge, Abbruch"}, MessagesSince(id))
    End Sub

    ' ---------------- MPolygon ----------------

    <Fact>
    Public Sub PointInAnIslandOfTheOutlineIsOutside()
        TestDrawing.Open("mpoly.dwg")
        Dim outline = Sq(0, 0, 10, 10)
        ' The islands are a radius-2 circle at (5,5) and the square from 7,7 to 9,9. The circle
        ' reaches only x = 7 at y = 5, so the two islands do not overlap.
        Dim islands As New DBObjectCollection From {New Circle(New Point3d(5, 5, 0), Vector3d.ZAxis, 2), Sq(7, 7, 9, 9)}
        Dim mp = TORTERIOAcMPolygon.getMPolyFromEnts(outline, islands, 0.0001)
        ' The area is the outline minus both islands: 100 − 4π − 4 ≈ 83.434.
        Assert.Equal(100 - Math.PI * 4 - 4, mp.Area, 9)
        ' (1,1) lies in the solid part. (5,5) is in the circle island and (8,8) in the square
        ' island, so both are outside, as is (20,5) beyond the outline.
        Assert.True(TORTERIOAcMPolygon.isPointInside(mp, New Point3d(1, 1, 0), 0.0001))
        Assert.False(TORTERIOAcMPolygon.isPointInside(mp, New Point3d(5, 5, 0), 0.0001))
        Assert.False(TORTERIOAcMPolygon.isPointInside(mp, New Point3d(8, 8, 0), 0.0001))
        Assert.False(TORTERIOAcMPolygon.isPointInside(mp, New Point3d(20, 5, 0), 0.0001))

        ' MPolygon_TORTERIO, built from the same outline and islands, gives the same four answers
        ' through isInside2D.
        Dim own As New MPolygon_TORTERIO(outline, islands)
        Assert.True(own.isInside2D(New Point3d(1, 1, 0)))
        Assert.False(own.isInside2D(New Point3d(5, 5, 0)))
        Assert.False(own.isInside2D(New Point3d(8, 8, 0)))
        Assert.False(own.isInside2D(New Point3d(20, 5, 0)))
    End Sub

    <Fact>
    Public Sub MPolygonOfAClockwiseOutlineIsTurnedToPositiveArea_OpenOrOtherCurvesGiveNothing()
        TestDrawing.Open("mpoly2.dwg")
        ' The clockwise 4 by 2 rectangle still yields area 8, because its outline is turned to
        ' positive area.
        Dim cw = TORTERIOAcPLine.revertLwPoly(Sq(0, 0, 4, 2))
        Assert.Equal(8, TORTERIOAcMPolygon.getMPolyFromEnt(cw).Area, 9)
        ' This builds a closed simple 2D polyline for the triangle (0,0),(4,0),(4,2), with zero
        ' elevation and widths and no bulges. Its area is half of 4 by 2, which is 4.
        Dim pl2d As New Polyline2d(Poly2dType.SimplePoly, New Point3dCollection({New Point3d(0, 0, 0), New Point3d(4, 0, 0), New Point3d(4, 2, 0)}), 0, True, 0, 0, Nothing)
        Assert.Equal(4, TORTERIOAcMPolygon.getMPolyFromEnt(pl2d).Area, 9)

        Dim id = MessagesLastID()
        Dim open = Sq(0, 0, 4, 2)
        ' The same rectangle left open cannot form a region.
        open.Closed = False
        Assert.Null(TORTERIOAcMPolygon.getMPolyFromEnt(open))
        ' A single line with no islands also gives Nothing.
        Assert.Null(TORTERIOAcMPolygon.getMPolyFromEnts(New Line(New Point3d(0, 0, 0), New Point3d(1, 1, 0)), Nothing, 0.0001))
        ' The two failed calls together log exactly one message.
        Assert.Equal({"Fehler bei Erstellung eines MPolygons"}, MessagesSince(id))
    End Sub

    <Fact>
    Public Sub OwnMPolygonFollowsArcs_AddedIslands_AndGivesTheArea()
        TestDrawing.Open("mpoly3.dwg")
        Dim circle As New Circle(New Point3d(0, 0, 0), Vector3d.ZAxis, 10)
        ' Only the radius-10 circle is given here; the island is added later.
        Dim own As New MPolygon_TORTERIO(circle)
        ' Inside the arc, outside the square of its quadrant points.
        Assert.True(own.isInside2D(New Point3d(9.85, 1, 0)))
        own.addIsland(Sq(-1, -1, 1, 1))
        ' An island added after construction takes part in the inside test, so the centre is now
        ' outside.
        Assert.False(own.isInside2D(New Point3d(0, 0, 0)))
        ' Outline index 0, the circle, comes back as 30 points.
        Assert.Equal(30, own.getOutlinePnts(0).Count)
        ' getArea is signed: the counterclockwise rectangle gives +8 and its reversed twin gives
        ' −8. This differs from getMPolyFromEnt, which turns a clockwise outline positive.
        Assert.Equal(8, MPolygon_TORTERIO.getArea(Sq(0, 0, 4, 2)), 9)
        Assert.Equal(-8, MPolygon_TORTERIO.getArea(TORTERIOAcPLine.revertLwPoly(Sq(0, 0, 4, 2))), 9)
    End Sub

    ' ---------------- polylines and offsets ----------------

    <Fact>
    Public Sub PolyOffsetPutsAClosedPolylineOutwardsByOne()
        Dim doc = TestDrawing.Open("offset.dwg")
        ' Both turning directions are offset by 1 with the last argument True, and both results go
        ' outward. This shows the side does not depend on the vertex order.
        For Each poly In {Sq(0, 0, 10, 10), TORTERIOAcPLine.revertLwPoly(Sq(0, 0, 10, 10))}
            Dim res = TORTERIOAcPLine.PolyOffset(doc, poly, 1, True)
            ' The result holds exactly one object, and it is a polyline.
            Dim pl = CType(Assert.Single(res.Cast(Of DBObject)()), Polyline)
            Assert.True(pl.Closed)
            Assert.Equal(144, pl.Area, 9)
            ' The corners stay sharp: four vertices, with no arcs added at the corners.
            Assert.Equal({New Point2d(-1, -1), New Point2d(-1, 11), New Point2d(11, -1), New Point2d(11, 11)},
                         Pts(pl).OrderBy(Function(p) p.X).ThenBy(Function(p) p.Y).ToArray())
        Next
    End Sub

    <Fact>
    Public Sub ArcCircleLineAnd2dPolylineBecomeLightWeightPolylines()
        Dim doc = TestDrawing.Open("lw.dwg", "Polyline2d Handle=D1 Closed=True Vertices=0,0;4,0,1;4,2")
        ' A quarter arc of radius 2 about (1,1) runs from (3,1) to (1,3). Its bulge is tan(θ/4)
        ' with θ = π/2, so tan(π/8) ≈ 0.4142.
        Dim quarter = TORTERIOAcPLine.createLwPolyWCS(New Arc(New Point3d(1, 1, 0), 2, 0, Math.PI / 2))
        AssertPts({New Point2d(3, 1), New Point2d(1, 3)}, Pts(quarter))
        Assert.Equal(Math.Tan(Math.PI / 8), quarter.GetBulgeAt(0), 12)
        ' An arc through 0°: start 350°, end 10°.
        Dim wrapped = TORTERIOAcPLine.createLwPolyWCS(New Arc(New Point3d(0, 0, 0), 1, 35 * Math.PI / 18, Math.PI / 18))
        ' Only the 20° span across zero is used, not 340°, so the bulge is tan(π/36) ≈ 0.0875.
        Assert.Equal(Math.Tan(Math.PI / 36), wrapped.GetBulgeAt(0), 12)
        ' A circle becomes a closed polyline whose area equals the circle's, 4π ≈ 12.566.
        Dim circle = TORTERIOAcPLine.createLwPolyWCS(New Circle(New Point3d(0, 0, 0), Vector3d.ZAxis, 2))
        Assert.True(circle.Closed)
        Assert.Equal(4 * Math.PI, circle.Area, 9)
        ' A line at z = 5 gives two vertices holding its X and Y.
        Assert.Equal({New Point2d(1, 2), New Point2d(3, 4)}, Pts(TORTERIOAcPLine.createLwPolyWCS(New Line(New Point3d(1, 2, 5), New Point3d(3, 4, 5)))))

        Dim lw = TORTERIOAcPLine.createLwPolyWCS(TestDrawing.Obj(Of Polyline2d)(doc.Database, "D1"))
        Assert.True(lw.Closed)
        ' D1 keeps its three vertices. Its bulge of 1 on the segment from (4,0) to (4,2) stays at
        ' index 1, a half circle.
        Assert.Equal({New Point2d(0, 0), New Point2d(4, 0), New Point2d(4, 2)}, Pts(lw))
        Assert.Equal({0.0, 1.0, 0.0}, Enumerable.Range(0, 3).Select(Function(i) lw.GetBulgeAt(i)).ToArray())
    End Sub

    <Fact>
    Public Sub RevertedPolylineRunsBackWithItsBulgesTurned()
        TestDrawing.Open("revert.dwg")
        Dim pl As New Polyline()
        pl.AddVertexAt(0, New Point2d(0, 0), 0.5, 0, 0)
        pl.AddVertexAt(1, New Point2d(4, 0), 0, 0, 0)
        pl.AddVertexAt(2, New Point2d(4, 3), -0.25, 0, 0)
        pl.Closed = True
        Dim rev = TORTERIOAcPLine.revertLwPoly(pl)
        Assert.True(rev.Closed)
        ' The vertices come back in reverse order.
        Assert.Equal({New Point2d(4, 3), New Point2d(4, 0), New Point2d(0, 0)}, Pts(rev))
        ' Each segment's bulge moves to the vertex at its other end, with the sign flipped. For
        ' example, the closing segment (4,3)→(0,0) had −0.25, so its reverse (0,0)→(4,3) gets
        ' 0.25.
        Assert.Equal({-0.0, -0.5, 0.25}, Enumerable.Range(0, 3).Select(Function(i) rev.GetBulgeAt(i)).ToArray())
        ' The area is unchanged because Area is unsigned.
        Assert.Equal(pl.Area, rev.Area, 9)
        ' A Nothing input gives Nothing.
        Assert.Null(TORTERIOAcPLine.revertLwPoly(Nothing))
    End Sub

    <Fact>
    Public Sub PolyOffsetInwards_NotBeyondTheMiddle_OpenCurvesAsTheyCome_ZeroAsACopy()
        Dim doc = TestDrawing.Open("offset2.dwg")
        Dim inner = CType(TORTERIOAcPLine.PolyOffset(doc, Sq(0, 0, 10, 10), -1, True)(0), Polyline)
        ' Inward by 1, the 10 by 10 square becomes 8 by 8, area 64.
        Assert.Equal(64, inner.Area, 9)
        ' An open curve takes the side of the distance as it is: a positive distance to the right of its direction.
        Dim side = CType(TORTERIOAcPLine.PolyOffset(doc, New Line(New Point3d(0, 0, 0), New Point3d(10, 0, 0)), 1, False)(0), Line)
        ' For the line along +X, a distance of 1 lands at y = −1.
        Assert.Equal(New Point3d(0, -1, 0), side.StartPoint)
        Dim copy = TORTERIOAcPLine.PolyOffset(doc, Sq(0, 0, 10, 10), 0, True)
        ' A distance of 0 returns a single copy with the original area of 100.
        Assert.Equal(100, CType(Assert.Single(copy.Cast(Of DBObject)()), Polyline).Area, 9)
        ' Inwards by more than half its width there is no offset; the outward side does not count.
        Dim id = MessagesLastID()
        ' Half the width is 5, so −6 has no inward result, and Nothing is returned.
        Assert.Null(TORTERIOAcPLine.PolyOffset(doc, Sq(0, 0, 10, 10), -6, True))
        Assert.Equal({"Fehler bei AutoCAD-Offset-Rechnung (voraussichtlich Flächenpolygon zu eng für Offset)"}, MessagesSince(id))
    End Sub

    <Fact>
    Public Sub OuterSignFollowsTheTurnOfTheOutline()
        Dim doc = TestDrawing.Open("offset3.dwg")
        Dim ccw = Sq(0, 0, 10, 10)
        Dim cw = TORTERIOAcPLine.revertLwPoly(Sq(0, 0, 10, 10))
        ' The counterclockwise outline gives +1 as its outward sign and the clockwise outline
        ' gives −1, both at test distance 1.
        Assert.Equal(1.0, TORTERIOAcPLine.PolyOffset_getOffSetToOuterSign(doc, ccw, 1))
        Assert.Equal(-1.0, TORTERIOAcPLine.PolyOffset_getOffSetToOuterSign(doc, cw, 1))
        ' Inwards each test distance (0.2, 2, 20 …) shrinks the outline below 95 % or turns it over: the outward side decides.
        Assert.Equal(-1.0, TORTERIOAcPLine.PolyOffset_getOffSetToOuterSign(doc, cw, 2))
        ' offsetCurve applies the distance as given. On the clockwise outline, −1 points outward,
        ' which is the sign returned above, so the result is the 12 by 12 square with area 144.
        Assert.Equal(144, CType(TORTERIOAcPLine.offsetCurve(doc, cw, -1, True)(0), Curve).Area, 9)
    End Sub

    <Fact>
    Public Sub WidthCorrectionCutsSharpSpikesOfContinuousOrNewPolylines()
        Dim doc = TestDrawing.Open("width.dwg",
            "Polyline Handle=E1 Vertices=0,0;10,0;0,1",
            "Polyline Handle=E2 Linetype=Continuous Vertices=0,0;10,0;0,1")
        ' The lambda mutates the polyline it is given: it sets the constant width to 0.2, applies
        ' the correction, and reports the new vertex count. Calls on the same polyline therefore
        ' build on each other.
        Dim spike = Function(pl As Polyline, maxPeak As Double) As Integer
                        pl.ConstantWidth = 0.2
                        TORTERIOAcPLine.PLineWidthCorr(pl, maxPeak)
                        Return pl.NumberOfVertices
                    End Function
        Dim fresh As New Polyline()
        ' This polyline belongs to no database and has no linetype set.
        For Each p In {New Point2d(0, 0), New Point2d(10, 0), New Point2d(0, 1)}
            fresh.AddVertexAt(fresh.NumberOfVertices, p, 0, 0, 0)
        Next
        ' The tip (10,0) is replaced by tip, point where the band's edges meet, tip.
        Assert.Equal(5, spike(fresh, 5))
        Assert.Equal(New Point2d(10, 0), fresh.GetPoint2dAt(1))
        Assert.Equal(New Point2d(10, 0), fresh.GetPoint2dAt(3))
        Assert.Equal(0.1 / Math.Sin(Math.Atan2(1, 10) / 2), fresh.GetPoint2dAt(2).GetDistanceTo(New Point2d(10, 0)), 9)
        Using ta = doc.TransactionManager.StartTransaction()
            ' E1 is declared without a linetype, and its spike is left as it was.
            Assert.Equal(3, spike(CType(ta.GetObject(TestDrawing.Obj(Of Polyline)(doc.Database, "E1").ObjectId, OpenMode.ForWrite), Polyline), 5))
            Dim cont = CType(ta.GetObject(TestDrawing.Obj(Of Polyline)(doc.Database, "E2").ObjectId, OpenMode.ForWrite), Polyline)
            ' A spike longer than the limit stays.
            Assert.Equal(3, spike(cont, 2))
            Assert.Equal(5, spike(cont, 5))
        End Using
    End Sub

    ' ---------------- layouts ----------------

    Private Shared Function WriteTemplate() As String
        ' Writes the template as a text description. It contains layers HIDE and ONLYTEMPLATE,
        ' layout Plan on *Paper_Space1 with page setup name Seite1, and the plot settings entry
        ' Seite1. It also has a viewport with both layers frozen and MVIEW XData, plus a marker
        ' line ending at X = 420.
        Dim file = IO.Path.Combine(TestDrawing.NewFolder(), "vorlage.dwg")
        IO.File.WriteAllLines(file, {
            "LayerTableRecord Handle=11 Name=HIDE",
            "LayerTableRecord Handle=12 Name=ONLYTEMPLATE",
            "BlockTableRecord Handle=20 Name=*Paper_Space1",
            "Layout Handle=21 LayoutName=Plan Block=*Paper_Space1 TabOrder=2 Device=Plotter.pc3 Media=ISO_A3 PlotSettingsName=Seite1",
            "DBDictionary Handle=30 Key=ACAD_PLOTSETTINGS",
            "PlotSettings Handle=31 Owner=30 Key=Seite1 PlotSettingsName=Seite1 Device=Seite.pc3 Media=ISO_A1",
            "Viewport Handle=22 Owner=*Paper_Space1 CenterPoint=100,100,0 Width=150 Height=100 FrozenLayers=11,12 XData=""1001=ACAD|1000=MVIEW""",
            "Line Handle=23 Owner=*Paper_Space1 StartPoint=0,0,0 EndPoint=420,0,0"})
        Return file
    End Function

    <Fact>
    Public Sub LayoutFromATemplateDrawingWithItsViewportAndFrozenLayers()
        ' The drawing already has a layout on the paper space block the template's count would name.
        Dim doc = TestDrawing.Open("layout.dwg", "LayerTableRecord Handle=2A Name=HIDE Color=1",
            "BlockTableRecord Name=*Paper_Space2", "Layout LayoutName=Alt Block=*Paper_Space2 TabOrder=2")
        Dim regen As Boolean
        ' The argument regen is returned by reference and is set True by this call.
        Assert.True(TORTERIOAcLayout.createLayoutFromTemplate(doc, WriteTemplate(), "Plan", "Neu", False, False, regen, False))
        Assert.True(regen)
        Dim db = doc.Database
        Using ta = db.TransactionManager.StartTransaction()
            Dim lay = TORTERIOAcLayout.getLayout(ta, db, "Neu", OpenMode.ForRead)
            ' The device and media come from the template's layout itself, Plotter.pc3 and ISO_A3,
            ' not from its named page setup, which has ISO_A1.
            Assert.Equal("Plotter.pc3", lay.PlotConfigurationName)
            Assert.Equal("ISO_A3", lay.CanonicalMediaName)
            Dim ps = CType(ta.GetObject(lay.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)
            Dim ents = ps.Cast(Of ObjectId)().Select(Function(id) ta.GetObject(id, OpenMode.ForRead)).ToList()
            Assert.Equal(New Point3d(420, 0, 0), Assert.Single(ents.OfType(Of Line)()).EndPoint)
            Dim vp = Assert.Single(ents.OfType(Of Viewport)())
            ' The drawing's own layer HIDE is frozen; the template's other frozen layer comes along.
            Dim frozen = vp.GetFrozenLayers().Cast(Of ObjectId)().Select(Function(id) CType(ta.GetObject(id, OpenMode.ForRead), LayerTableRecord)).OrderBy(Function(l) l.Name).ToArray()
            Assert.Equal({"HIDE", "ONLYTEMPLATE"}, frozen.Select(Function(l) l.Name).ToArray())
            ' The HIDE layer in the frozen list is the drawing's own record, handle 2A, rather
            ' than a second copy. ONLYTEMPLATE is brought in from the template.
            Assert.Equal("2A", frozen(0).Handle.ToString())
            ' The page setup the layout names comes along from the template.
            Dim seite = CType(ta.GetObject(CType(ta.GetObject(db.PlotSettingsDictionaryId, OpenMode.ForRead), DBDictionary).GetAt("Seite1"), OpenMode.ForRead), PlotSettings)
            Assert.Equal({"Seite1", "Seite.pc3", "ISO_A1"}, {seite.PlotSettingsName, seite.PlotConfigurationName, seite.CanonicalMediaName})
        End Using
    End Sub

    Private Shared Function LayoutNames(db As Database) As String()
        Using ta = db.TransactionManager.StartTransaction()
            ' Returns the layout dictionary keys, including Model, sorted so the assertions do not
            ' depend on dictionary order.
            Dim dict = CType(ta.GetObject(db.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
            Return dict.Cast(Of DBDictionaryEntry)().Select(Function(e) e.Key).OrderBy(Function(n) n).ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Returns the end X of each line in the named layout's block. The template's line ends at 420
    ''' and the local one at 5, so the value shows which source a layout came from.
    ''' </summary>
    Private Shared Function LinesOfLayout(db As Database, name As String) As Double()
        Using ta = db.TransactionManager.StartTransaction()
            Dim lay = TORTERIOAcLayout.getLayout(ta, db, name, OpenMode.ForRead)
            Dim ps = CType(ta.GetObject(lay.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)
            Return ps.Cast(Of ObjectId)().Select(Function(id) TryCast(ta.GetObject(id, OpenMode.ForRead), Line)).Where(Function(l) l IsNot Nothing).Select(Function(l) l.EndPoint.X).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub LocalCopyOrTemplateImport_ExistingNamesKeptOrMovedAside()
        ' The local Plan carries a line ending at 5, and the drawing has its own Seite1 page
        ' setup.
        Dim doc = TestDrawing.Open("layout2.dwg",
            "BlockTableRecord Name=*Paper_Space1",
            "Layout LayoutName=Plan Block=*Paper_Space1 TabOrder=2",
            "Line Owner=*Paper_Space1 EndPoint=5,0,0",
            "DBDictionary Handle=40 Key=ACAD_PLOTSETTINGS",
            "PlotSettings Owner=40 Key=Seite1 PlotSettingsName=Seite1 Device=Eigen.pc3")
        Dim db = doc.Database
        Dim template = WriteTemplate()
        Dim regen As Boolean
        ' A local layout of the name is copied when asked for; an existing destination stays unless overwritten.
        Assert.True(TORTERIOAcLayout.createLayoutFromTemplate(doc, template, "Plan", "Kopie", False, True, regen, False))
        Assert.Equal({5.0}, LinesOfLayout(db, "Kopie"))
        ' The fifth argument False leaves the existing Kopie untouched, yet the call still returns
        ' True.
        Assert.True(TORTERIOAcLayout.createLayoutFromTemplate(doc, template, "Plan", "Kopie", False, False, regen, False))
        Assert.Equal({5.0}, LinesOfLayout(db, "Kopie"))
        ' From the template: the local "Plan" is moved aside while the template's is read, then named back.
        Assert.True(TORTERIOAcLayout.createLayoutFromTemplate(doc, template, "Plan", "Kopie", True, False, regen, False))
        Assert.Equal({420.0}, LinesOfLayout(db, "Kopie"))
        Assert.Equal({5.0}, LinesOfLayout(db, "Plan"))
        ' Only Kopie has been added next to Plan, Layout1 and Model, so no set-aside layout
        ' remains.
        Assert.Equal({"Kopie", "Layout1", "Model", "Plan"}, LayoutNames(db))
        ' A layout the template does not have: nothing is made.
        Assert.False(TORTERIOAcLayout.createLayoutFromTemplate(doc, template, "Fehlt", "Neu", False, False, regen, False))
        Assert.Equal({"Kopie", "Layout1", "Model", "Plan"}, LayoutNames(db))
        ' Nor is an existing layout given up for it.
        Assert.False(TORTERIOAcLayout.createLayoutFromTemplate(doc, template, "Fehlt", "Kopie", True, False, regen, False))
        Assert.Equal({"Kopie", "Layout1", "Model", "Plan"}, LayoutNames(db))
    End Sub

    <Fact>
    Public Sub NewLayoutGetsRasterPlotSettings_GetAndDeleteByName()
        Dim doc = TestDrawing.Open("layout3.dwg")
        Dim db = doc.Database
        ' The media name "A3 quer" is stored with its space replaced by an underscore, as
        ' "A3_quer". After the call, the new layout is the current one.
        Dim id = TORTERIOAcLayout.createLayout(doc, "Raster", "Plotter.pc3", "A3 quer", False, True)
        Assert.Equal("Raster", LayoutManager.Current.CurrentLayout)
        Using ta = db.TransactionManager.StartTransaction()
            Dim lay = CType(ta.GetObject(id, OpenMode.ForRead), Layout)
            Assert.Equal("OoC_RasterPlot", lay.PlotSettingsName)
            Assert.Equal("Plotter.pc3", lay.PlotConfigurationName)
            Assert.Equal("A3_quer", lay.CanonicalMediaName)
            ' With the last argument True, the rotation is Degrees090. The call at 439, with
            ' False, gives Degrees000.
            Assert.Equal(PlotRotation.Degrees090, lay.PlotRotation)
            Assert.Equal(StdScaleType.StdScale1To1, lay.StdScaleType)
            ' A layout name that does not exist gives Nothing.
            Assert.Null(TORTERIOAcLayout.getLayout(ta, db, "Fehlt", OpenMode.ForRead))
        End Using
        ' An existing layout is returned as it is, or made anew when overwritten.
        Assert.Equal(id, TORTERIOAcLayout.createLayout(doc, "Raster", "Anderer.pc3", "A4", False, False))
        Dim id2 = TORTERIOAcLayout.createLayout(doc, "Raster", "Anderer.pc3", "A4", True, False)
        ' With overwrite, a new layout object with a new id is created.
        Assert.NotEqual(id, id2)
        Assert.Equal(PlotRotation.Degrees000, TestDrawing.Obj(Of Layout)(db, id2.Handle.ToString()).PlotRotation)

        Assert.True(TORTERIOAcLayout.deleteLayout("Raster"))
        ' A second delete of the same name also returns True.
        Assert.True(TORTERIOAcLayout.deleteLayout("Raster"))
        Assert.Equal({"Layout1", "Model"}, LayoutNames(db))
    End Sub

    <Fact>
    Public Sub ViewportFreezesTheNamedLayersThatExist_NotWithoutViewportData()
        Dim doc = TestDrawing.Open("layout4.dwg",
            "LayerTableRecord Handle=30 Name=A",
            "Viewport Handle=31 Owner=*Paper_Space XData=""1001=ACAD|1000=MVIEW""",
            "Viewport Handle=32 Owner=*Paper_Space")
        Dim db = doc.Database
        Dim id = MessagesLastID()
        Using ta = db.TransactionManager.StartTransaction()
            Dim vp = TestDrawing.Obj(Of Viewport)(db, "31").ObjectId
            ' Names are separated by semicolons. The empty entry and NEU, which is not a layer in
            ' the drawing, are skipped, and only A is frozen.
            Assert.True(TORTERIOAcLayout.ViewportFreezeLayer(ta, vp, "A;;NEU"))
            ' Viewport 32 has no MVIEW XData, so it is refused with False and one message.
            Assert.False(TORTERIOAcLayout.ViewportFreezeLayer(ta, TestDrawing.Obj(Of Viewport)(db, "32").ObjectId, "A"))
            ' The commit is needed so that the frozen lists read back below reflect the changes.
            ta.Commit()
        End Using
        Dim vp1 = TestDrawing.Obj(Of Viewport)(db, "31")
        Using ta = db.TransactionManager.StartTransaction()
            Assert.Equal({"A"}, vp1.GetFrozenLayers().Cast(Of ObjectId)().Select(Function(l) CType(ta.GetObject(l, OpenMode.ForRead), LayerTableRecord).Name).ToArray())
        End Using
        Assert.Empty(TestDrawing.Obj(Of Viewport)(db, "32").GetFrozenLayers())
        Assert.Equal({"übergebene ViewPort-ObjectID nicht gültig"}, MessagesSince(id))
    End Sub

    ' ---------------- jigs ----------------

    Private Shared ReadOnly Blocks As String() = {
        "LayerTableRecord Name=AUS IsOff=True",
        "BlockTableRecord Handle=40 Name=SCHILD",
        "Line Owner=SCHILD StartPoint=0,0,0 EndPoint=10,0,0",
        "AttributeDefinition Owner=SCHILD Tag=NR TextString=0 Position=1,1,0 Height=1",
        "AttributeDefinition Owner=SCHILD Tag=TYP TextString=X Position=1,3,0 Height=1",
        "BlockTableRecord Handle=50 Name=TUER DynamicProperties=""Breite=900""",
        "Line Owner=TUER StartPoint=0,0,0 EndPoint=9,0,0",
        "AttributeDefinition Owner=TUER Tag=NR TextString=0 Position=0,2,0 Height=1"}

    Private Shared Function InsertByJig(doc As Document, block As String, askForRot As Boolean, Optional layer As String = Nothing, Optional atts As String = "", Optional dyn As String = "") As ObjectId
        Dim db = doc.Database
        Using ta = db.TransactionManager.StartTransaction()
            Dim bt = CType(ta.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            Dim lt = CType(ta.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
            ' When no layer is given, ObjectId.Null is passed on.
            Dim layerId = If(layer Is Nothing, ObjectId.Null, lt(layer))
            ' The scale is 1 in all axes. Attribute and dynamic property values are passed as
            ' strings.
            Dim id = TORTERIOAcadTools_BlockTools.insertBlockJig(doc.Editor, ta, bt(block), 0, askForRot, New Scale3d(1, 1, 1), False, layerId, AttValuesStr:=atts, DynBlockValuesStr:=dyn)
            ' The transaction is committed so that an inserted reference is kept. A refused or
            ' cancelled insert returns ObjectId.Null.
            ta.Commit()
            Return id
        End Using
    End Function

    <Fact>
    Public Sub BlockInsertedByTheJigWithItsAttributeValues()
        Dim doc = TestDrawing.Open("jig.dwg", Blocks)
        ' Insertion point, then rotation in degrees.
        Host.Input.Enqueue("20,10", "90")
        ' Tags are matched regardless of case ("nr" and "Typ"), empty entries between the bars are
        ' skipped, and values are trimmed, so " A " becomes "A".
        Dim id = InsertByJig(doc, "SCHILD", True, atts:="nr=12|||Typ= A ")
        ' Both queued answers were used: one for the point and one for the rotation.
        Assert.Equal(0, Host.Input.Count)
        Dim br = TestDrawing.Obj(Of BlockReference)(doc.Database, id.Handle.ToString())
        Assert.Equal(New Point3d(20, 10, 0), br.Position)
        Assert.Equal(Math.PI / 2, br.Rotation, 12)
        Dim atts = TestDrawing.Atts(doc.Database, id.Handle.ToString())
        Assert.Equal("12", atts("NR"))
        Assert.Equal("A", atts("TYP"))
        ' The attributes are placed with the reference: (1,3) turned by 90° about the insertion point.
        Using ta = doc.TransactionManager.StartTransaction()
            Dim typ = br.AttributeCollection.Cast(Of ObjectId)().Select(Function(a) CType(ta.GetObject(a, OpenMode.ForRead), AttributeReference)).Single(Function(a) a.Tag = "TYP")
            ' Turning (1,3) by 90° gives (−3,1). Adding the insertion point (20,10) gives (17,11).
            Assert.True(typ.Position.IsEqualTo(New Point3d(17, 11, 0), Tol), typ.Position.ToString())
        End Using
        ' Exactly one reference is placed in the space.
        Assert.Single(InSpace(Of BlockReference)(doc.Database))
    End Sub

    <Fact>
    Public Sub DynamicBlockWithAttributeValuesIsInsertedOnce()
        Dim doc = TestDrawing.Open("jig2.dwg", Blocks)
        Host.Input.Enqueue("5,5")
        ' The default width of TUER is 900, and it is set to 1000 here. With no rotation asked,
        ' the single queued point is the only input needed.
        Dim id = InsertByJig(doc, "TUER", False, atts:="NR=7", dyn:="Breite=1000")
        ' Only the inserted reference is in the space.
        Dim br = Assert.Single(InSpace(Of BlockReference)(doc.Database))
        Assert.Equal(id, br.ObjectId)
        Assert.Equal(New Point3d(5, 5, 0), br.Position)
        Assert.Equal("7", TestDrawing.Atts(doc.Database, id.Handle.ToString())("NR"))
        ' The reference has exactly one dynamic property, and its value is 1000.
        Assert.Equal(1000.0, br.DynamicBlockReferencePropertyCollection.Cast(Of DynamicBlockReferenceProperty)().Single().Value)
    End Sub

    <Fact>
    Public Sub JigCancelledOrOnAnOffLayerInsertsNothing()
        Dim doc = TestDrawing.Open("jig3.dwg", Blocks)
        Dim before = Host.ListDrawing(doc.Database)
        Dim id = MessagesLastID()
        ' Layer AUS is off, so the jig refuses before prompting, with no input queued and one
        ' message logged.
        Assert.True(InsertByJig(doc, "SCHILD", False, layer:="AUS", atts:="NR=1").IsNull)
        Assert.Equal({"Block-Insert/-Drag only works when layer for insertion is ON and THAWED"}, MessagesSince(id))
        Host.Input.Enqueue("ESC")
        ' Escape at the point prompt returns ObjectId.Null for the plain block, and likewise for
        ' the dynamic block below.
        Assert.True(InsertByJig(doc, "SCHILD", True, atts:="NR=1").IsNull)
        Host.Input.Enqueue("ESC")
        Assert.True(InsertByJig(doc, "TUER", False, dyn:="Breite=1000").IsNull)
        ' No cancelled or refused insert left a reference in the space.
        Assert.Empty(InSpace(Of BlockReference)(doc.Database))
    End Sub

    <Fact>
    Public Sub MoveEntDragsTheEntityFromTheBasePoint_EscKeepsThePoint()
        Dim doc = TestDrawing.Open("move.dwg", "Circle Handle=F1 Center=1,1,0 Radius=1")
        Using ta = doc.TransactionManager.StartTransaction()
            Dim c = CType(ta.GetObject(TestDrawing.Obj(Of Circle)(doc.Database, "F1").ObjectId, OpenMode.ForRead), Circle)
            Dim ret As New Point3d(-1, -1, 0)
            Host.Input.Enqueue("10,5")
            ' With base point (0,0) and answer (10,5), the circle is displaced by (10,5), and ret
            ' receives the picked point.
            Assert.True(TORTERIOAcJig.moveEnt(ta, doc.Editor, c, "Wohin: ", New Point3d(0, 0, 0), ret))
            Assert.Equal(New Point3d(10, 5, 0), ret)
            Host.Input.Enqueue("ESC")
            ' Escape returns False and leaves ret as it was.
            Assert.False(TORTERIOAcJig.moveEnt(ta, doc.Editor, c, "", New Point3d(10, 5, 0), ret))
            Assert.Equal(New Point3d(10, 5, 0), ret)
            ta.Commit()
        End Using
        ' After the first drag, the centre (1,1) plus (10,5) gives (11,6), which shows the
        ' cancelled drag added no further displacement.
        Assert.Equal(New Point3d(11, 6, 0), TestDrawing.Obj(Of Circle)(doc.Database, "F1").Center)
    End Sub

    <Fact>
    Public Sub MovRotScaleJigAsksOnlyForThePositionWhenTold()
        Dim doc = TestDrawing.Open("move2.dwg", "Line Handle=F2 StartPoint=1,0,0 EndPoint=2,0,0")
        Using ta = doc.TransactionManager.StartTransaction()
            ' Base point (0,0) with both flags False, so only the position is asked for.
            Dim jig As New TORTERIOAcJig.MovRotScaleJig(New Point3d(0, 0, 0), False, False)
            ' The line is opened for write because transformEntities changes it.
            jig.addEntity(CType(ta.GetObject(TestDrawing.Obj(Of Line)(doc.Database, "F2").ObjectId, OpenMode.ForWrite), Line))
            Host.Input.Enqueue("3,4")
            Assert.True(jig.Jig())
            ' A single answer was enough, so no rotation or scale prompt consumed input.
            Assert.Equal(0, Host.Input.Count)
            jig.transformEntities()
            ta.Commit()
        End Using
        Dim ln = TestDrawing.Obj(Of Line)(doc.Database, "F2")
        ' The displacement (3,4) from the base point moves (1,0) to (4,4) and (2,0) to (5,4).
        Assert.Equal(New Point3d(4, 4, 0), ln.StartPoint)
        Assert.Equal(New Point3d(5, 4, 0), ln.EndPoint)
    End Sub

End Class
