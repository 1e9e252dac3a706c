Imports System.Configuration
Imports Autodesk.AutoCAD.DatabaseServices
Imports HostStandIn
Imports TORTERIO.CalreNo

''' <summary>CalreNo's window BlockPrototyping (TORTERIO_BPStart) and TORTERIO_BP_CarloCOtoSW.</summary>
Public Class CalreNoTests

    ''' <summary>
    ''' Every open BlockPrototyping window. Callers apply Single to require exactly one.
    ''' </summary>
    Private Shared Function BPWindows() As List(Of F_Main)
        Return System.Windows.Forms.Application.OpenForms.OfType(Of F_Main)().ToList()
    End Function

    <Fact>
    Public Sub BPStartShowsOneWindowFilledFromTheSettingsAndClosingSavesThem()
        TestDrawing.Open("bp.dwg", "Line StartPoint=0,0,0 EndPoint=1,0,0")
        Host.LoadPlugin(GetType(ABPLoad).Assembly)
        ' The settings are the user's: the test puts back every value it changes.
        Dim settings = Global.TORTERIO.CalreNo.My.MySettings.Default
        ' These settings are the user's stored ones. The snapshot is written back and saved in
        ' Finally.
        Dim before = settings.Properties.Cast(Of SettingsProperty)().ToDictionary(Function(p) p.Name, Function(p) settings(p.Name))
        Try
            ' The values are set before the start, so the asserts below show that opening the
            ' window fills its fields from the settings.
            settings.FORM_DirToExport = "/daten/export"
            settings.FORM_BlSortEnts = True
            settings.FORM_UnitsOut = "4..Millimeter"

            Host.Execute("TORTERIO_BPSTART")
            Dim f = BPWindows().Single()
            Assert.True(f.Visible)
            Assert.Equal("TORTERIO BlockPrototyping", f.Text)
            Assert.Equal("/daten/export", f.TXT_ExportSymbolDirName.Text)
            Assert.True(f.CHK_BlSortEnts.Checked)
            Assert.Equal("4..Millimeter", f.COMB_FileUnits.Text)

            ' A second start shows the same window again, with what was typed into it.
            f.TXT_ExportSymbolDirName.Text = "/daten/neu"
            ' Hiding does not close the window, so the next start can find it again.
            f.Hide()
            Host.Execute("TORTERIO_BPSTART")
            ' The second start reuses the hidden instance instead of creating a new window.
            Assert.Same(f, BPWindows().Single())
            Assert.True(f.Visible)
            Assert.Equal("/daten/neu", f.TXT_ExportSymbolDirName.Text)

            ' Closing saves the settings to the user's file; the next start shows them.
            f.CHK_BlSortEnts.Checked = False
            ' Closing disposes the form, as the next line checks, and saves the settings.
            f.Close()
            Assert.True(f.IsDisposed)
            ' This change is never saved. Reload rereads the file and discards it, so what f2
            ' shows is what closing the first window saved.
            settings.FORM_DirToExport = "not saved"
            settings.Reload()
            Host.Execute("TORTERIO_BPSTART")
            Dim f2 = BPWindows().Single()
            ' A new window, because the old one has been disposed.
            Assert.NotSame(f, f2)
            Assert.Equal("/daten/neu", f2.TXT_ExportSymbolDirName.Text)
            ' The unchecked state was saved when the first window closed.
            Assert.False(f2.CHK_BlSortEnts.Checked)
            Assert.Equal("4..Millimeter", f2.COMB_FileUnits.Text)
        Finally
            ' The windows are closed before the restore, so their save on closing cannot overwrite
            ' the restored values.
            Host.CloseWindows()
            For Each kv In before
                settings(kv.Key) = kv.Value
            Next
            settings.Save()
        End Try
    End Sub

    ''' <summary>
    ''' The coloured layers are WAND (1) and TUER (5); GRAU (8) is grey, and TORTERIO_RAHMEN has
    ''' colour 3. FENSTER has one line on each of WAND, TUER, 0 and GRAU. TORTERIO_SYMBOL holds one
    ''' WAND line, and frame 300 has BLNAME "Plan".
    ''' </summary>
    Private Shared ReadOnly CarloDrawing As String() = {
        "LinetypeTableRecord Name=DASHED",
        "LayerTableRecord Name=WAND Color=1 Linetype=DASHED LineWeight=50",
        "LayerTableRecord Name=TUER Color=5 LineWeight=25",
        "LayerTableRecord Name=GRAU Color=8",
        "LayerTableRecord Name=TORTERIO_RAHMEN Color=3",
        "BlockTableRecord Name=FENSTER",
        "Line Handle=A1 Owner=FENSTER Layer=WAND StartPoint=0,0,0 EndPoint=1,0,0",
        "Line Handle=A2 Owner=FENSTER Layer=TUER StartPoint=0,1,0 EndPoint=1,1,0",
        "Line Handle=A3 Owner=FENSTER Layer=0 StartPoint=0,2,0 EndPoint=1,2,0",
        "Line Handle=A4 Owner=FENSTER Layer=GRAU StartPoint=0,3,0 EndPoint=1,3,0",
        "BlockTableRecord Name=TORTERIO_SYMBOL",
        "Line Handle=B1 Owner=TORTERIO_SYMBOL Layer=WAND StartPoint=0,0,0 EndPoint=1,0,0",
        "BlockTableRecord Name=TORTERIO_BLDEFRahmen",
        "AttributeDefinition Owner=TORTERIO_BLDEFRahmen Tag=BLNAME TextString=x",
        "Line Handle=C1 Layer=WAND StartPoint=0,0,0 EndPoint=10,0,0",
        "Circle Handle=C2 Layer=TUER Center=5,5,0 Radius=2",
        "Line Handle=C3 Layer=GRAU StartPoint=0,3,0 EndPoint=10,3,0",
        "Line Handle=C4 Layer=0 StartPoint=0,4,0 EndPoint=10,4,0",
        "BlockReference Handle=C5 Block=FENSTER Position=20,0,0",
        "BlockReference Handle=300 Layer=TORTERIO_RAHMEN Block=TORTERIO_BLDEFRahmen Position=0,-20,0",
        "AttributeReference Owner=300 Layer=TORTERIO_RAHMEN Tag=BLNAME TextString=Plan"}

    ''' <summary>
    ''' Returns Nothing when the layer does not exist, so a missing layer can be checked with
    ''' Assert.Null.
    ''' </summary>
    Private Shared Function Layer(db As Database, name As String) As LayerTableRecord
        Using ta = db.TransactionManager.StartTransaction()
            Dim lt = CType(ta.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
            If Not lt.Has(name) Then Return Nothing
            Return CType(ta.GetObject(lt(name), OpenMode.ForRead), LayerTableRecord)
        End Using
    End Function

    ''' <summary>
    ''' The layer of the entity with this hex handle.
    ''' </summary>
    Private Shared Function LayerOf(db As Database, hexHandle As String) As String
        Return TestDrawing.Obj(Of Entity)(db, hexHandle).Layer
    End Function

    <Fact>
    Public Sub CarloCOtoSWMovesColouredLayersToGreySWLayers()
        Dim doc = TestDrawing.Open("carlo.dwg", CarloDrawing)
        Host.LoadPlugin(GetType(ABPLoad).Assembly)
        Dim db = doc.Database

        Host.Execute("TORTERIO_BP_CarloCOtoSW")

        Dim wandSW = Layer(db, "WAND_SW"), tuerSW = Layer(db, "TUER_SW")
        ' In this drawing, colour 1 becomes 252 and colour 5 becomes 253.
        Assert.Equal(252, wandSW.Color.ColorIndex)
        Assert.Equal(253, tuerSW.Color.ColorIndex)
        ' The _SW layer takes its source layer's linetype and lineweight.
        Assert.Equal("DASHED", TestDrawing.Obj(Of LinetypeTableRecord)(db, wandSW.LinetypeObjectId.Handle.ToString()).Name)
        Assert.Equal(CType(50, LineWeight), wandSW.LineWeight)
        Assert.Equal(CType(25, LineWeight), tuerSW.LineWeight)
        ' Model space and the block definition FENSTER.
        Assert.Equal({"WAND_SW", "TUER_SW", "GRAU", "0", "WAND_SW", "TUER_SW", "0", "GRAU"},
                     {"C1", "C2", "C3", "C4", "A1", "A2", "A3", "A4"}.Select(Function(h) LayerOf(db, h)).ToArray())
        ' A TORTERIO block definition and the frame on its TORTERIO layer stay.
        Assert.Equal("WAND", LayerOf(db, "B1"))
        Assert.Equal("TORTERIO_RAHMEN", LayerOf(db, "300"))
        ' The frame's BLNAME gets the suffix as well: "Plan" becomes "Plan_SW".
        Assert.Equal("Plan_SW", TestDrawing.Atts(db, "300")("BLNAME"))

        ' A second run changes nothing: the grey layers are left alone and the suffix is not added again.
        Host.Execute("TORTERIO_BP_CarloCOtoSW")
        ' Still "Plan_SW": the suffix is not added a second time.
        Assert.Equal("Plan_SW", TestDrawing.Atts(db, "300")("BLNAME"))
        Assert.Equal("WAND_SW", LayerOf(db, "C1"))
        ' No layer is derived from an _SW layer.
        Assert.Null(Layer(db, "WAND_SW_SW"))
    End Sub

    <Fact>
    Public Sub CarloCOtoSWColourRulesKeepAnExistingSWLayerAndLeavePaperSpace()
        ' The layer colours are 10, 2, 7, 9, 251 and 5, and TUER_SW already exists with colour 40.
        ' D7 is on GELB but lies in paper space.
        Dim doc = TestDrawing.Open("regeln.dwg",
            "LayerTableRecord Name=ROT10 Color=10",
            "LayerTableRecord Name=GELB Color=2",
            "LayerTableRecord Name=WEISS Color=7",
            "LayerTableRecord Name=HELL Color=9",
            "LayerTableRecord Name=GRAU251 Color=251",
            "LayerTableRecord Name=TUER Color=5",
            "LayerTableRecord Name=TUER_SW Color=40",
            "Line Handle=D1 Layer=ROT10 StartPoint=0,0,0 EndPoint=1,0,0",
            "Line Handle=D2 Layer=GELB StartPoint=0,1,0 EndPoint=1,1,0",
            "Line Handle=D3 Layer=WEISS StartPoint=0,2,0 EndPoint=1,2,0",
            "Line Handle=D4 Layer=HELL StartPoint=0,3,0 EndPoint=1,3,0",
            "Line Handle=D5 Layer=GRAU251 StartPoint=0,4,0 EndPoint=1,4,0",
            "Line Handle=D6 Layer=TUER StartPoint=0,5,0 EndPoint=1,5,0",
            "Line Handle=D7 Owner=*Paper_Space Layer=GELB StartPoint=0,0,0 EndPoint=1,0,0")
        Host.LoadPlugin(GetType(ABPLoad).Assembly)
        Dim db = doc.Database

        Host.Execute("TORTERIO_BP_CarloCOtoSW")

        ' ROT10 (10) and GELB (2) move to new layers. WEISS (7), HELL (9) and GRAU251 (251) stay.
        ' TUER moves onto the existing TUER_SW. D7 stays on GELB in paper space, even though GELB
        ' gets its _SW copy.
        Assert.Equal({"ROT10_SW", "GELB_SW", "WEISS", "HELL", "GRAU251", "TUER_SW", "GELB"},
                     {"D1", "D2", "D3", "D4", "D5", "D6", "D7"}.Select(Function(h) LayerOf(db, h)).ToArray())
        ' Colour 10 maps to 252 and colour 2 to 253.
        Assert.Equal(252, Layer(db, "ROT10_SW").Color.ColorIndex)
        Assert.Equal(253, Layer(db, "GELB_SW").Color.ColorIndex)
        ' An existing _SW layer keeps its own colour.
        Assert.Equal(40, Layer(db, "TUER_SW").Color.ColorIndex)
    End Sub

End Class
