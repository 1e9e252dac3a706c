Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports HostStandIn
Imports TORTERIO.SolnoRel
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

''' <summary>The library (TORTERIOAcTools): layers, other symbol tables, input, single picks, selection sets.</summary>
Public Class LibraryLayersInputSelectionTests

    ''' <summary>
    ''' Turns a hexadecimal handle string such as "20" (decimal 32) into that handle's ObjectId in
    ''' db, so tests can name entities by the Handle= values of their drawing lines; False asks not
    ''' to create an id for an unknown handle.
    ''' </summary>
    Friend Shared Function Id(db As Database, hexHandle As String) As ObjectId
        Return db.GetObjectId(False, New Handle(Convert.ToInt64(hexHandle, 16)), 0)
    End Function

    ''' <summary>
    ''' Sorts the handle texts before joining them, so a result compares as one string like "20 21"
    ''' whatever order the library returned the ids in.
    ''' </summary>
    Private Shared Function Hs(ids As IEnumerable(Of ObjectId)) As String
        Return String.Join(" ", ids.Select(Function(i) i.Handle.ToString()).OrderBy(Function(h) h))
    End Function

    ''' <summary>
    ''' A Nothing collection stays Nothing, so a missing result shows as a mismatch in Assert.Equal
    ''' rather than as an exception.
    ''' </summary>
    Private Shared Function Hs(ids As ObjectIdCollection) As String
        Return If(ids Is Nothing, Nothing, Hs(ids.Cast(Of ObjectId)()))
    End Function

    ''' <summary>
    ''' Same for a selection set: Nothing passes through, otherwise its ids are joined as above.
    ''' </summary>
    Private Shared Function Hs(ss As Autodesk.AutoCAD.EditorInput.SelectionSet) As String
        Return If(ss Is Nothing, Nothing, Hs(ss.GetObjectIds()))
    End Function

    ' ---- layers ----

    <Fact>
    Public Sub LayersAreCreatedCopiedCleanedAndMadeCurrent()
        ' Circle 21 is on ALT in model space and circle 22 on ALT in paper space. ALT starts
        ' frozen and off, which the copy and the active-layer steps below have to undo.
        Dim doc = TestDrawing.Open("layers.dwg",
            "LayerTableRecord Name=ALT Color=5 IsFrozen=True IsOff=True",
            "Line Handle=20 StartPoint=0,0,0 EndPoint=10,0,0",
            "Circle Handle=21 Layer=ALT Center=0,0,0 Radius=1",
            "BlockTableRecord Name=*Paper_Space",
            "Circle Handle=22 Owner=*Paper_Space Layer=ALT Center=0,0,0 Radius=1")
        Dim db = doc.Database
        ' With Nothing as transaction the new layer is still in the database afterwards, since the
        ' next transaction opens it. The tenth argument 50 is a percentage: half of 255 is 127.5,
        ' read back as "127". The eighth argument False makes the layer non-plottable.
        Dim neu = TORTERIOAcTools.createLayer(Nothing, db, "NEU", 3, -1, 50, "", False, True, 50)
        Using ta = db.TransactionManager.StartTransaction()
            Dim lay = CType(ta.GetObject(neu, OpenMode.ForRead), LayerTableRecord)
            Assert.Equal({"3", "127", "50"}, {lay.Color.ColorIndex.ToString(), lay.Transparency.ToString(), CInt(lay.LineWeight).ToString()})
            Assert.False(lay.IsPlottable)

            ' Opened for write because setEntLayer changes the entity in place.
            Dim line = CType(ta.GetObject(Id(db, "20"), OpenMode.ForWrite), Entity)
            Assert.True(TORTERIOAcTools.setEntLayer(ta, db, line, "NEU"))
            Assert.Equal("NEU", TORTERIOAcTools.getLayerNameFromObject(ta, Id(db, "20")))

            ' Lookup ignores case: "alt" finds ALT.
            Dim alt = TORTERIOAcTools.getLayerDef(ta, db, "alt", OpenMode.ForRead)
            ' With True the copy keeps ALT's colour 5 but comes out neither frozen nor off.
            Dim kopie = CType(ta.GetObject(TORTERIOAcTools.createLayerCopy(ta, db, "KOPIE", alt.ObjectId, True), OpenMode.ForRead), LayerTableRecord)
            Assert.Equal({"KOPIE", "5", "False", "False"}, {kopie.Name, kopie.Color.ColorIndex.ToString(), kopie.IsFrozen.ToString(), kopie.IsOff.ToString()})

            ' Making ALT current also thaws it and turns it on, as the assertion after next checks
            ' on the same record.
            Assert.True(TORTERIOAcTools.setActiveLayer(ta, db, "ALT", True, False))
            Assert.Equal(alt.ObjectId, db.Clayer)
            Assert.False(alt.IsFrozen OrElse alt.IsOff)

            ' Model space only: the circle in paper space stays.
            Assert.True(TORTERIOAcTools.cleanLayer(ta, doc, "ALT", "", "", False, True))
            ta.Commit()
        End Using
        ' The erasures are checked only after the commit: 21 in model space is gone, 22 in paper
        ' space remains.
        Assert.True(Id(db, "21").IsErased)
        Assert.False(Id(db, "22").IsErased)
        ' cleanLayer erased objects but kept the layer itself, so ALT is still listed beside 0,
        ' KOPIE and NEU. Sorting makes the check independent of table order.
        Dim names = TORTERIOAcTools.getLayerNameList(Nothing, db).Cast(Of String)().ToList()
        Assert.Equal({"0", "ALT", "KOPIE", "NEU"}, names.OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub CreateLayerRules()
        Dim doc = TestDrawing.Open("layers-r.dwg", "LayerTableRecord Name=DA Color=2")
        Dim db = doc.Database
        ' Messages are numbered. Keeping the last number lets the check below see only messages
        ' raised after this point.
        Dim before = MessagesLastID()
        ' A disallowed character: Null, a message, and no layer.
        Assert.True(TORTERIOAcTools.createLayer(Nothing, db, "A/B").IsNull)
        Assert.Contains(getMessages(MsgTypes.All, before), Function(m) m.Message.Contains("Invalid character"))
        ' Not created when asked not to; setActiveLayer needs an existing layer.
        Using ta = db.TransactionManager.StartTransaction()
            ' The ninth argument False forbids creation, so a missing name gives Null instead of a
            ' new layer.
            Assert.True(TORTERIOAcTools.createLayer(ta, db, "FEHLT", , , , , , False).IsNull)
            Assert.False(TORTERIOAcTools.setActiveLayer(ta, db, "FEHLT", True, True))
            ' An existing layer is returned as it is (case-insensitive), whatever colour is asked for.
            Dim da = TORTERIOAcTools.createLayer(ta, db, "da", 4)
            ' DA keeps colour 2 although 4 was asked for, showing the existing record is returned
            ' unchanged.
            Assert.Equal(2, CType(ta.GetObject(da, OpenMode.ForRead), LayerTableRecord).Color.ColorIndex)
            ' A true colour wins over the index; a transparency above 90 % is refused (layer stays opaque).
            Dim rgb = CType(ta.GetObject(TORTERIOAcTools.createLayer(ta, db, "RGB", 4, &H12AB34, , , , , 95), OpenMode.ForRead), LayerTableRecord)
            ' &H12AB34 splits into red &H12 = 18, green &HAB = 171 and blue &H34 = 52.
            Assert.Equal({18, 171, 52}, {CInt(rgb.Color.ColorValue.R), CInt(rgb.Color.ColorValue.G), CInt(rgb.Color.ColorValue.B)})
            ' DA was made without a transparency, so equal values mean the refused 95 left RGB at
            ' the default.
            Assert.Equal(CType(ta.GetObject(da, OpenMode.ForRead), LayerTableRecord).Transparency.ToString(), rgb.Transparency.ToString())
            ta.Commit()
        End Using
        ' A layer of another drawing is cloned with its look and made visible.
        Dim template = IO.Path.Combine(TestDrawing.NewFolder(), "vorlage.dwg")
        ' The template is written in the same one-record-per-line form that TestDrawing.Open
        ' takes, and is then read into a separate Database.
        IO.File.WriteAllLines(template, {"LayerTableRecord Name=VORLAGE Color=6 IsOff=True"})
        ' buildDefaultDrawing False and noDocument True: the database gets its contents only from
        ' the file read next.
        Using src As New Database(False, True)
            src.ReadDwgFile(template, IO.FileShare.Read, True, "")
            ' Two transactions are open at once: the source record is read through tSrc while the
            ' clone is written through ta.
            Using ta = db.TransactionManager.StartTransaction(), tSrc = src.TransactionManager.StartTransaction()
                Dim srcLayer = TORTERIOAcTools.getLayerDef(tSrc, src, "VORLAGE", OpenMode.ForRead)
                Dim copy = CType(ta.GetObject(TORTERIOAcTools.createLayerCopy(ta, db, srcLayer, True), OpenMode.ForRead), LayerTableRecord)
                ' Colour 6 comes over, and IsOff is False because the copy is made visible.
                Assert.Equal({"VORLAGE", "6", "False"}, {copy.Name, copy.Color.ColorIndex.ToString(), copy.IsOff.ToString()})
                ta.Commit()
            End Using
        End Using
        ' FEHLT is absent, so neither the refused creation nor setActiveLayer added it.
        Assert.Equal(New String() {"0", "DA", "RGB", "VORLAGE"}, TORTERIOAcTools.getLayerNameList(Nothing, db).Cast(Of String)().OrderBy(Function(n) n))
    End Sub

    ' ---- other symbol tables ----

    <Fact>
    Public Sub TextStylesLinetypesDimStylesAndBlocksAreFoundByName()
        ' XREF|DASHED has the form of a linetype from an external reference; it tells the two list
        ' modes below apart.
        Dim doc = TestDrawing.Open("tables.dwg",
            "LinetypeTableRecord Name=DASHED",
            "LinetypeTableRecord Name=XREF|DASHED",
            "DimStyleTableRecord Name=ISO-25",
            "BlockTableRecord Name=TUER",
            "DBText Handle=30 TextString=Hallo Position=0,0,0 Height=2.5")
        Dim db = doc.Database
        Using ta = db.TransactionManager.StartTransaction()
            ' Asking again under the same name in another case gives back the same id rather than
            ' a second style, as the next line checks.
            Dim styleId = TORTERIOAcTools.createTextStyle(ta, db, "BESCHRIFTUNG")
            Assert.False(styleId.IsNull)
            Assert.Equal(styleId, TORTERIOAcTools.createTextStyle(ta, db, "beschriftung"))
            ' Opened for write because setTextStyle changes the text's style.
            Dim text = CType(ta.GetObject(Id(db, "30"), OpenMode.ForWrite), DBText)
            Assert.True(TORTERIOAcTools.setTextStyle(text, styleId))
            Assert.Equal(styleId, TORTERIOAcTools.getTextStyleID(text))
            ' The surrounding spaces are ignored, and the stored name keeps its upper case.
            Assert.Equal("BESCHRIFTUNG", TORTERIOAcTools.getTextStyleDef(ta, db, " beschriftung ", OpenMode.ForRead).Name)
            ' With True the list holds the three standard linetypes and DASHED but not the XREF|
            ' name. With False that name is included.
            Assert.Equal({"ByBlock", "ByLayer", "Continuous", "DASHED"}, TORTERIOAcTools.getLinetypesNameList(ta, db, True).Cast(Of String)().OrderBy(Function(n) n))
            Assert.Contains("XREF|DASHED", TORTERIOAcTools.getLinetypesNameList(ta, db, False).Cast(Of String)())
            Assert.Equal("DASHED", TORTERIOAcTools.getLinetypeDef(ta, db, "dashed", OpenMode.ForRead).Name)
            Assert.Equal("ISO-25", TORTERIOAcTools.getDimStyleDef(ta, db, "iso-25", OpenMode.ForRead).Name)
            ' Block lookup ignores case too: "Tuer" finds TUER.
            Assert.Equal("TUER", TORTERIOAcTools.getBlockDef(ta, db, "Tuer", OpenMode.ForRead).Name)
            ta.Commit()
        End Using
    End Sub

    <Fact>
    Public Sub SymbolTableLookupSkipsAnErasedRecordAndMissingNames()
        Dim doc = TestDrawing.Open("tables-r.dwg", "LayerTableRecord Name=Tuer Color=1")
        Dim db = doc.Database
        Using ta = db.TransactionManager.StartTransaction()
            ' The record "Tuer" is erased and a new one "TUER" added: the table's lookup gives the erased
            ' record first, the case-insensitive fallback the live one.
            Dim table = CType(ta.GetObject(db.LayerTableId, OpenMode.ForWrite), LayerTable)
            ' table("Tuer") gives the one record from the drawing. After Erase and Add, two
            ' records share the name apart from case.
            CType(ta.GetObject(table("Tuer"), OpenMode.ForWrite), LayerTableRecord).Erase()
            Dim live As New LayerTableRecord With {.Name = "TUER"}
            table.Add(live)
            ta.AddNewlyCreatedDBObject(live, True)
            Assert.True(table("tuer").IsErased)
            ' getLayerDef and createLayer both land on the live record, so createLayer adds no
            ' third layer.
            Assert.Equal(live.ObjectId, TORTERIOAcTools.getLayerDef(ta, db, "tuer", OpenMode.ForRead).ObjectId)
            Assert.Equal(live.ObjectId, TORTERIOAcTools.createLayer(ta, db, "tuer"))
            Assert.Null(TORTERIOAcTools.getLayerDef(ta, db, "FEHLT", OpenMode.ForRead))
            ' A name of a single space finds nothing through the general symbol-table lookup.
            Assert.Null(TORTERIOAcTools.getSymbolTabRec(ta, db, db.LayerTableId, " ", OpenMode.ForRead))
        End Using
    End Sub

    ' ---- input ----

    <Fact>
    Public Sub PointsDistancesAnglesWindowsAndVectorsAreAskedFor()
        Dim doc = TestDrawing.Open("input.dwg")
        Dim ed = doc.Editor
        Dim v As Double
        Dim p As Point3d
        ' Answers are consumed in order, one per prompt: Enter, a number, two points, an angle, a
        ' cancel, then two window corners and two vector points.
        Host.Input.Enqueue("", "3.5", "2,1", "4,5", "90", "ESC", "0,0", "6,4", "1,1", "1,3")
        ' Enter takes the default 2.5.
        Assert.True(TORTERIOAcTools.getDouble(ed, "Wert", 2.5, False, False, v))
        Assert.Equal(2.5, v)
        ' The default -1 counts as none, so the typed 3.5 is needed.
        Assert.True(TORTERIOAcTools.getDistance(ed, "Abstand", -1, False, False, v))
        Assert.Equal(3.5, v)
        Assert.True(TORTERIOAcTools.getPoint(ed, "Punkt", p))
        Assert.Equal(New Point3d(2, 1, 0), p)
        Assert.True(TORTERIOAcTools.getPoint(ed, "Zielpunkt", p, New Point3d(0, 0, 0)))
        Assert.Equal(New Point3d(4, 5, 0), p)
        ' The typed 90 is in degrees and comes back in radians: 90 × π/180 = π/2, compared to nine
        ' decimal places.
        Assert.Equal(Math.PI / 2, TORTERIOAcTools.getRotAngle(ed, "Drehung", p, True, -1), 9)
        ' No angle given (Esc): NaN, not an angle.
        Assert.True(Double.IsNaN(TORTERIOAcTools.getRotAngle(ed, "Drehung", p, True, -1)))
        Dim win As Point3dCollection = Nothing
        ' Corners 0,0 and 6,4 come back in typed order as a two-point collection.
        Assert.True(TORTERIOAcTools.getWindow(ed, "Ecke 1", "Ecke 2", win))
        Assert.Equal({New Point3d(0, 0, 0), New Point3d(6, 4, 0)}, win.Cast(Of Point3d)())
        Dim p1, p2 As Point3d
        Assert.True(TORTERIOAcTools.getVector(ed, "Von", "Nach", p1, p2))
        Assert.Equal({New Point3d(1, 1, 0), New Point3d(1, 3, 0)}, {p1, p2})
        ' A UCS moved by 10 in X: UCS (1,1) is WCS (11,1).
        ed.CurrentUserCoordinateSystem = Matrix3d.Displacement(New Vector3d(10, 0, 0))
        Assert.Equal(New Point3d(11, 1, 0), TORTERIOAcTools.getWcsPoint(doc, New Point3d(1, 1, 0)))
        Assert.Equal(New Point3d(1, 1, 0), TORTERIOAcTools.getUcsPoint(doc, New Point3d(11, 1, 0)))
    End Sub

    <Fact>
    Public Sub DistanceDefaultZeroAndNegativeRules()
        Dim ed = TestDrawing.Open("input-d.dwg").Editor
        ' v starts at 7 so that an untouched value can be seen.
        Dim v As Double = 7
        ' No default below 0: Enter cancels and the value stays.
        Host.Input.Enqueue("")
        Assert.False(TORTERIOAcTools.getDistance(ed, "Abstand", -1, True, True, v))
        Assert.Equal(7, v)
        ' 0 is a valid default; zero and negative answers are asked again unless allowed.
        Host.Input.Enqueue("")
        ' With default 0, Enter returns True and sets v to 0.
        Assert.True(TORTERIOAcTools.getDistance(ed, "Abstand", 0, False, False, v))
        Assert.Equal(0, v)
        ' 0 and -2 are each refused and asked again; only 5 ends the prompt, consuming all three
        ' answers.
        Host.Input.Enqueue("0", "-2", "5")
        Assert.True(TORTERIOAcTools.getDistance(ed, "Abstand", -1, False, False, v))
        Assert.Equal(5, v)
        Host.Input.Enqueue("-2")
        ' The fifth argument True admits the negative answer on the first asking.
        Assert.True(TORTERIOAcTools.getDistance(ed, "Abstand", -1, False, True, v))
        Assert.Equal(-2, v)
    End Sub

    <Fact>
    Public Sub CancelledAndRepeatedPicksGiveNothing()
        Dim doc = TestDrawing.Open("input-c.dwg")
        Dim ed = doc.Editor
        ' p starts at 9,9 so that cancelled calls can be seen not to overwrite it.
        Dim p As New Point3d(9, 9, 0)
        Dim ok As Boolean = True
        ' OSMODE is set to a known value so the check below shows the pick with its own extra
        ' argument leaves the system variable as it was.
        Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("OSMODE", 33)
        ' ESC cancels the first getPoint and Enter ends the second. Two equal corners then feed
        ' the window, and 1,1 followed by ESC feeds the vector.
        Host.Input.Enqueue("ESC", "", "2,2", "2,2", "1,1", "ESC")
        Assert.False(TORTERIOAcTools.getPoint(ed, "Punkt", p))
        ' This overload reports through ok rather than a return value: Enter leaves ok False and p
        ' unchanged.
        TORTERIOAcTools.getPoint(ed, "Punkt", p, ok, 1)
        Assert.False(ok)
        Assert.Equal(New Point3d(9, 9, 0), p)
        Assert.Equal(33, CInt(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("OSMODE")))
        ' Two equal corners are no window.
        Dim win As Point3dCollection = Nothing
        Assert.False(TORTERIOAcTools.getWindow(ed, "Ecke 1", "Ecke 2", win))
        ' After a failed window, win is an empty collection, not Nothing.
        Assert.Equal(0, win.Count)
        ' A cancel at the second point of a vector leaves both points.
        Dim p1 As New Point3d(5, 5, 0), p2 As New Point3d(6, 6, 0)
        ' Even the answered first point 1,1 is not written to p1 once the second point is
        ' cancelled.
        Assert.False(TORTERIOAcTools.getVector(ed, "Von", "Nach", p1, p2))
        Assert.Equal({New Point3d(5, 5, 0), New Point3d(6, 6, 0)}, {p1, p2})
    End Sub

    ' ---- single picks ----

    Private Shared ReadOnly PickDrawing As String() = {
        "LayerTableRecord Name=WAND",
        "BlockTableRecord Handle=50 Name=TUER_A",
        "Line Handle=40 Owner=TUER_A StartPoint=0,0,0 EndPoint=1,0,0",
        "BlockTableRecord Name=FENSTER",
        "Line Handle=20 Layer=WAND StartPoint=0,0,0 EndPoint=10,0,0",
        "Polyline Handle=21 Layer=WAND Closed=True Vertices=0,0;5,0;5,5",
        "Polyline Handle=22 Vertices=0,0;5,0;5,5",
        "BlockReference Handle=30 Block=TUER_A Position=20,0,0",
        "BlockReference Handle=31 Block=FENSTER Position=30,0,0"}

    <Fact>
    Public Sub SinglePicksCheckTypeBlockNameAndClosedness()
        Dim doc = TestDrawing.Open("picks.dwg", PickDrawing)
        Dim db = doc.Database
        Using ta = db.TransactionManager.StartTransaction()
            ' A wrong pick is reported and asked again.
            Host.Input.Enqueue("30", "20")
            Assert.Equal(Id(db, "20"), TORTERIOAcTools.selectSingle_byGeomName_asID(ta, doc, "Linie", "Line"))
            Host.Input.Enqueue("20")
            ' The array form matches DXF class names; either of the two would do.
            Assert.Equal(Id(db, "20"), TORTERIOAcTools.selectSingle_byGeomName_asID(ta, doc, "Linie", {"AcDbLine", "AcDbPolyline"}))
            Host.Input.Enqueue("31", "30")
            ' "tuer*" matches TUER_A ignoring case; 31 (FENSTER) is refused first.
            Assert.Equal(Id(db, "30"), TORTERIOAcTools.selectSingle_byBlockName(ta, doc, "tuer*", ""))
            Host.Input.Enqueue("30")
            ' Commas separate patterns and ? stands for one character. This form returns the
            ' opened reference, not its id.
            Assert.Equal(Id(db, "30"), TORTERIOAcTools.selectSingle_byBlockNames(ta, doc, "FENSTER,TUER_?", "", OpenMode.ForRead).ObjectId)
            ' The nested pick gives the line inside the block.
            Host.Input.Enqueue("40")
            Assert.Equal(Id(db, "40"), TORTERIOAcTools.selectSingleNested_byGeomName(ta, doc, "Kante", "Autodesk.AutoCAD.DatabaseServices.Line", OpenMode.ForRead).ObjectId)
            Host.Input.Enqueue("22", "21")
            ' True demands a closed curve: open polyline 22 is refused and closed 21 accepted.
            Assert.Equal(Id(db, "21"), TORTERIOAcTools.selectSingleCurve_asID(ta, doc, "Fläche", True))
            Host.Input.Enqueue("22")
            ' With False the open polyline 22 is accepted.
            Assert.Equal(Id(db, "22"), TORTERIOAcTools.selectSingleCurve(ta, doc, "Kurve", OpenMode.ForRead, False).ObjectId)
            Host.Input.Enqueue("20")
            Assert.Equal("20 21", Hs(TORTERIOAcTools.selectMultiple_byLayerShow(ta, doc, "Element", True, False, "")))
        End Using
    End Sub

    <Fact>
    Public Sub CancelledPicksAndNamePatterns()
        Dim doc = TestDrawing.Open("picks-r.dwg", PickDrawing)
        Dim db = doc.Database
        Using ta = db.TransactionManager.StartTransaction()
            ' Four cancels for four calls. The third answer is Enter, which also ends that pick
            ' with Null.
            Host.Input.Enqueue("ESC", "ESC", "", "ESC")
            Assert.True(TORTERIOAcTools.selectSingle_byGeomName_asID(ta, doc, "Linie", "Line").IsNull)
            Assert.True(TORTERIOAcTools.selectSingle_byBlockName(ta, doc, "TUER_A", "").IsNull)
            Assert.True(TORTERIOAcTools.selectSingle_byBlockNames(ta, doc, "TUER_A", "").IsNull)
            Assert.True(TORTERIOAcTools.selectSingleCurve_asID(ta, doc, "Fläche", True).IsNull)
            ' A name without wildcards must match whole; "TUER" is not "TUER_A".
            Host.Input.Enqueue("30", "ESC")
            Assert.True(TORTERIOAcTools.selectSingle_byBlockName(ta, doc, "TUER", "").IsNull)
            ' The object name pattern of the string overload: ACDB*POLYLINE.
            Host.Input.Enqueue("20", "21")
            Assert.Equal(Id(db, "21"), TORTERIOAcTools.selectSingle_byGeomName_asID(ta, doc, "Polylinie", "ACDB*POLYLINE"))
            ' The forms that return the object: by name, by names (a wrong one ends it), with the picked point.
            Host.Input.Enqueue("20", "22", "30", "22", "22 3,0")
            Assert.Equal(Id(db, "22"), TORTERIOAcTools.selectSingle_byGeomName(ta, doc, "Polylinie", "Polyline", OpenMode.ForRead).ObjectId)
            Assert.Null(TORTERIOAcTools.selectSingle_byGeomName(ta, doc, "Polylinie", {"AcDbPolyline"}, OpenMode.ForRead))
            Assert.Equal(Id(db, "22"), TORTERIOAcTools.selectSingle_byGeomName(ta, doc, "Polylinie", {"AcDbPolyline"}, OpenMode.ForRead).ObjectId)
            Dim picked As Point3d
            ' The point in the answer "22 3,0" is written back to picked.
            Assert.Equal(Id(db, "22"), TORTERIOAcTools.selectSingle_byGeomName(ta, doc, "Polylinie", "Autodesk.AutoCAD.DatabaseServices.Polyline", OpenMode.ForRead, -1, picked).ObjectId)
            Assert.Equal(New Point3d(3, 0, 0), picked)
        End Using
        ' An empty queue shows each call read exactly the answers meant for it.
        Assert.Equal(0, Host.Input.Count)
    End Sub

    ' ---- selection sets ----

    Private Shared ReadOnly SelDrawing As String() = {
        "LayerTableRecord Name=A",
        "LayerTableRecord Name=B",
        "BlockTableRecord Handle=50 Name=TUER DynamicProperties=Breite=900",
        "BlockTableRecord Name=*U1 DynamicMaster=TUER XData=""1001=AcDbBlockRepBTag|1070=1|1005=50""",
        "BlockTableRecord Name=*Paper_Space",
        "Layout LayoutName=Blatt Block=*Paper_Space",
        "Line Handle=20 Layer=A StartPoint=0,0,0 EndPoint=10,0,0",
        "Circle Handle=21 Layer=A Center=20,0,0 Radius=2",
        "Polyline Handle=22 Layer=B Vertices=0,10;10,10;10,20",
        "Line Handle=23 Layer=B StartPoint=0,30,0 EndPoint=10,30,0 XData=""1001=TORTERIO|1000=x""",
        "BlockReference Handle=30 Layer=B Block=TUER Position=40,0,0",
        "BlockReference Handle=31 Layer=B Block=*U1 Position=50,0,0",
        "Line Handle=60 Owner=*Paper_Space Layer=A StartPoint=0,0,0 EndPoint=1,0,0"}

    <Fact>
    Public Sub FilteredSelectionSetsAndTheirConversions()
        Dim doc = TestDrawing.Open("selection.dwg", SelDrawing)
        Dim db = doc.Database
        Dim ed = doc.Editor
        Assert.Equal("20 21", Hs(TORTERIOAcTools.getSelectionSet(ed, "A", True, False, Nothing)))
        Assert.Equal("20 23 60", Hs(TORTERIOAcTools.getSelectionSet_ByObjectType(ed, "LINE", "", False, False, Nothing)))
        ' "tuer.dwg" still finds reference 30. Reference 31, to the anonymous *U1, is not included
        ' by block name.
        Assert.Equal("30", Hs(TORTERIOAcTools.getSelectionSet_ByBlockNames(ed, "tuer.dwg", "*", True, False, "")))
        ' Names are split at ";". *U1 counts as TUER through its dynamic master, so 31 joins 30.
        Assert.Equal("30 31", Hs(TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(ed, Nothing, "FENSTER;tu*", "", True, False, "")))
        Assert.Equal("23", Hs(TORTERIOAcTools.getSelectionSet_ByEEDAppName(ed, "TORTERIO", False, "")))
        Assert.Equal("23", Hs(TORTERIOAcTools.getSelectionObjIDs_ByEEDAppName(ed, "TORTERIO")))
        Assert.Equal("60", Hs(TORTERIOAcTools.getSelectionSet_ByObjectTypeLayout(ed, "LINE", "A", "Blatt", False, "")))
        Assert.Equal("20 22", Hs(TORTERIOAcTools.getSelectionSet_WindowCrossing(ed, "", True, New Point3d(5, -1, 0), New Point3d(6, 12, 0))))
        Assert.Equal("22", Hs(TORTERIOAcTools.getSelectionSet_Fence(ed, "B", True, New Point3dCollection({New Point3d(5, -5, 0), New Point3d(5, 15, 0)}))))
        ' (22,0,0) lies on circle 21: centre (20,0) plus radius 2.
        Assert.Equal("21", Hs(TORTERIOAcTools.getSelectionSet_atPoint(ed, New Point3d(22, 0, 0), 0.5)))
        Assert.Equal("20 21 22 23", Hs(TORTERIOAcTools.selectMultipleCurves(doc, "Kurven", "", True, False, False, False)))
        Using ta = db.TransactionManager.StartTransaction()
            ' The flags of this overload leave only circle 21, the one closed curve on A or B.
            Assert.Equal("21", Hs(TORTERIOAcTools.selectMultipleCurves(ta, doc, "Kurven", "A,B", True, OpenMode.ForRead, True, False, False)))
            Dim ss = TORTERIOAcTools.getSelectionSet(ed, "B", True, False, Nothing)
            ' Hs sorts here; the next check shows the set's own order.
            Assert.Equal("22 23 30 31", Hs(TORTERIOAcTools.SelectionSet_to_ObjectIDCollection(ss)))
            Dim objs = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ss, ta, OpenMode.ForRead)
            Assert.Equal({"Polyline", "Line", "BlockReference", "BlockReference"}, objs.Cast(Of DBObject)().Select(Function(o) o.GetType().Name))
            Dim ids As New ObjectIdCollection({Id(db, "20"), Id(db, "21")})
            ' The id collection's order is kept: 20 then 21.
            Assert.Equal({"Line", "Circle"}, TORTERIOAcTools.DBObjectIDCollection_to_DBObjectCollection(ids, ta, OpenMode.ForRead).Cast(Of DBObject)().Select(Function(o) o.GetType().Name))
        End Using
    End Sub

    <Fact>
    Public Sub SelectionsByTheUser()
        Dim doc = TestDrawing.Open("selection-u.dwg", SelDrawing)
        Dim ed = doc.Editor
        ' Five answers, one per call: a two-object pick, a single pick, a pick to be filtered to
        ' circles, ALL to be filtered to the TUER block, and a cancel.
        Host.Input.Enqueue("20 22", "22", "21 30", "ALL", "ESC")
        Assert.Equal("20 22", Hs(TORTERIOAcTools.getSelectionSet_byUser(ed, "Objekte")))
        ' By layer: the pick names the layer, all of model space on it is taken.
        Assert.Equal("22 23 30 31", Hs(TORTERIOAcTools.getSelectionSet_byUser_asIDs(ed, "Objekt", True)))
        ' Of 21 and 30, only the circle passes the CIRCLE filter.
        Assert.Equal("21", Hs(TORTERIOAcTools.selectMultipleObjectsByDXFName(doc, "Kreise", "CIRCLE", "", True)))
        ' ALL offers everything, and the TUER filter leaves only 30, not the anonymous reference
        ' 31.
        Assert.Equal("30", Hs(TORTERIOAcTools.getSelectionSet_ByBlockNames(ed, "TUER", "", False, True, "Türen")))
        ' ESC gives Nothing rather than an empty set.
        Assert.Null(TORTERIOAcTools.getSelectionSet_byUser(ed, "Objekte"))
        ' Nothing found gives Nothing.
        Assert.Null(TORTERIOAcTools.getSelectionSet_ByEEDAppName(ed, "ANDERE", False, ""))
        Assert.Null(TORTERIOAcTools.selectMultipleCurves(doc, "Kurven", "KEINER", True, True, False, False))
    End Sub

End Class
