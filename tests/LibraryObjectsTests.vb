Imports System.Reflection
Imports Autodesk.AutoCAD.DatabaseServices
Imports HostStandIn
Imports TORTERIO.SolnoRel
Imports TORTERIO.TORTERIOTools

''' <summary>Objects by handle, draw order and highlighting, XData, materials and transparency.</summary>
Public Class LibraryObjectsTests

    ''' <summary>
    ''' The same hexadecimal handle lookup as in the layer tests: "2A" is 42.
    ''' </summary>
    Private Shared Function Id(db As Database, hexHandle As String) As ObjectId
        Return db.GetObjectId(False, New Handle(Convert.ToInt64(hexHandle, 16)), 0)
    End Function

    ''' <summary>
    ''' Returns the texts of messages numbered after fromId.
    ''' </summary>
    Private Shared Function Messages(fromId As Long) As List(Of String)
        Return TORTERIOMessaging.getMessages(TORTERIOMessaging.MsgTypes.unknown, fromId).Select(Function(m) m.Message).ToList()
    End Function

    ''' <summary>
    ''' The mark taken before a step; Messages(mark) then returns only what that step raised.
    ''' </summary>
    Private Shared Function LastMessageId() As Long
        Return TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.unknown)
    End Function

    ''' <summary>What a host command prints on the command line.</summary>
    Private Shared Function Printed(command As String) As String
        ' Output is redirected only for this one command. Finally resets it, so a failing command
        ' leaves no writer behind for later tests.
        Dim out As New IO.StringWriter()
        Host.Output = out
        Try
            Host.Execute(command)
        Finally
            Host.Output = Nothing
        End Try
        Return out.ToString()
    End Function

    ' ---- objects by handle ----

    <Fact>
    Public Sub AnObjectIsFoundByItsHandle()
        Dim doc = TestDrawing.Open("handles.dwg",
            "LayerTableRecord Name=WALL",
            "Line Handle=2A Layer=WALL StartPoint=0,0,0 EndPoint=5,0,0")
        Dim db = doc.Database
        ' The string is read as hexadecimal, so "2A" gives the same handle as the Long &H2A.
        Dim lineId = TORTERIOAcTools.getObjectIDByHandle(db, "2A")
        Assert.Equal(&H2AL, lineId.Handle.Value)
        Assert.Equal(lineId, TORTERIOAcTools.getObjectIDByHandle(db, &H2AL))
        ' With Nothing as transaction the object is still readable: EndPoint.X is 5.
        Dim line = CType(TORTERIOAcTools.getObjectByHandle(Nothing, db, "2A", OpenMode.ForRead), Line)
        Assert.Equal(5.0, line.EndPoint.X)
        Using ta = db.TransactionManager.StartTransaction()
            Assert.IsType(Of Line)(TORTERIOAcTools.getObjectByHandle(ta, db, &H2AL, OpenMode.ForRead))
            Assert.Equal("WALL", TORTERIOAcTools.getEntityByObjectID(ta, lineId, OpenMode.ForRead).Layer)
        End Using
    End Sub

    <Fact>
    Public Sub UnknownBadOrErasedHandlesGiveNothingWhileTheIdStillOpensErasedObjects()
        Dim doc = TestDrawing.Open("erased.dwg",
            "LayerTableRecord Name=WALL",
            "Line Handle=2A StartPoint=0,0,0 EndPoint=5,0,0",
            "Line Handle=2B StartPoint=0,1,0 EndPoint=5,1,0")
        Dim db = doc.Database
        ' FFFF has no object in this drawing and XYZ is no hex number. Both give Null, not an
        ' exception.
        Assert.True(TORTERIOAcTools.getObjectIDByHandle(db, "FFFF").IsNull)
        Assert.True(TORTERIOAcTools.getObjectIDByHandle(db, "XYZ").IsNull)
        ' The Long overload needs the caller's transaction.
        Assert.Null(TORTERIOAcTools.getObjectByHandle(Nothing, db, &H2AL, OpenMode.ForRead))

        Using ta = db.TransactionManager.StartTransaction()
            ' The erasure of 2B is committed first, so the lookups below see it erased.
            ta.GetObject(Id(db, "2B"), OpenMode.ForWrite).Erase()
            ta.Commit()
        End Using
        ' By handle an erased object is not returned, yet by ObjectId it still opens.
        Assert.Null(TORTERIOAcTools.getObjectByHandle(Nothing, db, "2B", OpenMode.ForRead))
        Assert.True(TORTERIOAcTools.getObjectByObjectID(Nothing, Id(db, "2B"), OpenMode.ForRead).IsErased)

        Using ta = db.TransactionManager.StartTransaction()
            Dim layerId = CType(ta.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)("WALL")
            ' A layer record is no Entity: the Entity form gives Nothing while the DBObject form
            ' returns the record.
            Assert.Null(TORTERIOAcTools.getEntityByObjectID(ta, layerId, OpenMode.ForRead))
            Assert.IsType(Of LayerTableRecord)(TORTERIOAcTools.getObjectByObjectID(ta, layerId, OpenMode.ForRead))
            Assert.Null(TORTERIOAcTools.getObjectByObjectID(ta, ObjectId.Null, OpenMode.ForRead))

            Dim layouts = CType(ta.GetObject(db.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
            ' Layout1 is in this drawing's layout dictionary and Layout9 is not. A Nothing
            ' dictionary also gives Null.
            Assert.IsType(Of Layout)(ta.GetObject(TORTERIOAcTools.getDBDictSubelement(layouts, "Layout1"), OpenMode.ForRead))
            Assert.True(TORTERIOAcTools.getDBDictSubelement(layouts, "Layout9").IsNull)
            Assert.True(TORTERIOAcTools.getDBDictSubelement(Nothing, "Layout1").IsNull)
        End Using
    End Sub

    ' ---- draw order and highlighting ----

    <Fact>
    Public Sub DrawOrderQueuedUntilTheCommandEndsAsListShowsIt()
        Dim doc = TestDrawing.Open("order.dwg",
            "Line Handle=2A StartPoint=0,0,0 EndPoint=5,0,0",
            "Line Handle=2B StartPoint=0,1,0 EndPoint=5,1,0",
            "Line Handle=2C StartPoint=0,2,0 EndPoint=5,2,0")
        ' The default call moves 2C to the bottom, but only once the current command ends.
        Assert.True(TORTERIOAcTools.setObjectDrawOrder(doc, Id(doc.Database, "2C")))
        ' Order= lists the bottom first. This LIST is the first command to end after the request,
        ' so its own output still shows the old order.
        Assert.DoesNotContain("Order=2C,2A,2B", Printed("LIST"))
        ' The first command's end brought the editor to rest and moved 2C to the bottom.
        Assert.Contains("Order=2C,2A,2B", Printed("LIST"))

        ' At once: 2A to the top.
        Assert.True(TORTERIOAcTools.setObjectDrawOrder(doc, Id(doc.Database, "2A"), False, True))
        ' False picks the top and True applies the change at once, so 2A is listed last in the
        ' very next LIST.
        Assert.Contains("Order=2C,2B,2A", Printed("LIST"))
    End Sub

    <Fact>
    Public Sub DrawOrderOfAGivenSpaceAndHighlighting()
        Dim doc = TestDrawing.Open("space.dwg",
            "Line Handle=2A StartPoint=0,0,0 EndPoint=5,0,0",
            "Line Handle=3A Owner=*Paper_Space StartPoint=0,0,0 EndPoint=5,0,0",
            "Line Handle=3B Owner=*Paper_Space StartPoint=0,1,0 EndPoint=5,1,0")
        Dim db = doc.Database
        Dim paperId As ObjectId
        Using ta = db.TransactionManager.StartTransaction()
            ' Only the id is needed; the transaction is disposed without a commit since nothing
            ' changed.
            paperId = CType(ta.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)("*Paper_Space")
        End Using
        ' The space is given explicitly, and 3A goes on top of 3B at once.
        Assert.True(TORTERIOAcTools.setObjectDrawOrder(doc, paperId, New ObjectIdCollection({Id(db, "3A")}), False, True))
        Assert.Contains("Order=3B,3A", Printed("LIST"))
        ' An object of another space cannot be moved there: reported, the order stays.
        Dim fromId = LastMessageId()
        ' The call still returns True; the failure shows only as a message.
        Assert.True(TORTERIOAcTools.setObjectDrawOrder(doc, paperId, New ObjectIdCollection({Id(db, "2A")}), True, True))
        Assert.Contains("Error running DrawOrder", Messages(fromId))
        Assert.Contains("Order=3B,3A", Printed("LIST"))

        ' The highlight state is read from the non-public instance field Highlighted by
        ' reflection.
        Dim highlighted = Function(ent As Entity) CBool(GetType(Entity).GetField("Highlighted", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(ent))
        Using ta = db.TransactionManager.StartTransaction()
            Dim ids = {Id(db, "3A"), Id(db, "3B")}
            ' The array form highlights each id. The single-id form with False then clears only
            ' 3B.
            Assert.True(TORTERIOAcTools.setObjectHighlight(ta, ids, True))
            Assert.True(highlighted(CType(ta.GetObject(ids(0), OpenMode.ForRead), Entity)))
            Assert.True(highlighted(CType(ta.GetObject(ids(1), OpenMode.ForRead), Entity)))
            Assert.True(TORTERIOAcTools.setObjectHighlight(ta, ids(1), False))
            Assert.False(highlighted(CType(ta.GetObject(ids(1), OpenMode.ForRead), Entity)))
            ' A Nothing array gives False.
            Assert.False(TORTERIOAcTools.setObjectHighlight(ta, CType(Nothing, ObjectId()), True))
        End Using
    End Sub

    ' ---- XData ----

    <Fact>
    Public Sub XDataOfOneApplicationIsListedAndRemovedFromAnEntity()
        ' 2A carries XData of two applications, TORTERIO and OTHER.
        Dim doc = TestDrawing.Open("xdata.dwg",
            "Line Handle=2A StartPoint=0,0,0 EndPoint=5,0,0 XData=1001=TORTERIO|1000=Kabel|1070=3|1001=OTHER|1000=x")
        Dim db = doc.Database
        ' The listing asks for an entity to pick; 2A is the answer.
        Host.Input.Enqueue("2A")
        Dim out As New IO.StringWriter()
        Host.Output = out
        Try
            Assert.True(TORTERIOAcTools.TORTERIO_XDList(doc))
        Finally
            Host.Output = Nothing
        End Try
        Dim listed = out.ToString()
        ' Each group prints as (code . value), with an application's later groups indented by six
        ' spaces under its 1001 line.
        Assert.Contains("(1001 . TORTERIO)" & vbLf & "      (1000 . Kabel)" & vbLf & "      (1070 . 3)", listed)
        Assert.Contains("(1001 . OTHER)", listed)
        Assert.Equal(1, TORTERIOAcTools.getSelectionObjIDs_ByEEDAppName(doc.Editor, "TORTERIO").Count)

        Using ta = db.TransactionManager.StartTransaction()
            Dim line As DBObject = ta.GetObject(Id(db, "2A"), OpenMode.ForRead)
            ' Only the TORTERIO groups go; OTHER's XData stays, as the listing below shows.
            Assert.True(TORTERIOAcTools.removeEEDs(line, "TORTERIO"))
            ta.Commit()
        End Using
        Assert.Contains(Host.ListDrawing(db), Function(l) l.StartsWith("Line ") AndAlso l.Contains("XData=1001=OTHER|1000=x") AndAlso Not l.Contains("TORTERIO"))
        ' With no entity left carrying TORTERIO, the lookup gives Nothing rather than an empty
        ' collection.
        Assert.Null(TORTERIOAcTools.getSelectionObjIDs_ByEEDAppName(doc.Editor, "TORTERIO"))
    End Sub

    <Fact>
    Public Sub RemovingStopsAtTheFirstObjectThatIsNoEntityAndListingSkipsObjectsWithoutXData()
        Dim doc = TestDrawing.Open("xdata2.dwg",
            "LayerTableRecord Name=WALL XData=1001=TORTERIO|1000=a",
            "Line Handle=2A StartPoint=0,0,0 EndPoint=5,0,0 XData=1001=TORTERIO|1000=b",
            "Line Handle=2B StartPoint=0,1,0 EndPoint=5,1,0")
        Dim db = doc.Database
        Dim fromId = LastMessageId()
        Using ta = db.TransactionManager.StartTransaction()
            Dim layer = ta.GetObject(CType(ta.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)("WALL"), OpenMode.ForRead)
            ' The line comes first and the layer record second.
            Dim objs As New DBObjectCollection From {ta.GetObject(Id(db, "2A"), OpenMode.ForRead), layer}
            ' The line is handled first and loses its XData. The layer record is no entity, so the
            ' call stops there, keeps that record's XData and returns False.
            Assert.False(TORTERIOAcTools.removeEEDs(objs, "TORTERIO"))
            ' A Nothing object also gives False.
            Assert.False(TORTERIOAcTools.removeEEDs(CType(Nothing, DBObject), "TORTERIO"))
            ta.Commit()
        End Using
        Assert.Contains("Fehler beim Entfernen der Applikationsdaten von Element ('TORTERIO')", Messages(fromId))
        Dim lines = Host.ListDrawing(db)
        Assert.Contains(lines, Function(l) l.StartsWith("LayerTableRecord ") AndAlso l.Contains("Name=WALL") AndAlso l.Contains("XData=1001=TORTERIO|1000=a"))
        Assert.DoesNotContain(lines, Function(l) l.StartsWith("Line ") AndAlso l.Contains("XData"))

        ' 2B has no XData, so no 1001 group is printed.
        Host.Input.Enqueue("2B")
        Assert.DoesNotContain("(1001", ListXData(doc))
        ' A cancelled pick still returns True.
        Host.Input.Enqueue("ESC")
        Assert.True(TORTERIOAcTools.TORTERIO_XDList(doc))
    End Sub

    ''' <summary>
    ''' Works like Printed, but runs the XData listing, which takes its pick from Host.Input.
    ''' </summary>
    Private Shared Function ListXData(doc As Autodesk.AutoCAD.ApplicationServices.Document) As String
        Dim out As New IO.StringWriter()
        Host.Output = out
        Try
            Assert.True(TORTERIOAcTools.TORTERIO_XDList(doc))
        Finally
            Host.Output = Nothing
        End Try
        Return out.ToString()
    End Function

    ' ---- materials and transparency ----

    <Fact>
    Public Sub AMaterialIsCreatedAndSet()
        Dim doc = TestDrawing.Open("material.dwg",
            "Line Handle=2A StartPoint=0,0,0 EndPoint=5,0,0",
            "Line Handle=2B StartPoint=0,1,0 EndPoint=5,1,0")
        Dim db = doc.Database
        Dim wood, stone As ObjectId
        Using ta = db.TransactionManager.StartTransaction()
            ' Gloss 0.5. The listing shows the one colour as both the diffuse and the specular
            ' colour.
            wood = TORTERIOAcMaterial.createMaterial(ta, db, "Holz", System.Drawing.Color.FromArgb(200, 150, 100), 0.5)
            ' The file stein.jpg with True is used as both diffuse map and bump map.
            stone = TORTERIOAcMaterial.createMaterial(ta, db, "Stein", System.Drawing.Color.FromArgb(90, 90, 90), 0.2, "stein.jpg", True)
            Assert.True(TORTERIOAcMaterial.setMaterial(CType(ta.GetObject(Id(db, "2A"), OpenMode.ForWrite), Entity), wood))
            Assert.True(TORTERIOAcMaterial.setMaterial(CType(ta.GetObject(Id(db, "2B"), OpenMode.ForWrite), Entity), stone))
            ta.Commit()
        End Using
        Dim lines = Host.ListDrawing(db)
        Assert.Contains(lines, Function(l) l.StartsWith("Material ") AndAlso l.Contains("Name=Holz DiffuseColor=200,150,100") AndAlso l.Contains("SpecularColor=200,150,100") AndAlso l.Contains("Gloss=0.5"))
        Assert.Contains(lines, Function(l) l.StartsWith("Material ") AndAlso l.Contains("Name=Stein") AndAlso l.Contains("DiffuseMap=stein.jpg") AndAlso l.Contains("BumpMap=stein.jpg"))
        ' Checked after the commit through TestDrawing.Obj, outside the closed transaction.
        Assert.Equal(wood, TestDrawing.Obj(Of Entity)(db, "2A").MaterialId)
        Assert.Equal(stone, TestDrawing.Obj(Of Entity)(db, "2B").MaterialId)
    End Sub

    <Fact>
    Public Sub AKnownMaterialNameIsKeptAndTransparencyIsGivenInPercent()
        Dim doc = TestDrawing.Open("material2.dwg", "Line Handle=2A StartPoint=0,0,0 EndPoint=5,0,0")
        Dim db = doc.Database
        Dim fromId = LastMessageId()
        Using ta = db.TransactionManager.StartTransaction()
            ' Holz is made first through another creator. Asking again under that name with red
            ' and 0.9 returns the same id, and the listing at the end shows its colour unchanged.
            Dim wood = AcadVersionSpecific.createMaterial(ta, db, "Holz", System.Drawing.Color.FromArgb(200, 150, 100), 0.5)
            Assert.Equal(wood, TORTERIOAcMaterial.createMaterial(ta, db, "Holz", System.Drawing.Color.Red, 0.9))
            Dim line = CType(ta.GetObject(Id(db, "2A"), OpenMode.ForWrite), Entity)
            ' LayerTableId is no material: the call refuses it with a message and MaterialId stays
            ' Null.
            Assert.False(TORTERIOAcMaterial.setMaterial(line, db.LayerTableId))
            Assert.True(line.MaterialId.IsNull)

            ' Percent transparency: 60 leaves 40 % of 255 visible; 256 is ByLayer; other values are refused.
            Assert.True(TORTERIOAcTools.setEntTransparency(line, 60))
            ' Shown as the alpha value 102, that is 255 × 0.4.
            Assert.Equal("102", line.Transparency.ToString())
            Assert.True(TORTERIOAcTools.setEntTransparency(line, 95))
            ' 95 is refused with a message, yet the call returns True and 102 stays.
            Assert.Equal("102", line.Transparency.ToString())
            Assert.True(TORTERIOAcTools.setEntTransparency(line, 256))
            Assert.Equal("ByLayer", line.Transparency.ToString())
            ta.Commit()
        End Using
        Dim msgs = Messages(fromId)
        Assert.Contains("Assigning material to entity failed", msgs)
        Assert.Contains("Error during Transparency-Setting for Entity, invalid transparency-value '95", msgs)
        Assert.Contains(Host.ListDrawing(db), Function(l) l.StartsWith("Material ") AndAlso l.Contains("Name=Holz DiffuseColor=200,150,100"))
    End Sub

End Class
