Imports System.Configuration
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports HostStandIn
Imports TORTERIO.CalreNo

''' <summary>Convert: the BlockPrototyping window's batch run over a folder of drawings (steps 01-04, report windows).</summary>
Public Class ConvertTests

    ' The active drawing: the frame block that step 04 (CreateDefByBlock) inserts.
    Private Shared ReadOnly Prototype As String() = {
        "LayerTableRecord Name=TORTERIO_BLDEF_Rahmen",
        "LayerTableRecord Name=TORTERIO_BLDEF_InsPoint",
        "BlockTableRecord Name=TORTERIO_BLDEFRahmen",
        "Polyline Owner=TORTERIO_BLDEFRahmen Closed=True Vertices=0,0;20,0;20,20;0,20",
        "AttributeDefinition Owner=TORTERIO_BLDEFRahmen Tag=BLNAME Position=0,-2,0 Height=1",
        "AttributeDefinition Owner=TORTERIO_BLDEFRahmen Tag=BLGROUP Position=0,-4,0 Height=1",
        "AttributeDefinition Owner=TORTERIO_BLDEFRahmen Tag=BLSCALE Position=0,-6,0 Height=1",
        "AttributeDefinition Owner=TORTERIO_BLDEFRahmen Tag=BLATTSORT Position=0,-8,0 Height=1",
        "Line Handle=A0 StartPoint=-50,-50,0 EndPoint=-40,-50,0"}

    ' Three drawings in two subfolders: INSBASE 5,5 with a block reference with attributes; a JIS linetype and an
    ' attribute of a tag the conversion does not know; a visible attribute too small to read.
    Private Shared ReadOnly Pumpe As String() = {
        "Database Insbase=5,5,0",
        "BlockTableRecord Name=FLANSCH",
        "Line Owner=FLANSCH StartPoint=0,0,0 EndPoint=2,0,0",
        "AttributeDefinition Owner=FLANSCH Tag=DN Prompt=Nennweite TextString=50 Position=0,1,0 Height=0.5",
        "Line Handle=B1 StartPoint=5,5,0 EndPoint=15,5,0",
        "BlockReference Handle=B2 Block=FLANSCH Position=10,5,0",
        "AttributeReference Tag=DN TextString=80 Position=10,6,0 Height=0.5",
        "AttributeDefinition Handle=B3 Tag=BEZ Prompt=Bezeichnung Position=5,9,0 Height=2.5 Invisible=True",
        "AttributeDefinition Handle=B4 Tag=HERSTELLER Prompt=Hersteller Position=5,7,0 Height=2.5 Invisible=True"}
    ''' <summary>
    ''' A line in the JIS linetype and the visible attribute FARBE, a tag the conversion does not
    ''' know.
    ''' </summary>
    Private Shared ReadOnly Ventil As String() = {
        "LinetypeTableRecord Name=JIS_02_4.0",
        "Line Handle=C1 StartPoint=0,0,0 EndPoint=10,0,0 Linetype=JIS_02_4.0",
        "AttributeDefinition Handle=C2 Tag=FARBE Prompt=Farbe Position=0,3,0 Height=2.5"}
    ''' <summary>
    ''' Two lines in the JIS linetype, and the visible attribute NOTE at height 0.02.
    ''' </summary>
    Private Shared ReadOnly Schild As String() = {
        "LinetypeTableRecord Name=JIS_02_4.0",
        "Line Handle=D3 StartPoint=0,0,0 EndPoint=10,0,0 Linetype=JIS_02_4.0",
        "Line Handle=D4 StartPoint=0,5,0 EndPoint=10,5,0 Linetype=JIS_02_4.0",
        "Circle Handle=D1 Center=0,0,0 Radius=3",
        "AttributeDefinition Handle=D2 Tag=NOTE Prompt=Notiz Position=0,0,0 Height=0.02"}

    ''' <summary>
    ''' Creates the subfolder first, since keys such as "ARMATUREN/pumpe.dwg" name folders that do
    ''' not exist yet.
    ''' </summary>
    Private Shared Sub Write(file As String, lines As String())
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(file))
        IO.File.WriteAllLines(file, lines)
    End Sub

    ''' <summary>
    ''' Opens a converted file read-only and shared, with no password, in a database without a
    ''' document.
    ''' </summary>
    Private Shared Function ReadDrawing(file As String) As Database
        Dim db As New Database(False, True)
        db.ReadDwgFile(file, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
        Return db
    End Function

    ''' <summary>
    ''' Finds model space through SymbolUtilityServices rather than by looking it up in the block
    ''' table.
    ''' </summary>
    Private Shared Function ModelSpace(db As Database) As List(Of Entity)
        Using ta = db.TransactionManager.StartTransaction()
            Dim ms = CType(ta.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForRead), BlockTableRecord)
            Return ms.Cast(Of ObjectId)().Select(Function(id) CType(ta.GetObject(id, OpenMode.ForRead), Entity)).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Every open report window.
    ''' </summary>
    Private Shared Function ListWindows() As List(Of F_ShowList)
        Return System.Windows.Forms.Application.OpenForms.OfType(Of F_ShowList)().ToList()
    End Function

    ''' <summary>
    ''' The title prefix must match exactly one open report window, or Single throws. TextContent is
    ''' that window's list.
    ''' </summary>
    Private Shared Function ListText(title As String) As String
        Return ListWindows().Single(Function(w) w.Text.StartsWith(title)).TextContent
    End Function

    ''' <summary>
    ''' Opens the window on the prototype drawing, with a new source folder (from the given files) and an empty
    ''' destination; runs body with the window and the captured command line; puts the user's settings back.
    ''' </summary>
    Private Shared Sub WithWindow(files As Dictionary(Of String, String()), body As Action(Of F_Main, String, String, IO.StringWriter))
        ' The prototype is the active drawing, and step 04 inserts its frames into it.
        TestDrawing.Open("prototyp.dwg", Prototype)
        Host.LoadPlugin(GetType(ABPLoad).Assembly)
        Dim src = TestDrawing.NewFolder(), dest = TestDrawing.NewFolder()
        For Each kv In files
            Write(IO.Path.Combine(src, kv.Key), kv.Value)
        Next
        Dim settings = Global.TORTERIO.CalreNo.My.MySettings.Default
        Dim before = settings.Properties.Cast(Of SettingsProperty)().ToDictionary(Function(p) p.Name, Function(p) settings(p.Name))
        ' Host.Output is redirected so the command-line report ("Files converted", errors) can be
        ' checked. The old writer is restored in Finally.
        Dim out As New IO.StringWriter
        Dim oldOut = Host.Output
        Host.Output = out
        Try
            Host.Execute("TORTERIO_BPSTART")
            Dim f = System.Windows.Forms.Application.OpenForms.OfType(Of F_Main)().Single()
            f.TXT_RunThroughFiles_SourceDir.Text = src
            f.TXT_RunThroughFiles_DestDir.Text = dest
            ' These defaults hold for every test: steps 01-03 on, 04 off, no overwrite, the first
            ' DWG format. Each body changes only what it needs.
            f.CHK_RunThroughFiles_ProcessStep01.Checked = True
            f.CHK_RunThroughFiles_ProcessStep02.Checked = True
            f.CHK_RunThroughFiles_ProcessStep03.Checked = True
            f.CHK_RunThroughFiles_ProcessStep04.Checked = False
            f.CHK_RunThroughFiles_Overwrite.Checked = False
            f.COMB_RunThroughFiles_DwgFormat.SelectedIndex = 0
            ' The body gets the window, both folders and the captured output.
            body(f, src, dest, out)
        Finally
            ' Output is put back before the windows close and the settings are restored.
            Host.Output = oldOut
            Host.CloseWindows()
            For Each kv In before
                settings(kv.Key) = kv.Value
            Next
            settings.Save()
        End Try
    End Sub

    <Fact>
    Public Sub ConvertWritesTheConvertedDrawingsReportsAndFramesThemInTheActiveDrawing()
        ' Keys are paths relative to the source folder, spread over two subfolders. ventil.DWG has
        ' an upper-case extension and is still converted under that name.
        Dim files As New Dictionary(Of String, String()) From {
            {"ARMATUREN/pumpe.dwg", Pumpe}, {"ARMATUREN/ventil.DWG", Ventil}, {"SCHILDER/schild.dwg", Schild}}
        WithWindow(files,
            Sub(f, src, dest, out)
                f.CHK_RunThroughFiles_ProcessStep04.Checked = True
                ' The insertion point of the first frame.
                f.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.Text = "100,0"
                f.CMD_RunThroughFiles_START.PerformClick()
                Assert.Contains("Files converted: 3" & vbNewLine & "Files failed: 0", out.ToString())

                ' 01/02: moved from INSBASE to the origin; 03: the reference exploded, its block gone.
                Dim a = ReadDrawing(IO.Path.Combine(dest, "ARMATUREN", "pumpe.dwg"))
                ' The source INSBASE 5,5 is moved to the origin.
                Assert.Equal(Point3d.Origin, a.Insbase)
                Dim ents = ModelSpace(a)
                Assert.Empty(ents.OfType(Of BlockReference)())
                ' Line B1, from 5,5 to 15,5, minus 5,5 becomes 0,0 to 10,0. FLANSCH's line, 0,0 to
                ' 2,0, exploded from the reference at 10,5 becomes 10,5 to 12,5, then 5,0 to 7,0
                ' after the move. Replace strips the brackets of Point3d.ToString.
                Assert.Equal({"0,0,0-10,0,0", "5,0,0-7,0,0"},
                             ents.OfType(Of Line)().Select(Function(l) l.StartPoint.ToString() & "-" & l.EndPoint.ToString()).
                                 Select(Function(s) s.Replace("(", "").Replace(")", "")).OrderBy(Function(s) s).ToArray())
                Using ta = a.TransactionManager.StartTransaction()
                    Assert.False(CType(ta.GetObject(a.BlockTableId, OpenMode.ForRead), BlockTable).Has("FLANSCH"))
                End Using
                ' The invisible attributes: height 0.025, restacked upwards from the origin in their order, prompts
                ' translated, text style ISOCP (font ISOCPEUR).
                Dim atts = ents.OfType(Of AttributeDefinition)().ToDictionary(Function(x) x.Tag)
                ' No DN definition is left in model space from the exploded reference.
                Assert.Equal({"BEZ", "HERSTELLER"}, atts.Keys.OrderBy(Function(k) k).ToArray())
                ' 2.5 becomes 0.025.
                Assert.Equal(0.025, atts("BEZ").Height)
                ' HERSTELLER, at Y 7, was below BEZ, at Y 9, and stays below: 0.028 and 0.056, one
                ' step of 0.028 apart.
                Assert.Equal(New Point3d(0, 0.028, 0), atts("HERSTELLER").Position)
                Assert.Equal(New Point3d(0, 0.056, 0), atts("BEZ").Position)
                ' A known prompt gets its English text after "//".
                Assert.Equal("Bezeichnung//designation", atts("BEZ").Prompt)
                Assert.Equal("Hersteller//manufacturer", atts("HERSTELLER").Prompt)
                Assert.Equal("ISOCP", atts("BEZ").TextStyleName)
                Using ta = a.TransactionManager.StartTransaction()
                    Dim st = CType(ta.GetObject(atts("BEZ").TextStyleId, OpenMode.ForRead), TextStyleTableRecord)
                    Assert.Equal("ISOCPEUR", st.Font.TypeFace)
                End Using

                ' The linetype renamed; the unknown tag's prompt left as it was.
                Dim b = ReadDrawing(IO.Path.Combine(dest, "ARMATUREN", "ventil.DWG"))
                ' JIS_02_4.0 is renamed ELVONIA_HIDDEN04.
                Assert.Equal("ELVONIA_HIDDEN04", ModelSpace(b).OfType(Of Line)().Single().Linetype)
                Assert.Equal("Farbe", ModelSpace(b).OfType(Of AttributeDefinition)().Single().Prompt)
                Dim c = ReadDrawing(IO.Path.Combine(dest, "SCHILDER", "schild.dwg"))
                ' NOTE's prompt gets " || Note", a different form from the "//" of BEZ and
                ' HERSTELLER.
                Assert.Equal("Notiz || Note", ModelSpace(c).OfType(Of AttributeDefinition)().Single().Prompt)
                ' Both lines of the renamed linetype carry the new name, and neither counts as a linetype error.
                Assert.Equal({"ELVONIA_HIDDEN04", "ELVONIA_HIDDEN04"}, ModelSpace(c).OfType(Of Line)().Select(Function(l) l.Linetype))

                ' The report windows.
                Assert.Equal(5, ListWindows().Count)
                ' The attribute tags of all files, in alphabetical order, one per line.
                Assert.Equal("BEZ" & vbNewLine & "FARBE" & vbNewLine & "HERSTELLER" & vbNewLine & "NOTE" & vbNewLine, ListText("Show Attributes"))
                ' Lists schild's NOTE with its source path; ventil's FARBE, though visible, is not
                ' listed.
                Assert.Equal(IO.Path.Combine(src, "SCHILDER", "schild.dwg") & ";NOTE" & vbNewLine, ListText("Show Blocks & Attributes where Attributes are visible"))
                ' The source path, the tag and the untranslated prompt, separated by "...".
                Assert.Equal(IO.Path.Combine(src, "ARMATUREN", "ventil.DWG") & "...FARBE...Farbe" & vbNewLine, ListText("Show Blocks & Attributes where Attribute-Prompts"))
                ' "no content" stands for an empty list.
                Assert.Equal("no content", ListText("Show Linetype Errors"))

                ' 04: three frames, a row per folder (the folders come in the file system's order), X += 20.
                Dim db = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database
                ' Only references of the frame block count here.
                Dim frames = ModelSpace(db).OfType(Of BlockReference)().Where(Function(r) r.Name = "TORTERIO_BLDEFRahmen").ToList()
                ' Each frame's BLNAME is its file name without extension.
                Dim byName = frames.ToDictionary(Function(r) TestDrawing.Atts(db, r.Handle.ToString())("BLNAME"))
                Assert.Equal({"pumpe", "schild", "ventil"}, byName.Keys.OrderBy(Function(k) k).ToArray())
                ' BLGROUP holds the subfolder's name.
                Assert.Equal("SCHILDER", TestDrawing.Atts(db, byName("schild").Handle.ToString())("BLGROUP"))
                Dim pumpeRow = byName("pumpe").Position.Y, schildRow = byName("schild").Position.Y
                Assert.Equal(pumpeRow, byName("ventil").Position.Y)
                Assert.Equal(50, Math.Abs(pumpeRow - schildRow))
                ' The two ARMATUREN frames share a row, at X 100 and 120.
                Assert.Equal({100.0, 120.0}, {byName("pumpe").Position.X, byName("ventil").Position.X}.OrderBy(Function(x) x).ToArray())
                Assert.Equal(100.0, byName("schild").Position.X)
                ' The box is left holding the next insertion point. If the SCHILDER row came
                ' second, at Y 50, its one frame at 100 leaves 120,50. Otherwise ARMATUREN's two
                ' frames leave 140,50.
                Assert.Equal(If(schildRow > pumpeRow, "120,50", "140,50"), f.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.Text)
                ' The inserted block is exploded into its frame: no reference of it is left.
                Assert.DoesNotContain(ModelSpace(db).OfType(Of BlockReference)(), Function(r) r.Name = "pumpe")

                ' A second run without "overwrite": every file fails, the converted ones stay.
                out.GetStringBuilder().Clear()
                ' Step 04 is off, so the second run adds no frames.
                f.CHK_RunThroughFiles_ProcessStep04.Checked = False
                f.CMD_RunThroughFiles_START.PerformClick()
                Assert.Contains("Overwrite not defined!", out.ToString())
                Assert.Contains("Files converted: 0" & vbNewLine & "Files failed: 3", out.ToString())
            End Sub)
    End Sub

    <Fact>
    Public Sub ConvertWritesTheChosenVersionAndOverwritesOnlyWhenAsked()
        WithWindow(New Dictionary(Of String, String()) From {{"GRP/ventil.dwg", Ventil}},
            Sub(f, src, dest, out)
                ' The subfolder "GRP" is kept under the destination.
                Dim target = IO.Path.Combine(dest, "GRP", "ventil.dwg")
                f.COMB_RunThroughFiles_DwgFormat.Text = "DWG 2010"
                f.CMD_RunThroughFiles_START.PerformClick()
                ' The first line of the written file names its DWG version.
                Assert.StartsWith("Database Version=AC1024", IO.File.ReadLines(target).First())

                ' With "overwrite" the file is written again, in the version now chosen.
                f.CHK_RunThroughFiles_Overwrite.Checked = True
                f.COMB_RunThroughFiles_DwgFormat.Text = "DWG 2007"
                f.CMD_RunThroughFiles_START.PerformClick()
                ' With overwrite on, the file now carries the version chosen for this run.
                Assert.StartsWith("Database Version=AC1021", IO.File.ReadLines(target).First())
                Assert.Contains("Files converted: 1" & vbNewLine & "Files failed: 0", out.ToString())
                Assert.DoesNotContain("Overwrite not defined", out.ToString())
                ' The conversion is applied again on rewriting, so the linetype is renamed.
                Assert.Equal("ELVONIA_HIDDEN04", ModelSpace(ReadDrawing(target)).OfType(Of Line)().Single().Linetype)
            End Sub)
    End Sub

    <Fact>
    Public Sub ConvertReportsAFileThatCannotBeReadAndGoesOn()
        ' kaputt.dwg holds text that is not a drawing.
        WithWindow(New Dictionary(Of String, String()) From {{"kaputt.dwg", {"kein Zeichnungsformat"}}, {"schild.dwg", Schild}},
            Sub(f, src, dest, out)
                f.CMD_RunThroughFiles_START.PerformClick()
                ' The failing file is named by its source path, and the run goes on to the next
                ' file.
                Assert.Contains("Error with file '" & IO.Path.Combine(src, "kaputt.dwg") & "'!", out.ToString())
                Assert.Contains("Files converted: 1" & vbNewLine & "Files failed: 1", out.ToString())
                ' A file right in the source folder goes right into the destination folder.
                Assert.Equal({IO.Path.Combine(dest, "schild.dwg")}, IO.Directory.GetFiles(dest, "*", IO.SearchOption.AllDirectories))
                ' The report names the source path of the file that was converted.
                Assert.Equal(IO.Path.Combine(src, "schild.dwg") & ";NOTE" & vbNewLine, ListText("Show Blocks & Attributes where Attributes are visible"))
            End Sub)
    End Sub

End Class
