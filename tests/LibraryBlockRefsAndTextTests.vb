Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports HostStandIn
Imports TORTERIO.SolnoRel

''' <summary>The library: moving, scaling and rotating references, exploding, extents, text.</summary>
Public Class LibraryBlockRefsAndTextTests

    ''' <summary>
    ''' Used by Near. 1e-6 absorbs rounding from the rotations and scalings below.
    ''' </summary>
    Private Shared ReadOnly Tol As New Tolerance(0.000001, 0.000001)

    ''' <summary>
    ''' Turns a hex handle into an ObjectId through the helper of LibraryLayersInputSelectionTests.
    ''' </summary>
    Private Shared Function Id(db As Database, hexHandle As String) As ObjectId
        Return LibraryLayersInputSelectionTests.Id(db, hexHandle)
    End Function

    Private Shared Sub Near(expected As Point3d, actual As Point3d)
        Assert.True(expected.IsEqualTo(actual, Tol), "expected " & expected.ToString() & ", got " & actual.ToString())
    End Sub

    ''' <summary>
    ''' Block SCHILD is a 20×5 rectangle with a visible NR and an invisible GEHEIM attribute.
    ''' Reference 30 on layer ROT sits at (10,10), so each attribute reference lies at its
    ''' definition position plus (10,10).
    ''' </summary>
    Private Shared ReadOnly SchildDrawing As String() = {
        "LayerTableRecord Name=ROT Color=1",
        "BlockTableRecord Handle=50 Name=SCHILD",
        "Polyline Owner=SCHILD Closed=True Vertices=0,0;20,0;20,5;0,5",
        "AttributeDefinition Owner=SCHILD Tag=NR TextString=? Position=2,1,0 Height=1",
        "AttributeDefinition Owner=SCHILD Tag=GEHEIM TextString=? Position=2,3,0 Height=1 Invisible=True",
        "BlockReference Handle=30 Layer=ROT Block=SCHILD Position=10,10,0",
        "AttributeReference Tag=NR TextString=7 Position=12,11,0 Height=1",
        "AttributeReference Tag=GEHEIM TextString=x Position=12,13,0 Height=1 Invisible=True"}

    ' ---- move, scale, rotate ----

    <Fact>
    Public Sub ReferenceIsMovedScaledAndRotatedWithItsAttributes()
        Dim doc = TestDrawing.Open("move.dwg", SchildDrawing)
        Dim db = doc.Database
        Using ta = db.TransactionManager.StartTransaction()
            Dim br = CType(ta.GetObject(Id(db, "30"), OpenMode.ForWrite), BlockReference)
            ' A lambda, so each assertion fetches NR again and sees its state after the latest
            ' call.
            Dim nr = Function() TORTERIOAcTools.BlockRefGetAttRef(ta, br.ObjectId, "NR")
            Assert.True(TORTERIOAcTools.BlockRefMove(ta, br, New Point3d(20, 10, 0)))
            ' Moving the insertion point from (10,10) to (20,10) shifts the attribute by (10,0):
            ' (12,11) becomes (22,11).
            Near(New Point3d(22, 11, 0), nr().Position)
            Assert.True(TORTERIOAcTools.BlockRefScale(ta, br, 2))
            ' Scaling by 2 about the insertion point (20,10) doubles the offset (2,1) to (4,2),
            ' giving (24,12). The height 1 becomes 2.
            Near(New Point3d(24, 12, 0), nr().Position)
            Assert.Equal(2.0, nr().Height, 9)
            Assert.True(TORTERIOAcTools.BlockRefRotation(ta, br, Math.PI / 2))
            ' A quarter turn about (20,10) takes the offset (4,2) to (-2,4), giving (18,14). The
            ' attribute takes the same rotation.
            Near(New Point3d(18, 14, 0), nr().Position)
            Assert.Equal(Math.PI / 2, nr().Rotation, 9)
            Assert.True(TORTERIOAcTools.BlockRefMove_noMatrix(ta, br, New Point3d(0, 0, 0)))
            ' The reference goes to the origin and the attribute keeps its offset (-2,4), so it
            ' lands at (-2,4).
            Near(New Point3d(-2, 4, 0), nr().Position)
            ' Through COM only the reference is scaled.
            Assert.True(TORTERIOAcTools.BlockRefScaleCOM(br, New Scale3d(3, 3, 3)))
            ' The reference now has scale 3, while the attribute stays where it was.
            Assert.Equal(3.0, br.ScaleFactors.X, 9)
            Near(New Point3d(-2, 4, 0), nr().Position)
            ta.Commit()
        End Using
    End Sub

    <Fact>
    Public Sub InvalidFactorOrMissingArgumentsChangeNothing()
        Dim doc = TestDrawing.Open("move-r.dwg", SchildDrawing)
        Dim db = doc.Database
        Using ta = db.TransactionManager.StartTransaction()
            Dim br = CType(ta.GetObject(Id(db, "30"), OpenMode.ForRead), BlockReference)
            ' A zero factor, a missing transaction and a missing reference each give False.
            Assert.False(TORTERIOAcTools.BlockRefScale(ta, br, 0))
            Assert.False(TORTERIOAcTools.BlockRefScale(Nothing, br, 2))
            Assert.False(TORTERIOAcTools.BlockRefMove(ta, Nothing, Point3d.Origin))
            Assert.False(TORTERIOAcTools.BlockRefRotation(Nothing, br, 1))
            ' Scaling to the scale it has already is no change, and no failure.
            Assert.True(TORTERIOAcTools.BlockRefScale(ta, br, 1))
            ' The reference was opened for read, and scale 1 is the scale it already has, so it
            ' was never changed.
            Assert.False(br.IsModified)
            ' The attribute is still at its drawn position (12,11).
            Assert.Equal(New Point3d(12, 11, 0), TORTERIOAcTools.BlockRefGetAttRef(ta, br.ObjectId, "NR").Position)
        End Using
    End Sub

    ' ---- explode ----

    Private Shared ReadOnly HatchLoops As String() = {
        "Hatch Handle=40 Loops=""External+Polyline:0,0;10,0;10,10;0,10""",
        "Hatch Handle=41 Loops=""External:L 0,0,4,0;A 4,2,2,-1.5707963267948966,1.5707963267948966;L 4,4,0,4;L 0,4,0,0"""}

    ''' <summary>
    ''' Hatch 40 has one polyline loop, a 10×10 square. Hatch 41 has an edge loop of three lines and
    ''' a half circle of radius 2 about (4,2), bounding a 4×4 square with a bulge on its right.
    ''' </summary>
    <Fact>
    Public Sub BlocksAndHatchesAreExplodedIntoTheirEntities()
        Dim doc = TestDrawing.Open("explode.dwg", SchildDrawing.Concat(HatchLoops).ToArray())
        Dim db = doc.Database
        Dim br = TestDrawing.Obj(Of BlockReference)(db, "30")
        ' The pieces land in model space; attributes become texts, invisible ones none.
        Dim pieces = TORTERIOAcTools.BlockRefExplode(Nothing, db, br)
        ' The invisible GEHEIM gives no text, so there are only two pieces.
        Assert.Equal({"Polyline", "DBText"}, pieces.Cast(Of DBObject)().Select(Function(o) o.GetType().Name))
        Using ta = db.TransactionManager.StartTransaction()
            Dim pl = CType(ta.GetObject(pieces(0).ObjectId, OpenMode.ForRead), Polyline)
            Assert.Equal("ROT", pl.Layer)
            ' Vertex 2 of the rectangle, (20,5), plus the insertion point (10,10) gives (30,15).
            Near(New Point3d(30, 15, 0), pl.GetPoint3dAt(2))
            Dim txt = CType(ta.GetObject(pieces(1).ObjectId, OpenMode.ForRead), DBText)
            ' The text keeps the attribute's value and position.
            Assert.Equal({"7", "(12,11,0)"}, {txt.TextString, txt.Position.ToString()})

            ' With a transaction, the invisible attribute becomes a text as well. Each piece is
            ' added to the database, so its ObjectId is not null.
            Dim pieces2 = TORTERIOAcTools.BlockRefExplode2(ta, db, CType(ta.GetObject(Id(db, "30"), OpenMode.ForRead), BlockReference))
            Assert.Equal({"Polyline", "DBText", "DBText"}, pieces2.Cast(Of DBObject)().Select(Function(o) o.GetType().Name))
            Assert.Equal({"7", "x"}, pieces2.Cast(Of DBObject)().OfType(Of DBText)().Select(Function(t) t.TextString))
            Assert.All(pieces2.Cast(Of DBObject)(), Sub(o) Assert.False(o.ObjectId.IsNull))

            Dim hatch = CType(ta.GetObject(Id(db, "40"), OpenMode.ForRead), Hatch)
            Dim lines = TORTERIOAcTools.HatchExplode(ta, db, hatch)
            ' The square loop of hatch 40 gives four lines, one per side.
            Assert.Equal(4, lines.Cast(Of DBObject)().OfType(Of Line)().Count())

            Dim outline = TORTERIOAcHatch.getHatchOutlines(ta, hatch)
            Assert.Equal(1, outline.Count)
            Assert.True(CType(outline(0), Polyline).Closed)
            ' 10 × 10 = 100.
            Assert.Equal(100.0, CType(outline(0), Polyline).Area, 9)

            ' An edge loop: each edge its own object; with a segment size one closed polyline.
            Dim edges = CType(ta.GetObject(Id(db, "41"), OpenMode.ForRead), Hatch)
            Assert.Equal({"Polyline", "Arc", "Polyline", "Polyline"}, AcadVersionSpecific.getHatchOutlines(ta, edges).Cast(Of DBObject)().Select(Function(o) o.GetType().Name))
            ' With segment size 0.5, the three lines and the arc are joined into one polyline.
            Dim seg = TORTERIOAcHatch.getHatchOutlines(ta, edges, 0.5)
            Assert.Equal(1, seg.Count)
            ' The upper bound is the exact area: 16 for the 4×4 square plus 2π for the half disc
            ' of radius 2, about 22.28. Chords under the arc cut a little off, hence the lower
            ' bound 22.2.
            Assert.InRange(CType(seg(0), Polyline).Area, 22.2, 16 + Math.PI * 2)
            ta.Commit()
        End Using
    End Sub

    ' ---- extents ----

    <Fact>
    Public Sub ExtentsOfDrawingEntitiesReferencesAndDefinitions()
        ' A line and a circle are added, so the extents combine plain entities and a block
        ' reference.
        Dim doc = TestDrawing.Open("extents.dwg", SchildDrawing.Concat({
            "Line Handle=20 StartPoint=0,0,0 EndPoint=10,5,0",
            "Circle Handle=21 Center=40,0,0 Radius=2"}).ToArray())
        Dim db = doc.Database
        ' The order is min X, min Y, max X, max Y. 0 comes from the line, -2 from the circle's
        ' bottom, 42 from its right side, and 15 from the reference's top (10 + 5).
        Assert.Equal({0.0, -2.0, 42.0, 15.0}, TORTERIOAcTools.getExtents(db))
        Dim mn, mx As Point3d
        Using ta = db.TransactionManager.StartTransaction()
            Assert.True(TORTERIOAcTools.getObjectExtents(CType(ta.GetObject(Id(db, "20"), OpenMode.ForRead), Entity), mn, mx))
            ' For a line, the box is spanned by its two end points.
            Assert.Equal({New Point3d(0, 0, 0), New Point3d(10, 5, 0)}, {mn, mx})
            Dim ext = TORTERIOAcTools.getAcadOrigExtents3D(CType(ta.GetObject(Id(db, "21"), OpenMode.ForRead), Entity))
            ' The circle centre (40,0) plus or minus the radius 2.
            Assert.Equal({New Point3d(38, -2, 0), New Point3d(42, 2, 0)}, {ext.MinPoint, ext.MaxPoint})

            Dim defPts = TORTERIOAcTools.BlockDefExtents(ta, Id(db, "50"), False)
            ' Definition extents are in block coordinates and come from the rectangle's corners.
            ' The attribute definitions lie inside them.
            Assert.Equal({New Point3d(0, 0, 0), New Point3d(20, 5, 0)}, defPts)
            Assert.Equal({New Point3d(0, 0, 0), New Point3d(20, 5, 0)}, TORTERIOAcTools.BlockDefExtents(db, Id(db, "50")))
            Dim ext2 = TORTERIOAcTools.BlockDefExtents2(ta, Id(db, "50"), False)
            ' The Extents3d form gives the same maximum corner.
            Assert.Equal(New Point3d(20, 5, 0), ext2.MaxPoint)

            ' A reference moved in this transaction is measured through its definition and attribute borders.
            Dim br = CType(ta.GetObject(Id(db, "30"), OpenMode.ForWrite), BlockReference)
            ' From here on, the reference has been moved within this transaction.
            TORTERIOAcTools.BlockRefMove(ta, br, New Point3d(100, 0, 0))
            Assert.True(TORTERIOAcTools.getBlockRefExtents(ta, br, True, mn, mx))
            ' The rectangle starting at (100,0), 20 wide and 5 high.
            Assert.Equal({New Point3d(100, 0, 0), New Point3d(120, 5, 0)}, {mn, mx})
            Assert.True(TORTERIOAcTools.getBlockRefExtentsWithoutAttReferences(br, mn, mx))
            ' Without attributes the box is the same, because both attributes lie inside the
            ' rectangle.
            Assert.Equal({New Point3d(100, 0, 0), New Point3d(120, 5, 0)}, {mn, mx})
            ' An attribute sticking out of the block widens the box.
            TORTERIOAcTools.BlockRefSetAttValue(ta, br.AttributeCollection, "NR", "1234567890123456789012345")
            Assert.True(TORTERIOAcTools.getBlockRefExtents(ta, br, True, mn, mx))
            ' NR sits at (102,1) with height 1. Its 25 characters, each taken as wide as the
            ' height, reach 102 + 25 = 127.
            Assert.Equal(New Point3d(127, 5, 0), mx)
        End Using
    End Sub

    ' ---- text ----

    <Fact>
    Public Sub TextPositionBorderAndReadableTurn()
        ' Hallo is turned by π. Mitte is centred, with its alignment point at (50,20).
        Dim doc = TestDrawing.Open("text.dwg", SchildDrawing.Concat({
            "Line Handle=20 StartPoint=0,0,0 EndPoint=10,5,0",
            "DBText Handle=60 TextString=Hallo Position=10,10,0 Height=2 Rotation=3.141592653589793",
            "DBText Handle=61 TextString=Mitte HorizontalMode=TextCenter Position=45,20,0 AlignmentPoint=50,20,0 Height=2"}).ToArray())
        Dim db = doc.Database
        Using ta = db.TransactionManager.StartTransaction()
            Dim p As Point3d
            Assert.True(TORTERIOAcTools.getTextPositionPoint(ta, Id(db, "61"), p))
            ' For a centred text, the alignment point is returned, not the Position.
            Assert.Equal(New Point3d(50, 20, 0), p)
            ' A line is not a text, so the result is False.
            Assert.False(TORTERIOAcTools.getTextPositionPoint(ta, Id(db, "20"), p))
            Dim mitte = CType(ta.GetObject(Id(db, "61"), OpenMode.ForWrite), DBText)
            TORTERIOAcTools.setPositionPoint(mitte, New Point3d(60, 20, 0))
            ' On a centred text, the new point becomes the alignment point.
            Assert.Equal(New Point3d(60, 20, 0), mitte.AlignmentPoint)

            ' Upside down at (10,10), 10 wide and 2 high: its border lies left of and below its position.
            Dim hallo = CType(ta.GetObject(Id(db, "60"), OpenMode.ForWrite), DBText)
            Dim ext As Extents3d
            ' Five characters at height 2 give a width of 10. Turned by π from (10,10), the box
            ' runs left to x 0 and down to y 8.
            Assert.True(TORTERIOAcTools.getTextExtentsViaBorder(hallo, ext))
            Near(New Point3d(0, 8, 0), ext.MinPoint)
            Near(New Point3d(10, 10, 0), ext.MaxPoint)
            ' Turned by 180° about its middle it reads from (0,8).
            Assert.True(TORTERIOAcTools.TextLesbarWCS(hallo, 1))
            ' The middle is (5,9), so turning (10,10) by 180° about it gives (0,8).
            Near(New Point3d(0, 8, 0), hallo.Position)
            ' Sine and cosine are checked, so any angle equal to 0 modulo 2π passes.
            Assert.Equal(0.0, Math.Sin(hallo.Rotation), 9)
            Assert.Equal(1.0, Math.Cos(hallo.Rotation), 9)

            ' An attribute: its border, and a turn about the insertion point.
            Dim att = TORTERIOAcTools.BlockRefGetAttRef(ta, Id(db, "30"), "NR", OpenMode.ForWrite)
            ' NR was at rotation 0; π turns it upside down.
            att.Rotation = Math.PI
            Dim border = CType(TORTERIOAcTools.getStringBorder(att), Polyline)
            Assert.Equal(4, border.NumberOfVertices)
            ' The single character 7 at height 1 from (12,11), turned by π, spans (11,10) to
            ' (12,11).
            Near(New Point3d(11, 10, 0), border.GeometricExtents.MinPoint)
            Assert.True(TORTERIOAcTools.TextLesbarWCS(att, 2, New Point3d(10, 10, 0)))
            ' Type 2 turns about the given point (10,10). (12,11) turned by 180° becomes (8,9),
            ' and the rotation ends at 0.
            Near(New Point3d(8, 9, 0), att.Position)
            Assert.Equal(1.0, Math.Cos(att.Rotation), 9)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyBlocksUnchangedReferencesAndTextThatNeedsNoTurn()
        ' LEER is a block with no entities. One text stands at exactly 90°, and one holds only a
        ' blank and is upside down.
        Dim doc = TestDrawing.Open("extents-text.dwg", SchildDrawing.Concat({
            "BlockTableRecord Handle=51 Name=LEER",
            "DBText Handle=60 TextString=Hallo Position=10,10,0 Height=2 Rotation=1.5707963267948966",
            "DBText Handle=61 TextString="" "" Position=0,0,0 Height=2 Rotation=3.141592653589793"}).ToArray())
        Dim db = doc.Database
        Using ta = db.TransactionManager.StartTransaction()
            ' An empty definition has no extents, so the result is Nothing.
            Assert.Null(TORTERIOAcTools.BlockDefExtents(ta, Id(db, "51"), True))
            Dim before = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()
            Assert.Equal(New Extents3d(), TORTERIOAcTools.BlockDefExtents2(ta, Id(db, "51"), True, False))
            ' For an empty definition, BlockDefExtents2 returns a default Extents3d and posts a
            ' message. The message shows up as a higher last message id.
            Assert.True(TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID() > before)
            ' A reference not changed in this transaction is measured as it is drawn (attribute included).
            Dim mn, mx As Point3d
            Assert.True(TORTERIOAcTools.getBlockRefExtents(ta, CType(ta.GetObject(Id(db, "30"), OpenMode.ForWrite), BlockReference), True, mn, mx))
            ' The rectangle drawn at (10,10) spans to (30,15). The attributes lie inside it.
            Assert.Equal({New Point3d(10, 10, 0), New Point3d(30, 15, 0)}, {mn, mx})
            ' Exactly 90° is readable; a blank text has no border and is not turned.
            Dim steil = CType(ta.GetObject(Id(db, "60"), OpenMode.ForWrite), DBText)
            Assert.True(TORTERIOAcTools.TextLesbarWCS(steil, 1))
            ' Position and rotation stay as they were. The invariant culture fixes the decimal
            ' point in the string.
            Assert.Equal({"(10,10,0)", "1.5707963267949"}, {steil.Position.ToString(), steil.Rotation.ToString(Globalization.CultureInfo.InvariantCulture)})
            Dim leer = CType(ta.GetObject(Id(db, "61"), OpenMode.ForWrite), DBText)
            ' A blank text gives Nothing as its border.
            Assert.Null(TORTERIOAcTools.getStringBorder(leer))
            Assert.True(TORTERIOAcTools.TextLesbarWCS(leer, 1))
            ' TextLesbarWCS still returns True, but the rotation stays π.
            Assert.Equal(Math.PI, leer.Rotation, 9)
            ' Type 3 lays an attribute flat, whatever its angle.
            Dim att = TORTERIOAcTools.BlockRefGetAttRef(ta, Id(db, "30"), "NR", OpenMode.ForWrite)
            att.Rotation = 1
            Assert.True(TORTERIOAcTools.TextLesbarWCS(att, 3, Point3d.Origin))
            ' Rotation 1 becomes exactly 0.
            Assert.Equal(0.0, att.Rotation)
        End Using
    End Sub

End Class
