Imports System.Configuration
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports HostStandIn
Imports TORTERIO.CalreNo

''' <summary>The buttons of CalreNo's window BlockPrototyping (Create Definition, Export, Insert, Export block definitions).</summary>
Public Class BlockPrototypingTests

    ''' <summary>Answers the message boxes (MsgBox) shown while it lives with OK and keeps their texts.</summary>
    Private NotInheritable Class MessageBoxes
        Implements IDisposable
        ''' <summary>
        ''' The timer raises Tick, so it is a Windows Forms timer. Tick runs on the UI thread
        ''' whenever a message loop pumps, and a modal MsgBox runs its own loop. A box opened during
        ''' PerformClick is therefore answered while the click is still waiting for it. The 50 ms
        ''' interval is only how often open forms are polled.
        ''' </summary>
        Private ReadOnly _timer As New Timer() With {.Interval = 50}
        ''' <summary>
        ''' Texts are kept in the order the boxes were found. Callers compare whole lists, so a box
        ''' shown twice appears twice, and a box that appears out of order fails the test.
        ''' </summary>
        Public ReadOnly Texts As New List(Of String)
        Public Sub New()
            AddHandler _timer.Tick,
                Sub()
                    ' Boxes are recognised only by the runtime type name MessageBoxForm. ToList
                    ' takes a snapshot first, because closing a form removes it from OpenForms
                    ' while the loop is still walking it.
                    For Each f In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().Where(Function(x) x.GetType().Name = "MessageBoxForm").ToList()
                        ' The text is read by reflection from that form's non-public instance
                        ' field msgbox_text. It is stored before Close, so it outlives the form.
                        Texts.Add(CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
                        ' Closing the box ends its modal loop and returns control to the code that
                        ' called MsgBox, the way pressing OK would.
                        f.Close()
                    Next
                End Sub
            ' Polling starts in the constructor, so a Using block around the code under test is
            ' all a caller needs.
            _timer.Start()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Disposing the timer only stops the polling. Texts stays readable, and WithWindow
            ' returns it from inside the Using block.
            _timer.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Opens the window with TORTERIO_BPSTART and runs the test on it; returns the texts of the message boxes it
    ''' showed (answered with OK). The user's settings are put back after.
    ''' </summary>
    Private Shared Function WithWindow(test As Action(Of F_Main)) As List(Of String)
        ' Loading the plugin assembly is what makes TORTERIO_BPSTART available to Host.Execute
        ' below.
        Host.LoadPlugin(GetType(ABPLoad).Assembly)
        Dim settings = Global.TORTERIO.CalreNo.My.MySettings.Default
        ' Takes a snapshot of every user setting by name before the window can change any of them.
        ' The Finally block writes each value back.
        Dim before = settings.Properties.Cast(Of SettingsProperty)().ToDictionary(Function(p) p.Name, Function(p) settings(p.Name))
        ' Boxes are collected from before the window opens until after it is closed, so messages
        ' shown while opening or closing are captured too.
        Using boxes As New MessageBoxes()
            Try
                ' Opens the window. Single on the next line then requires exactly one F_Main to be
                ' open, and fails if the command opened none or more than one.
                Host.Execute("TORTERIO_BPSTART")
                test(System.Windows.Forms.Application.OpenForms.OfType(Of F_Main)().Single())
            Finally
                ' The windows are closed before the settings are restored. Whatever the window
                ' writes on closing is therefore overwritten by the snapshot values.
                Host.CloseWindows()
                For Each kv In before
                    settings(kv.Key) = kv.Value
                Next
                ' Save writes the restored values to the user's settings file, replacing whatever
                ' closing the window saved.
                settings.Save()
            End Try
            ' Holds every box of the whole run, in the order shown, including any shown while the
            ' window closed.
            Return boxes.Texts
        End Using
    End Function

    ''' <summary>
    ''' Opens model space read-only and returns each of its entities. Callers pick out the kinds
    ''' they check with OfType.
    ''' </summary>
    Private Shared Function ModelEntities(db As Database) As List(Of Entity)
        Using ta = db.TransactionManager.StartTransaction()
            Dim bt = CType(ta.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            Dim ms = CType(ta.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
            Return ms.Cast(Of ObjectId)().Select(Function(id) CType(ta.GetObject(id, OpenMode.ForRead), Entity)).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Reads a file written by the code under test into a new database without a document, so it
    ''' can be inspected without becoming the active drawing.
    ''' </summary>
    Private Shared Function ReadDrawing(file As String) As Database
        Dim db As New Database(False, True)
        db.ReadDwgFile(file, IO.FileShare.Read, True, "")
        Return db
    End Function

    ' The frame block TORTERIO_BLDEFRahmen: a 20×20 square with the definition attributes.
    Private Shared ReadOnly FrameBlock As String() = {
        "LayerTableRecord Name=TORTERIO_BLDEF_Rahmen",
        "LayerTableRecord Name=TORTERIO_BLDEF_InsPoint",
        "BlockTableRecord Name=TORTERIO_BLDEFRahmen",
        "Polyline Owner=TORTERIO_BLDEFRahmen Closed=True Vertices=0,0;20,0;20,20;0,20"}
    ''' <summary>
    ''' There are eleven tags, in this order. WithFrameBlock uses each tag's index to place its
    ''' definition at Y 1 to 11.
    ''' </summary>
    Private Shared ReadOnly FrameTags As String() = {"BLNAME", "BLGROUP", "BLWIPEOUT", "BLROTATE", "BLSCALE", "BLATTSORT",
        "BLSCALETOPLANSCALE", "BLOUTPUTASCII", "BLAUTOROTATE", "BLISLABEL", "ATTPOSHOLD"}

    ''' <summary>
    ''' Builds the frame block followed by one invisible, empty attribute definition per tag, at X 1
    ''' and Y 1 + index. BLNAME lands at 1,1 and ATTPOSHOLD at 1,11. The caller's own lines follow.
    ''' </summary>
    Private Shared Function WithFrameBlock(ParamArray lines As String()) As String()
        Return FrameBlock.Concat(FrameTags.Select(Function(t, i) "AttributeDefinition Owner=TORTERIO_BLDEFRahmen Invisible=True Tag=" & t &
                                                                 " TextString="""" Height=0.5 Position=1," & (1 + i).ToString() & ",0")).Concat(lines).ToArray()
    End Function

    ''' <summary>
    ''' Builds a frame reference with the given handle at X,0 plus one invisible attribute reference
    ''' per "TAG=value" pair, each at X+1,1. For example, Frame("200", 40,
    ''' "BLNAME=M1|BLGROUP=MAST|BLSCALE=1") gives the reference and three attributes at 41,1,0. Tags
    ''' left out get no attribute reference at all.
    ''' </summary>
    Private Shared Function Frame(handle As String, x As Integer, values As String) As String()
        Dim res As New List(Of String) From {"BlockReference Handle=" & handle & " Layer=TORTERIO_BLDEF_Rahmen Block=TORTERIO_BLDEFRahmen Position=" & x & ",0,0"}
        For Each kv In values.Split("|"c)
            ' Splitting with a limit of 2 keeps any further "=" inside the value. A pair without
            ' "=" has no p(1), and indexing it throws.
            Dim p = kv.Split({"="c}, 2)
            res.Add("AttributeReference Owner=" & handle & " Invisible=True Height=0.5 Position=" & (x + 1) & ",1,0 Tag=" & p(0) & " TextString=""" & p(1) & """")
        Next
        Return res.ToArray()
    End Function

    ''' <summary>
    ''' Picks block A1 and frames it. The frame's attributes take the window's settings, and the
    ''' block's own geometry is drawn around the frame's centre together with a base point.
    ''' </summary>
    <Fact>
    Public Sub CreateDefinitionFramesThePickedBlockScaledIntoTheFrame()
        ' VZ123 holds a circle of radius 30 and two attribute definitions, the invisible TYP at Y
        ' 2 and NR at Y 5. Reference A1 places it at 200,100 at double scale.
        Dim doc = TestDrawing.Open("proto.dwg", WithFrameBlock(
            "BlockTableRecord Name=VZ123",
            "Circle Owner=VZ123 Center=0,0,0 Radius=30",
            "AttributeDefinition Owner=VZ123 Tag=TYP Invisible=True TextString=x Height=1 Position=0,2,0",
            "AttributeDefinition Owner=VZ123 Tag=NR TextString=1 Height=1 Position=0,5,0",
            "BlockReference Handle=A1 Block=VZ123 Position=200,100,0 ScaleFactors=2,2,1"))
        ' The run must show no message box at all.
        Assert.Empty(WithWindow(
            Sub(f)
                f.TXT_CreateDef_BlGroup.Text = "SCHILD"
                f.CHK_CreateDef_ScaleToPlanScale.Checked = True
                f.CHK_CreateDef_AsciiOut.Checked = False
                ' These are queued prompt answers for the click: the handle of the block to pick,
                ' A1, then the frame's insertion point 50,50, then an empty answer. The assertions
                ' below find the frame at that point.
                Host.Input.Enqueue("A1", "50,50", "")
                f.CMD_CreateDefFromBlock.PerformClick()
                ' The window is still shown after the command has run.
                Assert.True(f.Visible)
            End Sub))

        Dim ents = ModelEntities(doc.Database)
        ' Only the frame remains as a reference in model space. The picked reference A1 is no
        ' longer there.
        Dim frame = ents.OfType(Of BlockReference)().Single()
        Assert.Equal("TORTERIO_BLDEFRahmen", frame.Name)
        Assert.Equal("TORTERIO_BLDEF_Rahmen", frame.Layer)
        Assert.Equal(New Point3d(50, 50, 0), frame.Position)
        Dim atts = TestDrawing.Atts(doc.Database, frame.Handle.ToString())
        Assert.Equal("VZ123", atts("BLNAME"))
        Assert.Equal("SCHILD", atts("BLGROUP"))
        ' A checked box is written as "1"; the unchecked AsciiOut box becomes "0" on the next
        ' line.
        Assert.Equal("1", atts("BLSCALETOPLANSCALE"))
        Assert.Equal("0", atts("BLOUTPUTASCII"))
        ' Each tag is written as TAG{}{}, the entries separated by ";", with NR before TYP.
        Assert.Equal("NR{}{};TYP{}{}", atts("BLATTSORT"))
        ' Radius 30 is halved twice to fit within 9,9 of the frame centre: BLSCALE 4.
        Assert.Equal("4", atts("BLSCALE"))
        ' The base point is the frame's centre: the insertion point 50,50 plus half of the 20×20
        ' square gives 60,60.
        Dim basePoint = ents.OfType(Of DBPoint)().Single()
        Assert.Equal("TORTERIO_BLDEF_InsPoint", basePoint.Layer)
        Assert.Equal(New Point3d(60, 60, 0), basePoint.Position)
        Dim circle = ents.OfType(Of Circle)().Single()
        Assert.Equal(New Point3d(60, 60, 0), circle.Center)
        ' 7.5 is the block's own radius 30 divided by BLSCALE 4. The reference's scale factor 2
        ' plays no part in it.
        Assert.Equal(7.5, circle.Radius, 9)
    End Sub

    ' Two frames: SCHILD with its base point at the centre, MAST without a base point.
    Private Shared Function ExportDrawing() As String()
        ' Frame "100" at 0,0 carries every attribute; frame "200" at 40,0 sets only BLNAME,
        ' BLGROUP and BLSCALE. The loose entities lie inside frame 100's square from 0 to 20, with
        ' the base point 10,10 at its centre. The one exception is the line from 45 to 55, which
        ' lies in frame 200.
        Return WithFrameBlock(
            Frame("100", 0, "BLNAME=VZ 100|BLGROUP=SCHILD|BLWIPEOUT=2|BLSCALE=2|BLATTSORT=NR{}{};TYP{}{}|BLSCALETOPLANSCALE=1|BLOUTPUTASCII=0|BLAUTOROTATE=1;90|BLISLABEL=0|ATTPOSHOLD=1").
            Concat(Frame("200", 40, "BLNAME=M1|BLGROUP=MAST|BLSCALE=1")).
            Concat({"DBPoint Layer=TORTERIO_BLDEF_InsPoint Position=10,10,0",
                    "Polyline Closed=True Vertices=6,6;14,6;14,14;6,14",
                    "Circle Center=10,10,0 Radius=2",
                    "AttributeDefinition Tag=NR TextString=1 Height=1 Position=8,3,0",
                    "AttributeDefinition Tag=TYP Invisible=True TextString=x Height=1 Position=8,2,0",
                    "Line StartPoint=45,5,0 EndPoint=55,15,0"}).ToArray())
    End Function

    <Fact>
    Public Sub ExportWritesCfgDrawingAndFbxOfEachFrameWithABasePoint()
        Dim doc = TestDrawing.Open("proto.dwg", ExportDrawing())
        ' A path under a new folder, with a space in its name. The assertions below find it
        ' created, with the group subfolder inside.
        Dim dir = IO.Path.Combine(TestDrawing.NewFolder(), "export dir")
        Dim messages = WithWindow(
            Sub(f)
                f.TXT_ExportSymbolDirName.Text = dir
                f.CHK_Export_BlGroupToSubdir.Checked = True
                f.TXT_ExportBlockGroupFilter.Text = "*"
                ' Wipe-out option 1 with layer WIPEOUT is what puts a hatch on that layer into the
                ' exported drawing.
                f.OPT_ExportWipeOut_1.Checked = True
                f.TXT_ExportWipeoutLayerName.Text = "WIPEOUT"
                f.CHK_BlScaleMode.Checked = False
                f.CHK_FbxExport.Checked = True
                f.CHK_ELVONIAProperties.Checked = True
                f.CHK_ExportMarkedBlocksOnly.Checked = False
                ' With entry 2 of the unit list chosen, the exported drawing's INSUNITS comes out
                ' as millimetres.
                f.COMB_FileUnits.SelectedIndex = 2
                f.CMD_Export.PerformClick()
            End Sub)
        ' The frame without a base point is not exported and not counted.
        Assert.Equal({"1 Bloecke erzeugt"}, messages)
        ' Only the SCHILD group gets a subfolder, because the MAST frame is skipped.
        Assert.Equal({"SCHILD"}, IO.Directory.GetDirectories(dir).Select(Function(d) IO.Path.GetFileName(d)))
        Dim sub1 = IO.Path.Combine(dir, "SCHILD")
        Assert.Equal({"GROUP:SCHILD", "SCALETOPLANSCALE:1", "OUTPUTTOASCII:0", "AUTOROTATE:1", "AUTOROTATEANGLE:90", "ISLABEL:0",
                      "WIPEOUT:2", "ATTPOSHOLD:1", "ATT:NR{V}{}{}", "ATT:TYP{I}{}{}"}, IO.File.ReadAllLines(IO.Path.Combine(sub1, "VZ 100.cfg")))

        ' The drawing: the frame's geometry scaled by 1/BLSCALE about the base point, with the wipe-out hatch.
        Using db = ReadDrawing(IO.Path.Combine(sub1, "VZ 100.dwg"))
            ' INSBASE is the base point 10,10.
            Assert.Equal(New Point3d(10, 10, 0), db.Insbase)
            Assert.Equal(UnitsValue.Millimeters, db.Insunits)
            Dim ents = ModelEntities(db)
            ' The base point itself is not copied into the block drawing.
            Assert.Empty(ents.OfType(Of DBPoint)())
            ' The radius 2 divided by BLSCALE 2.
            Assert.Equal(1.0, ents.OfType(Of Circle)().Single().Radius, 9)
            Dim pl = ents.OfType(Of Polyline)().Single()
            ' The corner 6,6 scaled by 1/2 about 10,10 gives 10 + (6 - 10) / 2 = 8; the corner
            ' 14,14 gives 12.
            Assert.Equal(New Point2d(8, 8), pl.GetPoint2dAt(0))
            Assert.Equal(New Point2d(12, 12), pl.GetPoint2dAt(2))
            Dim hatch = ents.OfType(Of Hatch)().Single()
            Assert.Equal("WIPEOUT", hatch.Layer)
            Assert.Equal({"NR", "TYP"}, ents.OfType(Of AttributeDefinition)().Select(Function(a) a.Tag).OrderBy(Function(t) t))
        End Using
        ' Properties: title and comments (the group) in the drawing's summary information.
        Assert.Contains(IO.File.ReadAllLines(IO.Path.Combine(sub1, "VZ 100.dwg")),
                        Function(l) l.StartsWith("DrawingProperties") AndAlso l.Contains("Title=""VZ 100.dwg""") AndAlso l.Contains("Comments=SCHILD"))
        ' The temporary block is gone; the hatch stays in the prototype drawing.
        Assert.Empty(ModelEntities(doc.Database).OfType(Of BlockReference)().Where(Function(r) r.Name <> "TORTERIO_BLDEFRahmen"))

        ' FBX: the hatch as a thin solid, the slab and the pole, listed by the host's writer; the drawing with them.
        Dim fbx = IO.File.ReadAllLines(IO.Path.Combine(sub1, "VZ 100.fbx"))
        ' One line per solid, matching the three solids found in the companion drawing below.
        Assert.Equal(3, fbx.Length)
        ' Exactly one of the three is on WIPEOUT: the hatch.
        Assert.Equal(1, fbx.Count(Function(l) l.Contains("Layer=WIPEOUT")))
        Assert.Contains(fbx, Function(l) l.EndsWith("MinPoint=-0.04,-0.04,0 MaxPoint=0.04,0.04,2.5"))
        ' The companion drawing's name is the full drawing name with "A.dwg" appended.
        Using db = ReadDrawing(IO.Path.Combine(sub1, "VZ 100.dwgA.dwg"))
            Assert.Equal(3, ModelEntities(db).OfType(Of Solid3d)().Count())
        End Using
        ' After exporting, the prototype drawing is the active document again.
        Assert.Same(doc, Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument)
    End Sub

    <Fact>
    Public Sub InsertStacksTheDrawingsOfAFolderWithTheirPathsAsLabels()
        Dim doc = TestDrawing.Open("plan.dwg")
        Dim dir = TestDrawing.NewFolder()
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "sub"))
        ' Each .dwg here is a one-entity text drawing. A spans Y 0 to 2, B spans Y 0 to 3, and C's
        ' circle also spans Y 0 to 2.
        IO.File.WriteAllLines(IO.Path.Combine(dir, "A.dwg"), {"Line StartPoint=0,0,0 EndPoint=5,2,0"})
        IO.File.WriteAllLines(IO.Path.Combine(dir, "B.dwg"), {"Line StartPoint=0,0,0 EndPoint=5,3,0"})
        IO.File.WriteAllLines(IO.Path.Combine(dir, "sub", "C.dwg"), {"Circle Center=0,1,0 Radius=1"})
        Assert.Empty(WithWindow(
            Sub(f)
                f.TXT_Insert_ImportDir.Text = dir
                ' With subfolders included, sub/C.dwg is inserted as well.
                f.CHK_Insert_IncludeSubDirs.Checked = True
                f.CHK_Insert_InsertInModelspace.Checked = True
                f.CMD_Insert_Start.PerformClick()
            End Sub))

        Dim ents = ModelEntities(doc.Database)
        Dim refs = ents.OfType(Of BlockReference)().ToList()
        Dim labels = ents.OfType(Of DBText)().ToList()
        Assert.Equal({"A", "B", "C"}, refs.Select(Function(r) r.Name).OrderBy(Function(n) n))
        ' Labels are paths relative to the chosen folder, so C's label carries "sub" and the
        ' platform's separator.
        Assert.Equal({"A.dwg", "B.dwg", "sub" & IO.Path.DirectorySeparatorChar & "C.dwg"}, labels.Select(Function(t) t.TextString).OrderBy(Function(n) n))
        ' Each label sits left of its block, at its insertion point's height; the blocks are stacked 10 apart.
        Dim top = -10.0
        ' References come in model-space order, and top holds where the next block's extents must
        ' end. For example, if A comes first, its top is at -10 and, being 2 high, its bottom at
        ' -12, so the next block must top out at -22.
        For Each r In refs
            Dim ext = r.GeometricExtents
            Assert.Equal(top, ext.MaxPoint.Y, 9)
            top = ext.MinPoint.Y - 10
            ' EndsWith matches the plain file names as well as "sub" plus separator plus "C.dwg".
            Dim label = labels.Single(Function(t) t.TextString.EndsWith(r.Name & ".dwg"))
            ' Every label is anchored at X -10, at the Y of its block's insertion point.
            Assert.Equal(New Point3d(-10, r.Position.Y, 0), label.AlignmentPoint)
            Assert.Equal(5.0, label.Height)
        Next
    End Sub

    <Fact>
    Public Sub ExportBlockDefinitionsWritesEachOrdinaryBlockWithItsUnits()
        ' SCHILD and TUER carry units, and SCHILD also an origin of 1,1. LEER is empty and *U1 is
        ' anonymous; neither is written, and neither is the model-space line.
        Dim doc = TestDrawing.Open("defs.dwg",
            "BlockTableRecord Name=SCHILD Units=Millimeters Origin=1,1,0",
            "Line Owner=SCHILD StartPoint=0,0,0 EndPoint=2,0,0",
            "BlockTableRecord Name=TUER Units=Meters",
            "Circle Owner=TUER Center=0,0,0 Radius=1",
            "BlockTableRecord Name=LEER",
            "BlockTableRecord Name=*U1",
            "Line Owner=*U1 StartPoint=0,0,0 EndPoint=1,0,0",
            "Line StartPoint=0,0,0 EndPoint=9,0,0")
        Dim dir = TestDrawing.NewFolder()
        Assert.Empty(WithWindow(
            Sub(f)
                ' This button takes its target folder from the insert-folder box, not from the
                ' symbol export folder.
                f.TXT_Insert_ImportDir.Text = dir
                f.CMD_Export_Start.PerformClick()
            End Sub))

        ' Each file is named after its block.
        Assert.Equal({"SCHILD.dwg", "TUER.dwg"}, IO.Directory.GetFiles(dir).Select(Function(p) IO.Path.GetFileName(p)).OrderBy(Function(n) n))
        Using db = ReadDrawing(IO.Path.Combine(dir, "SCHILD.dwg"))
            Assert.Equal(UnitsValue.Millimeters, db.Insunits)
            ' The block origin 1,1 becomes the file's INSBASE, while the line keeps its own
            ' coordinates and still ends at 2,0.
            Assert.Equal(New Point3d(1, 1, 0), db.Insbase)
            Assert.Equal(New Point3d(2, 0, 0), ModelEntities(db).OfType(Of Line)().Single().EndPoint)
        End Using
        Using db = ReadDrawing(IO.Path.Combine(dir, "TUER.dwg"))
            ' TUER's Meters unit is carried into INSUNITS.
            Assert.Equal(UnitsValue.Meters, db.Insunits)
        End Using
    End Sub

    <Fact>
    Public Sub MissingFoldersStopEachButtonWithAMessage()
        ' The drawing holds two frames. The last assertion checks that both are still there, since
        ' nothing was exported.
        Dim doc = TestDrawing.Open("proto.dwg", ExportDrawing())
        Dim missing = IO.Path.Combine(TestDrawing.NewFolder(), "fehlt")
        Dim messages = WithWindow(
            Sub(f)
                ' A text of blanks only counts as no folder; this button's message is the German
                ' one.
                f.TXT_ExportSymbolDirName.Text = "  "
                f.CMD_Export.PerformClick()
                ' An empty folder gives "not set"; the missing folder below gives "does not exist"
                ' for both the definition export and the insert. Each button stops after its
                ' message.
                f.TXT_Insert_ImportDir.Text = ""
                f.CMD_Export_Start.PerformClick()
                f.TXT_Insert_ImportDir.Text = missing
                f.CMD_Export_Start.PerformClick()
                f.CMD_Insert_Start.PerformClick()
            End Sub)
        ' One message per click, in click order.
        Assert.Equal({"Exportverzeichnis nicht angegeben",
                      "Directory to export to is not set. Function cancelled.",
                      "Directory '" & missing & "' does not exist. Function cancelled.",
                      "Directory for inserting blocks does not exist: '" & missing & "'."}, messages)
        ' No button creates the missing folder.
        Assert.False(IO.Directory.Exists(missing))
        Assert.Equal(2, ModelEntities(doc.Database).OfType(Of BlockReference)().Count())
    End Sub

End Class
