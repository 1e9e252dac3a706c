Imports Autodesk.AutoCAD.DatabaseServices
Imports HostStandIn

''' <summary>MiviTix fills the title blocks before each save and each PLOT.</summary>
Public Class MiviTixTests

    ''' <summary>
    ''' Layer TB is locked and carries title block 100, whose seven attributes start as "?".
    ''' PLANINDEX 200 holds two index/date pairs. Transfer block 300 has no attributes at all.
    ''' </summary>
    Private Shared ReadOnly Drawing As String() = {
        "LayerTableRecord Name=TB IsLocked=True",
        "LayerTableRecord Name=B_HB_AL_UEBE_B",
        "BlockTableRecord Name=*Paper_Space",
        "Layout LayoutName=A3_100 Block=*Paper_Space",
        "BlockTableRecord Name=X_NORM_A3",
        "BlockReference Handle=100 Owner=*Paper_Space Layer=TB Block=X_NORM_A3",
        "AttributeReference Owner=100 Layer=TB Tag=MASSTAB TextString=?",
        "AttributeReference Owner=100 Layer=TB Tag=DRUCKDAT TextString=?",
        "AttributeReference Owner=100 Layer=TB Tag=LFDNRKM TextString=?",
        "AttributeReference Owner=100 Layer=TB Tag=PROJEKTNR TextString=?",
        "AttributeReference Owner=100 Layer=TB Tag=TECHABT TextString=?",
        "AttributeReference Owner=100 Layer=TB Tag=INDEX TextString=?",
        "AttributeReference Owner=100 Layer=TB Tag=DATUMGEZ TextString=?",
        "BlockTableRecord Name=PLANINDEX",
        "BlockReference Handle=200 Owner=*Paper_Space Block=PLANINDEX Position=0,50,0",
        "AttributeReference Owner=200 Tag=DATUM01 TextString=01.02.2024",
        "AttributeReference Owner=200 Tag=INDEX01 TextString=a",
        "AttributeReference Owner=200 Tag=DATUM02 TextString=03.04.2025",
        "AttributeReference Owner=200 Tag=INDEX02 TextString=b",
        "BlockTableRecord Name=HB_AL_UEBERNAHME",
        "BlockReference Handle=300 Owner=*Paper_Space Layer=B_HB_AL_UEBE_B Block=HB_AL_UEBERNAHME Position=0,100,0"}

    <Fact>
    Public Sub SaveAndPlotFillTheTitleBlockAndTheTransferBlock()
        ' The folder and file names are the source of the project, department and plan values
        ' asserted below.
        Dim doc = TestDrawing.Open(IO.Path.Combine("ABT", "P4711-Halle", "035_001_DI-07002.dwg"), Drawing)
        Host.LoadPlugin(GetType(MiviTix.cMain).Assembly)

        ' QSAVE alone triggers the fill, and no command of the plug-in is called.
        Host.Execute("QSAVE")
        Dim tb = TestDrawing.Atts(doc.Database, "100")
        ' The scale comes from the layout name A3_100, giving 1:100.
        Assert.Equal("1:100", tb("MASSTAB"))
        Assert.Equal(Format(Now, "dd.MM.yyyy"), tb("DRUCKDAT"))
        ' This is the file name 035_001_DI-07002 up to the hyphen.
        Assert.Equal("035_001_DI", tb("LFDNRKM"))
        ' This is the parent folder P4711-Halle up to the hyphen, while TECHABT is the folder
        ' above it.
        Assert.Equal("P4711", tb("PROJEKTNR"))
        Assert.Equal("ABT", tb("TECHABT"))
        ' Both come from the second PLANINDEX pair, INDEX02 and DATUM02.
        Assert.Equal("b", tb("INDEX"))
        Assert.Equal("03.04.2025", tb("DATUMGEZ"))

        Dim hb = TestDrawing.Atts(doc.Database, "300")
        ' Block 300 started without attributes, so the save adds ten FMS attributes to it.
        Assert.Equal(10, hb.Keys.Where(Function(k) k.StartsWith("FMS")).Count())
        Assert.Equal("P4711", hb("FMSLIEGID"))
        ' This is the folder name with the hyphen turned into an underscore, and FMSOBJNAME puts
        ' 035, the start of the file name, between its two parts.
        Assert.Equal("P4711_Halle", hb("FMSLIEGNAME"))
        Assert.Equal("035", hb("FMSOBJID"))
        Assert.Equal("P4711_035_Halle", hb("FMSOBJNAME"))
        Assert.Equal("035_001_DI-07002", hb("FMSPLANNAME"))
        ' This is the part of the file name between the first underscore and the hyphen.
        Assert.Equal("001_DI", hb("FMSPLANNAMEID"))
        Assert.Equal("GESCHOSSPLAN", hb("FMSPLANART"))
        Assert.Equal("ABT", hb("FMSORGNAME"))
        Assert.Equal("ABT\P4711_Halle\\PLANARCHIV\BESTANDSPLAENE\", hb("FMSPFAD"))
        Dim layers = Host.ListDrawing(doc.Database)
        ' Layer TB now holds filled attributes yet is still locked after the save.
        Assert.Contains(layers, Function(l) l.Contains("Name=TB ") AndAlso l.Contains("IsLocked=True"))

        ' PLOT fills the values again.
        Using ta = doc.Database.TransactionManager.StartTransaction()
            ' Handles are hex, so &H100 is the title block listed as Handle=100.
            Dim br = CType(ta.GetObject(doc.Database.GetObjectId(False, New Handle(&H100), 0), OpenMode.ForRead), BlockReference)
            For Each id As ObjectId In br.AttributeCollection
                ' The fourth argument opens the attributes although layer TB is locked.
                CType(ta.GetObject(id, OpenMode.ForWrite, False, True), AttributeReference).TextString = "?"
            Next
            ta.Commit()
        End Using
        ' After the reset to "?", PLOT alone has to bring back the scale and the ten FMS
        ' attributes.
        Host.Execute("PLOT")
        Assert.Equal("1:100", TestDrawing.Atts(doc.Database, "100")("MASSTAB"))
        Assert.Equal(10, TestDrawing.Atts(doc.Database, "300").Keys.Where(Function(k) k.StartsWith("FMS")).Count())
    End Sub

    <Fact>
    Public Sub SavingADrawingThatIsNotActiveFillsThatDrawingAndALayoutWithoutScaleKeepsMasstab()
        Dim first = TestDrawing.Open(IO.Path.Combine("ABT", "P4711-Halle", "035_001_DI-07002.dwg"), Drawing)
        Host.LoadPlugin(GetType(MiviTix.cMain).Assembly)
        ' Open calls Host.Reset, so the second drawing is opened with Host.OpenDrawing instead,
        ' keeping the first one open and leaving the second one active.
        Dim file = IO.Path.Combine(TestDrawing.NewFolder(), "ABT", "P4712-Halle", "036_001_DI-07002.dwg")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(file))
        ' This is the same drawing, but its layout is named Plan and holds no scale.
        IO.File.WriteAllLines(file, Drawing.Select(Function(l) l.Replace("LayoutName=A3_100", "LayoutName=Plan")))
        Dim second = Host.OpenDrawing(file)

        Host.Execute("QSAVE")
        ' With no scale in the layout name, MASSTAB stays "?", while the project number comes from
        ' this drawing's own folder, P4712.
        Assert.Equal("?", TestDrawing.Atts(second.Database, "100")("MASSTAB"))
        Assert.Equal("P4712", TestDrawing.Atts(second.Database, "100")("PROJEKTNR"))

        ' Saving the drawing that is not active fills that drawing.
        first.Database.SaveAs(first.Name, DwgVersion.Current)
        ' The first drawing is filled from its own path, not from the active second one.
        Assert.Equal("1:100", TestDrawing.Atts(first.Database, "100")("MASSTAB"))
        Assert.Equal("P4711", TestDrawing.Atts(first.Database, "100")("PROJEKTNR"))
    End Sub

End Class
