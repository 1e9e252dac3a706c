Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports HostStandIn
Imports TORTERIO.SolnoRel

''' <summary>The library's own commands TestMoveRotationScaleJig and TestRectangDrawJig (TORTERIOAcJig), run in the host.</summary>
Public Class JigTests

    ''' <summary>
    ''' Two entities that the move test selects by their handles A1 and A2. The rectangle tests see
    ''' them only in the before/after listing.
    ''' </summary>
    Private Shared ReadOnly Drawing As String() = {
        "Line Handle=A1 StartPoint=1,0,0 EndPoint=2,0,0",
        "Circle Handle=A2 Center=3,0,0 Radius=1"}

    ''' <summary>
    ''' Opens the test drawing first. It then loads the assembly that holds TORTERIOAcJig, so that
    ''' the TEST commands can be run through Host.Execute.
    ''' </summary>
    Private Shared Function OpenWithLibrary() As Document
        Dim doc = TestDrawing.Open("jig.dwg", Drawing)
        Host.LoadPlugin(GetType(TORTERIOAcJig).Assembly)
        Return doc
    End Function

    Private Shared Sub AssertPoint(expected As Point3d, actual As Point3d)
        ' Both tolerance values are 1e-9. When the check fails, the message shows both points.
        Assert.True(expected.IsEqualTo(actual, New Tolerance(0.000000001, 0.000000001)), "expected " & expected.ToString() & ", got " & actual.ToString())
    End Sub

    Private Shared Function Polylines(db As Database) As List(Of Polyline)
        Using ta = db.TransactionManager.StartTransaction()
            Dim ms = CType(ta.GetObject(db.CurrentSpaceId, OpenMode.ForRead), BlockTableRecord)
            ' TryCast gives Nothing for each entity that is not a Polyline, and those are filtered
            ' out. The list can therefore be empty.
            Return ms.Cast(Of ObjectId)().Select(Function(id) TryCast(ta.GetObject(id, OpenMode.ForRead), Polyline)).Where(Function(p) p IsNot Nothing).ToList()
        End Using
    End Function

    <Fact>
    Public Sub MoveRotationScaleJigMovesTurnsAndScalesTheSelection()
        Dim doc = OpenWithLibrary()
        ' Selection, base point, then the jig's stages: target, angle (degrees), scale.
        Host.Input.Enqueue("A1 A2", "0,0", "10,0", "90", "2")
        ' The queued answers are used in order: selection, base point, target, angle and scale.
        Host.Execute("TESTMOVEROTATIONSCALEJIG")
        Dim ln = TestDrawing.Obj(Of Line)(doc.Database, "A1")
        Dim c = TestDrawing.Obj(Of Circle)(doc.Database, "A2")
        ' (1,0) moved to (11,0), turned 90° about (10,0) to (10,1), scaled by 2 about it to (10,2).
        AssertPoint(New Point3d(10, 2, 0), ln.StartPoint)
        ' (2,0) is moved by (10,0) to (12,0), turned 90° about (10,0) to (10,2), then scaled by 2
        ' about (10,0) to (10,4).
        AssertPoint(New Point3d(10, 4, 0), ln.EndPoint)
        ' The centre (3,0) goes to (13,0), then (10,3), then (10,6). The radius 1 doubles to 2.
        AssertPoint(New Point3d(10, 6, 0), c.Center)
        Assert.Equal(2, c.Radius, 9)
        ' An empty queue shows that the command asked for exactly the five inputs given.
        Assert.Equal(0, Host.Input.Count)
    End Sub

    <Fact>
    Public Sub EscAtTheScaleStageLeavesTheDrawingUnchanged()
        Dim doc = OpenWithLibrary()
        Dim before = Host.ListDrawing(doc.Database)
        ' ESC replaces the scale. The listing must match the one taken before, so the move and
        ' turn shown by the jig are not kept.
        Host.Input.Enqueue("A1 A2", "0,0", "10,0", "90", "ESC")
        Host.Execute("TESTMOVEROTATIONSCALEJIG")
        Assert.Equal(before, Host.ListDrawing(doc.Database))
    End Sub

    <Fact>
    Public Sub RectangDrawJigAddsAClosedFourVertexPolyline()
        Dim doc = OpenWithLibrary()
        Host.Input.Enqueue("0,0", "4,3")
        Host.Execute("TESTRECTANGDRAWJIG")
        Dim pl = Assert.Single(Polylines(doc.Database))
        Assert.True(pl.Closed)
        Assert.Equal(4, pl.NumberOfVertices)
        Dim corners = Enumerable.Range(0, 4).Select(Function(i) pl.GetPoint2dAt(i)).ToArray()
        ' The vertices run from the first corner up to (0,3), across to (4,3) and down to (4,0).
        Assert.Equal({New Point2d(0, 0), New Point2d(0, 3), New Point2d(4, 3), New Point2d(4, 0)}, corners)
        ' 4 wide times 3 high gives 12.
        Assert.Equal(12, pl.Area, 9)
    End Sub

    <Fact>
    Public Sub EscAtTheSecondCornerAddsNothing()
        Dim doc = OpenWithLibrary()
        Dim before = Host.ListDrawing(doc.Database)
        ' Only the first corner is given before ESC.
        Host.Input.Enqueue("1,1", "ESC")
        Host.Execute("TESTRECTANGDRAWJIG")
        Assert.Equal(before, Host.ListDrawing(doc.Database))
        ' Besides the equal listing, no polyline is left in the current space.
        Assert.Empty(Polylines(doc.Database))
    End Sub

End Class
