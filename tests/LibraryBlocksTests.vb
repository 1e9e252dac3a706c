Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports HostStandIn
Imports TORTERIO.SolnoRel
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

''' <summary>The library: finding blocks, inserting from a drawing file, attributes, dynamic blocks and definitions.</summary>
Public Class LibraryBlocksTests

    ''' <summary>
    ''' Turns a hex handle into an ObjectId through the helper of LibraryLayersInputSelectionTests.
    ''' </summary>
    Private Shared Function Id(db As Database, hexHandle As String) As ObjectId
        Return LibraryLayersInputSelectionTests.Id(db, hexHandle)
    End Function

    Private Shared Function Hs(ids As ObjectIdCollection) As String
        ' Handles are sorted and joined by blanks, so a collection compares as one string whatever
        ' its order. A Nothing collection gives Nothing.
        Return If(ids Is Nothing, Nothing, String.Join(" ", ids.Cast(Of ObjectId)().Select(Function(i) i.Handle.ToString()).OrderBy(Function(h) h)))
    End Function

    ''' <summary>Writes a drawing file (for inserting or searching) and returns its full name.</summary>
    Private Shared Function WriteDwg(folder As String, relPath As String, ParamArray lines As String()) As String
        Dim file = IO.Path.Combine(folder, relPath)
        ' The folder of a relative path such as SUB\Ventil.dwg must exist before the file is
        ' written.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(file))
        ' The file holds entity lines in the same form as those given to TestDrawing.Open.
        IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    ' ---- finding blocks ----

    <Fact>
    Public Sub BlockReferencesNamesDefinitionsAndFilesAreFound()
        ' TUER is dynamic, and *U1 is an anonymous variant whose XData points back to handle 50.
        ' FENSTER is referenced only in paper space. PLAN and NEBEN are xrefs with an absolute and
        ' a relative path, and PLAN|DOOR is a block that came with PLAN.
        Dim doc = TestDrawing.Open("blocks.dwg",
            "BlockTableRecord Handle=50 Name=TUER DynamicProperties=Breite=900",
            "BlockTableRecord Name=*U1 DynamicMaster=TUER XData=""1001=AcDbBlockRepBTag|1070=1|1005=50""",
            "BlockTableRecord Name=FENSTER",
            "BlockTableRecord Name=PLAN IsFromExternalReference=True PathName=/plaene/plan.dwg",
            "BlockTableRecord Name=PLAN|DOOR",
            "BlockTableRecord Name=NEBEN IsFromExternalReference=True PathName=sub/xref2.dwg",
            "BlockTableRecord Name=*Paper_Space",
            "BlockReference Handle=30 Block=TUER Position=0,0,0",
            "BlockReference Handle=31 Block=*U1 Position=10,0,0",
            "BlockReference Handle=32 Owner=*Paper_Space Block=FENSTER Position=0,0,0",
            "BlockReference Handle=33 Block=PLAN Position=0,0,0")
        Dim db = doc.Database
        Dim lib1 = TestDrawing.NewFolder()
        ' Two library files in subfolders of one folder, with different letter case in folder and
        ' file names.
        Dim ventil = WriteDwg(lib1, IO.Path.Combine("SUB", "Ventil.dwg"), "Circle Radius=1")
        Dim valve = WriteDwg(lib1, IO.Path.Combine("Sub2", "valve.dwg"), "Circle Radius=1")
        Using ta = db.TransactionManager.StartTransaction()
            ' Names are comma separated, matched without regard to case and with ? as a wildcard,
            ' across all layouts. That finds 30 in model space and 32 in paper space; the
            ' anonymous reference 31 is not matched by its own name.
            Assert.Equal("30 32", Hs(TORTERIOAcTools.getDBObjIDCol_ByBlockNamesLayoutsOnly(doc, "tuer,fen?ter", "")))
            ' The .dwg ending is dropped, and the anonymous variant 31 counts as a reference of
            ' TUER.
            Assert.Equal("30 31", Hs(TORTERIOAcTools.getBlockRefsByName(ta, db, "TUER.dwg")))
            Dim variant1 = CType(ta.GetObject(Id(db, "31"), OpenMode.ForRead), BlockReference)
            ' The variant's name is followed back to its dynamic master TUER. With False, the
            ' anonymous name itself is returned.
            Assert.Equal("TUER", TORTERIOAcTools.getBlockName(ta, variant1))
            Assert.Equal("*U1", TORTERIOAcTools.getBlockName(ta, variant1, False))
            ' The definition returned is the master with handle 50.
            Assert.Equal(Id(db, "50"), TORTERIOAcTools.getBlockDef(ta, variant1, OpenMode.ForRead).ObjectId)
            ' The table lookup ignores letter case.
            Assert.Equal("FENSTER", CType(ta.GetObject(TORTERIOAcTools.BlockRecTableID(ta, db, "fenster"), OpenMode.ForRead), BlockTableRecord).Name)
            ' With True, a name also matches the part after | of an xref-dependent block. Without
            ' it, door is not found.
            Assert.Equal("PLAN|DOOR", CType(ta.GetObject(TORTERIOAcTools.BlockRecTableID(ta, db, "door", True), OpenMode.ForRead), BlockTableRecord).Name)
            Assert.True(TORTERIOAcTools.BlockRecTableID(ta, db, "door").IsNull)
            ' The document form of the check accepts a .dwg ending and ignores case.
            Assert.True(TORTERIOAcTools.BlockExistsInDocument(Nothing, doc, "Fenster.dwg"))
            ' VENTIL exists only as a file in the library folder, not as a block of this drawing.
            Assert.False(TORTERIOAcTools.BlockExistsInDatabase(ta, db, "VENTIL"))
            ' A block of the drawing gives its name, else the first drawing file of that name in the folders.
            Assert.Equal("TUER", TORTERIOAcTools.BlockNameToFullName(ta, db, "tuer.dwg", {lib1}, False))
            ' The missing first folder is passed over, and the file in the SUB subfolder of lib1
            ' is returned as a full name.
            Assert.Equal(ventil, TORTERIOAcTools.BlockNameToFullName(ta, doc, "VENTIL", {"/gibt/es/nicht", lib1}, True))
            ' With the last argument False, the file under SUB is not found and the result is an
            ' empty string.
            Assert.Equal("", TORTERIOAcTools.BlockNameToFullName(ta, db, "VENTIL", {lib1}, False))
            ' The subfolder of a relative name is taken in the case it is given.
            Assert.Equal(valve, TORTERIOAcTools.BlockNameToFullName(ta, db, "Sub2\valve", {lib1}, False))
            ' Reference 33 is of the xref PLAN, so the result is True; the variant of TUER gives
            ' False.
            Assert.True(TORTERIOAcTools.isReferenced(ta, CType(ta.GetObject(Id(db, "33"), OpenMode.ForRead), BlockReference)))
            Assert.False(TORTERIOAcTools.isReferenced(ta, variant1))
            Dim xrefs As Collection = Nothing
            ' Collects the path of each xref block, here PLAN and NEBEN.
            Assert.True(TORTERIOAcTools.getXRefFullnamesInDwg(db, xrefs))
            ' A relative xref path is joined to the drawing's folder.
            Assert.Equal({"/plaene/plan.dwg", IO.Path.Combine(IO.Path.GetDirectoryName(db.Filename), "sub/xref2.dwg")}, xrefs.Cast(Of String)())
            ' Both forms give the model space, which is also the active space here.
            Assert.Equal(TORTERIOAcTools.getModelSpaceID(db), TORTERIOAcTools.getModelSpace(ta, db, OpenMode.ForRead).ObjectId)
            Assert.Equal("*Model_Space", TORTERIOAcTools.getActiveSpace(ta, db, OpenMode.ForRead).Name)
        End Using
        ' The path helpers work on both backslash and slash paths. With False the extension is
        ' dropped; with True it is kept as written.
        Assert.Equal("C:\a", TORTERIOAcTools.getDirName("C:\a\b.dwg"))
        Assert.Equal("b", TORTERIOAcTools.getFileName("C:\a\b.DWG", False))
        Assert.Equal("b.DWG", TORTERIOAcTools.getFileName("b.DWG", True))
        Assert.Equal("/tmp/a", TORTERIOAcTools.getDirName("/tmp/a/b.dwg"))
        Assert.Equal("b", TORTERIOAcTools.getFileName("/tmp/a/b.dwg", False))
    End Sub

    ' ---- insert from a drawing file ----

    Private Shared ReadOnly VentilFile As String() = {
        "Database Insbase=0,0,0",
        "Circle Center=0,0,0 Radius=1",
        "AttributeDefinition Tag=NR Prompt=Nummer TextString=V1 Position=1,0,0 Height=0.5",
        "AttributeDefinition Tag=TYP Prompt=Typ TextString=K Position=1,-1,0 Height=0.5",
        "AttributeDefinition Tag=HERST Prompt=Hersteller TextString=H Position=1,-2,0 Height=0.5 Constant=True"}

    ''' <summary>
    ''' VentilFile has its base point at the origin, a circle, and three attribute definitions, of
    ''' which HERST is constant.
    ''' </summary>
    <Fact>
    Public Sub BlockIsInsertedFromADrawingFileWithItsAttributes()
        Dim doc = TestDrawing.Open("insert.dwg",
            "LayerTableRecord Name=ARMATUR",
            "BlockTableRecord Name=BIBLIOTHEK_ALT")
        Dim db = doc.Database
        Dim folder = TestDrawing.NewFolder()
        Dim ventil = WriteDwg(folder, "Ventil.dwg", VentilFile)
        ' A library drawing holding block SCHIEBER with a line and a DN attribute, used when one
        ' named block is taken from a file.
        Dim bibliothek = WriteDwg(folder, "Bibliothek.dwg",
            "BlockTableRecord Name=SCHIEBER",
            "Line Owner=SCHIEBER StartPoint=0,0,0 EndPoint=2,0,0",
            "AttributeDefinition Owner=SCHIEBER Tag=DN TextString=100 Position=0,1,0 Height=0.5")
        Dim layer As ObjectId
        Using ta = db.TransactionManager.StartTransaction()
            ' The layer id is read in a short transaction of its own and then passed to the
            ' inserts below.
            layer = TORTERIOAcTools.getLayerDef(ta, db, "ARMATUR", OpenMode.ForRead).ObjectId
        End Using

        ' The whole file as a block named after it, placed with scale 2 and its attributes.
        Dim space As BlockTableRecord = Nothing
        ' No transaction and no space are given. The whole file becomes a block named after the
        ' file, inserted on ARMATUR at (10,10) with scale 2 and rotation 0.
        Dim refId = TORTERIOAcTools.BlockRefInsert(Nothing, doc, space, ventil, New Point3d(10, 10, 0), layer, 2.0, 0.0)
        Assert.False(refId.IsNull)
        Dim br = TestDrawing.Obj(Of BlockReference)(db, refId.Handle.ToString())
        ' The block name is the file name without its extension.
        Assert.Equal({"Ventil", "ARMATUR", "(10,10,0)", "2"}, {br.Name, br.Layer, br.Position.ToString(), br.ScaleFactors.X.ToString()})
        Dim atts = TestDrawing.Atts(db, refId.Handle.ToString())
        Assert.Equal("V1", atts("NR"))
        Assert.Equal("K", atts("TYP"))
        ' A constant attribute is shown by the definition; the reference gets no attribute for it.
        Assert.False(atts.ContainsKey("HERST"))
        Using ta = db.TransactionManager.StartTransaction()
            Dim nr = TORTERIOAcTools.BlockRefGetAttRef(ta, refId, "NR")
            ' NR is defined at (1,0) with height 0.5. Scale 2 makes the offset (2,0) and the
            ' height 1, so it lands at (12,10).
            Assert.Equal(New Point3d(12, 10, 0), nr.Position)
            Assert.Equal(1.0, nr.Height)

            ' Into a given space: the whole file, then one named block out of a library file.
            Dim ms = TORTERIOAcTools.getModelSpace(ta, db, OpenMode.ForRead)
            Dim schacht = WriteDwg(folder, "Schacht.dwg", VentilFile)
            ' A second file with the same content under another name, inserted into model space
            ' through the transaction overload.
            Dim second = TORTERIOAcTools.BlockRefInsert(ta, ms, schacht, New Point3d(0, 0, 0), layer, New Scale3d(1, 1, 1), 0)
            Dim secondRef = CType(ta.GetObject(second, OpenMode.ForRead), BlockReference)
            Assert.Equal("Schacht", secondRef.Name)
            Assert.Equal("V1", TORTERIOAcTools.BlockRefGetAttValue(ta, secondRef.AttributeCollection, "NR"))
            ' Two attributes, NR and TYP; the constant HERST gets none.
            Assert.Equal(2, secondRef.AttributeCollection.Count)
            ' Block SCHIEBER is taken out of the library file and turned by π/2 at (5,0).
            Dim schieber = TORTERIOAcTools.BlockRefInsert(ta, ms, "SCHIEBER", bibliothek, New Point3d(5, 0, 0), ObjectId.Null, New Scale3d(1, 1, 1), Math.PI / 2)
            Dim dn = TORTERIOAcTools.BlockRefGetAttRef(ta, schieber, "DN")
            Assert.Equal("100", dn.TextString)
            ' DN is defined at (0,1). Turned by 90° it becomes (-1,0), and adding (5,0) gives
            ' (4,0).
            Assert.True(New Point3d(4, 0, 0).IsEqualTo(dn.Position, New Tolerance(0.000001, 0.000001)))

            ' Under another name, with or without attributes.
            Dim renamed = TORTERIOAcTools.BlockRefInsertNewName(ta, doc, Nothing, ventil, "VENTIL_NEU", New Point3d(0, 5, 0), ObjectId.Null, New Scale3d(1, 1, 1), 0, False)
            ' With the last argument False, the reference gets no attributes.
            Dim renamedRef = CType(ta.GetObject(renamed, OpenMode.ForRead), BlockReference)
            Assert.Equal("VENTIL_NEU", renamedRef.Name)
            Assert.Equal(0, renamedRef.AttributeCollection.Count)
            Dim withAtts = TORTERIOAcTools.BlockRefInsertNewName(ta, doc, Nothing, ventil, "VENTIL_NEU", New Point3d(0, 10, 0), ObjectId.Null, New Scale3d(1, 1, 1), 0)
            ' Without that argument, the same block name is inserted again with its two
            ' attributes.
            Assert.Equal(2, CType(ta.GetObject(withAtts, OpenMode.ForRead), BlockReference).AttributeCollection.Count)
            ta.Commit()
        End Using
    End Sub

    <Fact>
    Public Sub MissingFileOrBlockInsertsNothing()
        ' Block DA is already defined in the drawing, holding a circle.
        Dim doc = TestDrawing.Open("insert-r.dwg", "BlockTableRecord Name=DA", "Circle Owner=DA Radius=3")
        Dim db = doc.Database
        Dim folder = TestDrawing.NewFolder()
        Dim bibliothek = WriteDwg(folder, "Bibliothek.dwg", "BlockTableRecord Name=SCHIEBER")
        Dim before = MessagesLastID()
        ' A file that does not exist gives a null id and a message starting with File does not
        ' exist, found among the messages after the saved id.
        Assert.True(TORTERIOAcTools.BlockRefInsert(Nothing, doc, Nothing, IO.Path.Combine(folder, "fehlt.dwg"), Point3d.Origin, ObjectId.Null, 1.0, 0).IsNull)
        Assert.Contains(getMessages(MsgTypes.All, before), Function(m) m.Message.StartsWith("File does not exist"))
        Using ta = db.TransactionManager.StartTransaction()
            Dim ms = TORTERIOAcTools.getModelSpace(ta, db, OpenMode.ForWrite)
            ' A block name that is not in the library file gives a null id.
            Assert.True(TORTERIOAcTools.BlockRefInsert(ta, ms, "FEHLT", bibliothek, Point3d.Origin, ObjectId.Null, New Scale3d(1, 1, 1), 0).IsNull)
            ' A block the drawing already has needs no file.
            Dim da = TORTERIOAcTools.BlockRefInsert(ta, doc, ms, IO.Path.Combine(folder, "DA.dwg"), Point3d.Origin, ObjectId.Null, 1.0, 0)
            ' DA.dwg does not exist, yet the reference is made from the drawing's own DA
            ' definition.
            Assert.Equal("DA", CType(ta.GetObject(da, OpenMode.ForRead), BlockReference).Name)
        End Using
    End Sub

    ' ---- attributes ----

    Private Shared ReadOnly SchildDrawing As String() = {
        "BlockTableRecord Handle=50 Name=SCHILD",
        "Polyline Owner=SCHILD Closed=True Vertices=0,0;20,0;20,5;0,5",
        "AttributeDefinition Owner=SCHILD Tag=PROJEKT Prompt=Projekt TextString=? Position=1,3,0 Height=1",
        "AttributeDefinition Owner=SCHILD Tag=PLANNR Prompt=Plan TextString=? Position=1,1,0 Height=1",
        "AttributeDefinition Owner=SCHILD Tag=INDEX Prompt=Index TextString=- HorizontalMode=TextCenter AlignmentPoint=15,1,0 Height=1",
        "BlockReference Handle=30 Block=SCHILD Position=100,0,0",
        "AttributeReference Tag=PROJEKT TextString=P1 Position=101,3,0 Height=1",
        "AttributeReference Tag=PLANNR TextString=A-01 Position=101,1,0 Height=1",
        "AttributeReference Tag=INDEX TextString=abc HorizontalMode=TextCenter Position=115,1,0 AlignmentPoint=115,1,0 Height=1",
        "BlockReference Handle=31 Block=SCHILD Position=0,50,0"}

    ''' <summary>
    ''' SCHILD has PROJEKT, PLANNR and INDEX, the last centred on (15,1). Reference 30 at (100,0)
    ''' has values for all three; reference 31 at (0,50) has no attribute references.
    ''' </summary>
    <Fact>
    Public Sub AttributesAreReadAndWrittenByTagAndByPattern()
        Dim doc = TestDrawing.Open("attributes.dwg", SchildDrawing)
        Dim db = doc.Database
        Using ta = db.TransactionManager.StartTransaction()
            Dim refId = Id(db, "30")
            Dim coll = CType(ta.GetObject(refId, OpenMode.ForRead), BlockReference).AttributeCollection
            ' The tag is matched after trimming and without regard to case.
            Assert.Equal("P1", TORTERIOAcTools.BlockRefGetAttRef(ta, refId, " projekt ").TextString)
            ' A number selects by position from zero, so 1 is the second attribute, PLANNR.
            Assert.Equal("PLANNR", TORTERIOAcTools.BlockRefGetAttRef(ta, refId, 1).Tag)
            ' The pattern plan* selects PLANNR, again without regard to case.
            Assert.Equal("A-01", TORTERIOAcTools.BlockRefGetAttRefLike(ta, refId, "plan*").TextString)
            Assert.Equal("abc", TORTERIOAcTools.BlockRefGetAttValue(ta, coll, "INDEX"))
            Assert.Equal("abc", TORTERIOAcTools.BlockRefGetAttValueLike(ta, coll, "IND?X"))
            ' The lower-case tag still finds INDEX, whose value is now b.
            Assert.True(TORTERIOAcTools.BlockRefSetAttValue(ta, coll, "index", "b"))
            Assert.Equal("b", TORTERIOAcTools.BlockRefGetAttValue(ta, coll, "INDEX"))
            ' The definition's attribute is found by tag in the same way.
            Assert.Equal("PROJEKT", TORTERIOAcTools.BlockRefGetAttDef(ta, refId, "projekt").Tag)
            ' The centred attribute gets the position that belongs to its alignment point: 115 - 1/2.
            Assert.True(TORTERIOAcTools.BlockRefUpdateAttPositions(ta, CType(ta.GetObject(refId, OpenMode.ForRead), BlockReference)))
            ' INDEX now holds b, one character 1 wide at height 1. Half of it lies left of the
            ' alignment point 115, which gives 114.5.
            Assert.Equal(New Point3d(114.5, 1, 0), TORTERIOAcTools.BlockRefGetAttRef(ta, refId, "INDEX").Position)

            ' The reference without attributes gets them from its definition, then values by tag.
            Dim leer = Id(db, "31")
            ' Copies the three attribute definitions of SCHILD onto reference 31.
            Assert.True(TORTERIOAcadTools_BlockTools.addAttributesFromBlockDef(ta, leer, Id(db, "50")))
            Dim leerRef = CType(ta.GetObject(leer, OpenMode.ForRead), BlockReference)
            ' Pairs are split at |||, tags match without regard to case, and values are trimmed ("
            ' c " becomes c). PROJEKT is given twice and the first value, P2, is kept. PLANNR
            ' keeps its default ?.
            Assert.True(TORTERIOAcadTools_BlockTools.updateAttributesFromBlockDef(ta, leerRef, "projekt=P2|||INDEX= c |||PROJEKT=P3"))
            ta.Commit()
        End Using
        Dim atts = TestDrawing.Atts(db, "31")
        Assert.Equal({"P2", "?", "c"}, {atts("PROJEKT"), atts("PLANNR"), atts("INDEX")})
        Using ta = db.TransactionManager.StartTransaction()
            ' PROJEKT is defined at (1,3); the reference at (0,50) puts it at (1,53).
            Assert.Equal(New Point3d(1, 53, 0), TORTERIOAcTools.BlockRefGetAttRef(ta, Id(db, "31"), "PROJEKT").Position)
        End Using
    End Sub

    <Fact>
    Public Sub MissingTagsAndUnchangedValues()
        Dim doc = TestDrawing.Open("attributes-r.dwg", SchildDrawing)
        Dim db = doc.Database
        Using ta = db.TransactionManager.StartTransaction()
            Dim refId = Id(db, "30")
            Dim coll = CType(ta.GetObject(refId, OpenMode.ForRead), BlockReference).AttributeCollection
            ' A missing tag gives Nothing.
            Assert.Null(TORTERIOAcTools.BlockRefGetAttRef(ta, refId, "FEHLT"))
            ' With three attributes, index 3 is past the last one (0 to 2).
            Assert.Null(TORTERIOAcTools.BlockRefGetAttRef(ta, refId, 3))
            Assert.Null(TORTERIOAcTools.BlockRefGetAttDef(ta, refId, "FEHLT"))
            ' No tag matches X*, so the value is an empty string.
            Assert.Equal("", TORTERIOAcTools.BlockRefGetAttValueLike(ta, coll, "X*"))
            ' A missing tag cannot be set, so the result is False.
            Assert.False(TORTERIOAcTools.BlockRefSetAttValue(ta, coll, "FEHLT", "x"))
            ' The same value again counts as set.
            Assert.True(TORTERIOAcTools.BlockRefSetAttValue(ta, coll, "PROJEKT", "P1"))
            ' Recalculated for middle-centre: the text box centred on the alignment point (4 wide, 1 high).
            Dim index = TORTERIOAcTools.BlockRefGetAttRef(ta, refId, "INDEX", OpenMode.ForWrite)
            index.VerticalMode = TextVerticalMode.TextVerticalMid
            Assert.True(TORTERIOAcTools.BlockRefSetAttValue(ta, coll, "INDEX", "abcd", True))
            ' abcd is 4 wide and 1 high, centred on (115,1). That gives x = 115 - 2 = 113 and y =
            ' 1 - 0.5 = 0.5.
            Assert.Equal({"abcd", "(113,0.5,0)"}, {index.TextString, index.Position.ToString()})
            ' Reference 31 still has no attributes, because nothing in this test added them.
            Assert.Equal(0, CType(ta.GetObject(Id(db, "31"), OpenMode.ForRead), BlockReference).AttributeCollection.Count)
        End Using
    End Sub

    ' ---- dynamic blocks and definitions ----

    <Fact>
    Public Sub DynamicPropertiesStaticCopiesAndReplacedDefinitions()
        ' TUER has the properties Breite and Typ and the read-only Basis, plus one visible and one
        ' invisible line. QUELLE holds a circle and ZIEL a line.
        Dim doc = TestDrawing.Open("definitions.dwg",
            "BlockTableRecord Handle=50 Name=TUER DynamicProperties=""Breite=900;Typ=Dreh;Basis!=0""",
            "Line Owner=TUER StartPoint=0,0,0 EndPoint=0.9,0,0",
            "Line Owner=TUER StartPoint=0,0,0 EndPoint=0,0.9,0 Visible=False",
            "BlockTableRecord Name=QUELLE",
            "Circle Owner=QUELLE Radius=2",
            "BlockTableRecord Name=ZIEL",
            "Line Owner=ZIEL StartPoint=0,0,0 EndPoint=1,0,0",
            "BlockReference Handle=30 Block=TUER Position=0,0,0",
            "BlockReference Handle=31 Block=TUER Position=10,0,0",
            "BlockReference Handle=32 Block=ZIEL Position=20,0,0")
        Dim db = doc.Database
        Dim br30 = TestDrawing.Obj(Of BlockReference)(db, "30")
        ' The property is set outside any transaction, with its name matched without regard to
        ' case.
        Assert.True(TORTERIOAcTools.BlockRefSetDynamicPropValue(br30, "breite", "1000", True))
        ' Read-only properties are not set.
        Assert.False(TORTERIOAcTools.BlockRefSetDynamicPropValue(br30, "Basis", "5", True))
        br30 = TestDrawing.Obj(Of BlockReference)(db, "30")
        ' The reference is fetched again. The property name is trimmed and matched without regard
        ' to case.
        Assert.Equal(1000.0, TORTERIOAcTools.BlockRefGetDynamicPropValue(br30, " BREITE "))
        ' Changing a dynamic property turns the reference into an anonymous *U block.
        Assert.StartsWith("*U", br30.Name)
        Using ta = db.TransactionManager.StartTransaction()
            Dim br31 = CType(ta.GetObject(Id(db, "31"), OpenMode.ForWrite), BlockReference)
            ' Several properties are set at once, split at |||.
            Assert.True(TORTERIOAcadTools_BlockTools.updateDynamicBlockProperties(ta, br31, "Breite=1200|||Typ=Schiebe"))
            Assert.Equal({1200.0, "Schiebe"}, {TORTERIOAcTools.BlockRefGetDynamicPropValue(br31, "Breite"), TORTERIOAcTools.BlockRefGetDynamicPropValue(br31, "Typ")})
            Dim tuer = CType(ta.GetObject(Id(db, "50"), OpenMode.ForRead), BlockTableRecord)
            ' Both references are found under definition 50, reference 30 through its anonymous
            ' variant.
            Assert.Equal("30 31", Hs(TORTERIOAcadTools_BlockTools.getBlockReferenceIDs(ta, tuer, TORTERIOAcTools.getModelSpaceID(db))))
            ' ZIEL gets the content of QUELLE, checked below as a single circle.
            Assert.True(TORTERIOAcTools.BlockDefReplace(ta, db, "QUELLE", "ZIEL"))
            ta.Commit()
        End Using
        ' The static copy keeps only what is shown.
        Assert.True(TORTERIOAcTools.BlockDefConvertToStatic(db, Id(db, "31"), "TUER_STATISCH", False))
        ' TUER_STATISCH holds only the visible line, and reference 31 now uses it.
        Using ta = db.TransactionManager.StartTransaction()
            Dim statisch = TORTERIOAcTools.getBlockDef(ta, db, "TUER_STATISCH", OpenMode.ForRead)
            Assert.Equal({"Line"}, statisch.Cast(Of ObjectId)().Select(Function(i) ta.GetObject(i, OpenMode.ForRead).GetType().Name))
            Assert.Equal("TUER_STATISCH", CType(ta.GetObject(Id(db, "31"), OpenMode.ForRead), BlockReference).Name)
            Dim ziel = TORTERIOAcTools.getBlockDef(ta, db, "ZIEL", OpenMode.ForRead)
            Assert.Equal({"Circle"}, ziel.Cast(Of ObjectId)().Select(Function(i) ta.GetObject(i, OpenMode.ForRead).GetType().Name))
        End Using
    End Sub

    <Fact>
    Public Sub DefinitionsAreUpdatedFromDrawingFilesAndFailuresReported()
        ' Three definitions of one line each; only PUMPE has a reference.
        Dim doc = TestDrawing.Open("definitions-r.dwg",
            "BlockTableRecord Name=PUMPE",
            "Line Owner=PUMPE StartPoint=0,0,0 EndPoint=1,0,0",
            "BlockTableRecord Name=ANDERS",
            "Line Owner=ANDERS StartPoint=0,0,0 EndPoint=1,0,0",
            "BlockTableRecord Name=VENTIL",
            "Line Owner=VENTIL StartPoint=0,0,0 EndPoint=1,0,0",
            "BlockReference Handle=30 Block=PUMPE Position=0,0,0")
        Dim db = doc.Database
        Dim folder = TestDrawing.NewFolder()
        ' PUMPE.DWG lies in the subfolder unter and has an upper-case ending. Its base point (5,0)
        ' equals the circle's centre.
        WriteDwg(folder, IO.Path.Combine("unter", "PUMPE.DWG"), "Database Insbase=5,0,0", "Circle Center=5,0,0 Radius=1")
        WriteDwg(folder, "VENTIL.dwg", "Circle Center=0,0,0 Radius=2")
        ' A drawing that cannot be read leaves its definition as it was.
        WriteDwg(folder, "ANDERS.dwg", "keine Zeichnung")
        ' Updates the definitions that have a drawing file of their name in the folder, here
        ' including the file in its subfolder.
        TORTERIOAcadTools_BlockTools.BlockDefUpdate(db, folder, True, False)
        Using ta = db.TransactionManager.StartTransaction()
            Dim pumpe = TORTERIOAcTools.getBlockDef(ta, db, "PUMPE", OpenMode.ForRead)
            Dim c = pumpe.Cast(Of ObjectId)().Select(Function(i) ta.GetObject(i, OpenMode.ForRead)).ToList()
            Assert.Equal(1, c.Count)
            ' The circle at (5,0) is placed relative to the base point (5,0), so it ends at the
            ' origin.
            Assert.Equal(Point3d.Origin, CType(c(0), Circle).Center)
            ' ANDERS keeps its single line.
            Assert.Equal(1, TORTERIOAcTools.getBlockDef(ta, db, "ANDERS", OpenMode.ForRead).Cast(Of ObjectId)().Count())
            ' A drawing named *.dwg is found as well.
            Dim ventil = TORTERIOAcTools.getBlockDef(ta, db, "VENTIL", OpenMode.ForRead).Cast(Of ObjectId)().Select(Function(i) ta.GetObject(i, OpenMode.ForRead))
            ' VENTIL now holds the circle of radius 2.
            Assert.Equal(2.0, CType(Assert.Single(ventil), Circle).Radius)
        End Using
        Dim before = MessagesLastID()
        TORTERIOAcadTools_BlockTools.BlockDefUpdate(db, IO.Path.Combine(folder, "fehlt"), False, False)
        ' A missing folder posts a message starting with No DWG-files found.
        Assert.Contains(getMessages(MsgTypes.All, before), Function(m) m.Message.StartsWith("No DWG-files found"))
        ' A failed static conversion (the name is taken) reports failure; a missing source definition too.
        Dim br = TestDrawing.Obj(Of BlockReference)(db, "30")
        ' The name ANDERS is already taken, so both overloads give False and the reference is not
        ' erased.
        Assert.False(TORTERIOAcTools.BlockDefConvertToStatic(db, br, "ANDERS"))
        Assert.False(TORTERIOAcTools.BlockDefConvertToStatic(db, br.ObjectId, "ANDERS", True))
        Assert.False(br.ObjectId.IsErased)
        Using ta = db.TransactionManager.StartTransaction()
            ' A missing source definition gives False.
            Assert.False(TORTERIOAcTools.BlockDefReplace(ta, db, "FEHLT", "NEU"))
            ' ANDERS has no references, and the result is Nothing rather than an empty collection.
            Assert.Null(TORTERIOAcadTools_BlockTools.getBlockReferenceIDs(ta, TORTERIOAcTools.getBlockDef(ta, db, "ANDERS", OpenMode.ForRead)))
        End Using
    End Sub

End Class
