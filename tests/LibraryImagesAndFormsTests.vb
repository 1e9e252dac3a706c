Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports HostStandIn
Imports TORTERIO.SolnoRel
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

''' <summary>The library: preview images, LISP, cycle quick-info, selection by area, raster images, the palette ComboBox.</summary>
Public Class LibraryImagesAndFormsTests

    ''' <summary>
    ''' A pixel counts as drawn when it is not transparent and all three channels are below 128.
    ''' Grey and anti-aliased line pixels pass this test, while white and empty pixels fail it.
    ''' </summary>
    Private Shared Function IsDark(c As Color) As Boolean
        Return c.A > 0 AndAlso c.R < 128 AndAlso c.G < 128 AndAlso c.B < 128
    End Function

    ''' <summary>
    ''' The tests write handles as hexadecimal text. Converting with base 16 gives the number
    ''' GetObjectId looks up; for example, "C2" becomes 194.
    ''' </summary>
    Private Shared Function IdOf(db As Database, hexHandle As String) As ObjectId
        Return db.GetObjectId(False, New Handle(Convert.ToInt64(hexHandle, 16)), 0)
    End Function

    ' ---- images ----

    <Fact>
    Public Sub GetImageOfABlockShowsItsLines()
        ' Block RAHMEN holds one closed square polyline, 10 by 10 drawing units.
        Dim doc = TestDrawing.Open("preview.dwg",
            "BlockTableRecord Name=RAHMEN",
            "Polyline Owner=RAHMEN Closed=True Vertices=0,0;10,0;10,10;0,10")
        ' The picture is 21 by 21 pixels and the square fills it: 10 units span pixels 0 to 20, so
        ' each edge lands on a border row or column.
        Dim bmp = TORTERIOAcBlockPreview.getImage(doc, "RAHMEN", New Size(21, 21), False)
        Assert.Equal(New Size(21, 21), bmp.Size)
        ' The square fills the picture: its edges on the border pixels, its inside white.
        Assert.True(IsDark(bmp.GetPixel(0, 10)) AndAlso IsDark(bmp.GetPixel(20, 10)) AndAlso IsDark(bmp.GetPixel(10, 0)) AndAlso IsDark(bmp.GetPixel(10, 20)))
        ' The centre pixel at 10,10 must be exactly white, not just light.
        Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(10, 10).ToArgb())
    End Sub

    <Fact>
    Public Sub GetImageOfARegionLeavesFrozenLayersOut()
        Dim doc = TestDrawing.Open("region.dwg",
            "LayerTableRecord Handle=C1 Name=UNTEN",
            "LayerTableRecord Handle=C2 Name=OBEN",
            "Line Layer=UNTEN StartPoint=0,0,0 EndPoint=10,0,0",
            "Line Layer=OBEN StartPoint=0,10,0 EndPoint=10,10,0",
            "Line Layer=UNTEN StartPoint=0,30,0 EndPoint=10,30,0")
        ' Handle C2 is layer OBEN, which holds the line at y=10. That layer is passed as frozen.
        Dim freeze As New ObjectIdCollection({IdOf(doc.Database, "C2")})
        ' The picture shows the given window (not the space's extents), without the frozen layer.
        Dim bmp = TORTERIOAcBlockPreview.getImage(doc, doc.Database.CurrentSpaceId, New Point3d(0, 0, 0), New Point3d(10, 10, 0), New Size(11, 11), True, freeze)
        ' Image rows grow downward. Row 10 is drawing y=0, where the UNTEN line is drawn. Row 0 is
        ' drawing y=10, where only the frozen OBEN line lies, so it stays blank. The UNTEN line at
        ' y=30 lies outside the window.
        Assert.True(IsDark(bmp.GetPixel(5, 10)))
        Assert.False(IsDark(bmp.GetPixel(5, 0)))
    End Sub

    <Fact>
    Public Sub GetImagesTakesOnePictureAnEntitySkippingEmptyAndRepeatedEntries()
        Dim doc = TestDrawing.Open("images.dwg",
            "Line Handle=D1 StartPoint=0,0,0 EndPoint=10,10,0",
            "Line Handle=D2 StartPoint=20,10,0 EndPoint=30,0,0")
        Dim l1 = TestDrawing.Obj(Of Entity)(doc.Database, "D1"), l2 = TestDrawing.Obj(Of Entity)(doc.Database, "D2")
        ' The list holds Nothing and holds l1 twice. The result keys are l1 and l2 in first-seen
        ' order, with one picture each.
        Dim imgs = TORTERIOAcBlockPreview.getImages(doc, doc.Database.CurrentSpaceId, New List(Of Entity) From {l1, Nothing, l2, l1}, New Size(11, 11), Color.White)
        Assert.Equal({l1, l2}, imgs.Keys.ToArray())
        ' Each picture is zoomed to its entity: the rising and the falling diagonal.
        Assert.True(IsDark(imgs(l1).GetPixel(0, 10)) AndAlso IsDark(imgs(l1).GetPixel(10, 0)) AndAlso Not IsDark(imgs(l1).GetPixel(0, 0)))
        ' D2 falls from 20,10 to 30,0, so in its own picture it runs from pixel 0,0 to pixel
        ' 10,10.
        Assert.True(IsDark(imgs(l2).GetPixel(0, 0)) AndAlso IsDark(imgs(l2).GetPixel(10, 10)) AndAlso Not IsDark(imgs(l2).GetPixel(0, 10)))
    End Sub

    <Fact>
    Public Sub GetImageGivesNothingForAnUnknownOrEmptyBlock()
        Dim doc = TestDrawing.Open("noimage.dwg", "BlockTableRecord Name=LEER")
        ' An unknown block name and a block with no entities both give Nothing rather than an
        ' empty picture.
        Assert.Null(TORTERIOAcBlockPreview.getImage(doc, "FEHLT", New Size(8, 8), False))
        Assert.Null(TORTERIOAcBlockPreview.getImage(doc, "LEER", New Size(8, 8), False))
    End Sub

    <Fact>
    Public Sub DwgToBmpWithoutAttributesAndByBlockBlackWritesTheFile()
        ' Block B1, named SYMBOL, holds a line with colour 0, which is ByBlock, and an attribute
        ' definition with empty text placed at y=20.
        Dim doc = TestDrawing.Open("tobmp.dwg",
            "BlockTableRecord Handle=B1 Name=SYMBOL",
            "Line Owner=SYMBOL Color=0 StartPoint=0,0,0 EndPoint=10,10,0",
            "AttributeDefinition Handle=B3 Owner=SYMBOL Tag=NR TextString="""" Position=0,20,0 Height=2")
        Dim file = IO.Path.Combine(TestDrawing.NewFolder(), "symbol.bmp")
        ' An Extents3d from origin to origin is passed. The picture is still fitted to the line,
        ' as the corner pixels checked below show.
        Dim ok = TORTERIOAcadTools_DwgToImage.DwgToBMP(IdOf(doc.Database, "B1"), file, False, New Size(11, 11), New Extents3d(Point3d.Origin, Point3d.Origin),
                                                       1, Vector3d.ZAxis, False, False, True, True, 0.25, 1, True)
        Assert.True(ok)
        ' Using disposes the Bitmap, which releases its hold on the file.
        Using bmp As New Bitmap(file)
            ' The ByBlock diagonal, now dark grey, runs corner to corner: the erased attribute is left out of the extents.
            Dim grey = Color.FromArgb(10, 10, 10).ToArgb()
            Assert.Equal({grey, grey, grey}, {bmp.GetPixel(0, 10).ToArgb(), bmp.GetPixel(5, 5).ToArgb(), bmp.GetPixel(10, 0).ToArgb()})
            ' Pixel 0,0 is off the diagonal, so it must differ from the line colour.
            Assert.NotEqual(grey, bmp.GetPixel(0, 0).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub DwgToBmpKeepsAnExistingFileUnlessAllowedAndShowsEmptyAttributesByTag()
        Dim doc = TestDrawing.Open("tobmp2.dwg",
            "BlockTableRecord Handle=B1 Name=SYMBOL",
            "Line Owner=SYMBOL StartPoint=0,0,0 EndPoint=10,10,0",
            "AttributeDefinition Handle=B3 Owner=SYMBOL Tag=NR TextString="""" Position=0,20,0 Height=2")
        Dim file = IO.Path.Combine(TestDrawing.NewFolder(), "symbol.bmp")
        ' Known content in an existing file shows whether a call overwrote it.
        IO.File.WriteAllText(file, "alt")
        ' Only the overwrite flag changes between the two calls; every other argument stays as
        ' written here.
        Dim toBmp = Function(overwrite As Boolean) TORTERIOAcadTools_DwgToImage.DwgToBMP(IdOf(doc.Database, "B1"), file, overwrite, New Size(11, 11),
                                                       New Extents3d(Point3d.Origin, Point3d.Origin), 1, Vector3d.ZAxis, False, False, True, False)
        Dim fromId = MessagesLastID()
        ' With overwrite False the call returns False, leaves "alt" in the file and logs exactly
        ' one LogOnly message.
        Assert.False(toBmp(False))
        Assert.Equal("alt", IO.File.ReadAllText(file))
        Assert.Equal("Error creating image, file exists already", Assert.Single(getMessages(MsgTypes.LogOnly, fromId)).Message)
        ' With overwrite True the file is replaced by an 11 by 11 bitmap.
        Assert.True(toBmp(True))
        Using bmp As New Bitmap(file)
            Assert.Equal(New Size(11, 11), bmp.Size)
        End Using
        ' The empty attribute definition is shown by its tag, and afterwards its TextString reads
        ' "NR" in the drawing.
        Assert.Equal("NR", TestDrawing.Obj(Of AttributeDefinition)(doc.Database, "B3").TextString)
    End Sub

    ' ---- LISP ----

    <Fact>
    Public Sub LispEvalTakesTheNativePathAndLogsThatItCannotRun()
        TestDrawing.Open("lisp.dwg")
        Dim fromId = MessagesLastID()
        ' A Nothing application is replaced by the shared connection, which reports release 24: the native path.
        Dim app As Autodesk.AutoCAD.Interop.IAcadApplication = Nothing
        ' When the evaluation fails, there is no result.
        Assert.Null(TORTERIOAcadLisp.LispEval(app, "(+ 1 2)"))
        Assert.Same(TORTERIOAcConn.AcadAppCOM, app)
        ' Exactly one ErrorLog message is logged. Its short text is fixed, and its long text names
        ' accore.
        Dim m = Assert.Single(getMessages(MsgTypes.ErrorLog, fromId))
        Assert.Equal("Lisp-Interface lieferte Fehler", m.Message)
        Assert.Contains("accore", m.MessageLong)
        TORTERIOAcadLisp.VLFinalize()
    End Sub

    ' ---- cycle quick-info ----

    Private Shared Function NewQuickInfo(doc As Document) As TORTERIOAcCycleQuickInfo
        ' The callback gets the id under the cursor and returns "Layer: " followed by the entity's
        ' layer. Its transaction only reads, so it is disposed without a commit.
        Return New TORTERIOAcCycleQuickInfo(doc, Function(ByRef id As ObjectId) As String
                                                     Using ta = id.Database.TransactionManager.StartTransaction()
                                                         Return "Layer: " & CType(ta.GetObject(id, OpenMode.ForRead), Entity).Layer
                                                     End Using
                                                 End Function)
    End Function

    Private Shared Function QuickInfoForm() As TORTERIO.F_CycleQuickInfo
        ' The quick-info window is looked up among the open forms. SingleOrDefault gives Nothing
        ' once the window is closed, and throws if two are open.
        Return System.Windows.Forms.Application.OpenForms.OfType(Of TORTERIO.F_CycleQuickInfo)().SingleOrDefault()
    End Function

    ''' <summary>
    ''' Feeds a key message straight into the library's hook. The key code goes in WParam, where
    ''' Windows key messages carry it; the window handle and LParam are zero.
    ''' </summary>
    Private Shared Sub Key(qi As TORTERIOAcCycleQuickInfo, msg As Integer, k As Keys)
        qi.WindowsHook(Message.Create(IntPtr.Zero, msg, New IntPtr(k), IntPtr.Zero))
    End Sub

    <Fact>
    Public Sub QuickInfoShowsTheLayerOfTheEntityUnderTheCursor()
        Dim doc = TestDrawing.Open("quickinfo.dwg",
            "LayerTableRecord Name=ROHR",
            "Line Layer=ROHR StartPoint=0,0,0 EndPoint=10,0,0")
        ' myFinalize in Finally ends the quick info even when an assertion fails, so it does not
        ' outlive the test.
        Dim qi = NewQuickInfo(doc)
        Try
            ' The window is shown with the entity's layer, then handing the focus back (user32 SetFocus) cannot run here.
            Assert.IsType(Of EntryPointNotFoundException)(Record.Exception(Sub() Host.HoverAt(New Point3d(5, 0, 0))))
            Dim frm = QuickInfoForm()
            Assert.True(frm.Visible)
            ' The label L_InfoText holds the callback's text for the single line under 5,0.
            Assert.Equal("Layer: ROHR", frm.Controls("L_InfoText").Text)
        Finally
            qi.myFinalize()
        End Try
    End Sub

    <Fact>
    Public Sub ShiftSpaceCyclesThroughTheEntitiesUnderTheCursor()
        ' Two lines cross at 5,0: a horizontal one on layer A and a vertical one on layer B.
        Dim doc = TestDrawing.Open("cycle.dwg",
            "LayerTableRecord Name=A", "LayerTableRecord Name=B",
            "Line Layer=A StartPoint=0,0,0 EndPoint=10,0,0",
            "Line Layer=B StartPoint=5,-5,0 EndPoint=5,5,0")
        Dim qi = NewQuickInfo(doc)
        Try
            ' The error from handing back the focus is recorded and ignored, because only the
            ' form's state afterwards matters.
            Record.Exception(Sub() Host.HoverAt(New Point3d(5, 0, 0)))
            Dim frm = QuickInfoForm()
            Dim label = frm.Controls("L_InfoText")
            ' Shift down followed by Space down steps to the next entity under the cursor, from A
            ' to B.
            Key(qi, WindowsCustomMessages.WM_KEYDOWN, Keys.ShiftKey)
            Key(qi, WindowsCustomMessages.WM_KEYDOWN, Keys.Space)
            Assert.Equal("Layer: B", label.Text)
            ' Space has to be released and pressed again to step once more. After the last of the
            ' two entities it wraps back to A.
            Key(qi, WindowsCustomMessages.WM_KEYUP, Keys.Space)
            Key(qi, WindowsCustomMessages.WM_KEYDOWN, Keys.Space)
            Assert.Equal("Layer: A", label.Text)
            Assert.True(frm.Visible)
            ' Releasing Shift ends the cycling and hides the window.
            Key(qi, WindowsCustomMessages.WM_KEYUP, Keys.ShiftKey)
            Assert.False(frm.Visible)
        Finally
            qi.myFinalize()
        End Try
    End Sub

    <Fact>
    Public Sub QuickInfoHidesOverNothingAndEndsWithACommandASelectionOrTheDocument()
        Dim doc = TestDrawing.Open("quickend.dwg", "Line StartPoint=0,0,0 EndPoint=10,0,0")
        Dim qi = NewQuickInfo(doc)
        ' Hovering over the line shows the window. Hovering at 5,50, where nothing lies, hides it
        ' without ending the quick info.
        Record.Exception(Sub() Host.HoverAt(New Point3d(5, 0, 0)))
        Host.HoverAt(New Point3d(5, 50, 0))
        Assert.False(QuickInfoForm().Visible)
        ' A command ends the quick info: isAlive turns False, and the form is closed, not just
        ' hidden.
        Host.Execute("LIST")
        Assert.False(qi.isAlive)
        Assert.Null(QuickInfoForm())
        ' myFinalize is also called on an instance that has already ended, and it must not throw.
        qi.myFinalize()

        qi = NewQuickInfo(doc)
        ' A selection ends a fresh instance as well.
        doc.Editor.SelectAll()
        Assert.False(qi.isAlive)

        qi = NewQuickInfo(doc)
        ' Closing the document ends a third instance.
        doc.CloseAndDiscard()
        Assert.False(qi.isAlive)
    End Sub

    <Fact>
    Public Sub QuickInfoFormShowsTheLayerOfAnIdAndKeepsItsTextOnError()
        Dim doc = TestDrawing.Open("quickform.dwg", "LayerTableRecord Name=KABEL", "Line Handle=F1 Layer=KABEL StartPoint=0,0,0 EndPoint=1,0,0")
        Using frm As New TORTERIO.F_CycleQuickInfo()
            frm.displayEntityInfos(IdOf(doc.Database, "F1"))
            Assert.Equal("Layer: KABEL", frm.Controls("L_InfoText").Text)
            ' ObjectId.Null cannot be opened. The call does not throw, and the label keeps the
            ' text from the previous call.
            frm.displayEntityInfos(ObjectId.Null)
            Assert.Equal("Layer: KABEL", frm.Controls("L_InfoText").Text)
        End Using
    End Sub

    ' ---- selection by area ----

    ' A square outline (A0), an open line (A9); PUMPE blocks inside (A1, A2, A5 on layer ALT, A6 without attributes) and outside (A3); a VENTIL inside (A4).
    Private Shared Function OpenArea() As Document
        ' Each AttributeReference record directly follows its block reference. A2's NR value is
        ' written in lower case for the case-insensitive filter tests.
        Return TestDrawing.Open("area.dwg",
            "LayerTableRecord Name=ALT",
            "BlockTableRecord Name=PUMPE", "Circle Owner=PUMPE Center=0,0,0 Radius=1",
            "BlockTableRecord Name=VENTIL", "Circle Owner=VENTIL Center=0,0,0 Radius=1",
            "Polyline Handle=A0 Closed=True Vertices=0,0;100,0;100,100;0,100",
            "Line Handle=A9 StartPoint=0,0,0 EndPoint=100,100,0",
            "BlockReference Handle=A1 Block=PUMPE Position=10,10,0",
            "AttributeReference Tag=NR TextString=P-01 Position=10,10,0 Height=1",
            "BlockReference Handle=A2 Block=PUMPE Position=50,50,0",
            "AttributeReference Tag=NR TextString=p-02 Position=50,50,0 Height=1",
            "AttributeReference Tag=TYP TextString=X Position=50,50,0 Height=1",
            "BlockReference Handle=A3 Block=PUMPE Position=150,50,0",
            "AttributeReference Tag=NR TextString=P-01 Position=150,50,0 Height=1",
            "BlockReference Handle=A4 Block=VENTIL Position=20,20,0",
            "AttributeReference Tag=NR TextString=P-01 Position=20,20,0 Height=1",
            "BlockReference Handle=A5 Block=PUMPE Layer=ALT Position=30,30,0",
            "AttributeReference Tag=NR TextString=P-03 Position=30,30,0 Height=1",
            "BlockReference Handle=A6 Block=PUMPE Position=40,40,0")
    End Function

    ' The handles selectBlockRefsByArea returns, in order (Nothing for Nothing).
    Private Shared Function ByArea(doc As Document, outline As String, names As String, layers As String, filters As String()) As String()
        ' The area search reads through the transaction passed to it. Nothing is changed, so the
        ' transaction is disposed without a commit.
        Using ta = doc.Database.TransactionManager.StartTransaction()
            ' Both outlines, the A0 polyline and the A9 line, open as Curve.
            Dim c = CType(ta.GetObject(IdOf(doc.Database, outline), OpenMode.ForRead), Curve)
            Dim ids = TORTERIOAcSelect.selectBlockRefsByArea(doc, ta, c, names, layers, filters)
            If ids Is Nothing Then Return Nothing
            ' Sorting the handle texts makes the comparison independent of the order
            ' selectBlockRefsByArea returns.
            Return ids.Cast(Of ObjectId)().Select(Function(id) id.Handle.ToString()).OrderBy(Function(h) h).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub SelectBlockRefsByAreaTakesTheBlocksInsideWithTheAttributeValue()
        Dim doc = OpenArea()
        ' Among the PUMPE blocks inside the square, only A1 has NR=P-01. A3 has the same value but
        ' lies outside, and A4 is a VENTIL.
        Assert.Equal({"A1"}, ByArea(doc, "A0", "PUMPE", "", {"NR;P-01"}))
    End Sub

    <Fact>
    Public Sub AttributeFiltersMatchWildcardsOnTagOrValueIgnoringCase()
        Dim doc = OpenArea()
        ' "nr" matches the tag NR regardless of case, and "?" matches a single character, so P-01,
        ' p-02 and P-03 match. A6 has no attributes and is left out.
        Assert.Equal({"A1", "A2", "A5"}, ByArea(doc, "A0", "PUMPE", "", {"nr;P-0?"}))
        ' "N*" matches the tag NR, and "*2" matches only p-02.
        Assert.Equal({"A2"}, ByArea(doc, "A0", "PUMPE", "", {"N*;*2"}))
        ' A filter whose tag a block lacks does not fail it; every tag that matches must match its value.
        Assert.Equal({"A1", "A5"}, ByArea(doc, "A0", "PUMPE", "", {"NR;*", "TYP;Y"}))
    End Sub

    <Fact>
    Public Sub BlocksAndFiltersMustBothHaveOrBothLackAttributes()
        Dim doc = OpenArea()
        ' With no filters, only PUMPE blocks without attributes qualify, which leaves A6.
        Assert.Equal({"A6"}, ByArea(doc, "A0", "PUMPE", "", Nothing))
        ' "*" accepts any block name. Layer "0" leaves out A5 on ALT, and "NR;P-01" keeps A1 and
        ' A4, since A3 lies outside.
        Assert.Equal({"A1", "A4"}, ByArea(doc, "A0", "*", "0", {"NR;P-01"}))
        ' Layer ALT leaves only A5, which has an NR attribute.
        Assert.Equal({"A5"}, ByArea(doc, "A0", "PUMPE", "ALT", {"NR;*"}))
    End Sub

    <Fact>
    Public Sub AnOpenOutlineOrNoMatchGivesNothingAndAFilterWithoutValueThrows()
        Dim doc = OpenArea()
        ' A9 is an open line and encloses no area, so the result is Nothing rather than an empty
        ' list.
        Assert.Null(ByArea(doc, "A9", "PUMPE", "", {"NR;*"}))
        ' A filter that no block matches also gives Nothing.
        Assert.Null(ByArea(doc, "A0", "PUMPE", "", {"NR;P-99"}))
        Assert.Null(ByArea(doc, "A0", "SCHIEBER", "", {"NR;*"}))
        ' A filter without ";" fails as soon as its tag matches.
        Assert.Throws(Of IndexOutOfRangeException)(Sub() ByArea(doc, "A0", "PUMPE", "", {"NR"}))
    End Sub

    <Fact>
    Public Sub GetEntLastGivesTheLastEntityDrawn()
        Dim doc = OpenArea()
        Assert.Equal(IdOf(doc.Database, "A9"), TORTERIOAcSelect.getEntLast())
        ' After Host.Reset, getEntLast gives ObjectId.Null instead of throwing.
        Host.Reset()
        Assert.Equal(ObjectId.Null, TORTERIOAcSelect.getEntLast())
    End Sub

    ' ---- raster images ----

    Private Shared Function ImageFile(folder As String) As String
        ' A blank 40 by 20 pixel PNG. The insertion tests depend only on its 2:1 proportions.
        Dim file = IO.Path.Combine(folder, "plan.png")
        Using b As New Bitmap(40, 20)
            b.Save(file, Imaging.ImageFormat.Png)
        End Using
        Return file
    End Function

    ''' <summary>
    ''' Inserts into the current space through insertRasterImageRef and commits. When layer is not
    ''' given, it is Nothing, which for an ObjectId is ObjectId.Null.
    ''' </summary>
    Private Shared Function InsertImage(doc As Document, file As String, at As Point3d, width As Double, rot As Double, Optional layer As ObjectId = Nothing) As RasterImage
        Using ta = doc.Database.TransactionManager.StartTransaction()
            Dim ms = CType(ta.GetObject(doc.Database.CurrentSpaceId, OpenMode.ForRead), BlockTableRecord)
            Dim img = TORTERIOAcImage.insertRasterImageRef(ta, ms, layer, file, at, width, rot)
            ta.Commit()
            Return img
        End Using
    End Function

    Private Shared Function ImageDict(ta As Transaction, db As Database) As DBDictionary
        ' The image definitions sit in the drawing's image dictionary, keyed by a name taken from
        ' the file name.
        Return CType(ta.GetObject(RasterImageDef.GetImageDictionary(db), OpenMode.ForRead), DBDictionary)
    End Function

    <Fact>
    Public Sub InsertRasterImageRefPlacesTheImageAtItsWidth()
        Dim doc = TestDrawing.Open("raster.dwg")
        Dim img = InsertImage(doc, ImageFile(TestDrawing.NewFolder()), New Point3d(10, 0, 0), 8, 0)
        ' 40 x 20 pixels at a width of 8: 8 x 4, the insertion point in the middle of the lower edge.
        Assert.Equal(8, img.Width, 9)
        Assert.Equal(4, img.Height, 9)
        ' The origin is the lower-left corner: 10 minus half of the width 8 gives 6, at y 0.
        Assert.Equal(New Point3d(6, 0, 0), img.Orientation.Origin)
        Using ta = doc.Database.TransactionManager.StartTransaction()
            ' The definition is keyed "plan", the file name without its extension, and exactly one
            ' image uses it.
            Assert.Equal(img.ImageDefId, ImageDict(ta, doc.Database).GetAt("plan"))
            Assert.Equal(1, CType(ta.GetObject(img.ImageDefId, OpenMode.ForRead), RasterImageDef).NumberOfImages)
        End Using
    End Sub

    <Fact>
    Public Sub AnImageFileIsDefinedOnceAndAnotherOfTheSameNameGetsANumber()
        Dim doc = TestDrawing.Open("raster2.dwg", "LayerTableRecord Handle=E1 Name=BILD")
        Dim file = ImageFile(TestDrawing.NewFolder())
        Dim first = InsertImage(doc, file, Point3d.Origin, 4, 0)
        ' Turned by 90° about the insertion point, on the given layer.
        Dim second = InsertImage(doc, file, New Point3d(10, 0, 0), 4, Math.PI / 2, IdOf(doc.Database, "E1"))
        ' Another file, also named plan.png, but in a new folder.
        Dim other = InsertImage(doc, ImageFile(TestDrawing.NewFolder()), Point3d.Origin, 4, 0)
        ' The same path gives the same definition: the second insert reuses it.
        Assert.Equal(first.ImageDefId, second.ImageDefId)
        ' After a 90° turn, the middle of the lower edge stays at 10,0. The origin lies half the
        ' width of 4 back along the new x axis, so it lands at 10,-2.
        Assert.True(second.Orientation.Origin.IsEqualTo(New Point3d(10, -2, 0)), second.Orientation.Origin.ToString())
        ' The x axis carries the image width 4 and points along +y after the turn.
        Assert.True(second.Orientation.Xaxis.IsEqualTo(New Vector3d(0, 4, 0)), second.Orientation.Xaxis.ToString())
        Assert.Equal("BILD", second.Layer)
        Using ta = doc.Database.TransactionManager.StartTransaction()
            ' "plan" is already taken, so the other file's definition is named "plan0001". That
            ' makes two definitions in all.
            Assert.Equal(other.ImageDefId, ImageDict(ta, doc.Database).GetAt("plan0001"))
            Assert.Equal(2, ImageDict(ta, doc.Database).Count)
        End Using
    End Sub

    <Fact>
    Public Sub AMissingImageFileThrowsAndNoNameInsertsNothing()
        Dim doc = TestDrawing.Open("raster3.dwg")
        Dim missing = IO.Path.Combine(TestDrawing.NewFolder(), "fehlt.png")
        ' A missing file throws a plain Exception whose message starts with "File does not exist".
        Assert.StartsWith("File does not exist", Assert.Throws(Of Exception)(Sub() InsertImage(doc, missing, Point3d.Origin, 4, 0)).Message)
        ' A name made only of a space inserts nothing and gives Nothing, without throwing.
        Assert.Null(InsertImage(doc, " ", Point3d.Origin, 4, 0))
    End Sub

    ' ---- the palette ComboBox ----

    <Fact>
    Public Sub ComboBoxOnAFormTakesAChoice()
        ' The combo box gets a form to hold it and a PaletteSet through PalSet.
        Using frm As New Form(), pal As New Autodesk.AutoCAD.Windows.PaletteSet("Palette")
            Dim cb As New TORTERIOAcComboBox With {.PalSet = pal}
            cb.Items.AddRange({"eins", "zwei", "drei"})
            frm.Controls.Add(cb)
            frm.Show()
            cb.Focus()
            cb.SelectedIndex = 1
            ' DoEvents processes the window messages queued by the selection before the checks
            ' run.
            System.Windows.Forms.Application.DoEvents()
            Assert.Equal("zwei", cb.Text)
            ' After the choice, the palette does not keep the focus.
            Assert.False(pal.KeepFocus)
        End Using
    End Sub

End Class
